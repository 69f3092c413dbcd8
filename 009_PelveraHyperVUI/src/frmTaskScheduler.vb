''' <summary>
''' The account a scheduled task runs under: user name (DOMAIN\user) and password, asked for when
''' a data collector task is saved. OK needs a user name in that form and a password.
''' </summary>
Public Class frmTaskScheduler
    Inherits System.Windows.Forms.Form

    Protected WithEvents txtUserName As New TextBox With {.Left = 100, .Top = 15, .Width = 220, .Text = Environment.UserDomainName & "\" & Environment.UserName}
    Protected WithEvents txtPassword As New TextBox With {.Left = 100, .Top = 45, .Width = 220, .UseSystemPasswordChar = True}
    Protected WithEvents btnOK As New Button With {.Text = "OK", .Left = 165, .Top = 80, .Width = 75}
    Protected WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 245, .Top = 80, .Width = 75, .DialogResult = System.Windows.Forms.DialogResult.Cancel}

    Public ReadOnly Property UserName As String
        Get
            Return txtUserName.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property PassWord As String
        Get
            Return txtPassword.Text
        End Get
    End Property

    Public Sub New()
        Text = "Run Task As"
        ClientSize = New System.Drawing.Size(335, 115)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        Controls.AddRange(New Control() {New Label With {.Text = "User name:", .Left = 10, .Top = 18, .Width = 85},
                                         New Label With {.Text = "Password:", .Left = 10, .Top = 48, .Width = 85},
                                         txtUserName, txtPassword, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        If Not IsValidAccountName(UserName) Then
            MessageBox.Show("Enter a valid user name in domain\username format.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        ElseIf PassWord = "" Then
            MessageBox.Show("Password field cannot be empty.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            DialogResult = System.Windows.Forms.DialogResult.OK
        End If
    End Sub
End Class
