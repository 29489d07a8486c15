''' <summary>
''' The program's start (MainModule.Main) as the ElriTec application calls it.
''' </summary>
Public Class StartTests
    Inherits TestBase

    <Fact>
    Public Sub Main_SetsUpConnectionUserClientAndServerTimeFromTheArguments()
        Dim serverTime As Date = Date.Now.AddHours(-2)
        ' The connection string is passed without its "Provider=SQLOLEDB.1;" prefix and with each
        ' space written as ".|". Main must restore both, as the assert on
        ' gsElriTecConnectionString shows. The server time is sent as "|."-separated fields, with
        ' "#" standing for spaces in the zone ID.
        Dim arguments() As String = {"NONE", "SYNC", "", TestBase.ElriTecConnectionString.Replace("Provider=SQLOLEDB.1;", "").Replace(" ", ".|"),
                                     UserID.ToString, "42", "0",
                                     "YEAR:" & serverTime.Year & "|.MONTH:" & serverTime.Month & "|.DAY:" & serverTime.Day & "|.HOUR:" & serverTime.Hour &
                                     "|.MINUTE:" & serverTime.Minute & "|.SECOND:" & serverTime.Second & "|.ZONEID:W.#Europe#Standard#Time"}
        ' The base constructor already set this to UserID, so clearing it makes the later assert
        ' prove that Main took it from the argument.
        GlobalUserID = Guid.Empty

        MiraTecTool.MainModule.Main(arguments)

        Assert.Equal(TestBase.ElriTecConnectionString, gsElriTecConnectionString)
        Assert.Equal(UserID, GlobalUserID)
        Assert.Equal(42L, GlobalOlClientID)
        ' The two-hour gap between local time and the passed server time must be applied to any
        ' date. The ±0.01 h margin (36 s) covers the time between building the argument and Main
        ' reading it.
        Dim shifted As Double = (lf_GetServerTime(#1/1/2020#) - #1/1/2020#).TotalHours
        Assert.InRange(shifted, 1.99, 2.01)
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub Main_TakesTheServerFromTheRegistryAndTheOutlookFolderFromTheUsersOptions()
        Exec("update user_sync_options set outlook_folder='Outlook Data File' where user_id=@p0", UserID)
        Dim server() As String = DbServer.Split(","c)
        ' Main must take server and port from this key under HKEY_USERS\.DEFAULT in place of the
        ' argument's .invalid host, and then append Network Library.
        Using rkey = Microsoft.Win32.Registry.Users.CreateSubKey(".DEFAULT\Software\BRINOMEX\AO2015")
            rkey.SetValue("ServerIP", server(0))
            rkey.SetValue("Port", server(1))
        End Using
        Try
            MiraTecTool.MainModule.Main({"NONE", "SYNC", "", "Data.|Source=elritec-server.invalid;Initial.|Catalog=elritec;User.|ID=elritec;Password=elritec", UserID.ToString, "1", "1", ""})
        Finally
            ' The shared registry key is removed even when Main throws.
            Microsoft.Win32.Registry.Users.DeleteSubKeyTree(".DEFAULT\Software\BRINOMEX\AO2015")
        End Try

        Assert.Equal("Provider=SQLOLEDB.1;Data Source=" & DbServer & ";Initial Catalog=elritec;User ID=elritec;Password=elritec;Network Library=DBMSSOCN", gsElriTecConnectionString)
        Assert.Equal("Outlook Data File", gs_OutlookBaseFolderName)
        ' Restores the shared global to the folder name that the base constructor's options row
        ' uses, for the tests that follow.
        gs_OutlookBaseFolderName = "Personal Folders"
    End Sub
End Class
