''' <summary>
''' The ElriTec database through the OleDb stand-in: the T-SQL forms the given SQL uses, and a
''' round trip through clsElriTecHelper.
''' </summary>
Public Class DatabaseTests
    Inherits TestBase

    <Fact>
    Public Sub GivenTSqlForms_RunOnMariaDB()
        Assert.Equal("b", clsElriTecHelper.gf_ExecuteScalar("select top(1) x from (select 'b' as x union all select 'c') t order by x"))
        Assert.Equal("u", clsElriTecHelper.gf_ExecuteScalar("select x from (select top 1 'u' as x) t"))
        Assert.Equal("none", clsElriTecHelper.gf_ExecuteScalar("select isnull(null,'none')"))
        Assert.Equal("a~b:0", clsElriTecHelper.gf_ExecuteScalar("select isnull(null ,'a')+'~'+ISNULL('b','')+':'+isnull(null,'0')"))
        Assert.Equal(UserID.ToString.Substring(0, 10), clsElriTecHelper.gf_ExecuteScalar("select convert(varchar(10), user_id) from [user_table] where user_id='" & UserID.ToString & "'"))
        Assert.Equal(3L, CLng(clsElriTecHelper.gf_ExecuteScalar("select top(1) case when max(x) is null then 1 else max(x)+1 end from (select 2 as x) t")))
        Assert.Equal(1, clsElriTecHelper.gf_ExecuteNonQuery("update user_sync_options set outlook_folder='Personal Folders' where user_id='" & UserID.ToString & "'"))
        Dim eventID As Integer = 900000 + New Random().Next(99999)
        clsElriTecHelper.gf_ExecuteNonQuery(" SET IDENTITY_INSERT event ON " & vbNewLine & "insert into event (event_id, name, start_datetime) values (" & eventID & ", 'x', '2026-12-15 10:30')" & vbNewLine & " SET IDENTITY_INSERT event OFF ")
        Assert.Equal(eventID, CInt(clsElriTecHelper.gf_ExecuteScalar("select event_id from event where DATEADD(D, 0, DATEDIFF(D, 0, start_datetime)) ='2026-12-15' and event_id=" & eventID)))
    End Sub

    <Fact>
    Public Sub ContactAndSyncDate_RoundTripThroughTheHelpers()
        Dim contactID As Guid = Guid.NewGuid
        Dim stamp As Date = #12/1/2026 9:15:00 AM#
        clsElriTecHelper.gf_CreaterContact(contactID, "Person", "", "Ms", "Ann", "", "Lee", "Lee, Ann", "ACME", "Architect", "1", "note", "", stamp, stamp)
        clsElriTecHelper.gf_UpdateContactByID("Person", "", "Ms", "Ann", "", "Lee", "Lee, Ann", "ACME", "Architect", contactID.ToString, "new note", stamp)
        Dim row As DataRow = clsElriTecHelper.gf_getContactByID(contactID).Rows(0)
        Assert.Equal("Lee", row("last_name"))
        Assert.Equal("new note", row("misc_comments"))
        Assert.Equal(contactID, row("contact_id"))
        Assert.Equal(UserContactID, clsElriTecHelper.gf_GetContactIDByUserID(UserID))
        clsElriTecHelper.gf_UpdateSyncDate(UserID, "contact", stamp)
        Assert.Equal(stamp, clsElriTecHelper.gf_GetSyncDate(UserID, "contact"))
    End Sub
End Class
