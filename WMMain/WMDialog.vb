Imports System.Drawing
Imports System.Windows.Forms

''' <summary>A simple dialog: rows of controls stacked top down, OK/Abbrechen; OK runs Check, whose message (if any) refuses.</summary>
Friend Class WMDialog
    Inherits Form
    Public Check As Func(Of String)
    Private y As Integer = 12

    Public Sub New(title As String)
        Text = title
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
    End Sub

    ''' <summary>Adds a control of height h spanning the dialog's width.</summary>
    Public Function Add(Of T As Control)(c As T, name As String, Optional h As Integer = 20) As T
        c.Name = name
        c.SetBounds(12, y, 396, h)
        Controls.Add(c)
        y += h + 6
        Return c
    End Function

    ''' <summary>Adds OK and Abbrechen and shows the dialog.</summary>
    Public Function Run() As DialogResult
        Dim ok As New Button With {.Name = "btnOK", .Text = "OK"}
        Dim cancel As New Button With {.Name = "btnCancel", .Text = "Abbrechen", .DialogResult = DialogResult.Cancel}
        ok.SetBounds(252, y + 6, 75, 25)
        cancel.SetBounds(333, y + 6, 75, 25)
        AddHandler ok.Click, Sub()
                                 Dim msg = If(Check Is Nothing, Nothing, Check())
                                 If msg Is Nothing Then DialogResult = DialogResult.OK Else MsgBox(msg, MsgBoxStyle.Exclamation, Text)
                             End Sub
        Controls.Add(ok)
        Controls.Add(cancel)
        AcceptButton = ok
        CancelButton = cancel
        ClientSize = New Size(420, y + 43)
        Return ShowDialog()
    End Function
End Class
