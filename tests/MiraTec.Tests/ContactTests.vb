Imports Microsoft.Office.Interop.Outlook

''' <summary>
''' CONTACT SYNC, ADD and VIEW through the entries MainModule.Run calls, then the rules they rest on.
''' </summary>
Public Class ContactTests
    Inherits TestBase

    ''' <summary>
    ''' NewContact's contact must reach Outlook with its two address lines joined by CRLF in the
    ''' business street. NewOutlookContact's contact must come into ElriTec with the street split
    ''' back into address1 and address2, and its mobile number and e-mail stored as communications.
    ''' The OUTLOOKID link must be the same on both sides.
    ''' </summary>
    <Fact>
    Public Sub Sync_TwoWay_SendsElriTecContactsAndTakesInNewOutlookContacts()
        Dim lo_id As Guid = NewContact("Bob", "Berg", "bob@berg.ch")
        Dim ls_last As String = NewOutlookContact("Ann")

        clsContactHelper.gf_SyncContacts(True)

        Dim lo_item As ContactItem = LinkedItem(lo_id)
        Assert.Equal({"Bob", "Berg", "1 Main St" & vbCrLf & "Suite 2", "Bern", "079 1", "bob@berg.ch"},
                     {lo_item.FirstName, lo_item.LastName, lo_item.BusinessAddressStreet, lo_item.BusinessAddressCity, lo_item.MobileTelephoneNumber, lo_item.Email1Address})
        ' The contact taken in from Outlook is found by its unique last name among the user's
        ' contacts, with the address of tab 1; Rows(0) throws if the sync took nothing in.
        Dim lo_row As DataRow = Exec("select c.contact_id, c.clc_contact_name_display, a.address1, a.address2, a.city from contact c join user_contact u on u.contact_id = c.contact_id " &
                                     "join address a on a.contact_id = c.contact_id and a.tab_number = 1 where u.user_id = @p0 and c.last_name = @p1", UserID, ls_last).Rows(0)
        ' The display name follows the "last, first" rule checked in
        ' Rules_DisplayName_FollowsTheElriTecFormat.
        Assert.Equal({ls_last & ", Ann", "9 Oak Ave", "Floor 3", "Zug"}, {lo_row(1), lo_row(2), lo_row(3), lo_row(4)})
        Assert.Equal({"076 5|6", "alex@lee.org|2"}, Comms(lo_row(0)))
        Assert.Equal(LinkedItem(lo_row(0)).UserProperties("OUTLOOKID").Value, Exec("select sync_id_outlook from user_sync_contact where user_id = @p0 and contact_id = @p1", UserID, lo_row(0)).Rows(0)(0))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub Sync_Again_CarriesAChangeOrADeletionMadeOnEitherSide()
        Dim lo_changedInElriTec As Guid = NewContact("Cem", "Cay", "cem@cay.ch")
        Dim lo_changedInOutlook As Guid = NewContact("Dan", "Dorn", "dan@dorn.ch")
        Dim lo_deleted As Guid = NewContact("Hal", "Hug", "hal@hug.ch")
        clsContactHelper.gf_SyncContacts(True)
        Restart()
        Exec("update address set city = 'Aarau' where contact_id = @p0", lo_changedInElriTec)
        ' The ElriTec change is dated five minutes ahead, so its modify_date is later than the
        ' linked item's and ElriTec wins, by the rule tested in
        ' Rules_MergePriority_TheLaterModificationWins.
        Exec("update contact set modify_date = @p1 where contact_id = @p0", lo_changedInElriTec, Date.Now.AddMinutes(5))
        ' Saving now makes the Outlook item newer than Dan's modify_date, which NewContact set to
        ' yesterday, so Outlook's side wins for this contact.
        LinkedItem(lo_changedInOutlook).MobileTelephoneNumber = "078 9"
        LinkedItem(lo_changedInOutlook).Save()
        ' The deletion is set up on the ElriTec side: a sync_deleted_items row is written and the
        ' user_sync_contact link is removed, so the next sync must delete the Outlook item.
        Exec("insert into sync_deleted_items (sync_id_outlook, user_id, item_type, contact_id) select sync_id_outlook, user_id, 'CONTACT', contact_id from user_sync_contact where contact_id = @p0", lo_deleted)
        Exec("delete from user_sync_contact where contact_id = @p0", lo_deleted)

        clsContactHelper.gf_SyncContacts(True)

        Assert.Equal("Aarau", LinkedItem(lo_changedInElriTec).BusinessAddressCity)
        Assert.Contains("078 9|6", Comms(lo_changedInOutlook))
        ' The address lines stay as NewContact wrote them, because taking Outlook's version splits
        ' the CRLF street back into the same two lines.
        Assert.Equal({"1 Main St", "Suite 2"}, Exec("select address1, address2 from address where contact_id = @p0", lo_changedInOutlook).Rows(0).ItemArray)
        Assert.Null(LinkedItem(lo_deleted))
        ' NewContact never adds a user_contact row, so an empty result shows the sync did not take
        ' Hal's Outlook copy back in as a new contact.
        Assert.Empty(Exec("select 1 from contact c join user_contact u on u.contact_id = c.contact_id where u.user_id = @p0 and c.first_name = 'Hal'", UserID).Rows)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub Add_PutsTheContactIntoOutlookAndOpensIt()
        Dim lo_id As Guid = NewContact("Eva", "Egli", "eva@egli.ch")
        Dim ls_shown As String = Nothing
        ' The callback records the first name of the item the tool opens, and "Close" is the
        ' action applied to it afterwards.
        OnInspector(Sub(item) ls_shown = item.FirstName, "Close")

        clsContactHelper.gf_CreateOutlookContact(lo_id, Enm_Operation.AddNormal)

        Assert.Equal("Eva", ls_shown)
        Assert.Equal("Bern", LinkedItem(lo_id).BusinessAddressCity)
        Assert.Equal(LinkedItem(lo_id).UserProperties("OUTLOOKID").Value, Exec("select sync_id_outlook from user_sync_contact where user_id = @p0 and contact_id = @p1", UserID, lo_id).Rows(0)(0))
        Assert.Empty(Errors)
    End Sub

    ''' <summary>
    ''' The first sync is run with False so the contact already has a linked item before View opens
    ''' it. The edit is then saved in the opened item, and it must reach the address and
    ''' communications tables.
    ''' </summary>
    <Fact>
    Public Sub View_OpensTheLinkedContact_AndAnEditSavedThereReachesElriTec()
        Dim lo_id As Guid = NewContact("Fio", "Frei", "fio@frei.ch")
        clsContactHelper.gf_SyncContacts(False)
        OnInspector(Sub(item)
                        item.BusinessAddressCity = "Thun"
                        item.MobileTelephoneNumber = "077 7"
                    End Sub, "Save", "Close")

        clsContactHelper.gf_ViewContactDetail(lo_id)

        Assert.Equal("Thun", Exec("select city from address where contact_id = @p0", lo_id).Rows(0)(0))
        Assert.Contains("077 7|6", Comms(lo_id))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub View_ContactNotInOutlook_Warns()
        ' A random id has no linked item, so the tool must show a dialog; the returned function
        ' gives that dialog's title.
        Dim ls_title As Func(Of String) = CloseNextDialog()

        clsContactHelper.gf_ViewContactDetail(Guid.NewGuid)

        Assert.Equal(gs_MessageBoxTitle, ls_title())
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub Rules_MergePriority_TheLaterModificationWins()
        Dim d As Date = #3/1/2026 10:00:00 AM#
        ' Equal dates give None; an ElriTec date a minute later gives ElriTec, and an Outlook date
        ' a minute later gives Outlook.
        Assert.Equal(Enm_RecordPeriority.None, lf_GetApplicationRecordPriority(d, d))
        Assert.Equal(Enm_RecordPeriority.ElriTec, lf_GetApplicationRecordPriority(d, #1/1/4501#))
        Assert.Equal(Enm_RecordPeriority.ElriTec, lf_GetApplicationRecordPriority(d.AddMinutes(1), d))
        Assert.Equal(Enm_RecordPeriority.Outlook, lf_GetApplicationRecordPriority(d, d.AddMinutes(1)))
        ' A server clock an hour behind moves ElriTec's dates an hour on.
        gs_ServerTimeZoneInfo = Date.Now.AddHours(-1).ToString("'YEAR:'yyyy'|.MONTH:'M'|.DAY:'d'|.HOUR:'H'|.MINUTE:'m'|.SECOND:'s")
        ' With the server an hour behind, the ElriTec date 10:00 counts as 11:00, so it beats the
        ' Outlook date 10:30.
        gf_SetServerTimeDiff()
        Assert.Equal(Enm_RecordPeriority.ElriTec, lf_GetApplicationRecordPriority(d, d.AddMinutes(30)))
        ' Per field: an empty side gives the other; equal but for case keeps ElriTec's; None counts as Outlook.
        Assert.Equal("Out", lf_GetMergeVale("", "Out", Enm_RecordPeriority.ElriTec))
        Assert.Equal("AO", lf_GetMergeVale("AO", Nothing, Enm_RecordPeriority.Outlook))
        Assert.Equal("Smith", lf_GetMergeVale("Smith", "SMITH", Enm_RecordPeriority.Outlook))
        Assert.Equal("AO", lf_GetMergeVale("AO", "Out", Enm_RecordPeriority.ElriTec))
        Assert.Equal("Out", lf_GetMergeVale("AO", "Out", Enm_RecordPeriority.None))
    End Sub

    <Fact>
    Public Sub Rules_OutlookContacts_ACreatedContactIsTaggedAndOneTypedWithoutArchiIDCountsAsNew()
        ' This item is typed "New" and carries no ArchiID; the next call creates a second contact
        ' through the helper.
        Dim lo_typed As ContactItem = gf_GetArchiFolder(OlItemType.olContactItem).Items.Add(OlItemType.olContactItem)
        lf_SetObjectProperties(lo_typed, "Type", "New")
        lo_typed.Save()
        Dim ls_entryID As String = clsOutlookHelper.gf_CreateContact(7, "Zoe", "", "Zed", "", "", "", "note", Date.Now, 0, "Person", Nothing)
        ' The first argument of gf_CreateContact, 7, is stored as the ArchiID user property, read
        ' back here by entry id.
        Assert.Equal("7", CStr(Outlook.GetItemFromID(ls_entryID).UserProperties("ArchiID").Value))
        Dim ls_modified() As String = Nothing, ls_linked() As String = Nothing, li_total, li_new As Long, lo_new As List(Of ContactItem) = Nothing

        clsOutlookHelper.gf_OutlookContactParameters(ls_modified, li_total, li_new, "", lo_new, ls_linked, Date.Now.AddDays(-1))

        ' With both contacts counted, the total is 2 and both count as new.
        Assert.Equal({2, 2}, {li_total, li_new})
    End Sub

    <Fact>
    Public Sub Rules_DisplayName_FollowsTheElriTecFormat()
        ' ElriTec.sql's format is "<lastname>, <firstname>".
        Assert.Equal("Lee, Ann", (New Contact With {.first_name = "Ann", .last_name = "Lee"}).clc_contact_name_display)
        ' Without a first name the separator stays: "Lee, ".
        Assert.Equal("Lee, ", (New Contact With {.last_name = "Lee"}).clc_contact_name_display)
    End Sub

    <Fact>
    Public Sub Rules_AddressLines_JoinIntoTheOutlookStreetAndSplitBack()
        Dim lo_AOContact As New Contact
        gf_FillObjectProperties(lo_AOContact, clsElriTecHelper.gf_getContactByID(NewContact("Gus", "Gut", "gus@gut.ch")).Rows(0))
        Dim lo_item As ContactItem = gf_GetArchiFolder(OlItemType.olContactItem).Items.Add(OlItemType.olContactItem)
        clsContactHelper.gf_InitilizeContactBasic(lo_item, lo_AOContact, Enm_RecordPeriority.ElriTec)
        ' With ElriTec priority, address1 and address2 are joined by CRLF into the Outlook street.
        Assert.Equal("1 Main St" & vbCrLf & "Suite 2", lo_item.BusinessAddressStreet)
        lo_item.BusinessAddressStreet = "9 Oak Ave" & vbCrLf & "Floor 3"
        ' With Outlook priority, the street is split at the CRLF back into address1 and address2.
        clsContactHelper.gf_InitilizeContactBasic(lo_item, lo_AOContact, Enm_RecordPeriority.Outlook)
        Assert.Equal({"9 Oak Ave", "Floor 3"}, {lo_AOContact.Addresses(0).address1, lo_AOContact.Addresses(0).address2})
        lo_item.BusinessAddressStreet = "5 Elm Rd"
        ' A one-line street empties address2 rather than keeping the earlier "Floor 3".
        clsContactHelper.gf_InitilizeContactBasic(lo_item, lo_AOContact, Enm_RecordPeriority.Outlook)
        Assert.Equal({"5 Elm Rd", ""}, {lo_AOContact.Addresses(0).address1, lo_AOContact.Addresses(0).address2})
    End Sub

    <Fact>
    Public Sub Rules_OneWaySync_TakesNothingFromOutlookIntoElriTec_WithTheProgressWindowShown()
        Dim lo_edited As Guid = NewContact("Kai", "Kuhn", "kai@kuhn.ch")
        clsContactHelper.gf_SyncContacts(True)
        LinkedItem(lo_edited).MobileTelephoneNumber = "078 9"
        LinkedItem(lo_edited).Save()
        Dim lo_id As Guid = NewContact("Ida", "Imhof", "ida@imhof.ch")
        Dim ls_last As String = NewOutlookContact("Jon")

        ' The connection string is passed without its SQLOLEDB provider part and with each space
        ' replaced by ".|", after the CONTACT and SYNC words and the user id.
        MiraTecTool.MainModule.Main({"CONTACT", "SYNC", "", ElriTecConnectionString.Replace("Provider=SQLOLEDB.1;", "").Replace(" ", ".|"), UserID.ToString, "1", "-1", ""})

        Assert.NotNull(LinkedItem(lo_id))
        Assert.True(MiraTecTool.MainModule.gf_SyncPrograssForm.Visible)
        Assert.Equal("ElriTec Outlook Sync Tool Progress", MiraTecTool.MainModule.gf_SyncPrograssForm.Text)
        ' The one-way sync must not take Jon's Outlook contact into ElriTec.
        Assert.Empty(Exec("select 1 from contact where last_name = @p0", ls_last).Rows)
        ' Kai's Outlook edit "078 9" must not reach ElriTec, and his Outlook item must show
        ' ElriTec's "079 1" again.
        Assert.Contains("079 1|6", Comms(lo_edited))
        Assert.Equal("079 1", LinkedItem(lo_edited).MobileTelephoneNumber)
        Assert.Empty(Errors)
    End Sub

    ''' <summary>An ElriTec contact the user syncs, modified yesterday: a business sync address in Bern with a mobile number and an e-mail address.</summary>
    Private Function NewContact(ByVal first As String, ByVal last As String, ByVal email As String) As Guid
        ' The modify_date is set to yesterday, so a later save of the linked Outlook item wins the
        ' merge.
        Dim lo_id As Guid = Guid.NewGuid, lo_address As Guid = Guid.NewGuid
        Exec("insert into contact (contact_id, first_name, last_name, clc_flag_active, clc_flag_sync, modify_date) values (@p0, @p1, @p2, 1, 1, @p3)", lo_id, first, last, Date.Now.AddDays(-1))
        Exec("insert into address (address_id, contact_id, first_name, last_name, address1, address2, city, tab_name, tab_number, sync_flag) values (@p0, @p1, @p2, @p3, '1 Main St', 'Suite 2', 'Bern', 'Business', 1, 1)", lo_address, lo_id, first, last)
        ' Each row of pref_communication_types with item_image 2 or 6 gives one communication.
        ' Item_image 6 gets '079 1' and item_image 2 gets the e-mail with system_type_id 4, and
        ' sort_order takes the item_image.
        Exec("insert into communications (communication_id, description, contact_id, communication_type_id, address_id, system_type_id, sort_order) " &
             "select uuid(), if(item_image = 6, '079 1', @p0), @p1, communication_type_id, @p2, if(item_image = 2, 4, 0), item_image from pref_communication_types where item_image in (2, 6)", email, lo_id, lo_address)
        ' Only user_sync_contact links the contact to the user, with no user_contact row;
        ' Sync_Again relies on this.
        Exec("insert into user_sync_contact (user_sync_contact_id, user_id, contact_id, flag_for_search) values (@p0, @p1, @p2, 1)", Guid.NewGuid, UserID, lo_id)
        Return lo_id
    End Function

    ''' <summary>A new contact in the archive contacts folder; returns its last name, made unique (the store may hold earlier ones).</summary>
    Private Function NewOutlookContact(ByVal first As String) As String
        Dim lo_item As ContactItem = gf_GetArchiFolder(OlItemType.olContactItem).Items.Add(OlItemType.olContactItem)
        lo_item.FirstName = first
        ' Eight hex digits of a new Guid keep the last name unique, so the SQL lookups by last
        ' name find only this contact.
        lo_item.LastName = "Lee" & Guid.NewGuid.ToString("N").Substring(0, 8)
        lo_item.BusinessAddressStreet = "9 Oak Ave" & vbCrLf & "Floor 3"
        lo_item.BusinessAddressCity = "Zug"
        lo_item.MobileTelephoneNumber = "076 5"
        lo_item.Email1Address = "alex@lee.org"
        lo_item.Save()
        Return lo_item.LastName
    End Function

    ''' <summary>The archive folder's item linked to the ElriTec contact, or Nothing.</summary>
    Private Function LinkedItem(ByVal contact_id As Object) As ContactItem
        ' The ?. gives Nothing for items without ArchiID, and such items never match a Guid
        ' string. SingleOrDefault throws if two items carry the same ArchiID.
        Return gf_GetArchiFolder(OlItemType.olContactItem).Items.Cast(Of ContactItem).SingleOrDefault(Function(c) CStr(c.UserProperties("ArchiID")?.Value) = contact_id.ToString)
    End Function

    ''' <summary>The contact's communications as "description|item_image of their type", sorted.</summary>
    Private Function Comms(ByVal contact_id As Object) As String()
        ' Each string is description|item_image, ordered so tests can compare whole arrays.
        Return (From r As DataRow In Exec("select concat(m.description, '|', t.item_image) from communications m join pref_communication_types t on t.communication_type_id = m.communication_type_id where m.contact_id = @p0", contact_id).Rows
                Select s = r(0).ToString Order By s).ToArray
    End Function
End Class
