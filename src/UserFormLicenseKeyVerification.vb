''' <summary>
''' Dialog that closes with an OK result only when the license key box holds non-blank text,
''' otherwise turning the box red; Cancel closes with a Cancel result.
''' </summary>
Public Class UserFormLicenseKeyVerification

    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        Dim proceed As Boolean = False
        ' Trim makes a key of only spaces count as empty.
        If TextBoxLicenseKey.Text.Trim.Length > 0 Then proceed = True

        If proceed Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            TextBoxLicenseKey.BackColor = Color.Red
        End If
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
