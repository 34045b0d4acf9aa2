Imports System.IO

''' <summary>Asks the update server for the newest version; keeps the answer per user for the day.</summary>
Public Class c_wmVCheck
    ''' <summary>The version in use, compared with the newest one.</summary>
    Public version As String = "0"

    ''' <summary>Deletes every kept answer, so the next check asks the server.</summary>
    Public Sub clearStoredResponse()
        For Each f In Directory.GetFiles(DataDir(), "vcheck_*.txt")
            File.Delete(f)
        Next
    End Sub

    ''' <summary>Sets the newest version and its download address (kept answer of today, else from the server) and whether it is above version.</summary>
    Public Sub checkNewerVersion(ByRef foundNewer As Boolean, ByRef newerVersion As String, ByRef downloadURL As String, user As String, fingerprint As String, flag As Boolean, platform As String)
        Dim key = If(user, "")
        For Each c In Path.GetInvalidFileNameChars()
            key = key.Replace(c, "_"c)
        Next
        Dim kept = Path.Combine(DataDir(), "vcheck_" & key & ".txt")
        Dim today = Date.Today.ToString("yyyy-MM-dd")
        Dim l() As String = Nothing
        If File.Exists(kept) Then
            l = File.ReadAllLines(kept)
            If l.Length < 3 OrElse l(0) <> today Then l = Nothing
        End If
        If l Is Nothing Then
            Dim a = Lines(Ask("version", "version", version, "user", user, "fingerprint", fingerprint, "flag", CStr(flag), "platform", platform))
            If a(0).Trim() = "" Then Throw New Exception("Ungültige Antwort des Updateservers.")
            l = {today, a(0).Trim(), If(a.Length > 1, a(1).Trim(), "")}
            File.WriteAllLines(kept, l)
        End If
        newerVersion = l(1)
        downloadURL = l(2)
        foundNewer = Compare(l(1), version) > 0
    End Sub

    ''' <summary>Compares by dot-separated parts; missing or non-numeric parts count as 0.</summary>
    Private Shared Function Compare(a As String, b As String) As Integer
        Dim pa = If(a, "").Split("."c), pb = If(b, "").Split("."c)
        For i = 0 To Math.Max(pa.Length, pb.Length) - 1
            Dim x, y As Long
            If i < pa.Length Then Long.TryParse(pa(i).Trim(), x)
            If i < pb.Length Then Long.TryParse(pb(i).Trim(), y)
            If x <> y Then Return x.CompareTo(y)
        Next
        Return 0
    End Function
End Class
