' Given a TreeViewItem, reports whether it is the last item in the ItemsControl that generated it;
' converting back always returns False.
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows

Public Class TreeViewLineConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim item As TreeViewItem = DirectCast(value, TreeViewItem)
        Dim ic As ItemsControl = ItemsControl.ItemsControlFromItemContainer(item)
        ' The container's index is compared with Items.Count - 1, so in a parent with three items
        ' only the one at index 2 returns True.
        Return ic.ItemContainerGenerator.IndexFromContainer(item) = ic.Items.Count - 1
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return False
    End Function
End Class
