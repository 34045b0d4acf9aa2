Imports System.IO
Imports Xunit

''' <summary>
''' Starts the stand-in Excel host with the add-in, as the README's start command does, in a home of its own,
''' types the commands into it and returns what it printed.
''' </summary>
Public Class HostRun
    Public Shared ReadOnly BinDir As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "xlhost-" & Guid.NewGuid().ToString("N"))
    Public Property Server As String = ""
    ''' <summary>The folder the host and the add-in are started from: the installation.</summary>
    Public Property AppDir As String = BinDir

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Home, "bin"))
        Fake("xdg-open")
    End Sub

    ''' <summary>A program on PATH that only notes how it was started, in started.log.</summary>
    Public Sub Fake(ByVal name As String)
        Dim file = Path.Combine(Home, "bin", name)
        Dim log = Path.Combine(Home, "started.log")
        System.IO.File.WriteAllText(file, "#!/bin/sh" & vbLf & "echo """ & name & " $*"" >> '" & log & "'" & vbLf)
        Process.Start("chmod", "+x '" & file & "'").WaitForExit()
    End Sub

    ''' <summary>An installation of its own: a copy of the built program that a test may change.</summary>
    Public Sub OwnInstallation()
        AppDir = Path.Combine(Home, "app")
        Directory.CreateDirectory(AppDir)
        For Each f In Directory.GetFiles(BinDir)
            System.IO.File.Copy(f, Path.Combine(AppDir, Path.GetFileName(f)))
        Next
    End Sub

    ''' <summary>Starts the update and licence server stand-in on a free loopback port; Server then points at it.</summary>
    Public Function StartServer(ByVal newest As String) As Process
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim psi As New ProcessStartInfo("mono", String.Format("""{0}"" {1} {2} http://127.0.0.1:{1}/download", Path.Combine(BinDir, "WMServers.exe"), port, newest)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim p = Process.Start(psi)
        p.StandardOutput.ReadLine()
        Server = "http://127.0.0.1:" & port & "/"
        Return p
    End Function

    ''' <summary>Stops the server stand-in and returns what it printed.</summary>
    Public Shared Function StopServer(ByVal p As Process) As String
        p.Kill()
        Return p.StandardOutput.ReadToEnd()
    End Function

    Public ReadOnly Property Started As String
        Get
            Dim log = Path.Combine(Home, "started.log")
            Return If(System.IO.File.Exists(log), System.IO.File.ReadAllText(log), "")
        End Get
    End Property

    ''' <summary>Writes a workbook file of the host's format into the home folder and returns its path.</summary>
    Public Function Book(ByVal name As String, ByVal xml As String) As String
        Dim file = Path.Combine(Home, name)
        System.IO.File.WriteAllText(file, xml)
        Return file
    End Function

    Public Function Run(ByVal commands As String, Optional ByVal args As String = "") As String
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDir, "ExcelHost.exe") & """ " & args) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = Home,
            .StandardOutputEncoding = Text.Encoding.UTF8, .StandardErrorEncoding = Text.Encoding.UTF8}
        psi.EnvironmentVariables("HOME") = Home
        psi.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(Home, ".config")
        psi.EnvironmentVariables("PATH") = Path.Combine(Home, "bin") & ":" & Environment.GetEnvironmentVariable("PATH")
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("ALVENO_SERVER") = Server
        Using p = Process.Start(psi)
            Dim err = p.StandardError.ReadToEndAsync()
            p.StandardInput.Write(commands.Replace(vbCrLf, vbLf) & vbLf & "quit" & vbLf)
            p.StandardInput.Close()
            Dim out = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(90000) Then p.Kill()
            Return out.Result & err.Result
        End Using
    End Function
End Class
