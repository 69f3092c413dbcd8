Option Strict Off
Option Explicit On

Imports WelraTor
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows.Forms
Imports System.Drawing
Namespace Global.Utilities
Friend Class ErrorStatusForm
    Inherits System.Windows.Forms.Form
    ' Flag to check if error screen is invoked from custom menu
    Dim bCallFromMenu As Boolean
    ' Set once the error list has been loaded for this form
    Dim bErrorsLoaded As Boolean
    ' Name of the database
    Public mstr_DbName As String
    ' Name of the tabe containing error details
    Public mstr_ErrorTableName As String
    Private Const sHeaderString As String = "Unable to collect the following information:"

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        Me.Close()
        Me.Refresh()
    End Sub

    Private Sub cmdSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSave.Click
        '<EhHeader>
        On Error GoTo cmdSave_Click_Err
        '</EhHeader>
        Dim sFileName As String
        Dim sMsg As String
        Dim fhFile As Short
        Dim col As Short
        Dim row As Short
        Dim objTemp As Object
        Dim sCell As String

        ' The file name is the current day_month_year_hour_minute_second in the application path.
        ' Two saves in the same second share a name.
        sFileName = DatabaseHelpers.GStr_AppPath & Format(Now, "dd_MM_yy_HH_mm_ss") & ".csv"

        fhFile = FreeFile()

        ' A file left by an earlier save in the same second is deleted first.
        If Len(Dir(sFileName)) <> 0 Then
            Kill(sFileName)
        End If

        'Open the new (blank) file
        FileOpen(fhFile, sFileName, OpenMode.Output)

        'Print the Heading
        sMsg = "Admin Report Kit for Windows Enterprise" & Space(1) & "(ARKWE) v9.0"
        PrintLine(fhFile, sMsg)
        PrintLine(fhFile, "-----------------------------------------------------------------------------------------------------------")
        PrintLine(fhFile, "Copyright © 1999-2019 Pelvera Software Systems Private Limited. All Rights Reserved.")
        PrintLine(fhFile, "-----------------------------------------------------------------------------------------------------------")

        PrintLine(fhFile, "Current Server   : " & Environ("COMPUTERNAME"))
        PrintLine(fhFile, "Operating System : " & My.Computer.Info.OSFullName)
        PrintLine(fhFile, "-----------------------------------------------------------------------------------------------------------")
        PrintLine(fhFile, "Date             : " & Format(Today, "MM-dd-yyyy"))
        PrintLine(fhFile, "Time             : " & Format(TimeOfDay, "HH:mm:ss"))
        PrintLine(fhFile, "-----------------------------------------------------------------------------------------------------------")

        With Me.GrdErr
            For row = 0 To .RowCount - 1
                For col = 0 To .ColumnCount - 1
                    ' Every value is followed by a comma, so each line ends with one. The raw cell
                    ' values are written, so merged repeats appear in full in the file.
                    ' A value holding a comma, quote or line break is quoted, with its quotes doubled.
                    sCell = .Rows(row).Cells(col).Value & ""
                    If sCell.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then sCell = """" & Replace(sCell, """", """""") & """"
                    Print(fhFile, sCell & ",")
                Next col
                'end each row with line feed
                PrintLine(fhFile, "")
            Next row

        End With

        '<ExitHeader>
cmdSave_Click_Exit:
        ' fhFile is still 0 if the error came before FreeFile, and then nothing is closed.
        If fhFile > 0 Then FileClose(fhFile)
        objTemp = Nothing
        ' The form closes after a save, whether or not the save succeeded.
        Me.Close()
        Me.Refresh()
        Exit Sub
        '</ExitHeader>
cmdSave_Click_Err:
        MsgBox("The following error occurred saving the report status:" & vbCrLf & Err.Description, MsgBoxStyle.Exclamation, "ARKWE")
        Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "frmErrMsg", "cmdSave")
        Resume cmdSave_Click_Exit
    End Sub

    Private Sub frmErrorMsg_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        ' Activated fires on every activation, but the list is loaded only on the first one.
        If bCallFromMenu OrElse bErrorsLoaded Then Exit Sub
        bErrorsLoaded = True
        Me.Refresh()
        LoadErrorInfo()
        lblDescription.Text = sHeaderString
    End Sub

    Private Sub frmErrorMsg_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        bCallFromMenu = False
        lblDescription.Text = "Loading report status..."
        GrdErr.ColumnCount = 0
        ' Setting ColumnCount to 0 and then 3 replaces the two designer columns with three new
        ' ones. SetupGrid and the loader index columns 0 to 2.
        GrdErr.ColumnCount = 3
        SetupGrid()

        Me.Text = "ARKWE"

    End Sub
    Private Sub LoadErrorInfo()
        '<EhHeader>
        On Error GoTo LoadErrorInfo_Err
        '</EhHeader>
        Dim cnErrorInfo As Object
        Dim rsErrorInfo As Object

        cnErrorInfo = Nothing
        rsErrorInfo = Nothing

        ' Clearing first makes each reload replace the rows instead of appending to them.
        GrdErr.Rows.Clear()

        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
            cnErrorInfo = CreateObject("ADODB.Connection")
            rsErrorInfo = CreateObject("ADODB.Recordset")

            cnErrorInfo.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mstr_DbName)
        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
            Call ARKWECommon.mGlob.OpenDBConnectionEx(cnErrorInfo, mstr_DbName)
        End If

        If cnErrorInfo.State Then

            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                ' The Jet path reads the fixed table tblerror, not mstr_ErrorTableName. ADO 0 and
                ' 1 open a forward-only, read-only cursor.
                rsErrorInfo.Open("Select * from tblerror order by src", cnErrorInfo, 0, 1)
            Else
                ' Doubling ] keeps a table name that contains ] inside a single bracketed
                ' identifier.
                Call ARKWECommon.mGlob.OpenRecordsetEx(cnErrorInfo, rsErrorInfo, "Select * from [" & Replace(mstr_ErrorTableName, "]", "]]") & "] order by src")
            End If


            If rsErrorInfo.State Then
                System.Windows.Forms.Cursor.Current = Cursors.Default
                If Not rsErrorInfo.EOF Then
                    Dim i As Short
                    Me.Cursor = System.Windows.Forms.Cursors.Default
                    ' Redraw is frozen while rows are added. The exit path unlocks it on success
                    ' and on error.
                    DatabaseHelpers.LockWindowUpdate(Me.Handle.ToInt32)
                    Do While Not rsErrorInfo.EOF
                        i = 0
                        lbltext.Height = 15
                        GrdErr.RowCount = GrdErr.RowCount + 1

                        GrdErr.Rows(GrdErr.RowCount - 1).Cells(0).Value = rsErrorInfo("src").Value
                        lbltext.Text = rsErrorInfo("src").Value & ""

                        GrdErr.Rows(GrdErr.RowCount - 1).Cells(1).Value = rsErrorInfo("ErrorItemName").Value
                        lbltext.Text = rsErrorInfo("ErrorItemName").Value & ""

                        GrdErr.Rows(GrdErr.RowCount - 1).Cells(2).Value = rsErrorInfo("ErrorMessage").Value
                        lbltext.Text = rsErrorInfo("ErrorMessage").Value & ""
                        rsErrorInfo.MoveNext()
                    Loop
                End If
            End If
        End If

        '<ExitHeader>
LoadErrorInfo_Exit:
        DatabaseHelpers.LockWindowUpdate(0)
        If rsErrorInfo IsNot Nothing AndAlso rsErrorInfo.State Then rsErrorInfo.Close()
        If cnErrorInfo IsNot Nothing AndAlso cnErrorInfo.State Then cnErrorInfo.Close()
        rsErrorInfo = Nothing
        cnErrorInfo = Nothing
        Exit Sub
        '</ExitHeader>
LoadErrorInfo_Err:
        ' After the message and the log entry, Resume runs the exit path, which unlocks the window
        ' and closes the recordset and connection.
        MsgBox("The following error occurred loading the report status:" & vbCrLf & Err.Description, MsgBoxStyle.Exclamation, "ARKWE")
        Call ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "frmErrorMsg", "LoadErrorInfo")
        Resume LoadErrorInfo_Exit
    End Sub
    ' Sets the caption of the grid columns
    Private Sub SetupGrid()
        Dim gr As Graphics
        gr = GrdErr.CreateGraphics()
        ' Set the caption for the columns
        GrdErr.Columns.Item(0).HeaderText = "Domain/Server"
        GrdErr.Columns.Item(1).HeaderText = "Information"
        GrdErr.Columns.Item(2).HeaderText = "Remarks"
        gr.Dispose()
    End Sub
    ''' <summary>
    ''' Method to spann cell across columns with same value. Similar to AllowSpan property of Merge gird
    ''' of VB Grid Pro
    ''' </summary>
    ''' <param name="DataGridView">Datagridview to perform the mearge operation</param>
    ''' <param name="ColumnIndex">Index of the column to merge rows down</param>
    ''' <param name="e">Paint event arguments</param>
    ''' <remarks></remarks>
    Public Sub MergeSelectedRow(ByVal DataGridView As DataGridView, ByVal ColumnIndex As Integer, _
                            ByVal e As DataGridViewCellPaintingEventArgs)
        On Error Resume Next

        ' Return if it is not the correct column
        If (e.ColumnIndex <> ColumnIndex OrElse e.RowIndex = -1) Then
            Return
        End If

        Using gridLineBrush As New SolidBrush(DataGridView.GridColor), _
              backColorBrush As New SolidBrush(e.CellStyle.BackColor), _
              gridLinePen As New Pen(gridLineBrush)

            ' Set the background color of the current cell
            e.Graphics.FillRectangle(backColorBrush, e.CellBounds)

            ' Draw line at the end of the cell if the next row has different value
            If e.RowIndex < (DataGridView.Rows.Count - 1) AndAlso DataGridView.Rows(e.RowIndex + 1).Cells(ColumnIndex).Value.ToString() <> e.Value.ToString() Then
                ' The bottom border is drawn only where the next row differs, so a merged run
                ' shows no inner lines. The last row never gets one here.
                e.Graphics.DrawLine(gridLinePen, e.CellBounds.Left, e.CellBounds.Bottom - 1, _
                                    e.CellBounds.Right - 1, e.CellBounds.Bottom - 1)
            End If

            ' Draw the right line of the cell
            e.Graphics.DrawLine(gridLinePen, e.CellBounds.Right - 1, e.CellBounds.Top, _
                                e.CellBounds.Right - 1, e.CellBounds.Bottom)

            ' Check if the current cell value is same as the cell value of one row above
            If (e.Value IsNot Nothing) Then
                ' Rows come sorted by src, so equal values in a column sit next to each other. A
                ' cell that matches the row above (and, past column 0, has the same server) stays
                ' blank, and a run of equal values reads as one cell showing its text once.
                If (e.RowIndex > 0 AndAlso DataGridView.Rows(e.RowIndex - 1).Cells(ColumnIndex).Value.ToString() = e.Value.ToString() _
                    AndAlso (ColumnIndex = 0 OrElse DataGridView.Rows(e.RowIndex - 1).Cells(0).Value.ToString() = DataGridView.Rows(e.RowIndex).Cells(0).Value.ToString())) Then
                    ' Same value as the row above: the cell is left blank
                Else
                    e.Graphics.DrawString(CType(e.Value, String), _
                                  e.CellStyle.Font, Brushes.Black, e.CellBounds.X + 2, _
                                  e.CellBounds.Y + 5, StringFormat.GenericDefault)
                End If
            End If

            ' Default painting is cancelled for every cell handled here. Without this, the blanked
            ' repeats and the missing bottom borders would be painted over.
            e.Handled = True
        End Using
    End Sub

    Private Sub frmErrorMsg_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles GrdErr.CellPainting
        ' Each call returns early unless the cell is in its own column, so only columns 0 and 1
        ' are merged. Column 2 keeps default painting.
        Call MergeSelectedRow(DirectCast(sender, DataGridView), 0, e)
        Call MergeSelectedRow(DirectCast(sender, DataGridView), 1, e)
    End Sub
End Class
End Namespace
