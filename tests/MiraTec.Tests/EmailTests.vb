Imports Ol = Microsoft.Office.Interop.Outlook

''' <summary>
''' EMAIL ADD, EMAIL SYNC and EMAIL VIEW as the ElriTec application starts them, and the rules they
''' rest on: the folder an email goes to, folder paths, project folder names, attachment names.
''' </summary>
Public Class EmailTests
    Inherits TestBase

    ''' <summary>
    ''' Six hex characters of a fresh Guid go into this test's subjects, names and folder names, so
    ''' queries and Outlook lookups match only what this test made.
    ''' </summary>
    Private ReadOnly Tag As String = Guid.NewGuid.ToString("N").Substring(0, 6)
    ''' <summary>
    ''' Uploaded looks for attachment files under this directory, the one holding the assembly that
    ''' contains clsEmail.
    ''' </summary>
    Private ReadOnly AppDir As String = IO.Path.GetDirectoryName(GetType(clsEmail).Assembly.Location)

    Private Sub RunMain(ByVal ParamArray job() As String)
        ' Main gets the job words first, then the connection string with its SQLOLEDB provider
        ' part removed and each space turned into ".|", then the user id and the fixed arguments
        ' "1", "0" and "".
        MiraTecTool.MainModule.Main(job.Concat({ElriTecConnectionString.Replace("Provider=SQLOLEDB.1;", "").Replace(" ", ".|"), UserID.ToString, "1", "0", ""}).ToArray)
    End Sub

    Private Shared Function NewProject(ByVal number As String, ByVal name As String) As Guid
        Dim id = Guid.NewGuid
        ' clc_project_name_full takes the "number: name" form the Project eMails folders use, e.g.
        ' number "A1b2c3" and name "Library" give "A1b2c3: Library"; folder is "F" plus the
        ' number.
        Exec("insert into project (project_id, project_number, project_name, clc_project_name_full, folder) values (@p0, @p1, @p2, @p3, @p4)", id, number, name, number & ": " & name, "F" & number)
        Return id
    End Function

    Private Shared Function NewContact(ByVal first As String, ByVal last As String, Optional ByVal company As String = "", Optional ByVal address As String = "") As Guid
        Dim id = Guid.NewGuid
        ' Both flags are set to 1 and no user is given, so the contact is an ordinary one.
        Exec("insert into contact (contact_id, first_name, last_name, company_name, clc_flag_active, clc_flag_sync) values (@p0, @p1, @p2, @p3, 1, 1)", id, first, last, company)
        ' The address goes into a communications row of the contact; with the default argument it
        ' is an empty string.
        Exec("insert into communications (communication_id, description, contact_id, system_type_id) values (@p0, @p1, @p2, 4)", Guid.NewGuid, address, id)
        Return id
    End Function

    ''' <summary>An ElriTec email whose document has the same id, linked to the project and contacts given (the first contact as default).</summary>
    Private Shared Function NewEmail(ByVal subject As String, ByVal projectID As Guid, ByVal ParamArray contactIDs() As Guid) As Guid
        Dim id = Guid.NewGuid
        Exec("insert into document (document_id, title, description) values (@p0, @p1, '')", id, subject)
        ' email_id and document_id are both @p0, so one Guid names the email and its document.
        Exec("insert into email (email_id, document_id, email_subject, email_text_body, email_to) values (@p0, @p0, @p1, 'Body', 'old@example.com')", id, subject)
        ' Guid.Empty means the email gets no project link at all.
        If projectID <> Guid.Empty Then Exec("insert into document_project (document_project_id, document_id, project_id) values (@p0, @p1, @p2)", Guid.NewGuid, id, projectID)
        For i = 0 To contactIDs.Length - 1
            ' Only the first contact passed gets is_default_contact = 1; any others are linked
            ' with 0.
            Exec("insert into document_contact (document_contact_id, document_id, contact_id, is_default_contact) values (@p0, @p1, @p2, @p3)", Guid.NewGuid, id, contactIDs(i), If(i = 0, 1, 0))
        Next
        Return id
    End Function

    Private Shared Function MailFolder(ByVal category As String, ByVal name As String) As Ol.MAPIFolder
        ' The walk starts at the ElriTec mail root returned by gf_GetArchiFolder, then goes down
        ' to the category folder and then to the named folder.
        Dim f As Ol.MAPIFolder = gf_GetArchiFolder(Ol.OlItemType.olMailItem)
        For Each n In {category, name}
            ' Each level reuses a subfolder with exactly that name or adds one, so two calls with
            ' the same names return the same folder object, which Assert.Same relies on.
            f = If(f.Folders.Cast(Of Ol.MAPIFolder).FirstOrDefault(Function(x) x.Name = n), f.Folders.Add(n))
        Next
        Return f
    End Function

    ''' <summary>A mail the user files into an ElriTec mail folder, with attachments made from the names given.</summary>
    Private Function PutMail(ByVal category As String, ByVal folder As String, ByVal subject As String, ByVal outlookID As String, ByVal ParamArray files() As String) As Ol.MailItem
        Dim mail As Ol.MailItem = MailFolder(category, folder).Items.Add(Ol.OlItemType.olMailItem)
        mail.Subject = subject
        mail.To = "someone@example.com"
        ' With Nothing the mail has no OUTLOOKID, as with mail the sync has not yet seen; with a
        ' value it can match a user_sync_email row that has the same sync_id_outlook.
        If outlookID IsNot Nothing Then lf_SetObjectProperties(mail, "OUTLOOKID", outlookID)
        For Each file In files
            ' Each attachment is written to a temp folder unique to this Tag, named as given, with
            ' its own name as its text.
            Dim path = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, "mail-" & Tag)).FullName, file)
            IO.File.WriteAllText(path, file)
            mail.Attachments.Add(path)
        Next
        ' The mail is saved so that it is in the folder when Main or gf_SyncEmail runs.
        mail.Save()
        Return mail
    End Function

    Private Function Uploaded(ByVal emailID As Object, ByVal file As String) As Boolean
        Return IO.File.Exists(AppDir & "\EmailAttachments\FilestoUpload\EmailID_" & emailID.ToString & "\" & file)
    End Function

    Private Shared Function AttachmentNames(ByVal emailID As Object) As String()
        ' The id is compared as a string, and names are sorted so the array can be compared with a
        ' fixed expected order.
        Return Exec("select filename_original from email_attachment where email_id=@p0 order by filename_original", emailID.ToString).Rows.Cast(Of DataRow).Select(Function(x) x(0).ToString).ToArray
    End Function

    <Fact>
    Public Sub EmailAdd_OpensTheMailInItsProjectFolderAndSavingItWritesItBack()
        Dim annID = NewContact("Ann", "Lee" & Tag, "", "ann" & Tag & "@example.com")
        Dim id = NewEmail("Offer " & Tag, NewProject("A" & Tag, "Library"))
        ' The Uploaded checks below expect files only because this option is switched on for the
        ' user.
        Exec("update user_sync_options set flag_upload_attachment_on_server=1 where user_id=@p0", UserID)
        Dim downloaded = AppDir & "\EmailAttachments\DownloadedFiles"
        IO.Directory.CreateDirectory(downloaded)
        ' plan.txt in DownloadedFiles is expected on the opened mail ahead of the user's note, so
        ' ADD takes its attachments from this folder.
        IO.File.WriteAllText(downloaded & "\plan.txt", "from ElriTec")
        Dim note = IO.Path.Combine(IO.Path.GetTempPath, "note-" & Tag & ".txt")
        IO.File.WriteAllText(note, "added by the user")
        ' The callback edits the inspector's item like a user would; "Save" and then "Close" are
        ' carried out after it, in that order.
        OnInspector(Sub(item)
                        item.Subject = "Offer " & Tag & " v2"
                        item.To = "ann" & Tag & "@example.com"
                        item.Attachments.Add(note)
                    End Sub, "Save", "Close")
        Try
            RunMain("EMAIL", "ADD", id.ToString)
        Finally
            ' The downloads folder is removed even if Main throws, so plan.txt cannot show up in
            ' later tests.
            IO.Directory.Delete(downloaded, True)
        End Try

        ' The project with number "A"&Tag and name "Library" must end up in "\Project
        ' eMails\A<tag>: Library"; Single fails if the mail was filed twice.
        Dim mail As Ol.MailItem = clsEmail.GetFolderByPath("\Project eMails\A" & Tag & ": Library").Items.Cast(Of Ol.MailItem).Single
        Assert.Equal(id.ToString, mail.UserProperties("OUTLOOKID").Value)
        Assert.Equal({"plan.txt", "note-" & Tag & ".txt"}, mail.Attachments.Cast(Of Ol.Attachment).Select(Function(a) a.FileName))
        Dim row = Exec("select e.email_subject, e.email_path, d.title from email e join document d on d.document_id=e.document_id where e.email_id=@p0", id).Rows(0)
        ' After the save, the edited subject is in both email_subject and document.title, and
        ' email_path holds the Outlook folder path of the mail.
        Assert.Equal({"Offer " & Tag & " v2", mail.Parent.FolderPath, "Offer " & Tag & " v2"}, row.ItemArray)
        Assert.Equal(Date.Today, CDate(Exec("select modify_date from email where email_id=@p0", id).Rows(0)(0)).Date)
        ' Ann's address in To is enough to link her contact to the document.
        Assert.Equal(1, Exec("select 1 from document_contact where document_id=@p0 and contact_id=@p1", id, annID).Rows.Count)
        ' Only the note the user added is recorded in email_attachment; plan.txt, which came from
        ' DownloadedFiles, is not.
        Assert.Equal({"note-" & Tag & ".txt"}, AttachmentNames(id))
        Assert.True(Uploaded(id, "note-" & Tag & ".txt"))
        ' The Outlook sync id stored for the user equals the email id, the same value set as
        ' OUTLOOKID on the mail.
        Assert.Equal(id.ToString, Exec("select sync_id_outlook from user_sync_email where user_id=@p0 and email_id=@p1", UserID, id).Rows(0)(0))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub EmailSync_TakesNewMailsOfProjectAndContactFoldersWithTheirAttachmentsOnce()
        Dim projectID = NewProject("S" & Tag, "Library")
        Dim annID = NewContact("Ann", "Lee" & Tag)
        Exec("update user_sync_options set flag_upload_attachment_on_server=1 where user_id=@p0", UserID)
        Dim projectMail = PutMail("Project eMails", "S" & Tag & ": Library", "Plan " & Tag, Nothing, "plan.txt")
        Dim contactMail = PutMail("Contact eMails", "Lee" & Tag & ", Ann", "Hello " & Tag, Nothing, "hello.txt")

        RunMain("EMAIL", "SYNC", "")
        ' A second SYNC must take nothing again: the Assert.Single checks below fail if either
        ' mail were imported twice.
        RunMain("EMAIL", "SYNC", "")

        Dim project = Assert.Single(Exec("select e.email_id, e.email_subject, e.clc_project_name from email e join document_project dp on dp.document_id=e.document_id where dp.project_id=@p0", projectID).Rows)
        ' clc_project_name is the part of the folder name "S<tag>: Library" after the colon, i.e.
        ' "Library".
        Assert.Equal({"Plan " & Tag, "Library"}, {project(1).ToString, project(2).ToString})
        ' The contact folder comes after the project folder; none of the project's values carry into it.
        Dim contact = Assert.Single(Exec("select e.email_id, e.email_subject, dc.is_default_contact, coalesce(d.clc_project_name_full, d.file_storage_structure, d.clc_project_folder, '') from email e " &
                                         "join document_contact dc on dc.document_id=e.document_id join document d on d.document_id=e.document_id where dc.contact_id=@p0", annID).Rows)
        ' The contact mail's only contact is the default one, and all three project columns are
        ' null or empty, so coalesce gives "".
        Assert.Equal({"Hello " & Tag, "1", ""}, {contact(1).ToString, contact(2).ToString, contact(3).ToString})
        ' Each entry holds the email id, the Outlook mail and the one attachment name expected for
        ' it.
        For Each pair In {({project(0), projectMail, "plan.txt"}), ({contact(0), contactMail, "hello.txt"})}
            Assert.Equal({pair(2)}, AttachmentNames(pair(0)))
            Assert.True(Uploaded(pair(0), pair(2)))
            ' The sync set the OUTLOOKID that PutMail left unset, and stored the same value as
            ' sync_id_outlook.
            Assert.Equal(pair(1).UserProperties("OUTLOOKID").Value, Exec("select sync_id_outlook from user_sync_email where user_id=@p0 and email_id=@p1", UserID, pair(0)).Rows(0)(0))
        Next
        ' Exactly two links to contacts whose user_id is this user's: one per synced mail, none
        ' repeated by the second SYNC.
        Assert.Equal(2, Exec("select 1 from document_contact dc join contact c on c.contact_id=dc.contact_id where c.user_id=@p0", UserID).Rows.Count)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub EmailView_OpensTheMailFoundByItsStoredFolderPathAndOutlookID()
        ' A decoy in the same folder with a different OUTLOOKID, so VIEW has to choose by id and
        ' not take the first item.
        PutMail("Contact eMails", "View" & Tag, "Other " & Tag, "x_" & Tag)
        Dim wanted = PutMail("Contact eMails", "View" & Tag, "Wanted " & Tag, "y_" & Tag)
        Dim id = NewEmail("Wanted " & Tag, Guid.Empty)
        ' email_path holds the Outlook folder path of the wanted mail, and user_sync_email below
        ' holds its OUTLOOKID "y_"&Tag.
        Exec("update email set email_path=@p0 where email_id=@p1", wanted.Parent.FolderPath, id)
        Exec("insert into user_sync_email (user_sync_email_id, user_id, email_id, sync_id_outlook) values (@p0, @p1, @p2, @p3)", Guid.NewGuid, UserID, id, "y_" & Tag)
        Dim opened As String = Nothing
        ' Records the subject of whatever item VIEW opens, then closes it.
        OnInspector(Sub(item) opened = item.Subject, "Close")

        RunMain("EMAIL", "VIEW", id.ToString)

        Assert.Equal("Wanted " & Tag, opened)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub ContactEventEmailSync_RunsTheThreeSyncsInOneStart()
        ' Jobs separated by ";" run one after another in a single call of Main.
        RunMain("CONTACT;EVENT;EMAIL", "SYNC", "")

        ' Each of the three syncs must have written its last-sync column, so none of them is still
        ' null.
        Assert.DoesNotContain(DBNull.Value, Exec("select last_sync_contacts, last_sync_events, last_sync_emails from user_sync_options where user_id=@p0", UserID).Rows(0).ItemArray)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub GetMailFolder_TakesTheProjectThenTheDefaultContactByCompanyOrNameElseGeneral()
        Dim annID = NewContact("Ann", "Lee" & Tag)
        Dim acmeID = NewContact("Bo", "Kim" & Tag, "Acme" & Tag)
        Dim isProject As Boolean
        ' The "\\Personal Folders\ElriTec\" prefix is cut off so the paths compare as relative
        ' ones; isProject is set by the call through the variable passed in.
        Dim folderOf = Function(id As Guid) clsEmail.gf_GetMailFolder(id, "", isProject).FolderPath.Replace("\\Personal Folders\ElriTec\", "")

        ' The project wins even though a company contact is linked as default.
        Assert.Equal("Project eMails\P" & Tag & ": Hall", folderOf(NewEmail("p", NewProject("P" & Tag, "Hall"), acmeID)))
        Assert.True(isProject)
        ' Reset here, so the False checked at the end must come from the three calls that follow.
        isProject = False
        ' The default contact Ann has no company, so her folder is "Last, First"; the second,
        ' non-default Acme contact is ignored.
        Assert.Equal("Contact eMails\Lee" & Tag & ", Ann", folderOf(NewEmail("c", Guid.Empty, annID, acmeID)))
        ' A default contact with a company name is filed under Company eMails by that company
        ' name, not by the person.
        Assert.Equal("Company eMails\Acme" & Tag, folderOf(NewEmail("a", Guid.Empty, acmeID)))
        ' With no project and no contact the mail goes to General eMails\eMails.
        Assert.Equal("General eMails\eMails", folderOf(NewEmail("g", Guid.Empty)))
        Assert.False(isProject)
    End Sub

    <Fact>
    Public Sub GetFolderByPath_AddsTheElriTecPrefixToRelativePathsAndGivesNothingForAMissingFolder()
        Dim folder = MailFolder("Contact eMails", "Path" & Tag)

        Assert.Same(folder, clsEmail.GetFolderByPath("\Contact eMails\Path" & Tag))
        ' A full FolderPath and the relative "\Contact eMails\…" form both resolve to the same
        ' folder object.
        Assert.Same(folder, clsEmail.GetFolderByPath(folder.FolderPath))
        Assert.Null(clsEmail.GetFolderByPath("\Contact eMails\Missing" & Tag))
    End Sub

    <Fact>
    Public Sub SyncEmail_SplitsAProjectFolderNameAtItsLastColon()
        ' The project number itself has a colon, so the folder name "Q:<tag>: Works" has two; only
        ' the last one separates number from name.
        Dim projectID = NewProject("Q:" & Tag, "Works")
        PutMail("Project eMails", "Q:" & Tag & ": Works", "Split " & Tag, Nothing)

        clsEmail.gf_SyncEmail()

        Assert.Equal("Works", Assert.Single(Exec("select e.clc_project_name from email e join document_project dp on dp.document_id=e.document_id where dp.project_id=@p0", projectID).Rows)(0))
    End Sub

    <Fact>
    Public Sub SyncEmail_LinksACompanyMailAlreadyInElriTecToEveryContactOfTheCompany()
        Dim boID = NewContact("Bo", "Kim" & Tag, "Acme" & Tag)
        Dim cyID = NewContact("Cy", "Ng" & Tag, "Acme" & Tag)
        Dim id = NewEmail("Deal " & Tag, Guid.Empty, boID)
        ' A sync row already ties this email to Outlook id "z_"&Tag, the OUTLOOKID of the Company
        ' eMails mail put next.
        Exec("insert into user_sync_email (user_sync_email_id, user_id, email_id, sync_id_outlook) values (@p0, @p1, @p2, @p3)", Guid.NewGuid, UserID, id, "z_" & Tag)
        PutMail("Company eMails", "Acme" & Tag, "Deal " & Tag, "z_" & Tag)

        clsEmail.gf_SyncEmail()

        Assert.Single(Exec("select 1 from document_contact where document_id=@p0 and contact_id=@p1", id, cyID).Rows)
        ' The mail already in ElriTec is linked again, and no second email row is made for it.
        Assert.Single(Exec("select 1 from email where email_subject=@p0", "Deal " & Tag).Rows)
    End Sub

    <Fact>
    Public Sub SyncEmail_TakesAMailOfAContactFolderNamedByNumber_EachAttachmentUnderItsOwnServerName()
        ' The number lies from 1,048,576 up to Integer.MaxValue - 1, so ToString("x8") gives
        ' exactly eight hex digits; e.g. 1,048,576 gives the Guid
        ' "00100000-0000-0000-0000-000000000000".
        Dim number As Integer = New Random().Next(1 << 20, Integer.MaxValue)
        Dim contactID = New Guid(number.ToString("x8") & "-0000-0000-0000-000000000000")
        Exec("insert into contact (contact_id, first_name, last_name, clc_flag_active, clc_flag_sync) values (@p0, 'Nr', @p1, 1, 1)", contactID, Tag)
        Exec("update user_sync_options set flag_upload_attachment_on_server=1 where user_id=@p0", UserID)
        ' The folder is named by the number in decimal, and the mail must still reach the contact
        ' whose Guid starts with its hex form.
        PutMail("Contact eMails", number.ToString, "Numbered " & Tag, Nothing, "a.txt", "b.txt")

        clsEmail.gf_SyncEmail()

        Dim id = Assert.Single(Exec("select e.email_id from email e join document_contact dc on dc.document_id=e.document_id where dc.contact_id=@p0", contactID).Rows)(0)
        ' a.txt and b.txt must get two distinct filename_encoded values.
        Assert.Equal(2, Exec("select distinct filename_encoded from email_attachment where email_id=@p0", id.ToString).Rows.Count)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub SyncEmail_SkipsAnAttachmentWhoseNameLeavesTheUploadFolder()
        Dim annID = NewContact("Ann", "Lee" & Tag)
        Exec("update user_sync_options set flag_upload_attachment_on_server=1 where user_id=@p0", UserID)
        Dim mail = PutMail("Contact eMails", "Lee" & Tag & ", Ann", "Files " & Tag, Nothing, "ok.txt", "evil.txt")
        ' Outlook keeps an attachment's name as the sender gave it; the stand-in takes it from the file.
        GetType(Ol.Attachment).GetField("_FileName", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(mail.Attachments(2), "..\evil-" & Tag & ".txt")
        ' Saved again so the sync sees the changed name.
        mail.Save()

        clsEmail.gf_SyncEmail()

        Dim id = Exec("select e.email_id from email e join document_contact dc on dc.document_id=e.document_id where dc.contact_id=@p0", annID).Rows(0)(0)
        Assert.Equal({"ok.txt"}, AttachmentNames(id))
        Assert.True(Uploaded(id, "ok.txt"))
        ' Nothing is written one level up, in FilestoUpload itself, under the escaping name.
        Assert.False(IO.File.Exists(AppDir & "\EmailAttachments\FilestoUpload\evil-" & Tag & ".txt"))
    End Sub
End Class
