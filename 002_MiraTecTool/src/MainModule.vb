Imports MiraTec
Imports System.Runtime.InteropServices
Imports System.Net
Imports Microsoft.Win32
Imports System.Security.Permissions
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports BQInstrument2015

''' <summary>
''' Command-line entry point that sends contacts, events or emails between a database and Outlook,
''' or views or syncs them, by handing the work to helper classes. Main reads up to eight positional
''' arguments. Some become locals, and the connection string, client id, user id and server time
''' zone go into shared clsAOGeneral statics. Main then checks for updates, may override the data
''' source from the registry, and calls Run once per requested item type. The error and progress
''' callbacks are registered with clsAOGeneral before any of this, so library failures go to log.txt
''' beside the assembly and sync progress drives one shared form. The update path links
''' gp_GetUpdates, gf_GetWebDoc and the registry flag RunUpdate: a finished download sets the flag
''' to "1", and a later launch offers to run the installer.
''' </summary>
Module MainModule
#Region "  Variables   "
    ''' <summary>
    ''' Declared WithEvents so that ErrorLog's Handles clause can name it; in Main, ErrorLog also
    ''' goes to clsAOGeneral.Register, which is how the shown code links it to the library.
    ''' </summary>
    Private WithEvents ErrorOccured As clsAOGeneral
    Private WithEvents AOOUtlookSyncPrograss As clsAOGeneral
    ''' <summary>
    ''' When True, the progress callback skips showing and setting up the window and only updates
    ''' its text and bar.
    ''' </summary>
    Public gb_FormIsInDialog As Boolean = False
    ''' <summary>
    ''' Created once when the module loads and reused by every progress callback, so all sync runs
    ''' in one process share one window.
    ''' </summary>
    Public gf_SyncPrograssForm As msgForm = New msgForm
    ''' <summary>
    ''' Replaced in Main from clsAOGeneral.gs_AppName after the base folder is set; the update
    ''' prompt in gp_GetUpdates runs earlier and so shows this default.
    ''' </summary>
    Public gs_AppName As String = "ElriTec"

    ''' <summary>
    ''' gf_GetWebDoc clears this before its download loop and checks it after each DoEvents; code
    ''' outside this module has to set it True to stop a download early.
    ''' </summary>
    Public gb_CancelPressed As Boolean

    ''' <summary>
    ''' MsgBox style bits: &amp;H40 is the information icon with OK, &amp;H24 is question plus
    ''' Yes/No, &amp;H10 is the critical icon with OK, and &amp;H14 is critical plus Yes/No.
    ''' </summary>
    Public Const msgInfoOK As Integer = &H40
    Public Const msgQYN As Integer = &H24
    Public Const msgCOK As Integer = &H10
    Public Const msgCYN As Integer = &H14
    ''' <summary>
    ''' With this flag, sndPlaySound returns at once and the sound plays in the background.
    ''' </summary>
    Public Const SND_ASYNC As Short = &H1
    ''' <summary>
    ''' Application segment of the current-user key that gf_GetRegSetting and gf_SaveRegSetting use;
    ''' the GENERAL section under it holds the RunUpdate flag.
    ''' </summary>
    Public Const REGFOLDER As String = "AOOL2015"
    ''' <summary>
    ''' The "A" aliases are the ANSI entry points, so string arguments are marshalled as ANSI text.
    ''' </summary>
    Public Declare Function sndPlaySound Lib "WINMM.DLL" Alias "sndPlaySoundA" (ByVal lpszSoundName As String, ByVal uFlags As Integer) As Integer
    ''' <summary>
    ''' Returns nonzero on success; passing 0 for bFailIfExists overwrites an existing target.
    ''' </summary>
    Public Declare Function CopyFile Lib "kernel32" Alias "CopyFileA" (ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal bFailIfExists As Integer) As Integer

#End Region
    ''' <summary>
    ''' Main sets this and AppPath to the startup folder, so gp_GetUpdates always takes its branch
    ''' that saves a copy of the manifest.
    ''' </summary>
    Private gs_AutoUpdateFolder As String
    Dim AppPath As String

    ''' <summary>
    ''' Argument order: item type, operation, id, connection string, user guid, client id, two-way
    ''' flag, server time zone. Missing trailing arguments keep their defaults.
    ''' </summary>
    Public Sub Main(ByVal ls_arg() As String)
        Try
            gs_AutoUpdateFolder = Application.StartupPath
            AppPath = Application.StartupPath

            clsAOGeneral.KeepArachiContactInSeperateFolder = True
            clsAOGeneral.KeepArchiAppointmentInSeperaterFolder = True
            clsAOGeneral.KeepArchiTasksInSeperaterFolder = True
            clsAOGeneral.Register(AddressOf ErrorLog)
            clsAOGeneral.RegisterForSyncPrograss(AddressOf lf_AOOutlookSyncPrograssBar) ' Here we are registering the sync prograss bar for sync procedure and event.
            clsAOGeneral.gb_ShowLogErrMsg = True

#Region "Parse The Command line Parameters "

            Dim ls_type As Microsoft.Office.Interop.Outlook.OlItemType = Microsoft.Office.Interop.Outlook.OlItemType.olJournalItem ' These is given default only because syncing is done using global sync methods 
            Dim lo_op As Operation = Operation.TransferFromArchiToOutlook
            Dim li_id As String = String.Empty
            Dim userid As Guid = Guid.Empty
            Dim TwoWaySync As Boolean = True
            Dim itemType As String = ""

            ' Handled by position; anything after index 7 is ignored.
            For i As Integer = 0 To ls_arg.Length - 1
                Select Case i
                    Case 0      ' contact or event or email
                        ' Matching ignores case. An unrecognised type keeps olJournalItem, which
                        ' Run matches to nothing. itemType keeps the whole upper-cased text, so
                        ' "contact;event" sets no type here and is split again further down.
                        If ls_arg(0).ToUpper() = "CONTACT" Then ls_type = Microsoft.Office.Interop.Outlook.OlItemType.olContactItem
                        If ls_arg(0).ToUpper() = "EVENT" Then ls_type = Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem
                        If ls_arg(0).ToUpper() = "EMAIL" Then ls_type = Microsoft.Office.Interop.Outlook.OlItemType.olMailItem
                        itemType = ls_arg(0).ToUpper
                    Case 1      ' view or add or sync
                        ' An unrecognised operation keeps the default TransferFromArchiToOutlook.
                        If ls_arg(1).ToUpper() = "VIEW" Then lo_op = Operation.View
                        If ls_arg(1).ToUpper() = "ADD" Then lo_op = Operation.TransferFromArchiToOutlook
                        If ls_arg(1).ToUpper() = "SYNC" Then lo_op = Operation.Sync
                    Case 2      ' contact  id
                        ' Kept as text, because Run reads it as a Guid for contacts and emails and
                        ' as a Short for events.
                        li_id = ls_arg(2)
                    Case 3      ' elritec connection string
                        clsAOGeneral.gsElriTecConnectionString = ls_arg(3)
                    Case 4      ' user id to facilitate the access control.
                        Dim lsUserGuid As String = ls_arg(4)
                        ' A bad guid leaves userid as Guid.Empty, since TryParse sets its output
                        ' to Empty when it fails.
                        Guid.TryParse(lsUserGuid, userid)
                    Case 5      ' client / ip address or the computer name of the outlook opertor 
                        Dim lsClientId As String = ls_arg(5)
                        Dim lnClinetID As Long = clsAOGeneral.GlobalOlClientID
                        ' A non-numeric argument stores 0, because TryParse zeroes its output when
                        ' it fails and that value is then written back.
                        Long.TryParse(lsClientId, lnClinetID)
                        clsAOGeneral.GlobalOlClientID = lnClinetID
                    Case 6      ' two way sync on off
                        ' AndAlso binds tighter than OrElse. So "-1" or "0" turns two-way sync
                        ' off, and any other value, empty included, leaves it on.
                        If Not String.IsNullOrEmpty(ls_arg(6)) AndAlso ls_arg(6) = "-1" OrElse ls_arg(6) = "0" Then
                            TwoWaySync = False
                        Else
                            TwoWaySync = True
                        End If
                    Case 7      ' server time zone info 
                        clsAOGeneral.gs_ServerTimeZoneInfo = ls_arg(7)
                End Select
            Next
            ' Written after the loop, so a run without the fifth argument still sets the global to
            ' Guid.Empty.
            clsAOGeneral.GlobalUserID = userid

#End Region
            ' The update check runs before the argument check, so even a bare launch can offer a
            ' pending install and end the process.
            Call gp_GetUpdates(True)
            ' With no arguments the tool only shows its assembly version and stops.
            If ls_arg.Length = 0 Then
                MsgBox(" Version :" & Assembly.GetExecutingAssembly.GetName.Version.ToString)
                Return
            End If

            ' Spaces arrive as ".|" so the connection string passes as one command-line argument;
            ' "Data.|Source=x" becomes "Data Source=x".
            clsAOGeneral.gsElriTecConnectionString = clsAOGeneral.gsElriTecConnectionString.Replace(".|", " ")
            ' The OLE DB provider is always put in front of whatever was passed.
            clsAOGeneral.gsElriTecConnectionString = "Provider=SQLOLEDB.1;" & clsAOGeneral.gsElriTecConnectionString
#Region " Get the Connection string "
            Dim ls_Serverip As String = String.Empty
            Dim rkey As Microsoft.Win32.RegistryKey = Nothing
            ' Read from the .DEFAULT user hive. A missing key or an empty ServerIP leaves the
            ' connection string exactly as passed.
            rkey = Microsoft.Win32.Registry.Users.OpenSubKey(".DEFAULT\Software\BRINOMEX\AO2015")
            If Not rkey Is Nothing Then
                ls_Serverip = rkey.GetValue("ServerIP")
            End If

            If Not String.IsNullOrEmpty(ls_Serverip) Then
                ' rkey is non-null here because ServerIP was read from it. ServerIP "SRV" and Port
                ' "1433" give "SRV,1433".
                If Not String.IsNullOrEmpty(rkey.GetValue("Port")) Then
                    ls_Serverip += "," & rkey.GetValue("Port")
                End If
                ' Spaces become "|." for a moment so the "Data Source" segment can be found after
                ' splitting on ";". It is then turned back to spaces so Replace matches the
                ' original text: "Data Source=old" becomes "Data Source=SRV,1433".
                Dim lsConnection() As String = clsAOGeneral.gsElriTecConnectionString.Replace(" ", "|.").Split(";")
                For i As Integer = 0 To lsConnection.Length - 1
                    If lsConnection(i).ToUpper().Contains("Data|.Source".ToUpper()) Then
                        clsAOGeneral.gsElriTecConnectionString = clsAOGeneral.gsElriTecConnectionString.Replace(lsConnection(i).Replace("|.", " "), "Data Source=" & ls_Serverip)
                        Exit For
                    End If
                Next

                ' DBMSSOCN selects the TCP/IP network library; it is added only when not already
                ' present.
                If Not clsAOGeneral.gsElriTecConnectionString.Contains("Network Library=DBMSSOCN") Then
                    clsAOGeneral.gsElriTecConnectionString = clsAOGeneral.gsElriTecConnectionString & ";" & "Network Library=DBMSSOCN"
                End If
            End If

#End Region
            ' The database is first used here, once the registry has had its say on the server.
            clsAOGeneral.gf_SetBaseFolder()
            ' Taken from the library after gf_SetBaseFolder, so later messages use the library's
            ' name and not the default.
            gs_AppName = clsAOGeneral.gs_AppName

            clsAOGeneral.gf_SetServerTimeDiff()

            ' A list of several types is honoured only for SYNC. "CONTACT;EMAIL" with SYNC calls
            ' Run twice, and unknown parts are skipped. A list with another operation falls to the
            ' else branch with the journal type, so nothing runs.
            If lo_op = Operation.Sync AndAlso itemType.Contains(";") Then
                Dim ls_types() As String = itemType.Split(";")

                For Each type As String In ls_types
                    Select Case type.ToUpper
                        Case "CONTACT"     ' contact or event or email
                            ls_type = Microsoft.Office.Interop.Outlook.OlItemType.olContactItem
                        Case "EVENT"
                            ls_type = Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem
                        Case "EMAIL"
                            ls_type = Microsoft.Office.Interop.Outlook.OlItemType.olMailItem
                        Case Else
                            Continue For
                    End Select
                    ' Each Run catches its own errors, so a failing type does not stop the types
                    ' after it.
                    Run(ls_type, lo_op, li_id, userid, TwoWaySync)
                Next

            Else
                ' Check of the sync is for all contacts or only one contact.
                Run(ls_type, lo_op, li_id, userid, TwoWaySync)
            End If

        Catch ex As Exception
            ' Written to the file first. LogEntry swallows its own errors, so the user-facing
            ' handler still runs.
            LogEntry(ex)
            gp_ExceptionHandler(ex)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' The id text is parsed as a Guid for contacts and emails and as a Short for events. A
    ''' malformed or out-of-range id (for example "40000" for an event) throws here, is caught below
    ''' and goes only to the log, with no dialog.
    ''' </summary>
    Private Sub Run(ByVal ls_type As Microsoft.Office.Interop.Outlook.OlItemType, ByVal lo_op As Operation, ByVal li_id As String, ByVal userid As Guid, ByVal TwoWaySync As Boolean)
        Try
            Select Case ls_type

                Case Microsoft.Office.Interop.Outlook.OlItemType.olContactItem
                    ' Sync ignores li_id and covers all records of the type.
                    If (lo_op = Operation.Sync) Then clsContactHelper.gf_SyncContacts(TwoWaySync)
                    If (lo_op = Operation.TransferFromArchiToOutlook) Then
                        Dim la_id As Guid = New Guid(li_id)
                        Call clsContactHelper.gf_CreateOutlookContact(la_id, Enm_Operation.AddNormal)
                    End If
                    If (lo_op = Operation.View) Then
                        Dim la_ContactId As Guid = New Guid(li_id)
                        Call clsContactHelper.gf_ViewContactDetail(la_ContactId)
                    End If
                Case Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem
                    If (lo_op = Operation.Sync) Then clsEventHelper.gf_SyncEvents(TwoWaySync)
                    If (lo_op = Operation.TransferFromArchiToOutlook) Then
                        Call clsEventHelper.gf_CreateOutlookEvent(Short.Parse(li_id), Enm_Operation.AddNormal)   ' here the EventByID is the ARCHI TaskID 
                    End If
                    If (lo_op = Operation.View) Then
                        Call clsEventHelper.gf_ViewEventDetail(Short.Parse(li_id))  ' here the EventByID is the ARCHI TaskID 
                    End If
                Case Microsoft.Office.Interop.Outlook.OlItemType.olMailItem
                    ' Email sync takes no two-way flag.
                    If (lo_op = Operation.Sync) Then clsEmail.gf_SyncEmail()
                    If (lo_op = Operation.TransferFromArchiToOutlook) Then
                        Dim la_EmailID As Guid = New Guid(li_id)
                        Call clsEmail.gf_CreateOutlookEmail(la_EmailID)
                    End If
                    If (lo_op = Operation.View) Then
                        Dim la_EmailID As Guid = New Guid(li_id)
                        Call clsEmail.gf_ViewEmailDetail(la_EmailID)
                    End If
            End Select

        Catch ex As Exception
            ' "Run: " becomes the method name in the log entry.
            Call ErrorLog("Run: ", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

    ' This proceing handle the sync prograss bar. This will get called by the class library clsAOGeneral. 
    ' This method is registered with that class for event call back event handling.
    Public Sub lf_AOOutlookSyncPrograssBar(ByVal message As String, ByVal totalRecordToSync As Integer, ByVal CurrentRecordNo As Integer) Handles AOOUtlookSyncPrograss.OnAOOutlookSyncPrograss
        ' Any failing step, such as a missing icon file, is skipped and the remaining updates
        ' still happen.
        On Error Resume Next

        ' Unless a dialog is up, every callback shows the form again and reloads the icon from a
        ' relative path, which is resolved against the current directory.
        If Not gb_FormIsInDialog Then
            gf_SyncPrograssForm.Show()
            gf_SyncPrograssForm.ControlBox = True
            gf_SyncPrograssForm.MinimizeBox = True
            gf_SyncPrograssForm.Icon = New Icon("Synchronize-icon.ico")
            gf_SyncPrograssForm.ShowIcon = True
        End If
        gf_SyncPrograssForm.Text = gs_AppName & " Outlook Sync Tool" & " Progress"
        gf_SyncPrograssForm.Text2.Text = message
        gf_SyncPrograssForm.Text2.Width = 300
        gf_SyncPrograssForm.txtProg.Text = ""
        gf_SyncPrograssForm.txtProg.Width = 1
        gf_SyncPrograssForm.cmdCancel.Visible = True
        ' Maximum is reset on every call, so the total may change from one callback to the next.
        gf_SyncPrograssForm.pbProg.Maximum = totalRecordToSync
        ' Out-of-range positions show a full bar: with a total of 50, both 60 and -1 become 50.
        If CurrentRecordNo > totalRecordToSync OrElse CurrentRecordNo < 0 Then
            CurrentRecordNo = totalRecordToSync
        End If

        ' This later assignment wins over the one above, so after each callback the cancel button
        ' is hidden.
        gf_SyncPrograssForm.cmdCancel.Visible = False
        gf_SyncPrograssForm.MinimizeBox = True
        gf_SyncPrograssForm.pbProg.Value = CurrentRecordNo

        ' Pumps messages so the form can repaint while the synchronous sync work holds the thread.
        Application.DoEvents()
    End Sub

#Region "************  ERROR LOG START **************"
    ''' <summary>
    ''' Counts entries written by ErrorLog during this process and numbers them in the log.
    ''' </summary>
    Private ErrorEntries As Short = Nothing
    Private ErrorLogFileName As String = String.Empty

    ''' <summary>
    ''' Appends to log.txt in the folder of the executing assembly, creating the file first if
    ''' needed; any failure is swallowed so logging never throws back into the caller.
    ''' </summary>
    Public Sub ErrorLog(ByVal MethodName As String, ByVal Args As AOOutlookErrArgs) Handles ErrorOccured.OnAOOutlookError
        Try
            ErrorEntries += 1
            ErrorLogFileName = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\log.txt"

            Dim errfile As FileStream = Nothing

            If Not System.IO.File.Exists(ErrorLogFileName) Then
                errfile = File.Create(ErrorLogFileName)
                ' Disposing the new FileStream at once frees the file before AppendText opens it.
                Using (errfile)
                    ' I just created a file so no need to do anything with it.
                End Using
            End If

            ' Record the fact that an error has occured.
            If System.IO.File.Exists(ErrorLogFileName) = True Then
                Using SW1 As StreamWriter = File.AppendText(ErrorLogFileName)
                    SW1.WriteLine()
                    SW1.WriteLine("-----------------New Error Log Entry--------------------------------------")
                    SW1.WriteLine("Version:" & Assembly.GetExecutingAssembly.GetName.Version.ToString)
                    SW1.WriteLine(" Err No:" & ErrorEntries.ToString)
                    SW1.WriteLine("  Date :" & System.DateTime.Now.ToString)
                    SW1.WriteLine(" Method Name:" & MethodName)
                    SW1.WriteLine("--------------------------------------------------------")
                    ' The short message comes first, followed by the full text from the args
                    ' object's ToString.
                    SW1.WriteLine(Args.message)
                    SW1.WriteLine()
                    SW1.WriteLine(Args.ToString)
                    SW1.WriteLine("-----------------End--------------------------------------")
                End Using
            End If
        Catch ex As Exception
            ' eat the Exception
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Same file and layout as ErrorLog but without a counter or method name; Main's catch uses it
    ''' for exceptions that reach the top.
    ''' </summary>
    Private Sub LogEntry(ByVal ex As Exception)
        Try
            Dim LogFileName As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\log.txt"

            Dim errfile As FileStream = Nothing

            If Not System.IO.File.Exists(LogFileName) Then
                errfile = File.Create(LogFileName)
                Using (errfile)
                    ' I just created a file so no need to do anything with it.
                End Using
            End If

            ' Record the fact that an error has occured.
            If System.IO.File.Exists(LogFileName) = True Then
                Using SW1 As StreamWriter = File.AppendText(LogFileName)
                    SW1.WriteLine()
                    SW1.WriteLine("-----------------New Log Entry--------------------------------------")
                    SW1.WriteLine("Version:" & Assembly.GetExecutingAssembly.GetName.Version.ToString)
                    SW1.WriteLine(" Log Date :" & Date.Now().ToString)
                    SW1.WriteLine("--------------------------------------------------------")
                    SW1.WriteLine(ex.Message)
                    SW1.WriteLine()
                    SW1.WriteLine(ex.ToString)
                    SW1.WriteLine("-----------------End--------------------------------------")
                End Using
            End If
        Catch
            ' eat the Exception
        End Try
    End Sub

    ''' <summary>
    ''' Values of the second argument: ADD maps to 0, VIEW to 1 and SYNC to 2.
    ''' </summary>
    Public Enum Operation
        TransferFromArchiToOutlook = 0
        View = 1
        Sync = 2
    End Enum


    ''' <summary>
    ''' The manifest has values on every second line from index 1 (major, minor, build, location,
    ''' auto-update, description, log folder, detail folder, link, three notes), so 24 lines are
    ''' needed. Main passes MessageOnly True, so a newer version only shows the information form.
    ''' </summary>
    Public Sub gp_GetUpdates(Optional ByVal MessageOnly As Boolean = False)
        ' Any failure, such as a short manifest or a non-numeric field, moves on to the next
        ' statement; a field whose read failed stays empty.
        On Error Resume Next
        Dim lsWebDoc As String = ""
        Dim str As String = String.Empty
        Dim Upgrade As Boolean = False
        ' "1" means an earlier download finished. Yes launches the installer, clears the flag and
        ' ends the process with exit code 1. No keeps the flag, so the next launch asks again.
        If gf_GetRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "0") = "1" Then
            If MsgBox("Would you like to install the recently downloaded update?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, gs_AppName & " Outlook Sync Tool") = MsgBoxResult.Yes Then
                Shell(AppPath & "\AOEOOLUpdate.exe", AppWinStyle.MinimizedFocus)
                gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "0")
                Environment.Exit(1)
            End If
        End If

        If gs_AutoUpdateFolder <> "" Then
            ' The fetched text is also saved in the update folder and replaces the previous copy;
            ' a failed fetch writes an empty file.
            lsWebDoc = gf_GetWebDoc("http://www.updates.example/UserService/" & My.Resources.CompactProductCode & "Updates.txt")
            Dim sw As StreamWriter = New StreamWriter(gs_AutoUpdateFolder & "\" & My.Resources.CompactProductCode & "Updates.txt")
            sw.Write(lsWebDoc)
            sw.Close()
        Else
            lsWebDoc = gf_GetWebDoc("http://www.updates.example/UserService/" & My.Resources.CompactProductCode & "Updates.txt")
            Upgrade = False
        End If
        ' gf_GetWebDoc returns empty on any failure, so offline runs end the check silently.
        If String.IsNullOrEmpty(lsWebDoc) Then
            Return
        Else
lblstart:
            ' Removing LF turns CRLF into CR, so the split below gives one entry per line.
            lsWebDoc = lsWebDoc.Replace(vbLf, "")
            Dim lsMajorNumber As String = String.Empty
            Dim lsMinorNumber As String = String.Empty
            Dim lsBuildNumber As String = String.Empty
            Dim lsMajorCurVersion As String = String.Empty
            Dim lsMinorCurVersion As String = String.Empty
            Dim lsBuildCurVersion As String = String.Empty
            Dim lsdistributionLocation As String = String.Empty
            Dim lsModuleDescription As String = String.Empty
            Dim lsAutoUpdate As String = String.Empty
            Dim lsWhatsNewLink As String = String.Empty
            Dim lsWhatsNew1 As String = String.Empty
            Dim lsWhatsNew2 As String = String.Empty
            Dim lsWhatsNew3 As String = String.Empty
            Dim lsLogFolder As String = String.Empty
            Dim lsDetailFolder As String = String.Empty
            Dim lsArrStr() As String
            lsArrStr = lsWebDoc.Split(Chr(13))
            ' With more than one line, each field is read by index; an index past the end fails
            ' and leaves that field and all later ones empty.
            If UBound(lsArrStr) > 0 Then
                lsMajorNumber = lsArrStr(1)
                lsMinorNumber = lsArrStr(3)
                lsBuildNumber = lsArrStr(5)
                lsdistributionLocation = lsArrStr(7)
                lsAutoUpdate = lsArrStr(9)
                lsModuleDescription = lsArrStr(11)
                lsLogFolder = lsArrStr(13)
                lsDetailFolder = lsArrStr(15)
                lsWhatsNewLink = lsArrStr(17)
                lsWhatsNew1 = lsArrStr(19)
                lsWhatsNew2 = lsArrStr(21)
                lsWhatsNew3 = lsArrStr(23)
            End If

            ' The file version of this assembly is used, in three parts, so the revision plays no
            ' role.
            lsMajorCurVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileMajorPart().ToString()
            lsMinorCurVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileMinorPart().ToString()
            lsBuildCurVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileBuildPart().ToString()
            ' Compared as one version, major first; text that is no number leaves lbNewer False.
            Dim lbNewer As Boolean = New Version(CInt(lsMajorNumber), CInt(lsMinorNumber), CInt(lsBuildNumber)) > New Version(CInt(lsMajorCurVersion), CInt(lsMinorCurVersion), CInt(lsBuildCurVersion))
            If lbNewer Then
                ' A manifest with AutoUpdate "1" skips every prompt and just returns.
                If lsAutoUpdate <> "1" Then
                    lsWebDoc = ""
                    If Not MessageOnly Then
                        If Upgrade Then
                            Dim currentFile As String
                            Dim Newfile As String
                            currentFile = (gs_AutoUpdateFolder & "\AOEOOLUpdate.exe")
                            Newfile = (My.Application.Info.DirectoryPath & "\AOEOOLUpdate.exe")
                            Dim retvalue As Long
                            retvalue = CopyFile(currentFile, Newfile, 0)
                            If gs_AutoUpdateFolder.Equals(My.Application.Info.DirectoryPath) Then
                                retvalue = 1
                            End If

                            If retvalue <> 0 Then
                                gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "1")
                                MessageBox.Show("Download from Network completed successfully!", "Message", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End If
                        Else
                            ' Downloads the installer from the manifest's distribution location
                            ' through gf_GetWebDoc's progress mode.
                            lsWebDoc = gf_GetWebDoc(lsdistributionLocation, , , , , , , True)
                        End If
                    Else
                        ' Manifest 3, 2, 10 against current 3, 1, 7 shows "3.2.10" and "3.1.7".
                        Dim downloadversion As String = lsMajorNumber & "." & lsMinorNumber & "." & lsBuildNumber
                        Dim currentVersion As String
                        currentVersion = lsMajorCurVersion & "." & lsMinorCurVersion & "." & lsBuildCurVersion
                        str = String.Empty
                        ' Hand-built RTF; the three note fields from the manifest are inserted
                        ' between paragraph marks.
                        str = "{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}{\f1\fnil Microsoft Sans Serif;}}"
                        str += "\viewkind4\uc1\pard\b\fs24 There is a free " & gs_AppName & " Outlook Sync Application 2015 Update available. \b0\fs20 We recommend "
                        str += "that you download it now. Updates are provided to you via Internet by Example Vendor Ltd., "
                        str += "based on the most requested features and known problems.\par"
                        str += "\par"
                        str = str & "Your Current Version is\b\fs24  \fs20 " & currentVersion & "\par"
                        str = str & "\fs24 Upgrade Version available = " & downloadversion & "\b0\i\f1\par"
                        str += "\b\i0\f0\par"
                        str += "\ul Whats New is this Version?\par"
                        str = str & "\ulnone\b0\fs20 " & lsWhatsNew1 & "\par"
                        str += "\par"
                        str = str & "\ulnone\b0\fs20 " & lsWhatsNew2 & "\par"
                        str += "\par"
                        str = str & "\ulnone\b0\fs20 " & lsWhatsNew3 & "\par"
                        str += "\par"
                        str += "\b For detailed list of changes, click on the log file click below.\par"
                        str += "\par"
                        str += "}"

                        Dim frmUp As frmUpdate
                        frmUp = New frmUpdate
                        frmUp.txtMessage.Rtf = str
                        ' The Tag carries the manifest's link field for frmUpdate.
                        frmUp.lblLink.Tag = lsWhatsNewLink
                        frmUp.ShowDialog()
                        frmUp.BringToFront()
                        Application.DoEvents()
                    End If

                Else
                End If

                ' After a newer version is found, every path returns here.
                Return

            Else
                If Upgrade Then
                    lsWebDoc = gf_GetWebDoc("http://www.updates.example/UserService/AOQutlook2011Updates.txt")

                    Upgrade = False
                    GoTo lblstart
                End If
                ' Main passes MessageOnly True, so an up-to-date check stays silent.
                If MessageOnly = False Then

                    gp_ShowMessage("You are using the latest version of " & gs_AppName & " Outlooks Sync Tool")
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' True only for a 200 reply. An error status makes GetResponse throw and the catch return
    ''' False; any other status that does not throw falls through and returns the default False.
    ''' </summary>
    Public Function CheckConnection() As Boolean
        Try
            Dim requestHttpWebRequest As HttpWebRequest = DirectCast(HttpWebRequest.Create("http://www.google.com"), HttpWebRequest)
            Dim responseHttpWebResponse As HttpWebResponse = DirectCast(requestHttpWebRequest.GetResponse(), HttpWebResponse)
            requestHttpWebRequest.Abort()
            If (responseHttpWebResponse.StatusCode = HttpStatusCode.OK) Then
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The caption comes from the ApplicationName resource and not from gs_AppName.
    ''' </summary>
    Friend Sub gp_ShowMessage(ByVal lsMessage As String)
        MessageBox.Show(lsMessage, My.Resources.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Two modes. By default it returns the response body as UTF-8 text. With ShowProgress it saves
    ''' the body as the installer file and returns "Done". Any exception returns an empty string,
    ''' which callers treat as nothing fetched.
    ''' </summary>
    Public Function gf_GetWebDoc(ByVal URL As String, Optional ByVal UseProxy As Boolean = False, Optional ByVal ProxyAddress As String = "" _
                                 , Optional ByVal ProxyPort As Integer = 0, Optional ByVal UserName As String = "" _
                                 , Optional ByVal PassWord As String = "", Optional ByVal Domain As String = "" _
                                 , Optional ByVal ShowProgress As Boolean = False) As String
        Try


            Dim content As String
            ' New Byte(999) has 1000 elements, which matches the count passed to Read.
            Dim bytes() As Byte = New Byte(999) {}
            Dim bytesRead As Integer

            Dim stream As Stream
            Dim request As WebRequest = WebRequest.Create(URL)
            Dim response As WebResponse
            If UseProxy = True Then
                Dim proxy As WebProxy = New WebProxy(ProxyAddress, ProxyPort)
                If Domain <> "" Then
                    proxy.Credentials = New NetworkCredential(UserName, PassWord, Domain)
                Else
                    proxy.Credentials = New NetworkCredential(UserName, PassWord)
                End If
                request.Proxy = proxy
            End If
            request.Method = "GET"
            ' Five seconds, in milliseconds, for GetResponse.
            request.Timeout = 5000
            response = request.GetResponse
            If ShowProgress Then
                ' Cleared before writing, so an interrupted download leaves no install offer
                ' behind.
                gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "0")
                Dim fs As FileStream

                If gs_AutoUpdateFolder <> "" Then
                    If System.IO.Directory.Exists(gs_AutoUpdateFolder) Then
                        fs = New FileStream(gs_AutoUpdateFolder & "\AOEOOLUpdate.exe", FileMode.Create)
                    Else
                        fs = New FileStream(AppPath & "\AOEOOLUpdate.exe", FileMode.Create)
                    End If
                Else
                    fs = New FileStream(AppPath & "\AOEOOLUpdate.exe", FileMode.Create)
                End If


                stream = response.GetResponseStream
                Dim downloadform As msgForm
                downloadform = New msgForm
                downloadform.cmdCancel.Visible = True
                downloadform.Text2.Text = "Downloading Update:"
                downloadform.Text = gs_AppName & " Outlook Sync Tool" & " Progress"
                downloadform.Show()
                ' ContentLength is -1 when the server gives no length; Max turns that into 0.
                downloadform.pbProg.Maximum = Math.Max(response.ContentLength, 0)
                gb_CancelPressed = False
                Do
                    ' Read returns 0 only at the end of the stream, which ends the loop; the final
                    ' zero-length write does nothing.
                    bytesRead = stream.Read(bytes, 0, 1000)
                    fs.Write(bytes, 0, bytesRead)
                    ' Capped at Maximum; when the length is unknown, Maximum is 0 and the bar
                    ' stays at 0.
                    If downloadform.pbProg.Value + bytesRead <= downloadform.pbProg.Maximum Then
                        downloadform.pbProg.Value = downloadform.pbProg.Value + bytesRead
                    Else
                        downloadform.pbProg.Value = downloadform.pbProg.Maximum
                    End If
                    ' 512000 of 1024000 bytes shows "Downloading 500kb of 1000kb"; an unknown
                    ' length shows "of 0kb".
                    downloadform.txtProg.Text = "Downloading " & CInt(downloadform.pbProg.Value / 1024) & "kb of " & CInt(response.ContentLength / 1024) & "kb"
                    Application.DoEvents()
                    ' Cancelling jumps past the flag updates, so RunUpdate stays "0" and no
                    ' install is offered.
                    If gb_CancelPressed Then
                        gb_CancelPressed = False
                        GoTo lblexit
                    End If
                Loop Until bytesRead = 0
                downloadform.pbProg.Value = downloadform.pbProg.Maximum

                If gs_AutoUpdateFolder <> "" Then
                    If System.IO.File.Exists(gs_AutoUpdateFolder & "\AOEOOLUpdate.exe") Then
                        Dim currentFile As String
                        Dim Newfile As String
                        currentFile = (gs_AutoUpdateFolder & "\AOEOOLUpdate.exe")
                        Newfile = (AppPath & "\AOEOOLUpdate.exe")
                        Dim retvalue As Long
                        ' Copies the file into AppPath, and a nonzero result sets the flag; the
                        ' flag is set again below in any case.
                        retvalue = CopyFile(currentFile, Newfile, 0)

                        If retvalue <> 0 Then

                            gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "1")
                        End If
                    End If
                Else
                    gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "1")
                End If


                stream.Close()
                fs.Close()
                downloadform.Close()
                downloadform = Nothing
                gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "1")
                ' Yes launches the installer and ends the process. On No, execution falls into
                ' lblexit: closing the closed streams again is allowed, and downloadform is
                ' Nothing, so the null-conditional call skips it.
                If MsgBox("Download completed successfully!." & vbCrLf & "Would you like to install the recently downloaded update?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, gs_AppName & " Outlook Sync Tool") = MsgBoxResult.Yes Then
                    Shell(AppPath & "\AOEOOLUpdate.exe", AppWinStyle.MinimizedFocus)

                    gf_SaveRegSetting(REGFOLDER, "GENERAL", "RunUpdate", "0")
                    Environment.Exit(1)
                End If
lblexit:
                stream.Close()
                fs.Close()
                downloadform?.Close()
                downloadform = Nothing
                ' "Done" is returned for a completed download and for a cancelled one alike.
                content = "Done"
            Else
                Dim sr As StreamReader = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                content = sr.ReadToEnd()
                sr.Close()
            End If
            Return content

        Catch
            ' eat the Exception
        End Try
        ' Reached only when an exception was caught above.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Reads from HKCU SOFTWARE under a fixed vendor key, then AppName and SectionName. A missing
    ''' key returns the default untrimmed; a missing value returns the default trimmed. The result
    ''' is always a string, even though the declared type is Object.
    ''' </summary>
    Public Function gf_GetRegSetting(ByVal AppName As String, ByVal SectionName As String, ByVal KeyName As String, ByVal DefaultValue As String) As Object

        Dim KeyPath As String
        Dim ret As String

        KeyName = Trim(KeyName)
        KeyPath = "SOFTWARE\BRINOMEX\" & AppName & "\" & Trim(SectionName)
        Dim rkey As Microsoft.Win32.RegistryKey = Nothing
        rkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(KeyPath)
        If rkey Is Nothing Then
            Return DefaultValue
        Else
            ' GetValue returns an Object, and assigning it to ret converts it to text, so a DWORD
            ' value of 1 comes back as "1".
            ret = rkey.GetValue(KeyName, DefaultValue)
            Dim trimmedValue As String = Trim(ret)
            If Not (rkey Is Nothing) Then
                rkey.Close()
            End If
            Return trimmedValue
        End If
    End Function

    ''' <summary>
    ''' CreateSubKey opens the key or creates it, and the value is always stored as trimmed text.
    ''' The ByRef arguments are only read, never written back. Failures, such as denied access, are
    ''' swallowed.
    ''' </summary>
    Public Sub gf_SaveRegSetting(ByRef AppName As String, ByRef SectionName As String, ByRef KeyName As String, ByRef KeyValue As Object)
        Try
            Dim KeyPath As String
            Dim strKeyName As String
            Dim strKeyValue As String

            KeyPath = "SOFTWARE\BRINOMEX\" & AppName & "\" & Trim(SectionName)

            Dim rkey As Microsoft.Win32.RegistryKey = Nothing
            rkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(KeyPath)

            strKeyName = Trim(KeyName)
            strKeyValue = Trim(KeyValue)
            rkey.SetValue(strKeyName, strKeyValue)

            rkey.Close()

        Catch
            ' eat the Exception
        End Try

    End Sub

    ''' <summary>
    ''' The exact message "Disk or network error." shows only a reconnect note. Otherwise, unless
    ''' noMessage is True, the user sees the error text and the exception is passed to
    ''' frmSendMessage.
    ''' </summary>
    Public Sub gp_ExceptionHandler(ByRef ex As Exception, Optional ByVal noMessage As Boolean = False)
        'Incase of any error in the application.
        Dim strMessage As String
        strMessage = gs_AppName & " has detected an error in the application. Please contact " & gs_AppName & vbCrLf
        strMessage = strMessage & "technical support for assistance. You can do so by sending an email" & vbCrLf
        ' The support contact depends on the app name, compared without regard to case.
        If gs_AppName.ToLower = "elritec" Then
            strMessage = strMessage & "to ""support@product-one.example"" or by calling 555-0100. The error details are:" & vbCrLf & vbCrLf
        Else
            strMessage = strMessage & "to ""support@product-two.example"" or by calling 555-0100. The error details are:" & vbCrLf & vbCrLf
        End If

        Dim ErrMsg As String
        ErrMsg = "Error Source = " & ex.Source & vbCrLf
        ErrMsg = ErrMsg & "Error Message: " & ex.Message & vbCrLf
        ErrMsg = ErrMsg & ex.StackTrace & vbCrLf & vbCrLf

        strMessage = strMessage & ErrMsg & "Thank You." & vbCrLf

        If ex.Message = "Disk or network error." Then
            MsgBox("The connection to the server is lost. Application will attempt to reconnect.")
        Else
            If Not noMessage Then
                MsgBox(strMessage, MsgBoxStyle.Exclamation, "Warning")
                Application.DoEvents()
                Dim objExceptionForm As frmSendMessage = New frmSendMessage
                objExceptionForm.SetBRINOMEXServerAddress = "http://www.errors.example/ExceptionData/SendExceptionData.asp"
                ' Passes the full type name of the method that threw, plus the exception, to the
                ' reporting form.
                objExceptionForm.SendErrorsToBRINOMEX("", "", ex.TargetSite.DeclaringType.FullName, "AOOL2015Net", ex)
                objExceptionForm = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Plays asynchronously, so the call returns before the sound ends; the return value is not
    ''' used.
    ''' </summary>
    Public Sub gp_playSound(ByRef sndFile As String)
        Dim flags As Short
        Dim retval As Short

        flags = SND_ASYNC
        retval = sndPlaySound(sndFile, flags)
    End Sub

End Module
