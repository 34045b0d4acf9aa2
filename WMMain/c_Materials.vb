Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>The material database wm-material.csv (semicolon-separated, first line the headings).</summary>
Public Class c_Materials
    ''' <summary>Shows the material table in a dialog; a missing or unreadable file gives a message.</summary>
    Public Sub showMaterialData()
        Dim fn = Path.Combine(Basics.Paths.AlveNoInstallationDirectory, "wm-material.csv")
        Dim lines As String()
        Try
            ' Blank lines are dropped first, so a file of only blank lines counts as empty and
            ' takes the same message path as a missing or unreadable one.
            lines = File.ReadAllLines(fn).Where(Function(l) l.Trim() <> "").ToArray()
            If lines.Length = 0 Then Throw New InvalidDataException("Die Datei ist leer.")
        Catch ex As Exception
            MsgBox("Die Materialdaten konnten nicht gelesen werden." & vbCrLf & fn & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Materialdatenbank")
            Return
        End Try
        Using f As New Form With {.Text = "Materialdatenbank", .ClientSize = New Size(760, 360), .StartPosition = FormStartPosition.CenterScreen}
            Dim grd As New DataGridView With {.Name = "grdMaterials", .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}
            ' The first non-blank line gives the columns, named col0, col1 and so on, with trimmed
            ' headings.
            For Each h In lines(0).Split(";"c)
                grd.Columns.Add("col" & grd.Columns.Count, h.Trim())
            Next
            For Each l In lines.Skip(1)
                ' Values are split on every semicolon with no quoting; fields beyond the column
                ' count are cut off by Take, and a shorter row leaves its last cells empty.
                grd.Rows.Add(l.Split(";"c).Select(Function(v) CObj(v.Trim())).Take(grd.Columns.Count).ToArray())
            Next
            Dim ok As New Button With {.Name = "btnOK", .Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            f.Controls.Add(grd)
            f.Controls.Add(ok)
            f.AcceptButton = ok
            ' OK serves as both accept and cancel button, so Enter and Esc both close the table.
            f.CancelButton = ok
            f.ShowDialog()
        End Using
    End Sub
End Class
