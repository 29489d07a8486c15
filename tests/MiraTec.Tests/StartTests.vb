''' <summary>
''' The program's start (MainModule.Main) as the ElriTec application calls it.
''' </summary>
Public Class StartTests
    Inherits TestBase

    <Fact>
    Public Sub Main_SetsUpConnectionUserClientAndServerTimeFromTheArguments()
        Dim serverTime As Date = Date.Now.AddHours(-2)
        Dim arguments() As String = {"NONE", "SYNC", "", TestBase.ElriTecConnectionString.Replace("Provider=SQLOLEDB.1;", "").Replace(" ", ".|"),
                                     UserID.ToString, "42", "0",
                                     "YEAR:" & serverTime.Year & "|.MONTH:" & serverTime.Month & "|.DAY:" & serverTime.Day & "|.HOUR:" & serverTime.Hour &
                                     "|.MINUTE:" & serverTime.Minute & "|.SECOND:" & serverTime.Second & "|.ZONEID:W.#Europe#Standard#Time"}
        GlobalUserID = Guid.Empty

        MiraTecTool.MainModule.Main(arguments)

        Assert.Equal(TestBase.ElriTecConnectionString, gsElriTecConnectionString)
        Assert.Equal(UserID, GlobalUserID)
        Assert.Equal(42L, GlobalOlClientID)
        Dim shifted As Double = (lf_GetServerTime(#1/1/2020#) - #1/1/2020#).TotalHours
        Assert.InRange(shifted, 1.99, 2.01)
        Assert.Empty(Errors)
    End Sub
End Class
