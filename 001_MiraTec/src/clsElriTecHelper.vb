Imports Microsoft.Office.Interop.Outlook
Imports System.Data.OleDb
Imports System.Collections.Generic

''' <summary>
''' Every member is Shared, so the class is used without instances; all methods work through the
''' shared connection and command helpers of clsAOGeneral.
''' </summary>
Public Class clsElriTecHelper
    Inherits clsAOGeneral
    ''' <summary>
    ''' Used only by gf_GetDataTable, which replaces it on every call, so between calls it holds the
    ''' command of the latest gf_GetDataTable run.
    ''' </summary>
    Private Shared _tableCmd As OleDbCommand
#Region "Public constructor"

    ''' <summary>
    ''' Takes one '?' for the modify-date cut-off and returns only rows with clc_flag_sync = 1; rows
    ''' with a NULL modify_date come back together with those changed on or after the cut-off.
    ''' </summary>
    Public Shared ls_allcontactSQL As String = "select * from contact where clc_flag_sync=1 and (modify_date>=? or modify_date is null ) "
    Public Shared ls_contactAddressSQL As String = "select * from [address] where contact_id=@id"
    ''' <summary>
    ''' Takes one '?' for the modify-date cut-off; the left outer joins keep events that have no
    ''' project or no user_sync_event row, and only events with clc_flag_outlook = 1 qualify.
    ''' </summary>
    Public Shared ls_alleventsSQL As String = "SELECT * FROM event e left outer join project p on e.project_id = p.project_id   left outer join user_sync_event use on e.event_id=use.event_id where e.clc_flag_outlook=1 and e.modify_date>= ? "
    Public Shared ls_allemailsSQL As String = "SELECT * FROM Email order by email_id"
    ''' <summary>
    ''' These three texts each take one event_type_id parameter; the "new" text returns events that
    ''' have no ol_event_id yet and the "outlook" text those that already have one, so together they
    ''' split the rows of the first text.
    ''' </summary>
    Public Shared ls_alleventsbye_eventtypeSQL As String = "select * from event e where event_type_id=?"
    Public Shared ls_neweventsbye_eventtypeSQL As String = "select * from [event] where ol_event_id is null and event_type_id=?"
    Public Shared ls_outlookeventsbye_eventtypeSQL As String = "select * from [event] where ol_event_id is not null and event_type_id=?"
    ''' <summary>
    ''' Two positional parameters: contact_id first, then tab_number.
    ''' </summary>
    Public Shared gs_contactbusinessaddressSQL As String = "SELECT * FROM [address] WHERE contact_id = ? AND tab_number = ?"
    Public Shared gs_contactSyncaddressSQL As String = "SELECT * FROM [address] WHERE contact_id = ? AND sync_flag = 1"
    Public Shared gs_contactbusinessAddressWithDetailSQL As String = "SELECT a.*,c.description as Communicationdesc,pc.description FROM ( address a INNER JOIN communications c ON a.address_id = c.address_id ) INNER JOIN pref_communication_types pc ON c.communication_type_id = pc.communication_type_id where contact_id = @id AND tab_name =@tab"
    ''' <summary>
    ''' The left join keeps communications whose type is missing from pref_communication_types; rows
    ''' for the one address_id parameter come back in sort_order.
    ''' </summary>
    Public Shared gs_addressCommunicationDetailSQL As String = "SELECT c.*, pc.description as communicationtype,c.communication_id as id,c.sort_order ,c.system_type_id  FROM communications AS c left JOIN pref_communication_types  pc ON c.communication_type_id = pc.communication_type_id where c.address_id=? order by c.sort_order"
    Public Shared gs_eventAttendeeSQL As String = "SELECT * FROM event_attendee where event_id=?"
    ''' <summary>
    ''' Returns the current highest contact_id; gf_GetNewContactID adds one to it.
    ''' </summary>
    Public Shared ls_NewcontactIDSQL As String = "select max(contact_id) from contact"
    ''' <summary>
    ''' One '?' for the type description; gf_GetCommunicationTypeID runs this text.
    ''' </summary>
    Public Shared ls_communicationTypeIDSQL As String = "SELECT communication_type_id FROM pref_communication_types where description= ?"
    ''' <summary>
    ''' Fourteen '?' before the four literal columns and two after them (create_date, modify_date),
    ''' sixteen in all; gf_CreaterContact adds exactly sixteen parameters in that order.
    ''' clc_flag_active, clc_flag_sync, clc_flag_billing and clc_Sync_Method get fixed literal
    ''' values.
    ''' </summary>
    Public Shared gs_insertnewContactSQL As String = "insert into contact(contact_id,contact_type,contact_name,name_suffix,salutation,first_name,middle_initial,last_name,clc_contact_name_display,company_name,job_title,misc_comments,ol_client_id,clc_primary_communication,clc_flag_active,clc_flag_sync,clc_flag_billing,clc_Sync_Method,create_date,modify_date) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,1,'media:///checkbox_checked.gif','OutLook',?,?) "
    ''' <summary>
    ''' Six positional parameters in the order of the SET list, with contact_id last for the WHERE
    ''' clause.
    ''' </summary>
    Public Shared gs_updateContactSQL As String = "update contact set contact_type=?,job_title=?,misc_comments=? ,clc_primary_communication =?,modify_date=? where(contact_id=?)"
    ''' <summary>
    ''' Nine '?': the ninth is the address_id fed to the sort_order subquery, which yields 1 for an
    ''' address with no communications and otherwise the current maximum plus one, e.g. 4 when
    ''' orders 1, 2 and 3 exist.
    ''' </summary>
    Public Shared gs_insertNewCommunicationSQL As String = "insert into  communications(communication_id,description,extension,contact_id,ol_client_id,Communication_type_id,address_id,system_type_id,sort_order) values(?,?,?,?,?,?,?,?,(select case when max(sort_order) is null then 1 else max(sort_order)+1 end  from communications where address_id=?))"
#End Region

#Region "Public Get APIs"
    ''' <summary>
    ''' Publc API :Get all contacts from ElriTec database
    ''' </summary>
    ''' <param name="lastmodifydate">System.DateTime this is lastsync date , we are sync only records  which modify after last sync date.</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>Singal Outlook Contactrecord is based on primary keys List of Record</remarks>
    Public Shared Function gf_GetContacts(ByVal lastmodifydate As Nullable(Of DateTime), Optional excludelist As String = "", Optional includelist As String = "", Optional isexcludelist As Boolean = True, Optional isincludelist As Boolean = False, Optional includebothlist As Boolean = False) As DataTable

        ' A missing cut-off becomes DateTime.MinValue, so the date test in the queries below
        ' admits every dated row as well as the NULL ones.
        If lastmodifydate Is Nothing OrElse lastmodifydate.HasValue = False Then
            lastmodifydate = DateTime.MinValue
        End If
        ' Everything below runs only when the shared ElriTec connection opens; otherwise the
        ' caller gets Nothing.
        If clsAOGeneral.gf_OpenElriTecConnection Then
            With clsAOGeneral.ElriTecConnection
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    If lastmodifydate.HasValue = False Then
                        .CommandText = "select distinct * from contact where clc_flag_sync=1  order by contact_id "
                    Else
                        ' includebothlist mode: contacts named in includelist come back whatever
                        ' their date, plus contacts modified since the cut-off, with a NULL
                        ' modify_date, or absent from excludelist.
                        If includebothlist Then
                            ' An empty list is replaced by "0" so its IN (...) clause stays valid
                            ' SQL; e.g. an empty includelist produces contact_id in ( 0 ).
                            If Not String.IsNullOrEmpty(includelist.Trim()) Then
                                includelist = includelist
                            Else
                                includelist = "0"
                            End If
                            If Not String.IsNullOrEmpty(excludelist.Trim()) Then
                                excludelist = excludelist
                            Else
                                excludelist = "0"
                            End If
                            ' The list texts are inserted verbatim, so they must be
                            ' comma-separated ids. UNION ALL can yield a contact twice, once from
                            ' each half, and the outer SELECT DISTINCT folds such pairs. Example:
                            ' includelist "3", excludelist "3,8": contact 3, unchanged, comes only
                            ' from the first half, while contact 9 comes from the second half
                            ' because it is not excluded.
                            _Cmd.CommandText = "select distinct * from  (select * from contact where clc_flag_sync=1 and contact_id  in ( " + includelist + " ) union all select * from contact where clc_flag_sync=1 and ((modify_date>=? or modify_date is null )  or contact_id not in ( " + excludelist + " ))) as temp order by contact_id"
                            ' The text has one '?', in its second half, so a single parameter is
                            ' bound.
                            .Parameters.Add(New OleDbParameter).Value = lastmodifydate
                        ElseIf Not String.IsNullOrEmpty(excludelist) Then
                            If isincludelist = True Then
                                ' Returns only the listed contacts, with no date filter and no
                                ' parameter; on this path includelist is not defaulted to "0", so
                                ' it must hold at least one id.
                                .CommandText = "select * from contact where clc_flag_sync=1 and contact_id  in ( " + includelist + " )"
                            Else
                                ' Returns contacts changed since the cut-off, those with a NULL
                                ' modify_date, and those absent from excludelist, which the caller
                                ' does not yet know.
                                .CommandText = "select * from contact where clc_flag_sync=1 and ((modify_date>=? or modify_date is null )  or contact_id not in ( " + excludelist + " ))"
                                .Parameters.Add(New OleDbParameter).Value = lastmodifydate
                            End If
                        Else
                            .CommandText = "select * from contact where clc_flag_sync=1  order by contact_id "
                        End If
                    End If
                    ' Set after the text in every branch; it applies whichever branch chose the
                    ' SQL.
                    .CommandType = CommandType.Text
                End With
                Dim dt_arch_contact As New OleDbDataAdapter(_Cmd)
                Dim ArchiContact As New DataTable("Archi_Contact")
                ' Fill runs the command and loads the rows into a new table named Archi_Contact,
                ' which the caller receives.
                dt_arch_contact.Fill(ArchiContact)
                Return ArchiContact
            End With
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Per-user overload: returns contacts linked to user_id through user_sync_contact that are in
    ''' outlookchangedrecodids, were modified on or after the sync day, or are absent from
    ''' contactlist. Both lists are inserted verbatim into the SQL, so they must hold quoted GUID
    ''' literals separated by commas.
    ''' </summary>
    Public Shared Function gf_GetContacts(ByVal user_id As Guid, ByVal lastsyncdatea As DateTime, ByVal contactlist As String, ByVal outlookchangedrecodids As String) As DataTable
        ' An empty list is replaced by one quoted Guid.Empty literal so the IN (...) clause stays
        ' valid SQL.
        If String.IsNullOrEmpty(contactlist.Trim()) Then
            contactlist = "'" + Guid.Empty.ToString + "'"
        End If
        If String.IsNullOrEmpty(outlookchangedrecodids.Trim()) Then
            outlookchangedrecodids = "'" + Guid.Empty.ToString + "'"
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                ' The user GUID is concatenated as a quoted literal; the single '?' is the
                ' modify-date cut-off, and DISTINCT removes repeats when a contact has several
                ' user_sync_contact rows for the same user.
                .CommandText = "select distinct contact_name, c.ol_client_id, company_name, c.contact_id, category, c.user_id, " _
                            & " account_number, job_title, clc_primarycommunication, first_name, " _
                            & " last_name, salutation, name_suffix, middle_initial, clc_flag_active, clc_flag_sync, flag_lock, clc_contact_name_display, clc_sync_method, " _
                            & " misc_comments, misc_keywords, misc_referred, " _
                            & " create_date, modify_date, created_by_id, modified_by_id, " _
                            & " contact_type,  " _
                            & " clc_primary_communication ,flag_for_search from contact c " _
                            & " inner join user_sync_contact usc on usc.contact_id=c.contact_id where usc.user_id='" + user_id.ToString() + "' and  (c.contact_id   in (" + outlookchangedrecodids + ") or (modify_date>=? or c.contact_id  not in (" + contactlist + ")))  order by c.contact_id "

                .CommandType = CommandType.Text
                ' .Date keeps only the day: a last sync at 14:30 is compared as midnight of that
                ' day, so rows changed earlier that same day are returned again.
                .Parameters.Add(New OleDbParameter).Value = lastsyncdatea.Date
            End With
            Dim dt_arch_contact As New OleDbDataAdapter(_Cmd)
            Dim ArchiContact As New DataTable("Archi_Contact")
            dt_arch_contact.Fill(ArchiContact)
            Return ArchiContact
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the contact_id of the first row whose trimmed first and last names equal the
    ''' arguments; only the stored values are trimmed, so an argument with a leading space, such as
    ''' " Ann", does not match a stored "Ann".
    ''' </summary>
    Public Shared Function gf_GetContactsIDbyFirstnamelastName(ByVal firstName As String, lastname As String) As Guid
        ' If either name is missing, Guid.Empty is returned without touching the database.
        If String.IsNullOrEmpty(firstName) OrElse String.IsNullOrEmpty(lastname) Then
            Return Guid.Empty
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            With clsAOGeneral.ElriTecConnection
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    .CommandText = "select contact_id from contact where rtrim(ltrim(first_name))=? and rtrim(ltrim(last_name))=?  "
                    .CommandType = CommandType.Text
                    .Parameters.Add(New OleDbParameter).Value = firstName
                    .Parameters.Add(New OleDbParameter).Value = lastname
                End With
                Dim res As Guid = Guid.Empty
                ' ExecuteScalar yields the first column of the first row, or Nothing when no row
                ' matches; when several contacts share the name, whichever row the database
                ' returns first wins.
                Dim obj As Object = _Cmd.ExecuteScalar
                If obj IsNot Nothing Then
                    ' TryParse leaves res as Guid.Empty when the value is not GUID text, which
                    ' includes a DBNull result.
                    Guid.TryParse(obj.ToString, res)
                End If
                Return res
            End With
        Else
            Return Guid.Empty
        End If
    End Function
    ''' <summary>
    ''' Finds the id of the document that is a folder (is_folder = 1) titled EMAILS in any letter
    ''' case and linked to the project through document_project.
    ''' </summary>
    Public Shared Function gf_GetDocumentParentID(projectID As Guid, olclientid As Integer) As Guid
        If clsAOGeneral.gf_OpenElriTecConnection Then

            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                ' The project GUID is written into the SQL as a quoted literal; when several such
                ' folders exist, the first row returned is used.
                .CommandText = "select d.document_id from document d inner join document_project dp on dp.document_id=d.document_id  where upper(title) = 'EMAILS'  and is_folder=1 and dp.project_id='" + projectID.ToString + "'"
                .CommandType = CommandType.Text
            End With
            Dim res As Guid = Guid.Empty
            Dim obj As Object = _Cmd.ExecuteScalar
            If obj IsNot Nothing Then
                Guid.TryParse(obj.ToString, res)
            End If
            Return res

        Else
            Return Guid.Empty
        End If
    End Function


    Public Shared Function gf_GetAddressByContact(ByVal _contactid As Integer) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            With clsAOGeneral.ElriTecConnection
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    .CommandText = ls_contactAddressSQL
                    .CommandType = CommandType.Text
                End With
                Dim _addressidParameter As OleDbParameter = _
                    New OleDbParameter("@id", OleDb.OleDbType.Integer)
                _addressidParameter.Value = _contactid
                _Cmd.Parameters.Add(_addressidParameter)
                Dim dt_arch_contact As New OleDbDataAdapter(_Cmd)
                Dim ArchiContactAddress As New DataTable("Archi_ContactAddress")
                dt_arch_contact.Fill(ArchiContactAddress)
                Return ArchiContactAddress
            End With
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' prefType selects the value list: CUSTOMCHECKBOX gives vl_id 20 and ADDRESSTYPE gives 19,
    ''' compared after upper-casing so "AddressType" also matches; any other text leaves vl_id at 0.
    ''' </summary>
    Public Shared Function gf_GetContactPrefrenceValues(ByVal prefType As String) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            With clsAOGeneral.ElriTecConnection
                Dim ls_id As Int16 = 0
                Select Case prefType.ToUpper
                    Case "CUSTOMCHECKBOX"
                        ls_id = 20
                    Case "ADDRESSTYPE"
                        ls_id = 19
                End Select

                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    ' The id put into the text is a number chosen above, never caller text, and
                    ' the rows come back in sort_order.
                    .CommandText = "Select * FROM [value_lists_values] WHERE vl_id=" + ls_id.ToString + " order by sort_order"

                    .CommandType = CommandType.Text

                End With
                Dim dt_archi As New OleDbDataAdapter(_Cmd)
                Dim userPref As New DataTable("userPref")
                dt_archi.Fill(userPref)
                Return userPref
            End With
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Reads the user_sync_options row that the user's [user_table] entry points to through
    ''' user_sync_options_id.
    ''' </summary>
    Public Shared Function gf_GetUser_EamilSyncOption(ByVal user_id As Guid) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            With clsAOGeneral.ElriTecConnection
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    .CommandText = "select us.* from user_sync_options us inner join [user_table] u on u.user_sync_options_id=us.user_sync_options_id  where u.user_id=?"

                    .CommandType = CommandType.Text
                    .Parameters.Add(New OleDbParameter).Value = user_id

                End With
                Dim dt_archi As New OleDbDataAdapter(_Cmd)
                Dim Eamil_sync As New DataTable("Eamil_sync")
                dt_archi.Fill(Eamil_sync)
                Return Eamil_sync
            End With
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs caller-built SQL with no parameters and returns its rows in a table named tablename, or
    ''' TempTable when none is given.
    ''' </summary>
    Public Shared Function gf_GetDataTable(ByVal sSQL As String, Optional ByVal tablename As String = "") As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            With clsAOGeneral.ElriTecConnection
                _tableCmd = clsAOGeneral.gf_GetCommand
                ' The SQL arrives complete, so any parameters already on the command are removed
                ' before it runs; the command stays in the shared _tableCmd field afterwards.
                _tableCmd.Parameters.Clear()
                With _tableCmd
                    .CommandText = sSQL
                    .CommandType = CommandType.Text
                End With
                Dim dt_archi As New OleDbDataAdapter(_tableCmd)
                If String.IsNullOrEmpty(tablename) Then tablename = "TempTable"
                Dim dt As New DataTable(tablename)
                dt_archi.Fill(dt)
                Return dt
            End With
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Returns the first column of the first row. It returns Nothing when the connection does not
    ''' open, when the query has no rows, and when anything throws, so callers cannot tell these
    ''' cases apart.
    ''' </summary>
    Public Shared Function gf_ExecuteScalar(sSQL As String) As Object
        Try
            If clsAOGeneral.gf_OpenElriTecConnection Then
                With clsAOGeneral.ElriTecConnection
                    Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                    With _Cmd
                        .CommandText = sSQL
                        .CommandType = CommandType.Text
                    End With
                    Return _Cmd.ExecuteScalar
                End With
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike gf_ExecuteScalar, errors reach the caller; when the connection does not open, Return
    ''' Nothing yields 0 because the return type is Integer.
    ''' </summary>
    Public Shared Function gf_ExecuteNonQuery(sSQL As String) As Integer
        Try
            If clsAOGeneral.gf_OpenElriTecConnection Then
                With clsAOGeneral.ElriTecConnection
                    Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                    With _Cmd
                        .CommandText = sSQL
                        .CommandType = CommandType.Text
                    End With
                    Return _Cmd.ExecuteNonQuery
                End With
            End If
            Return Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the contact's addresses flagged sync_flag = 1, binding the GUID to the single '?' of
    ''' gs_contactSyncaddressSQL.
    ''' </summary>
    Public Shared Function gf_GetContactSyncAddress(ByVal _contactid As System.Guid) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = gs_contactSyncaddressSQL
                .CommandType = CommandType.Text
            End With
            Dim _addressidParameter As New OleDbParameter
            _addressidParameter.Value = _contactid
            _Cmd.Parameters.Add(_addressidParameter)
            Dim dt_arch_contact As New OleDbDataAdapter(_Cmd)
            Dim ArchiContactAddress As New DataTable("Archi_ContactAddress")
            dt_arch_contact.Fill(ArchiContactAddress)
            Return ArchiContactAddress
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Get Email company ANd ProjectName for Group item 
    ''' </summary>
    ''' <param name="companyName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetCompanyEmailInfo(ByVal companyName As String, outlookid As String) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            With clsAOGeneral.ElriTecConnection
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    ' Walks from each synced email to its document, that document's contacts and
                    ' their company; DISTINCT removes repeats when several contacts of one company
                    ' share a document.
                    .CommandText = "select distinct e.email_id,e.document_id" _
                                 & " from user_sync_email se inner join email e on e.email_id=se.email_id" _
                                 & " inner join document_contact dc on dc.document_id=e.document_id" _
                                 & " inner join contact c on c.contact_id=dc.contact_id" _
                                 & " where upper(company_name)=? and sync_id_outlook=? "
                    .CommandType = CommandType.Text
                    ' Both sides are upper-cased, the column in SQL and the argument here, so the
                    ' company match ignores case; the second parameter filters on the Outlook id
                    ' stored in user_sync_email.
                    .Parameters.Add(New OleDbParameter).Value = companyName.ToUpper()
                    .Parameters.Add(New OleDbParameter).Value = outlookid

                End With
                Dim dt As New OleDbDataAdapter(_Cmd)
                Dim projectInfo As New DataTable("projectInfo")

                dt.Fill(projectInfo)
                Return projectInfo
            End With
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' tablename is upper-cased first, so the id column is chosen regardless of case:
    ''' USER_SYNC_CONTACT gives contact_id, USER_SYNC_EVENT gives event_id, and any other name gives
    ''' email_id.
    ''' </summary>
    Public Shared Function gf_GetSyncedRecords(ByVal tablename As String, ByVal user_id As Guid) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            tablename = tablename.ToUpper
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                ' The table name and user GUID are concatenated into the SQL, so tablename must
                ' name an existing user_sync table; each row holds user_id, the item id and
                ' sync_id_outlook.
                .CommandText = "select distinct user_id," + If(tablename = "user_sync_contact".ToUpper, "contact_id", If(tablename = "user_sync_event".ToUpper, "event_id", "email_id")) + " ,sync_id_outlook from  " _
                             + tablename & " where user_id='" & user_id.ToString() + "'"
                .CommandType = CommandType.Text
            End With
            Dim dt As New OleDbDataAdapter(_Cmd)
            Dim syncContact As New DataTable(tablename)
            dt.Fill(syncContact)
            Return syncContact
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Looks up the stored Outlook id of one item; returns String.Empty when no row has one and
    ''' Nothing when the connection does not open.
    ''' </summary>
    Public Shared Function gf_GetOutlookEntryID(ByVal _itemid As Object, ByVal tablename As String) As String
        If clsAOGeneral.gf_OpenElriTecConnection Then

            With clsAOGeneral.ElriTecConnection
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    ' Unlike gf_GetSyncedRecords, tablename is compared as given, so only the
                    ' lowercase names user_sync_contact and user_sync_event select contact_id or
                    ' event_id; any other spelling uses email_id.
                    .CommandText = "select sync_id_outlook from " _
                    & " " & tablename & " where " & If(tablename = "user_sync_contact", "contact_id", If(tablename = "user_sync_event", "event_id", "email_id")) + " =? and sync_id_outlook is not null"
                    .CommandType = CommandType.Text
                    .Parameters.Add(New OleDbParameter).Value = _itemid
                End With
                Dim obj As Object = _Cmd.ExecuteScalar
                Return If(obj Is Nothing, String.Empty, obj.ToString())
            End With
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns "project_id:folder" for the first project with that number, with "0" for a NULL
    ''' folder, so a project whose folder is NULL gives its id text followed by ":0". Empty input
    ''' returns String.Empty at once.
    ''' </summary>
    Public Shared Function gf_GetProjectIDPlusFolder(ByVal projectnumber As String) As String
        If String.IsNullOrEmpty(projectnumber) Then
            Return String.Empty
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            With clsAOGeneral.ElriTecConnection
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    ' convert and isnull are SQL Server functions, so this text relies on that
                    ' server's dialect.
                    .CommandText = "select convert(varchar,project_id)+':'+isnull(folder,'0')  from project where project_number=? "
                    .CommandType = CommandType.Text
                    .Parameters.Add(New OleDbParameter).Value = projectnumber
                End With
                Dim obj As Object = _Cmd.ExecuteScalar
                If obj Is Nothing Then
                    Return String.Empty
                End If
                Return If(String.IsNullOrEmpty(obj.ToString()), String.Empty, obj.ToString)
            End With
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Joins each address of the given tab with its communications and their type descriptions;
    ''' addresses that have no communications are dropped by the inner joins.
    ''' </summary>
    Public Shared Function gf_GetAddressWithCommunicationDetailByContact(ByVal _contactid As Integer, ByVal _addresstype As String) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            With clsAOGeneral.ElriTecConnection
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    .CommandText = gs_contactbusinessAddressWithDetailSQL
                    .CommandType = CommandType.Text
                End With
                Dim _addressidParameter As OleDbParameter = _
                    New OleDbParameter("@id", OleDb.OleDbType.Integer)
                _addressidParameter.Value = _contactid
                Dim _tabParameter As OleDbParameter = _
                    New OleDbParameter("@tab", OleDb.OleDbType.VarChar)
                _tabParameter.Value = _addresstype
                ' The id parameter is added before the tab parameter because OLE DB binds by
                ' position and @id comes before @tab in the SQL.
                _Cmd.Parameters.Add(_addressidParameter)
                _Cmd.Parameters.Add(_tabParameter)
                Dim dt_addressCommuniaction As New OleDbDataAdapter(_Cmd)
                Dim ArchiContactAddresswithDetail As New DataTable("Archi_ContactAddressWithCommunicatio")
                dt_addressCommuniaction.Fill(ArchiContactAddresswithDetail)
                Return ArchiContactAddresswithDetail
            End With
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns one address's communications in sort_order, each with an ItemImage column taken from
    ''' the first matching communication type.
    ''' </summary>
    Public Shared Function gf_GetCommunicationDetailByAddress(ByVal _addressid As System.Guid) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            With clsAOGeneral.ElriTecConnection
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    .CommandText = "SELECT c.*, c.communication_id as id,c.sort_order ,(select top(1) item_image from pref_communication_types pc where c.communication_type_id = pc.communication_type_id) as ItemImage   FROM communications AS c    where c.address_id=? order by c.sort_order"
                    .CommandType = CommandType.Text
                End With
                Dim _addressidParameter As New OleDbParameter
                _addressidParameter.Value = _addressid
                _Cmd.Parameters.Add(_addressidParameter)
                Dim dt_addressCommuniaction As New OleDbDataAdapter(_Cmd)
                Dim ArchiContactCommunicationDetail As New DataTable("Archi_AddressCommunicatioDetail")
                dt_addressCommuniaction.Fill(ArchiContactCommunicationDetail)
                Return ArchiContactCommunicationDetail
            End With
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the user's synced events, with sync_id_outlook and flag_for_search from
    ''' user_sync_event and number and name from project, that the caller does not yet know, that
    ''' changed since the cut-off, or that must be included.
    ''' </summary>
    Public Shared Function gf_GetEvents(ByVal LastModificationDate As Nullable(Of DateTime), user_id As Guid, Optional lstevent_id As String = "", Optional mustincludelist As String = "") As DataTable
        ' Empty id lists become "0" so each IN (...) clause stays valid SQL.
        If String.IsNullOrEmpty(lstevent_id.Trim()) Then
            lstevent_id = "0"
        End If
        If String.IsNullOrEmpty(mustincludelist.Trim()) Then
            mustincludelist = "0"
        End If
        ' Without a must-include list the cut-off is replaced by ten years before now, overriding
        ' the caller's date: a caller passing last week's sync time with no list still gets every
        ' event changed in the last ten years.
        If mustincludelist = "0" Then
            LastModificationDate = DateTime.Now.AddYears(-10)
        End If

        If clsAOGeneral.gf_OpenElriTecConnection Then
            With clsAOGeneral.ElriTecConnection
                ' Covers the remaining case, where a must-include list is given but no cut-off;
                ' the same ten-year window is used.
                If LastModificationDate Is Nothing OrElse LastModificationDate.HasValue = False Then
                    LastModificationDate = DateTime.Now.AddYears(-10)
                End If

                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    .CommandText = "SELECT distinct e.*,p.project_number ,p.project_name ,p.project_id,s.sync_id_outlook,s.flag_for_search" _
                                & " FROM event e left outer join project p on e.project_id = p.project_id inner " _
                                & " join user_sync_event s on s.event_id=e.event_id where s.user_id='" + user_id.ToString + "'" _
                                & " and ( (e.event_id not in (" + lstevent_id + ") or  e.modify_date>= ? ) " _
                                & " or e.event_id in (" + mustincludelist + "))"

                    .CommandType = CommandType.Text
                    .Parameters.Add(New OleDbParameter()).Value = LastModificationDate.Value
                End With
                Dim dt_event As New OleDbDataAdapter(_Cmd)
                Dim ArchiEvents As New DataTable("Archi_Events")
                dt_event.Fill(ArchiEvents)
                Return ArchiEvents
            End With
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Reads one event_recurrence row; the GUID is concatenated as a quoted literal.
    ''' </summary>
    Public Shared Function gf_GetEventRrecurrence(ByVal Rec_id As System.Guid) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select * from event_recurrence where event_recurrence_id = '" + Rec_id.ToString + "'"
                .CommandType = CommandType.Text
            End With
            Dim dt As New OleDbDataAdapter(_Cmd)
            Dim ArchiEventRecurrence As New DataTable("Archi_event_recurrence")
            dt.Fill(ArchiEventRecurrence)
            Return ArchiEventRecurrence
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the pattern's modify_date, or DateTime.MinValue when there is no row or the value is
    ''' NULL or unparseable; the Nothing returned on a failed connection also converts to
    ''' DateTime.MinValue.
    ''' </summary>
    Public Shared Function gf_GetRrecurrencePatternLastModifyDate(ByVal Rec_id As System.Guid) As DateTime
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select modify_date from event_recurrence where event_recurrence_id = '" + Rec_id.ToString + "'"
                .CommandType = CommandType.Text
            End With
            Dim modfiy As DateTime = DateTime.MinValue
            Dim obj As Object = _Cmd.ExecuteScalar
            ' Both outcomes of TryParse return modfiy: the parsed value on success, and on failure
            ' the DateTime.MinValue that TryParse itself writes into it.
            Return If(obj Is Nothing OrElse String.IsNullOrEmpty(obj.ToString()), modfiy, If(DateTime.TryParse(obj, modfiy), modfiy, modfiy))
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Lists one column of a table as text, in a column named id, ordered by the raw column; both
    ''' names are concatenated into the SQL and the value is converted with varchar(10).
    ''' </summary>
    Public Shared Function gf_GetAllIDOfTable(ByVal tablename As String, ByVal columnname As String) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select convert(varchar(10)," + columnname + ") as  id from " + tablename + " order by " + columnname
                .CommandType = CommandType.Text
            End With
            Dim dt_archi As New OleDbDataAdapter(_Cmd)
            Dim ArchiIDs As New DataTable("Archi_Events")
            dt_archi.Fill(ArchiIDs)
            Return ArchiIDs
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns every email changed on or after lastsyncdate, plus any whose id is missing from
    ''' emailislist, ordered by email_id; an empty list becomes "0".
    ''' </summary>
    Public Shared Function gf_GetAllEmails(ByVal lastsyncdate As DateTime, ByVal emailislist As String) As DataTable
        If String.IsNullOrEmpty(emailislist.Trim()) Then
            emailislist = "0"
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then

            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "SELECT * FROM Email where modify_date>=? or email_id not in ( " + emailislist + " ) order by email_id"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = lastsyncdate
            End With
            Dim dt_emails As New OleDbDataAdapter(_Cmd)
            Dim ArchiEmails As New DataTable("Archi_Emails")
            dt_emails.Fill(ArchiEmails)
            Return ArchiEmails

        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "Public Create APIs"
    ''' <summary>
    ''' Create a get the next contactid insert sql command
    ''' </summary>
    ''' <param name="_con">Out Connection </param>
    ''' <param name="_trn">Out transaction</param>
    ''' <returns>System.Int64</returns>
    ''' <remarks>this funtions uses transaction</remarks>
    Public Shared Function gf_GetNewContactID(ByRef _con As OleDb.OleDbConnection, ByRef _trn As OleDb.OleDbTransaction) As Int64
        ' Returns MAX(contact_id) + 1 inside the caller's transaction; the command is enlisted in
        ' _trn so the lookup runs within that transaction.
        Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
        With _Cmd
            .CommandText = ls_NewcontactIDSQL
            .CommandType = CommandType.Text
            .Transaction = _trn
        End With
        ' The scalar is converted implicitly to Int64, so a maximum of 41 makes the new id 42.
        Dim ls_id As Int64 = _Cmd.ExecuteScalar
        Return ls_id + 1
    End Function
    ''' <summary>
    ''' Get New Table id in ElriTec Database
    ''' </summary>
    ''' <param name="lt_tablename">name of ElriTec table</param>
    ''' <returns>System.Int32</returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetNewTableID(ByVal lt_tablename As String, ByVal ls_column As String) As Integer
        ' Returns MAX(column) + 1 for any table: 1 when the table is empty and 0 when the
        ' connection does not open; the command is explicitly not enlisted in a transaction.
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select max( " + ls_column + " )from " + lt_tablename
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            ' ToString turns a NULL maximum into empty text, which the next test maps to 1; a
            ' maximum of 41 gives 42.
            Dim ls_id As String = _Cmd.ExecuteScalar.ToString
            If Not String.IsNullOrEmpty(ls_id) Then
                Return CInt(ls_id) + 1
            Else
                Return 1
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Finds the first contact whose address matches all five fields after both sides are trimmed
    ''' and upper-cased; the left join also returns user_sync_contact columns when a link exists.
    ''' </summary>
    Public Shared Function gf_GetContactDetail(ByVal firstname As String, lastname As String, companyname As String, address As String, zip As String) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select top(1) * from contact c inner join address a on c.contact_id=a.contact_id left outer join user_sync_contact us on c.contact_id=us.contact_id" _
                & " where  upper( rtrim( ltrim(a.first_name)))=upper(?) " _
                            & " and upper( rtrim( ltrim(a.last_name))   )=upper(?) " _
                            & " and upper( rtrim( ltrim(a.company_name))  )=upper(?) " _
                            & " and upper( rtrim( ltrim(a.address1)  ))=upper(?) " _
                            & " and upper( rtrim( ltrim(a.zip) ))=upper(?) "
                .CommandType = CommandType.Text
                .Transaction = Nothing
                ' lf_GetFieldValue is called without a limit here, so it only normalises missing
                ' text; the five parameters follow the placeholder order: first name, last name,
                ' company, address1, zip.
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(firstname)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(lastname)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(companyname)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(address)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(zip)
            End With
            Dim dt_contact As New OleDbDataAdapter(_Cmd)
            Dim ArchiContact As New DataTable("Archi_Contact")
            dt_contact.Fill(ArchiContact)
            Return ArchiContact
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Counts the user_sync_email rows with this Outlook id for emails whose document is linked to
    ''' the contact; 0 means that email is not yet synced for that contact.
    ''' </summary>
    Public Shared Function gf_IsEmailExists(contact_id As Guid, ByVal lsoutlookid As String) As Integer
        Try
            If clsAOGeneral.gf_OpenElriTecConnection Then
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    .CommandText = "select count(sync_id_outlook) from document_contact dc inner join email e on dc.document_id=e.document_id  " _
                                & " inner join user_sync_email se on se.email_id=e.email_id inner join contact c on c.contact_id=dc.contact_id where c.contact_id='" + contact_id.ToString + "' and sync_id_outlook =?"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    .Parameters.Add(New OleDbParameter).Value = lsoutlookid

                End With
                Dim obj As Object = _Cmd.ExecuteScalar
                ' COUNT always yields a number, so the 0 fallback covers only a non-numeric
                ' result; when the connection does not open, the function ends without Return and
                ' gives the Integer default 0.
                If obj IsNot Nothing AndAlso IsNumeric(obj) Then
                    Return CInt(obj)
                Else
                    Return 0
                End If

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Finds the first event with the same trimmed, case-insensitive name, project name and project
    ''' number; for non-tasks the start, end and event date must also match exactly.
    ''' </summary>
    Public Shared Function gf_GetEventDetail(ByVal projectNumber As String, ByVal projectname As String, ByVal eventname As String, ByVal desc As String, Start As DateTime, eventdate As DateTime, Enddate As DateTime, Optional ByVal isToDO As Boolean = False) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                ' Tasks are matched without times, so the date arguments are neither used nor
                ' bound on this path.
                If isToDO Then

                    .CommandText = "select  top(1) * from event left outer join user_sync_event us on event.event_id=us.event_id " _
                    & " where upper(rtrim( ltrim(name) ))=upper(?) and  " _
               & " upper(rtrim( ltrim(clc_project_name)) )=upper(?) and upper(rtrim( ltrim(clc_project_number)) )=upper(?) "
                Else
                    .CommandText = "select  top(1) * from event left outer join user_sync_event us on event.event_id=us.event_id " _
               & " where upper(rtrim( ltrim(name) ))=upper(?)  and  start_datetime=? and end_datetime=? and event_date =?" _
               & " and upper(rtrim( ltrim(clc_project_name)) )=upper(?) and upper(rtrim( ltrim(clc_project_number)) )=upper(?) "
                End If

                .CommandType = CommandType.Text
                .Transaction = Nothing
                ' Parameter order mirrors the SQL: name, then (non-tasks only) start, end and the
                ' date part of eventdate, then project name and project number.
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(eventname)
                If Not isToDO Then
                    .Parameters.Add(New OleDbParameter).Value = Start
                    .Parameters.Add(New OleDbParameter).Value = Enddate
                    ' .Date drops the time: an event date at 15:00 is compared as midnight of that
                    ' day.
                    .Parameters.Add(New OleDbParameter).Value = eventdate.Date
                End If
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(projectname)
                .Parameters.Add(New OleDbParameter).Value = lf_GetFieldValue(projectNumber)

            End With
            Dim dt_event As New OleDbDataAdapter(_Cmd)
            Dim ArchiEvents As New DataTable("Archi_Emails")
            dt_event.Fill(ArchiEvents)
            Return ArchiEvents
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Counts the events carrying the given event_Recurrence_id; returns 0 when the connection does
    ''' not open.
    ''' </summary>
    Public Shared Function gf_GetReccuringCount(ByVal recid As String) As Integer
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select count(*) from event where event_Recurrence_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = recid.ToString
            End With
            Dim ls_id As String = _Cmd.ExecuteScalar.ToString
            Return If(String.IsNullOrEmpty(ls_id), 0, Convert.ToInt32(ls_id))
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Reads eo_version from the first ol_client row. Any exception, including ToString on the
    ''' Nothing an empty table gives, yields "0"; when the connection does not open, the function
    ''' ends without Return and gives Nothing.
    ''' </summary>
    Public Shared Function gf_GetEOVersion() As String
        Try
            If clsAOGeneral.gf_OpenElriTecConnection Then
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    .CommandText = "select eo_version  from ol_client"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                End With
                Dim ls_id As String = _Cmd.ExecuteScalar.ToString
                Return If(String.IsNullOrEmpty(ls_id), String.Empty, ls_id)
            End If


        Catch ex As Exception
            Return "0"
        End Try

    End Function

    ''' <summary>
    ''' Get max date Amoung Reccurence Entry
    ''' </summary>
    ''' <param name="recid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetReccuringMaxDate(ByVal recid As String) As DateTime
        ' Returns the latest event_date among the recurrence's events; MAX over no rows yields
        ' NULL, whose text is empty, so the result is then Date.MinValue.
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select max(event_date) from event where event_Recurrence_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = recid
            End With
            Dim obj As Object = _Cmd.ExecuteScalar

            ' Convert.ToDateTime reads the database date directly; the Nothing returned on a
            ' failed connection also becomes Date.MinValue.
            Return If(String.IsNullOrEmpty(obj.ToString), Date.MinValue, Convert.ToDateTime(obj))
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Check contactid 
    ''' </summary>
    ''' <param name="ls_emailaddresses"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetContactsIDByOnEmailID(ByVal ls_emailaddresses As String) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select distinct convert(varchar(10),c.contact_id) as id, c.* from" _
                            & " contact c inner join address a on c.contact_id=a.contact_id " _
                            & " inner join communications cm  on cm.address_id=a.address_id where cm.description in (" + lf_AddInListParameters(_Cmd, ls_emailaddresses) + ")"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            Dim tbl As New DataTable
            Dim aaddapater As New OleDbDataAdapter(_Cmd)

            aaddapater.Fill(tbl)
            Return tbl

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Get the sync options of a user
    ''' </summary>
    ''' <param name="user_Id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetUserSyncOption(ByVal user_Id As Guid) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                ' Reads the user's sync options rows, matching user_id against the GUID
                ' concatenated as a quoted literal.
                .CommandText = "select * from user_sync_options where user_id='" + user_Id.ToString + "'"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            Dim tbl As New DataTable
            Dim aaddapater As New OleDbDataAdapter(_Cmd)

            aaddapater.Fill(tbl)
            Return tbl

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Contact Name Should of type inquery 
    ''' </summary>
    ''' <param name="companyName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetCompanyContactsIDList(ByVal companyName As String) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                ' Returns, as varchar(50) text, the ids of every contact whose company matches
                ' regardless of case; the argument is upper-cased here and the column in SQL.
                .CommandText = "select distinct convert(varchar(50), c.contact_id) as id from contact c where  upper( company_name)=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = companyName.ToUpper
            End With
            Dim tbl As New DataTable
            Dim aaddapater As New OleDbDataAdapter(_Cmd)

            aaddapater.Fill(tbl)
            Return tbl
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Get the Outlook ids of the synced emails of a folder
    ''' </summary>
    ''' <param name="BaseFolder"></param>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetEamilSyncOutlookIDs(BaseFolder As String, id As String) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            'if foldername is Project eMails then use folderid to get list
            'if foldername is contact eMails then use contactid
            'if foldername is company eMails then use contactid 

            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            ' BaseFolder is matched regardless of case against three folder names; the single id
            ' parameter then binds to project_id, contact_id or company_name depending on the case
            ' chosen.
            Select Case BaseFolder.ToUpper
                Case "Project eMails".ToUpper
                    _Cmd.CommandText = "select sync_id_outlook from document_project dp inner join email e on dp.document_id=e.document_id" _
                                        & " inner join user_sync_email se on se.email_id=e.email_id where project_id=?"
                Case "Contact eMails".ToUpper
                    _Cmd.CommandText = "select sync_id_outlook from document_contact dc inner join email e on dc.document_id=e.document_id  " _
                                   & " inner join user_sync_email se on se.email_id=e.email_id inner join contact c on c.contact_id=dc.contact_id where c.contact_id=?"
                Case "Company eMails".ToUpper
                    _Cmd.CommandText = "select sync_id_outlook from document_contact dc inner join email e on dc.document_id=e.document_id  " _
                                    & " inner join user_sync_email se on se.email_id=e.email_id inner join contact c on c.contact_id=dc.contact_id where c.company_name=?"
            End Select
            With _Cmd
                .CommandType = CommandType.Text
                .Transaction = Nothing
                ' Each of the three texts has exactly one '?', so one parameter suffices.
                .Parameters.Add(New OleDbParameter).Value = id
            End With
            Dim tbl As New DataTable
            Dim aaddapater As New OleDbDataAdapter(_Cmd)

            aaddapater.Fill(tbl)
            Return tbl
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns every event of one type through ls_alleventsbye_eventtypeSQL; the parameter is bound
    ''' by position regardless of its name.
    ''' </summary>
    Public Shared Function gf_GetAllEventsByEventType(ByVal _eventtypeid As Integer) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = ls_alleventsbye_eventtypeSQL
                .CommandType = CommandType.Text
            End With
            Dim _eventtypeParameter As OleDbParameter = _
                New OleDbParameter("@event_typeid", OleDb.OleDbType.Integer)
            _eventtypeParameter.Value = _eventtypeid
            _Cmd.Parameters.Add(_eventtypeParameter)
            Dim dt_archi_event As New OleDbDataAdapter(_Cmd)
            Dim ArchiEvents As New DataTable("Archi_Events")
            dt_archi_event.Fill(ArchiEvents)
            Return ArchiEvents
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the events of one type that have no ol_event_id yet.
    ''' </summary>
    Public Shared Function gf_GetNewEventsByEventType(ByVal _eventtypeid As Integer) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = ls_neweventsbye_eventtypeSQL
                .CommandType = CommandType.Text
            End With
            Dim _eventtypeParameter As OleDbParameter = _
                New OleDbParameter("@event_typeid", OleDb.OleDbType.Integer)
            _eventtypeParameter.Value = _eventtypeid
            _Cmd.Parameters.Add(_eventtypeParameter)
            Dim dt_archi_event As New OleDbDataAdapter(_Cmd)
            Dim ArchiEvents As New DataTable("Archi_Events")
            dt_archi_event.Fill(ArchiEvents)
            Return ArchiEvents
        Else
            Return Nothing
        End If
    End Function
    Public Shared Function gf_GetEventAttendees(ByVal ls_eventid As Integer) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                ' Returns the communications rows with system_type_id 4 and a non-NULL description
                ' for each contact listed as an attendee of the event.
                .CommandText = "select distinct * from communications where  description is not null and system_type_id=4 and contact_id in (select distinct contact_id from event_attendee where event_id=?)"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDbParameter).Value = ls_eventid
            End With
            Dim dt_archi_attendees As New OleDbDataAdapter(_Cmd)
            Dim ArchiEventAttendee As New DataTable("Archi_EventAttendee")
            dt_archi_attendees.Fill(ArchiEventAttendee)
            Return ArchiEventAttendee
        Else
            Return Nothing
        End If
    End Function
#End Region

#Region "Public Create APIs"
    ''' <summary>
    ''' Inserts a contact row from Outlook fields using gs_insertnewContactSQL; the sixteen
    ''' parameters are added in placeholder order, with text fields cut to column-sized lengths by
    ''' lf_GetFieldValue.
    ''' </summary>
    Public Shared Sub gf_CreaterContact(ByVal li_contact_id As Guid, ByVal ls_contact_type As String, ByVal ls_name_suffix As String, ByVal ls_salutation As String, ByVal ls_firstname As String, ByVal ls_middle_name As String, ByVal ls_last_name As String, ByVal ls_display As String, ByVal ls_comapanyn_name As String, ByVal ls_job_title As String, ls_ol_contact_id As String, ByVal ls_comments As String, ByVal ls_clc_primary_communication As String, lo_createdate As System.DateTime, lo_modifydate As System.DateTime)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = gs_insertnewContactSQL
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            With _Cmd
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_contact_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = ls_contact_type
                ' contact_name is first, last and middle name joined by spaces and cut to 99
                ' characters: "Ann", "Lee", "B" gives "Ann Lee B"; with all three empty it is two
                ' spaces, which lf_GetFieldValue passes through unchanged.
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_firstname + " " + ls_last_name + " " + ls_middle_name, 99)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_name_suffix, 5)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_salutation, 49)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_firstname, 49)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_middle_name, 5)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_last_name, 49)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_display, 99)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_comapanyn_name, 49)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_job_title, 49)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_comments, 2999)
                ' ol_client_id comes from the shared GlobalOlClientID, not from an argument.
                .Parameters.Add(New OleDb.OleDbParameter).Value = clsAOGeneral.GlobalOlClientID
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_clc_primary_communication, 49)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lo_createdate
                .Parameters.Add(New OleDb.OleDbParameter).Value = lo_modifydate

                .ExecuteNonQuery()
            End With
        End If
    End Sub


    ''' <summary>
    ''' Inserts a user_sync_contact row with flag_for_search fixed at 1 and ol_client_id taken from
    ''' GlobalOlClientID.
    ''' </summary>
    Public Shared Sub gf_CreaterUserSyncContact(ByVal user_sync_contact_id As Long, ByVal user_id As Long, ByVal contact_id As Long)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "insert into user_sync_contact(user_sync_contact_id,user_id,contact_id,flag_for_search,ol_client_id) values(?,?,?,1,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            With _Cmd
                .Parameters.Add(New OleDb.OleDbParameter).Value = user_sync_contact_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = user_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = contact_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = clsAOGeneral.GlobalOlClientID
                .ExecuteNonQuery()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Records the Outlook id of one item: it first updates the user's existing row in tablename
    ''' and inserts a new row only when no row was updated. column_id is converted to Long for
    ''' events (isevent) and to Guid otherwise.
    ''' </summary>
    Public Shared Sub gf_CreateorUpdatUserSyncEntry(ByVal user_id As Guid, ByVal column_id As Object, ByVal ol_client_id As Long, ByVal sync_id_outlook As String, ByVal tablename As String, Optional isevent As Boolean = False)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            ' tablename is compared case-sensitively here to choose the id column, while the
            ' insert branch compares upper-cased names; e.g. "user_sync_event" gives event_id.
            Dim paramname As String = If(tablename = "user_sync_contact", "contact_id", If(tablename = "user_sync_event", "event_id", "email_id"))
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                ' The update filters on GlobalUserID, while the insert below writes the user_id
                ' argument.
                .CommandText = "update " + tablename + " set sync_id_outlook=? where " + paramname + " =? and user_id='" + GlobalUserID.ToString + "'"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With


            With _Cmd
                .Parameters.Add(New OleDb.OleDbParameter).Value = sync_id_outlook
                If isevent Then
                    .Parameters.Add(New OleDbParameter).Value = CLng(column_id)
                Else
                    .Parameters.Add(New OleDb.OleDbParameter).Value = CType(column_id, Guid)
                End If

                ' A positive count means a row existed and now holds the new Outlook id, so
                ' nothing further runs.
                If .ExecuteNonQuery > 0 Then

                Else
                    With _Cmd
                        If tablename.ToUpper = "user_sync_contact".ToUpper Then
                            ' The primary key is a fresh GUID written into the SQL text; the
                            ' contact and event tables also get flag_for_search = 1, which the
                            ' email table does not.
                            .CommandText = "insert into " + tablename + " ( " + tablename + "_id,user_id," + paramname + ",ol_client_id,sync_id_outlook,flag_for_search) values('" + Guid.NewGuid.ToString + "',?,?,?,?,1)"

                        ElseIf tablename.ToUpper = "user_sync_email".ToUpper Then
                            .CommandText = "insert into " + tablename + " ( " + tablename + "_id,user_id," + paramname + ",ol_client_id,sync_id_outlook) values('" + Guid.NewGuid.ToString + "',?,?,?,?)"

                        ElseIf tablename.ToUpper = "user_sync_event".ToUpper Then
                            .CommandText = "insert into " + tablename + " ( " + tablename + "_id,user_id," + paramname + ",ol_client_id,sync_id_outlook,flag_for_search) values('" + Guid.NewGuid.ToString + "',?,?,?,?,1)"

                        End If
                        .CommandType = CommandType.Text
                        .Transaction = Nothing
                    End With
                    ' The update's two parameters are still on the command and binding is
                    ' positional, so they are cleared before the four insert values are added.
                    _Cmd.Parameters.Clear()
                    With _Cmd
                        .Parameters.Add(New OleDb.OleDbParameter).Value = user_id
                        ' column_id is passed as received, without the Long or Guid conversion
                        ' used for the update.
                        .Parameters.Add(New OleDb.OleDbParameter).Value = column_id
                        .Parameters.Add(New OleDb.OleDbParameter).Value = ol_client_id
                        .Parameters.Add(New OleDb.OleDbParameter).Value = sync_id_outlook
                        .ExecuteNonQuery()
                    End With
                End If
            End With
        End If
    End Sub
    Public Shared Function gf_CheckUserSyncEntry(ByVal user_id As Guid, ByVal sync_id_outlook As String, ByVal tablename As String, parenttable As String) As Boolean
        Try
            If clsAOGeneral.gf_OpenElriTecConnection Then
                Dim paramname As String = If(tablename = "user_sync_contact", "contact_id", If(tablename = "user_sync_event", "event_id", "email_id"))
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                'with intermediate join

                With _Cmd
                    ' Joins tablename to parenttable on the parent's _id column: user_sync_contact
                    ' with contact gives contact.contact_id=user_sync_contact.contact_id, so a
                    ' sync row whose parent record is gone is not counted.
                    .CommandText = "select count(*) from  " + tablename _
                    & " inner join " + parenttable + " on " + parenttable + "." + parenttable + "_id=" + tablename + "." + parenttable + "_id" _
                    & " where   sync_id_outlook=? and " + tablename + ".user_id='" + user_id.ToString() + "'"

                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                End With

                _Cmd.Parameters.Add(New OleDbParameter()).Value = sync_id_outlook
                Dim obj As Object = _Cmd.ExecuteScalar()
                ' A NULL, non-numeric or zero count gives False, as do exceptions and a failed
                ' connection, where the function ends with the Boolean default.
                If obj IsNot Nothing AndAlso obj IsNot DBNull.Value Then
                    If IsNumeric(obj.ToString()) AndAlso Integer.Parse(obj.ToString()) > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a user_contact link and returns the affected row count; ol_client_id is written from
    ''' GlobalOlClientID rather than the argument, and 0 is returned when the connection does not
    ''' open.
    ''' </summary>
    Public Shared Function gf_CreateUserContact(ByVal user_contact_id As Guid, ByVal user_id As Guid, ByVal contact_id As Guid, ByVal ol_client_id As Integer) As Integer
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "insert into user_contact ( user_contact_id,user_id ,contact_id,ol_client_id) values(?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            With _Cmd
                .Parameters.Add(New OleDb.OleDbParameter).Value = user_contact_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = user_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = contact_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = GlobalOlClientID
                Return .ExecuteNonQuery()
            End With
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Updates only misc_comments, clc_primary_communication and modify_date of one contact; the
    ''' name, company and job arguments are not written by this statement.
    ''' </summary>
    Public Shared Sub gf_UpdateContactByID(ByVal ls_contact_type As String, ByVal ls_name_suffix As String, ByVal ls_salutation As String, ByVal ls_firstname As String, ByVal ls_middle_name As String, ByVal ls_last_name As String, ByVal ls_display As String, ByVal ls_comapanyn_name As String, ByVal ls_job_title As String, ByVal ls_contact_id As String, ByVal ls_comments As String, ByVal ld_lastmodificationdate As DateTime, Optional ls_primarycom As String = "")
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "update contact set misc_comments=? ,clc_primary_communication =?,modify_date=? where(contact_id=?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            With _Cmd

                ' Comments are cut to 2990 characters; the contact id is bound as text in the last
                ' position, to match the WHERE placeholder.
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_comments, 2990)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_primarycom)
                .Parameters.Add(New OleDb.OleDbParameter).Value = ld_lastmodificationdate
                .Parameters.Add(New OleDb.OleDbParameter).Value = ls_contact_id
                .ExecuteNonQuery()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Overwrites the stored fields of one email; email_id is the eleventh parameter because its
    ''' placeholder comes last.
    ''' </summary>
    Public Shared Sub gf_UpdateEmailByID(ByVal li_ID As Guid, ByVal ls_Bcc As String, ByVal ls_CC As String, ByVal ls_From As String, ByVal ls_Subject As String, ByVal ls_textBody As String, ByVal ls_To As String, ByVal ls_htmlbody As String, ByVal ls_status As String, ByVal ld_modify_date As DateTime, Optional path As String = "")

        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "update email set email_bcc = ?, email_cc = ? , email_from = ? , email_subject = ?,email_text_body = ?,email_to = ?,email_html_body=? ,email_status=? ,modify_date=?, email_path=? where email_id = ?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_Bcc, 999)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_CC, 999)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_From, 99)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_Subject, 199)
                ' The text body, HTML body and path are passed uncut, while the header fields are
                ' cut to their lengths: 999 for address lists, 99 for From, 199 for the subject.
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_textBody)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_To, 999)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_htmlbody)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_status, 299)
                .Parameters.Add(New OleDb.OleDbParameter).Value = ld_modify_date
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(path)
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_ID
                .ExecuteNonQuery()
            End With
        End If
    End Sub

    Public Shared Sub gf_UpdateDocumentDescByID(ByVal li_ID As Guid, ByVal ls_title As String, ByVal ls_desc As String)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                ' Sets the document's description and title, and copies its current modify_date
                ' into create_date and document_date in the same statement.
                .CommandText = "update document set description = ?, title = ?,create_date=modify_date,document_date=modify_date  where document_id = ?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_desc)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_title)
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_ID
                .ExecuteNonQuery()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Inserts one address row with eighteen positional values; text is cut to column lengths and
    ''' ls_mailing_flag is stored as 1 or 0.
    ''' </summary>
    Public Shared Sub gf_CreateContactAddress(ByVal li_address_id As Guid, ByVal li_contact_id As Guid, ByVal ls_salutation As String, ByVal ls_first_name As String, ByVal ls_middle_initial As String, ByVal ls_last_name As String, ByVal ls_company_name As String, ByVal ls_address1 As String, ByVal ls_address2 As String, ByVal ls_city As String, ByVal ls_zip As String, ByVal ls_state As String, ByVal ls_country As String, ByVal ls_tabname As String, ByVal li_tabno As Integer, ByVal ls_syncflag As Integer, ByVal ls_mailing_flag As Boolean)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "insert into  address (address_id,contact_id,salutation,first_name,middle_initial,last_name,company_name,address1,address2,city,zip,state,country,tab_name,tab_number,sync_flag,mailing_flag,ol_client_id) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"

                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            With _Cmd
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_address_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_contact_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_salutation, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_first_name, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_middle_initial, 5)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_last_name, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_company_name, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_address1, 54)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_address2, 54)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_city, 28)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_zip, 15)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_state, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_country, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_tabname, 15)
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_tabno
                .Parameters.Add(New OleDb.OleDbParameter).Value = ls_syncflag
                .Parameters.Add(New OleDb.OleDbParameter).Value = If(ls_mailing_flag = True, 1, 0)
                .Parameters.Add(New OleDb.OleDbParameter).Value = clsAOGeneral.GlobalOlClientID
                .ExecuteNonQuery()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Updates the address fields by integer id, without truncation and without touching address2.
    ''' </summary>
    Public Shared Sub gf_UpdateAddress(ByVal li_address_id As Integer, ByVal ls_salutation As String, ByVal ls_first_name As String, ByVal ls_middle_initial As String, ByVal ls_last_name As String, ByVal ls_company_name As String, ByVal ls_address1 As String, ByVal ls_city As String, ByVal ls_zip As String, ByVal ls_state As String, ByVal ls_country As String)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "update   address set salutation=?,first_name=?,middle_initial=?,last_name=?,company_name=?,address1=?,city=?,zip=?,state=?,country=? where address_id=?"

                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            With _Cmd
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_salutation)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_first_name)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_middle_initial)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_last_name)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_company_name)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_address1)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_city)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_zip)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_state)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_country)

                .Parameters.Add(New OleDb.OleDbParameter).Value = li_address_id

                .ExecuteNonQuery()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Stores the sync time in the column chosen by syncType (CONTACT, EVENT or EMAIL) of the
    ''' user's user_sync_options row.
    ''' </summary>
    Public Shared Sub gf_UpdateSyncDate(ByVal userid As Guid, ByVal syncType As String, ByVal syncdate As DateTime)
        Dim syncDateCol As String
        If clsAOGeneral.gf_OpenElriTecConnection Then
            ' syncType is matched regardless of case; any other text leaves syncDateCol as
            ' Nothing.
            Select Case syncType.ToUpper
                Case "CONTACT"
                    syncDateCol = "last_sync_contacts"
                Case "EVENT"
                    syncDateCol = "last_sync_events"
                Case "EMAIL"
                    syncDateCol = "last_sync_emails"
            End Select
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "update user_sync_options set " + syncDateCol + "=? where user_sync_options_id=(select top(1) user_sync_options_id from [user_table] u where u.user_id='" + userid.ToString + "')"
                .CommandText = "update user_sync_options set " + syncDateCol + "=?  where user_id='" + userid.ToString + "'"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                ' The time is the only parameter; the column name and user GUID are part of the
                ' SQL text.
                .Parameters.Add(New OleDb.OleDbParameter).Value = syncdate
            End With
            _Cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Returns the newest stored sync time of the given type across the user's user_sync_options
    ''' rows, but never a time earlier than five years before now.
    ''' </summary>
    Public Shared Function gf_GetSyncDate(ByVal userid As Guid, ByVal syncType As String) As DateTime
        Dim syncDateCol As String
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            ' Same mapping as in gf_UpdateSyncDate: CONTACT, EVENT or EMAIL in any case; other
            ' text leaves syncDateCol as Nothing.
            Select Case syncType.ToUpper
                Case "CONTACT"
                    syncDateCol = "last_sync_contacts"
                Case "EVENT"
                    syncDateCol = "last_sync_events"
                Case "EMAIL"
                    syncDateCol = "last_sync_emails"
            End Select
            With _Cmd
                .CommandText = "select " + syncDateCol + " from  user_sync_options where user_id='" + userid.ToString + "'"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            Dim syncdapater As New OleDbDataAdapter(_Cmd)
            Dim syncDate As New DataTable
            syncdapater.Fill(syncDate)
            ' maxDate starts at five years before now, so a stored value eight years old is
            ' ignored and that floor is returned, while one from last week replaces it; NULL and
            ' unparseable values are skipped.
            Dim maxDate As DateTime = Now().AddYears(-5)
            Dim modifydata As DateTime = DateTime.MinValue.AddYears(50)
            For Each row In syncDate.Rows
                If row(syncDateCol) IsNot DBNull.Value AndAlso row(syncDateCol) IsNot Nothing Then
                    If DateTime.TryParse(row(syncDateCol), modifydata) Then
                        If modifydata > maxDate Then
                            maxDate = modifydata

                        End If
                    End If
                End If
            Next
            Return maxDate
        Else
            ' A failed connection returns Nothing, which for DateTime is DateTime.MinValue.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Updates an address by GUID; when address1 contains a carriage return, the text before it
    ''' becomes address1 and the rest becomes address2, replacing the ls_address2 argument.
    ''' </summary>
    Public Shared Sub gf_UpdateContactAddress(ByVal li_address_id As Guid, ByVal ls_salutation As String, ByVal ls_first_name As String, ByVal ls_middle_initial As String, ByVal ls_last_name As String, ByVal ls_company_name As String, ByVal ls_address1 As String, ByVal ls_address2 As String, ByVal ls_city As String, ByVal ls_zip As String, ByVal ls_state As String, ByVal ls_country As String)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim address1 As String
            Dim address2 As String
            Try
                Dim ls_Add As String = ls_address1
                ' Example: "12 Main St" + CRLF + "Suite 4" gives address1 "12 Main St" and
                ' address2 "Suite 4", because the remainder starts at the CR and TrimStart strips
                ' the CR and LF characters.
                If ls_Add.Contains(vbCr) Then
                    address1 = ls_Add.Substring(0, ls_Add.IndexOf(vbCr))
                    address2 = ls_Add.Substring(ls_Add.IndexOf(vbCr)).TrimStart(vbCrLf.ToCharArray)
                Else
                    address1 = ls_address1
                    address2 = ls_address2
                End If
            Catch ex As Exception
                address1 = ls_address1
                address2 = ls_address2
            End Try


            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "update address  set salutation=?,first_name=?,middle_initial=?,last_name=?,company_name=?,address1=?,address2=?,city=?,zip=?,state=?,country=? where address_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_salutation, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_first_name, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_middle_initial, 5)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_last_name, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_company_name, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(address1, 54)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(address2, 54)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_city, 28)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_zip, 15)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_state, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_country, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_address_id
                .ExecuteNonQuery()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Returns the integer address_id of the contact's address with tab_number 1, -1 when there is
    ''' none, and 0 (Nothing as Integer) when the connection does not open.
    ''' </summary>
    Public Shared Function gf_GetContactAddressID(ByVal li_contactID As Long) As Integer
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select top(1) address_id from address where  tab_number=1 and contact_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_contactID
            End With
            Dim obj As Object = _Cmd.ExecuteScalar()
            If obj IsNot Nothing AndAlso Not String.IsNullOrEmpty(obj.ToString) Then
                Return CInt(obj)
            Else
                Return -1
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the first communication_id of a type for a contact, -1 when there is none, and 0
    ''' when the connection does not open.
    ''' </summary>
    Public Shared Function gf_GetCommunicationID(ByVal li_contactID As Long, ByVal ls_communicationtype As Integer) As Integer
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select top(1) communication_id from communications where   contact_id=? and communication_type_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_contactID
                .Parameters.Add(New OleDb.OleDbParameter).Value = ls_communicationtype
            End With
            Dim obj As Object = _Cmd.ExecuteScalar()
            If obj IsNot Nothing AndAlso Not String.IsNullOrEmpty(obj.ToString) Then
                Return CInt(obj)
            Else
                Return -1
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Inserts one communication row for an address: resolves the type from the image id, computes
    ''' the next sort order for the address, splits off a numeric extension, then inserts. An empty
    ''' description returns before any database work.
    ''' </summary>
    Public Shared Sub gf_CreateCommunication(ByVal li_communication_id As Guid, ByVal ls_description As String, ByVal li_contactid As Guid, ByVal li_olclinet_id As Integer, ByVal imageid As Integer, ByVal li_address_id As Guid, ByVal li_system_type_id As Short, li_sort_order As Integer)
        If String.IsNullOrEmpty(ls_description) Then
            Exit Sub
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            Dim communicationtypeid As Guid
            Dim sortid As Integer
            With _Cmd
                ' The type is found by item_image, with the integer concatenated into the SQL;
                ' when no row or a non-GUID value comes back, communicationtypeid stays
                ' Guid.Empty.
                .CommandText = "select top(1) communication_type_id from pref_communication_types where item_image=" & imageid

                Dim obj As Object = .ExecuteScalar()
                If obj IsNot Nothing Then
                    Guid.TryParse(obj.ToString, communicationtypeid)
                End If
            End With

            With _Cmd
                ' Next sort order for the address: 1 when it has no communications, otherwise the
                ' maximum plus one, e.g. 4 after 1, 2 and 3.
                .CommandText = "select top(1) case when max(sort_order) is null then 1 else max(sort_order)+1 end  from communications where address_id='" + li_address_id.ToString + "'"
                Dim obj As Object = .ExecuteScalar()
                If obj IsNot Nothing Then
                    Integer.TryParse(CStr(obj), sortid)
                End If
            End With
            With _Cmd
                .CommandText = "insert into  communications(communication_id,description,extension,contact_id,ol_client_id,Communication_type_id,address_id,system_type_id,sort_order" _
              & ")  values(?,?,?,?,?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            ' A number after the last "x" is the phone extension: "555-0100 x12" keeps "x12" apart.
            Dim li_x As Integer = ls_description.LastIndexOf("x")
            If li_x > -1 AndAlso Not IsNumeric(ls_description.Substring(li_x + 1)) Then li_x = -1
            With _Cmd
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_communication_id
                ' With an extension, description keeps the text before the "x", trailing space
                ' included (e.g. "555-0100 "), cut to 49 characters, and extension gets the "x12"
                ' part cut to 9.
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(If(li_x > -1, ls_description.Substring(0, li_x), ls_description), 49)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(If(li_x > -1, ls_description.Substring(li_x), ""), 9)
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_contactid
                .Parameters.Add(New OleDb.OleDbParameter).Value = clsAOGeneral.GlobalOlClientID
                .Parameters.Add(New OleDb.OleDbParameter).Value = communicationtypeid
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_address_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_system_type_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = sortid
                .ExecuteNonQuery()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Inserts one contact_checkbox row with is_selected fixed at 0 and ol_client_id taken from
    ''' GlobalOlClientID.
    ''' </summary>
    Public Shared Sub gf_CreateContactCheckBox(ByVal ls_contact_check_box_id As Guid, ByVal ls_contaci_id As Guid, ByVal lb_is_visible As Integer, ByVal li_sort_order As Integer, ByVal li_olclient_id As Integer, ByVal ls_vl_values_id As Guid)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "insert into contact_checkbox(contact_check_box_id,contact_id,is_visible,sort_order,ol_client_id,vl_values_id,is_selected) values(?,?,?,?,?,?,0)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            With _Cmd
                .Parameters.Add(New OleDb.OleDbParameter).Value = ls_contact_check_box_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = ls_contaci_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = lb_is_visible

                .Parameters.Add(New OleDb.OleDbParameter).Value = li_sort_order
                .Parameters.Add(New OleDb.OleDbParameter).Value = clsAOGeneral.GlobalOlClientID
                .Parameters.Add(New OleDb.OleDbParameter).Value = ls_vl_values_id

                .ExecuteNonQuery()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Sets one communication's description by GUID, cut to 49 characters.
    ''' </summary>
    Public Shared Sub gf_UpdateCommunication(ByVal li_communication_id As Guid, ByVal ls_description As String)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "update  communications set description=? where communication_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            With _Cmd
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_description, 49)

                .Parameters.Add(New OleDb.OleDbParameter).Value = li_communication_id

                .ExecuteNonQuery()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Sets the description of every communication of one type on one address and returns the
    ''' affected row count; an empty description returns 0 with no database call.
    ''' </summary>
    Public Shared Function gf_UpdateCommunication(ByVal ls_description As String, ByVal li_communicatin_type_id As Integer, li_address_id As Integer) As Integer
        If String.IsNullOrEmpty(ls_description) Then
            Return 0
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "update  communications set description=? where communication_type_id=? and address_id=?  "
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            With _Cmd
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_description)
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_communicatin_type_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_address_id

                Return .ExecuteNonQuery()
            End With
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Sets one communication's description by integer id and returns the affected count; empty
    ''' text returns 0 without touching the database.
    ''' </summary>
    Public Shared Function gf_UpdateCommunication(ByVal ls_description As String, ByVal li_Communication_id As Integer) As Integer
        If String.IsNullOrEmpty(ls_description) Then
            Return 0
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "update  communications set description=? where communication_id=?  "
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With

            With _Cmd
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_description)
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_Communication_id

                Return .ExecuteNonQuery()
            End With
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Looks up a communication type id by description and returns it plus one: a stored 7 gives 8,
    ''' and no match (Nothing, converted to 0) gives 1.
    ''' </summary>
    Public Shared Function gf_GetCommunicationTypeID(ByVal ls_typename As String) As Long
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = ls_communicationTypeIDSQL
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDbParameter).Value = ls_typename
            End With
            Dim ls_id As Long = _Cmd.ExecuteScalar
            Return ls_id + 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns every row of pref_communication_types.
    ''' </summary>
    Public Shared Function gf_GetCommunicationType() As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand

            With _Cmd
                .CommandText = "select * from pref_communication_types"
                .CommandType = CommandType.Text
                .Transaction = Nothing
            End With
            Dim d_Adap As OleDbDataAdapter = New OleDbDataAdapter(_Cmd)
            Dim d_table As DataTable = New DataTable("Archi_CommunicationTypes")
            d_Adap.Fill(d_table)
            Return d_table
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Deletes every event of a recurrence. Call gf_DeleteEventAttendees and gf_DeletuserSyncRecord
    ''' first: both find the events through event_Recurrence_id, so after this call they would match
    ''' nothing. Empty input becomes "0".
    ''' </summary>
    Public Shared Function gf_DeleteEvents(ByVal event_Recurrence_id As String) As Integer
        If String.IsNullOrEmpty(event_Recurrence_id) Then
            event_Recurrence_id = "0"
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "delete from event where event_Recurrence_id  =?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = event_Recurrence_id
            End With
            Return _Cmd.ExecuteNonQuery()
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Deletes the attendees of every event in the recurrence, found through a subquery on event,
    ''' so it must run while those events still exist.
    ''' </summary>
    Public Shared Function gf_DeleteEventAttendees(ByVal event_Recurrence_id As String) As Integer
        If String.IsNullOrEmpty(event_Recurrence_id) Then
            event_Recurrence_id = "0"
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "delete from  event_attendee where event_id  in (select event_id from event where  event_Recurrence_id= ?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = event_Recurrence_id
            End With
            Return _Cmd.ExecuteNonQuery()
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Deletes the document referenced by the email's document_id only when that document has
    ''' is_attachment = 1; empty input becomes "0".
    ''' </summary>
    Public Shared Function gf_DeleteDocument(ByVal emailid As String) As Integer
        If String.IsNullOrEmpty(emailid) Then
            emailid = "0"
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "delete from   document where is_attachment=1 and document_id in (select  document_id from email where email_id=? )"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = emailid
            End With
            Return _Cmd.ExecuteNonQuery()
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Deletes every email_attachment row of one email and returns the count.
    ''' </summary>
    Public Shared Function gf_DeleteEmailAttachment(ByVal emailid As String) As Integer
        If String.IsNullOrEmpty(emailid) Then
            emailid = "0"
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "delete from   email_attachment where  email_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = emailid
            End With
            Return _Cmd.ExecuteNonQuery()
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Deletes the user_sync_event rows of every event in the recurrence; like
    ''' gf_DeleteEventAttendees, it needs those events to still exist.
    ''' </summary>
    Public Shared Function gf_DeletuserSyncRecord(ByVal event_Recurrence_id As String) As Integer
        If String.IsNullOrEmpty(event_Recurrence_id) Then
            event_Recurrence_id = "0"
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "delete from   user_sync_event where event_id in (select event_id from event where  event_Recurrence_id=? )"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = event_Recurrence_id
            End With
            Return _Cmd.ExecuteNonQuery()
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Inserts an event with an explicit event_id. It resolves project_id from the project number
    ''' and the event type name from its id, picks one of four INSERT texts (task or not, recurring
    ''' or not), then adds parameters in the exact placeholder order of that text.
    ''' </summary>
    Public Shared Sub gf_CreateNewEvent(ByVal clc_project_number As String, ByVal clc_project_name As String, ByVal li_event_id As Long, ByVal ls_name As String, ByVal ls_desc As String, ByVal li_event_type As Guid, ByVal ld_eventdate As DateTime, ByVal ld_startdate As DateTime, ByVal ld_enddate As DateTime, ByVal ld_create_date As DateTime, ByVal li_createdbyid As Guid, Optional ByVal ls_assigned_user As String = "", Optional ByVal ls_event_status As Boolean = False, Optional ByVal lb_alldayevent As Boolean = False, Optional ByVal istask As Boolean = False, Optional isDefaultuse As Boolean = False, Optional isreccurringevent As Boolean = False, Optional recid As String = "", Optional li_duration As Integer = 0)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            Dim event_type_name As String
            Dim projectid As Guid = Guid.Empty
            If Not String.IsNullOrEmpty(clc_project_number) Then
                With _Cmd
                    .CommandText = "select top(1) project_id from project where project_number=?"
                    ' The lookup parameter is cleared afterwards so it is not bound into the
                    ' INSERT, whose first placeholder must receive duration or event_id.
                    .Parameters.Add(New OleDb.OleDbParameter).Value = clc_project_number

                    Dim obj As Object = .ExecuteScalar()
                    If obj IsNot Nothing Then
                        Guid.TryParse(obj.ToString, projectid)
                    End If
                    .Parameters.Clear()
                End With
            End If

            With _Cmd
                ' This lookup has no parameter, so nothing needs clearing; event_type_name stays
                ' Nothing for an unknown type, and lf_GetFieldValue later turns that into a
                ' String.
                .CommandText = "SELECT top(1) name FROM event_type where event_type_id='" + li_event_type.ToString + "'"
                Dim obj As Object = .ExecuteScalar()
                If obj IsNot Nothing Then
                    event_type_name = obj.ToString()
                End If
            End With

            With _Cmd
                If istask Then
                    If isreccurringevent Then
                        ' Recurring texts add flag_repeating_event = 1 and a placeholder for
                        ' event_recurrence_id, task texts add clc_eventstatus, and non-task texts
                        ' start with duration.
                        .CommandText = "insert into event(event_id,description,name,event_type_id,start_time,end_time,start_datetime,end_datetime,create_date,event_date,ol_client_id,clc_assigned_contact,created_by_id,clc_eventstatus,flag_progress_done,flag_all_day_event,clc_flag_outlook,flag_repeating_event, event_recurrence_id,modify_date,clc_project_number,clc_project_name,clc_project_name_full,project_id,event_type) " _
                                    & "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,1,?,?,?,?,?,?,?)"
                    Else
                        .CommandText = "insert into event(event_id,description,name,event_type_id,start_time,end_time,start_datetime,end_datetime,create_date,event_date,ol_client_id,clc_assigned_contact,created_by_id,clc_eventstatus,flag_progress_done,flag_all_day_event,clc_flag_outlook,modify_date,clc_project_number,clc_project_name,clc_project_name_full,project_id,event_type) " _
                                   & "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,?,?,?,?,?,?)"
                    End If
                Else
                    Dim durationinhours As Single = 0
                    If isreccurringevent Then
                        .CommandText = "insert into event(duration,event_id,description,name,event_type_id,start_time,end_time,start_datetime,end_datetime,create_date,event_date,ol_client_id,clc_assigned_contact,created_by_id,flag_progress_done,flag_all_day_event,clc_flag_outlook,flag_repeating_event, event_recurrence_id,modify_date,clc_project_number,clc_project_name,clc_project_name_full,project_id,event_type) " _
                                      & "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,1,?,?,?,?,?,?,?)"
                    Else
                        .CommandText = "insert into event(duration,event_id,description,name,event_type_id,start_time,end_time,start_datetime,end_datetime,create_date,event_date,ol_client_id,clc_assigned_contact,created_by_id,flag_progress_done,flag_all_day_event,clc_flag_outlook,modify_date,clc_project_number,clc_project_name,clc_project_name_full,project_id,event_type) " _
                              & "values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1,?,?,?,?,?,?)"
                    End If

                    ' Duration in hours: 24 for all-day events, otherwise minutes divided by 60,
                    ' e.g. 90 gives 1.5; '/' is floating division.
                    If lb_alldayevent Then
                        durationinhours = 24
                    Else
                        If li_duration = 0 Then
                            durationinhours = 0
                        Else
                            durationinhours = li_duration / 60
                        End If
                    End If
                    ' Duration is added before every other value because it is the first column of
                    ' the non-task INSERT texts.
                    .Parameters.Add(New OleDb.OleDbParameter).Value = durationinhours
                End If
                .CommandType = CommandType.Text
                ' Wrapping the INSERT in SET IDENTITY_INSERT ON and OFF lets SQL Server accept an
                ' explicit value for the table's identity column, here the event_id bound next.
                .CommandText = " SET IDENTITY_INSERT event ON " + Environment.NewLine + .CommandText + Environment.NewLine + " SET IDENTITY_INSERT event OFF "
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_event_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_desc, 900)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_name, 95)
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_event_type

                With _Cmd.Parameters.Add(New OleDb.OleDbParameter)
                    ' lf_GetDate replaces the 1/1/4501 literal date: for tasks with the end date
                    ' when that parses to a different date, otherwise with now; ld_enddate is
                    ' passed where a String is expected and converted implicitly.
                    .Value = lf_GetDate(ld_startdate, ld_enddate, istask).TimeOfDay
                End With

                With _Cmd.Parameters.Add(New OleDb.OleDbParameter)
                    ' end_time uses the end date, which is also passed as its own fallback.
                    .Value = lf_GetDate(ld_enddate, ld_enddate, istask).TimeOfDay
                End With

                With _Cmd.Parameters.Add(New OleDb.OleDbParameter)
                    .Value = lf_GetDate(ld_startdate, ld_enddate, istask)
                End With


                ' All-day events store the start as end_datetime too.
                If lb_alldayevent Then
                    With _Cmd.Parameters.Add(New OleDb.OleDbParameter)
                        .Value = lf_GetDate(ld_startdate, ld_enddate, istask)
                    End With
                Else
                    With _Cmd.Parameters.Add(New OleDb.OleDbParameter)
                        .Value = lf_GetDate(ld_enddate, ld_enddate, istask)
                    End With
                End If


                ' create_date and event_date both receive the resolved start date.
                With _Cmd.Parameters.Add(New OleDb.OleDbParameter)
                    .Value = lf_GetDate(ld_startdate, ld_enddate, istask)
                End With
                With _Cmd.Parameters.Add(New OleDb.OleDbParameter)
                    .Value = lf_GetDate(ld_startdate, ld_enddate, istask)
                End With


                .Parameters.Add(New OleDb.OleDbParameter).Value = clsAOGeneral.GlobalOlClientID

                ' Assigned user: empty gives "<None>", a comma list with more than one entry (e.g.
                ' "Ann,Bob") gives "<Multiple>", and a single name is stored unless isDefaultuse
                ' forces "<None>".
                If String.IsNullOrEmpty(ls_assigned_user) Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = "<None>"
                ElseIf ls_assigned_user.Split(","c).Length > 1 Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = "<Multiple>"
                Else
                    If isDefaultuse Then
                        .Parameters.Add(New OleDb.OleDbParameter).Value = "<None>"
                    Else
                        .Parameters.Add(New OleDb.OleDbParameter).Value = ls_assigned_user
                    End If
                End If

                .Parameters.Add(New OleDb.OleDbParameter).Value = li_createdbyid

                ' clc_eventstatus appears only in the task texts, so its parameter is added only
                ' for tasks, keeping later positions aligned.
                If istask Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = If(ls_event_status, "Done", "Pending")
                End If
                .Parameters.Add(New OleDb.OleDbParameter).Value = If(ls_event_status, 1, 0)
                .Parameters.Add(New OleDb.OleDbParameter).Value = If(lb_alldayevent, 1, 0)
                If isreccurringevent Then
                    ' Guid.Parse throws if recid is not GUID text, so recurring events need a
                    ' valid recurrence id.
                    .Parameters.Add(New OleDb.OleDbParameter).Value = Guid.Parse(recid)
                End If

                ' modify_date is the current time, not an argument.
                .Parameters.Add(New OleDb.OleDbParameter).Value = DateTime.Now
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(clc_project_number, 48)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(clc_project_name, 48)
                ' clc_project_name_full is "number:name" cut to 148 characters, e.g. "P12:Office",
                ' and NULL when there is no project number.
                If String.IsNullOrEmpty(clc_project_number) Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(clc_project_number + ":" + clc_project_name, 148)
                End If

                ' project_id receives the GUID's text form; it keeps its initial value when no
                ' project matched.
                .Parameters.Add(New OleDb.OleDbParameter).Value = projectid.ToString
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(event_type_name, 28)
                .ExecuteNonQuery()
            End With
        End If
    End Sub
    Public Shared Sub gf_CreateReccurrenceEntry(ByVal modify_date As DateTime, ByVal event_recurrence_id As Guid, ByVal pattern As String, ByVal patrntype As Integer, ByVal frequency As Integer, ByVal days_of_week As String, ByVal start_datetime As DateTime, ByVal stop_datetime As DateTime, ByVal range_type As Integer, ByVal number_of_occurrences As Integer, ByVal occurrence_end_by As DateTime, ByVal qualifier As Integer, Optional daysofmonth As Integer = 32, Optional monthofyear As Integer = 13)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                ' Fourteen positional values, with event_recurrence_id first and modify_date last.
                .CommandText = "insert into event_recurrence(event_recurrence_id,pattern,pattern_type,frequency,days_of_week,start_datetime,stop_datetime,range_type,number_of_occurrences,occurrence_end_by,qualifier,dayofmonth,monthofyear,modify_date)values(?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = event_recurrence_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = pattern
                .Parameters.Add(New OleDb.OleDbParameter).Value = patrntype
                .Parameters.Add(New OleDb.OleDbParameter).Value = frequency
                .Parameters.Add(New OleDb.OleDbParameter).Value = clsAOGeneral.lf_ConvertToString(days_of_week)
                .Parameters.Add(New OleDb.OleDbParameter).Value = start_datetime
                .Parameters.Add(New OleDb.OleDbParameter).Value = stop_datetime
                .Parameters.Add(New OleDb.OleDbParameter).Value = range_type
                .Parameters.Add(New OleDb.OleDbParameter).Value = number_of_occurrences
                .Parameters.Add(New OleDb.OleDbParameter).Value = occurrence_end_by
                .Parameters.Add(New OleDb.OleDbParameter).Value = qualifier
                ' Day of month 0 to 31 is stored and anything else, including the default 32,
                ' becomes NULL; month 0 to 12 is stored minus one (3 becomes 2) and the default 13
                ' becomes NULL.
                If daysofmonth < 32 AndAlso daysofmonth >= 0 Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = daysofmonth
                Else
                    .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value
                End If
                If monthofyear < 13 AndAlso monthofyear >= 0 Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = monthofyear - 1
                Else
                    .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value

                End If

                .Parameters.Add(New OleDb.OleDbParameter).Value = modify_date

            End With
            _Cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Rewrites every pattern column of one recurrence, using the same day and month rules as
    ''' gf_CreateReccurrenceEntry; the id is bound last, for the WHERE clause.
    ''' </summary>
    Public Shared Function gf_UpdateReccruingMaster(ByVal modify_date As DateTime, ByVal event_recurrence_id As Guid, ByVal pattern As String, ByVal patrntype As Integer, ByVal frequency As Integer, ByVal days_of_week As String, ByVal start_datetime As DateTime, ByVal stop_datetime As DateTime, ByVal range_type As Integer, ByVal number_of_occurrences As Integer, ByVal occurrence_end_by As DateTime, ByVal qualifier As Integer, Optional daysofmonth As Integer = 32, Optional monthofyear As Integer = 13)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "update event_recurrence set " _
                & "pattern=?,pattern_type=?,frequency=?,days_of_week=?,start_datetime=?," _
                & "stop_datetime=?,range_type=?,number_of_occurrences=?,occurrence_end_by=?,qualifier=?," _
                & "dayofmonth=?,monthofyear=?,modify_date=? where event_recurrence_ID=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = pattern
                .Parameters.Add(New OleDb.OleDbParameter).Value = patrntype
                .Parameters.Add(New OleDb.OleDbParameter).Value = frequency
                .Parameters.Add(New OleDb.OleDbParameter).Value = clsAOGeneral.lf_ConvertToString(days_of_week)
                .Parameters.Add(New OleDb.OleDbParameter).Value = start_datetime
                .Parameters.Add(New OleDb.OleDbParameter).Value = stop_datetime
                .Parameters.Add(New OleDb.OleDbParameter).Value = range_type
                .Parameters.Add(New OleDb.OleDbParameter).Value = number_of_occurrences
                .Parameters.Add(New OleDb.OleDbParameter).Value = occurrence_end_by
                .Parameters.Add(New OleDb.OleDbParameter).Value = qualifier
                If daysofmonth < 32 AndAlso daysofmonth >= 0 Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = daysofmonth
                Else
                    .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value
                End If
                If monthofyear < 13 AndAlso monthofyear >= 0 Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = monthofyear - 1
                Else
                    .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value

                End If

                .Parameters.Add(New OleDb.OleDbParameter).Value = modify_date
                .Parameters.Add(New OleDb.OleDbParameter).Value = event_recurrence_id

            End With
            _Cmd.ExecuteNonQuery()
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Updates only start_datetime and stop_datetime of one recurrence.
    ''' </summary>
    Public Shared Function gf_UpdateReccruingMasterStartStopDate(ByVal event_recurrence_id As Guid, ByVal start_datetime As DateTime, ByVal stop_datetime As DateTime)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "update event_recurrence set " _
                & "start_datetime=?," _
                & "stop_datetime=? where event_recurrence_ID=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = start_datetime
                .Parameters.Add(New OleDb.OleDbParameter).Value = stop_datetime
                .Parameters.Add(New OleDb.OleDbParameter).Value = event_recurrence_id
            End With
            _Cmd.ExecuteNonQuery()
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Inserts a user_sync_event link with the given flag_for_search and ol_client_id from
    ''' GlobalOlClientID.
    ''' </summary>
    Public Shared Sub gf_CreateUserSyncEventEntry(ByVal user_sync_event_id As Guid, ByVal user_id As Guid, ByVal event_id As Long, ByVal flag_for_search As Long)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "insert into user_sync_event (user_sync_event_id,user_id,event_id,flag_for_search,ol_client_id)values(?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = user_sync_event_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = user_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = event_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = flag_for_search
                .Parameters.Add(New OleDb.OleDbParameter).Value = clsAOGeneral.GlobalOlClientID

            End With
            _Cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Returns the date unchanged unless its text equals the 1/1/4501 literal date; in that case a
    ''' task gets duedatestr parsed when it is a different date, and anything else gets
    ''' DateTime.Now.
    ''' </summary>
    Private Shared Function lf_GetDate(ByVal lo_OutlookDate As DateTime, Optional ByVal duedatestr As String = "", Optional ByVal istask As Boolean = False) As DateTime

        ' Compares text with a DateTime, relying on implicit conversion under the project's type
        ' checking.
        If lo_OutlookDate.ToString() = DateTime.Parse("#1/1/4501#") Then
            Dim duedate As DateTime
            If istask AndAlso DateTime.TryParse(duedatestr, duedate) AndAlso duedate.ToShortDateString <> DateTime.Parse("#1/1/4501#") Then
                Return duedate
            Else
                lo_OutlookDate = DateTime.Now
            End If
        End If

        Return lo_OutlookDate

    End Function
    ''' <summary>
    ''' Updates one event from Outlook: resolves the project, then binds the task or non-task
    ''' UPDATE. Parameter order is tied to the placeholder order of the chosen text, and the
    ''' non-task text also carries a [DURATION] marker that is replaced by a literal below.
    ''' </summary>
    Public Shared Sub gf_UpdateEvent(ByVal li_event_id As Long, ByVal ls_name As String, ByVal ls_desc As String, ByVal ld_eventdate As DateTime, ByVal ld_startdate As DateTime, ByVal ld_enddate As DateTime, ByVal ld_create_date As DateTime, ByVal ls_event_status As String, ByVal modify_date As DateTime, ByVal li_alldayevent As Boolean, li_duration As Integer, Optional ByVal ls_assigned_user As String = "", Optional istask As Boolean = False, Optional projectNumber As String = "", Optional projectName As String = "")
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            Dim projectid As Guid = Guid.Empty
            If Not String.IsNullOrEmpty(projectNumber) Then
                With _Cmd
                    .CommandText = "select top(1) project_id from project where project_number=?"
                    ' The project number is trimmed for the lookup; the parameter is cleared
                    ' afterwards so it does not shift the UPDATE's positions.
                    .Parameters.Add(New OleDb.OleDbParameter).Value = projectNumber.Trim
                    Dim obj As Object = .ExecuteScalar()
                    If obj IsNot Nothing Then
                        Guid.TryParse(obj.ToString, projectid)
                    End If
                    .Parameters.Clear()
                End With
            End If

            With _Cmd
                If istask Then
                    ' For tasks each stored datetime is kept when its date at midnight equals the
                    ' passed value, and replaced otherwise: stored 09:00 on a day with midnight of
                    ' that day passed keeps 09:00, so a date-only Outlook value does not erase a
                    ' stored time.
                    .CommandText = "update  event set description=?,name=?, start_datetime=case when DATEADD(D, 0, DATEDIFF(D, 0, start_datetime)) =? then start_datetime else ? end, end_datetime=case when  DATEADD(D, 0, DATEDIFF(D, 0, end_datetime)) =? then end_datetime else ? end, event_date=?,clc_assigned_user=?,clc_eventstatus=?,flag_progress_done=?,flag_all_day_event=?,clc_project_number=?,clc_project_name=?,project_id=?,clc_project_name_full=?,modify_date=? where event_id=?"
                Else
                    .CommandText = "update  event set description=?,name=?,start_time=?,end_time=?,start_datetime=?,end_datetime=?,event_date=?,clc_assigned_user=?,flag_progress_done=?,flag_all_day_event=? , [DURATION] clc_project_number=?,clc_project_name=?,project_id=?,clc_project_name_full=?, modify_date=? where event_id=?"
                End If


                .CommandType = CommandType.Text
                .Transaction = Nothing

                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_desc, 999)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_name, 99)
                ' All-day events get end set equal to start before binding.
                If li_alldayevent Then
                    If ld_enddate <> ld_startdate Then
                        ld_enddate = ld_startdate
                    End If

                End If
                If Not istask Then
                    ' start_time and end_time receive formatted time-of-day strings, while
                    ' start_datetime and end_datetime receive the full values.
                    .Parameters.Add(New OleDb.OleDbParameter).Value = ld_startdate.TimeOfDay.ToString("t")

                    .Parameters.Add(New OleDb.OleDbParameter).Value = ld_enddate.TimeOfDay.ToString("t")
                    .Parameters.Add(New OleDb.OleDbParameter).Value = ld_startdate
                    .Parameters.Add(New OleDb.OleDbParameter).Value = ld_enddate
                Else
                    ' Tasks never store the all-day flag, and each date is added twice to feed the
                    ' two placeholders of its CASE expression.
                    li_alldayevent = False
                    .Parameters.Add(New OleDb.OleDbParameter).Value = ld_startdate

                    .Parameters.Add(New OleDb.OleDbParameter).Value = ld_startdate
                    .Parameters.Add(New OleDb.OleDbParameter).Value = ld_enddate
                    .Parameters.Add(New OleDb.OleDbParameter).Value = ld_enddate
                End If

                ' event_date receives the start value.
                .Parameters.Add(New OleDb.OleDbParameter).Value = ld_startdate


                If String.IsNullOrEmpty(ls_assigned_user) Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = "<None>"
                Else
                    .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ls_assigned_user)
                End If
                If istask Then
                    ' ls_event_status is a String converted implicitly to Boolean, so it must hold
                    ' text such as "True", "False" or a number.
                    .Parameters.Add(New OleDb.OleDbParameter).Value = If(ls_event_status, "Done", "pending")
                End If
                .Parameters.Add(New OleDb.OleDbParameter).Value = If(ls_event_status, 1, 0)

                .Parameters.Add(New OleDb.OleDbParameter).Value = If(li_alldayevent, 1, 0) ' allday event flag
                ' [DURATION] becomes "duration=24," for all-day, "duration=0," with no minutes,
                ' and otherwise minutes/60, e.g. 45 gives "duration=0.75,"; being literal text it
                ' adds no parameter, and the task text has no marker, so Replace changes nothing
                ' there.
                If li_alldayevent Then
                    .CommandText = .CommandText.Replace("[DURATION]", "duration=24,")
                Else
                    If li_duration = 0 Then
                        .CommandText = .CommandText.Replace("[DURATION]", "duration=0,")
                    Else
                        .CommandText = .CommandText.Replace("[DURATION]", "duration=" + (li_duration / 60).ToString() + ",")
                    End If

                End If

                ' Without a project number, all four project columns, project_id included, are set
                ' to NULL.
                If String.IsNullOrEmpty(projectNumber) Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value
                    .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value
                    .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value
                    .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value
                Else
                    ' A limit of 0 means no truncation.
                    .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(projectNumber, 0)
                    .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(projectName, 0)
                    If projectid <> Guid.Empty Then
                        .Parameters.Add(New OleDb.OleDbParameter).Value = projectid
                    Else
                        .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value
                    End If

                    .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(projectNumber + ":" + projectName, 0)
                End If

                .Parameters.Add(New OleDb.OleDbParameter).Value = modify_date

                .Parameters.Add(New OleDb.OleDbParameter).Value = li_event_id


            End With
            _Cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Counts the attendee rows of the event for the contact that owns the first communications row
    ''' with this text; Convert.ToInt32 of Nothing gives 0.
    ''' </summary>
    Public Shared Function gf_UpdateEventAttendee(ByVal li_event_id As Long, ByVal address As String) As Integer
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select count(contact_id) from  event_attendee where event_id=? and contact_id=(select  top(1)contact_id from communications where description=?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_event_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(address)
            End With
            Return Convert.ToInt32(_Cmd.ExecuteScalar())
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Adds an attendee unless ls_clc_user or li_contact_id is empty or the contact already
    ''' attends; the default "Null" for ls_clc_user is non-empty text, so omitting that argument
    ''' does not cause an exit.
    ''' </summary>
    Public Shared Sub gf_CreaterNewEventAttendee(ByVal li_event_attendee_id As Guid, ByVal li_event_id As Long, Optional ByVal li_user_id As String = "", Optional ByVal li_contact_id As String = "", Optional ByVal ls_clc_user As String = "Null", Optional isUser As Boolean = False)
        Try
            Dim contactName As String
            If String.IsNullOrEmpty(ls_clc_user) Then
                Exit Sub
            End If
            If String.IsNullOrEmpty(li_contact_id) Then
                Exit Sub
            End If
            If clsAOGeneral.gf_OpenElriTecConnection Then
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    ' The event id is concatenated into the text; the contact id is the only
                    ' parameter.
                    .CommandText = "select count(*) from  event_attendee  where event_id=" + li_event_id.ToString + " And contact_id=?"
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                    .Parameters.Add(New OleDb.OleDbParameter).Value = li_contact_id
                End With
                If _Cmd.ExecuteScalar().ToString <> "0" Then
                    Exit Sub
                End If

                With _Cmd
                    ' The contact_id parameter from the duplicate check is still attached and
                    ' binds to this query's single '?', so no new parameter is added here.
                    .CommandText = "select top(1)clc_contact_name_display from contact  where contact_id=?"

                    Dim obj As Object = .ExecuteScalar()
                    If obj IsNot Nothing Then
                        contactName = obj.ToString
                    End If
                End With
                With _Cmd
                    .CommandText = "insert into event_attendee(event_attendee_id,event_id,contact_id,clc_user_name" _
                                & ",ol_client_id,user_id) values(?,?,?,?,?,?)"
                    .Transaction = Nothing
                    .CommandType = CommandType.Text
                    ' Cleared now because the insert has six placeholders of its own.
                    .Parameters.Clear()
                    .Parameters.Add(New OleDb.OleDbParameter).Value = li_event_attendee_id
                    .Parameters.Add(New OleDb.OleDbParameter).Value = li_event_id
                    .Parameters.Add(New OleDb.OleDbParameter).Value = li_contact_id
                    ' A missing display name is stored as NULL, and user_id is filled only when
                    ' isUser is True.
                    If String.IsNullOrEmpty(contactName) Then
                        .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value
                    Else
                        .Parameters.Add(New OleDb.OleDbParameter).Value = contactName
                    End If

                    .Parameters.Add(New OleDb.OleDbParameter).Value = clsAOGeneral.GlobalOlClientID
                    If isUser Then
                        .Parameters.Add(New OleDb.OleDbParameter).Value = li_user_id
                    Else
                        .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value
                    End If

                End With

                _Cmd.ExecuteNonQuery()
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Inserts one email_attachment row with twelve positional values; the file path and name texts
    ''' are not truncated.
    ''' </summary>
    Public Shared Sub gf_CreateEmailAttachment(ByVal email_attachment_id As Guid, ByVal email_id As Guid, ByVal filepath As String, ByVal created_date As DateTime, ByVal created_by_id As Guid, ByVal modified_by_id As Guid, ByVal modify_date As DateTime, ByVal ol_client_id As Integer, ByVal document_id As Guid, ByVal filename_original As String, ByVal filename_encoded As String, ByVal filename_used As String)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "insert into email_attachment(email_attachment_id,email_id,filepath,create_date,created_by_id,modified_by_id,modify_date,ol_client_id,document_id,filename_original,filename_encoded,filename_used)values(?,?,?,?,?,?,?,?,?,?,?,?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDb.OleDbParameter).Value = email_attachment_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = email_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(filepath)
                .Parameters.Add(New OleDb.OleDbParameter).Value = created_date
                .Parameters.Add(New OleDb.OleDbParameter).Value = created_by_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = modified_by_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = modify_date
                .Parameters.Add(New OleDb.OleDbParameter).Value = ol_client_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = document_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(filename_original)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(filename_encoded)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(filename_used)
            End With
            _Cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Returns the contact_id whose contact_name equals the text; a failed connection returns
    ''' Nothing, which for Guid is Guid.Empty, and New Guid throws when the value is not GUID text.
    ''' </summary>
    Public Shared Function gf_GetContactIDByName(ByVal ls_clc_user As String) As Guid
        If String.IsNullOrEmpty(ls_clc_user) Then
            Return Guid.Empty
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select contact_id from contact where contact_name=?"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDb.OleDbParameter).Value = ls_clc_user
            End With
            Dim obj As Object = _Cmd.ExecuteScalar()
            If obj Is Nothing Then
                Return Guid.Empty
            Else
                Return New Guid(obj.ToString)
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Get contcat ID by email address 
    ''' </summary>
    ''' <param name="emailaddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetContactIDByEmail(ByVal emailaddress As String) As Guid
        ' Any failure, including Guid.Parse on non-GUID text, is caught and yields Guid.Empty.
        If String.IsNullOrEmpty(emailaddress) Then
            Return Guid.Empty
        End If
        Try
            If clsAOGeneral.gf_OpenElriTecConnection Then
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    .CommandText = "select  top(1) contact_id from communications where description=?"
                    .Transaction = Nothing
                    .CommandType = CommandType.Text
                    .Parameters.Add(New OleDb.OleDbParameter).Value = emailaddress
                End With
                Dim obj As Object = _Cmd.ExecuteScalar()
                Return If(obj Is Nothing OrElse obj Is DBNull.Value, Guid.Empty, Guid.Parse(obj.ToString()))
            Else
                Return Guid.Empty
            End If
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function
    ''' <summary>
    ''' Returns the display name of the contact that owns the first matching communication; an empty
    ''' address returns "0", the Integer converted to String.
    ''' </summary>
    Public Shared Function gf_GetContactNameByEmail(ByVal emailaddress As String) As String
        If String.IsNullOrEmpty(emailaddress) Then
            Return 0
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select clc_contact_name_display from contact where contact_id=( select  top(1) contact_id  from communications where description=?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDb.OleDbParameter).Value = emailaddress
            End With

            ' Appending an empty string turns a missing row (Nothing) into empty text before the
            ' conversion.
            Return Convert.ToString(_Cmd.ExecuteScalar() & "")

        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Reads doc_storage_path_win from preferences; a NULL value comes back as String.Empty.
    ''' </summary>
    Public Shared Function gf_GetDocLocation() As String
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select doc_storage_path_win from preferences"
                .Transaction = Nothing
                .CommandType = CommandType.Text
            End With
            Dim obj As Object = _Cmd.ExecuteScalar()
            Return If(String.IsNullOrEmpty(obj.ToString()), String.Empty, obj.ToString())
        Else
            Return Nothing
        End If
    End Function
    Public Shared Function gf_GetContactIDsByEamilid(ByVal emailid As Guid) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand

            With _Cmd
                ' Returns contact_id and is_default_contact (as text) for every document_contact
                ' link of the email's document.
                .CommandText = "select contact_id,convert(varchar,is_default_contact) as is_default_contact  from document_contact where document_id=(select top(1) document_id from email where email_id=?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDb.OleDbParameter).Value = emailid
            End With
            Dim dt_archi As New OleDbDataAdapter(_Cmd)
            Dim ContactIDs As New DataTable("ElriTec Project Detail")
            dt_archi.Fill(ContactIDs)
            Return ContactIDs
        Else
            Return Nothing
        End If
    End Function
    Public Shared Function gf_GetProjectNumberByEamilid(ByVal emailid As Guid) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                ' Returns the project rows linked to the email's document through
                ' document_project.
                .CommandText = "select p.* from project p inner join document_project dp on dp.project_id=p.project_id where dp.document_id=(select top(1) document_id from email where email_id=?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDb.OleDbParameter).Value = emailid
            End With
            Dim dt_archi As New OleDbDataAdapter(_Cmd)
            Dim ProjectDetail As New DataTable("ElriTec Project Detail")
            dt_archi.Fill(ProjectDetail)
            Return ProjectDetail
        Else
            Return Nothing
        End If
    End Function
    Public Shared Function gf_GetContactByEmailID(ByVal emailaddresslist As String) As DataTable
        If String.IsNullOrEmpty(emailaddresslist) Then
            Return New DataTable
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select cm.contact_id,c.clc_contact_name_display,cm.description from communications cm inner join contact c  on cm.contact_id=c.contact_id where cm.description in ( " + lf_AddInListParameters(_Cmd, emailaddresslist) + " )"


                .Transaction = Nothing
                .CommandType = CommandType.Text

            End With
            Dim dt_archi As New OleDbDataAdapter(_Cmd)
            Dim ArchiContactdetail As New DataTable("Archi_ContactDetial")

            dt_archi.Fill(ArchiContactdetail)
            Return ArchiContactdetail

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the user's clc_user_name, or empty text when there is no row or the value is NULL.
    ''' </summary>
    Public Shared Function gf_GetUserNameByID(ByVal user_id As Guid) As String
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "(select u.clc_user_name from [user_table] u where u.user_id=?)"
                .Transaction = Nothing
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDb.OleDbParameter).Value = user_id

            End With
            Dim obj As Object = (_Cmd.ExecuteScalar())
            If obj Is Nothing Then
                Return String.Empty
            ElseIf obj Is DBNull.Value Then
                Return String.Empty
            Else
                Return CType(obj, String)
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns the user's contact_id; a NULL or non-GUID value makes CType throw, and the Catch
    ''' returns Guid.Empty.
    ''' </summary>
    Public Shared Function gf_GetContactIDByUserID(ByVal user_id As Guid) As Guid
        Try
            If clsAOGeneral.gf_OpenElriTecConnection Then
                Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
                With _Cmd
                    .CommandText = "(select u.contact_id from [user_table] u where u.user_id=?)"
                    .Transaction = Nothing
                    .CommandType = CommandType.Text
                    .Parameters.Add(New OleDb.OleDbParameter).Value = user_id

                End With
                Dim obj As Object = (_Cmd.ExecuteScalar())
                If obj Is Nothing Then
                    Return Guid.Empty
                Else
                    Return CType(obj, Guid)
                End If
            Else
                Return Guid.Empty
            End If
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of one contact.
    ''' </summary>
    Public Shared Function gf_getContactByID(ByVal li_contact_id As Guid) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select * from contact where contact_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_contact_id

            End With
            Dim dt_archi_contact As New OleDbDataAdapter(_Cmd)
            Dim ContactSinglerecord As New DataTable("Archi_SingleContact")
            dt_archi_contact.Fill(ContactSinglerecord)
            Return ContactSinglerecord
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns one event joined with its project columns; the outer join keeps events that have no
    ''' project.
    ''' </summary>
    Public Shared Function gf_GetEventDetailByID(ByVal li_event_id As Integer) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "SELECT * FROM event e left outer join project p on e.project_id = p.project_id where event_id=?"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_event_id

            End With
            Dim dt_archi_Event As New OleDbDataAdapter(_Cmd)
            Dim ArchiSingleEventdetil As New DataTable("Archi_EventDetail")
            dt_archi_Event.Fill(ArchiSingleEventdetil)
            Return ArchiSingleEventdetil
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns every column of one email.
    ''' </summary>
    Public Shared Function gf_GetEmeilDetail(ByVal li_emailid As Guid) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select * from email where email_id=?"
                .CommandType = CommandType.Text
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_emailid
            End With


            Dim dt_archi_email As New OleDbDataAdapter(_Cmd)
            Dim ArchiSingleEmaildetil As New DataTable("Archi_Email")
            dt_archi_email.Fill(ArchiSingleEmaildetil)
            Return ArchiSingleEmaildetil
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Get all contact asscoiate with Email 
    ''' </summary>
    ''' <param name="li_mailID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetContactsDeailByEmailid(ByVal li_mailID As Guid, Optional isdefaultcotact As Boolean = True) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                ' By default only contacts flagged is_default_contact = 1 on the email's document
                ' are returned; False returns every linked contact.
                If isdefaultcotact Then
                    .CommandText = "select c.* from contact c inner join document_contact dc on c.contact_id=dc.contact_id  inner join email e on e.document_id=dc.document_id where dc.is_default_contact=1 and e.email_id=?"
                Else
                    .CommandText = "select c.* from contact c inner join document_contact dc on c.contact_id=dc.contact_id  inner join email e on e.document_id=dc.document_id where  e.email_id=?"
                End If

                .CommandType = CommandType.Text
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_mailID
            End With

            Dim dt_archi As New OleDbDataAdapter(_Cmd)
            Dim dtt_contactdetail As New DataTable

            dt_archi.Fill(dtt_contactdetail)
            Return dtt_contactdetail
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns clc_project_name_full of the first project linked to the email's document, or empty
    ''' text when there is none.
    ''' </summary>
    Public Shared Function gf_GetProjectFullName(ByVal li_mailID As Guid) As String
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select p.clc_project_name_full from project  p inner join document_project dp on p.project_id=dp.project_id inner join email e on e.document_id=dp.document_id where e.email_id=?"

                .CommandType = CommandType.Text
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_mailID
            End With
            Dim obj As Object = _Cmd.ExecuteScalar()
            If obj Is Nothing Then
                Return String.Empty
            Else
                Return If(String.IsNullOrEmpty(obj.ToString()), String.Empty, obj.ToString())
            End If


        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the deleted-item records of one Outlook type for the user: each row's
    ''' sync_id_outlook, the item id, and RNo, the number of user_sync rows of that type that still
    ''' carry the same Outlook id.
    ''' </summary>
    Public Shared Function gf_GetSyncedDeletedItem(ByVal s_type As OlItemType, user_id As Guid) As DataTable
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                If s_type = OlItemType.olContactItem Then
                    .CommandText = "select isnull(sync_id_outlook,'') as sync_id_outlook,contact_id  ,(select COUNT(*) from user_sync_contact us where us.sync_id_outlook=sdi.sync_id_outlook) as RNo from sync_deleted_items sdi where user_id='" + user_id.ToString + "' and RTRIM(ltrim(UPPER(item_type)))='CONTACT'"
                ElseIf s_type = OlItemType.olMailItem Then
                    .CommandText = "select isnull(sync_id_outlook,'') as sync_id_outlook,email_id  ,(select COUNT(*) from user_sync_email us where us.sync_id_outlook=sdi.sync_id_outlook) as RNo from sync_deleted_items sdi where user_id='" + user_id.ToString + "' and RTRIM(ltrim(UPPER(item_type)))='EMAIL'"
                ElseIf s_type = OlItemType.olAppointmentItem Then
                    .CommandText = "select isnull(sync_id_outlook,'') as sync_id_outlook,event_id  ,(select COUNT(*) from user_sync_event us where us.sync_id_outlook=sdi.sync_id_outlook) as RNo from sync_deleted_items sdi where user_id='" + user_id.ToString + "' and RTRIM(ltrim(UPPER(item_type)))='EVENT'"


                End If
                ' Appended to each branch so that rows without an Outlook id are left out.
                .CommandText += " And sync_id_outlook is not null"
                .CommandType = CommandType.Text
            End With
            Dim dt_archi As New OleDbDataAdapter(_Cmd)
            Dim SyncItemDetail As New DataTable
            dt_archi.Fill(SyncItemDetail)
            Return SyncItemDetail
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "Private Create APIs"
    ''' <summary>
    ''' Inserts an email row with category fixed to 'ElriTec' and created_by_id set to GlobalUserID;
    ''' project emails use a text with one extra clc_project_name placeholder at the end.
    ''' </summary>
    Public Shared Sub gf_CreateNewEmail(ByVal email_id As Guid, ByVal create_date As DateTime, ByVal document_id As Guid, ByVal email_bcc As String, ByVal email_cc As String, ByVal email_date As DateTime, ByVal email_html_body As String, ByVal email_sent_on As DateTime, ByVal email_status As String, ByVal email_subject As String, ByVal email_text_body As String, ByVal email_to As String, ByVal email_from As String, ByVal receive_date As DateTime, ByVal ol_client_id As Integer, ByVal lo_modify_date As DateTime, ByVal isProjectemail As Boolean, ByVal projectname As String, emailpath As String)
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd

                ' A missing project name becomes empty text, and the name is trimmed before
                ' binding.
                If isProjectemail Then
                    If String.IsNullOrEmpty(projectname) Then
                        projectname = ""
                    End If
                    projectname = projectname.Trim
                    .CommandText = "insert into Email (email_id, create_date, document_id,email_bcc, email_cc," _
                                 & "email_date,email_html_body, email_sent_on,email_status, email_subject, email_text_body," _
                                 & "  email_to,email_from,  receive_date, ol_client_id, category,modify_date,email_path,created_by_id,clc_project_name) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'ElriTec',?,?,?,? )"

                Else
                    .CommandText = "insert into Email (email_id, create_date, document_id,email_bcc, email_cc," _
                                    & "email_date,email_html_body, email_sent_on,email_status, email_subject, email_text_body," _
                                    & "  email_to,email_from,  receive_date, ol_client_id, category,modify_date,email_path,created_by_id) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'ElriTec',?,?,?)"

                End If

                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = email_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = create_date
                .Parameters.Add(New OleDb.OleDbParameter).Value = document_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(email_bcc, 999)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(email_cc, 999)
                .Parameters.Add(New OleDb.OleDbParameter).Value = email_date
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(email_html_body)
                .Parameters.Add(New OleDb.OleDbParameter).Value = email_sent_on
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(email_status)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(email_subject, 199)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(email_text_body)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(email_to, 999)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(email_from, 99)
                .Parameters.Add(New OleDb.OleDbParameter).Value = receive_date
                .Parameters.Add(New OleDb.OleDbParameter).Value = ol_client_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = lo_modify_date
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(emailpath, 299)
                .Parameters.Add(New OleDb.OleDbParameter).Value = GlobalUserID
                ' The project name is bound last, matching its position at the end of the project
                ' INSERT.
                If isProjectemail Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = projectname
                End If
                .ExecuteNonQuery()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Prepares text for a parameter: Nothing or empty input returns DBNull.Value.ToString(), a
    ''' String rather than a database NULL; a positive NoofChar cuts the text to that length
    ''' ("abcdef" with 3 gives "abc"), and 0 leaves it whole.
    ''' </summary>
    Private Shared Function lf_GetFieldValue(ByVal ls_fieldval As String, Optional ByVal NoofChar As Short = 0) As String
        If String.IsNullOrEmpty(ls_fieldval) Then
            Return DBNull.Value.ToString
        End If
        If NoofChar > 0 Then
            Return If(ls_fieldval.Length >= NoofChar, ls_fieldval.Substring(0, NoofChar), ls_fieldval)
        Else
            Return (ls_fieldval)

        End If
    End Function 'lf_GetFieldValue

    Private Shared Function lf_AddInListParameters(ByVal cmd As OleDbCommand, ByVal valueList As String) As String
        Dim values As New List(Of String)
        Dim current As New System.Text.StringBuilder
        Dim inQuote As Boolean = False
        Dim text As String = If(valueList, String.Empty)
        Dim i As Integer = 0
        While i < text.Length
            Dim ch As Char = text(i)
            If ch = "'"c Then
                ' Inside quotes '' is one literal quote; the extra increment skips the second
                ' quote character.
                If inQuote AndAlso i + 1 < text.Length AndAlso text(i + 1) = "'"c Then
                    current.Append(ch)
                    i += 1
                Else
                    inQuote = Not inQuote
                End If
            ElseIf ch = ","c AndAlso Not inQuote Then
                values.Add(current.ToString())
                current.Clear()
            ElseIf inQuote OrElse Not Char.IsWhiteSpace(ch) Then
                current.Append(ch)
            End If
            i += 1
        End While
        ' The last value is always added, so empty input still produces one empty value and one
        ' placeholder.
        values.Add(current.ToString())
        Dim placeholders As New System.Text.StringBuilder
        For Each value As String In values
            If placeholders.Length > 0 Then placeholders.Append(",")
            placeholders.Append("?")
            ' Parameters are appended after any already on cmd, so the placeholders returned must
            ' sit at the matching position in the SQL.
            cmd.Parameters.Add(New OleDbParameter).Value = value
        Next
        Return placeholders.ToString()
    End Function
    ''' <summary>
    ''' Inserts a document row: when a file extension is given, it first looks up the first
    ''' pref_document_type whose ext_pc contains that extension, then binds twenty-three positional
    ''' values.
    ''' </summary>
    Public Shared Sub gf_CreateNewDocument(ByVal document_id As Guid, ByVal create_date As DateTime, ByVal modify_date As DateTime, _
                                           ByVal document_date As DateTime, ByVal description As String, ByVal title As String, _
                                           ByVal ol_client_id As Integer, ByVal li_createdby_id As Guid, ByVal projectnumber As String, _
                                           ByVal projectName As String, ByVal projectNamufull As String, _
                                           ByVal filestructure As String, ByVal projectfolder As String, ByVal isAttachment As Short, _
                                           ByVal parentid As Guid, projectid As Guid, Optional filename As String = "", Optional docpath As String = "", Optional file_ext As String = "")
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            Dim pref_document_type_id As Guid = Guid.Empty
            Dim ext_type As String
            Dim dtaadapt As OleDbDataAdapter
            Dim dttype As DataTable
            If Not String.IsNullOrEmpty(file_ext) Then
                With _Cmd
                    ' LIKE with % on both sides matches the extension anywhere in the column:
                    ' "pdf" searches for "%PDF%".
                    .CommandText = "select top(1) * from pref_document_type where upper( ext_pc) like ?"
                    .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue("%" + file_ext.ToUpper() + "%")
                End With
                dttype = New DataTable
                dtaadapt = New OleDbDataAdapter(_Cmd)
                dtaadapt.Fill(dttype)
                ' Cleared so the lookup parameter is not carried into the INSERT.
                _Cmd.Parameters.Clear()
                If dttype IsNot Nothing AndAlso dttype.Rows.Count > 0 Then
                    ' A failed read or cast leaves ext_type as Nothing and the type id as
                    ' Guid.Empty, which are written below as empty text and NULL.
                    Try
                        ext_type = dttype.Rows(0).Item("ext_type").ToString()
                        pref_document_type_id = CType(dttype.Rows(0).Item("pref_document_type_id"), Guid)

                    Catch ex As Exception

                    End Try
                End If
            End If


            With _Cmd
                .CommandText = "Insert into document(document_id ,create_date, modify_date,document_date,description,title,ol_client_id,pref_document_type_id,record_type,clc_file_type,clc_file_type_id,clc_file_type_icon,clc_file_type_icon_fullsize,clc_file_ext, " _
                            & "document_status,doc_path, is_email,created_by_id,clc_project_number,clc_project_name,clc_project_name_full,file_storage_structure,clc_project_folder,is_attachment,parent_id,clc_project_id ,file_name)" _
                            & "values(?,?,?,?,?,?,?,?,'Document',?,?,'../AO_Images/EMail.jpg','../AO_Images/EMail.jpg',?,'Active',?,?,?,?,?,?,?,?,?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = document_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = create_date
                .Parameters.Add(New OleDb.OleDbParameter).Value = modify_date
                .Parameters.Add(New OleDb.OleDbParameter).Value = document_date
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(description, 950)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(title, 95)
                .Parameters.Add(New OleDb.OleDbParameter).Value = ol_client_id
                ' The type id is written twice, to pref_document_type_id and clc_file_type_id, and
                ' is NULL in both when no type was found.
                If pref_document_type_id = Guid.Empty Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDb.OleDbParameter).Value = pref_document_type_id
                End If

                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(ext_type)
                If pref_document_type_id = Guid.Empty Then
                    .Parameters.Add(New OleDb.OleDbParameter).Value = DBNull.Value
                Else
                    .Parameters.Add(New OleDb.OleDbParameter).Value = pref_document_type_id
                End If
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(file_ext)

                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(docpath)
                ' is_email is NULL for attachments (isAttachment = 1) and 1 otherwise.
                .Parameters.Add(New OleDb.OleDbParameter).Value = If(isAttachment = 1, DBNull.Value, 1)
                .Parameters.Add(New OleDb.OleDbParameter).Value = li_createdby_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(projectnumber)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(projectName)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(projectNamufull)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(filestructure)

                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(projectfolder)
                .Parameters.Add(New OleDb.OleDbParameter).Value = isAttachment

                ' Empty parent and project ids are stored as NULL.
                .Parameters.Add(New OleDb.OleDbParameter).Value = If(parentid = Guid.Empty, DBNull.Value, parentid)
                .Parameters.Add(New OleDb.OleDbParameter).Value = If(projectid = Guid.Empty, DBNull.Value, projectid)
                .Parameters.Add(New OleDb.OleDbParameter).Value = lf_GetFieldValue(filename)

            End With
            _Cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Links a contact to a document only once: an empty contact_id exits at once, and an existing
    ''' link ends the call without inserting.
    ''' </summary>
    Public Shared Sub gf_CreateContactDocument(ByVal document_contact_id As Guid, ByVal document_id As Guid, ByVal contact_id As Guid, ByVal ol_client_id As Integer, Optional ByVal isdefault As Byte = 0)
        If contact_id = Guid.Empty Then
            Exit Sub
        End If
        If clsAOGeneral.gf_OpenElriTecConnection Then
            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "select count(*) from document_contact where contact_id='" + contact_id.ToString + "' and document_id='" + document_id.ToString + "'"
            End With
            Dim obj As Object = _Cmd.ExecuteScalar()
            ' The late-bound comparison treats any non-zero count as an existing link.
            If obj IsNot Nothing AndAlso obj <> 0 Then
                Exit Sub
            End If
            With _Cmd
                ' isdefault is a Byte written into the SQL as a number; the other four values are
                ' parameters.
                .CommandText = "Insert into document_contact(document_contact_id,document_id ,contact_id,ol_client_id,is_default_contact)values(?,?,?,?," + isdefault.ToString() + ")"

                .CommandType = CommandType.Text
                .Transaction = Nothing

                .Parameters.Add(New OleDb.OleDbParameter).Value = document_contact_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = document_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = contact_id

                .Parameters.Add(New OleDb.OleDbParameter).Value = ol_client_id
            End With
            _Cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Links a document to a project under a fresh GUID key; this method does not check for an
    ''' existing link.
    ''' </summary>
    Public Shared Sub gf_CreateProjectDocument(ByVal document_id As Guid, ByVal project_id As Guid, ByVal ol_client_id As Integer)
        If clsAOGeneral.gf_OpenElriTecConnection Then

            Dim _Cmd As OleDbCommand = clsAOGeneral.gf_GetCommand
            With _Cmd
                .CommandText = "insert into document_project(document_project_id,document_id,project_id,ol_client_id) values(?,?,?,?)"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Add(New OleDb.OleDbParameter).Value = Guid.NewGuid
                .Parameters.Add(New OleDb.OleDbParameter).Value = document_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = project_id
                .Parameters.Add(New OleDb.OleDbParameter).Value = ol_client_id
            End With
            _Cmd.ExecuteNonQuery()
        End If

    End Sub
#End Region

End Class
