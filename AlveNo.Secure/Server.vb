Imports System.IO
Imports System.Net

''' <summary>Shared helpers: server calls (address from ALVENO_SERVER) and the per-user folder.</summary>
Friend Module Server
    ''' <summary>Folder for the kept answer and the registration.</summary>
    Friend Function DataDir() As String
        Dim d = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "AlveNo")
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>GETs base & cmd & "?" & name=value pairs; throws when no address is set or the server can't be reached.</summary>
    Friend Function Ask(cmd As String, ParamArray pairs() As String) As String
        Dim base = Environment.GetEnvironmentVariable("ALVENO_SERVER")
        If String.IsNullOrWhiteSpace(base) Then Throw New WebException("Kein Server eingestellt (ALVENO_SERVER).")
        If Not base.EndsWith("/") Then base &= "/"
        Dim q As New List(Of String)
        For i = 0 To pairs.Length - 2 Step 2
            q.Add(pairs(i) & "=" & Uri.EscapeDataString(If(pairs(i + 1), "")))
        Next
        Dim rq = CType(WebRequest.Create(base & cmd & "?" & String.Join("&", q)), HttpWebRequest)
        rq.Timeout = 5000
        rq.ReadWriteTimeout = 5000
        rq.Proxy = Nothing
        Using rs = rq.GetResponse(), sr As New StreamReader(rs.GetResponseStream(), Text.Encoding.UTF8)
            Return sr.ReadToEnd()
        End Using
    End Function

    ''' <summary>Lines of a text, without CR.</summary>
    Friend Function Lines(s As String) As String()
        Return s.Replace(vbCr, "").Split(vbLf(0))
    End Function
End Module
