Imports Xunit

''' <summary>Jobs that run through AlveNo.Secure against the update and licence server stand-in.</summary>
Public Class SecureTests
    Private ReadOnly host As New HostRun

    <Fact>
    Public Sub VersionCheckFindsANewerVersionAndShowsTheDownload()
        Dim server = host.StartServer("1.2.0")
        Dim out = host.Run("ribbon" & vbLf & "click Ext_VcheckBtn")
        Dim log = HostRun.StopServer(server)
        ' The add-in is expected to send version 1.0.0, a fingerprint of four groups of four word
        ' characters, flag False and the host version with its bitness.
        Assert.Matches("version request: version=1\.0\.0 user=win_\S+ fingerprint=\w{4}-\w{4}-\w{4}-\w{4} flag=False platform=16\.0\.4266 (64|32)-bit", log)
        Assert.Contains("button Ext_VcheckBtn label=""Neue Version 1.2.0 verfügbar""", out)
        ' Mono's Process.Start opens no address here, so the button shows it, as the code does when opening fails.
        Assert.Contains("MsgBox [URL Öffnen] " & server.StartInfo.Arguments.Split(" "c).Last(), out)
    End Sub

    <Fact>
    Public Sub CurrentVersionChecksAgainWithoutTheKeptAnswer()
        ' 1.0 is 1.0.0 by version parts.
        Dim server = host.StartServer("1.0")
        Dim out = host.Run("ribbon" & vbLf & "click Ext_VcheckBtn")
        ' An empty command list only starts the host and quits, showing whether a start asks the
        ' server again.
        host.Run("")
        Dim log = HostRun.StopServer(server)
        Assert.Contains("button Ext_VcheckBtn label=""Version 1.0.0 aktuell""", out)
        Assert.Contains("MsgBox [Version geprüft] Ihre Version ist auf dem letzten Stand.", out)
        ' The start asks, the click asks again; the second start reuses the kept answer of the day.
        Assert.Equal(2, log.Split({"version request"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub NoServerFindsNoNewerVersion()
        ' The test expects no server at this address, and a failed check then shows the current
        ' version.
        host.Server = "http://127.0.0.1:9/"
        Assert.Contains("button Ext_VcheckBtn label=""Version 1.0.0 aktuell""", host.Run("ribbon"))
    End Sub

    <Fact>
    Public Sub RegistrationIsRefusedByTheLicenceServer()
        Dim server = host.StartServer("1.0.0")
        ' The first click comes before any program workbook is open, so the dialog shows appId
        ' .ben. The queued answers serve the second click: an empty key is refused, then K-123 is
        ' sent while the holder typed first is kept.
        Dim out = host.Run("click Ext_Reg" & vbLf & "open " & host.Book("calc.xlsm", "<workbook appId="".benbsp""><sheet name=""S""/></workbook>") & vbLf &
                           "answer Registrieren txtHolder=Max Muster;txtKey=" & vbLf & "answer OK" & vbLf & "answer Registrieren txtKey=K-123" & vbLf & "click Ext_Reg")
        Dim log = HostRun.StopServer(server)
        Assert.Matches("Dialog \[AlveNo Registrierung\]\n(.*\n)*  txtAppId: \.ben\n", out)
        Assert.Matches("txtAppId: \.benbsp\n(.*\n)*  txtFingerprint: \w{4}-\w{4}-\w{4}-\w{4}\n", out)
        Assert.Contains("MsgBox [Registrierung] Bitte geben Sie einen Lizenzschlüssel ein.", out)
        Assert.Contains("lblStatus: Registrierung abgelehnt: Lizenzschlüssel ungültig", out)
        ' The log must hold the listening line and exactly one licence request, so the empty key
        ' never reached the server.
        Assert.Matches("^[^\n]*\nlicence request: appid=\.benbsp holder=Max Muster key=K-123 fingerprint=\S+ -> REFUSED\n$", log)
        Assert.DoesNotContain("Registrierung erfolgreich", out)
    End Sub
End Class
