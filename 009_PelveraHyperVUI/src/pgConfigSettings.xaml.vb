' A settings page that only initializes its XAML; its Loaded handler does nothing.
Imports System.Windows
Imports System.Windows.Controls


Public Class pgConfigSettings
    Inherits Page
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
    End Sub

End Class
