Imports System.IO

''' <summary>The registered user.</summary>
Public Class c_wmUser
    ''' <summary>The licence holder kept by an accepted registration; throws when there is none.</summary>
    Public ReadOnly Property licence As String
        Get
            Dim f = Path.Combine(DataDir(), "registration.txt")
            If Not File.Exists(f) Then Throw New InvalidOperationException("Keine Registrierung vorhanden.")
            Dim holder = File.ReadAllLines(f)(0).Trim()
            If holder = "" Then Throw New InvalidOperationException("Keine Registrierung vorhanden.")
            Return holder
        End Get
    End Property
End Class
