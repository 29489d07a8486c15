''' <summary>
''' The ElriTec database through the OleDb stand-in: a round trip through clsElriTecHelper.
''' </summary>
Public Class DatabaseTests
    Inherits TestBase

    <Fact>
    Public Sub ContactAndSyncDate_RoundTripThroughTheHelpers()
        Dim contactID As Guid = Guid.NewGuid
        ' A fixed literal stamp, not Date.Now, so the equality checks below compare a known value
        ' that went in through both create and update.
        Dim stamp As Date = #12/1/2026 9:15:00 AM#
        clsElriTecHelper.gf_CreaterContact(contactID, "Person", "", "Ms", "Ann", "", "Lee", "Lee, Ann", "ACME", "Architect", "1", "note", "", stamp, stamp)
        ' The update finds the row by the id passed as a string and changes the note, so reading
        ' "new note" back shows that the update reached the row the create made.
        clsElriTecHelper.gf_UpdateContactByID("Person", "", "Ms", "Ann", "", "Lee", "Lee, Ann", "ACME", "Architect", contactID.ToString, "new note", stamp)
        Dim row As DataRow = clsElriTecHelper.gf_getContactByID(contactID).Rows(0)
        Assert.Equal("Lee", row("last_name"))
        Assert.Equal("new note", row("misc_comments"))
        Assert.Equal(contactID, row("contact_id"))
        ' UserID and UserContactID come from TestBase; the helper must map that user to that
        ' contact.
        Assert.Equal(UserContactID, clsElriTecHelper.gf_GetContactIDByUserID(UserID))
        ' The sync date is written and read under the same user and the "contact" key, so the read
        ' returns the stamp just stored.
        clsElriTecHelper.gf_UpdateSyncDate(UserID, "contact", stamp)
        Assert.Equal(stamp, clsElriTecHelper.gf_GetSyncDate(UserID, "contact"))
    End Sub
End Class
