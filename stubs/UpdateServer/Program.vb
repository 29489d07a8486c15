' Stand-in for the vendor's update server and error-report server. It is used as the HTTP proxy
' (http_proxy=http://127.0.0.1:PORT), so requests carry absolute URLs of the vendor's hosts.
' GET: the file of the URL's file name from the folder given. POST: the body is appended to errors.log there.
' Usage: mono UpdateServer.exe FOLDER [PORT]   (port 8089 unless given)
Imports System.IO
Imports System.Net

Module Program
    Sub Main(ByVal args() As String)
        Dim folder As String = Path.GetFullPath(args(0))
        Dim port As String = If(args.Length > 1, args(1), "8089")
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://+:" & port & "/")
        listener.Start()
        Console.WriteLine("Serving " & folder & " on port " & port)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim req As HttpListenerRequest = ctx.Request
            Dim res As HttpListenerResponse = ctx.Response
            Dim body() As Byte
            If req.HttpMethod = "POST" Then
                Dim report As String = New StreamReader(req.InputStream, req.ContentEncoding).ReadToEnd()
                File.AppendAllText(Path.Combine(folder, "errors.log"), DateTime.Now.ToString("s") & " " & req.RawUrl & Environment.NewLine & report & Environment.NewLine)
                body = System.Text.Encoding.ASCII.GetBytes("OK")
            Else
                Dim file As String = Path.Combine(folder, Path.GetFileName(req.Url.AbsolutePath))
                If IO.File.Exists(file) Then
                    body = IO.File.ReadAllBytes(file)
                Else
                    res.StatusCode = 404
                    body = System.Text.Encoding.ASCII.GetBytes("Not found")
                End If
            End If
            Console.WriteLine(req.HttpMethod & " " & req.RawUrl & " " & res.StatusCode)
            Try
                res.ContentLength64 = body.Length
                res.OutputStream.Write(body, 0, body.Length)
                res.Close()
            Catch ex As Exception
                Console.WriteLine("  not sent: " & ex.Message) ' the client gave up (a cancelled download)
            End Try
        Loop
    End Sub
End Module
