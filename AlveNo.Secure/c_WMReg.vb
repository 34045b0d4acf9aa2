Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>Machine fingerprint and the registration dialog.</summary>
Public Class c_WMReg
    ''' <summary>The application id shown in and sent by the registration.</summary>
    Public appId As String = ""

    ''' <summary>A stable code of this machine, "XXXX-XXXX-XXXX-XXXX".</summary>
    Public Function getFingerprintCode() As String
        ' The fingerprint text joins machine name, processor count and OS version string, plus
        ' /etc/machine-id where that file exists, so a change to any of these gives another code.
        Dim s = Environment.MachineName & "|" & Environment.ProcessorCount & "|" & Environment.OSVersion.VersionString
        If File.Exists("/etc/machine-id") Then s &= "|" & File.ReadAllText("/etc/machine-id").Trim()
        ' Only the first 8 bytes of the SHA-256 hash are used; BitConverter gives "A1-B2-…", and
        ' dropping the dashes leaves 16 upper-case hex digits, split as e.g. "A1B2C3D4E5F60718" to
        ' "A1B2-C3D4-E5F6-0718".
        Dim h = Security.Cryptography.SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(s))
        Dim hex = BitConverter.ToString(h, 0, 8).Replace("-", "")
        Return hex.Substring(0, 4) & "-" & hex.Substring(4, 4) & "-" & hex.Substring(8, 4) & "-" & hex.Substring(12, 4)
    End Function

    ''' <summary>Shows the registration dialog (modal when True); an accepted key is kept for c_wmUser.licence.</summary>
    Public Sub userInterface(modal As Boolean)
        Dim f As New Form With {.Text = "AlveNo Registrierung", .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False, .MinimizeBox = False, .StartPosition = FormStartPosition.CenterScreen, .ClientSize = New Size(420, 215)}
        ' y is captured by add and grows by 30 per row, so the four rows sit at 12, 42, 72 and 102
        ' and the status label lands at 132, above the buttons at 176.
        Dim y = 12
        Dim add = Function(caption As String, name As String, ro As Boolean, value As String) As TextBox
                      f.Controls.Add(New Label With {.Text = caption, .Location = New Point(12, y + 3), .AutoSize = True})
                      Dim t As New TextBox With {.Name = name, .ReadOnly = ro, .Text = value, .Location = New Point(130, y), .Width = 275}
                      f.Controls.Add(t)
                      y += 30
                      Return t
                  End Function
        Dim txtAppId = add("Anwendung:", "txtAppId", True, appId)
        Dim txtFp = add("Rechnerkennung:", "txtFingerprint", True, getFingerprintCode())
        Dim txtHolder = add("Lizenznehmer:", "txtHolder", False, "")
        Dim txtKey = add("Lizenzschlüssel:", "txtKey", False, "")
        Dim lblStatus As New Label With {.Name = "lblStatus", .Location = New Point(12, y), .Size = New Size(395, 36)}
        Dim btnRegister As New Button With {.Name = "btnRegister", .Text = "Registrieren", .Location = New Point(214, 176), .Width = 95}
        Dim btnClose As New Button With {.Name = "btnClose", .Text = "Schließen", .Location = New Point(315, 176), .Width = 90, .DialogResult = DialogResult.Cancel}
        f.Controls.AddRange({lblStatus, btnRegister, btnClose})
        f.CancelButton = btnClose
        AddHandler btnRegister.Click,
            Sub()
                If txtKey.Text.Trim() = "" Then
                    MsgBox("Bitte geben Sie einen Lizenzschlüssel ein.", MsgBoxStyle.Exclamation, "Registrierung")
                    Return
                End If
                Dim answer As String
                Try
                    ' Only the first line of the answer counts, trimmed; any exception, including
                    ' a missing ALVENO_SERVER, a timeout or an HTTP error status, is shown as an
                    ' unreachable server and leaves the dialog open for another try.
                    answer = Lines(Ask("register", "appid", appId, "holder", txtHolder.Text.Trim(), "key", txtKey.Text.Trim(), "fingerprint", txtFp.Text))(0).Trim()
                Catch ex As Exception
                    lblStatus.Text = "Der Lizenzserver ist nicht erreichbar."
                    Return
                End Try
                If answer.StartsWith("OK") Then
                    ' c_wmUser.licence reads the first line as the holder, so the order holder,
                    ' key, appId, fingerprint, sortable timestamp must be kept.
                    File.WriteAllLines(Path.Combine(DataDir(), "registration.txt"), {txtHolder.Text.Trim(), txtKey.Text.Trim(), appId, txtFp.Text, Date.Now.ToString("s")})
                    lblStatus.Text = "Registrierung erfolgreich."
                    ' Setting DialogResult ends ShowDialog for the modal form, but a form opened
                    ' with Show stays open, hence the explicit Close.
                    f.DialogResult = DialogResult.OK
                    If Not modal Then f.Close()
                Else
                    ' An answer "REFUSED key expired" shows just "key expired"; any answer with
                    ' another prefix is shown whole.
                    lblStatus.Text = "Registrierung abgelehnt: " & If(answer.StartsWith("REFUSED"), answer.Substring(7).Trim(), answer)
                End If
            End Sub
        If modal Then
            f.ShowDialog()
            ' ShowDialog does not dispose the form, so the modal path disposes it here; a modeless
            ' form is disposed when it closes.
            f.Dispose()
        Else
            f.Show()
        End If
    End Sub
End Class
