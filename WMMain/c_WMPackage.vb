Imports System.IO

''' <summary>The package file wm-paket.bas in the installation folder.</summary>
Public Class c_WMPackage
    Private ReadOnly Property FileName As String
        Get
            Return Path.Combine(Basics.Paths.AlveNoInstallationDirectory, "wm-paket.bas")
        End Get
    End Property

    ''' <summary>The whole text of wm-paket.bas; empty when the file is missing.</summary>
    Public Function menustring() As String
        If Not File.Exists(FileName) Then Return String.Empty
        Return File.ReadAllText(FileName)
    End Function

    ''' <summary>The version of package pkg from its line "[pkg:pkg]version"; throws when the file or the line is missing.</summary>
    Public Function packageVersionString(pkg As Integer) As String
        Dim tag = "[pkg:" & pkg & "]"
        For Each ln In File.ReadAllLines(FileName)
            If ln.StartsWith(tag, StringComparison.OrdinalIgnoreCase) Then Return ln.Substring(tag.Length).Trim()
        Next
        Throw New InvalidDataException("Keine Versionsangabe für Paket " & pkg & " in " & FileName)
    End Function
End Class
