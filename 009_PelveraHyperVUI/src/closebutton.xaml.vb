Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class CloseButton
 Inherits UserControl
    Dim MyActions As IActions
    ''' <summary>
    ''' Both fields start as fresh, unattached instances, so a click removes nothing until the owner
    ''' assigns the real tab and its TabControl.
    ''' </summary>
    Public tbItem As TabItem = New TabItem
    Public tempTabControl As TabControl = New TabControl
    Public Sub New(ByVal action As IActions)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Same sizing as the other constructor; keep the two in step.
        CLOSE_IMAGE.Width = 7
        CLOSE_IMAGE.Fill = Brushes.Black
        btnClose.Width = 14
        btnClose.Height = 14
        MyActions = action
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        CLOSE_IMAGE.Width = 7
        CLOSE_IMAGE.Fill = Brushes.Black
        btnClose.Width = 14
        btnClose.Height = 14
    End Sub
    Public Sub btnClose_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            ' A closed live monitor tab stops its timer and workers as it unloads.
            If TypeOf tbItem.Content Is MointorReport Then DirectCast(tbItem.Content, MointorReport).blntabClose = True
            ' Any error from Remove is swallowed, so the tab simply stays open.
            tempTabControl.Items.Remove(tbItem)
        Catch ex As Exception
        End Try
    End Sub
End Class
