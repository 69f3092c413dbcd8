Namespace ReportSelection
    ''' <summary>
    ''' Filters the report on screen: one condition on one column (equals, not equal, contains,
    ''' starts with, greater or less than), applied to the rows already shown, in the report list
    ''' of ReportWindowCntrl or, when objFormFilter is set, in the grid of that report form. Clear
    ''' shows every row again.
    ''' </summary>
    Public Class FilterForm
        Inherits System.Windows.Forms.Form

        ''' <summary>True while the report on screen shows filtered rows.</summary>
        Public Shared blnFilterApplied As Boolean
        ''' <summary>The WinForms report form whose grid is filtered; Nothing for the report list.</summary>
        Public objFormFilter As Object

        Friend WithEvents cboColumn As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(12, 28), .Width = 170}
        Friend WithEvents cboOperator As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(190, 28), .Width = 110}
        Friend WithEvents txtValue As New TextBox With {.Location = New Point(308, 28), .Width = 170}
        Friend WithEvents cmdApply As New Button With {.Text = "&Apply", .Location = New Point(240, 66)}
        Friend WithEvents cmdClear As New Button With {.Text = "C&lear", .Location = New Point(320, 66)}
        Friend WithEvents cmdCancel As New Button With {.Text = "&Cancel", .Location = New Point(400, 66), .DialogResult = DialogResult.Cancel}

        Public Shared ReadOnly Operators() As String = {"Equals", "Not equal to", "Contains", "Starts with", "Greater than", "Less than"}

        Public Sub New()
            Controls.AddRange(New Control() {New Label With {.Text = "Column", .Location = New Point(12, 10), .AutoSize = True}, New Label With {.Text = "Condition", .Location = New Point(190, 10), .AutoSize = True}, New Label With {.Text = "Value", .Location = New Point(308, 10), .AutoSize = True}, cboColumn, cboOperator, txtValue, cmdApply, cmdClear, cmdCancel})
            cboOperator.Items.AddRange(Operators)
            cboOperator.SelectedIndex = 0
            AcceptButton = cmdApply : CancelButton = cmdCancel
            ClientSize = New Size(490, 100)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False : MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            Name = "frmFilter" : Text = "Filter"
        End Sub

        ''' <summary>The rows on screen: the report list's items or the report form's grid.</summary>
        Public Shared Function ShownRows(ByVal objReportForm As Object) As DataView
            If objReportForm Is Nothing Then Return ListRows()
            Dim grid As DataGridView = FindGrid(DirectCast(objReportForm, Control))
            If grid Is Nothing Then Return Nothing
            If TypeOf grid.DataSource Is DataTable Then Return DirectCast(grid.DataSource, DataTable).DefaultView
            Return TryCast(grid.DataSource, DataView)
        End Function

        ''' <summary>The report list's rows (a method of its own: WPF types load only when it runs).</summary>
        Private Shared Function ListRows() As DataView
            Return TryCast(ReportViews.lstView.ItemsSource, DataView)
        End Function

        Private Shared Function FindGrid(ByVal parent As Control) As DataGridView
            For Each c As Control In parent.Controls
                If TypeOf c Is DataGridView AndAlso DirectCast(c, DataGridView).DataSource IsNot Nothing Then Return DirectCast(c, DataGridView)
                Dim found As DataGridView = FindGrid(c)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The DataView row filter for one condition; the value is quoted for the expression
        ''' (quotes doubled, wildcards escaped), so it is always compared as text.
        ''' </summary>
        Public Shared Function BuildRowFilter(ByVal strColumn As String, ByVal intOperator As Integer, ByVal strValue As String) As String
            Dim strCol As String = "Convert([" & strColumn.Replace("]", "\]") & "], 'System.String')"
            Dim strText As String = strValue.Replace("'", "''")
            Dim strLike As String = System.Text.RegularExpressions.Regex.Replace(strText, "[\*%\[\]]", "[$0]")
            Select Case intOperator
                Case 0 : Return strCol & " = '" & strText & "'"
                Case 1 : Return strCol & " <> '" & strText & "'"
                Case 2 : Return strCol & " LIKE '*" & strLike & "*'"
                Case 3 : Return strCol & " LIKE '" & strLike & "*'"
                Case 4 : Return strCol & " > '" & strText & "'"
                Case Else : Return strCol & " < '" & strText & "'"
            End Select
        End Function

        Private Sub FilterForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            Dim view As DataView = ShownRows(objFormFilter)
            If view Is Nothing Then Exit Sub
            For Each col As DataColumn In view.Table.Columns
                cboColumn.Items.Add(col.ColumnName)
            Next
            If cboColumn.Items.Count > 0 Then cboColumn.SelectedIndex = 0
        End Sub

        Private Sub cmdApply_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdApply.Click
            Dim view As DataView = ShownRows(objFormFilter)
            If view Is Nothing OrElse cboColumn.SelectedIndex < 0 Then Close() : Exit Sub
            view.RowFilter = BuildRowFilter(cboColumn.Text, cboOperator.SelectedIndex, txtValue.Text)
            blnFilterApplied = True
            If objFormFilter Is Nothing Then BuiltinReportForm.CollectedRecordCount = view.Count
            DialogResult = DialogResult.OK
            Close()
        End Sub

        Private Sub cmdClear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClear.Click
            Dim view As DataView = ShownRows(objFormFilter)
            If view IsNot Nothing Then
                view.RowFilter = ""
                If objFormFilter Is Nothing Then BuiltinReportForm.CollectedRecordCount = view.Count
            End If
            blnFilterApplied = False
            DialogResult = DialogResult.OK
            Close()
        End Sub
    End Class

    ''' <summary>
    ''' Chooses which columns of the report on screen are shown: the report list's columns in
    ''' ReportWindowCntrl or, when objFormCustomize is set, the grid columns of that report form.
    ''' </summary>
    Public Class CustomizeForm
        Inherits System.Windows.Forms.Form

        ''' <summary>True while some column of the report list is hidden.</summary>
        Public Shared ViewCustomized As Boolean
        ''' <summary>The WinForms report form whose grid is customised; Nothing for the report list.</summary>
        Public objFormCustomize As Object

        Friend WithEvents lstColumns As New CheckedListBox With {.Location = New Point(12, 12), .Size = New Size(260, 220), .CheckOnClick = True}
        Friend WithEvents cmdOK As New Button With {.Text = "&OK", .Location = New Point(116, 242)}
        Friend WithEvents cmdCancel As New Button With {.Text = "&Cancel", .Location = New Point(197, 242), .DialogResult = DialogResult.Cancel}

        Public Sub New()
            Controls.AddRange(New Control() {lstColumns, cmdOK, cmdCancel})
            AcceptButton = cmdOK : CancelButton = cmdCancel
            ClientSize = New Size(284, 276)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False : MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            Name = "frmCustomView" : Text = "Customize View"
        End Sub

        Private Function ListColumns() As System.Windows.Controls.GridView
            Return TryCast(ReportViews.lstView.View, System.Windows.Controls.GridView)
        End Function

        Private Function GridColumns() As DataGridViewColumnCollection
            For Each c As Control In FindAll(DirectCast(objFormCustomize, Control))
                If TypeOf c Is DataGridView AndAlso DirectCast(c, DataGridView).Columns.Count > 0 Then Return DirectCast(c, DataGridView).Columns
            Next
            Return Nothing
        End Function

        Private Shared Function FindAll(ByVal parent As Control) As List(Of Control)
            Dim all As New List(Of Control)
            For Each c As Control In parent.Controls
                all.Add(c) : all.AddRange(FindAll(c))
            Next
            Return all
        End Function

        Private Sub CustomizeForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            If objFormCustomize IsNot Nothing Then
                Dim cols As DataGridViewColumnCollection = GridColumns()
                If cols Is Nothing Then Exit Sub
                For Each col As DataGridViewColumn In cols
                    lstColumns.Items.Add(col.HeaderText, col.Visible)
                Next
            Else
                LoadListColumns()
            End If
        End Sub

        ''' <summary>The report list's columns (methods of their own: WPF types load only when they run).</summary>
        Private Sub LoadListColumns()
            If ListColumns() Is Nothing Then Exit Sub
            For Each col As System.Windows.Controls.GridViewColumn In ListColumns().Columns
                lstColumns.Items.Add(CStr(col.Header), col.Width <> 0)
            Next
        End Sub

        Private Sub SaveListColumns()
            If ListColumns() Is Nothing Then Exit Sub
            Dim blnHidden As Boolean = False
            For i As Integer = 0 To lstColumns.Items.Count - 1
                Dim col As System.Windows.Controls.GridViewColumn = ListColumns().Columns(i)
                If lstColumns.GetItemChecked(i) Then
                    If col.Width = 0 Then col.Width = Double.NaN
                Else
                    col.Width = 0 : blnHidden = True
                End If
            Next
            ViewCustomized = blnHidden
        End Sub

        Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
            If objFormCustomize IsNot Nothing Then
                Dim cols As DataGridViewColumnCollection = GridColumns()
                For i As Integer = 0 To lstColumns.Items.Count - 1
                    cols(i).Visible = lstColumns.GetItemChecked(i)
                Next
            Else
                SaveListColumns()
            End If
            DialogResult = DialogResult.OK
            Close()
        End Sub
    End Class
End Namespace
