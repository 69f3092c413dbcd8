Namespace ReportSelection
    ''' <summary>
    ''' Find in a report grid: shows frmFindProgressDialog, whose first activation calls back
    ''' SearchGrid; every cell whose text contains the key (ignoring case) is coloured and the first
    ''' one becomes the current cell. Cancel in the dialog stops the search.
    ''' </summary>
    Public Class FindData
        Public Shared ReadOnly FoundColor As Color = Color.Yellow
        Private _grid As DataGridView
        Private _key As String
        Private _cancelled As Boolean
        Private WithEvents _dialog As ARKWE.frmFindProgressDialog

        ''' <summary>Cells found by the last search.</summary>
        Public ReadOnly Property FoundCount As Integer

        Public Sub FindDataInReport(ByVal dgGrid As DataGridView, ByVal SearchKey As String)
            _grid = dgGrid : _key = SearchKey : _cancelled = False
            _dialog = New ARKWE.frmFindProgressDialog
            _dialog.gProcessingInfo = New ARKWE.FindProcessingDialog With {.DataCollectorObject = Me}
            _dialog.lblOverallProcessDescription.Text = "Searching the report for '" & SearchKey & "'..."
            _dialog.ShowDialog()
            _dialog = Nothing
        End Sub

        Public Sub SearchGrid()
            _FoundCount = 0
            Dim firstCell As DataGridViewCell = Nothing
            For Each row As DataGridViewRow In _grid.Rows
                For Each cell As DataGridViewCell In row.Cells
                    If cell.Value IsNot Nothing AndAlso InStr(1, cell.Value.ToString(), _key, CompareMethod.Text) > 0 Then
                        cell.Style.BackColor = FoundColor
                        _FoundCount += 1
                        If firstCell Is Nothing Then firstCell = cell
                    End If
                Next
                System.Windows.Forms.Application.DoEvents()
                If _cancelled Then Exit For
            Next
            If firstCell IsNot Nothing AndAlso firstCell.Visible Then _grid.CurrentCell = firstCell
            If _dialog IsNot Nothing Then _dialog.Close()
            If _FoundCount = 0 AndAlso Not _cancelled Then MsgBox("'" & _key & "' was not found in the report.", MsgBoxStyle.Information, "ARKWE")
        End Sub

        Private Sub OnCancelClicked() Handles _dialog.OnCancelClicked
            _cancelled = True
        End Sub
    End Class
End Namespace
