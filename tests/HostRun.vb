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
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = Home}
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
