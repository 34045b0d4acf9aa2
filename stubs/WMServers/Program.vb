' Stand-in for the update server and the licence server (loopback only, for tests and the README start).
Imports System.Net
Imports System.Text

Module Program
    ''' <summary>mono WMServers.exe port newestVersion downloadURL: answers version requests with the given version and URL, refuses every licence; runs until killed.</summary>
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: mono WMServers.exe <port> <newestVersion> <downloadURL>")
            Return 2
        End If
        Dim prefix = "http://127.0.0.1:" & CInt(args(0)) & "/"
        Dim l As New HttpListener
        l.Prefixes.Add(prefix)
        l.Start()
        Say("WMServers listening on " & prefix & " pid " & Process.GetCurrentProcess().Id)
        Do
            Dim ctx = l.GetContext()
            Dim q = ctx.Request.QueryString
            Dim answer As String
            Select Case ctx.Request.Url.AbsolutePath.Trim("/"c)
                Case "version"
                    Say("version request: version=" & q("version") & " user=" & q("user") & " fingerprint=" & q("fingerprint") & " flag=" & q("flag") & " platform=" & q("platform"))
                    answer = args(1) & vbLf & args(2) & vbLf
                Case "register"
                    Say("licence request: appid=" & q("appid") & " holder=" & q("holder") & " key=" & q("key") & " fingerprint=" & q("fingerprint") & " -> REFUSED")
                    answer = "REFUSED Lizenzschlüssel ungültig" & vbLf
                Case Else
                    Say("unknown request: " & ctx.Request.RawUrl)
                    ctx.Response.StatusCode = 404
                    answer = "unknown" & vbLf
            End Select
            Dim b = Encoding.UTF8.GetBytes(answer)
            ctx.Response.ContentType = "text/plain; charset=utf-8"
            ctx.Response.ContentLength64 = b.Length
            ctx.Response.OutputStream.Write(b, 0, b.Length)
            ctx.Response.Close()
        Loop
    End Function

    Private Sub Say(s As String)
        Console.WriteLine(s)
        Console.Out.Flush()
    End Sub
End Module
