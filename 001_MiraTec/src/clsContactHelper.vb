Imports Microsoft.Office.Interop
Imports System.Threading
Imports System.Windows.Forms

Public Class clsContactHelper
    Inherits clsAOGeneral

    Private Shared CurrentContactID As Guid = Guid.Empty

    ''' <summary>Opens the Outlook contact linked to an ElriTec contact</summary>
    ''' <param name="contact_id">ElriTec contact guid</param>
    ''' <remarks></remarks>
    Public Shared Sub gf_ViewContactDetail(ByVal contact_id As Guid)
        Try
            go_ContactItem = CType(lf_GetOutlookItemID(contact_id, Outlook.OlItemType.olContactItem, False, ""), Outlook.ContactItem)
            If Not go_ContactItem Is Nothing Then
                lf_HookContactItem(go_ContactItem, lf_GetAOContact(clsElriTecHelper.gf_getContactByID(contact_id).Rows(0)))
                ' Display(True) opens the contact modally, so this call blocks until the user
                ' closes it; edits saved meanwhile are written back to ElriTec.
                go_ContactItem.Display(True)
            Else
                MessageBox.Show("Info! This contact has not yet been added to outlook." + vbCrLf _
                                + " Please  make sure the contact is added to outlook before attempting to view the contact",
                              CType(gs_MessageBoxTitle, String), MessageBoxButtons.OKCancel, MessageBoxIcon.Warning,
                              MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)
            End If
        Catch ex As System.Runtime.InteropServices.COMException
            ' This COM error code gets the same "not yet added" message as a lookup that
            ' returns Nothing. Any other COM error is raised through the error event instead.
            If ex.ErrorCode = -2147221233 Then
                MessageBox.Show("Info! This contact has not yet been added to outlook." + vbCrLf _
                                + " Please  make sure the contact is added to outlook before attempting to view the contact",
                           CType(gs_MessageBoxTitle, String), MessageBoxButtons.OKCancel, MessageBoxIcon.Warning,
                           MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False)
            Else
                ' Errors are reported through the error event and are not rethrown to the
                ' caller.
                OnAOOutlookErrorEvnt.Invoke("gf_TransferOrViewContact", New AOOutlookErrArgs(ex.ToString))
            End If
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_TransferOrViewContact", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

    ''' <summary>
    ''' Syncs the user's ElriTec contacts with the archive contacts folder. The ElriTec contacts that
    ''' changed since the last sync, changed in Outlook or are not in Outlook yet are merged into
    ''' their Outlook items (one-way, ElriTec's values win). With TwoWaySync, the Outlook contacts not
    ''' linked yet become ElriTec contacts. The deletions recorded in ElriTec are carried out first; the last sync date moves last.
    ''' </summary>
    Public Shared Sub gf_SyncContacts(ByVal TwoWaySync As Boolean)
        gb_TwoWaySync = TwoWaySync
        Try
            ' Contacts deleted in ElriTec go first, so that two-way sync does not take them back in.
            gf_DeleteSyncDeletedItem(Outlook.OlItemType.olContactItem)
            Dim ldt_lastsync As DateTime = gf_GetLastSyncDate(Outlook.OlItemType.olContactItem)
            Dim ldt_synced As DataTable = clsElriTecHelper.gf_GetSyncedRecords("user_sync_contact", GlobalUserID)
            ' Id lists go into the SQL text quoted and comma-separated: 'id1','id2'.
            Dim lf_IDList = Function(ids As IEnumerable(Of String)) String.Join(",", ids.Select(Function(s) "'" & s.Replace("'", "''") & "'"))
            Dim ls_AOContactIDs As String = lf_IDList(From r As DataRow In ldt_synced.Rows Select id = r("contact_id").ToString)
            Dim ls_modifiedIDs() As String = Nothing
            Dim ls_archiIDs() As String = Nothing
            Dim li_total, li_new As Long
            Dim lo_newcontacts As List(Of Outlook.ContactItem) = Nothing
            clsOutlookHelper.gf_OutlookContactParameters(ls_modifiedIDs, li_total, li_new, ls_AOContactIDs, lo_newcontacts, ls_archiIDs, ldt_lastsync)
            Dim lo_linkedIDs As List(Of String) = clsOutlookHelper.gf_GetSynedIDlist(Outlook.OlItemType.olContactItem)
            Dim lo_items As List(Of Object) = (From o In gf_GetArchiFolder(Outlook.OlItemType.olContactItem).Items Select o).ToList
            ' ElriTec to Outlook: an item already linked is merged as an update.
            Dim ldt_contacts As DataTable = clsElriTecHelper.gf_GetContacts(GlobalUserID, ldt_lastsync, lf_IDList(ls_archiIDs), lf_IDList(ls_modifiedIDs))
            Dim li_pos As Integer = 0
            For Each lo_row As DataRow In ldt_contacts.Rows
                li_pos += 1
                AOOutlookSyncInPrograss.Invoke("Syncing contacts to Outlook", ldt_contacts.Rows.Count, li_pos)
                Dim lo_AOContact As Contact = lf_GetAOContact(lo_row)
                Dim ls_oid As String = (From r As DataRow In ldt_synced.Rows Where r("contact_id").ToString = lo_AOContact.contact_id.ToString
                                        Select id = r("sync_id_outlook").ToString).FirstOrDefault
                lf_SetOutlookContact(lo_AOContact, ls_oid, lo_items, lo_linkedIDs.Contains(ls_oid))
            Next
            ' Outlook to ElriTec: the new contacts, checked again as the pass above may have linked some.
            If TwoWaySync Then
                Dim ldt_tabs As DataTable = clsElriTecHelper.gf_GetContactPrefrenceValues("ADDRESSTYPE")
                lo_newcontacts = lf_GetNewOutlookContactList(lo_newcontacts, ls_AOContactIDs)
                li_pos = 0
                For Each lo_new As Outlook.ContactItem In lo_newcontacts
                    li_pos += 1
                    AOOutlookSyncInPrograss.Invoke("Syncing contacts from Outlook", lo_newcontacts.Count, li_pos)
                    Dim lo_AOContact As Contact = lf_InitilizeAOContact(lo_new, New Contact, ldt_tabs)
                    lo_AOContact.MyState = BoState.BoNew
                    lo_AOContact.save()
                    clsElriTecHelper.gf_CreateUserContact(Guid.NewGuid, GlobalUserID, lo_AOContact.contact_id, GlobalOlClientID)
                    lf_LinkContact(lo_new, lo_AOContact.contact_id)
                Next
            End If
            ' Taken after the pass, so the items saved by it do not count as changed next time.
            gf_SetLastSyncDate(Outlook.OlItemType.olContactItem, DateTime.Now)
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_SyncContacts", New AOOutlookErrArgs(ex.ToString))
        End Try
        gb_TwoWaySync = True
    End Sub

    ''' <summary>
    ''' Adds an ElriTec contact to the archive contacts folder (or merges it into its linked item),
    ''' links it and opens it, so that the user can edit it; edits saved there go back to ElriTec.
    ''' </summary>
    Public Shared Sub gf_CreateOutlookContact(ByVal contact_id As Guid, ByVal lo_operation As Enm_Operation)
        Try
            Dim lo_AOContact As Contact = lf_GetAOContact(clsElriTecHelper.gf_getContactByID(contact_id).Rows(0))
            Dim lo_contact As Outlook.ContactItem = lf_SetOutlookContact(lo_AOContact, clsElriTecHelper.gf_GetOutlookEntryID(contact_id, "user_sync_contact"), New List(Of Object), False)
            lf_HookContactItem(lo_contact, lo_AOContact)
            lo_contact.Display(True)
        Catch ex As Exception
            OnAOOutlookErrorEvnt.Invoke("gf_CreateOutlookContact", New AOOutlookErrArgs(ex.ToString))
        End Try
    End Sub

    ''' <summary>An ElriTec contact filled from its contact row.</summary>
    Private Shared Function lf_GetAOContact(ByVal lo_row As DataRow) As Contact
        Dim lo_AOContact As New Contact
        gf_FillObjectProperties(lo_AOContact, lo_row)
        Return lo_AOContact
    End Function

    ''' <summary>
    ''' Merges an ElriTec contact into its Outlook item (lsoid) or a new one, then links and saves
    ''' the item. Where Outlook's side wins, the ElriTec contact and its addresses are saved too.
    ''' Returns Nothing, with nothing saved, for a contact that has no sync address.
    ''' </summary>
    Private Shared Function lf_SetOutlookContact(ByRef AOContact As Contact, ByVal lsoid As String, ByRef lo_OutlookContacts As List(Of Object), ByVal isupdate As Boolean) As Outlook.ContactItem
        Dim lo_contact As Outlook.ContactItem = lf_GetMergeContact(AOContact, lsoid, lo_OutlookContacts, isupdate)
        If lo_contact Is Nothing OrElse go_RecordPr = Enm_RecordPeriority.None Then Return lo_contact
        If go_RecordPr = Enm_RecordPeriority.Outlook Then
            AOContact.MyState = BoState.Dirty
            AOContact.save()
        End If
        lf_LinkContact(lo_contact, AOContact.contact_id)
        Return lo_contact
    End Function

    ''' <summary>
    ''' Tags the Outlook contact with its OUTLOOKID (kept if it has one) and the ElriTec contact id,
    ''' saves it and records the link for the user.
    ''' </summary>
    Private Shared Sub lf_LinkContact(ByVal lo_contact As Outlook.ContactItem, ByVal contact_id As Guid)
        Dim ls_oid As String = lf_GetOutlookID(lo_contact, contact_id.ToString, True)
        lf_SetObjectProperties(lo_contact, "OUTLOOKID", ls_oid)
        lf_SetObjectProperties(lo_contact, "ArchiID", contact_id.ToString)
        lf_SetObjectProperties(lo_contact, "Type", "OLD")
        lf_SetObjectProperties(lo_contact, "ArchiOS", "SAVE")
        lo_contact.Save()
        clsElriTecHelper.gf_CreateorUpdatUserSyncEntry(GlobalUserID, contact_id, GlobalOlClientID, ls_oid, "user_sync_contact")
    End Sub

    ''' <summary>
    ''' Makes the contact the current item and hooks its Write and Close events to lf_ItemSaved and
    ''' lf_ItemClose, so that edits saved in the inspector are written back to AOContact in ElriTec.
    ''' </summary>
    Private Shared Sub lf_HookContactItem(ByVal lo_contact As Outlook.ContactItem, ByVal AOContact As Contact)
        go_ItemType = Outlook.OlItemType.olContactItem
        go_ContactItem = lo_contact
        go_AOContact = AOContact
        ' Close is also a method of the item, so the events are reached through the event interface.
        AddHandler CType(lo_contact, Outlook.ItemEvents_10_Event).Write, AddressOf lf_ItemSaved
        AddHandler CType(lo_contact, Outlook.ItemEvents_10_Event).Close, AddressOf lf_ItemClose
    End Sub

    ''' <summary>
    ''' Return contacts which are not synced
    ''' </summary>
    ''' <param name="lo_contactlist"></param>
    ''' <param name="ls_AOContactIDs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function lf_GetNewOutlookContactList(ByVal lo_contactlist As List(Of Outlook.ContactItem), ByVal ls_AOContactIDs As String) As List(Of Outlook.ContactItem)
        ' A contact is kept as not synced when it has no "Type" property, or when its ArchiID
        ' is not found inside ls_AOContactIDs. That test is a substring search on one string,
        ' not a list lookup.
        Return lo_contactlist.Where(Function(lo_contact) Not (Not lo_contact.UserProperties("Type") Is Nothing AndAlso ls_AOContactIDs.Contains(lo_contact.UserProperties("ArchiID").Value.ToString))).Select(Function(lo_contact) lo_contact).ToList
    End Function


    ''' <summary>
    ''' Return Outlook Tasks which are not synced
    ''' </summary>
    ''' <param name="lo_tasklist"></param>
    ''' <param name="ls_AOEventID"></param>
    ''' <returns>List(Of Outlook.TaskItem)</returns>
    ''' <remarks></remarks>
    Friend Shared Function lf_GetNewOutlookATaskList(ByVal lo_tasklist As List(Of Outlook.TaskItem), ByVal ls_AOEventIDs As String) As List(Of Outlook.TaskItem)
        ' Tasks are filtered by the same rule as contacts: no "Type" property, or an ArchiID
        ' not found inside ls_AOEventIDs.
        Return lo_tasklist.Where(Function(lo_task) Not (Not lo_task.UserProperties("Type") Is Nothing AndAlso ls_AOEventIDs.Contains(lo_task.UserProperties("ArchiID").Value.ToString))).Select(Function(lo_task) lo_task).ToList
    End Function


    Private Shared Function lf_GetMergeContact(ByRef AOContact As Contact, lsoid As String, ByRef lo_OutlookContacts As List(Of Object), isupdate As Boolean) As Outlook.ContactItem
        Dim lo_ocontact As Outlook.ContactItem = Nothing
        If Not String.IsNullOrEmpty(lsoid) Then
            For Each cnt As Object In lo_OutlookContacts
                ' The list holds Object, so these user properties are read late-bound. An
                ' entry whose cast to ContactItem fails is skipped and the scan goes on.
                If cnt.UserProperties("OUTLOOKID") IsNot Nothing AndAlso cnt.UserProperties("OUTLOOKID").Value.ToString = lsoid Then
                    Try
                        lo_ocontact = CType(cnt, Outlook.ContactItem)
                        Exit For
                    Catch ex As Exception

                    End Try
                End If
            Next
            ' If the cached list has no item with this OUTLOOKID, Outlook itself is searched
            ' by that user property before a new item is created.
            If lo_ocontact Is Nothing Then
                lo_ocontact = CType(clsOutlookHelper.gf_GetOutlookItemByUserProperitID(Outlook.OlItemType.olContactItem, lsoid), Outlook.ContactItem)
            End If
        End If
        ' With no linked item, a new contact is added to the Archi folder and tagged Type=OLD
        ' and ArchiOS=SAVE. Priority is forced to ElriTec so that AO values fill the empty
        ' item.
        If lo_ocontact Is Nothing Then
            go_RecordPr = Enm_RecordPeriority.ElriTec
            lo_ocontact = CType(gf_GetArchiFolder(Outlook.OlItemType.olContactItem).Items.Add(Outlook.OlItemType.olContactItem), Outlook.ContactItem)
            lf_SetObjectProperties(lo_ocontact, "Type", "OLD")
            lf_SetObjectProperties(lo_ocontact, "ArchiOS", "SAVE")
        Else
            go_RecordPr = lf_GetApplicationRecordPriority(AOContact.modify_date, lo_ocontact.LastModificationTime)
            If Not gb_TwoWaySync AndAlso go_RecordPr = Enm_RecordPeriority.Outlook Then go_RecordPr = Enm_RecordPeriority.ElriTec
            ' None returns the linked item as it is, with no merge and no change to AOContact.
            If go_RecordPr = Enm_RecordPeriority.None Then
                Return lo_ocontact
            ElseIf go_RecordPr = Enm_RecordPeriority.Outlook Then
                AOContact.modify_date = lo_ocontact.LastModificationTime
            End If
        End If
        Return gf_InitilizeContactBasic(lo_ocontact, AOContact, go_RecordPr, isupdate)

    End Function

    ''' <summary>Merges Contact details into a  contact object</summary>
    ''' <param name="lo_contact">Outlook ContactItem Object</param>
    ''' <param name="AOContact">Reference to ElriTec Contact</param>
    ''' <remarks>Populates simple contact details</remarks>
    Public Shared Function gf_InitilizeContactBasic(ByRef lo_contact As Outlook.ContactItem, ByRef AOContact As Contact, lo_RecordPriority As Enm_RecordPeriority, Optional ByVal isupdate As Boolean = False) As Outlook.ContactItem
        With lo_contact
            ' Each field is merged by record priority, and the winning value is then copied
            ' back into AOContact below. Both records end up holding the same text.
            .Suffix = lf_GetMergeVale(AOContact.name_suffix, .Suffix, lo_RecordPriority)
            .Profession = lf_GetMergeVale(AOContact.contact_type, .Profession, lo_RecordPriority)
            .JobTitle = lf_GetMergeVale(AOContact.job_title, .JobTitle, lo_RecordPriority)
            .Body = lf_GetMergeVale(AOContact.misc_comments, .Body, lo_RecordPriority)
            .FirstName = lf_GetMergeVale(AOContact.first_name, .FirstName, lo_RecordPriority)
            .LastName = lf_GetMergeVale(AOContact.last_name, .LastName, lo_RecordPriority)
            AOContact.first_name = .FirstName
            AOContact.last_name = .LastName
            AOContact.name_suffix = .Suffix
            AOContact.contact_type = .Profession
            AOContact.job_title = .JobTitle
            AOContact.misc_comments = .Body
        End With
        Dim loAddr As DataTable
        loAddr = clsElriTecHelper.gf_GetContactSyncAddress(AOContact.contact_id)
        ' With no sync address rows for the contact this returns Nothing, after the basic
        ' fields above have already been merged into both records.
        If Not (Not loAddr Is Nothing AndAlso loAddr.Rows.Count <> 0) Then Return Nothing
        ' Addresses are read from the database only when none are attached yet. An address
        ' list that is already filled is used as it is.
        If AOContact.Addresses.Count = 0 Then
            For Each cEntry As DataRow In loAddr.Rows
                Dim lo_address As New Address
                gf_FillObjectProperties(lo_address, cEntry)
                AOContact.Addresses.Add(lo_address)
            Next
        End If
        ' Every address is merged into the same Outlook Business fields. With several
        ' addresses, each later one is merged against the values the earlier ones left there.
        For Each loAddress As Address In AOContact.Addresses
            gf_InitilizeOutlookContactBusinessAddress(lo_contact, loAddress, lo_RecordPriority, isupdate)
            loAddress.MyState = BoState.Dirty
        Next
        Return lo_contact
    End Function

    Private Shared Function lf_InitilizeAOContact(ByRef lo_contact As Outlook.ContactItem, ByRef AOContact As Contact, addressTab As DataTable) As Contact
        Dim loAddress As Address
        With lo_contact
            AOContact.first_name = .FirstName
            AOContact.last_name = .LastName
            ' The display name is taken from Outlook's last-first form.
            AOContact.clc_contact_name_display = .LastFirstSpaceOnly
            AOContact.middle_initial = .MiddleName
            AOContact.salutation = .Title
            AOContact.name_suffix = .Suffix
            AOContact.company_name = .CompanyName
            AOContact.contact_type = .Profession
            AOContact.job_title = .JobTitle
            AOContact.misc_comments = .Body
            ' Creation and modification times come from the Outlook item, so later priority
            ' checks compare against Outlook's clock.
            AOContact.create_date = .CreationTime
            AOContact.modify_date = .LastModificationTime
            AOContact.user_id = GlobalUserID
        End With
        ' Tab names come from the "description" column of rows 0, 1 and 2 of addressTab.
        ' Missing rows fall back to Business, Home and Other. For example, with two rows the
        ' third tab is named "Other". Tab numbers are always 1, 2 and 3.
        Dim ls_tabName As String = "Business"
        If Not addressTab Is Nothing AndAlso addressTab.Rows.Count > 0 Then
            ls_tabName = addressTab.Rows(0)("description").ToString
        End If
        loAddress = lf_GetAOBusinessAddress(lo_contact, AOContact.contact_id)
        ' This replaces the fixed "Business" name that lf_GetAOBusinessAddress sets.
        loAddress.tab_name = ls_tabName
        loAddress.tab_number = 1
        AOContact.Addresses.Add(loAddress)
        If Not addressTab Is Nothing AndAlso addressTab.Rows.Count >= 2 Then
            ls_tabName = addressTab.Rows(1)("description").ToString
        Else
            ls_tabName = "Home"
        End If
        loAddress = lf_GetAOHomeAddress(lo_contact, AOContact.contact_id)
        loAddress.tab_name = ls_tabName
        loAddress.tab_number = 2
        AOContact.Addresses.Add(loAddress)
        If Not addressTab Is Nothing AndAlso addressTab.Rows.Count >= 3 Then
            ls_tabName = addressTab.Rows(2)("description").ToString
        Else
            ls_tabName = "Other"
        End If
        loAddress = lf_GetAOOtherAddress(lo_contact, AOContact.contact_id)
        loAddress.tab_name = ls_tabName
        loAddress.tab_number = 3
        AOContact.Addresses.Add(loAddress)
        Return AOContact
    End Function

    ''' <summary>
    ''' Merges an ElriTec address and its communication details into the Outlook contact
    ''' </summary>
    ''' <param name="_contact">Outlook Contact Item</param>
    ''' <param name="_addr">ElriTec address</param>
    ''' <remarks></remarks>
    Protected Shared Sub gf_InitilizeOutlookContactBusinessAddress(ByRef _contact As Outlook.ContactItem, _addr As Address, lo_RecordPriority As Enm_RecordPeriority, Optional ByVal isupdate As Boolean = False)

        With _contact

            ' Assume that any changes here need to be reflected back to AO
            .FirstName = lf_GetMergeVale(_addr.first_name, .FirstName, lo_RecordPriority)
            .LastName = lf_GetMergeVale(_addr.last_name, .LastName, lo_RecordPriority)
            .MiddleName = lf_GetMergeVale(_addr.middle_initial, .MiddleName, lo_RecordPriority)
            .Title = lf_GetMergeVale(_addr.salutation, .Title, lo_RecordPriority)
            .CompanyName = lf_GetMergeVale(_addr.company_name, .CompanyName, lo_RecordPriority)
            _addr.first_name = .FirstName
            _addr.last_name = .LastName
            _addr.middle_initial = .MiddleName
            _addr.salutation = .Title
            _addr.company_name = .CompanyName
            Dim addrLine1, addrLine2 As String
            Dim strAddr As String
            Try
                If lo_RecordPriority = Enm_RecordPeriority.ElriTec Then
                    addrLine1 = _addr.address1
                    addrLine2 = _addr.address2.ToString
                ElseIf lo_RecordPriority = Enm_RecordPeriority.Outlook Then
                    strAddr = .BusinessAddressStreet
                    If Not strAddr Is Nothing Then
                        If strAddr.Contains(vbCr) Then
                            addrLine1 = strAddr.Substring(0, strAddr.IndexOf(vbCr))
                            addrLine2 = strAddr.Substring(strAddr.IndexOf(vbCr)).TrimStart(vbCrLf.ToCharArray)
                        Else
                            addrLine1 = .BusinessAddressStreet
                            addrLine2 = String.Empty
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            ' The two AO address lines are joined with a CR LF line break into one Outlook street
            ' value, which the split above takes apart again.
            Dim adress = _addr.address1 & vbCrLf & _addr.address2
            .BusinessAddressStreet = lf_GetMergeVale(adress, .BusinessAddressStreet, lo_RecordPriority)
            .BusinessAddressCity = lf_GetMergeVale(_addr.city, .BusinessAddressCity, lo_RecordPriority)
            .BusinessAddressCountry = lf_GetMergeVale(_addr.country, .BusinessAddressCountry, lo_RecordPriority)
            .BusinessAddressPostalCode = lf_GetMergeVale(_addr.zip, .BusinessAddressPostalCode, lo_RecordPriority)
            .BusinessAddressState = lf_GetMergeVale(_addr.state, .BusinessAddressState, lo_RecordPriority)
            ' The lines chosen by priority above are written back to the address.
            _addr.address1 = addrLine1
            _addr.address2 = addrLine2
            _addr.city = .BusinessAddressCity
            _addr.country = .BusinessAddressCountry
            _addr.zip = .BusinessAddressPostalCode
            _addr.state = .BusinessAddressState
            ' Communications are loaded from the database only when the address has none. When
            ' loaded, each one is marked Dirty.
            If _addr.Communication.Count = 0 Then
                Dim loComm As DataTable = clsElriTecHelper.gf_GetCommunicationDetailByAddress(_addr.address_id)
                For Each crow In loComm.Rows
                    Dim commDetail As New Communication
                    gf_FillObjectProperties(commDetail, crow)
                    commDetail.MyState = BoState.Dirty
                    _addr.Communication.Add(commDetail)
                Next
            End If


            ' Each counter tracks how many items of its kind have been seen. The first three
            ' e-mails go to Email1, Email2 and Email3, and later ones are left unmapped. The
            ' first two home phones go to Home and Home2, and later ones are ignored.
            Dim HomePhoneCount As Int32 = 1
            Dim EmailCount As Byte = 1
            ' Every communication is flagged Dirty, even when its ItemImage matches no Case
            ' below and nothing is merged.
            For Each Communication As Communication In _addr.Communication
                Communication.MyState = BoState.Dirty
                Select Case Communication.ItemImage
                    ' Codes 6 and 7 both merge into the one Mobile field.
                    Case 6 To 7 ' Mobile Phone
                        ' If we have multiple numbers we only take the mobie number, this means there can be loss of data, workaround for not having a home number option
                        .MobileTelephoneNumber = lf_GetMergeVale(Communication.description, .MobileTelephoneNumber, lo_RecordPriority)
                        Communication.description = .MobileTelephoneNumber
                        Exit Select
                    Case gCommunicationType.eMail ' eMail address
                        If EmailCount = 1 Then
                            .Email1Address = lf_GetMergeVale(Communication.description, .Email1Address, lo_RecordPriority)
                            Communication.description = .Email1Address
                        ElseIf EmailCount = 2 Then
                            .Email2Address = lf_GetMergeVale(Communication.description, .Email2Address, lo_RecordPriority)
                            Communication.description = .Email2Address
                        ElseIf EmailCount = 3 Then
                            .Email3Address = lf_GetMergeVale(Communication.description, .Email3Address, lo_RecordPriority)
                            Communication.description = .Email3Address
                        End If
                        EmailCount += 1
                        Exit Select
                    Case gCommunicationType.Fax ' Business Fax Number
                        .BusinessFaxNumber = lf_GetMergeVale(Communication.description, .BusinessFaxNumber, lo_RecordPriority)
                        Communication.description = .BusinessFaxNumber
                        Exit Select
                    Case gCommunicationType.HomePhone ' Home Phone Number
                        If HomePhoneCount = 1 Then
                            .HomeTelephoneNumber = lf_GetMergeVale(Communication.description, .HomeTelephoneNumber, lo_RecordPriority)
                            Communication.description = .HomeTelephoneNumber
                        ElseIf HomePhoneCount = 2 Then
                            .Home2TelephoneNumber = lf_GetMergeVale(Communication.description, .Home2TelephoneNumber, lo_RecordPriority)
                            Communication.description = .Home2TelephoneNumber
                        End If
                        HomePhoneCount += 1
                        Exit Select
                    Case gCommunicationType.Pager ' Pager
                        .PagerNumber = lf_GetMergeVale(Communication.description, .PagerNumber, lo_RecordPriority)
                        Communication.description = .PagerNumber
                        Exit Select
                    Case gCommunicationType.Phone ' Company Main Telephone Number 
                        .CompanyMainTelephoneNumber = lf_GetMergeVale(Communication.description, .CompanyMainTelephoneNumber, lo_RecordPriority)
                        Communication.description = .CompanyMainTelephoneNumber
                        Exit Select
                    Case gCommunicationType.WebPage ' web page
                        .BusinessHomePage = lf_GetMergeVale(Communication.description, .BusinessHomePage, lo_RecordPriority)
                        Communication.description = .BusinessHomePage
                        Exit Select
                    Case gCommunicationType.BusinessPhone ' Business Phone Number
                        .BusinessTelephoneNumber = lf_GetMergeVale(Communication.description, .BusinessTelephoneNumber, lo_RecordPriority)
                        Communication.description = .BusinessTelephoneNumber
                        Exit Select
                End Select
            Next
        End With
        'AO contain more  records than outlook
        If isupdate Then
            Try
                Dim commdetails = gf_GetBusinessCommunication(_addr.contact_id, _addr.address_id, _contact)
                ' This holds the description of every communication on the address, not only
                ' e-mails.
                Dim currentDescriptions() As String = (From c As Communication In _addr.Communication Select c.description).ToArray
                Dim newCom = (From ncm In commdetails.Where(Function(ncm) Not currentDescriptions.Contains(ncm.description))
                             Select ncm).ToList
                For Each cNewCom As Communication In newCom
                    If Not String.IsNullOrEmpty(cNewCom.description) Then
                        _addr.Communication.Add(cNewCom)
                    End If
                Next
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns ElriTec Basic address details
    ''' </summary>
    ''' <param name="outlookcontact">outlook contact Item</param>
    ''' <returns>AO Page 1 Addresss</returns>
    ''' <remarks></remarks>
    Protected Shared Function lf_GetAOBusinessAddress(outlookcontact As Outlook.ContactItem, contact_id As System.Guid) As Address
        Dim bsnsAddr As New Address
        Dim addrLine1, addrLine2 As String
        With outlookcontact
            Try
                Dim strAddr As String = .BusinessAddressStreet
                ' A Nothing street throws here. The empty Catch then leaves both address lines
                ' Nothing, and the rest of the address is still filled.
                If strAddr.Contains(vbCr) Then
                    addrLine1 = strAddr.Substring(0, strAddr.IndexOf(vbCr))
                    addrLine2 = strAddr.Substring(strAddr.IndexOf(vbCr)).TrimStart(vbCrLf.ToCharArray)
                Else
                    addrLine1 = .BusinessAddressStreet
                    addrLine2 = String.Empty
                End If
            Catch ex As Exception
            End Try
            bsnsAddr.create_date = outlookcontact.CreationTime
            bsnsAddr.modify_date = outlookcontact.LastModificationTime
            bsnsAddr.first_name = .FirstName
            bsnsAddr.last_name = .LastName
            bsnsAddr.middle_initial = .MiddleName
            bsnsAddr.salutation = .Title
            bsnsAddr.company_name = .CompanyName
            bsnsAddr.tab_name = "Business"
            bsnsAddr.tab_number = 1
            bsnsAddr.address1 = addrLine1
            bsnsAddr.address2 = addrLine2
            bsnsAddr.city = .BusinessAddressCity
            bsnsAddr.country = .BusinessAddressCountry
            bsnsAddr.zip = .BusinessAddressPostalCode
            bsnsAddr.state = .BusinessAddressState
            bsnsAddr.contact_id = contact_id
            ' Only the business address sets sync_flag here.
            bsnsAddr.sync_flag = 1
            ' The business address takes all thirteen Outlook communication fields, including
            ' home and other phones.
            bsnsAddr.Communication = gf_GetBusinessCommunication(contact_id, bsnsAddr.address_id, outlookcontact)
        End With
        Return bsnsAddr
    End Function

    ''' <summary>
    ''' Returns communication details of outlook contact
    ''' </summary>
    ''' <param name="contact_id">ArchiOvvice contact guid</param>
    ''' <param name="address_id">ElriTec Address Guid</param>
    ''' <param name="outlookcontact">Outlook contact</param>
    ''' <returns></returns>
    ''' <remarks>Returns the communication details</remarks>
    Public Shared Function gf_GetBusinessCommunication(contact_id As Guid, address_id As Guid, outlookcontact As Outlook.ContactItem) As List(Of Communication)
        ' The list always has thirteen entries in this fixed order, one per Outlook field,
        ' including blank ones. Callers must filter out empty descriptions themselves.
        Dim lo_b_comm As New List(Of Communication)
        With outlookcontact
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.Mobile, .MobileTelephoneNumber)) 'OutLook Add to Mobile Phone of AO
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.eMail, .Email1Address)) ' Add to Business Eamil of AO
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.eMail, .Email2Address)) ' Add to Home First Eamil of AO
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.eMail, .Email3Address)) ' Add to Home Second Eamil of AO
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.Fax, .BusinessFaxNumber)) ' Add to Business Facsimile of AO
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.Pager, .PagerNumber)) '  Add to Pager of AO
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.BusinessPhone, .BusinessTelephoneNumber)) ' Add to Business Phone of AO
            ' Callback, company main and other phones are all recorded with the Phone type, so
            ' they can only be told apart by their position in this list.
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.Phone, .CallbackTelephoneNumber)) '  Add to Calback Phon Number AO
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.Phone, .CompanyMainTelephoneNumber)) ' Add to Company Phone AO
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.WebPage, .BusinessHomePage)) ' Add to Business Web Page AO
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.HomePhone, .HomeTelephoneNumber)) ' Add to Home PHone AO
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.HomePhone, .Home2TelephoneNumber)) ' Add to Home2 PHone AO
            lo_b_comm.Add(New Communication(contact_id, address_id, gCommunicationType.Phone, .OtherTelephoneNumber)) ' Add to Other Phone Number AO
        End With
        Return lo_b_comm
    End Function

    ''' <summary>
    ''' Returns ElriTec Home  address details
    ''' </summary>
    ''' <param name="outlookcontact">outlook contact Item</param>
    ''' <returns>AO Page 2 Addresss</returns>
    ''' <remarks></remarks>
    Protected Shared Function lf_GetAOHomeAddress(outlookcontact As Outlook.ContactItem, contact_id As System.Guid) As Address
        Dim hmeAddr As New Address
        Dim addrLine1, addrLine2 As String
        With outlookcontact
            Try
                Dim strAddr As String = .HomeAddressStreet
                If strAddr.Contains(vbCr) Then
                    addrLine1 = strAddr.Substring(0, strAddr.IndexOf(vbCr))
                    addrLine2 = strAddr.Substring(strAddr.IndexOf(vbCr)).TrimStart(vbCrLf.ToCharArray)
                Else
                    addrLine1 = .HomeAddressStreet
                    addrLine2 = String.Empty
                End If
            Catch ex As Exception
            End Try
            hmeAddr.first_name = .FirstName
            hmeAddr.last_name = .LastName

            hmeAddr.middle_initial = .MiddleName
            hmeAddr.salutation = .Title
            hmeAddr.company_name = .CompanyName
            hmeAddr.tab_name = "Home"
            hmeAddr.tab_number = 2
            hmeAddr.address1 = addrLine1
            hmeAddr.address2 = addrLine2
            hmeAddr.city = .HomeAddressCity
            hmeAddr.country = .HomeAddressCountry
            hmeAddr.zip = .HomeAddressPostalCode
            hmeAddr.state = .HomeAddressState
            hmeAddr.create_date = outlookcontact.CreationTime
            hmeAddr.modify_date = outlookcontact.LastModificationTime
            hmeAddr.contact_id = contact_id
            ' The home tab gets only home fax, home phone and personal web page. Home phone is
            ' also in the business list, so the same number can be stored on two tabs.
            hmeAddr.Communication.Add(New Communication(contact_id, hmeAddr.address_id, gCommunicationType.Fax, .HomeFaxNumber)) ' Add to HomeFaxNumber of AO
            hmeAddr.Communication.Add(New Communication(contact_id, hmeAddr.address_id, gCommunicationType.Phone, .HomeTelephoneNumber)) ' Add to HomeTelephoneNumber of AO
            hmeAddr.Communication.Add(New Communication(contact_id, hmeAddr.address_id, gCommunicationType.WebPage, .PersonalHomePage)) ' Add to WebPage of AO
        End With
        Return hmeAddr
    End Function
    ''' <summary>
    ''' Returns ElriTec  Other  address details
    ''' </summary>
    ''' <param name="outlookcontact">outlook contact Item</param>
    ''' <returns>AO Page 3 Addresss</returns>
    ''' <remarks></remarks>
    Protected Shared Function lf_GetAOOtherAddress(outlookcontact As Outlook.ContactItem, contact_id As System.Guid) As Address
        Dim othrAddr As New Address
        Dim addrLine1, addrLine2 As String
        With outlookcontact
            Try
                Dim strAddr As String = .OtherAddressStreet
                If strAddr.Contains(vbCr) Then
                    addrLine1 = strAddr.Substring(0, strAddr.IndexOf(vbCr))
                    addrLine2 = strAddr.Substring(strAddr.IndexOf(vbCr)).TrimStart(vbCrLf.ToCharArray)
                Else
                    addrLine1 = .OtherAddressStreet
                    addrLine2 = String.Empty
                End If
            Catch ex As Exception
            End Try
            othrAddr.first_name = .FirstName
            othrAddr.last_name = .LastName
            othrAddr.middle_initial = .MiddleName
            othrAddr.salutation = .Title
            othrAddr.company_name = .CompanyName
            othrAddr.tab_name = "Other"
            othrAddr.tab_number = 3
            othrAddr.address1 = addrLine1
            othrAddr.address2 = addrLine2
            othrAddr.city = .OtherAddressCity
            othrAddr.country = .OtherAddressCountry
            othrAddr.zip = .OtherAddressPostalCode
            othrAddr.state = .OtherAddressState
            othrAddr.contact_id = contact_id
            othrAddr.create_date = outlookcontact.CreationTime
            othrAddr.modify_date = outlookcontact.LastModificationTime
            ' The other tab gets only other fax and other phone.
            othrAddr.Communication.Add(New Communication(contact_id, othrAddr.address_id, gCommunicationType.Fax, .OtherFaxNumber)) ' Add to OtherFaxNumber of AO
            othrAddr.Communication.Add(New Communication(contact_id, othrAddr.address_id, gCommunicationType.Phone, .OtherTelephoneNumber)) ' Add to OtherTelephoneNumber of AO
        End With
        Return othrAddr
    End Function

    ''' <summary>
    ''' Returns ItemID of a Communication Item
    ''' </summary>
    ''' <param name="lt_communicationDetail"></param>
    ''' <param name="lo_CommunicationType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shared Function lf_GetCommunicationItemID(lt_communicationDetail As System.Data.DataTable, lo_CommunicationType As gCommunicationType, Optional li_sortOrder As Integer = 0) As String
        Dim communication_id As String
        ' A positive li_sortOrder selects the nth matching row, counting from 1, after sorting
        ' by column 3. For example, sorted ids 7 and 9 with li_sortOrder 2 give "9". If there
        ' are fewer matching rows, the result stays Nothing.
        If li_sortOrder > 0 Then
            ' Column 1 holds the type name and is compared case-insensitively with the enum
            ' name. Column 2 is the Int32 id.
            Dim lst = (From r In lt_communicationDetail
                        Where (r.Field(Of String)(1).ToUpper = lo_CommunicationType.ToString.ToUpper) _
                        Order By r.Field(Of Int32)(3) Select r)

            Dim sortOrder = 1
            For Each l In lst
                If li_sortOrder = sortOrder Then
                    communication_id = l.Field(Of Int32)(2).ToString
                    Exit For
                Else
                    sortOrder += 1
                End If
            Next
        Else
            ' With no sort order, the first matching id is returned. With no match,
            ' DefaultIfEmpty yields 0, so the result is "0" rather than Nothing.
            communication_id = (From r In lt_communicationDetail
                            Where (r.Field(Of String)(1).ToUpper = lo_CommunicationType.ToString.ToUpper) _
                            Select (r.Field(Of Int32)(2))).DefaultIfEmpty.First
        End If
        Return communication_id
    End Function

End Class
