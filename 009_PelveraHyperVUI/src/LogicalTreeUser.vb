Imports System.Windows
Imports System.Windows.Controls

Public Class LogicalTreeUser

    Private Sub New()
        ' Prevent instance creation for this class
    End Sub

    ''' <summary>
    '''  Visual tree parent search
    ''' </summary>
    ''' <typeparam name="TabItem">The type of visual parent we are interested in.</typeparam>
    ''' <param name="sender">The originating visual child node.</param>
    Public Shared Function FindVisualParent(Of TabItem As DependencyObject)(ByVal sender As DependencyObject) As TabItem

        ' Check if sender is nothing
        If sender Is Nothing Then
            Return Nothing
        End If

        ' Check if the the immediate parent is the specified type
        If TypeOf System.Windows.Media.VisualTreeHelper.GetParent(sender) Is TabItem Then

            ' The sender itself is never tested, so an element of the requested type returns its
            ' nearest matching ancestor, not itself.
            Return TryCast(System.Windows.Media.VisualTreeHelper.GetParent(sender), TabItem)
        End If

        ' Recurse up the tree
        Dim parent As DependencyObject = System.Windows.Media.VisualTreeHelper.GetParent(sender)
        ' Recursion stops at the tree root, where GetParent returns Nothing and the check above
        ' returns Nothing.
        Return FindVisualParent(Of TabItem)(parent)

    End Function
End Class
