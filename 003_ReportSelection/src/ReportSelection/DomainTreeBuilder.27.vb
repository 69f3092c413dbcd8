' Custom-paints one DataGridView column so that runs of equal consecutive values look like one
' merged cell. Each routine takes the grid's cell-painting event arguments and acts only on cells
' of the given column below the header. It fills the background, draws a bottom grid line only
' where a run ends, draws the right grid line, writes the text only on the first row of a run, and
' sets e.Handled. Runs are found by comparing string forms with the rows above and below, and no
' state is kept between calls apart from the StopMerge assignment in MergeSelectedRow_orginal.
' MergeSelectedRowex compares only the painted column, MergeSelectedRow and MergeSelectedRowtest
' also end a run where any column to its left changes, and MergeSelectedRow_orginal checks the
' nearest left column and then column 0.
Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Merges on the painted column alone. With values A, A, B, row 0 shows A with no bottom line,
    ''' row 1 shows no text but gets a bottom line because B follows, and row 2 shows B with no
    ''' bottom line because it is the last row.
    ''' </summary>
    Public Sub MergeSelectedRowex(ByVal DataGridView As DataGridView, ByVal ColumnIndex As Integer, ByVal e As DataGridViewCellPaintingEventArgs)
        ' A runtime error, such as calling ToString on a Nothing value in a neighbouring row, does
        ' not abort the paint; execution continues with the next statement.
        On Error Resume Next
        ' Row index -1 is the column header, which keeps the grid's default painting. Cells in
        ' other columns are left untouched.
        If (e.ColumnIndex = ColumnIndex) And (e.RowIndex <> -1) Then   ' Only perform the merging
            ' Both brushes and the pen are created per cell and released by Using when that cell
            ' is done.
            Using gridBrush As Brush = New SolidBrush(DataGridView.GridColor), backColorBrush As Brush = New SolidBrush(e.CellStyle.BackColor)
                Using pen As Pen = New Pen(gridBrush)
                    ' Erase the cell.
                    e.Graphics.FillRectangle(backColorBrush, e.CellBounds)

                    '**********************************************************************
                    'in below conditions right border and top,bottom left were drawing..
                    If (e.RowIndex < DataGridView.Rows.Count - 1 AndAlso (DataGridView.Rows(e.RowIndex + 1).Cells(ColumnIndex).Value.ToString <> e.Value.ToString())) Then
                        ' The row below holds a different string, so the run ends here. The last
                        ' row never gets this line because the index test fails first.
                        e.Graphics.DrawLine(pen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)

                    End If
                    ' Every merged cell gets its right edge, drawn one pixel inside the bounds so
                    ' the next cell's fill does not cover it.
                    e.Graphics.DrawLine(pen, e.CellBounds.Right - 1, e.CellBounds.Top, e.CellBounds.Right - 1, e.CellBounds.Bottom)

                    ' Draw (only once) the value (if any) to the cell.
                    If (e.Value IsNot Nothing) Then
                        ' The empty Then branch leaves a repeated value blank. Convert.ToString
                        ' turns Nothing or DBNull in the row above into an empty string instead of
                        ' raising.
                        If (e.RowIndex > 0) AndAlso (Convert.ToString(DataGridView.Rows(e.RowIndex - 1).Cells(ColumnIndex).Value) = e.Value.ToString()) Then
                        Else
                            ' Add a bit of padding to the text so it does not
                            ' appear immediately next to the border.
                            e.Graphics.DrawString(e.Value, e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                        End If
                    End If
                    ' Marking the event handled stops the grid from painting its own text and full
                    ' borders over the merged look.
                    e.Handled = True
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Uses the same merge idea but trims values, also consults the column to the left and column
    ''' 0, and sets result to True when it draws a bottom line in the first border branch.
    ''' </summary>
    Public Sub MergeSelectedRow_orginal(ByVal DataGridView As DataGridView, ByVal ColumnIndex As Integer, ByVal e As DataGridViewCellPaintingEventArgs, Optional ByRef result As Boolean = False)

        Dim ExLeft, ExRight, ExTop, ExBottom As String
        Dim DblLeft, DblRight, DblTop, DblBottom As String
        Dim ex As Exception
        Dim iColor As System.Drawing.Color

        ' Reset first, so a caller passing a variable sees True only when this call drew the
        ' first-branch bottom line.
        result = False
        Try
            If (e.ColumnIndex = ColumnIndex) And (e.RowIndex <> -1) Then
                iColor = e.CellStyle.BackColor

                ' iColor holds the cell's own back colour, so merged cells keep their styled
                ' background.
                Using gridBrush As Brush = New SolidBrush(DataGridView.GridColor), backColorBrush As Brush = New SolidBrush(iColor)
                    Using pen As Pen = New Pen(gridBrush)
                        e.Graphics.FillRectangle(backColorBrush, e.CellBounds)

                        ' Empty strings rather than Nothing let missing or DBNull cells compare as
                        ' "" in the tests below.
                        ExLeft = "" : ExRight = "" : ExTop = "" : ExBottom = ""

                        ' This inner Try keeps a failed lookup in the border logic from skipping
                        ' the right border and the text drawn after it.
                        Try
                            '**********************************************************************
                            'in below conditions right border and top,bottom left were drawing..

                            If IsDBNull(e.Value) = False Then
                                ' A DBNull value leaves ExLeft as "", so it matches a neighbour
                                ' that is also DBNull.
                                ExLeft = Trim(e.Value.ToString)
                            End If
                            ' This read comes before the row-count test, so on the last row it
                            ' raises and the Catch skips the rest of the border block, leaving
                            ' that row without a bottom line.
                            ExRight = Trim(DataGridView.Rows(e.RowIndex + 1).Cells(ColumnIndex).Value.ToString)

                            ' Values are compared after Trim, so "X" and "X " count as the same
                            ' run.
                            If (e.RowIndex < DataGridView.Rows.Count - 1 AndAlso (ExRight <> ExLeft)) Then
                                If Not IsDBNull(ExRight) Or Not IsDBNull(ExLeft) Then
                                    e.Graphics.DrawLine(pen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)
                                    ' Only this branch reports through result; the bottom lines
                                    ' drawn in the Else branch leave it False.
                                    result = True
                                End If
                            Else
                                ' Reached when the next row repeats this value. The run is then
                                ' split only if the column immediately left changes, so this needs
                                ' a column to the left and a following row.
                                If e.ColumnIndex - 1 >= 0 AndAlso e.RowIndex + 1 <= DataGridView.Rows.Count - 1 Then
                                    If DataGridView.Rows(e.RowIndex + 1) IsNot Nothing AndAlso DataGridView.Rows(e.RowIndex + 1).Cells(ColumnIndex - 1) IsNot Nothing AndAlso IsDBNull(DataGridView.Rows(e.RowIndex + 1).Cells(ColumnIndex - 1).Value) = False Then
                                        ExTop = Trim(DataGridView.Rows(e.RowIndex + 1).Cells(ColumnIndex - 1).Value.ToString)
                                    End If

                                    If DataGridView.Rows(e.RowIndex).Cells(ColumnIndex - 1) IsNot Nothing AndAlso IsDBNull(DataGridView.Rows(e.RowIndex).Cells(ColumnIndex - 1).Value) = False Then
                                        ExBottom = Trim(DataGridView.Rows(e.RowIndex).Cells(ColumnIndex - 1).Value.ToString)
                                    End If

                                    ' Example: rows (N, X) and (S, X) with X in the painted column
                                    ' give ExTop "S" and ExBottom "N", so row 0 of the pair gets a
                                    ' bottom line.
                                    If ExTop <> ExBottom Then
                                        If Not (IsDBNull(ExTop) And IsDBNull(ExBottom)) Then
                                            e.Graphics.DrawLine(pen, e.CellBounds.Left, (e.CellBounds.Bottom - 1), (e.CellBounds.Right - 1), (e.CellBounds.Bottom - 1))
                                        End If
                                    Else
                                        ' The left column matches too, so column 0 decides. When
                                        ' both column 0 values are DBNull no line is drawn, and
                                        ' when they differ as strings the run ends here.
                                        If Not (IsDBNull(DataGridView.Rows(e.RowIndex + 1).Cells(0).Value) And IsDBNull(DataGridView.Rows(e.RowIndex).Cells(0).Value)) Then
                                            If DataGridView.Rows(e.RowIndex + 1).Cells(0).Value.ToString <> DataGridView.Rows(e.RowIndex).Cells(0).Value.ToString Then
                                                e.Graphics.DrawLine(pen, e.CellBounds.Left, (e.CellBounds.Bottom - 1), (e.CellBounds.Right - 1), (e.CellBounds.Bottom - 1))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex
                        End Try

                        ' Cleared so the text section below does not reuse the left-column values
                        ' read for the borders.
                        ExTop = "" : ExBottom = ""

                        ''***********************************************************************
                        'draw the right border of the cell

                        e.Graphics.DrawLine(pen, (e.CellBounds.Right - 1), e.CellBounds.Top, (e.CellBounds.Right - 1), e.CellBounds.Bottom)

                        ' A separate Try, so a failed lookup here still leaves e.Handled set
                        ' below.
                        Try
                            '***********************************************************************
                            ' Draw (only once) the value (if any) to the cell.
                            If IsDBNull(e.Value) = False Then
                                DblLeft = "" : DblRight = ""
                                ' DblLeft takes the trimmed value of the row above and stays "" on
                                ' row 0, so row 0 draws its text unless its own value trims to "".
                                If (e.RowIndex - 1 >= 0 AndAlso e.RowIndex - 1 < DataGridView.Rows.Count - 1) AndAlso (DataGridView.Rows(e.RowIndex - 1) IsNot Nothing AndAlso DataGridView.Rows(e.RowIndex - 1).Cells(ColumnIndex) IsNot Nothing AndAlso IsDBNull(DataGridView.Rows(e.RowIndex - 1).Cells(ColumnIndex).Value) = False) Then
                                    DblLeft = Trim(DataGridView.Rows(e.RowIndex - 1).Cells(ColumnIndex).Value.ToString)
                                End If
                                DblRight = Trim(e.Value.ToString())

                                ' This value repeats the row above. Whether it is shown again
                                ' depends on the column to the left, in the same way as the border
                                ' logic above.
                                If (e.RowIndex) >= 0 AndAlso DblLeft = DblRight Then
                                    If e.ColumnIndex - 1 >= 0 Then
                                        ExTop = "" : ExBottom = ""
                                        If e.RowIndex <= DataGridView.Rows.Count - 1 Then
                                            If (DataGridView.Rows(e.RowIndex - 1) IsNot Nothing AndAlso DataGridView.Rows(e.RowIndex - 1).Cells(ColumnIndex - 1) IsNot Nothing AndAlso IsDBNull(DataGridView.Rows(e.RowIndex - 1).Cells(ColumnIndex - 1).Value) = False) Then
                                                ExTop = Trim(DataGridView.Rows(e.RowIndex - 1).Cells(ColumnIndex - 1).Value.ToString)
                                            End If
                                        End If

                                        If ((DataGridView.Rows(e.RowIndex).Cells(ColumnIndex - 1) IsNot Nothing) AndAlso IsDBNull(DataGridView.Rows(e.RowIndex).Cells(ColumnIndex - 1).Value) = False) Then
                                            ExBottom = Trim(DataGridView.Rows(e.RowIndex).Cells(ColumnIndex - 1).Value.ToString)
                                        End If

                                        If Not IsDBNull(ExTop) Or Not IsDBNull(ExBottom) Then
                                            If ExTop <> ExBottom Then
                                                e.Graphics.DrawString(e.Value, e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                                                ' The left column changed between the two rows, so
                                                ' the text is redrawn as the start of a new group
                                                ' and StopMerge is set to True.
                                                StopMerge = True
                                            Else
                                                ' With the left column equal, column 0 decides: the
                                                ' text is shown only when column 0 differs from the
                                                ' row above.
                                                If Not (IsDBNull(DataGridView.Rows(e.RowIndex - 1).Cells(0).Value) And IsDBNull(DataGridView.Rows(e.RowIndex).Cells(0).Value)) Then
                                                    If DataGridView.Rows(e.RowIndex - 1).Cells(0).Value.ToString <> DataGridView.Rows(e.RowIndex).Cells(0).Value.ToString Then
                                                        e.Graphics.DrawString(e.Value, e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    If Not IsDBNull(DblLeft) Or Not IsDBNull(DblRight) Then
                                        ' The value differs from the row above, so this cell
                                        ' starts a run and shows its text.
                                        e.Graphics.DrawString(e.Value, e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                                    End If
                                End If
                            End If
                        Catch ex
                        End Try

                        ' Set inside the column test, so cells in other columns still get default
                        ' painting.
                        e.Handled = True
                    End Using
                End Using
            End If

            '***********************************************************************
            'if the current cell is being painted, its value is drawn again.
            If DataGridView.CurrentCell.ColumnIndex = e.ColumnIndex AndAlso DataGridView.CurrentCell.RowIndex = e.RowIndex AndAlso IsDBNull(DataGridView.CurrentCell.Value) = False Then
                ' This check is outside the column test, so it runs for whichever cell is current
                ' in any column. If the grid has no current cell, the access raises and the outer
                ' Catch ends the call silently.
                e.Graphics.DrawString(DataGridView.CurrentCell.Value, e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
            End If
        Catch ex
        End Try
    End Sub

    ''' <summary>
    ''' Works like MergeSelectedRow, with two differences: DBNull cells are left to default
    ''' painting, and the current cell gets a light blue background with its value drawn again at
    ''' the end.
    ''' </summary>
    Public Sub MergeSelectedRowtest(ByVal DGridView As DataGridView, ByVal ColumnIndex As Integer, ByVal e As DataGridViewCellPaintingEventArgs)
        On Error Resume Next
        If (e.ColumnIndex = ColumnIndex) And (e.RowIndex <> -1) Then   ' Only perform the merging
            ' A DBNull cell skips everything here, including e.Handled, so the grid paints it
            ' normally.
            If Not IsDBNull(e.Value) Then
                Dim iColor As System.Drawing.Color
                iColor = e.CellStyle.BackColor
                If DGridView.CurrentCell.ColumnIndex = e.ColumnIndex AndAlso DGridView.CurrentCell.RowIndex = e.RowIndex Then
                    ' Only the background changes for the current cell; borders and text follow
                    ' the same merge rules.
                    iColor = Color.LightBlue
                End If
                Using gridBrush As Brush = New SolidBrush(DGridView.GridColor), backColorBrush As Brush = New SolidBrush(iColor)
                    Using pen As Pen = New Pen(gridBrush)
                        ' Erase the cell.
                        e.Graphics.FillRectangle(backColorBrush, e.CellBounds)

                        '**************************************************************************************
                        ' Draw the bottom border of the cell
                        If (e.RowIndex < DGridView.Rows.Count - 1 AndAlso (DGridView.Rows(e.RowIndex + 1).Cells(ColumnIndex).Value.ToString <> e.Value.ToString)) Then
                            ' Same end-of-run test as in MergeSelectedRowex. ToString on a Nothing
                            ' value raises and is passed over by On Error Resume Next.
                            e.Graphics.DrawLine(pen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)
                        End If

                        '**************************************************************************************
                        ' Draw the left border of the cell if it isn't the first column
                        Dim LeftColumn As Integer
                        If e.ColumnIndex > 0 Then
                            ' Walks the left columns from nearest to column 0. The first one that
                            ' differs between this row and the next draws the bottom line and
                            ' stops the loop, so a child run always ends where a parent run ends.
                            For LeftColumn = ColumnIndex - 1 To 0 Step -1
                                If (e.RowIndex < DGridView.Rows.Count - 1 AndAlso e.ColumnIndex > 0 AndAlso (DGridView.Rows(e.RowIndex + 1).Cells(LeftColumn).Value.ToString <> DGridView.Rows(e.RowIndex).Cells(LeftColumn).Value.ToString)) Then
                                    e.Graphics.DrawLine(pen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)
                                    Exit For
                                End If
                            Next
                        End If

                        '**************************************************************************************
                        'Draw the right border of the cell
                        e.Graphics.DrawLine(pen, e.CellBounds.Right - 1, e.CellBounds.Top, e.CellBounds.Right - 1, e.CellBounds.Bottom)

                        '**************************************************************************************
                        ' Draw (only once) the value (if any) to the cell.
                        If e.Value IsNot Nothing Then
                            ' A value equal to the row above is left blank here; the block below
                            ' may still draw it.
                            If (e.RowIndex > 0 AndAlso (Convert.ToString(DGridView.Rows(e.RowIndex - 1).Cells(ColumnIndex).Value) = e.Value.ToString)) Then
                            Else
                                ' Add a bit of padding to the text so it does not
                                ' appear immediately next to the border.
                                e.Graphics.DrawString(e.Value, e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)

                            End If

                            ' This test requires the value to repeat the row above, which is
                            ' exactly the case where the block above drew nothing, so the text is
                            ' never drawn twice by these two blocks.
                            If e.ColumnIndex > 0 AndAlso e.RowIndex <= DGridView.Rows.Count - 1 AndAlso e.RowIndex > 0 AndAlso Convert.ToString(DGridView.Rows(e.RowIndex - 1).Cells(ColumnIndex).Value) = e.Value.ToString Then
                                ' Equal left-hand columns are skipped with Continue For. The first
                                ' one that differs from the row above draws the text, so a
                                ' repeated value that starts a new parent group is still shown.
                                For LeftColumn = ColumnIndex - 1 To 0 Step -1
                                    If (e.RowIndex > 0 AndAlso (DGridView.Rows(e.RowIndex - 1).Cells(LeftColumn).Value.ToString = DGridView.Rows(e.RowIndex).Cells(LeftColumn).Value.ToString)) Then
                                        Continue For
                                    Else
                                        ' Add a bit of padding to the text so it does not
                                        ' appear immediately next to the border.
                                        e.Graphics.DrawString(e.Value, e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                                        Exit For
                                    End If
                                Next
                            End If

                        End If

                        ' Set before the current-cell redraw below, which draws directly on
                        ' e.Graphics after the brushes are released.
                        e.Handled = True
                    End Using
                End Using

                If DGridView.CurrentCell.ColumnIndex = e.ColumnIndex AndAlso DGridView.CurrentCell.RowIndex = e.RowIndex Then
                    If Not IsDBNull(DGridView.CurrentCell.Value) Then
                        ' Draws the current cell's value even when the merge rules left it blank,
                        ' so the selected cell always shows its text.
                        e.Graphics.DrawString(DGridView.CurrentCell.Value, e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The full merge rule on the painted column and every column to its left. Example: with
    ''' columns Region and City and rows (N, X), (N, X), (S, X), City shows X on rows 0 and 2, and
    ''' row 1 gets a bottom line because Region changes after it.
    ''' </summary>
    Public Sub MergeSelectedRow(ByVal DGridView As DataGridView, ByVal ColumnIndex As Integer, ByVal e As DataGridViewCellPaintingEventArgs)
        On Error Resume Next
        If (e.ColumnIndex = ColumnIndex) And (e.RowIndex <> -1) Then   ' Only perform the merging
            Using gridBrush As Brush = New SolidBrush(DGridView.GridColor), backColorBrush As Brush = New SolidBrush(e.CellStyle.BackColor)
                Using pen As Pen = New Pen(gridBrush)

                    ' Erase the cell.
                    e.Graphics.FillRectangle(backColorBrush, e.CellBounds)

                    '**************************************************************************************
                    ' Draw the bottom border of the cell
                    If (e.RowIndex < DGridView.Rows.Count - 1 AndAlso (DGridView.Rows(e.RowIndex + 1).Cells(ColumnIndex).Value.ToString <> e.Value.ToString)) Then
                        ' Ends the run where the painted column's value changes in the next row.
                        ' The left-column loop below can add the same line when a parent column
                        ' changes.
                        e.Graphics.DrawLine(pen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)
                    End If

                    '**************************************************************************************
                    ' Draw the left border of the cell if it isn't the first column
                    Dim LeftColumn As Integer
                    ' e.ColumnIndex equals ColumnIndex here, so column 0 has no left columns and
                    ' skips the loop.
                    If e.ColumnIndex > 0 Then
                        For LeftColumn = ColumnIndex - 1 To 0 Step -1
                            ' The same line may already have been drawn above; drawing it again
                            ' changes nothing visible.
                            If (e.RowIndex < DGridView.Rows.Count - 1 AndAlso e.ColumnIndex > 0 AndAlso (DGridView.Rows(e.RowIndex + 1).Cells(LeftColumn).Value.ToString <> DGridView.Rows(e.RowIndex).Cells(LeftColumn).Value.ToString)) Then
                                e.Graphics.DrawLine(pen, e.CellBounds.Left, e.CellBounds.Bottom - 1, e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)
                                Exit For
                            End If
                        Next
                    End If

                    '**************************************************************************************
                    'Draw the right border of the cell
                    e.Graphics.DrawLine(pen, e.CellBounds.Right - 1, e.CellBounds.Top, e.CellBounds.Right - 1, e.CellBounds.Bottom)

                    '**************************************************************************************
                    ' Draw (only once) the value (if any) to the cell.
                    If e.Value IsNot Nothing Then
                        ' Convert.ToString makes a Nothing or DBNull value in the row above
                        ' compare as "".
                        If (e.RowIndex > 0 AndAlso (Convert.ToString(DGridView.Rows(e.RowIndex - 1).Cells(ColumnIndex).Value) = e.Value.ToString)) Then
                        Else
                            ' Add a bit of padding to the text so it does not
                            ' appear immediately next to the border.
                            e.Graphics.DrawString(e.Value, e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)

                        End If

                        ' Only true when the value repeats the row above, which is the case the
                        ' previous block left blank.
                        If e.ColumnIndex > 0 AndAlso e.RowIndex <= DGridView.Rows.Count - 1 AndAlso e.RowIndex > 0 AndAlso Convert.ToString(DGridView.Rows(e.RowIndex - 1).Cells(ColumnIndex).Value) = e.Value.ToString Then
                            For LeftColumn = ColumnIndex - 1 To 0 Step -1
                                ' Only a value repeated from the row above reaches this test, and
                                ' the Else branch draws it when a left column changes.
                                If (e.RowIndex > 0 AndAlso (DGridView.Rows(e.RowIndex - 1).Cells(LeftColumn).Value.ToString = DGridView.Rows(e.RowIndex).Cells(LeftColumn).Value.ToString)) Then
                                    Continue For
                                Else
                                    ' Add a bit of padding to the text so it does not
                                    ' appear immediately next to the border.
                                    e.Graphics.DrawString(e.Value, e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, e.CellBounds.Y + 5, StringFormat.GenericDefault)
                                    Exit For
                                End If
                            Next
                        End If

                    End If

                    ' Without this the grid would paint the cell again with its normal text and
                    ' borders, undoing the merge.
                    e.Handled = True
                End Using
            End Using
        End If
    End Sub

End Module
End Namespace
