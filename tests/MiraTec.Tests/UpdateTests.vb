Imports System.Net
Imports System.Windows.Forms

''' <summary>
''' The update check, download and error report of MiraTecTool. The test stands in
''' for the vendor's servers as the HTTP proxy, as the start command does with http_proxy.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    ''' <summary>
    ''' WebRequest.DefaultWebProxy points at this listener, so requests to any host reach it.
    ''' </summary>
    Private ReadOnly Listener As New HttpListener
    ''' <summary>
    ''' Maps a requested file name (the last path segment, whatever the host) to the text served for
    ''' it.
    ''' </summary>
    Private ReadOnly Served As New Dictionary(Of String, String)
    ''' <summary>
    ''' Filled from the listener's thread; the failed-start test looks here for the error report.
    ''' </summary>
    Private ReadOnly Posted As New List(Of String)
    Private ReadOnly Dialogs As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, so it fires while the program's dialogs run
    ''' their modal loops.
    ''' </summary>
    Private ReadOnly Answering As New Timer With {.Interval = 200}
    ''' <summary>
    ''' One button is dequeued per dialog, in order; once the queue is empty, dialogs are left open.
    ''' </summary>
    Private Buttons As New Queue(Of String)

    Public Sub New()
        ' A random port from 18089 to 18988 makes a clash with a port still held from an earlier
        ' run less likely.
        Dim port As Integer = 18089 + New Random().Next(900)
        Listener.Prefixes.Add("http://+:" & port & "/")
        Listener.Start()
        Listener.BeginGetContext(AddressOf Serve, Nothing)
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
        ' A RunUpdate of "1", left by a download, would change what the start offers; each test
        ' begins at "0".
        MiraTecTool.MainModule.gf_SaveRegSetting(MiraTecTool.MainModule.REGFOLDER, "GENERAL", "RunUpdate", "0")
        AddHandler Answering.Tick, AddressOf AnswerDialogs
        Answering.Start()
    End Sub

    Private Sub Serve(ByVal ar As IAsyncResult)
        Dim ctx As HttpListenerContext = Listener.EndGetContext(ar)
        ' Re-arms the listener before handling, so the next request can be accepted meanwhile.
        Listener.BeginGetContext(AddressOf Serve, Nothing)
        If ctx.Request.HttpMethod = "POST" Then Posted.Add(New IO.StreamReader(ctx.Request.InputStream).ReadToEnd)
        Dim name As String = IO.Path.GetFileName(ctx.Request.Url.AbsolutePath)
        Dim body() As Byte = Text.Encoding.ASCII.GetBytes(If(Served.ContainsKey(name), Served(name), ""))
        ' An unknown name gets 404, but a POST gets 200 even with an empty body.
        ctx.Response.StatusCode = If(body.Length > 0 OrElse ctx.Request.HttpMethod = "POST", 200, 404)
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub

    Private Sub Offer(ByVal major As String, ByVal minor As String, ByVal build As String)
        ' Key and value lines alternate; the version is compared against the program's current
        ' 1.0.0.
        Served("AOOL2015Updates.txt") = String.Join(vbCrLf, {"Major", major, "Minor", minor, "Build", build,
            "Download", "http://www.updates.example/UserService/AOEOOLUpdate.exe", "Auto Update", "0", "Description", "Sync Tool",
            "Log", "-", "Detail", "-", "Whats New", "http://www.updates.example/UserService/log.txt",
            "New 1", "Faster contact sync", "New 2", "-", "New 3", "-"})
    End Sub

    ''' <summary>
    ''' Acts as the user on the dialogs the program opens (not its progress window): each is
    ''' recorded (its caption, or the update text), then the next button of Buttons is clicked.
    ''' </summary>
    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            ' Skips hidden forms, msgForm, forms already answered, and everything once no buttons
            ' remain.
            If Not f.Visible OrElse TypeOf f Is MiraTecTool.msgForm OrElse f.Tag Is "answered" OrElse Buttons.Count = 0 Then Continue For
            Dim upd = TryCast(f, MiraTecTool.frmUpdate)
            Dialogs.Add(If(upd IsNot Nothing, "Update: " & upd.txtMessage.Text, f.Text))
            f.Tag = "answered"
            Dim button As String = Buttons.Dequeue
            Dim b As Button = Nothing
            ' The search is recursive because buttons can sit inside panels; the last match wins.
            Dim find As Action(Of Control) = Sub(c)
                                                 If TypeOf c Is Button AndAlso c.Text.Replace("&", "") = button Then b = c
                                                 For Each child As Control In c.Controls
                                                     find(child)
                                                 Next
                                             End Sub
            find(f)
            ' The click is posted rather than run here, so the tick returns before the click's
            ' handler can block. A dialog without the named button is closed instead.
            f.BeginInvoke(New Action(Sub() If b IsNot Nothing Then b.PerformClick() Else f.Close()))
        Next
    End Sub

    <Fact>
    Public Sub Start_WithoutArguments_OffersOnlyANewerVersionThenShowsTheVersion()
        ' 1.0.0 equals the current version, so only the version box appears.
        Offer("1", "0", "0")
        Buttons = New Queue(Of String)({"OK"})
        MiraTecTool.MainModule.Main({})
        Assert.Equal({"MiraTecTool"}, Dialogs)

        Dialogs.Clear()
        ' Build 5 beats build 0, so the update form comes first; Close dismisses it, and OK then
        ' answers the version box.
        Offer("1", "0", "5")
        Buttons = New Queue(Of String)({"Close", "OK"})
        MiraTecTool.MainModule.Main({})
        Assert.Equal(2, Dialogs.Count)
        Assert.Matches("Current Version is\s+1\.0\.0\s+Upgrade Version available = 1\.0\.5", Dialogs(0))
        Assert.Contains("Faster contact sync", Dialogs(0))

        ' A new major version is offered although its build number is lower.
        Dialogs.Clear()
        Offer("2", "0", "0")
        Buttons = New Queue(Of String)({"Close", "OK"})
        MiraTecTool.MainModule.Main({})
        Assert.Matches("Upgrade Version available = 2\.0\.0", Dialogs(0))
    End Sub

    <Fact>
    Public Sub Download_SavesTheUpdaterAndOffersItAtTheNextStart()
        Offer("1", "0", "5")
        ' A 5000-character body stands in for the updater, and the program saves it beside itself.
        Served("AOEOOLUpdate.exe") = New String("x"c, 5000)
        Dim updater As String = IO.Path.Combine(Application.StartupPath, "AOEOOLUpdate.exe")
        Buttons = New Queue(Of String)({"Download", "No", "OK"})
        MiraTecTool.MainModule.Main({})
        Assert.True(IO.File.Exists(updater), String.Join("|", Dialogs))
        Assert.Equal(New String("x"c, 5000), IO.File.ReadAllText(updater))
        IO.File.Delete(updater)
        Assert.Equal("1", MiraTecTool.MainModule.gf_GetRegSetting(MiraTecTool.MainModule.REGFOLDER, "GENERAL", "RunUpdate", "0"))

        Dialogs.Clear()
        Buttons = New Queue(Of String)({"No", "Close"})
        ' RunUpdate is now "1", so the first dialog offers the saved updater, which "No" declines.
        MiraTecTool.MainModule.gp_GetUpdates(True)
        Assert.Equal("ElriTec Outlook Sync Tool", Dialogs(0))
    End Sub

    <Fact>
    Public Sub FailedStart_IsLoggedShownAndReported()
        Dim log As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(MiraTecTool.frmUpdate).Assembly.Location), "log.txt")
        IO.File.Delete(log)
        ' With no connection string the sync start throws NullReferenceException, which must be
        ' logged, shown as "Warning" and posted.
        clsAOGeneral.gsElriTecConnectionString = Nothing
        Buttons = New Queue(Of String)({"OK"})
        MiraTecTool.MainModule.Main({"CONTACT", "SYNC"})
        Assert.Contains("NullReferenceException", IO.File.ReadAllText(log))
        Assert.Equal({"Warning"}, Dialogs)
        Assert.Contains("AOOL2015Net", String.Join("", Posted))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Answering.Dispose()
        Listener.Close()
        ' Later tests must not send requests to the closed listener.
        WebRequest.DefaultWebProxy = Nothing
        MiraTecTool.MainModule.gf_SaveRegSetting(MiraTecTool.MainModule.REGFOLDER, "GENERAL", "RunUpdate", "0")
    End Sub
End Class
