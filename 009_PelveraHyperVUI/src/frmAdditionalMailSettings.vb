''' <summary>
''' The e-mail settings dialog of exports and schedules: SMTP server and port, From address,
''' subject and body. OK needs a server and a From address.
''' </summary>
Public Class frmAdditionalMailSettings

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If txtMailserver.Text.Trim() = "" Then
            MessageBox.Show("Enter the SMTP server.", Me.Text)
        ElseIf txtFromAddress.Text.Trim() = "" Then
            MessageBox.Show("Enter the From address.", Me.Text)
        Else
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
