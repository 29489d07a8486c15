' Keeps Outlook mail items and the database in step through clsElriTecHelper, in two directions.
' For opening a stored email, gf_CreateOutlookEmail builds an Outlook mail with lf_CreateNewMail
' in a folder chosen by gf_GetMailFolder and shows it modally. While it is open, the Write and
' Close handlers write edits, recipients and attachments back to the database. For sync,
' gf_SyncEmail walks the Outlook folder groups changed since the last sync and records each mail
' not yet known as an email, a document and contact links, through lf_AddNewEmailsToAO or
' lf_AddNewEmailToAO. The OUTLOOKID user property ties each Outlook item to its sync entry, and
' the upload step reads shared fields that its callers must set first.
Imports Microsoft.Office.Interop

''' <summary>
''' All state is Shared, so only one mail operation can be in progress at a time. The methods pass
''' results through these fields: _mailFolder, CurrentMailID, li_EmailDocID and EmailFolderPaht
''' are written by one method and read by another.
''' </summary>
Public Class clsEmail
    Inherits clsAOGeneral

#Region "Global Variables"
    ''' <summary>
    ''' Id of the email opened by gf_CreateOutlookEmail. lf_MailSaved updates that record,
    ''' lf_MoveSavedMail matches Drafts items against it, and gf_SyncAttachment limits its cleanup
    ''' to that email.
    ''' </summary>
    Private Shared li_currentemilid As Guid
    ''' <summary>
    ''' Document of the opened email, taken from its document_id column in lf_CreateNewMail. While
    ''' it is Guid.Empty, lf_MailSaved skips the document and recipient updates.
    ''' </summary>
    Protected Shared li_EmailDocID As Guid = Guid.Empty
    ''' <summary>
    ''' The mail opened by gf_CreateOutlookEmail. lf_MailSaved and lf_MailClose are item event
    ''' handlers with no item argument, so they reach the mail only through this field.
    ''' </summary>
    Private Shared go_newmail As Outlook.MailItem = Nothing
    ''' <summary>
    ''' Set by gf_GetMailFolder and by both sync writers. Items.Add, SaveSentMessageFolder, the
    ''' Drafts move and the project-or-contact choice in gf_CreateEmailAttachment all depend on it.
    ''' </summary>
    Private Shared _mailFolder As Outlook.MAPIFolder = Nothing
    ''' <summary>
    ''' FolderPath of the last folder that gf_GetMailFolder resolved. lf_MailSaved stores it with
    ''' the email record.
    ''' </summary>
    Private Shared EmailFolderPaht As String = String.Empty
    ''' <summary>
    ''' Set by lf_MailClose when the user answers No to the save prompt.
    ''' </summary>
    Private Shared lp_IsMailDeletd As Boolean = False
    ''' <summary>
    ''' Set by lf_MailClose. It is True after a Yes answer, or when an already saved mail was not
    ''' sent.
    ''' </summary>
    Private Shared lp_IsMailSaved As Boolean = False
    ''' <summary>
    ''' Cleared before and set after each gf_CreateEmailAttachment call in the sync writers, so it
    ''' stays False if that call throws.
    ''' </summary>
    Private Shared AttachmentCreated As Boolean = False
    Private Shared CurrentMailID As Guid
    Private Shared CurrentMailType As clsEmail.Enm_AOEmailFolder = clsEmail.Enm_AOEmailFolder.Contact_eMails
    ''' <summary>
    ''' When True, every Write of the opened mail also runs gf_SyncAttachment after the upload step.
    ''' </summary>
    Private Shared syncAttachments As Boolean = False
#End Region

#Region "Public Enum"
    ''' <summary>
    ''' Chooses the category folder in gf_GetMailFolder: Contact, Company, Project or General
    ''' eMails. gf_CreateEmailAttachment uses only Project_eMails and Contact_eMails.
    ''' </summary>
    Public Enum Enm_AOEmailFolder
        Contact_eMails = 0
        Company_eMails = 1
        Project_eMails = 2
        General_eMails = 3
    End Enum
#End Region

#Region "Custum functions"

    ''' <summary>
    ''' Views the detail. due to Call back from server.
    ''' </summary>
    ''' <param name="email_id">The email id.</param>
    Public Shared Sub gf_ViewEmailDetail(ByVal email_id As System.Guid)
        Try
            ' Only the first detail row is used. The loop below exits after one pass, whatever
            ' that row holds.
            Dim ldt_Detail As DataTable = clsElriTecHelper.gf_GetEmeilDetail(email_id)
            ' The Outlook id kept in the sync entry for this email. It is compared with each
            ' item's OUTLOOKID property.
            Dim ls_OutlookID As String = clsElriTecHelper.gf_GetOutlookEntryID(email_id, "user_sync_email")
            Dim Folder As Object = Nothing
            For Each ldr In ldt_Detail.Rows
                If Not String.IsNullOrEmpty(ldr("email_path").ToString) Then
                    ' A stored email_path goes through GetFolderByPath, which adds the base prefix
                    ' to relative paths and gives Nothing for a missing folder.
                    Folder = GetFolderByPath(ldr("email_path").ToString)
                Else
                    If Folder Is Nothing Then
                        ' With no stored path, the folder is worked out from the email's project
                        ' or contacts. This can create folders, and it also sets _mailFolder and
                        ' EmailFolderPaht.
                        Folder = gf_GetMailFolder(email_id, "")
                    End If
                End If
                Exit For
            Next
            ' Linear scan of the folder. The first item whose OUTLOOKID matches is shown modally,
            ' and the method returns when it closes. With no match, nothing is shown.
            For Each lo_item In Folder.Items
                If lo_item.UserProperties("OUTLOOKID") IsNot Nothing AndAlso (lo_item.UserProperties("OUTLOOKID").Value.ToString = ls_OutlookID) Then
                    lo_item.display(True)
                    Exit Sub
                End If
            Next
        Catch ex As System.Runtime.InteropServices.COMException
            ' A COM error with this exact code is ignored without any report. Every other COM
            ' error is raised through the error event.
            If ex.ErrorCode = -2147221233 Then
                'Desctructive Deletion
            Else
                clsAOGeneral.OnAOOutlookErrorEvnt.Invoke("gf_ViewEventDetail", New AOOutlookErrArgs(ex.ToString))
            End If
        Catch ex As Exception
            clsAOGeneral.OnAOOutlookErrorEvnt.Invoke("gf_ViewEmailDetail", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Adds the ElriTec email as an Outlook mail in its project, company, contact or general folder
    ''' and opens it. Saving it there writes it back to ElriTec through lf_MailSaved.
    ''' </summary>
    ''' <param name="id">The email id.</param>
    Public Shared Sub gf_CreateOutlookEmail(ByVal id As System.Guid)
        Try
            ' lf_MailSaved, lf_MoveSavedMail and the attachment upload read these shared fields.
            li_currentemilid = id
            CurrentMailID = id
            ' Besides returning the item, lf_CreateNewMail sets _mailFolder and EmailFolderPaht
            ' (through gf_GetMailFolder) and, when document_id is given, li_EmailDocID. The
            ' handlers below read all of these.
            go_newmail = lf_CreateNewMail(id)
            ' Attaches every file in the local DownloadedFiles folder. gf_CreateEmailAttachment
            ' later skips these same file names, so they are not uploaded again.
            gf_AddAttachment(id, go_newmail)
            ' The email id is the OUTLOOKID that the sync entry stores, so EMAIL VIEW, the Drafts
            ' move and the next sync know the mail by it.
            lf_SetObjectProperties(go_newmail, "OUTLOOKID", id.ToString)
            lf_SetObjectProperties(go_newmail, "ArchiID", id.ToString)
            ' The sync entry is written before the mail is shown. Because the Outlook id passed is
            ' the email id, the OUTLOOKID lookups in gf_ViewEmailDetail and lf_MoveSavedMail can
            ' find this mail.
            clsElriTecHelper.gf_CreateorUpdatUserSyncEntry(clsAOGeneral.GlobalUserID, id, clsAOGeneral.GlobalOlClientID, id.ToString, "user_sync_email")
            ' The handlers must be attached before Display(True), which blocks. Any save made
            ' while the inspector is open raises Write, and that event carries the edits back
            ' through lf_MailSaved.
            AddHandler DirectCast(go_newmail, Outlook.ItemEvents_10_Event).Write, AddressOf lf_MailSaved
            ' Close runs lf_MailClose, which can prompt the user and can cancel the close.
            AddHandler DirectCast(go_newmail, Outlook.ItemEvents_10_Event).Close, AddressOf lf_MailClose
            AddHandler DirectCast(go_newmail, Outlook.ItemEvents_10_Event).Send, AddressOf lf_MailSend
            ' Display(True) returns once the inspector is closed. A mail saved into Drafts is then
            ' moved to the target folder.
            go_newmail.Display(True)
            lf_MoveSavedMail()
        Catch ex As Exception
            ' Errors from any step, the modal display included, are raised through the error
            ' event. Nothing is rethrown.
            clsAOGeneral.OnAOOutlookErrorEvnt.Invoke("gf_CreateOutlookEmail", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Gets the folder by path.
    ''' </summary>
    ''' <param name="FolderPath">The folder path.</param>
    ''' <returns></returns>
    Public Shared Function GetFolderByPath(ByVal FolderPath As String) As Outlook.MAPIFolder
        Dim strFolderNames() As String
        Dim intX As Int32
        Dim oFolder As Outlook.MAPIFolder = Nothing
        Dim oFolders As Outlook.Folders = Nothing

        ' The return value is discarded. The call runs before gs_OutlookBaseFolderName is read
        ' below.
        clsAOGeneral.gf_GetArchiFolder(Outlook.OlItemType.olContactItem)
        ' A relative path gets the base folder prefix. For example, "\Project eMails\2301:
        ' Library" becomes "\\<base>\ElriTec\Project eMails\2301: Library". Paths that already
        ' contain the prefix pass through unchanged.
        If Not FolderPath.Contains("\\" + clsAOGeneral.gs_OutlookBaseFolderName + "\ElriTec") Then
            FolderPath = "\\" + clsAOGeneral.gs_OutlookBaseFolderName + "\ElriTec" + FolderPath
        End If
        ' From here on, any runtime error jumps to L0 and the function returns Nothing. This
        ' includes an Outlook failure when a folder name is not found.
        On Error GoTo L0
        ' After "\\" is removed, the first segment names the store and each further segment is one
        ' level down. "Mailbox\ElriTec\Project eMails\X" is walked in four steps.
        If Left(FolderPath, 2) = "\\" Then FolderPath = Right(FolderPath, Len(FolderPath) - 2)
        strFolderNames = Split(FolderPath, "\")
        oFolders = clsAOGeneral.gf_OutLookApplication().Session.Folders
        ' The first segment is looked up by name among the session's top-level folders, which are
        ' the stores.
        oFolder = oFolders(strFolderNames(0))
        If Not oFolder Is Nothing Then
            For intX = 1 To UBound(strFolderNames)
                oFolders = oFolder.Folders
                oFolder = oFolders(strFolderNames(intX))
                ' Stops as soon as a level cannot be resolved, so the result is either the full
                ' path or Nothing, never a partial walk.
                If oFolder Is Nothing Then Return Nothing
            Next
        End If
        Return oFolder
L0:
        Return Nothing
    End Function

    ''' <summary>
    ''' creates attachments for current mail
    ''' </summary>
    ''' <param name="emailid">The emailid.</param>
    ''' <param name="_emal">The _emal.</param>
    Public Shared Sub gf_AddAttachment(ByVal emailid As System.Guid, ByRef _emal As Microsoft.Office.Interop.Outlook.MailItem)
        ' A file that Attachments.Add rejects is skipped and the loop goes on. A missing directory
        ' attaches nothing.
        On Error Resume Next
        ' The folder sits beside the running assembly, not in the user profile. The upload step
        ' reads the same path.
        Dim ls_downloadedFilesDir As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\EmailAttachments\DownloadedFiles"
        If System.IO.Directory.Exists(ls_downloadedFilesDir) Then
            Dim Files As String() = System.IO.Directory.GetFiles(ls_downloadedFilesDir)
            For Each file As String In Files
                _emal.Attachments.Add(file)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creates the new mail.
    ''' </summary>
    ''' <returns></returns>
    Private Shared Function lf_CreateNewMail(ByVal li_emailid As Guid, Optional ByVal lo_MailDetail As DataRow = Nothing, Optional ByVal isSentMail As Boolean = False) As Outlook.MailItem
        Dim lo_mailitem As Outlook.MailItem
        Dim lb_html, lb_project As Boolean
        Dim ls_signatureType As String = String.Empty
        Dim ls_signature As String = String.Empty
        Dim lb_ishtmlbody As Boolean = False
        Dim ls_signatureOption As String
        Try
            ' When no row is passed, the first detail row is fetched. An empty table leaves it
            ' Nothing.
            If lo_MailDetail Is Nothing Then
                Dim ldt_detail As DataTable = clsElriTecHelper.gf_GetEmeilDetail(li_emailid)
                lo_MailDetail = If(ldt_detail.Rows.Count > 0, ldt_detail.Rows(0), Nothing)
            End If
            Dim Contacts = String.Empty
            lb_project = False
            ' The folder lookup runs even without detail. lb_project is passed ByRef and comes
            ' back True only for a project email.
            _mailFolder = gf_GetMailFolder(li_emailid, Contacts, lb_project)
            ' The item is created directly in the category folder, not in Drafts.
            lo_mailitem = _mailFolder.Items.Add(Outlook.OlItemType.olMailItem)
            ' With no detail row, a blank item is returned that is already placed in the category
            ' folder.
            If lo_MailDetail Is Nothing Then Return lo_mailitem
            lb_html = False
            ' The option comes back as "type~signature". The part before the tilde goes into
            ' ls_signatureType and the part after into ls_signature. For example, "HTML~" gives "HTML"
            ' and "". With no options row, both stay empty.
            ls_signatureOption = clsElriTecHelper.gf_ExecuteScalar("select top(1) isnull(email_signature_type ,'')+'~'+ISNULL(email_signature,'')  as email_signature from user_sync_options where user_id='" & clsAOGeneral.GlobalUserID.ToString & "'")
            If Not String.IsNullOrEmpty(ls_signatureOption) Then
                If ls_signatureOption.Contains("~") Then
                    ls_signatureType = ls_signatureOption.Split("~")(0).Trim
                    ls_signature = ls_signatureOption.Split("~")(1).Trim

                End If
            End If
            With lo_mailitem
                ' Each field is compared with "(NULL)" after upper-casing, so any casing of that
                ' text becomes an empty string. Any other value is copied as it is.
                .BCC = If(lo_MailDetail("email_bcc").ToString.ToUpper = "(NULL)", String.Empty, lo_MailDetail("email_bcc").ToString)
                .CC = If(lo_MailDetail("email_cc").ToString.ToUpper = "(NULL)", String.Empty, lo_MailDetail("email_cc").ToString)
                .Subject = If(lo_MailDetail("email_subject").ToString.ToUpper = "(NULL)", String.Empty, lo_MailDetail("email_subject").ToString)
                .Body = lo_MailDetail("email_text_body").ToString
                .[To] = If(lo_MailDetail("email_to").ToString.ToUpper = "(NULL)", String.Empty, lo_MailDetail("email_to").ToString)
                .SentOnBehalfOfName = If(lo_MailDetail("email_from").ToString.ToUpper = "(NULL)", String.Empty, lo_MailDetail("email_from").ToString)
                .MessageClass = "IPM.Note"
                If lo_MailDetail("email_subject").ToString.Contains("RE:") Then
                    lb_ishtmlbody = True
                ElseIf lo_MailDetail("email_subject").ToString.StartsWith("FW:") Then
                    lb_ishtmlbody = True
                End If
                ' Only a signature type of "HTML", in any case and with surrounding spaces
                ' trimmed, selects HTML. Any other value, empty included, keeps the mail plain
                ' text and leaves email_html_body unused.
                If Not String.IsNullOrEmpty(ls_signatureType) AndAlso ls_signatureType.Trim.ToUpper = "HTML" Then lb_html = True

                .Body = lo_MailDetail("email_text_body").ToString
                If lb_html Then
                    .BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                    .HTMLBody = lo_MailDetail("email_html_body").ToString
                Else
                    .BodyFormat = Outlook.OlBodyFormat.olFormatPlain
                End If


                ' A sent copy is stored in the same category folder as the draft.
                .SaveSentMessageFolder = _mailFolder
            End With

            ' PROJECTNAME is set only when gf_GetMailFolder reported a project email.
            If lb_project Then lf_SetObjectProperties(lo_mailitem, "PROJECTNAME", lo_MailDetail("clc_project_name").ToString())
            lf_SetObjectProperties(lo_mailitem, "EmailContacts", Contacts)

            ' li_EmailDocID changes only when document_id holds text. Text that does not parse
            ' gives Guid.Empty.
            If Not String.IsNullOrEmpty(lo_MailDetail("document_id").ToString) Then
                Guid.TryParse(lo_MailDetail("document_id").ToString, li_EmailDocID)
            End If

            ' With no stored signature, a signature file named after gs_AppName is read from the
            ' user's Outlook Signatures folder. It is put in front of the body after two line
            ' breaks. If the file is missing, only the breaks and a third break are added.
            If String.IsNullOrEmpty(ls_signature) Then
                Dim ls_signatureFile As String = Environ("appdata") & "\Microsoft\Signatures\" & clsAOGeneral.gs_AppName & ".htm"
                lo_mailitem.HTMLBody = "<br><br>" + GetSignature(ls_signatureFile) & "<br>" & lo_mailitem.HTMLBody
            End If
        Catch ex As Exception
            ' Errors are reported and not rethrown. The caller then gets whatever item was
            ' created, which is Nothing if the failure came before Items.Add.
            clsAOGeneral.OnAOOutlookErrorEvnt.Invoke("lf_CreateNewMail", New AOOutlookErrArgs(ex.ToString))
        End Try
        Return lo_mailitem
    End Function

    ''' <summary>
    ''' Reads a text file with the late-bound Scripting FileSystemObject and returns an empty string
    ''' on any failure.
    ''' </summary>
    Private Shared Function GetSignature(ByVal sFile As String) As String
        Dim sSig As String
        Dim fso, f
        Try
            fso = CreateObject("Scripting.FileSystemObject")
            ' Mode 1 opens the file for reading, and -2 uses the system default encoding.
            f = fso.GetFile(sFile).OpenAsTextStream(1, -2)
            sSig = f.readall
            f.Close()
        Catch ex As Exception
            ' On failure, including a missing file, the result is empty. The stream is closed only
            ' if it was opened.
            sSig = String.Empty
            If f IsNot Nothing Then f.Close()
        End Try
        Return sSig
    End Function

    Public Shared Function gf_GetMailFolder(ByVal li_emailid As Guid, ByRef ls_email_contacta As String, Optional ByRef isprojectemail As Boolean = False) As Outlook.MAPIFolder
        ' The category folders live under this folder, which is resolved for mail items.
        Dim lo_archiMailFolder As Outlook.MAPIFolder = clsAOGeneral.gf_GetArchiFolder(Outlook.OlItemType.olMailItem)
        Dim ls_folderName As String = String.Empty
        Dim lo_contact As DataRow
        Dim lo_folderType As clsEmail.Enm_AOEmailFolder = clsEmail.Enm_AOEmailFolder.General_eMails
        ' A non-empty project name makes this a project email, and that name becomes the subfolder
        ' name. Project always takes precedence over contacts.
        ls_folderName = clsElriTecHelper.gf_GetProjectFullName(li_emailid)
        If Not String.IsNullOrEmpty(ls_folderName) Then
            isprojectemail = True
            lo_folderType = clsEmail.Enm_AOEmailFolder.Project_eMails
        Else
            ' Contacts are first asked for with True, and the first row wins. Only when that gives
            ' nothing is the broader list asked for with False.
            Dim ld_contactlist As DataTable = clsElriTecHelper.gf_GetContactsDeailByEmailid(li_emailid, True)
            lo_contact = Nothing
            If Not ld_contactlist Is Nothing AndAlso ld_contactlist.Rows.Count > 0 Then
                lo_contact = ld_contactlist.Rows(0)
            Else

                ld_contactlist = clsElriTecHelper.gf_GetContactsDeailByEmailid(li_emailid, False)

                ' With one row, it is used. With several rows, the first whose contact_id differs
                ' from GlobalUserID is used, so the current user's own row is passed over.
                If Not ld_contactlist Is Nothing AndAlso ld_contactlist.Rows.Count = 1 Then
                    lo_contact = ld_contactlist.Rows(0)
                ElseIf Not ld_contactlist Is Nothing AndAlso ld_contactlist.Rows.Count > 1 Then
                    For Each dr In ld_contactlist.Rows
                        If Not dr("contact_id") Is Nothing Then
                            If CType(dr("contact_id"), Guid).ToString <> clsAOGeneral.GlobalUserID.ToString Then
                                lo_contact = dr
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
            If Not lo_contact Is Nothing Then
                ' Precedence: a company name gives a Company folder named after the company.
                ' Otherwise first and last names give a Contact folder such as "Lee, Ann" for
                ' first "Ann", last "Lee". Otherwise the contact_id text names a Contact folder.
                If Not String.IsNullOrEmpty(lo_contact("Company_Name").ToString) Then
                    lo_folderType = clsEmail.Enm_AOEmailFolder.Company_eMails
                    ls_folderName = lo_contact("Company_Name").ToString
                ElseIf Not String.IsNullOrEmpty(lo_contact("first_name").ToString) AndAlso Not String.IsNullOrEmpty(lo_contact("last_name").ToString) Then
                    ls_folderName = lo_contact("last_name").ToString + ", " + lo_contact("first_name").ToString
                    lo_folderType = clsEmail.Enm_AOEmailFolder.Contact_eMails
                Else
                    ls_folderName = lo_contact("contact_id").ToString
                    lo_folderType = clsEmail.Enm_AOEmailFolder.Contact_eMails
                End If
            End If
        End If
        ' Cleared so that a folder left from an earlier call cannot be returned.
        _mailFolder = Nothing
        Dim lo_parent_folder As Outlook.MAPIFolder = Nothing
        ' Stays "General eMails" when no project or contact was found.
        Dim ls_parentFolder As String = "General eMails"
        If lo_folderType = clsEmail.Enm_AOEmailFolder.Contact_eMails Then
            ls_parentFolder = "Contact eMails"
        ElseIf lo_folderType = clsEmail.Enm_AOEmailFolder.Company_eMails Then
            ls_parentFolder = "Company eMails"
        ElseIf lo_folderType = clsEmail.Enm_AOEmailFolder.Project_eMails Then
            ls_parentFolder = "Project eMails"
        End If
        ' The category folder is created under the ElriTec mail folder when it is missing. The
        ' olFolderInbox argument makes it a mail folder.
        For Each fold As Outlook.MAPIFolder In lo_archiMailFolder.Folders
            If fold.Name = ls_parentFolder Then
                lo_parent_folder = fold
                Exit For
            End If
        Next
        If lo_parent_folder Is Nothing Then
            lo_parent_folder = lo_archiMailFolder.Folders.Add(ls_parentFolder, Outlook.OlDefaultFolders.olFolderInbox)
        End If
        ' Every general email shares one subfolder named "eMails". A category with no derived name
        ' falls back to it too.
        If String.IsNullOrEmpty(ls_folderName) Or lo_folderType = clsEmail.Enm_AOEmailFolder.General_eMails Then
            ls_folderName = "eMails"
        End If
        Dim ls_scount As Integer = 0
        ' An existing subfolder is reused only on an exact name match.
        For Each fold As Outlook.MAPIFolder In lo_parent_folder.Folders
            If fold.Name = ls_folderName Then
                _mailFolder = fold
                Exit For
            ElseIf fold.Name.Contains(ls_folderName) AndAlso lo_folderType = clsEmail.Enm_AOEmailFolder.Contact_eMails Then
                If fold.Name = ls_folderName Then ls_scount = ls_scount + 1
            End If

        Next
        If _mailFolder Is Nothing Then
            If ls_scount > 0 And lo_folderType <> clsEmail.Enm_AOEmailFolder.Company_eMails Then
                ls_folderName = ls_folderName + "[" + ls_scount.ToString + "]"
            End If
            ' With no match, a subfolder is created under the category folder. Folders.Add without
            ' a type argument gives it the parent's item type.
            _mailFolder = lo_parent_folder.Folders.Add(ls_folderName)
        End If

        ' Recorded for lf_MailSaved, which stores it with the email.
        EmailFolderPaht = _mailFolder.FolderPath

        Return _mailFolder
    End Function

    ''' <summary>
    ''' Saves the current email  item
    ''' </summary>
    Private Shared Sub lf_MailClose(ByRef lb_cancel As Boolean)
        Try
            Dim ls_response As MsgBoxResult
            ' The prompt appears only when there are unsaved changes. DefaultDesktopOnly puts the
            ' box on the active desktop, because no form owns it.
            If Not go_newmail.Saved Then
                ls_response = MessageBox.Show("Do You Want To Save Changes?", clsAOGeneral.gs_MessageBoxTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)
                If ls_response = MsgBoxResult.Yes Then
                    lp_IsMailSaved = True
                    ' Save raises Write, so lf_MailSaved runs before the close finishes.
                    go_newmail.Save()
                ElseIf ls_response = MsgBoxResult.No Then
                    lp_IsMailDeletd = True
                    go_newmail.Save()
                ElseIf ls_response = MsgBoxResult.Cancel Then
                    ' Cancel stops the close, and the inspector stays open with its edits.
                    lb_cancel = True
                End If
            Else
                ' With nothing unsaved, the saved flag follows whether the mail was sent.
                If go_newmail.Sent Then
                    lp_IsMailSaved = False
                Else
                    lp_IsMailSaved = True
                End If
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            ' Only the COM error with this exact message, for an item already moved or deleted, is
            ' ignored. All other exceptions go back to Outlook.
            If ex.Message <> "The item has been moved or deleted." Then Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Shared Sub lf_MoveSavedMail()
        ' Drafts of the session's default store.
        Dim loFolderItems As Outlook.Items = clsAOGeneral.gf_OutLookApplication.GetNamespace("mapi").GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDrafts).Items
        For Each lo_item As Object In loFolderItems
            Dim lo_mailitem As Outlook.MailItem = CType(lo_item, Outlook.MailItem)
            ' Only the first Drafts item whose OUTLOOKID equals the opened email's id is moved.
            If Not lo_mailitem.UserProperties("OUTLOOKID") Is Nothing AndAlso (lo_mailitem.UserProperties("OUTLOOKID").Value).ToString = li_currentemilid.ToString Then
                ' With no target folder, the draft stays where it is.
                If Not _mailFolder Is Nothing Then
                    lo_mailitem.Move(_mailFolder)
                    Exit For
                End If
            End If
        Next
    End Sub

    Private Shared Sub lf_MailSend(ByRef lb_cancel As Boolean)
    End Sub

    ''' <summary>
    ''' Write event handler for go_newmail. It does not set lb_cancel, so the save always goes
    ''' ahead.
    ''' </summary>
    Private Shared Sub lf_MailSaved(ByRef lb_cancel As Boolean)
        Try
            ' While Write is being handled, Saved is still False if there are changes. The record
            ' is then rewritten with status "Sent", the current time and EmailFolderPaht.
            If Not go_newmail.Saved Then
                clsElriTecHelper.gf_UpdateEmailByID(li_currentemilid, go_newmail.BCC, go_newmail.CC, go_newmail.SentOnBehalfOfName, go_newmail.Subject, go_newmail.Body, go_newmail.To, go_newmail.HTMLBody, "Sent", Date.Now, EmailFolderPaht)
                If li_EmailDocID.ToString <> Guid.Empty.ToString Then
                    clsElriTecHelper.gf_UpdateDocumentDescByID(li_EmailDocID, go_newmail.Subject, go_newmail.Body)
                    lf_CreateMailRecipients(go_newmail, li_EmailDocID)
                End If
            End If
            ' The upload runs on every Write. Attachments already recorded for this email are
            ' found by file name and skipped, so saving twice does not upload twice.
            gf_CreateEmailAttachment(go_newmail.Attachments)
            If syncAttachments Then
                gf_SyncAttachment(go_newmail.Attachments)
            End If
        Catch ex As Exception
            clsAOGeneral.OnAOOutlookErrorEvnt.Invoke("gf_CreateOutlookEmail", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Records each new attachment of the current mail as a document and an email_attachment row,
    ''' then copies the file to a per-email staging folder.
    ''' </summary>
    Public Shared Function gf_CreateEmailAttachment(AOattachment As Outlook.Attachments, Optional isOutlookMail As Boolean = False) As Boolean
        Try

            ' Upload setting of the current user. "0" turns the whole step off.
            Dim lo_uploadFlag = clsElriTecHelper.gf_ExecuteScalar("select top(1) isnull(flag_upload_attachment_on_server,0) from user_sync_options where user_id='" & clsAOGeneral.GlobalUserID.ToString & "'")

            If lo_uploadFlag.ToString.Trim = "0" Then Return False
            If AOattachment.Count = 0 Then Return False
            Dim FolderType As clsEmail.Enm_AOEmailFolder = clsEmail.Enm_AOEmailFolder.Project_eMails
            Dim ls_ProjectNumber, ls_ProjectName, ls_ProjecFulltName, ls_filestroage, ls_fileStorageStructure As String
            Dim li_projectid As Guid
            ' Project storage is chosen only when the parent of _mailFolder is a "Project
            ' eMails" folder. Company and general folders fall to the contact branch. Callers must
            ' set _mailFolder and CurrentMailID first.
            If _mailFolder.Parent.Name.ToUpper.Contains("Project eMails".ToUpper) Then
                FolderType = clsEmail.Enm_AOEmailFolder.Project_eMails
                Dim lo_dt As DataTable
                ' Project number, name, full name and storage folder for CurrentMailID.
                lo_dt = clsElriTecHelper.gf_GetProjectNumberByEamilid(CurrentMailID)
                If lo_dt IsNot Nothing AndAlso lo_dt.Rows.Count > 0 Then
                    ls_ProjectName = lo_dt.Rows(0)("project_name").ToString
                    ls_ProjectNumber = lo_dt.Rows(0)("project_number").ToString
                    ls_ProjecFulltName = lo_dt.Rows(0)("clc_project_name_full").ToString
                    ls_filestroage = lo_dt.Rows(0)("folder").ToString
                    Guid.TryParse(lo_dt.Rows(0)("project_id").ToString, li_projectid)
                End If
                ' The project path is built only when a project number was found, for example
                ' "Project Docs/<folder>/EmailAttachments/EmailID_<id>/".
                If Not String.IsNullOrEmpty(ls_ProjectNumber) Then
                    ls_fileStorageStructure = "Project Docs/" + ls_filestroage + "/EmailAttachments/EmailID_" & CurrentMailID.ToString & "/"

                End If
            Else
                FolderType = clsEmail.Enm_AOEmailFolder.Contact_eMails
                Dim lo_dt = clsElriTecHelper.gf_GetContactIDsByEamilid(CurrentMailID)
                If lo_dt Is Nothing OrElse lo_dt.Rows.Count = 0 Then Return False
                'Getting default Contact 
                Dim lo_email_dr = (From dr As DataRow In lo_dt
                        Where Not String.IsNullOrEmpty(dr.Field(Of String)("is_default_contact")) AndAlso dr.Field(Of String)("is_default_contact") = "1"
                        Select dr).FirstOrDefault
                'Getting a Contact other than the user
                If lo_email_dr Is Nothing Then
                    lo_email_dr = (From dr As DataRow In lo_dt
                               Where dr.Field(Of Guid)("contact_id") <> clsAOGeneral.GlobalUserID
                               Select dr).FirstOrDefault
                End If
                'Getting the user's own Contact
                If lo_email_dr Is Nothing Then
                    lo_email_dr = (From dr As DataRow In lo_dt
                                   Where dr.Field(Of Guid)("contact_id") = clsAOGeneral.GlobalUserID
                                   Select dr).FirstOrDefault
                End If
                'Getting Any Contact
                If lo_email_dr Is Nothing Then
                    lo_email_dr = (From dr As DataRow In lo_dt
                                   Select dr).FirstOrDefault
                End If
                If lo_email_dr Is Nothing Then Return False

                ' Example path: "Contact Docs/C<contact_id>/EmailAttachments/EmailID_<mail id>/".
                ' For a project without a number, ls_fileStorageStructure stays Nothing.
                ls_fileStorageStructure = "Contact Docs/C" + lo_email_dr("contact_id").ToString + "/EmailAttachments/EmailID_" & CurrentMailID.ToString & "/"
            End If

            ' Staging folder beside the assembly, one per email. CreateDirectory does nothing if
            ' the folder already exists.
            Dim ls_save_Path As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\EmailAttachments\FilestoUpload\EmailID_" & CurrentMailID.ToString
            System.IO.Directory.CreateDirectory(ls_save_Path)
            Dim integer_counter As Int16 = 0
            ' Files in DownloadedFiles were attached by gf_AddAttachment. Attachments with the
            ' same file name are skipped, so files that came from there are not uploaded back.
            Dim ls_downloadedFilesDir As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\EmailAttachments\DownloadedFiles"
            Dim Files As String() = Nothing
            If System.IO.Directory.Exists(ls_downloadedFilesDir) Then
                Files = System.IO.Directory.GetFiles(ls_downloadedFilesDir)
            End If
            For Each lo_attachment As Outlook.Attachment In AOattachment
                If Not Files Is Nothing AndAlso Files.Select(AddressOf System.IO.Path.GetFileName).Contains(lo_attachment.FileName) Then
                    Continue For
                End If

                ' An attachment already recorded for this email is found by its original file
                ' name. Quotes are doubled so a name like "O'Neil.pdf" stays one SQL literal.
                Dim cmd As String = "select  filepath from email_attachment ea where filename_original='" & lo_attachment.FileName.Replace("'", "''") & "' and email_id='" & CurrentMailID.ToString & "'"
                Dim file_path_single As Object = clsElriTecHelper.gf_ExecuteScalar(cmd)
                Dim ls_filesaving_path As String = String.Empty

                If file_path_single IsNot Nothing Then
                    ls_filesaving_path = file_path_single.ToString
                End If
                ' A stored filepath means the attachment was recorded before, so it is skipped.
                If Not String.IsNullOrEmpty(ls_filesaving_path) Then
                Else
                    ' The target must resolve inside the staging folder. A file name such as
                    ' "..\x.txt" resolves outside it and is skipped before any row is written.
                    Dim ls_attachment_file As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(ls_save_Path, lo_attachment.FileName))
                    If Not ls_attachment_file.StartsWith(System.IO.Path.GetFullPath(ls_save_Path).TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    Dim ls_extension As String = String.Empty
                    ' The extension is whatever follows the last dot, so "report.v2.pdf" gives
                    ' "pdf". A name without a dot gives an empty extension.
                    If lo_attachment.FileName.Contains(".") Then ls_extension = lo_attachment.FileName.Substring(lo_attachment.FileName.LastIndexOf(".") + 1)
                    Dim doc_id = Guid.NewGuid
                    ' Creation and modification times come from the attachment's parent mail, not
                    ' from the file. The storage values come from the project or contact branch
                    ' above.
                    clsElriTecHelper.gf_CreateNewDocument(doc_id, lo_attachment.Parent.CreationTime, lo_attachment.Parent.LastModificationTime, lo_attachment.Parent.CreationTime, lo_attachment.FileName, lo_attachment.FileName, clsAOGeneral.GlobalOlClientID, clsAOGeneral.GlobalUserID, ls_ProjectNumber, ls_ProjectName, ls_ProjecFulltName, ls_fileStorageStructure, ls_filestroage, 1, Guid.Empty, li_projectid, lo_attachment.FileName, "EmailAttachments/EmailID_" & CurrentMailID.ToString & "/", ls_extension)
                    ' The stored file name is the fixed prefix, the counter and the extension. The
                    ' second new attachment "a.pdf" in one call gets the prefix plus "1.pdf".
                    clsElriTecHelper.gf_CreateEmailAttachment(Guid.NewGuid, CurrentMailID, "EmailAttachments/EmailID_" & CurrentMailID.ToString & "/", Date.Now, clsAOGeneral.GlobalUserID, clsAOGeneral.GlobalUserID, Date.Now, clsAOGeneral.GlobalOlClientID, doc_id, lo_attachment.FileName, "F9K-A050203-0-" + integer_counter.ToString + "." + ls_extension, lo_attachment.FileName)
                    ' The file is written after both rows, so if saving fails, the rows already
                    ' exist.
                    lo_attachment.SaveAsFile(ls_attachment_file)
                    ' The counter grows only for uploaded attachments. Skipped ones leave their
                    ' numbers free.
                    integer_counter += 1
                End If
            Next

        Catch ex As Exception
            ' All failures are reported under the label "gf_SyncMail" and not rethrown.
            clsAOGeneral.OnAOOutlookErrorEvnt.Invoke("gf_SyncMail", New AOOutlookErrArgs(ex.ToString))
        End Try

    End Function

    ''' <summary>
    ''' Deletes the attachment rows of the opened email whose original file name is no longer among
    ''' the mail's attachments. Apart from the early exits, it ends without an explicit return
    ''' value.
    ''' </summary>
    Public Shared Function gf_SyncAttachment(AOattachment As Outlook.Attachments) As Boolean
        Try

            Dim lo_uploadFlag = clsElriTecHelper.gf_ExecuteScalar("select top(1) isnull(flag_upload_attachment_on_server,0) from user_sync_options where user_id='" & clsAOGeneral.GlobalUserID.ToString & "'")

            ' Same upload setting as gf_CreateEmailAttachment. "0" or an empty collection stops
            ' the step before any query runs.
            If lo_uploadFlag.ToString.Trim = "0" Then Return False
            If AOattachment.Count = 0 Then Return False

            ' Quoted, comma-separated file names with inner quotes doubled, for example
            ' 'a.pdf','b''s.doc', used as an IN list.
            Dim attachmentids = String.Join(",", AOattachment.Cast(Of Object).Select(Function(atch) "'" & atch.FileName.Replace("'", "''") & "'").ToArray)
            ' Each id is wrapped in "|." markers. The markers are later turned into quotes so the
            ' ids can be used as literals.
            Dim aos_deletedattchment As DataTable = clsElriTecHelper.gf_GetDataTable("select '|.'+CONVERT(varchar(50), email_attachment_id)+'|.' as ID  from email_attachment where filename_original not in(" + attachmentids + ") and email_id='" & li_currentemilid.ToString & "'", "")

            If Not aos_deletedattchment Is Nothing AndAlso aos_deletedattchment.Rows.Count > 0 Then
                attachmentids = String.Join(",", aos_deletedattchment.AsEnumerable.Select(Function(atch As DataRow) atch.Field(Of String)("ID")).ToArray)
                ' "|.<id>|.,|.<id2>|." becomes '<id>','<id2>' for the delete below.
                attachmentids = attachmentids.Replace("|.", "'")
                clsElriTecHelper.gf_ExecuteNonQuery("delete from email_attachment where email_attachment_id in(" + attachmentids + ")")
            End If

        Catch ex As Exception
            clsAOGeneral.OnAOOutlookErrorEvnt.Invoke("gf_SyncMail", New AOOutlookErrArgs(ex.ToString))
        End Try

    End Function

    Public Shared Function gf_SyncEmail() As Boolean
        Dim ls_projectFolder As String
        ' Only items after the stored mail sync date are collected. Each entry pairs a category
        ' folder name with one of its subfolders and that subfolder's mails.
        Dim ld_lasrSyncOn As Date = clsAOGeneral.gf_GetLastSyncDate(Outlook.OlItemType.olMailItem)
        Dim lc_OULmailCollection As List(Of clsEmailSyncHelper) = clsOutlookHelper.gf_GetEmailSyncHelperCollection(ld_lasrSyncOn)
        Dim ls_filestroage As String
        Dim ls_fileStorageStructure As String
        Dim ls_projectFullname As String
        Dim current As Guid
        Dim exist_project_email As New Dictionary(Of String, String)
        ' Progress position across folders, passed to AOOutlookSyncInPrograss.
        Dim pos As Long = 1
        Dim container_contactid As Guid = Guid.Empty
        ' Cleared by any folder-level or company-mail failure. The last sync date moves forward
        ' only if it is still True at the end.
        Dim IsAllSyncsucessfully As Boolean = True
        ' Contact of the logged-in user. It starts every folder's contact list, but the company
        ' branch replaces that list.
        Dim Defaultconatct As Guid = clsElriTecHelper.gf_GetContactIDByUserID(clsAOGeneral.GlobalUserID)
        For Each li_folder As clsEmailSyncHelper In lc_OULmailCollection
            Try
                ' These are reset for every folder so that a contact or a project's values from the
                ' previous folder do not carry into this one.
                container_contactid = Guid.Empty 'In Case of Project Email with multiple user
                ls_filestroage = Nothing
                ls_fileStorageStructure = Nothing
                ls_projectFullname = Nothing
                clsAOGeneral.AOOutlookSyncInPrograss.Invoke(("Checking  " + li_folder.BaseFolder + " for new emails "), li_folder.EamilCollection.Count, pos)
                pos = pos + 1
                current = Guid.Empty
                Dim lb_isproject As Boolean = False
                Dim li_parentid As Guid = Guid.Empty
                Dim li_projectid As Guid = Guid.Empty
                Dim ls_parentfolder As String = String.Empty
                Dim listemail As List(Of Object) = Nothing
                Dim ls_project As String = String.Empty
                ls_projectFolder = li_folder.BaseFolder
                Dim ldt_syncedIDs As DataTable
                Dim contactids As New List(Of String)
                contactids.Add(Defaultconatct.ToString)
                ' Category names are compared in upper case. A folder in any other category, such
                ' as General eMails, takes no branch and goes straight to the filtering below.
                Select Case li_folder.BaseFolder.ToUpper
                    Case "Project eMails".ToUpper
                        ' A project folder is named "number: name" and is split at the last colon.
                        ' For example, "2301: Library" gives ls_project "2301", ls_parentfolder "
                        ' Library" and full name "2301: Library". Without a colon, ldt_syncedIDs is
                        ' not set here and lb_isproject stays False.
                        If Not String.IsNullOrEmpty(li_folder.EmailParentFolder) AndAlso li_folder.EmailParentFolder.Contains(":") Then
                            ls_parentfolder = li_folder.EmailParentFolder.Substring(li_folder.EmailParentFolder.LastIndexOf(":") + 1)
                            ls_project = li_folder.EmailParentFolder.Substring(0, li_folder.EmailParentFolder.LastIndexOf(":"))
                            lb_isproject = True
                            ls_projectFullname = ls_project.Trim + ": " + ls_parentfolder.Trim
                            ' The project is looked up by number, ignoring case, with quotes
                            ' doubled. An unknown number skips the whole folder.
                            Dim dt As DataTable = clsElriTecHelper.gf_GetDataTable("select *  from project where upper(project_number)='" & ls_project.ToUpper.Replace("'", "''") + "'", "")
                            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                                Guid.TryParse(dt.Rows(0)("project_id").ToString, li_projectid)
                                ls_filestroage = dt.Rows(0)("folder")
                                ' Email documents of this project go under "Storage/Project
                                ' Docs/<folder>/Emails/".
                                ls_fileStorageStructure = "Storage/Project Docs/" + ls_filestroage + "/Emails/"
                                li_parentid = clsElriTecHelper.gf_GetDocumentParentID(li_projectid, clsAOGeneral.GlobalOlClientID)
                            Else
                                Continue For
                            End If
                            ' Outlook ids already synced for this project. Mails carrying one of
                            ' them are left out below.
                            ldt_syncedIDs = clsElriTecHelper.gf_GetEamilSyncOutlookIDs(li_folder.BaseFolder.ToUpper, li_projectid.ToString)
                        End If
                    Case "Contact eMails".ToUpper
                        ' A numeric folder name is turned into a contact id by gf_NumbertoGUID. A
                        ' name with a comma is split at the last comma: the trimmed part after it
                        ' is passed first and the part before it second. "Lee, Ann" passes "Ann",
                        ' then "Lee".
                        If IsNumeric(li_folder.EmailParentFolder) Then
                            current = clsAOGeneral.gf_NumbertoGUID(li_folder.EmailParentFolder)
                        ElseIf li_folder.EmailParentFolder.Contains(",") Then
                            Dim lastname As String = li_folder.EmailParentFolder.Substring(li_folder.EmailParentFolder.LastIndexOf(",") + 1)
                            Dim firstname As String = li_folder.EmailParentFolder.Substring(0, li_folder.EmailParentFolder.LastIndexOf(","))
                            current = clsElriTecHelper.gf_GetContactsIDbyFirstnamelastName(lastname.Trim, firstname.Trim)
                            If current = Guid.Empty Then
                                Continue For
                            End If
                        End If

                        ' The contact must exist exactly once, or the folder is skipped. This also
                        ' covers names that produced no id.
                        Dim ls_reply = clsElriTecHelper.gf_ExecuteScalar("select count(*) from contact where contact_id='" & current.ToString & "'")
                        If ls_reply.ToString <> "1" Then Continue For

                        ' Outlook ids already synced for this contact.
                        ldt_syncedIDs = clsElriTecHelper.gf_GetEamilSyncOutlookIDs(li_folder.BaseFolder.ToUpper, current.ToString)
                        container_contactid = current
                    Case "Company eMails".ToUpper
                        Dim dt As DataTable
                        ' The contacts of the company are looked up by the subfolder name. Their
                        ' ids replace the list, so the default contact is no longer in it unless
                        ' the company includes it.
                        dt = clsElriTecHelper.gf_GetCompanyContactsIDList(li_folder.EmailParentFolder)
                        container_contactid = Defaultconatct

                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            contactids = dt.AsEnumerable.Select(Function(t) t.Field(Of String)("id")).ToList()
                        Else
                            Continue For
                        End If
                End Select
                ' For project and company folders current is Guid.Empty, so the empty id text
                ' joins the list. lf_AddNewEmailsToAO and lf_AddNewEmailToAO pass over that value.
                If Not contactids.Contains(current.ToString) Then contactids.Add(current.ToString)
                If Not li_folder.BaseFolder.ToUpper = "Company eMails".ToUpper Then

                    ' A mail is kept when it has no OUTLOOKID, or when its OUTLOOKID is not among
                    ' the synced ids. With synced {A, B}, mails A, C and one without the property
                    ' give C and that one. A mail whose OUTLOOKID holds an empty string is
                    ' dropped.
                    If ldt_syncedIDs IsNot Nothing AndAlso ldt_syncedIDs.Rows.Count > 0 Then
                        Dim lc_mailsOutlookIDS As List(Of String) = (From dr As DataRow In ldt_syncedIDs
                                                   Where Not String.IsNullOrEmpty(dr.Field(Of String)("sync_id_outlook"))
                                                   Select dr.Field(Of String)("sync_id_outlook")).ToList
                        listemail = (From eml
                                            In li_folder.EamilCollection
                                     Where (eml.UserProperties("OUTLOOKID") IsNot Nothing AndAlso Not String.IsNullOrEmpty(eml.UserProperties("OUTLOOKID").Value.ToString) AndAlso Not lc_mailsOutlookIDS.Contains(eml.UserProperties("OUTLOOKID").Value.ToString)) OrElse eml.UserProperties("OUTLOOKID") Is Nothing
                                     Select eml).ToList
                    Else
                        listemail = (From eml In li_folder.EamilCollection Select eml).ToList
                    End If
                    If Not listemail Is Nothing Then
                        lf_AddNewEmailsToAO(Defaultconatct, current, lb_isproject, li_parentid, li_projectid, ls_parentfolder, ls_project, ls_projectFullname, ls_fileStorageStructure, ls_filestroage, listemail, contactids, li_folder.EmailParentFolder, container_contactid)
                    End If
                Else
                    ' Company folders are not filtered. Each mail is checked one at a time against
                    ' the company's email records.
                    listemail = (From eml In li_folder.EamilCollection Select eml).ToList
                    Dim i As Int64 = 1
                    For Each eml In listemail
                        clsAOGeneral.AOOutlookSyncInPrograss.Invoke("syncing emails from " + li_folder.EmailParentFolder, listemail.Count, i)
                        i = i + 1
                        Try
                            Dim lo_mail As Outlook.MailItem = CType(eml, Outlook.MailItem)
                            ' Reset for each mail so that an id from the previous mail cannot
                            ' carry over.
                            ls_OutlookID = ""
                            If Not lo_mail.UserProperties("OUTLOOKID") Is Nothing AndAlso Not String.IsNullOrEmpty(lo_mail.UserProperties("OUTLOOKID").Value.ToString) Then
                                ls_OutlookID = lo_mail.UserProperties("OUTLOOKID").Value.ToString
                            End If
                            If Not String.IsNullOrEmpty(ls_OutlookID) Then
                                Dim ldt_companyEmail As DataTable = clsElriTecHelper.gf_GetCompanyEmailInfo(li_folder.EmailParentFolder.ToUpper, ls_OutlookID)
                                ' A known company email is not created again. Its existing
                                ' document is linked to each company contact, except the default
                                ' contact when gf_IsEmailExists reports 1 for this id.
                                If ldt_companyEmail IsNot Nothing AndAlso ldt_companyEmail.Rows.Count > 0 Then
                                    Dim olDocid As Guid
                                    Guid.TryParse(ldt_companyEmail.Rows(0)("document_id").ToString, olDocid)
                                    For Each ls_linkedContactID In contactids
                                        'Global contact
                                        If ls_linkedContactID = Defaultconatct.ToString AndAlso clsElriTecHelper.gf_IsEmailExists(Defaultconatct, ls_OutlookID) = 1 Then Continue For
                                        clsElriTecHelper.gf_CreateContactDocument(Guid.NewGuid, olDocid, New Guid(ls_linkedContactID), clsAOGeneral.GlobalOlClientID, 0)
                                    Next
                                Else
                                    ' Company mails not yet recorded, or without an OUTLOOKID, go
                                    ' through the single-mail writer. That writer throws instead
                                    ' of reporting, so its failures reach the catch below.
                                    lf_AddNewEmailToAO(Defaultconatct, current, lb_isproject, li_parentid, li_projectid, ls_parentfolder, ls_project, ls_projectFullname, ls_fileStorageStructure, ls_filestroage, lo_mail, contactids, li_folder.EmailParentFolder, container_contactid)
                                End If
                            Else
                                lf_AddNewEmailToAO(Defaultconatct, current, lb_isproject, li_parentid, li_projectid, ls_parentfolder, ls_project, ls_projectFullname, ls_fileStorageStructure, ls_filestroage, lo_mail, contactids, li_folder.EmailParentFolder, container_contactid)
                            End If
                        Catch ex As Exception
                            clsAOGeneral.OnAOOutlookErrorEvnt.Invoke("gf_SyncMail", New AOOutlookErrArgs("BaseFolder:" + li_folder.BaseFolder + ": EmailParentFolder:" + li_folder.EmailParentFolder + ex.ToString))
                            IsAllSyncsucessfully = False
                        End Try
                    Next
                End If
            Catch ex As Exception
                clsAOGeneral.OnAOOutlookErrorEvnt.Invoke("gf_SyncMail", New AOOutlookErrArgs("BaseFolder:" + li_folder.BaseFolder + ": EmailParentFolder:" + li_folder.EmailParentFolder + ex.ToString))
                IsAllSyncsucessfully = False
            End Try
        Next
        ' The stored date is five minutes before now, so the next run's window overlaps this run
        ' by five minutes.
        If IsAllSyncsucessfully Then clsAOGeneral.gf_SetLastSyncDate(Outlook.OlItemType.olMailItem, DateTime.Now.AddMinutes(-5))
    End Function

    ''' <summary>
    ''' Writes each mail in the list as a new email, document and contact links, then stamps the
    ''' Outlook item as synced. Failures are handled per mail and do not clear gf_SyncEmail's
    ''' success flag.
    ''' </summary>
    Public Shared Sub lf_AddNewEmailsToAO(ByVal loginusercontactid As Guid, ByVal contactid As Guid,
                                 ByVal isProjectMail As Boolean, ByVal parentid As Guid, ByVal projectid As Guid, ByVal projectname As String,
                                 ByVal projectnumber As String, ByVal projecnamefull As String, ByVal filestroagestructrue As String,
                                 ByVal projectFolder As String, ByRef listOfeamil As List(Of Object), ByVal EmailContactID As List(Of String), ByVal parentfolder As String, ByVal defaultcontact_id As Guid)
        Dim li_emailExists As Integer = 0
        Dim pos As Integer = 1
        For Each eml As Object In listOfeamil
            Try
                clsAOGeneral.AOOutlookSyncInPrograss.Invoke("syncing emails from " + parentfolder, listOfeamil.Count, pos)
                pos = pos + 1
                Dim lo_Email As Outlook.MailItem
                Try
                    ' An item that is not an Outlook MailItem is skipped without a report.
                    lo_Email = CType(eml, Outlook.MailItem)
                Catch ex As Exception
                    Continue For
                End Try

                ' eml is late-bound, so these member reads are resolved at run time against the
                ' COM item.
                Dim foldrPath As String = eml.Parent.FolderPath
                Dim docid As Guid = Guid.NewGuid
                Dim id As Guid = Guid.NewGuid
                ' Every mail gets a fresh email id and document id with status "Sent". The folder
                ' path is stored with it.
                clsElriTecHelper.gf_CreateNewEmail(id, eml.CreationTime, docid, eml.BCC, eml.CC, eml.CreationTime, eml.HTMLBody,
                     eml.SentOn, "Sent", eml.Subject, eml.Body, eml.To, eml.SentOnBehalfOfName, eml.ReceivedTime, clsAOGeneral.GlobalOlClientID,
                      eml.LastModificationTime, isProjectMail, projectname, foldrPath)
                ' The document is typed "eml" under "Emails/". Body and subject fill its two text
                ' fields, and the project values are empty for non-project folders.
                clsElriTecHelper.gf_CreateNewDocument(docid, eml.CreationTime, eml.LastModificationTime,
                                                          eml.CreationTime, eml.Body, eml.Subject, clsAOGeneral.GlobalOlClientID,
                                                          clsAOGeneral.GlobalUserID, projectnumber, projectname, projecnamefull,
                                                          filestroagestructrue, projectFolder, 0, parentid, projectid, "", "Emails/", "eml")
                ' Project mails are also linked to their project.
                If isProjectMail Then clsElriTecHelper.gf_CreateProjectDocument(docid, projectid, clsAOGeneral.GlobalOlClientID)
                Dim li_EnmailContactid As String
                For Each li_EnmailContactid In EmailContactID
                    If Not li_EnmailContactid = Guid.Empty.ToString Then
                        ' For non-project mails only, the login user's own link is skipped when
                        ' gf_IsEmailExists reports 1 for the mail's OUTLOOKID.
                        If Not isProjectMail AndAlso li_EnmailContactid = loginusercontactid.ToString AndAlso Not lo_Email.UserProperties("OUTLOOKID") Is Nothing AndAlso Not String.IsNullOrEmpty(lo_Email.UserProperties("OUTLOOKID").Value.ToString) Then
                            li_emailExists = clsElriTecHelper.gf_IsEmailExists(loginusercontactid, lo_Email.UserProperties("OUTLOOKID").Value)
                            If li_emailExists = 1 Then Continue For
                        End If
                        ' The contact equal to defaultcontact_id is linked with flag 1, and every
                        ' other contact with 0. Ids are compared without regard to case.
                        If Not defaultcontact_id = Guid.Empty AndAlso defaultcontact_id.ToString.ToUpper = li_EnmailContactid.ToUpper Then
                            'if admin/user is default contact of particualr contact account 
                            clsElriTecHelper.gf_CreateContactDocument(Guid.NewGuid, docid, New Guid(li_EnmailContactid), clsAOGeneral.GlobalOlClientID, 1)
                        Else
                            clsElriTecHelper.gf_CreateContactDocument(Guid.NewGuid, docid, New Guid(li_EnmailContactid), clsAOGeneral.GlobalOlClientID, 0)
                        End If

                    End If
                Next
                ' Recipients that match stored contacts are linked to the same document.
                lf_CreateMailRecipients(eml, docid)
                ' The OUTLOOKID that lf_GetOutlookID gives for the new id is written to the item,
                ' along with ArchiOS and Type. The next run's filter goes by this value.
                ls_OutlookID = clsAOGeneral.lf_GetOutlookID(eml, id.ToString, True)
                clsAOGeneral.lf_SetObjectProperties(eml, "OUTLOOKID", ls_OutlookID)
                clsAOGeneral.lf_SetObjectProperties(eml, "ArchiOS", "SAVE")
                clsAOGeneral.lf_SetObjectProperties(eml, "Type", "OLD")

                ' CurrentMailID and _mailFolder must be set before gf_CreateEmailAttachment
                ' runs. It reads both to build the storage path and to choose between project and
                ' contact storage.
                AttachmentCreated = False
                ' CurrentMailID and _mailFolder are shared, so attachments are stored under this
                ' mail's id and folder. The next mail overwrites both.
                CurrentMailID = id
                _mailFolder = eml.Parent
                gf_CreateEmailAttachment(eml.Attachments, True)
                AttachmentCreated = True
                ' Records the pairing of the new email id and the item's Outlook id for this user.
                clsElriTecHelper.gf_CreateorUpdatUserSyncEntry(clsAOGeneral.GlobalUserID, id, clsAOGeneral.GlobalOlClientID, ls_OutlookID, "user_sync_email", False)
                ' Saving keeps the user properties set above. Without it they would not persist on
                ' the Outlook item.
                eml.Save()
            Catch ex As Exception
                ' A failure is reported and the next mail is processed. Rows written before the
                ' failure stay in the database.
                clsAOGeneral.OnAOOutlookErrorEvnt.Invoke("lf_addNewEmails", New AOOutlookErrArgs(ex.ToString))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Single-mail form of lf_AddNewEmailsToAO, used for company folders. It has no handler of its
    ''' own, so exceptions reach gf_SyncEmail.
    ''' </summary>
    Public Shared Sub lf_AddNewEmailToAO(ByVal loginusercontactid As Guid, ByVal contactid As Guid,
                                 ByVal isProjectMail As Boolean, ByVal parentid As Guid, ByVal projectid As Guid, ByVal projectname As String,
                                 ByVal projectnumber As String, ByVal projecnamefull As String, ByVal filestroagestructrue As String,
                                 ByVal projectFolder As String, ByVal lo_Email As Outlook.MailItem, ByVal EmailContactID As List(Of String), ByVal parentfolder As String, ByVal defaultcontact_id As Guid)
        Dim li_emailExists As Int64
        ' The item's current folder path is stored with the new email record.
        Dim foldrPath As String = lo_Email.Parent.FolderPath
        Dim docid As Guid = Guid.NewGuid
        Dim id As Guid = Guid.NewGuid
        clsElriTecHelper.gf_CreateNewEmail(id, lo_Email.CreationTime, docid, lo_Email.BCC, lo_Email.CC, lo_Email.CreationTime, lo_Email.HTMLBody,
             lo_Email.SentOn, "Sent", lo_Email.Subject, lo_Email.Body, lo_Email.To, lo_Email.SentOnBehalfOfName, lo_Email.ReceivedTime, clsAOGeneral.GlobalOlClientID,
              lo_Email.LastModificationTime, isProjectMail, projectname, foldrPath)

        clsElriTecHelper.gf_CreateNewDocument(docid, lo_Email.CreationTime, lo_Email.LastModificationTime,
                                                  lo_Email.CreationTime, lo_Email.Body, lo_Email.Subject, clsAOGeneral.GlobalOlClientID,
                                                  clsAOGeneral.GlobalUserID, projectnumber, projectname, projecnamefull,
                                                  filestroagestructrue, projectFolder, 0, parentid, projectid, "", "Emails/", "eml")
        ' Same project link as in the list version.
        If isProjectMail Then clsElriTecHelper.gf_CreateProjectDocument(docid, projectid, clsAOGeneral.GlobalOlClientID)
        Dim li_EnmailContactid As String
        For Each li_EnmailContactid In EmailContactID
            If Not li_EnmailContactid = Guid.Empty.ToString Then
                ' Unlike the list version, the login-user existence check here does not depend on
                ' isProjectMail.
                If li_EnmailContactid = loginusercontactid.ToString AndAlso Not lo_Email.UserProperties("OUTLOOKID") Is Nothing AndAlso Not String.IsNullOrEmpty(lo_Email.UserProperties("OUTLOOKID").Value.ToString) Then
                    li_emailExists = clsElriTecHelper.gf_IsEmailExists(loginusercontactid, lo_Email.UserProperties("OUTLOOKID").Value)
                    If li_emailExists = 1 Then Continue For
                End If
                ' Flag 1 marks the link to defaultcontact_id, compared without regard to case.
                ' Every other contact gets 0.
                If Not defaultcontact_id = Guid.Empty AndAlso defaultcontact_id.ToString.ToUpper = li_EnmailContactid.ToUpper Then
                    'if admin/user is default contact of particualr contact account 
                    clsElriTecHelper.gf_CreateContactDocument(Guid.NewGuid, docid, New Guid(li_EnmailContactid), clsAOGeneral.GlobalOlClientID, 1)
                Else
                    clsElriTecHelper.gf_CreateContactDocument(Guid.NewGuid, docid, New Guid(li_EnmailContactid), clsAOGeneral.GlobalOlClientID, 0)
                End If
            End If
        Next
        ' Recipients that match stored contacts are linked to the same document.
        lf_CreateMailRecipients(lo_Email, docid)
        ' The OUTLOOKID is written to the item and saved at the end, as in the list version. The
        ' next sync's filter goes by it.
        ls_OutlookID = clsAOGeneral.lf_GetOutlookID(lo_Email, id.ToString, True)
        clsAOGeneral.lf_SetObjectProperties(lo_Email, "OUTLOOKID", ls_OutlookID)
        clsAOGeneral.lf_SetObjectProperties(lo_Email, "ArchiOS", "SAVE")
        clsAOGeneral.lf_SetObjectProperties(lo_Email, "Type", "OLD")
        AttachmentCreated = False
        CurrentMailID = id
        ' Must be set before the upload call, which reads CurrentMailID and _mailFolder.
        _mailFolder = lo_Email.Parent
        gf_CreateEmailAttachment(lo_Email.Attachments, True)
        AttachmentCreated = True
        ' Records the pairing of the new email id and the item's Outlook id for this user.
        clsElriTecHelper.gf_CreateorUpdatUserSyncEntry(clsAOGeneral.GlobalUserID, id, clsAOGeneral.GlobalOlClientID, ls_OutlookID, "user_sync_email", False)
        lo_Email.Save()

    End Sub
    ''' <summary>
    ''' Collects the recipients' addresses into one quoted list, asks for matching contacts and
    ''' links each one to doc_id.
    ''' </summary>
    Private Shared Sub lf_CreateMailRecipients(ByVal mail As Outlook.MailItem, ByVal doc_id As Guid)
        Try
            Dim ls_concatenatedAddress As String = String.Empty
            Dim ls_SMTPAddress As String = String.Empty
            Dim PR_SMTP_ADDRESS As String = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"
            ' ResolveAll is called first, because GetSMTPAddress returns nothing for an unresolved
            ' recipient.
            mail.Recipients.ResolveAll()
            For Each lo_Recipient As Outlook.Recipient In mail.Recipients
                If Not String.IsNullOrEmpty(lo_Recipient.Address) Then
                    ' Non-Exchange entries use Address directly. Exchange entries, and entries
                    ' without an AddressEntry, use the SMTP property instead.
                    If Not lo_Recipient.AddressEntry Is Nothing AndAlso lo_Recipient.AddressEntry.Type <> "EX" Then
                        If lo_Recipient.Address.Length > 3 AndAlso lo_Recipient.Address.Substring(0, 1) = "'" AndAlso lo_Recipient.Address.Substring(lo_Recipient.Address.Length - 1, 1) = "'" Then
                            ls_concatenatedAddress = ls_concatenatedAddress + lo_Recipient.Address + ", "
                        Else
                            ls_concatenatedAddress = ls_concatenatedAddress + "'" + lo_Recipient.Address + "' ,"
                        End If
                    Else
                        ls_SMTPAddress = GetSMTPAddress(lo_Recipient, PR_SMTP_ADDRESS)
                        If Not String.IsNullOrEmpty(ls_SMTPAddress) Then
                            If "'" + ls_SMTPAddress + "'" = ls_SMTPAddress Then
                                ls_concatenatedAddress = ls_concatenatedAddress + ls_SMTPAddress + ", "
                            Else
                                ls_concatenatedAddress = ls_concatenatedAddress + "'" + ls_SMTPAddress + "' ,"
                            End If

                        End If
                    End If
                End If
            Next
            If Not String.IsNullOrEmpty(ls_concatenatedAddress) Then
                If ls_concatenatedAddress.Length > 0 Then ls_concatenatedAddress = ls_concatenatedAddress.Substring(0, ls_concatenatedAddress.Length - 1)
                Dim lo_ContactDt As DataTable = clsElriTecHelper.gf_GetContactByEmailID(ls_concatenatedAddress)
                If Not lo_ContactDt Is Nothing Then
                    For Each row As DataRow In lo_ContactDt.Rows
                        Try
                            If Not row("contact_id") Is Nothing Then
                                ' Each matching contact is linked with flag 0. A failure on one
                                ' row is ignored, and the other rows are still linked.
                                clsElriTecHelper.gf_CreateContactDocument(Guid.NewGuid, doc_id, row("contact_id"), clsAOGeneral.GlobalOlClientID, 0)
                            End If
                        Catch ex As Exception
                        End Try

                    Next
                End If
            End If
        Catch ex As Exception
            clsAOGeneral.OnAOOutlookErrorEvnt.Invoke("lf_CreateMailRecipients", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Reads the property named by the given schema string through PropertyAccessor. A null or
    ''' unresolved recipient, or any error, gives an empty string.
    ''' </summary>
    Private Shared Function GetSMTPAddress(ByVal recip As Outlook.Recipient, ByVal PR_SMTP_ADDRESS As String) As String
        Try
            If Not recip Is Nothing Then
                If Not recip.Resolved Then
                    Return String.Empty
                End If
                Return recip.PropertyAccessor.GetProperty(PR_SMTP_ADDRESS).ToString()
            End If
            Return String.Empty
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns recipient addresses joined by ls_seperator, each followed by the separator, the last
    ''' one included.
    ''' </summary>
    Public Shared Function lf_GetMailReceipentAddress(ByVal lo_mail As Outlook.MailItem, ByVal ls_seperator As String) As String
        Dim ls_email As String = String.Empty
        Try
            Dim lo_recip As Outlook.Recipient
            lo_mail.Recipients.ResolveAll()
            For Each lo_recip In lo_mail.Recipients
                If String.IsNullOrEmpty(lo_recip.Address) Then
                ElseIf lo_recip.Address.Contains("/OU=") Then
                    ls_email = ls_email + lo_recip.Name + ls_seperator
                ElseIf Not String.IsNullOrEmpty(lo_mail.CC) AndAlso lo_mail.CC.Contains(lo_recip.Address) Then
                    Continue For
                ElseIf Not String.IsNullOrEmpty(lo_mail.BCC) AndAlso lo_mail.BCC.Contains(lo_recip.Address) Then
                    Continue For
                Else
                    ls_email = ls_email + lo_recip.Address + ls_seperator
                End If
            Next
        Catch ex As Exception

        End Try
        Return ls_email
    End Function

#End Region

#Region "Private emailCollection helper fuctions"
    ''' <summary>
    ''' True when any mail in the list has an OUTLOOKID equal to ls_Emailid, compared as text.
    ''' </summary>
    Private Shared Function lf_emailExist(ByRef ls_MailCollection As List(Of Outlook.MailItem), ByVal ls_Emailid As String) As Boolean
        For Each lo_mailItem As Outlook.MailItem In ls_MailCollection
            If Not lo_mailItem.UserProperties("OUTLOOKID") Is Nothing AndAlso (lo_mailItem.UserProperties("OUTLOOKID").Value).ToString = ls_Emailid Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when any row's email_id, as text, equals ls_EmailID. The comparison is case-sensitive.
    ''' </summary>
    Private Shared Function lf_emailExist(ByRef ls_AOEmails As DataTable, ByVal ls_EmailID As String) As Boolean
        For Each ldr_rowItem As DataRow In ls_AOEmails.Rows
            If ldr_rowItem("email_id").ToString = ls_EmailID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' First item in the list whose OUTLOOKID equals ls_Emailid, or Nothing. Items are late-bound,
    ''' so any Outlook item type with UserProperties can match.
    ''' </summary>
    Private Shared Function lf_GetMailFromCollection(ByRef mailCollection As List(Of Object), ByVal ls_Emailid As String) As Outlook.MailItem
        Return (From lo_mailItem As Object In mailCollection
                                            Where Not lo_mailItem.UserProperties("OUTLOOKID") Is Nothing AndAlso (lo_mailItem.UserProperties("OUTLOOKID").Value).ToString = ls_Emailid
                                            Select lo_mailItem).FirstOrDefault
    End Function
#End Region

End Class
