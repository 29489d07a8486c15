' Shared helpers that find, create and open Outlook contacts, appointments, tasks and mails by the
' custom user properties stamped on them, such as OUTLOOKID, ArchiID, MASTEROUTLOOKID and
' eventRecurrenceid. Most lookups resolve a folder with gf_GetArchiFolder for the item type and
' then run late-bound LINQ over that folder's Items. Mail is searched two levels down: first the
' subfolders whose default item type is mail, then every child folder of those. Calendar queries
' set IncludeRecurrences and sort by Start on one held Items instance before enumerating, so
' results come in start order. The gf_GetContact, gf_GetAppointment and gf_GetTask methods return
' a tagged match or add a new tagged item, which the create methods then fill and save.
Imports Microsoft.Office.Interop
''' <summary>
''' Every member is Shared. gf_OutLookApplication, gf_GetArchiFolder and lf_SetObjectProperties are
''' called unqualified from this class.
''' </summary>
Public Class clsOutlookHelper : Inherits clsAOGeneral

    ''' <summary>
    ''' Return list of archioutlook id in outlookmailbox.
    ''' </summary>
    ''' <param name="itemtype">Type of outlook item</param>
    ''' <returns>List of outlook id</returns>
    Public Shared Function gf_GetSynedIDlist(ByVal itemtype As Outlook.OlItemType) As List(Of String)
        Dim _outlook As Outlook.Application = gf_OutLookApplication()
        Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder
        ' Appointment, contact and task cases only pick the folder and then fall through to the
        ' flat query below. The mail case builds and returns its own list. Any other item type
        ' leaves ao_archifolder at Nothing, so the method returns Nothing.
        Select Case itemtype
            Case Outlook.OlItemType.olAppointmentItem
                ao_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
            Case Outlook.OlItemType.olContactItem
                ao_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
            Case Outlook.OlItemType.olTaskItem
                ao_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
            Case Outlook.OlItemType.olMailItem
                ao_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
                Dim lo_sycnidlist As New List(Of String)
                ' Only first-level subfolders with a mail default type are entered, and only the
                ' folders beneath them are read. Items lying directly in the archive folder or in
                ' those first-level subfolders are not collected.
                For Each subfolder As Outlook.MAPIFolder In ao_archifolder.Folders
                    If subfolder.DefaultItemType = Outlook.OlItemType.olMailItem Then
                        For Each subsubfolder As Outlook.MAPIFolder In subfolder.Folders
                            ' Each item carrying an OUTLOOKID property contributes that value as
                            ' text, and duplicates are kept. For example, two grandchild folders
                            ' holding 3 and 2 tagged mails give a list of 5 ids.
                            Dim lo_maillist As List(Of String) = (From t In subsubfolder.Items
                                                                  Where t.UserProperties("OUTLOOKID") IsNot Nothing
                                                                  Select Convert.ToString(t.UserProperties("OUTLOOKID").value)).ToList
                            If lo_maillist IsNot Nothing AndAlso lo_maillist.Count > 0 Then
                                lo_sycnidlist.AddRange(lo_maillist)
                            End If
                        Next
                    End If
                Next
                Return lo_sycnidlist
        End Select
        ' Callers must handle Nothing here, which is different from an empty list returned for a
        ' folder with no tagged items.
        If ao_archifolder Is Nothing Then
            Return Nothing
        Else
            ' A fresh enumeration of the folder's top-level Items. Recurrences are not expanded,
            ' so a recurring series contributes its single stored item.
            Return (From t In ao_archifolder.Items
                    Where t.UserProperties("OUTLOOKID") IsNot Nothing
                    Select Convert.ToString(t.UserProperties("OUTLOOKID").value)).ToList
        End If
    End Function

    ''' <summary>
    ''' Returns the first item whose OUTLOOKID text equals Outlooid. Mail is searched through the
    ''' same two-level folder walk as above, and the other types through a flat scan. The result is
    ''' typed Object because it may be any item kind.
    ''' </summary>
    Public Shared Function gf_GetOutlookItemByUserProperitID(ByVal itemtype As Outlook.OlItemType, ByVal Outlooid As String) As Object
        Dim _outlook As Outlook.Application = gf_OutLookApplication()
        Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder
        Select Case itemtype
            Case Outlook.OlItemType.olAppointmentItem
                ao_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
            Case Outlook.OlItemType.olContactItem
                ao_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
            Case Outlook.OlItemType.olTaskItem
                ao_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
            Case Outlook.OlItemType.olMailItem
                ao_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
                ' For mail, a missing archive folder ends the search at once with Nothing.
                If ao_archifolder Is Nothing Then Return Nothing
                For Each subfolder As Outlook.MAPIFolder In ao_archifolder.Folders

                    If subfolder.DefaultItemType <> Outlook.OlItemType.olMailItem Then

                    Else
                        For Each subsubfolder As Outlook.MAPIFolder In subfolder.Folders
                            ' FirstOrDefault stops at the first match within this grandchild
                            ' folder. Later folders are only read when this one has no match.
                            Dim lo_item As Object = (From t In subsubfolder.Items
                                    Where t.UserProperties("OUTLOOKID") IsNot Nothing AndAlso
                                            t.UserProperties("OUTLOOKID").value.ToString = Outlooid
                                            Select t).FirstOrDefault
                            Dim lo_mail As Outlook.MailItem
                            ' The match is assigned to a MailItem variable only as a type test. If
                            ' it cannot be converted, Exit For abandons the remaining grandchild
                            ' folders of the current subfolder and the walk resumes with the next
                            ' subfolder. A Nothing result converts without error.
                            Try
                                lo_mail = lo_item
                            Catch ex As Exception
                                Exit For
                            End Try

                            ' Because the folders are walked in enumeration order, the first
                            ' matching folder wins, even if another folder holds an item with the
                            ' same OUTLOOKID.
                            If lo_item IsNot Nothing Then Return lo_item
                        Next
                    End If
                Next
                ' Reached only when no grandchild folder of any mail subfolder holds a match.
                Return Nothing

        End Select
        If ao_archifolder Is Nothing Then
            Return Nothing
        Else
            ' Non-mail types search only the archive folder's top-level items, without recurrence
            ' expansion.
            Return (From t In ao_archifolder.Items
                    Where t.UserProperties("OUTLOOKID") IsNot Nothing AndAlso
                            t.UserProperties("OUTLOOKID").value.ToString = Outlooid
                    Select t).FirstOrDefault
        End If
    End Function

    ''' <summary>
    ''' Finds the first entry, ordered by Start, whose user property named PropertyName equals
    ''' Outlooid. The property name is supplied by the caller rather than fixed.
    ''' </summary>
    Public Shared Function gf_GetReccuringInstanceByID(ByVal Outlooid As String, ByVal PropertyName As String) As Outlook.AppointmentItem
        Dim _outlook As Outlook.Application = gf_OutLookApplication()
        Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        ' Items is held in a variable because each read of MAPIFolder.Items yields a separate
        ' collection. IncludeRecurrences and Sort only affect the instance they are set on, so the
        ' query must run over this same instance.
        Dim sharedItems As Outlook.Items = ao_archifolder.Items
        ' With recurrences included and the collection sorted on Start, a recurring series is
        ' enumerated as its individual occurrences in start order. The first match is therefore
        ' the earliest occurrence.
        sharedItems.IncludeRecurrences = True
        sharedItems.Sort("[Start]")
        Dim _item As Outlook.AppointmentItem = (From t In sharedItems
                                                Where t.UserProperties(PropertyName) IsNot Nothing AndAlso
                                                            t.UserProperties(PropertyName).Value.ToString = Outlooid
                                                Select CType(t, Outlook.AppointmentItem)).FirstOrDefault
        Return _item
    End Function

    ''' <summary>
    ''' Same lookup as gf_GetReccuringInstanceByID, plus a test that the entry's
    ''' LastModificationTime falls on aptdate's calendar day. Both sides are reduced with .Date, so
    ''' any time of day on that day matches.
    ''' </summary>
    Public Shared Function gf_GetReccuringInstanceByDate(ByVal PropertyName As String, ByVal Outlooid As String, ByVal aptdate As DateTime) As Outlook.AppointmentItem
        Dim _outlook As Outlook.Application = gf_OutLookApplication()
        Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        Dim sharedItems As Outlook.Items = ao_archifolder.Items
        sharedItems.IncludeRecurrences = True
        sharedItems.Sort("[Start]")

        Dim _item As Outlook.AppointmentItem = (From t In sharedItems
                                                Where t.UserProperties(PropertyName) IsNot Nothing AndAlso
                                                             t.UserProperties(PropertyName).Value.ToString = Outlooid AndAlso
                                                            t.LastModificationTime.Date = aptdate.Date
                                                Select CType(t, Outlook.AppointmentItem)).FirstOrDefault
        Return _item
    End Function

    ''' <summary>
    ''' Returns the latest LastModificationTime among all entries, including expanded occurrences,
    ''' whose PropertyName property equals Outlooid.
    ''' </summary>
    Public Shared Function gf_GetRecLastModifyDate(ByVal PropertyName As String, ByVal Outlooid As String) As DateTime
        Dim _outlook As Outlook.Application = gf_OutLookApplication()
        Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        Dim sharedItems As Outlook.Items = ao_archifolder.Items
        sharedItems.IncludeRecurrences = True
        sharedItems.Sort("[Start]")

        Dim _lastmodifyDAte As DateTime = (From t In sharedItems
                                                Where t.UserProperties(PropertyName) IsNot Nothing AndAlso
                                                             t.UserProperties(PropertyName).Value.ToString = Outlooid
                                                Select t.LastModificationTime).Max()
        Return _lastmodifyDAte
    End Function

    ''' <summary>
    ''' Returns every matching entry in Start order, with occurrences of a recurring series listed
    ''' individually.
    ''' </summary>
    Public Shared Function gf_GetRecLastAptlistByMAsreID(ByVal PropertyName As String, ByVal Outlooid As String) As List(Of Outlook.AppointmentItem)
        Dim _outlook As Outlook.Application = gf_OutLookApplication()
        Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        Dim sharedItems As Outlook.Items = ao_archifolder.Items
        sharedItems.IncludeRecurrences = True
        sharedItems.Sort("[Start]")

        Dim _itemlist As List(Of Outlook.AppointmentItem) = (From t In sharedItems
                                                Where t.UserProperties(PropertyName) IsNot Nothing AndAlso
                                                             t.UserProperties(PropertyName).Value.ToString = Outlooid
                                                Select CType(t, Outlook.AppointmentItem)).ToList
        Return _itemlist
    End Function

    ''' <summary>
    ''' Fills several ByRef outputs in one pass over the contacts folder. If no archive contacts
    ''' folder is found, it falls back to the default Contacts folder. Each query below enumerates
    ''' that folder's Items again.
    ''' </summary>
    Public Shared Sub gf_OutlookContactParameters(ByRef outlookmodifiedrecordids() As String, ByRef totalcontacts As Long, ByRef noofnewcontact As Long, ByVal aocontactidlist As String,
                                                  ByRef newcontactlist As List(Of Outlook.ContactItem),
                                               ByRef archiIdlist() As String, ByVal syncstartDate As Date)

        Dim _outlook As Outlook.Application = gf_OutLookApplication()
        Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")

        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
        If ao_archifolder Is Nothing Then
            ao_archifolder = _namespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
        End If
        ' The total counts every item in the folder, tagged or not.
        totalcontacts = ao_archifolder.Items.Count
        ' A contact counts as new when it lacks the Type tag, lacks ArchiID, or its ArchiID text
        ' does not occur in aocontactidlist. Because aocontactidlist is a String, Contains is a
        ' substring test: ArchiID "12" is treated as known when the list is "112,300".
        newcontactlist = (From t In ao_archifolder.Items
                          Where t.UserProperties("Type") Is Nothing OrElse t.UserProperties("ArchiID") Is Nothing OrElse
                                aocontactidlist.Contains(t.UserProperties("ArchiID").Value.ToString) = False
                          Select CType(t, Outlook.ContactItem)).ToList
        noofnewcontact = newcontactlist.Count
        ' Collects the ArchiID of contacts that carry both Type and a non-empty ArchiID, as an
        ' array of strings.
        archiIdlist = (From t In ao_archifolder.Items
                         Where t.UserProperties("Type") IsNot Nothing AndAlso t.UserProperties("ArchiID") IsNot Nothing AndAlso
                               Not String.IsNullOrEmpty(t.UserProperties("ArchiID").Value.ToString)
                         Select CStr(t.UserProperties("ArchiID").Value)).ToArray
        ' Collects the ArchiID of contacts modified at or after syncstartDate. The comparison
        ' includes the time of day, and contacts without an ArchiID are left out.
        outlookmodifiedrecordids = (From t In ao_archifolder.Items
                                    Where t.LastModificationTime >= syncstartDate AndAlso
                                          t.UserProperties("ArchiID") IsNot Nothing
                                    Select CStr(t.UserProperties("ArchiID").Value)).ToArray

    End Sub
    ''' <summary>
    ''' Gathers mails from every grandchild folder under the mail-type subfolders of the archive
    ''' folder. It reports progress per subfolder through AOOutlookSyncInPrograss.
    ''' </summary>
    Public Shared Function gf_GetAllEmails(ByVal syncdate As Date, ByVal outlooksyncid As List(Of String)) As List(Of Object)
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
        Dim lo_emaillist As New List(Of Object)
        Dim li_index As Long = 1
        For Each subfolder As Outlook.MAPIFolder In ao_archifolder.Folders
            If subfolder.DefaultItemType <> Outlook.OlItemType.olMailItem Then

            Else
                ' Progress is reported with the top-level item count of the archive folder as the
                ' total and a running index starting at 1. The index advances once per mail
                ' subfolder, not per mail.
                AOOutlookSyncInPrograss.Invoke("checking new emails", ao_archifolder.Items.Count, li_index)
                li_index += 1
                For Each subsubfolder As Outlook.MAPIFolder In subfolder.Folders
                    ' A mail is taken in three cases: its OUTLOOKID is non-empty and absent from
                    ' outlooksyncid, or it has no OUTLOOKID at all, or its modification day is on
                    ' or after syncdate. For example, a mail whose id is already in the list is
                    ' skipped if last changed before syncdate but taken if changed on it. A mail
                    ' tagged with an empty id is taken only by the date test.
                    Dim emaillist As List(Of Object) = (From t In subsubfolder.Items
                                                        Where (t.UserProperties("OUTLOOKID") IsNot Nothing AndAlso
                                                               Not String.IsNullOrEmpty(t.UserProperties("OUTLOOKID").Value.ToString) AndAlso
                                                               outlooksyncid.Contains(t.UserProperties("OUTLOOKID").Value.ToString) = False) OrElse
                                                              t.UserProperties("OUTLOOKID") Is Nothing OrElse
                                                              t.LastModificationTime.Date >= syncdate
                                                        Select t).ToList
                    If emaillist IsNot Nothing AndAlso emaillist.Count > 0 Then

                        ' Results from all folders are appended in walk order, one flat list.
                        lo_emaillist.AddRange(emaillist)

                    End If

                Next

            End If

        Next
        Return lo_emaillist
    End Function
    ''' <summary>
    ''' Builds one clsEmailSyncHelper per grandchild mail folder that has mail modified after
    ''' syncdate. Each helper records the first-level folder name, the grandchild folder name and
    ''' the filtered Items collection.
    ''' </summary>
    Public Shared Function gf_GetEmailSyncHelperCollection(ByVal syncdate As Date) As List(Of clsEmailSyncHelper)
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
        Dim lo_emaillist As New List(Of clsEmailSyncHelper)
        Dim lo_emailitems As Outlook.Items
        Dim li_index As Long = 1
        Dim lo_syncemailhelper As clsEmailSyncHelper = Nothing
        ' The Restrict filter is written as month/day/year with a strict greater-than. Month 3 and
        ' day 5 give '3/5/' followed by the year. The time of day of syncdate is not part of the
        ' filter.
        Dim ls_restrictnodification As String = "[LastModificationTime] > '" & syncdate.Month.ToString & "/" & syncdate.Day.ToString & "/" & syncdate.Year.ToString & "'"
        For Each subfolder As Outlook.MAPIFolder In ao_archifolder.Folders
            If subfolder.DefaultItemType <> Outlook.OlItemType.olMailItem Then

            Else

                AOOutlookSyncInPrograss.Invoke("checking new emails", ao_archifolder.Items.Count, li_index)
                li_index += 1
                For Each subsubfolder As Outlook.MAPIFolder In subfolder.Folders
                    ' Empty folders are skipped before Restrict is called, so no filter runs on
                    ' them.
                    If subsubfolder.items.count > 0 Then
                        lo_emailitems = subsubfolder.Items.Restrict(ls_restrictnodification)

                        ' Only folders with at least one restricted match get a helper, so an
                        ' empty result list means nothing changed after syncdate.
                        If lo_emailitems.Count > 0 Then
                            lo_syncemailhelper = New clsEmailSyncHelper
                            lo_syncemailhelper.BaseFolder = subfolder.Name
                            lo_syncemailhelper.EmailParentFolder = subsubfolder.Name
                            lo_syncemailhelper.EamilCollection = lo_emailitems
                            lo_emaillist.Add(lo_syncemailhelper)
                        End If
                    End If

                Next

            End If

        Next
        Return lo_emaillist
    End Function
    ''' <summary>
    ''' Reads a default folder of the requested kind, not the archive folder. OfType keeps only
    ''' ContactItem objects, so any other item type in that folder is silently dropped.
    ''' </summary>
    Public Shared Function gf_GetFolderItems(ByVal _folder As Outlook.OlDefaultFolders) As List(Of Outlook.ContactItem)
        Dim _outlook As Outlook.Application = gf_OutLookApplication()
        Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")
        Dim folder As Outlook.MAPIFolder = _namespace.GetDefaultFolder(_folder)
        Return folder.Items.OfType(Of Outlook.ContactItem)().ToList()
    End Function

    ''' <summary>
    ''' Returns the earliest-starting entry whose MASTEROUTLOOKID equals recID, or Nothing. The LINQ
    ''' Order By sorts again by Start on top of the collection's own sort. It falls back to the
    ''' default calendar when no archive calendar is found.
    ''' </summary>
    Public Shared Function gf_ReccuringMasterAppointment(ByVal recID As String) As Outlook.AppointmentItem
        Dim _outlook As Outlook.Application = gf_OutLookApplication()
        Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        If ao_archifolder Is Nothing Then
            ao_archifolder = _namespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        End If
        Dim sharedItems As Outlook.Items = ao_archifolder.Items
        sharedItems.IncludeRecurrences = True
        sharedItems.Sort("[Start]")


        Dim aptmaseter As Outlook.AppointmentItem = (From t In sharedItems
                                                     Where t.UserProperties("MASTEROUTLOOKID") IsNot Nothing AndAlso
                                                                 t.UserProperties("MASTEROUTLOOKID").Value.ToString = recID
                                                             Order By t.Start
                                                             Select CType(t, Outlook.AppointmentItem)).FirstOrDefault
        Return aptmaseter
    End Function

    ''' <summary>
    ''' Collects entries whose EntryID equals masterEntryID, using one of two strategies. MasteApt
    ''' is consulted only for whether its recurrence pattern has an end date.
    ''' </summary>
    Public Shared Function gf_GetRecurringAppointmentList(ByVal MasteApt As Outlook.AppointmentItem, ByVal masterEntryID As String, ByVal startdate As DateTime, ByVal enddate As DateTime) As List(Of Outlook.AppointmentItem)

        Dim _outlook As Outlook.Application = gf_OutLookApplication()
        Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        If ao_archifolder Is Nothing Then
            ao_archifolder = _namespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        End If
        Dim sharedItems As Outlook.Items = ao_archifolder.Items
        sharedItems.IncludeRecurrences = True
        sharedItems.Sort("[Start]")
        Dim aptlist As New List(Of Outlook.AppointmentItem)
        Dim i As Integer
        ' A series without an end date expands into open-ended occurrences under
        ' IncludeRecurrences. This branch therefore walks the sorted collection by index instead
        ' of materialising it with LINQ.
        If MasteApt.GetRecurrencePattern.NoEndDate Then

            For i = 1 To sharedItems.Count


                ' An entry is kept when its EntryID matches and its Start lies within startdate to
                ' enddate inclusive. Since entries come in Start order, the first entry starting
                ' after enddate proves nothing later can qualify.
                If sharedItems.Item(i).EntryID = masterEntryID AndAlso sharedItems.Item(i).Start >= startdate AndAlso
                    sharedItems.Item(i).Start <= enddate Then
                    aptlist.Add(sharedItems.Item(i))
                ElseIf sharedItems.Item(i).Start > enddate Then
                    ' This Exit For is what ends the walk once starts pass enddate. The loop's
                    ' Count bound is not relied on for that.
                    Exit For
                End If
            Next
        Else
            ' For a series with an end date, the whole expanded collection is filtered in one
            ' query. Only the upper bound enddate is applied; startdate is not used in this
            ' branch.
            aptlist = (From t In sharedItems
                       Where t.EntryID = masterEntryID AndAlso t.Start <= enddate
                       Order By t.Start
                       Select CType(t, Outlook.AppointmentItem)).ToList

        End If
        Return aptlist
    End Function

    ''' <summary>
    ''' Return list of appointments that belong to one recurrence.
    ''' </summary>
    ''' <param name="rec_id">Recurrence id</param>
    ''' <returns>List of appointment items</returns>

    Public Shared Function gf_GetIndvidaulRecurringAppointmentList(ByVal rec_id As String) As List(Of Outlook.AppointmentItem)
        Dim _outlook As Outlook.Application = gf_OutLookApplication()
        Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        If ao_archifolder Is Nothing Then
            ao_archifolder = _namespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        End If

        Dim sharedItems As Outlook.Items = ao_archifolder.Items
        sharedItems.IncludeRecurrences = True
        sharedItems.Sort("[Start]")
        Dim aptlist As List(Of Outlook.AppointmentItem) = (From l In sharedItems
                   Where l.UserProperties("eventRecurrenceid") IsNot Nothing AndAlso
                        l.UserProperties("eventRecurrenceid").Value = rec_id
                   Order By l.Start
                   Select CType(l, Outlook.AppointmentItem)).ToList
        Return aptlist
    End Function
    ''' <summary>
    ''' Return list of appintments which are not synced to archiconcept
    ''' </summary>
    ''' <param name="Outlooksycnid">List of synced entry ids</param>
    Public Shared Function gf_GetNewAppointments(ByVal Outlooksycnid As List(Of String)) As List(Of Outlook.AppointmentItem)
        Dim _outlook As Outlook.Application = gf_OutLookApplication()
        Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        If ao_archifolder Is Nothing Then
            ao_archifolder = _namespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar)
        End If

        ' An appointment is returned if it has no OUTLOOKID, or no Type tag, or its EntryID is not
        ' in Outlooksycnid. The non-short-circuit Or evaluates both sides. An item with OUTLOOKID
        ' and Type whose EntryID is in the list is the only kind excluded.
        Dim aptlist As List(Of Outlook.AppointmentItem) = (From t In ao_archifolder.Items
                                                           Where t.UserProperties("OUTLOOKID") Is Nothing Or
                                                           (t.UserProperties("Type") Is Nothing OrElse
                                                           Outlooksycnid.Contains(t.EntryID) = False)
                                                           Order By t.Start
                                                           Select CType(t, Outlook.AppointmentItem)).ToList

        Return aptlist
    End Function
    ''' <summary>
    ''' Returns archive appointments that carry an ArchiID not listed in the comma-separated ls_id.
    ''' Appointments without ArchiID are never returned.
    ''' </summary>
    Public Shared Function gf_GetAllAppointmentsExcept(ByVal ls_id As String) As List(Of Outlook.AppointmentItem)

        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        Dim ao_appointmentitemlist As New List(Of Outlook.AppointmentItem)
        For Each aptitem As Outlook.AppointmentItem In ao_archifolder.Items
            ' ls_id is split again for every item and matched element by element. With "4,7",
            ' ArchiID 7 is excluded and 17 is kept. With "4, 7", the element is " 7", so ArchiID 7
            ' is kept.
            If aptitem.UserProperties("ArchiID") IsNot Nothing AndAlso ls_id.Split(","c).Contains(aptitem.UserProperties("ArchiID").Value.ToString) = False Then
                ao_appointmentitemlist.Add(aptitem)
            End If
        Next
        Return ao_appointmentitemlist
    End Function

    ''' <summary>
    ''' Function to get recuring tasks
    ''' </summary>
    ''' <param name="lo_masterTask">Master Task</param>
    ''' <returns>Return List of tasks</returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetReccuringTasks(ByVal lo_masterTask As Outlook.TaskItem) As List(Of Outlook.TaskItem)
        ' A non-recurring master yields Nothing rather than an empty list.
        If lo_masterTask.IsRecurring = False Then Return Nothing
        Dim lo_archifolder As Outlook.MAPIFolder
        Dim ls_searchstring As String
        Dim ldt_enddate As Date
        Dim recPatt As Outlook.RecurrencePattern = lo_masterTask.GetRecurrencePattern()
        Dim ldt_startDate As Date = recPatt.PatternStartDate
        Dim lo_sharedItems As Outlook.Items
        ' The search window runs from the pattern start to the pattern end. When the pattern has
        ' no end date, it runs to one month after the current moment.
        ldt_enddate = DateTime.Now.AddMonths(1)
        If recPatt.NoEndDate = False Then
            ldt_enddate = recPatt.PatternEndDate
        End If
        ' Dates go into the Restrict filter through CStr, so their text follows the current
        ' culture's date format.
        ls_searchstring = "([Start] >= '" & CStr(ldt_startDate)
        ls_searchstring &= "' And [Start] <= '" & CStr(ldt_enddate) & "'"
        ls_searchstring &= ")"

        lo_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
        lo_sharedItems = lo_archifolder.Items
        lo_sharedItems.IncludeRecurrences = True
        lo_sharedItems.Sort("[Start]")

        ' Every recurring task starting inside the window is returned, not only those of
        ' lo_masterTask's own series.
        Return (From lst In lo_sharedItems.Restrict(ls_searchstring)
               Where lst.IsRecurring
               Select CType(lst, Outlook.TaskItem)).ToList

    End Function

    ''' <summary>
    ''' Function to get recuring appointments (events)
    ''' </summary>
    ''' <param name="lo_masterAppointment">master appointment</param>
    ''' <returns>returns list of appointments</returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetReccuringAppointmentItems(ByVal lo_masterAppointment As Outlook.AppointmentItem) As List(Of Outlook.AppointmentItem)
        ' Uses the same window and Restrict filter as gf_GetReccuringTasks, here over the archive
        ' calendar with recurrences expanded.
        If lo_masterAppointment.IsRecurring = False Then Return Nothing
        Dim lo_archifolder As Outlook.MAPIFolder
        Dim ls_searchstring As String
        Dim ldt_enddate As Date
        Dim recPatt As Outlook.RecurrencePattern = lo_masterAppointment.GetRecurrencePattern()
        Dim ldt_startDate As Date = recPatt.PatternStartDate
        Dim lo_sharedItems As Outlook.Items
        ldt_enddate = DateTime.Now.AddMonths(1)
        If recPatt.NoEndDate = False Then
            ldt_enddate = recPatt.PatternEndDate
        End If
        ls_searchstring = "([Start] >= '" & CStr(ldt_startDate)
        ls_searchstring &= "' And [Start] <= '" & CStr(ldt_enddate) & "'"
        ls_searchstring &= ")"

        lo_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        lo_sharedItems = lo_archifolder.Items
        lo_sharedItems.IncludeRecurrences = True
        lo_sharedItems.Sort("[Start]")

        ' Besides falling in the window, a recurring item must match the master's pattern
        ' Interval, Occurrences, StartTime and EndTime. Any other series with identical values is
        ' returned too. The master's pattern is fetched again for each comparison.
        Return (From lst In lo_sharedItems.Restrict(ls_searchstring)
               Where lst.IsRecurring AndAlso
               lst.GetRecurrencePattern.Interval = lo_masterAppointment.GetRecurrencePattern.Interval AndAlso
               lst.GetRecurrencePattern.Occurrences = lo_masterAppointment.GetRecurrencePattern.Occurrences AndAlso
               lst.GetRecurrencePattern.StartTime = lo_masterAppointment.GetRecurrencePattern.StartTime AndAlso
               lst.GetRecurrencePattern.EndTime = lo_masterAppointment.GetRecurrencePattern.EndTime
               Select CType(lst, Outlook.AppointmentItem)).ToList


    End Function
    ''' <summary>
    ''' Create Contact in outlook based on following parameters
    ''' </summary>
    ''' <param name="first_name">First name of contact</param>
    ''' <param name="middle_initial">Middle Initial name of contact</param>
    ''' <param name="last_name">Last name of contact</param>
    ''' <param name="name_suffix">Title of contact</param>
    ''' <param name="company_name">Company name of contact</param>
    ''' <param name="job_title">Job title of contact</param>
    ''' <param name="comments">Comment of contact</param>
    ''' <param name="create_date">Creation date of contact</param>
    ''' <param name="created_by_id">Utente who created this contact</param>
    ''' <returns>Return Entry id Of contact</returns>

    Public Shared Function gf_CreateContact(ByVal contact_id As Integer, ByVal first_name As String,
                                            ByVal middle_initial As String, ByVal last_name As String,
                                            ByVal name_suffix As String, ByVal company_name As String,
                                            ByVal job_title As String, ByVal comments As String, ByVal create_date As DateTime, ByVal created_by_id As Integer, ByVal contact_type As String, ByVal la_contactaddress As gAddress?) As String
        ' Only ExecutionEngineException is caught, and it is rethrown, so every failure reaches
        ' the caller.
        Try

            Dim oApp As Outlook.Application = gf_OutLookApplication()
            ' CreateItem makes a standalone contact rather than one added through a folder's
            ' Items.
            Dim lo_contactitem As Outlook.ContactItem = oApp.CreateItem(Outlook.OlItemType.olContactItem)
            Dim lo_archifolder As Outlook.MAPIFolder
            Dim lo_userproperty As Outlook.UserProperty
            With lo_contactitem
                ' The id is written twice: as text in CustomerID and as the ArchiID user property
                ' below. The ArchiID property is what gf_ItemsExists and
                ' gf_ShowContactDetailByArchiContactID search on.
                .CustomerID = contact_id.ToString
                .FirstName = first_name
                .MiddleName = middle_initial
                .LastName = last_name
                .Suffix = name_suffix
                .CompanyName = company_name
                .Profession = contact_type
                .JobTitle = job_title
                ' The address fields are written only when there is an address; Body and the
                ' ArchiID tag are written for every contact.
                If la_contactaddress.HasValue Then
                    .BusinessAddressStreet = la_contactaddress.Value.ls_address1
                    ' ls_address1 goes into both the street and the full business address. The
                    ' city, country, postal code and state assigned after it set those parts
                    ' individually.
                    .BusinessAddress = la_contactaddress.Value.ls_address1
                    .BusinessAddressCity = la_contactaddress.Value.ls_city
                    .BusinessAddressCountry = la_contactaddress.Value.ls_country
                    .BusinessAddressPostalCode = la_contactaddress.Value.ls_zip
                    .BusinessAddressState = la_contactaddress.Value.ls_state
                    .BusinessFaxNumber = la_contactaddress.Value.ls_FaxNo
                    .BusinessHomePage = la_contactaddress.Value.ls_WebPage
                    .BusinessTelephoneNumber = la_contactaddress.Value.ls_PhoneNO
                    .MobileTelephoneNumber = la_contactaddress.Value.ls_Cellur
                    .Email1Address = la_contactaddress.Value.ls_Email
                    .Title = la_contactaddress.Value.ls_Title
                End If

                .Body = comments
                ' Passing False adds ArchiID to this item only, not to the folder's field
                ' definitions. The property is typed text, so the integer id is stored as text
                ' that later ToString comparisons can match.
                lo_userproperty = .UserProperties.Add("ArchiID", Outlook.OlUserPropertyType.olText, False)
                lo_userproperty.Value = contact_id
            End With

            ' The contact is saved first and only then moved into the archive folder, if one
            ' exists; the moved item is the one whose EntryID is returned. Without that folder it
            ' stays where CreateItem saved it.
            lo_contactitem.Save()
            lo_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
            If Not lo_archifolder Is Nothing Then
                lo_contactitem = lo_contactitem.Move(lo_archifolder)
            End If
            Return lo_contactitem.EntryID
        Catch ex As ExecutionEngineException
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Update contact item in outlook based on following parameters.
    ''' </summary>
    ''' <param name="_contact">Outllok contact item</param>
    ''' <param name="first_name">First name of contact</param>
    ''' <param name="middle_initial">Middle Initial name of contact</param>
    ''' <param name="last_name">Last name of contact</param>
    ''' <param name="name_suffix">Title of contact</param>
    ''' <param name="company_name">Company name of contact</param>
    ''' <param name="job_title">Job title of contact</param>
    ''' <param name="comments">Comment of contact</param>
    ''' <param name="create_date">Creation date of contact</param>
    ''' <param name="created_by_id">Utente who created this contact</param>

    Public Shared Sub gf_UpdateContact(ByRef _contact As Outlook.ContactItem, ByVal contact_id As Integer, ByVal first_name As String, ByVal middle_initial As String, ByVal last_name As String, ByVal name_suffix As String, ByVal company_name As String, ByVal job_title As String, ByVal comments As String, ByVal create_date As DateTime, ByVal created_by_id As Integer, ByVal contact_type As String, ByVal la_contactaddress As gAddress?)
        Try
            ' Writes the same fields as gf_CreateContact except the mobile number and the ArchiID
            ' property.
            With _contact
                .CustomerID = contact_id.ToString
                .FirstName = first_name
                .MiddleName = middle_initial
                .LastName = last_name
                .Suffix = name_suffix
                .CompanyName = company_name
                .Profession = contact_type
                .JobTitle = job_title
                If la_contactaddress.HasValue Then
                    .BusinessAddressStreet = la_contactaddress.Value.ls_address1
                    .BusinessAddress = la_contactaddress.Value.ls_address1
                    .BusinessAddressCity = la_contactaddress.Value.ls_city
                    .BusinessAddressCountry = la_contactaddress.Value.ls_country
                    .BusinessAddressPostalCode = la_contactaddress.Value.ls_zip
                    .BusinessAddressState = la_contactaddress.Value.ls_state
                    .BusinessFaxNumber = la_contactaddress.Value.ls_FaxNo
                    .BusinessHomePage = la_contactaddress.Value.ls_WebPage
                    .BusinessTelephoneNumber = la_contactaddress.Value.ls_PhoneNO
                    .Email1Address = la_contactaddress.Value.ls_Email
                    .Title = la_contactaddress.Value.ls_Title

                    ' Body sits inside the address block, so comments are written only when an
                    ' address is supplied. Otherwise the existing body is left unchanged.
                    .Body = comments

                End If
            End With
            ' The contact is saved where it already is; unlike creation, no move into the archive
            ' folder follows.
            _contact.Save()
        Catch ex As ExecutionEngineException
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Create appointment item in outlook based on following parameters
    ''' </summary>
    ''' <param name="lb_alldayevent">Is Event is a all day event</param>
    ''' <param name="li_duration">Duration Of Event</param>
    ''' <param name="ld_startdatetime">Start Datetime of Event</param>
    ''' <param name="ld_enddatetime">End Datetime of Event</param>
    ''' <param name="ls_subject">Subject for Event</param>
    ''' <param name="ls_description">Description for Event</param>
    ''' <param name="ls_eventattendee">Event Attendees</param>
    ''' <param name="li_eventID">event id</param>
    ''' <returns>Returns Entryid of created event</returns>

    Public Shared Function gf_CreateAppointment(ByVal lb_alldayevent As String, ByVal li_duration As String,
                                                ByVal ld_startdatetime As DateTime, ByVal ld_enddatetime As DateTime?, ByVal ls_subject As String, ByVal ls_description As String,
                                                ByVal ls_eventattendee As String, ByVal li_eventID As String) As String

        ' gf_GetAppointment returns the archive appointment whose OUTLOOKID equals li_eventID, or
        ' a newly added one. This call therefore updates an existing appointment as well as
        ' creating new ones.
        Dim lo_apptitem As Outlook.AppointmentItem = gf_GetAppointment(li_eventID)
        With lo_apptitem
            .Subject = ls_subject
            .Body = ls_description
            .Start = ld_startdatetime
            ' End is written only when it is later than the start. Otherwise the item keeps
            ' whatever end it had after Start was set.
            If ld_enddatetime.HasValue AndAlso ld_enddatetime > ld_startdatetime Then
                .End = ld_enddatetime
            End If
            If Not String.IsNullOrEmpty(lb_alldayevent) Then
                ' The flag arrives as text and Val takes its leading number: "1" gives True, while
                ' "0" or a non-numeric string gives False.
                .AllDayEvent = Val(lb_alldayevent) > 0
            End If
            If Not String.IsNullOrEmpty(li_duration) Then
                ' The duration arrives in hours and is stored in minutes, so "1.5" becomes 90. It
                ' is applied after End and so decides the final end time. Start 9:00 with End
                ' 11:00 and duration "1" ends at 10:00.
                .Duration = Val(li_duration) * 60
            End If
            .OptionalAttendees = ls_eventattendee
            ' Reminders are switched off on every appointment written here.
            .ReminderSet = False
        End With
        lo_apptitem.Save()

        ' The EntryID is read after Save, so it belongs to the persisted item in the archive
        ' calendar.
        Return lo_apptitem.EntryID
    End Function
    ''' <summary>
    ''' Create Task in Outlook based on following parameters
    ''' </summary>
    ''' <param name="ls_subject">Subject (title of task)</param>
    ''' <param name="ls_description">Description of task</param>
    ''' <param name="ld_startdatetime">Start Date Of task</param>
    ''' <param name="lb_statuscomleted">Status complete flag</param>
    ''' <param name="ld_enddatetime">End date of task</param>
    ''' <param name="ls_owner">Task owner</param>
    ''' <param name="ls_attendee">T ask attendee</param>
    ''' <param name="li_eventID">Task id </param>
    ''' <returns>return task entryid</returns>
    Public Shared Function gf_CreateTask(ByVal ls_subject As String, ByVal ls_description As String,
                                         ByVal ld_startdatetime As DateTime, ByVal lb_statuscomleted As Boolean,
                                         ByVal ld_enddatetime As DateTime?,
                                            ByVal ls_owner As String, ByVal ls_attendee As String, ByVal li_eventID As String) As String
        ' gf_GetTask reuses the archive task with OUTLOOKID li_eventID or adds a new one, so this
        ' call both updates and creates.
        Dim lo_taskitem As Outlook.TaskItem = gf_GetTask(li_eventID)
        With lo_taskitem
            .Subject = ls_subject
            .Body = ls_description
            .StartDate = ld_startdatetime
            If lb_statuscomleted Then
                .Status = Outlook.OlTaskStatus.olTaskComplete
            Else
                .Status = Outlook.OlTaskStatus.olTaskInProgress
            End If
            ' Reading back Status is equivalent to testing lb_statuscomleted. The due date is set
            ' only for completed tasks whose end is later than the start. An in-progress task
            ' keeps its previous DueDate.
            If .Status = Outlook.OlTaskStatus.olTaskComplete Then
                If ld_enddatetime.HasValue AndAlso ld_enddatetime > ld_startdatetime Then
                    .DueDate = ld_enddatetime.Value
                End If
            End If
            .Owner = ls_owner
            ' Attendees are stored as the task's contact names text.
            .ContactNames = ls_attendee
        End With
        lo_taskitem.Save()

        Return lo_taskitem.EntryID
    End Function

    ''' <summary>
    ''' Function to check item is exists in outlook 
    ''' </summary>
    ''' <param name="ls_item_id">Archi concept id</param>
    ''' <param name="li_itemtype">Item type(ie.Appointment,Contact, task, Email , etc )</param>
    ''' <returns>True if item found , else false</returns>
    Public Shared Function gf_ItemsExists(ByVal ls_item_id As String, ByVal li_itemtype As Outlook.OlItemType) As Boolean
        Try

            ' Nothing returned from a Boolean function becomes False, so an empty id reports the
            ' item as absent.
            If String.IsNullOrEmpty(ls_item_id) Then Return Nothing
            Dim _outlook As Outlook.Application = gf_OutLookApplication()
            Dim _namespace As Outlook.NameSpace = _outlook.GetNamespace("mapi")
            Dim ao_archifolder As Outlook.MAPIFolder = Nothing

            ' Appointments, tasks and contacts are searched by ArchiID among the archive folder's
            ' top-level items. Mail and any other type skip the Select and report False.
            Select Case li_itemtype

                Case Outlook.OlItemType.olAppointmentItem
                    ao_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
                    For Each lo_item As Outlook.AppointmentItem In ao_archifolder.Items
                        If lo_item.UserProperties("ArchiID") IsNot Nothing AndAlso lo_item.UserProperties("ArchiID").Value.ToString = ls_item_id Then

                            Return True
                        End If
                    Next
                Case Outlook.OlItemType.olTaskItem
                    ao_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
                    For Each lo_item As Outlook.TaskItem In ao_archifolder.Items
                        If lo_item.UserProperties("ArchiID") IsNot Nothing AndAlso lo_item.UserProperties("ArchiID").Value.ToString = ls_item_id Then

                            Return True
                        End If
                    Next
                Case Outlook.OlItemType.olContactItem
                    ao_archifolder = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
                    For Each lo_item As Outlook.ContactItem In ao_archifolder.Items
                        If lo_item.UserProperties("ArchiID") IsNot Nothing AndAlso lo_item.UserProperties("ArchiID").Value.ToString = ls_item_id Then

                            Return True
                        End If
                    Next

            End Select

            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Function to get contact item based on outlook id
    ''' </summary>
    ''' <param name="outlookid">Outook id (Archi concept id)</param>
    ''' <returns>Outlook contact iem</returns>
    Public Shared Function gf_GetContact(ByVal outlookid As String) As Outlook.ContactItem
        ' Searches archive contacts by OUTLOOKID. When the id is empty or unmatched, it adds a new
        ' contact to that folder.
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)

        If Not String.IsNullOrEmpty(outlookid) Then
            For Each _contact As Outlook.ContactItem In ao_archifolder.Items
                If _contact.UserProperties("OUTLOOKID") IsNot Nothing AndAlso
                    _contact.UserProperties("OUTLOOKID").Value.ToString = outlookid Then

                    Return _contact

                End If
            Next
        End If
        ' Items.Add places the contact in the archive folder but does not save it. The caller is
        ' expected to fill it and call Save.
        Dim lo_contact As Outlook.ContactItem = ao_archifolder.Items.Add(Outlook.OlItemType.olContactItem)


        ' Type, OUTLOOKID and ArchiOS are passed as name/value pairs to lf_SetObjectProperties.
        ' OUTLOOKID receives outlookid even when it is empty.
        lf_SetObjectProperties(lo_contact, "Type", "New")
        lf_SetObjectProperties(lo_contact, "OUTLOOKID", outlookid)
        lf_SetObjectProperties(lo_contact, "ArchiOS", "NEW")

        Return lo_contact
    End Function
    ''' <summary>
    ''' Function ta creae appointment item  based on outlookid
    ''' </summary>
    ''' <param name="outlookid">Outlook id (Archi concept id)</param>
    ''' <returns>Return oiutlook appointment item</returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetAppointment(ByVal outlookid As String) As Outlook.AppointmentItem
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olAppointmentItem)
        Dim _appt As Outlook.AppointmentItem = Nothing

        ' The query has no Select clause, so FirstOrDefault yields the matching item itself, or
        ' Nothing. It reads top-level calendar items without recurrence expansion.
        If Not String.IsNullOrEmpty(outlookid) Then
            _appt = (From t In ao_archifolder.Items
                     Where t.UserProperties("OUTLOOKID") IsNot Nothing AndAlso
                           t.UserProperties("OUTLOOKID").Value.ToString = outlookid).FirstOrDefault
        End If
        If Not _appt Is Nothing Then Return _appt

        ' The new appointment is added to the archive calendar unsaved. gf_CreateAppointment fills
        ' it and calls Save.
        Dim lo_apt As Outlook.AppointmentItem = ao_archifolder.Items.Add(Outlook.OlItemType.olAppointmentItem)

        lf_SetObjectProperties(lo_apt, "Type", "New")
        lf_SetObjectProperties(lo_apt, "OUTLOOKID", outlookid)
        lf_SetObjectProperties(lo_apt, "ArchiOS", "NEW")


        Return lo_apt
    End Function


    ''' <summary>
    ''' Funciton to get outlook task item
    ''' </summary>
    ''' <param name="outlookid">Outlook id ( Archi concept id)</param>
    ''' <returns>Return oiutlook task item</returns>

    Public Shared Function gf_GetTask(ByVal outlookid As String) As Outlook.TaskItem
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)

        If Not String.IsNullOrEmpty(outlookid) Then
            ' The first task whose OUTLOOKID text equals outlookid is returned as is; an empty
            ' outlookid skips the search entirely.
            For Each _tsk As Outlook.TaskItem In ao_archifolder.Items
                If _tsk.UserProperties("OUTLOOKID") IsNot Nothing AndAlso
                    _tsk.UserProperties("OUTLOOKID").Value.ToString = outlookid Then

                    Return _tsk

                End If
            Next
        End If

        ' A new task is added unsaved to the archive folder, with Type, OUTLOOKID and ArchiOS tags set.
        Dim lo_tsk As Outlook.TaskItem = ao_archifolder.Items.Add(Outlook.OlItemType.olTaskItem)

        lf_SetObjectProperties(lo_tsk, "Type", "New")
        lf_SetObjectProperties(lo_tsk, "OUTLOOKID", outlookid)
        lf_SetObjectProperties(lo_tsk, "ArchiOS", "NEW")

        Return lo_tsk
    End Function

#Region "Load and view existing items in outlook when an item is double clicked"
    ''' <summary>
    ''' Function to get existing Contact Item in outlook using 
    ''' Archi Contact ID (as saved with user Property)
    ''' </summary>
    ''' <param name="ls_contactID">Value of Archi Contact ID against each item </param>
    ''' <returns>True if successful in opening the item or false</returns>
    Public Shared Function gf_ShowContactDetailByArchiContactID(ByVal ls_contactID As String) As Boolean
        ' Opens the first contact whose ArchiID equals ls_contactID, falling back to the default
        ' Contacts folder when no archive contacts folder is found.
        Dim sharedItems As Outlook.Items = Nothing
        Dim ao_outlookApp As Outlook.Application = gf_OutLookApplication()
        Dim ao_namespace As Outlook.NameSpace = ao_outlookApp.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olContactItem)

        If ao_archifolder Is Nothing Then
            sharedItems = ao_namespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts).Items
        Else
            sharedItems = ao_archifolder.Items
        End If

        For Each Item As Outlook.ContactItem In sharedItems
            If Item.UserProperties("ArchiID") IsNot Nothing AndAlso Item.UserProperties("ArchiID").Value.ToString = ls_contactID Then
                ' GetInspector opens the contact's window and Activate brings it to the front. The
                ' method then returns True without checking for further matches.
                Item.GetInspector.Activate()
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Function to get existing Email in Outlook using Archi Email ID
    ''' </summary>
    ''' <param name="ls_EmailID">Archi Email ID</param>
    ''' <returns>If Success, True else false</returns>
    Public Shared Function gf_ShowEmailDetailByID(ByVal ls_EmailID As Guid) As Boolean
        Dim as_namespace As String = String.Empty
        Dim lb_deleted As Boolean = False
        Dim sharedFolder As Outlook.MAPIFolder = Nothing
        ' The folder to search comes from clsEmail.gf_GetMailFolder for this id. as_namespace and
        ' lb_deleted are passed along, but their values are not read afterwards here.
        sharedFolder = clsEmail.gf_GetMailFolder(ls_EmailID, as_namespace, lb_deleted)
        For Each item As Outlook.MailItem In sharedFolder.Items
            ' ArchiID is compared with Guid.ToString, the lowercase hyphenated form. A stored id
            ' in any other format, such as uppercase or with braces, will not match.
            If item.UserProperties("ArchiID") IsNot Nothing AndAlso item.UserProperties("ArchiID").Value.ToString = ls_EmailID.ToString Then
                item.GetInspector.Activate()
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Uses the same folder lookup and ArchiID comparison as gf_ShowEmailDetailByID. It returns the
    ''' first matching mail, or Nothing when there is none.
    ''' </summary>
    Public Shared Function gf_GetEmailByID(ByVal ls_EmailID As Guid) As Outlook.MailItem
        Dim _item As Outlook.MailItem = Nothing
        Dim as_namespace As String
        Dim lb_deleted As Boolean = False
        Dim sharedFolder As Outlook.MAPIFolder = Nothing
        sharedFolder = clsEmail.gf_GetMailFolder(ls_EmailID, as_namespace, lb_deleted)
        For Each item As Outlook.MailItem In sharedFolder.Items
            If item.UserProperties("ArchiID") IsNot Nothing AndAlso item.UserProperties("ArchiID").Value.ToString = ls_EmailID.ToString Then
                _item = item
                Return _item
            End If
        Next
        Return _item
    End Function

    ''' <summary>
    ''' Function to get existing Task in Outlook using Archi Event ID
    ''' </summary>
    ''' <param name="ls_EventID">Archi Event ID</param>
    ''' <returns>If Success, True else false</returns>
    Public Shared Function gf_ShowTaskDetailByArchiEventID(ByVal ls_EventID As String) As Boolean
        ' Opens the first task whose ArchiID equals ls_EventID, falling back to the default Tasks
        ' folder when no archive task folder is found.
        Dim sharedItems As Outlook.Items = Nothing
        Dim ao_outlookApp As Outlook.Application = gf_OutLookApplication()
        Dim ao_namespace As Outlook.NameSpace = ao_outlookApp.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olTaskItem)
        If ao_archifolder Is Nothing Then
            sharedItems = ao_namespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderTasks).Items
        Else
            sharedItems = ao_archifolder.Items
        End If
        For Each Item As Outlook.TaskItem In sharedItems
            If Item.UserProperties("ArchiID") IsNot Nothing AndAlso Item.UserProperties("ArchiID").Value.ToString = ls_EventID Then
                Item.GetInspector.Activate()
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Function to create a new email Inspector object of the type item provided.
    ''' </summary>
    ''' <param name="ls_EmailID">Archi Email ID</param>
    ''' <returns>The new mail item</returns>
    Public Shared Function gf_CreateNewEmail(ByVal ls_EmailID As String) As Outlook.MailItem

        Dim ao_outlookApp As Outlook.Application = gf_OutLookApplication()
        Dim ao_namespace As Outlook.NameSpace = ao_outlookApp.GetNamespace("mapi")
        Dim ao_archifolder As Outlook.MAPIFolder = gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
        ' The mail is created through CreateItem, so it is not placed in the archive mail folder.
        Dim lo_Item As Outlook.MailItem = ao_outlookApp.CreateItem(Outlook.OlItemType.olMailItem)
        ' The parameter's value becomes the recipient line of the new mail.
        lo_Item.To = ls_EmailID

        ' Display(True) shows the mail modally, so this call blocks until the window is closed and
        ' only then returns the item.
        lo_Item.Display(True)
        Return lo_Item
    End Function
#End Region
End Class
