Imports System.IO

''' <summary>Installation paths and starting programs.</summary>
Public NotInheritable Class Basics
    Public NotInheritable Class Paths
        ''' <summary>The folder of WMMain's own assembly (the add-in's installation folder).</summary>
        Public Shared ReadOnly Property AlveNoInstallationDirectory As String
            Get
                Return Path.GetDirectoryName(GetType(Paths).Assembly.Location)
            End Get
        End Property
    End Class

    ''' <summary>Starts a program or opens a document/folder with the system's handler; a bare name is looked for in the installation folder first. Throws when nothing can be started.</summary>
    Public Shared Sub shellExecute(file As String, Optional arguments As String = Nothing, Optional workingDirectory As String = Nothing)
        If file <> "" AndAlso Path.GetFileName(file) = file AndAlso Directory.Exists(Paths.AlveNoInstallationDirectory) Then
            Dim hit = Directory.GetFileSystemEntries(Paths.AlveNoInstallationDirectory).FirstOrDefault(
                Function(p) String.Equals(Path.GetFileName(p), file, StringComparison.OrdinalIgnoreCase))
            If hit IsNot Nothing Then file = hit
        End If
        Dim psi As New ProcessStartInfo(file, arguments) With {.UseShellExecute = True}
        If workingDirectory <> "" Then psi.WorkingDirectory = workingDirectory
        Dim proc As Process
        Try
            proc = Process.Start(psi)
        Catch ex As ComponentModel.Win32Exception When Path.DirectorySeparatorChar = "/"c AndAlso (System.IO.File.Exists(file) OrElse Directory.Exists(file) OrElse file.Contains("://"))
            ' Mono on Linux does not hand documents, folders and URLs to the desktop's handler itself
            proc = Process.Start(New ProcessStartInfo("xdg-open", """" & file & """" & If(arguments <> "", " " & arguments, "")) With {.UseShellExecute = False})
        End Try
        If proc IsNot Nothing Then proc.Dispose()
    End Sub
End Class
