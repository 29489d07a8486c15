' Links Outlook contacts, appointments, tasks and mail with a database reached over OleDb, and
' serves as the shared base for that sync work. All state declared here sits in Shared fields:
' folder names, user and client ids, and the one Outlook item currently open (go_ItemType plus
' go_ContactItem, go_Appointment or go_Task). lf_ItemClose prompts the user about that item, and
' lf_ItemSaved writes it to the database through clsElriTecHelper. gf_GetArchiFolder finds or
' creates the sync folders, and lf_GetOutlookItemID finds items by their OUTLOOKID user property.
' Callers need Register before any failure path runs, gf_SetBaseFolder before folder lookups, and
' gf_SetServerTimeDiff before the priority checks that compare modification times.
Imports Microsoft.Office.Interop.Outlook
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Data.SqlClient

''' <summary>
''' Every field, property and method is Shared, so the whole process sees one copy of this state.
''' Only one open Outlook item can be tracked at a time through the go_ fields.
''' </summary>
Public Class clsAOGeneral
    Inherits AoOutlookRegistry
#Region "Class Variables"

    ''' <summary>
    ''' lf_ItemClose sets this to True when the user answers No, and lf_ItemSaved then returns at
    ''' once without writing. No code in this class sets it back to False.
    ''' </summary>
    Protected Shared go_DonotSaveItem As Boolean = False

    ''' <summary>
    ''' Decides which of go_ContactItem, go_Task or go_Appointment lf_ItemClose and lf_ItemSaved
    ''' read. It must agree with whichever of those fields was last assigned, because the other two
    ''' are not checked.
    ''' </summary>
    Protected Shared go_ItemType As OlItemType
    ''' <summary>
    ''' Picks the prompt text in lf_GetMessagePrompt. lf_ItemSaved puts it back to EditedRecord
    ''' after a contact, task or tagged appointment is written, so only the first save of a new item
    ''' shows the new-record prompt.
    ''' </summary>
    Protected Shared gi_RecordType As enm_RecordType = enm_RecordType.EditedRecord
    ''' <summary>
    ''' Database event id used by lf_ItemSaved for gf_UpdateEvent and for the attendee calls.
    ''' Assigning Nothing to an Integer gives 0.
    ''' </summary>
    Protected Shared gi_ItemID As Integer = Nothing

    Protected Shared go_ContactItem As ContactItem
    Protected Shared go_AOContact As Contact
    ''' <summary>
    ''' The side that wins when merged field values differ (see lf_GetMergeVale). It defaults to
    ''' ElriTec.
    ''' </summary>
    Protected Shared go_RecordPr As Enm_RecordPeriority = Enm_RecordPeriority.ElriTec

    Protected Shared go_addressid As Integer = Nothing
    Protected Shared go_Appointment As AppointmentItem = Nothing
    Protected Shared go_Task As TaskItem = Nothing

    ''' <summary>
    ''' When True, lf_ItemSaved writes an item to the database even when Outlook reports it as
    ''' already saved.
    ''' </summary>
    Protected Shared gb_syncprocess As Boolean = False
    ''' <summary>False during a one-way sync: where Outlook's side would win (go_RecordPr), ElriTec's does.</summary>
    Protected Shared gb_TwoWaySync As Boolean = True

    ''' <summary>
    ''' Cached Outlook application, created once by gf_OutLookApplication and reused for every
    ''' folder lookup.
    ''' </summary>
    Protected Shared ls_OutlookApp As Application = Nothing
    Private Shared go_newmail As MailItem = Nothing
    Private Shared _contactFolder As MAPIFolder = Nothing
    Public Shared gb_ShowLogErrMsg As Boolean = True
    ''' <summary>
    ''' Name of the top-level Outlook store that gf_GetArchiFolder searches first. gf_SetBaseFolder
    ''' may replace it from the user's sync option, and gf_GetArchiFolder rewrites it to "Outlook
    ''' Data File" when it falls back to that store.
    ''' </summary>
    Public Shared gs_OutlookBaseFolderName As String = "Personal Folders"
    ''' <summary>
    ''' The folder-name defaults below are swapped for another set by gf_SetBaseFolder when the
    ''' database reports version "1".
    ''' </summary>
    Public Shared gs_AOEOFolder As String = "ElriTec"
    Private Shared ls_archiContactFolderNameInOutlook As String = "ElriTec Contacts"
    Private Shared ApplicationFolderNameInOutlook As String = "ElriTec"
    Private Shared ls_archiAppointmentFolderNameInOutlook As String = "ElriTec Calendar"
    Private Shared ls_archiTaskFolderNameInOutlook As String = "ElriTec Tasks"
    ''' <summary>
    ''' This default matches ApplicationFolderNameInOutlook, so gf_GetArchiFolder returns the
    ''' application folder itself for mail items.
    ''' </summary>
    Private Shared ls_archiEamilFolderNameInOutlook As String = "ElriTec"
    ''' <summary>
    ''' Read through GlobalOlClientID. lf_ItemSaved passes it as the owner id when it creates task
    ''' attendees.
    ''' </summary>
    Private Shared li_olclientID As Long = 1
    Private Shared ls_basevalue As Object = "Software\BRINOMEX\"
    Private Shared AOVKEY As String = "AO2011"
    Public Shared gs_AppName As String = "ElriTec"
    Public Shared gs_MessageBoxTitle As Object = "ElriTec Outlook Sync Application"
    ''' <summary>
    ''' The two prompts below are read and written through the Object-typed gs_NewRecordSaveMessage
    ''' and gs_EditedRecordMessage properties.
    ''' </summary>
    Private Shared ls_NewRecordSaveMessage As String = "Do you want to save this record in outLook?"
    Private Shared ls_EditedRecordMessage As String = "Do you want to save the changes?"

#End Region

    Protected Shared ls_OutlookID As String

#Region "RegistrySettings"

    ''' <summary>
    ''' One connection and one command are shared by the whole process. gf_BuildConnection,
    ''' gf_OpenElriTecConnection and gf_InitializeElriTecCommand fill these on first use.
    ''' </summary>
    Public Shared ElriTecConnection As OleDbConnection = Nothing
    Public Shared ElriTecCommand As OleDbCommand = Nothing

    'for connecting on demand 
    Public Shared gsElriTecConnectionString As String

#Region "Outlook Register Event"
    Public Shared Event OnAOOutlookError As AOOutlookErrorDelegate
    Public Shared Event OnAOOutlookSyncPrograss As AOOutlookSyncingPrograssDelegate
    ''' <summary>
    ''' Multicast delegate that RegisterForSyncPrograss appends to, kept apart from the declared
    ''' events above.
    ''' </summary>
    Public Shared AOOutlookSyncInPrograss As AOOutlookSyncingPrograssDelegate
    ''' <summary>
    ''' Filled by Register. The Catch blocks in this class invoke it directly rather than through
    ''' RaiseEvent, so Register has to be called before any of those failure paths can run.
    ''' </summary>
    Protected Shared OnAOOutlookErrorEvnt As AOOutlookErrorDelegate

    ''' <summary>
    ''' Delegate.Combine appends objSecond to the invocation list, and combining with a Nothing list
    ''' yields objSecond alone. Registering the same handler twice makes it run twice per error.
    ''' </summary>
    Public Shared Sub Register(ByVal objSecond As AOOutlookErrorDelegate)
        OnAOOutlookErrorEvnt = CType([Delegate].Combine(OnAOOutlookErrorEvnt, objSecond), AOOutlookErrorDelegate)
    End Sub
#End Region

#End Region

#Region "Namespace Variables"

    Private Shared ls_KeepArachiContactInSeperateFolder As Boolean

    ''' <summary>
    ''' The Keep… flags in this region decide, in gf_GetArchiFolder, whether a type gets its own
    ''' subfolder. When a flag is False, gf_GetArchiFolder returns Nothing for that type.
    ''' </summary>
    Public Shared Property KeepArachiContactInSeperateFolder() As Boolean
        Get
            Return ls_KeepArachiContactInSeperateFolder
        End Get
        Set(ByVal value As Boolean)
            ls_KeepArachiContactInSeperateFolder = value
        End Set
    End Property

    Public Shared Property ArchiContactFolderNameInOutlook() As String
        Get
            Return ls_archiContactFolderNameInOutlook
        End Get
        Set(ByVal value As String)
            ls_archiContactFolderNameInOutlook = value
        End Set
    End Property

    Private Shared lb_keepArchiAppointmentInSeperateFolere As Boolean

    Public Shared Property KeepArchiAppointmentInSeperaterFolder() As Boolean
        Get
            Return lb_keepArchiAppointmentInSeperateFolere
        End Get
        Set(ByVal value As Boolean)
            lb_keepArchiAppointmentInSeperateFolere = value
        End Set
    End Property

    Public Shared Property ApplicationFolderName() As String
        Get
            Return ApplicationFolderNameInOutlook
        End Get
        Set(ByVal value As String)
            ApplicationFolderNameInOutlook = value
        End Set
    End Property
    Public Shared Property ArchiAppointmentFolderNameInOutlook() As String
        Get
            Return ls_archiAppointmentFolderNameInOutlook
        End Get

        Set(ByVal value As String)
            ls_archiAppointmentFolderNameInOutlook = value
        End Set
    End Property

    Private Shared lb_keepArchiTasksInSeperateFolere As Boolean

    Public Shared Property KeepArchiTasksInSeperaterFolder() As Boolean
        Get
            Return lb_keepArchiTasksInSeperateFolere
        End Get
        Set(ByVal value As Boolean)
            lb_keepArchiTasksInSeperateFolere = value
        End Set
    End Property

    Public Shared Property ArchiTaskFolderNameInOutlook() As String
        Get
            Return ls_archiTaskFolderNameInOutlook
        End Get
        Set(ByVal value As String)
            ls_archiTaskFolderNameInOutlook = value
        End Set
    End Property

    Public Shared Property ArchiEmailFolderNameInOutlook() As String
        Get
            Return ls_archiEamilFolderNameInOutlook
        End Get
        Set(ByVal value As String)
            ls_archiEamilFolderNameInOutlook = value
        End Set
    End Property

    Public Shared Property GlobalOlClientID() As Long
        Get
            Return li_olclientID
        End Get
        Set(ByVal value As Long)
            li_olclientID = value
        End Set
    End Property

    Private Shared li_userID As Guid
    ''' <summary>
    ''' Keys the user-option lookup in gf_SetBaseFolder, the sync dates and the deleted-item query.
    ''' It stays Guid.Empty until set.
    ''' </summary>
    Public Shared Property GlobalUserID() As Guid
        Get
            Return li_userID
        End Get
        Set(ByVal value As Guid)
            li_userID = value
        End Set
    End Property

    Private Shared gcontactID As Guid
    Public Shared Property GlobalUserContactID() As Guid
        Get
            Return gcontactID
        End Get
        Set(ByVal value As Guid)
            gcontactID = value
        End Set
    End Property

    Private Shared li_currentemilid As Integer

    ''' <summary>
    ''' Built on each read from ls_basevalue followed by AOVKEY, so setting AoVersion changes the
    ''' key that is returned. The private setter discards its value.
    ''' </summary>
    Public Shared Property KeyBaseValue() As String
        Get
            Return CType(ls_basevalue & AOVKEY, String)
        End Get
        Private Set(ByVal value As String)

        End Set
    End Property

    Public Shared Property AoVersion() As String
        Get
            Return AOVKEY
        End Get
        Set(ByVal value As String)
            AOVKEY = value
        End Set
    End Property

#Region "properties"

    ''' <summary>
    ''' Typed Object, but the setter converts to String with CType, so a value that cannot convert
    ''' throws there.
    ''' </summary>
    Public Shared Property gs_EditedRecordMessage As Object
        Get
            Return ls_EditedRecordMessage
        End Get
        Set(ByVal value As Object)
            ls_EditedRecordMessage = CType(value, String)
        End Set
    End Property

    Public Shared Property gs_NewRecordSaveMessage As Object
        Get
            Return ls_NewRecordSaveMessage
        End Get
        Set(ByVal value As Object)
            ls_NewRecordSaveMessage = CType(value, String)
        End Set
    End Property


#End Region


#End Region

    ''' <summary>
    ''' Appends the subscriber to AOOutlookSyncInPrograss with Delegate.Combine, the same way
    ''' Register builds the error list.
    ''' </summary>
    Public Shared Sub RegisterForSyncPrograss(ByVal subscriber As AOOutlookSyncingPrograssDelegate)
        AOOutlookSyncInPrograss = CType([Delegate].Combine(AOOutlookSyncInPrograss, subscriber), AOOutlookSyncingPrograssDelegate)
    End Sub

    ''' <summary>
    ''' Must run before gf_GetArchiFolder, because it rewrites the folder names and titles that the
    ''' lookup and messages use.
    ''' </summary>
    Public Shared Sub gf_SetBaseFolder()

        Try

            '********** Getting the syn option for user
            Dim ldt_syncuser As DataTable = clsElriTecHelper.gf_GetUserSyncOption(GlobalUserID)
            If ldt_syncuser IsNot Nothing AndAlso ldt_syncuser.Rows.Count > 0 Then
                ' Only the first row of the user's sync option is read. A blank or whitespace-only
                ' outlook_folder keeps the current base folder name.
                Dim ls_fname As String = ldt_syncuser.Rows(0)("outlook_folder").ToString.Trim
                If Not String.IsNullOrEmpty(ls_fname) Then
                    gs_OutlookBaseFolderName = ls_fname
                End If
            End If
            '***********
            Dim ls_eoVersion As String = clsElriTecHelper.gf_GetEOVersion
            ' Only the exact trimmed value "1" switches every folder name, the dialog title and
            ' gs_AppName to the other set. Any other value leaves the defaults in place.
            If Not String.IsNullOrEmpty(ls_eoVersion) AndAlso ls_eoVersion.Trim = "1" Then
                'if its a EO dataabse then run the folders for EO
                ApplicationFolderNameInOutlook = "EngineerOffice"
                ls_archiEamilFolderNameInOutlook = "EngineerOffice"
                '****************
                ls_archiTaskFolderNameInOutlook = "EngineerOffice Tasks"
                ls_archiAppointmentFolderNameInOutlook = "EngineerOffice Calendar"
                ls_archiContactFolderNameInOutlook = "EngineerOffice Contacts"
                gs_MessageBoxTitle = "EngineerOffice Outlook Sync Application"
                gs_AppName = "EngineerOffice"
            End If
        Catch ex As System.Exception
        End Try
    End Sub

#Region "ElriTec Error Functionology"

#End Region

#Region "ElriTec Connection  Functionology"

    ''' <summary>
    ''' Each call replaces the shared connection with a new unopened one, or with Nothing when no
    ''' connection string has been set.
    ''' </summary>
    Public Shared Function gf_BuildConnection() As OleDbConnection
        If Not String.IsNullOrEmpty(gsElriTecConnectionString) Then
            ElriTecConnection = New OleDbConnection(gsElriTecConnectionString)
        Else
            ElriTecConnection = Nothing
        End If
        Return ElriTecConnection
    End Function

    Public Shared Function gf_OpenElriTecConnection() As Boolean
        Try

            ' A connection is built only when none exists. If gsElriTecConnectionString is empty,
            ' ElriTecConnection stays Nothing, reading State throws, and control moves to the
            ' Catch below.
            If ElriTecConnection Is Nothing Then
                gf_BuildConnection()
            End If
            ' Open is skipped for any state other than Closed, so an already-open connection is
            ' reused as is.
            If ElriTecConnection.State = ConnectionState.Closed Then ElriTecConnection.Open()
            Return True
        Catch ex As System.Exception
            OnAOOutlookErrorEvnt("gf_OpenElriTecConnection", New AOOutlookErrArgs("ConnectinString:" & gsElriTecConnectionString & Environment.NewLine & ex.ToString))
            MessageBox.Show("Sync tool is unable to connect with " & gs_AppName & " database. Please make sure it is running.", gs_MessageBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            Environment.Exit(0)
            Return False
        End Try
    End Function

    Public Shared Function gf_InitializeElriTecCommand() As Boolean
        Try

            ' The command is created once and bound to the shared connection. Later calls return
            ' True without touching it.
            If ElriTecCommand Is Nothing Then
                If gf_OpenElriTecConnection() Then ElriTecCommand = ElriTecConnection.CreateCommand()
            End If
            Return True
        Catch ex As System.Exception
            OnAOOutlookErrorEvnt("gf_OpenElriTecConnection", New AOOutlookErrArgs(ex.ToString))

            Environment.Exit(0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hands every caller the same shared command, with its parameters, type and text reset. A
    ''' caller has to finish with it before the next gf_GetCommand call clears it.
    ''' </summary>
    Public Shared Function gf_GetCommand() As OleDbCommand
        Try
            If gf_InitializeElriTecCommand() Then
                ElriTecCommand.Parameters.Clear()
                ElriTecCommand.CommandType = CommandType.Text
                ElriTecCommand.CommandText = String.Empty
                Return ElriTecCommand
            Else
                Return Nothing
            End If
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function
#End Region


#Region "MicroSoft Office Opener"

    ''' <summary>
    ''' Creates the Outlook application on first use and caches it in ls_OutlookApp. If creation
    ''' fails, the error is reported, a message is shown and the process exits, so the method only
    ''' returns to its caller with an instance.
    ''' </summary>
    Public Shared Function gf_OutLookApplication() As Application
        If ls_OutlookApp Is Nothing Then
            Try
                ls_OutlookApp = New ApplicationClass
            Catch ex As System.Exception
                OnAOOutlookErrorEvnt("gf_OutLookApplication", New AOOutlookErrArgs(ex.ToString))

                MessageBox.Show("Sync tool was unable to connect with  outlook on this system. Please make sure it is running.", gs_MessageBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Environment.Exit(0)
            End Try
        Else

        End If
        Return ls_OutlookApp
    End Function

#End Region

#Region "General Outlook Functionology"


    '_____________________________________MainFunctions
    'Open='Archi contact folder'
    'in Outlook
    'Input='general Outlook'

    Public Shared Function gf_GetArchiFolder(ByVal le_ItemType As Microsoft.Office.Interop.Outlook.OlItemType) As Microsoft.Office.Interop.Outlook.MAPIFolder
        ' Finds the application folder under the configured store, creating it if it is missing,
        ' and then resolves the subfolder for the requested item type. For example, with the
        ' defaults and contacts kept separate, it returns "Personal Folders" > "ElriTec" >
        ' "ElriTec Contacts" and creates any missing level on the way.
        Dim lo_MapiFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        Dim lo_Folders As Microsoft.Office.Interop.Outlook.Folders = gf_OutLookApplication.GetNamespace("MAPI").Folders
        Dim lo_DestFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
        For Each lo_Mf As Microsoft.Office.Interop.Outlook.MAPIFolder In lo_Folders
            If lo_Mf.Name = gs_OutlookBaseFolderName Then
                ' DefaultIfEmpty.First yields Nothing when no child folder has the application
                ' folder name, which triggers the Add below. The new folder is created with the
                ' inbox (mail) folder type.
                lo_DestFolder = (From fld In lo_Mf.Folders
                            Where fld.name = ApplicationFolderName
                            Select fld).DefaultIfEmpty.First
                If lo_DestFolder Is Nothing Then
                    lo_DestFolder = lo_Mf.Folders.Add(ApplicationFolderName, OlDefaultFolders.olFolderInbox)
                Else
                End If
                ' The search stops at the first store with a matching name, even if a folder was
                ' created in it.
                Exit For
            End If
        Next
        'check for postuguess outlook

        If lo_DestFolder Is Nothing Then
            ' Fallback store: the comparison ignores case and surrounding spaces. Rewriting
            ' gs_OutlookBaseFolderName means later calls match this store in the first loop.
            For Each lo_Mf As Microsoft.Office.Interop.Outlook.MAPIFolder In lo_Folders
                If lo_Mf.Name.ToUpper.Trim = "Outlook Data File".ToUpper.Trim Then
                    gs_OutlookBaseFolderName = "Outlook Data File"
                    lo_DestFolder = (From fld In lo_Mf.Folders
                                     Where fld.name = ApplicationFolderName
                                     Select fld).DefaultIfEmpty.First
                    If lo_DestFolder Is Nothing Then
                        lo_DestFolder = lo_Mf.Folders.Add(ApplicationFolderName, OlDefaultFolders.olFolderInbox)
                    Else
                    End If
                    Exit For
                End If
            Next
        End If
        'check for postuguess outlook
        If lo_DestFolder Is Nothing Then
            ' If neither store exists, the user is told to check the sync folder setting and the
            ' process ends, so code after this point always has lo_DestFolder set.
            MessageBox.Show("Sync tool cannot find the specified outlook folder. Please check the outlook folder name under prefrences/user/sync ", gs_MessageBoxTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            Environment.Exit(0)
        End If

        Select Case le_ItemType
            Case OlItemType.olContactItem
                ' With the separate-folder flag on, an existing subfolder with the configured name
                ' is returned; otherwise one is created. With the flag off, lo_MapiFolder stays
                ' Nothing and the method returns Nothing.
                If KeepArachiContactInSeperateFolder Then
                    For Each lo_sf As Microsoft.Office.Interop.Outlook.MAPIFolder In lo_DestFolder.Folders
                        If lo_sf.Name = ArchiContactFolderNameInOutlook Then
                            Return lo_sf
                        End If
                    Next
                    lo_MapiFolder = lo_DestFolder.Folders.Add(ArchiContactFolderNameInOutlook, OlDefaultFolders.olFolderContacts)
                    ' The new contacts folder is shown in the Outlook address book. An existing
                    ' folder found by the loop above is returned without this setting.
                    lo_MapiFolder.ShowAsOutlookAB = True
                End If

            Case OlItemType.olAppointmentItem
                If KeepArchiAppointmentInSeperaterFolder Then
                    For Each ef As Microsoft.Office.Interop.Outlook.MAPIFolder In lo_DestFolder.Folders
                        If ef.Name = ArchiAppointmentFolderNameInOutlook Then
                            Return ef
                        End If
                    Next
                    lo_MapiFolder = lo_DestFolder.Folders.Add(ArchiAppointmentFolderNameInOutlook, OlDefaultFolders.olFolderCalendar)
                End If

            Case OlItemType.olTaskItem
                If KeepArchiTasksInSeperaterFolder Then
                    For Each tf As Microsoft.Office.Interop.Outlook.MAPIFolder In lo_DestFolder.Folders
                        If tf.Name = ArchiTaskFolderNameInOutlook Then
                            Return tf
                        End If
                    Next
                    lo_MapiFolder = lo_DestFolder.Folders.Add(ArchiTaskFolderNameInOutlook, OlDefaultFolders.olFolderTasks)
                End If
            ' Mail never gets a created folder. The application folder itself is returned when the
            ' names match, then a direct child with the email folder name, and otherwise Nothing.
            Case OlItemType.olMailItem
                'configured folder setting in user's sync tab instead of using a fixed folder
                If ArchiEmailFolderNameInOutlook = lo_DestFolder.Name Then
                    Return lo_DestFolder
                Else
                    For Each mf As Microsoft.Office.Interop.Outlook.MAPIFolder In lo_DestFolder.Folders
                        If mf.Name = ArchiEmailFolderNameInOutlook Then
                            Return mf
                        End If
                    Next
                End If
        End Select
        Return lo_MapiFolder
    End Function

    'Purpose: To get the dialog result to save changes or not.
    Private Shared Function lf_GetMessagePrompt() As String
        ' Any value other than NewRecord or EditedRecord gives an empty prompt.
        If gi_RecordType = enm_RecordType.NewRecord Then
            Return CType(gs_NewRecordSaveMessage, String)
        ElseIf gi_RecordType = enm_RecordType.EditedRecord Then
            Return CType(gs_EditedRecordMessage, String)
        Else
            Return String.Empty
        End If
    End Function
    Private Shared Function lf_GetDialogResult() As MsgBoxResult
        ' The DialogResult is cast to MsgBoxResult; Yes, No and Cancel have the same numeric
        ' values in both enums, so the comparisons in lf_ItemClose work. DefaultDesktopOnly shows
        ' the box on the active desktop even when no window of this process has focus.
        Return CType(MessageBox.Show(lf_GetMessagePrompt, gs_MessageBoxTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False), MsgBoxResult)
    End Function

#End Region

#Region "User Property Functionaolagy"

    ''' <summary>
    ''' Runs when the tracked item closes, and asks only when the item has unsaved changes. Yes tags
    ''' ArchiOS "SAVE" and saves, No sets go_DonotSaveItem, tags "DEL" and saves, and Cancel sets
    ''' lb_cancel so the caller can keep the item open. Each of these saves can fire the save
    ''' handling in lf_ItemSaved.
    ''' </summary>
    Protected Shared Sub lf_ItemClose(ByRef lb_cancel As Boolean)
        Try
            Dim lo_dialogresult As MsgBoxResult

            If go_ItemType = OlItemType.olContactItem Then
                If Not go_ContactItem.Saved Then
                    lo_dialogresult = lf_GetDialogResult()
                    If lo_dialogresult = MsgBoxResult.Yes Then
                        ' Only the contact branch resets gi_RecordType on Yes; the task and
                        ' appointment branches leave it to lf_ItemSaved. Indexing UserProperties
                        ' assumes "ArchiOS" already exists on the item.
                        go_ContactItem.UserProperties("ArchiOS").Value = "SAVE"
                        gi_RecordType = enm_RecordType.EditedRecord
                        go_ContactItem.Save()
                    ElseIf lo_dialogresult = MsgBoxResult.No Then
                        ' The flag is set before Save so that the save handling in lf_ItemSaved
                        ' returns early instead of writing a record the user declined.
                        go_DonotSaveItem = True
                        go_ContactItem.UserProperties("ArchiOS").Value = "DEL"
                        go_ContactItem.Save()
                    Else
                        lb_cancel = True
                    End If
                End If

            ElseIf go_ItemType = OlItemType.olTaskItem Then
                If Not go_Task.Saved Then
                    lo_dialogresult = lf_GetDialogResult()
                    If lo_dialogresult = MsgBoxResult.Yes Then
                        go_Task.UserProperties("ArchiOS").Value = "SAVE"
                        go_Task.Save()
                    ElseIf lo_dialogresult = MsgBoxResult.No Then
                        go_DonotSaveItem = True
                        go_Task.UserProperties("ArchiOS").Value = "DEL"
                        go_Task.Save()
                    Else
                        lb_cancel = True
                    End If
                End If

            ElseIf go_ItemType = OlItemType.olAppointmentItem Then
                If Not go_Appointment.Saved Then
                    lo_dialogresult = lf_GetDialogResult()
                    If lo_dialogresult = MsgBoxResult.Yes Then

                        go_Appointment.UserProperties("ArchiOS").Value = "SAVE"
                        go_Appointment.Save()
                    ElseIf lo_dialogresult = MsgBoxResult.No Then
                        go_DonotSaveItem = True
                        go_Appointment.UserProperties("ArchiOS").Value = "DEL"
                        go_Appointment.Save()
                    Else
                        lb_cancel = True
                    End If
                End If
            End If
        Catch ecx As System.Runtime.InteropServices.COMException
            ' Only the COM error whose message is exactly "The item has been moved or deleted." is
            ' ignored, which lets a close on a removed item pass silently. The check depends on
            ' Outlook's message text, so a localized Outlook message is rethrown.
            If Not ecx.Message = "The item has been moved or deleted." Then
                Throw ecx
            End If
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Pushes the tracked item into the database when it has unsaved changes or a sync is running.
    ''' It then tags the item with ArchiOS "SAVE" and Type "OLD" so later passes treat it as an
    ''' existing record. Errors go to the error delegate and are not rethrown.
    ''' </summary>
    Protected Shared Sub lf_ItemSaved(ByRef lb_cancel As Boolean)
        Try


            If go_DonotSaveItem Then Exit Sub
            If go_ItemType = OlItemType.olContactItem Then
                If go_ContactItem.Saved = False OrElse gb_syncprocess = True Then

                    ' Copies the Outlook contact into go_AOContact with Outlook as the winning
                    ' side, then marks the object dirty so that save() writes it.
                    clsContactHelper.gf_InitilizeContactBasic(go_ContactItem, go_AOContact, Enm_RecordPeriority.Outlook, True)
                    go_AOContact.MyState = BoState.Dirty
                    go_AOContact.save()
                    lf_SetObjectProperties(go_ContactItem, "ArchiOS", "SAVE")
                    lf_SetObjectProperties(go_ContactItem, "Type", "OLD")
                    gi_RecordType = enm_RecordType.EditedRecord


                End If

            ElseIf go_ItemType = OlItemType.olAppointmentItem Then
                If go_Appointment.Saved = False OrElse gb_syncprocess = True Then
                    Dim lguid_UserId As Guid
                    Dim Ls_oname As String
                    Dim lS_subject As String
                    Dim lS_ProjectNumber As String
                    Dim lS_AttID As Guid
                    Dim lS_ProjectName As String
                    lS_AttID = Guid.Empty
                    ' Organizer text: more than one recipient gives "<Multiple>", one recipient
                    ' whose email maps to no contact gives "<None>", one known recipient gives
                    ' that contact's name, and none gives an empty string.
                    If go_Appointment.Recipients.Count > 1 Then
                        Ls_oname = "<Multiple>"

                    ElseIf go_Appointment.Recipients.Count = 1 Then
                        If clsElriTecHelper.gf_GetContactIDByEmail(go_Appointment.Recipients(1).Address) = Guid.Empty Then
                            Ls_oname = "<None>"
                        Else
                            Ls_oname = clsElriTecHelper.gf_GetContactNameByEmail(go_Appointment.Recipients(1).Address)
                        End If
                    Else
                        Ls_oname = String.Empty
                    End If
                    'Get the project number and name
                    Try
                        lS_subject = go_Appointment.Subject

                        ' Only a ':' triggers parsing. Subjects without one go to the database
                        ' whole, and project number and name stay Nothing.
                        If go_Appointment.Subject.Contains(":") Then
                            If lS_subject.Length > 0 Then
                                ' Expects subjects shaped like "[P1][Tower]:Review plans",
                                ' which gives project number "P1", name "Tower" and subject
                                ' "Review plans". A subject with ':' but another shape throws
                                ' inside this Try and keeps whatever was parsed before the
                                ' failure.
                                lS_ProjectNumber = lS_subject.Substring(1, lS_subject.IndexOf("]", 1) - 1)
                                lS_ProjectName = lS_subject.Substring(lS_subject.IndexOf("]") + 2)
                                If lS_ProjectName.Length > 0 Then
                                    lS_ProjectName = lS_ProjectName.Substring(0, lS_ProjectName.IndexOf("]"))
                                End If

                                lS_subject = lS_subject.Substring(lS_subject.IndexOf(":") + 1)
                            End If
                        Else
                        End If
                    Catch ex As System.Exception


                    End Try
                    ' When Subject is Nothing, the Contains call throws inside the Try above and
                    ' leaves lS_subject Nothing, so it is replaced with an empty string before the
                    ' update.
                    If lS_subject Is Nothing Then
                        lS_subject = ""
                    End If

                    'modified on Dec 16 2009
                    clsElriTecHelper.gf_UpdateEvent(gi_ItemID, lS_subject, go_Appointment.Body, go_Appointment.Start, _
                                                              go_Appointment.Start, go_Appointment.End, go_Appointment.CreationTime, CStr(False), _
                                                              go_Appointment.LastModificationTime, go_Appointment.AllDayEvent, _
                                                             go_Appointment.Duration, Ls_oname, False, lS_ProjectNumber, lS_ProjectName)

                    ' Tags are written only when the item already carries an ArchiOS property,
                    ' unlike contacts and tasks, where lf_SetObjectProperties adds missing
                    ' properties.
                    If Not go_Appointment.UserProperties("ArchiOS") Is Nothing Then
                        lf_SetObjectProperties(go_Appointment, "ArchiOS", "SAVE")
                        lf_SetObjectProperties(go_Appointment, "Type", "OLD")
                        gi_RecordType = enm_RecordType.EditedRecord
                    End If

                    lguid_UserId = GlobalUserID
                    'go through all recipients and decide on insertion on the account
                    For Each lr_recipient As Recipient In go_Appointment.Recipients
                        If clsElriTecHelper.gf_UpdateEventAttendee(gi_ItemID, lr_recipient.Address) = 0 Then
                            lS_AttID = clsElriTecHelper.gf_GetContactIDByEmail(lr_recipient.Address)
                            If Not lS_AttID = Guid.Empty Then
                                clsElriTecHelper.gf_CreaterNewEventAttendee(Guid.NewGuid(), gi_ItemID, lguid_UserId.ToString, lS_AttID.ToString, lr_recipient.Name, False)
                            End If
                        End If
                    Next

                End If

            ElseIf go_ItemType = OlItemType.olTaskItem Then
                ' Tasks mirror the appointment path, with StartDate and DueDate as the span, the
                ' task's Complete flag as the status, all-day False and a duration of 1.
                If go_Task.Saved = False OrElse gb_syncprocess = True Then
                    Dim Ls_oname As String
                    Dim lS_subject As String
                    Dim lS_ProjectNumber As String
                    Dim lS_ProjectName As String

                    If go_Task.Recipients.Count > 1 Then
                        Ls_oname = "<Multiple>"
                    ElseIf go_Task.Recipients.Count = 1 Then
                        ' The single recipient is looked up by name, where Guid.Empty means unknown, but
                        ' the stored name is fetched by address.
                        If clsElriTecHelper.gf_GetContactIDByName(go_Task.Recipients(1).Name) = Guid.Empty Then
                            Ls_oname = "<None>"
                        Else
                            Ls_oname = clsElriTecHelper.gf_GetContactNameByEmail(go_Task.Recipients(1).Address)
                        End If
                    Else
                        Ls_oname = String.Empty
                    End If
                    'Get the project number and name
                    Try
                        ' Subject can be Nothing here as well. Contains then throws inside this
                        ' Try, and, unlike the appointment path, the Nothing value is passed on to
                        ' gf_UpdateEvent.
                        lS_subject = go_Task.Subject
                        If lS_subject.Contains(":") Then
                            If lS_subject.Length > 0 Then
                                ' Same "[number][name]:text" layout as appointments.
                                ' "[P1][Tower]:Check roof" gives number "P1", name "Tower"
                                ' and subject "Check roof".
                                lS_ProjectNumber = lS_subject.Substring(1, lS_subject.IndexOf("]", 1) - 1)
                                lS_ProjectName = lS_subject.Substring(lS_subject.IndexOf("]") + 2)
                                If lS_ProjectName.Length > 0 Then
                                    lS_ProjectName = lS_ProjectName.Substring(0, lS_ProjectName.IndexOf("]"))
                                End If

                                lS_subject = lS_subject.Substring(lS_subject.IndexOf(":") + 1)
                            End If
                        Else
                        End If
                    Catch ex As System.Exception

                    End Try
                    'modified on Dec 16 2009
                    clsElriTecHelper.gf_UpdateEvent(gi_ItemID, lS_subject, go_Task.Body, _
                                                             go_Task.StartDate, go_Task.StartDate, go_Task.DueDate, go_Task.CreationTime, CStr(go_Task.Complete), _
                                                              go_Task.LastModificationTime, False, _
                                                             1, Ls_oname, True, lS_ProjectNumber, lS_ProjectName)


                    lf_SetObjectProperties(go_Task, "ArchiOS", "SAVE")
                    lf_SetObjectProperties(go_Task, "Type", "OLD")
                    gi_RecordType = enm_RecordType.EditedRecord


                    Dim lS_AttID As Guid = Guid.Empty
                    Dim li_clientID As Integer = GlobalOlClientID
                    ' Task attendees are created with the client id as owner and the recipient
                    ' address as the display value, where appointments use the user id and the
                    ' recipient name.
                    For Each lr_recipient As Recipient In go_Task.Recipients
                        'go through all recipients and decide on insertion on the account
                        If clsElriTecHelper.gf_UpdateEventAttendee(gi_ItemID, lr_recipient.Address) = 0 Then
                            lS_AttID = clsElriTecHelper.gf_GetContactIDByEmail(lr_recipient.Address)
                            If Not lS_AttID = Guid.Empty Then
                                clsElriTecHelper.gf_CreaterNewEventAttendee(Guid.NewGuid(), gi_ItemID, CStr(li_clientID), lS_AttID.ToString, lr_recipient.Address, False)
                            End If
                        End If
                    Next

                End If
            End If
        Catch ex As System.Exception
            OnAOOutlookErrorEvnt("lf_ItemSaved:    Item type  " & go_ItemType.ToString(), New AOOutlookErrArgs(ex.ToString))
        End Try

    End Sub


    '_____________________________________MainFunctions
    'Add='UserProperty'
    'in Outlook
    'if prop.not exist
    'Input='OutlookItem,userPropName,Value'

    Protected Shared Function lf_SetObjectProperties(ByRef userObject As Object, ByVal PropertyName As String, ByVal PropertyValue As String) As Boolean
        ' The object is late-bound, so any Outlook item with UserProperties works. A missing
        ' property is added as text before it is set, and any failure, including an object without
        ' UserProperties, returns False instead of throwing.
        Try
            If userObject.UserProperties(PropertyName) Is Nothing Then
                userObject.UserProperties.Add(PropertyName, OlUserPropertyType.olText)
            End If
            userObject.UserProperties(PropertyName).Value = PropertyValue

            Return True
        Catch ex As System.Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads a user property as a string. When the property is missing it is created with an empty
    ''' value, and the result is "0" if isInttype is set, otherwise the new empty value. An existing
    ''' empty property returns "" even with isInttype, and any failure returns String.Empty.
    ''' </summary>
    Protected Shared Function lf_GetObjectProperty(ByRef userObject As Object, ByVal PropertyName As String, Optional ByVal isInttype As Boolean = False) As String
        Try


            If userObject.UserProperties(PropertyName) Is Nothing Then
                userObject.UserProperties.Add(PropertyName, OlUserPropertyType.olText).value = ""
                If isInttype Then
                    Return "0"
                End If
            End If

            Return userObject.UserProperties(PropertyName).Value.ToString
        Catch ex As System.Exception
            Return String.Empty
        End Try
    End Function


    'if outlookid field exists and is set then get it
    'otherwise build a new one from the global id
    Protected Shared Function lf_GetOutlookID(ByRef userObject As Object, ByVal othervalue As String, Optional ByVal returnval As Boolean = True) As String

        ' Returns the item's stored OUTLOOKID when present and non-empty. Otherwise, when
        ' returnval is True, it builds gs_GlobalID & "_" & othervalue; for example, "G" and "42"
        ' give "G_42", and with returnval False the result is "".
        Try
            If Not userObject.UserProperties("OUTLOOKID") Is Nothing AndAlso Not String.IsNullOrEmpty(userObject.UserProperties("OUTLOOKID").Value.ToString) Then
                Return userObject.UserProperties("OUTLOOKID").Value.ToString
            End If

            If returnval Then
                Return gs_GlobalID & "_" & othervalue
            Else
                Return ""
            End If
        Catch ex As System.Exception
            Dim lguid As Guid = Guid.NewGuid
            Return lguid.ToString.Substring(0, 13)
        End Try
    End Function

#End Region


    Public Shared Function gf_GetLastSyncDate(ByVal ItemType As OlItemType) As DateTime
        ' Appointments and tasks share the "event" sync date, and contacts and mail have their
        ' own. An unmatched item type leaves the date at its default.
        Dim ldt_lastsync As Date = Nothing
        Select Case ItemType
            Case OlItemType.olAppointmentItem, OlItemType.olTaskItem
                ldt_lastsync = clsElriTecHelper.gf_GetSyncDate(GlobalUserID, "event")
            Case OlItemType.olContactItem
                ldt_lastsync = clsElriTecHelper.gf_GetSyncDate(GlobalUserID, "contact")
            Case OlItemType.olMailItem
                ldt_lastsync = clsElriTecHelper.gf_GetSyncDate(GlobalUserID, "email")
        End Select
        ' A missing date arrives as DateTime.MinValue, which this compares equal to, so the first
        ' sync looks back five years from now.
        If DateTime.Compare(ldt_lastsync, Nothing) = 0 Then
            ldt_lastsync = DateTime.Now.AddYears(-5)
        End If
        Return ldt_lastsync
    End Function

    ''' <summary>
    ''' Writes to the same per-user key that gf_GetLastSyncDate reads: "event" for appointments and
    ''' tasks, "contact" or "email" otherwise. Other item types write nothing, yet the result is
    ''' still True.
    ''' </summary>
    Public Shared Function gf_SetLastSyncDate(ByVal ItemType As OlItemType, ByVal Syncdate As DateTime) As Boolean
        Select Case ItemType
            Case OlItemType.olAppointmentItem, OlItemType.olTaskItem
                clsElriTecHelper.gf_UpdateSyncDate(GlobalUserID, "event", Syncdate)
            Case OlItemType.olContactItem
                clsElriTecHelper.gf_UpdateSyncDate(GlobalUserID, "contact", Syncdate)
            Case OlItemType.olMailItem
                clsElriTecHelper.gf_UpdateSyncDate(GlobalUserID, "email", Syncdate)
        End Select
        Return True
    End Function


    Public Shared Function gf_NumbertoGUID(ByVal lNumber As Integer) As Guid
        Dim lGuid As Guid

        Dim lS_Tail As String = "-0000-0000-0000-000000000000"
        Dim lS_Head As String = Nothing

        ' Puts the number into the first GUID group as hex, left-padded to 8 digits. For example,
        ' 255 gives "FF", then "000000FF", then the GUID 000000ff-0000-0000-0000-000000000000.
        lS_Head = lNumber.ToString("X")
        lS_Head = "00000000".Remove(0, lS_Head.Length) & lS_Head

        ' TryParse leaves lGuid as Guid.Empty if the text does not parse, so the method never
        ' throws.
        Guid.TryParse(lS_Head + lS_Tail, lGuid)

        Return lGuid
    End Function

#Region "Functions For Merge Work"
    ''' <summary>
    ''' Empty on one side returns the other side, so two empty inputs return the Outlook value.
    ''' Values equal ignoring case return the ElriTec value, so "Smith" and "smith" give "Smith".
    ''' Differing values go to ElriTec only when the priority is ElriTec; None or Outlook returns
    ''' the Outlook value, so "Smith" against "Smyth" with Outlook priority gives "Smyth".
    ''' </summary>
    Protected Shared Function lf_GetMergeVale(ByVal ls_AoValue As String, ByVal ls_OutlookValue As String, ByVal lo_RecordPeriority As Enm_RecordPeriority) As String
        'Either of the values could be null
        If String.IsNullOrEmpty(ls_AoValue) Then
            Return ls_OutlookValue
        ElseIf String.IsNullOrEmpty(ls_OutlookValue) Then
            Return ls_AoValue
            'Both values are same no need for firther comparison
        ElseIf ls_AoValue.ToUpper = ls_OutlookValue.ToUpper Then
            Return ls_AoValue
            'the values are different
        ElseIf ls_AoValue.ToUpper <> ls_OutlookValue.ToUpper Then
            If lo_RecordPeriority = Enm_RecordPeriority.ElriTec Then
                Return ls_AoValue
            Else
                Return ls_OutlookValue
            End If
        End If
        Return ls_AoValue
    End Function
    ''' <summary>
    ''' Nothing becomes an empty string. A DBNull value also gives an empty string through its
    ''' ToString.
    ''' </summary>
    Protected Shared Function lf_ConvertToString(ByVal lo_object As Object) As String
        If lo_object Is Nothing Then
            Return String.Empty
        Else
            Return lo_object.ToString
        End If
    End Function
#End Region

#Region "CommonApplication"

    'Gets the outlook item for provided item from ElriTec following these conditions
    '1- If the item_id and item type passed in and the referece (OutlookID) exists then 
    '   return item directly
    '2- If the outlook Item ID is passed then do a search on all the items on the folder
    '   as this is implemneted to get the item that might have moved from one account on the
    '   AOE/EO to another account on the same AOE installation.
    '   for items in lists even if the outlook id is removed on one installation we are sending
    '   that reference to other instance so we will have to do a deep search

    'the return type is object
    '    as the outlook objects will not be accessible outside the clsAOGeneral class
    'item_id, its type depends on the item type
    'itemtype is used to get the table that we will be using to get the outlook ID
    'itemoutlookID - usefull when passed to compare with the reference provided
    Protected Shared Function lf_GetOutlookItemID(ByVal item_id As Object, ByVal itemtype As OlItemType, Optional ByVal strongtype As Boolean = False, Optional ByVal itemOutlookID As String = "") As Object
        ' Resolves a database record to its Outlook item by matching the OUTLOOKID user property
        ' against the reference id, which comes from itemOutlookID when given or from the sync
        ' table for the type. The result is a late-bound item or Nothing.
        Dim ls_tbl As String
        Dim ls_refID As String = String.Empty
        Dim lo_searchfolder As Object = Nothing
        Dim lg_evttype As gEventType
        Select Case itemtype
            Case OlItemType.olAppointmentItem
                ls_tbl = "user_sync_event"
                '*************************************************
                If Not String.IsNullOrEmpty(itemOutlookID) Then
                    ls_refID = itemOutlookID
                Else
                    ls_refID = clsElriTecHelper.gf_GetOutlookEntryID(item_id, ls_tbl)
                End If
                lg_evttype = gEventType.Appointment
                '**************
                If Not strongtype Then
                    Dim ldt_evnt As DataTable = clsElriTecHelper.gf_GetEventDetailByID(CInt(item_id))
                    For Each lrc_row As DataRow In ldt_evnt.Rows
                        lg_evttype = clsEventHelper.lf_GetEventType(lrc_row("event_type_id").ToString)
                        Exit For
                    Next
                End If
                '********************
                If ls_refID.Length >= 14 Or lg_evttype = gEventType.Appointment OrElse lg_evttype = gEventType.Milestone Then
                    '*************************************
                    Dim lfolder As MAPIFolder = gf_GetArchiFolder(OlItemType.olAppointmentItem)
                    Dim lItems As Items = lfolder.Items
                    ' Recurrences are included and the items sorted by Start, the order Outlook
                    ' expects when it expands recurring items. The sort comes after
                    ' IncludeRecurrences is set.
                    lItems.IncludeRecurrences = True
                    lItems.Sort("[Start]")
                    Dim lo_appointment As Object = (From t In lItems
                                        Where t.UserProperties.Find("OUTLOOKID") IsNot Nothing AndAlso t.UserProperties.Find("OUTLOOKID").value.ToString = ls_refID
                                        Select t).DefaultIfEmpty.First
                    ' A calendar match is returned; otherwise the tasks folder is searched below.
                    If Not lo_appointment Is Nothing Then
                        Return lo_appointment
                    Else
                        lo_searchfolder = gf_GetArchiFolder(OlItemType.olTaskItem)
                    End If
                ElseIf lg_evttype = gEventType.Todo Then
                    lo_searchfolder = gf_GetArchiFolder(OlItemType.olTaskItem)
                End If
            Case OlItemType.olTaskItem
                'Same
                ls_tbl = "user_sync_event"
                lo_searchfolder = gf_GetArchiFolder(OlItemType.olTaskItem)
            Case OlItemType.olContactItem
                ls_tbl = "user_sync_contact"
                lo_searchfolder = gf_GetArchiFolder(OlItemType.olContactItem)
            Case OlItemType.olMailItem
                ls_tbl = "user_sync_email"
                Dim lid_emailid As Guid = item_id
                ' Mail items resolve their folder through clsEmail with the GUID form of item_id,
                ' so item_id has to convert to a Guid here.
                lo_searchfolder = clsEmail.gf_GetMailFolder(lid_emailid, Nothing, False)
        End Select
        ' lo_searchfolder is Nothing when the separate-folder option for that type is off, because
        ' gf_GetArchiFolder then returns Nothing.
        If lo_searchfolder Is Nothing Then
            Return Nothing
        End If
        ' The reference is read again here because the task, contact and mail paths skip the
        ' appointment lookup above.
        If Not String.IsNullOrEmpty(itemOutlookID) Then
            ls_refID = itemOutlookID
        Else
            ls_refID = clsElriTecHelper.gf_GetOutlookEntryID(item_id, ls_tbl)
        End If
        ' A blank or whitespace-only reference returns Nothing instead of matching items that
        ' carry an empty OUTLOOKID.
        If Not String.IsNullOrEmpty(ls_refID.Trim) Then
            Dim lo_folder As MAPIFolder = lo_searchfolder
            ' The first item in folder order whose OUTLOOKID equals the reference exactly
            ' (case-sensitive) is returned. Duplicates after it are ignored.
            Return (From t In lo_folder.Items
                        Where t.UserProperties.Find("OUTLOOKID") IsNot Nothing AndAlso t.UserProperties.Find("OUTLOOKID").Value.ToString = ls_refID
                        Select t).DefaultIfEmpty.First
        Else
            Return Nothing
        End If

    End Function

#End Region


    'This purpose of this function to get the object fields filled from ElriTec if the object is not null
    Public Shared Sub gf_FillObjectProperties(ByRef _object As Object, ByVal _datarow As DataRow)
        ' Copies each non-null column into the public property of _object with the same name.
        ' GetProperty matches names case-sensitively, columns without a matching property are
        ' skipped, and a value whose type does not fit the property throws from SetValue.
        Dim myType As Type = _object.GetType()
        For Each col As DataColumn In _datarow.Table.Columns
            If _datarow(col) Is DBNull.Value Then
                Continue For
            End If
            Dim propname As String = col.ColumnName
            Dim p As PropertyInfo = myType.GetProperty(propname)
            If Not p Is Nothing Then
                p.SetValue(_object, _datarow(col), Nothing)
            End If
        Next
    End Sub
    ''get the accurated sqltyp from the class
    ''@prameter prmsqltype = > this will be set with the corect perpeter type
    ''ObjectProperty -> property of the property to be set
    Public Shared Sub gf_SetPrmSQlTypeAndValue(ByVal classObject As Object, ByVal ObjectProperty As PropertyInfo, ByRef prmsqltype As SqlDbType, ByRef _prmvalue As Object)

        ' Maps the property's type to a SQL type by checking its full name: Int32 gives Int, Guid
        ' UniqueIdentifier, DateTime DateTime, Double Decimal and String VarChar. For any other
        ' type, prmsqltype keeps the value the caller passed in.
        Dim lo_value As Object
        If ObjectProperty.PropertyType.FullName.Contains("System.Int32") Then
            prmsqltype = SqlDbType.Int
            lo_value = ObjectProperty.GetValue(classObject, Nothing)
        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.Guid") Then
            prmsqltype = SqlDbType.UniqueIdentifier
        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.DateTime") Then
            prmsqltype = SqlDbType.DateTime
        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.Double") Then
            prmsqltype = SqlDbType.Decimal
        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.String") Then
            prmsqltype = SqlDbType.VarChar
        End If
        lo_value = ObjectProperty.GetValue(classObject, Nothing)
        ' Null or empty strings become DBNull. Other types turn only Nothing into DBNull, and when
        ' the SQL type is Variant, _prmvalue is left as the caller passed it.
        If prmsqltype = SqlDbType.VarChar Then
            If lo_value Is Nothing OrElse String.IsNullOrEmpty(lo_value.ToString) Then
                _prmvalue = (DBNull.Value)
            Else
                _prmvalue = lo_value
            End If
        ElseIf prmsqltype <> SqlDbType.Variant Then
            If lo_value Is Nothing Then
                _prmvalue = (DBNull.Value)
            Else
                _prmvalue = lo_value
            End If
        End If
    End Sub
#Region "diverted functions todiverted functions to clsEvents_helper"
    ''' <summary>
    ''' Cuts long text to the limit minus 3 characters and appends " ...". For example, "abcdefghij"
    ''' with a limit of 8 gives "abcde ...". Text at or under the limit, and null or empty text,
    ''' come back unchanged.
    ''' </summary>
    Public Shared Function TruncateString(ByVal strText As String, ByVal truncteove As Integer) As String
        If String.IsNullOrEmpty(strText) Then
            Return strText
        End If
        If strText.Length > truncteove Then
            Return strText.Substring(0, truncteove - 3) + " ..."
        Else
            Return strText
        End If
    End Function
#End Region

#Region "pay importing"
    'This function wil be used to return eventtypeid only for time sheet entries
    'These are not used or accessed by normal sync
    Public Shared Function gf_GetEventTypeID(ByVal evnett As gEventType) As Guid
        ' Each of the four event types maps to a fixed GUID. Any other type reaches the end of the
        ' function and returns the default Guid.Empty.
        Select Case evnett
            Case gEventType.Absence
                Return New Guid("00000003-0000-0000-0000-000000000000")
            Case gEventType.Timesheet
                Return New Guid("00000002-0000-0000-0000-000000000000")
            Case gEventType.Appointment
                Return New Guid("00000001-0000-0000-0000-000000000000")
            Case gEventType.Todo
                Return New Guid("00000004-0000-0000-0000-000000000000")
        End Select
    End Function
#End Region
    'Function to synch the deleted items from the outlook perfective to elritec
    Public Shared Sub gf_DeleteSyncDeletedItem(ByVal s_type As OlItemType)
        ' Deletes from Outlook the items that the database lists as deleted for this user and
        ' type, then removes those rows from sync_deleted_items in one statement. Errors go to the
        ' error delegate.
        Try

            Dim ld_table As DataTable = clsElriTecHelper.gf_GetSyncedDeletedItem(s_type, GlobalUserID)
            Dim ls_parameter As String = ""
            For Each lo_row As Object In ld_table.Rows
                If Not String.IsNullOrEmpty(lo_row("sync_id_outlook").ToString) Then
                    ' The empty item id and strongtype True make lf_GetOutlookItemID match only on
                    ' the given Outlook id, with no sync-table or event-type lookup.
                    Dim lo_itm As Object = lf_GetOutlookItemID(String.Empty, s_type, True, lo_row("sync_id_outlook").ToString.Trim)
                    If Not lo_itm Is Nothing Then
                        Try
                            ' Recurring items are skipped without deletion, and Continue For also
                            ' leaves their ids out of the delete list, so those rows stay for
                            ' later runs. Items without IsRecurring throw, the error is swallowed,
                            ' and they are deleted.
                            If lo_itm.IsRecurring Then
                                Continue For
                            End If
                        Catch ex As System.Exception
                        End Try
                        lo_itm.Delete()
                    End If

                    ' Ids are added even when no Outlook item was found, so rows for items already
                    ' gone are cleared too. Single quotes are doubled; for example, ids A and O'B
                    ' build "'A','O''B',", and the last comma is dropped below.
                    ls_parameter &= "'" & lo_row("sync_id_outlook").ToString.Trim.Replace("'", "''") & "',"
                End If

            Next
            If Not String.IsNullOrEmpty(ls_parameter) Then
                ls_parameter = "Delete From sync_deleted_items where sync_id_outlook in(" & ls_parameter.Substring(0, ls_parameter.Length - 1) & ")"
                clsElriTecHelper.gf_ExecuteNonQuery(ls_parameter)
            End If

        Catch ex As System.Exception
            OnAOOutlookErrorEvnt("gf_DeleteSyncDeletedItem", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

#Region "set server time and clent time difference for record corrections"
    ''' <summary>
    ''' gd_ServerTimeDiffinSecond is the client clock minus the server clock in seconds, set by
    ''' gf_SetServerTimeDiff and added to database times by lf_GetServerTime. Assigning Nothing
    ''' makes it 0, so no shift applies until the difference is measured.
    ''' </summary>
    Public Shared ld_ServerClientTimeDifferenceInSeconds As Double
    Private Shared gd_ServerTimeDiffinSecond As Decimal = Nothing
    Public Shared gs_ServerTimeZoneInfo As String = ""
    Public Shared Sub gf_SetServerTimeDiff()
        Try
            ' Nothing is measured while the server time info is empty, and the previous difference
            ' is kept.
            If String.IsNullOrEmpty(gs_ServerTimeZoneInfo) Then
                Exit Sub
            End If
            Dim ldt_clientime As Date
            Dim ld_timeDifference As Double
            ' The info is a list of KEY:value pairs separated by "|" or "." with "#" standing for
            ' a space, such as "HOUR:10|MINUTE:5|…". Only the text between the first and second
            ' colon of each entry is used as the value.
            gs_ServerTimeZoneInfo = gs_ServerTimeZoneInfo.Replace("#", " ")
            Dim lda_timestring As String() = gs_ServerTimeZoneInfo.Split("|.".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            Dim lda_time As New DateTime
            Dim ln_year As Integer
            Dim ln_day As Integer
            Dim ln_month As Integer
            Dim ln_hour As Integer
            Dim ln_minute As Integer
            Dim ln_second As Integer
            Dim ln_millisecond As Integer

            Dim ls_zoneid As String
            For Each ls_entry In lda_timestring

                Select Case ls_entry.Split(":")(0)
                    Case "ZONEID"
                        ls_zoneid = ls_entry.Split(":")(1)
                    Case "YEAR"
                        ln_year = ls_entry.Split(":")(1)
                    Case "MONTH"
                        ln_month = ls_entry.Split(":")(1)
                    Case "DAY"
                        ln_day = ls_entry.Split(":")(1)
                    Case "HOUR"
                        ln_hour = ls_entry.Split(":")(1)
                    Case "MINUTE"
                        ln_minute = ls_entry.Split(":")(1)
                    Case "SECOND"
                        ln_second = ls_entry.Split(":")(1)
                    Case "MILLISECOND"
                        ln_millisecond = ls_entry.Split(":")(1)
                End Select
            Next

            ' Keys that never appeared stay 0. A missing YEAR, MONTH or DAY makes this constructor
            ' throw, and the Catch then sets the difference to 0.
            lda_time = New DateTime(ln_year, ln_month, ln_day, ln_hour, ln_minute, ln_second, ln_millisecond)
            ldt_clientime = DateTime.Now
            ' Positive when the client clock is ahead. For example, a client time of 10:00:30
            ' against a server time of 10:00:00 gives 30 seconds.
            Dim lo_difference As System.TimeSpan = ldt_clientime.Subtract(lda_time)
            ld_timeDifference = lo_difference.TotalSeconds
            gd_ServerTimeDiffinSecond = CType(ld_timeDifference, Decimal)
        Catch ex As System.Exception
            gd_ServerTimeDiffinSecond = Nothing
        End Try
    End Sub
    '
    Public Shared Function lf_GetServerTime(ByVal modifydate As Date) As DateTime
        ' Shifts a server-stamped time onto the client clock. With a difference of 90 seconds, a
        ' database time of 10:00:00 becomes 10:01:30.
        Return modifydate.AddSeconds(Convert.ToDouble(gd_ServerTimeDiffinSecond))
    End Function
#End Region

#Region "get and compare priorty on record modification"

    ''' <summary>
    ''' gets the priority of ElriTec vs Outlook record based on last modification date.. which is stronger
    ''' </summary>
    ''' <param name="lo_AORecord">mesd araown of the record inthe corresponding table</param>
    ''' <param name="lo_OutlookRecordModificationDate">mdified date from the Outlook reiord</param>
    ''' <returns>Enm_RecordPeriority value has to be considered for the current record process with AO/Outlook</returns>
    ''' <remarks>Outlook priority will be assumed  in all cases the date cannot be converted ot type Date of the AO date.</remarks>
    Protected Shared Function lf_GetApplicationRecordPriority(ByVal lo_AORecord As DataRow, ByVal lo_OutlookRecordModificationDate As Date) As Enm_RecordPeriority
        ' A blank modify_date, or one that does not parse, gives the Outlook side priority.
        If String.IsNullOrEmpty(lo_AORecord("modify_date").ToString) Then
            Return Enm_RecordPeriority.Outlook
        End If
        Dim ldt_AO As DateTime
        If Date.TryParse(lo_AORecord("modify_date"), ldt_AO) Then
            ' The database time is moved onto the client clock before comparing, so both sides use
            ' the same clock. For example, 10:00:00 with a 60-second difference becomes 10:01:00;
            ' an Outlook time of 10:01:00 returns None, and 10:00:30 returns ElriTec.
            ldt_AO = lf_GetServerTime(ldt_AO)
            If DateTime.Compare(ldt_AO, Date.Parse(lo_OutlookRecordModificationDate)) = 0 Then 'No change need
                Return Enm_RecordPeriority.None
            ElseIf DateTime.Compare(Date.Parse(lo_OutlookRecordModificationDate), Date.Parse("1/1/4501")) = 0 Then
                Return Enm_RecordPeriority.ElriTec
            End If
            'Return the priority
            If DateTime.Compare(ldt_AO, lo_OutlookRecordModificationDate) > 0 Then
                Return Enm_RecordPeriority.ElriTec
            Else
                Return Enm_RecordPeriority.Outlook
            End If
        Else

            Return Enm_RecordPeriority.Outlook
        End If
    End Function
    ''' <summary>
    '''  gets the priority of ElriTec vs Outlook record based on last modification date.. which is stronger
    ''' </summary>
    ''' <param name="ld_AODate">modify date from the ElriTec record</param>
    ''' <param name="ld_outlookDate">modifieddate of the outlook record/item</param>
    ''' <returns>Enm_RecordPeriority value has to be considered</returns>
    ''' <remarks>Outlook priorty will be assumed for this function if ld_modifyaoDate cannot be converted to Type date</remarks>
    Protected Shared Function lf_GetApplicationRecordPriority(ByVal ld_AODate As Date, ByVal ld_outlookDate As Date) As Enm_RecordPeriority
        ' Same rules as the DataRow overload, but it takes a database date that is already parsed,
        ' so there is no blank-value check. The shift applies only to this local copy.
        ld_AODate = lf_GetServerTime(ld_AODate)
        'Compare the modification time
        If DateTime.Compare(ld_AODate, ld_outlookDate) = 0 Then 'No change need
            Return Enm_RecordPeriority.None
        ElseIf DateTime.Compare(Date.Parse(ld_outlookDate), Date.Parse("1/1/4501")) = 0 Then
            Return Enm_RecordPeriority.ElriTec
        End If
        'Return the priority
        If DateTime.Compare(ld_AODate, ld_outlookDate) > 0 Then
            Return Enm_RecordPeriority.ElriTec
        Else
            Return Enm_RecordPeriority.Outlook
        End If

    End Function
#End Region

    ''' <summary>
    ''' Picks the save prompt in lf_GetMessagePrompt. lf_ItemSaved resets gi_RecordType to
    ''' EditedRecord after it writes an item.
    ''' </summary>
    Public Enum enm_RecordType
        NewRecord = 0
        EditedRecord = 1
    End Enum


End Class
