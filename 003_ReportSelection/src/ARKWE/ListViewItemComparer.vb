Namespace ARKWE
    ''' <summary>
    ''' Sorts ListView items by the text of one column, ignoring case, ascending or descending.
    ''' </summary>
    Public Class ListViewItemComparer
        Implements IComparer

        Private ReadOnly _column As Integer
        Private ReadOnly _order As SortOrder

        Public Sub New(ByVal column As Integer, ByVal order As SortOrder)
            _column = column
            _order = order
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim result As Integer = String.Compare(ColumnText(x), ColumnText(y), StringComparison.CurrentCultureIgnoreCase)
            Return If(_order = SortOrder.Descending, -result, result)
        End Function

        Private Function ColumnText(ByVal item As Object) As String
            Dim lvi As ListViewItem = DirectCast(item, ListViewItem)
            Return If(_column < lvi.SubItems.Count, lvi.SubItems(_column).Text, "")
        End Function
    End Class
End Namespace
