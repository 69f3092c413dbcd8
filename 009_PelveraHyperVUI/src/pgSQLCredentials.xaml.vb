''' <summary>
''' The settings' SQL Server credentials page; userPassword holds the password of the chosen login.
''' </summary>
Partial Public Class pgSQLCredentials
    Inherits System.Windows.Controls.Page

    Public userPassword As String

    Private Sub eog_PasswordChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles eog.PasswordChanged
        userPassword = eog.Password
    End Sub
End Class
