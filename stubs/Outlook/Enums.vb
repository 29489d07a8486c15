' Stand-in for Microsoft Outlook's interop assembly (Microsoft.Office.Interop.Outlook): Outlook is a
' host program that is not to be had here. Enums with Outlook's values, the item event interface.
Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
        olAppointmentItem = 1
        olContactItem = 2
        olTaskItem = 3
        olJournalItem = 4
        olNoteItem = 5
        olPostItem = 6
        olDistributionListItem = 7
    End Enum

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderCalendar = 9
        olFolderContacts = 10
        olFolderJournal = 11
        olFolderNotes = 12
        olFolderTasks = 13
        olFolderDrafts = 16
    End Enum

    Public Enum OlUserPropertyType
        olOutlookInternal = 0
        olText = 1
        olNumber = 3
        olDateTime = 5
        olYesNo = 6
        olDuration = 7
        olKeywords = 11
        olPercent = 12
        olCurrency = 14
        olFormula = 18
        olCombination = 19
        olInteger = 20
    End Enum

    Public Enum OlTaskStatus
        olTaskNotStarted = 0
        olTaskInProgress = 1
        olTaskComplete = 2
        olTaskWaiting = 3
        olTaskDeferred = 4
    End Enum

    Public Enum OlRecurrenceType
        olRecursDaily = 0
        olRecursWeekly = 1
        olRecursMonthly = 2
        olRecursMonthNth = 3
        olRecursYearly = 5
        olRecursYearNth = 6
    End Enum

    <Flags>
    Public Enum OlDaysOfWeek
        olSunday = 1
        olMonday = 2
        olTuesday = 4
        olWednesday = 8
        olThursday = 16
        olFriday = 32
        olSaturday = 64
    End Enum

    Public Enum OlBodyFormat
        olFormatUnspecified = 0
        olFormatPlain = 1
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum

    ''' <summary>Recipient types: olTo/olRequired 1, olCC/olOptional 2, olBCC/olResource 3.</summary>
    Public Enum OlMailRecipientType
        olOriginator = 0
        olTo = 1
        olCC = 2
        olBCC = 3
    End Enum

    Public Delegate Sub ItemEvents_10_CloseEventHandler(ByRef Cancel As Boolean)
    Public Delegate Sub ItemEvents_10_WriteEventHandler(ByRef Cancel As Boolean)
    Public Delegate Sub ItemEvents_10_SendEventHandler(ByRef Cancel As Boolean)

    ''' <summary>
    ''' Outlook's ItemEvents_10_Event also has Open, Read, Reply, Forward, PropertyChange and other
    ''' events, but this stub declares only Close, Write and Send.
    ''' </summary>
    Public Interface ItemEvents_10_Event
        Event Close As ItemEvents_10_CloseEventHandler
        Event Write As ItemEvents_10_WriteEventHandler
        Event Send As ItemEvents_10_SendEventHandler
    End Interface

End Namespace
