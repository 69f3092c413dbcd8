Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ReportsNewWindow

    ''' <summary>
    ''' One host row under the domain node, checked to be added, with the domain and credentials it
    ''' was listed with in its Tag, as Host_Checked hands them on.
    ''' </summary>
    Private Sub AddHostNode(ByVal objDomainNode As TreeViewItem, ByVal strDomain As String, ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal blnIsLocal As Boolean)
        Dim objHeader As New StackPanel With {.Orientation = Orientation.Horizontal}
        Dim chkHost As New CheckBox With {.Height = 15, .Content = strHostName, .Margin = New Thickness(5, 0, 0, 0)}
        AddHandler chkHost.Checked, New RoutedEventHandler(AddressOf Host_Checked)
        AddHandler chkHost.Unchecked, New RoutedEventHandler(AddressOf Host_Unchecked)
        chkHost.Tag = New String() {strDomain, strUserName, strPassword, CStr(blnIsLocal)}
        objHeader.Children.Add(chkHost)
        objDomainNode.Items.Add(New TreeViewItem With {.Header = objHeader, .Tag = "HOST", .Margin = New Thickness(4)})
    End Sub

End Class
