' Loads SQL query results into a Windows Forms grid and saves list view contents to an accounts
' table. FillDGridSQL copies each result row into the grid cell by cell, building headers from the
' query's column captions or from a tab-separated header string, and sets one cell's font on the
' resource folder and file tabs. FillDGridSQLEX instead binds the result table to the grid as its
' data source. Both open the connection through OpenSQLConnection, suspend grid drawing with
' LockWindowUpdate while filling, and rely on an On Error handler that logs and resumes.
' SaveAccountsListSQL deletes the rows for a report ID and then appends one row per list item,
' while OpenOLEDBSQLConnection opens a Jet OLE DB connection to a file path and reports success as
' a Boolean.
Imports VB = Microsoft.VisualBasic
Imports ARKWE
Imports ARKWECommon
Imports Microsoft.VisualBasic.Compatibility
Imports System.Runtime.InteropServices
Imports Pelvera.Windows.Application.Win32
Imports Pelvera.Windows.Application
Imports Microsoft.Win32
Imports System.Data.SqlClient


Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Grd is late bound as Object, so its grid members such as ColumnCount, Rows and CurrentCell
    ''' are resolved at run time; blnClearGrid decides whether columns and headers are rebuilt, and
    ''' rows are always appended after any already in the grid.
    ''' </summary>
    Public Sub FillDGridSQL(ByRef Grd As Object, ByRef AStr_Query As String, ByRef AStr_DbFullPath As String, Optional ByRef AStr_GrdHeader As String = "", Optional ByRef blnMergeCol2 As Boolean = False, Optional ByRef blnClearGrid As Boolean = True)
        On Error GoTo ErrHandler
        Dim i As Integer, j As Short, boolParentRow As Boolean, arr() As String = Nothing
        Dim strPrevAdmin As String = String.Empty
        Dim FoundUsername As Boolean
        Dim FoundSecurity As Boolean
        Dim oDataRow As DataRow
        Dim oProgress As FennodexProgressControl
        Dim dbConnection As SqlConnection = Nothing
        Dim oDataAdapter As SqlDataAdapter = Nothing
        Dim oDS As DataSet = Nothing
        Dim oGrid As Object = Nothing

        oProgress = Nothing
        ' Repaints the grid's parent before the query runs, because the fill below holds the UI
        ' thread until it finishes.
        Grd.Parent.Refresh()
        If OpenSQLConnection(dbConnection, ADConnectionManager.GetSQLDBName()) Then
            oDataAdapter = New SQLDataAdapter(AStr_Query, dbConnection)
            oDS = New DataSet
            'Lock Window Update
            LockWindowUpdate(Grd.Handle.ToInt32)
            ' The whole result is loaded into the DataSet in one call, which is why the connection
            ' can be closed right after, before any grid work.
            oDataAdapter.Fill(oDS, "ResultTable")
            oDataAdapter = Nothing

            CloseSQLConnection(dbConnection, True)

            ' The progress control is created only when there are rows; the row loop below also
            ' runs only in that case, so Increment always has an object to call.
            If oDS.Tables("ResultTable").Rows.Count > 0 Then
                oProgress = New FennodexProgressControl
                oProgress.Initialize()
                oProgress.Maximum = oDS.Tables("ResultTable").Rows.Count
            End If

            oGrid = Grd
            FoundUsername = False
            FoundSecurity = False
            If blnClearGrid Then
                Grd.ColumnCount = 0
            End If

            If blnClearGrid Then
                If ISEmpty(AStr_GrdHeader) Then
                    oGrid.ColumnCount = oDS.Tables("ResultTable").Columns.Count
                Else
                    ' This count is only provisional; it is replaced below once the header string
                    ' is split.
                    oGrid.ColumnCount = Occurs(AStr_GrdHeader, vbTab) + 1
                End If
                If ISEmpty(AStr_GrdHeader) Then
                    For i = 0 To oGrid.ColumnCount - 1
                        oGrid.Columns(i).HeaderText = oDS.Tables("ResultTable").Columns(i).Caption
                        If _
                            GObj_DataHandler.GStr_Tab = "Resources-Folders" Or _
                            GObj_DataHandler.GStr_Tab = "Resources-Files" _
                            Then
                            ' On the two resource tabs, records whether the result has "User Name"
                            ' and "Security" columns, which later decide whether a row is marked
                            ' as inherited from its parent.
                            If Not FoundUsername Then FoundUsername = oDS.Tables("ResultTable").Columns(i).Caption = "User Name"
                            If Not FoundSecurity Then FoundSecurity = oDS.Tables("ResultTable").Columns(i).Caption = "Security"
                        End If
                    Next
                Else
                    ' The first element of the split is skipped, so the header string is expected
                    ' to start with a tab: a tab, Name, a tab, Size splits into an empty string,
                    ' Name and Size, giving two columns headed Name and Size.
                    arr = AStr_GrdHeader.Split(vbTab)
                    oGrid.ColumnCount = arr.GetLength(0) - 1
                    For j = 1 To arr.GetLength(0) - 1
                        oGrid.Columns(j - 1).HeaderText = arr(j)
                    Next

                End If
            End If

            Grd.AllowUserToAddRows = False
            For Each oDataRow In oDS.Tables("ResultTable").Rows
                ' Rows are added one at a time at the end of the grid and cells are filled by
                ' index, so the query's column order must match the grid's column order.
                oGrid.RowCount = oGrid.RowCount + 1
                boolParentRow = False
                If _
                    GObj_DataHandler.GStr_Tab = "Resources-Folders" Or _
                     GObj_DataHandler.GStr_Tab = "Resources-Files" _
                     Then
                    ' When both columns exist, the Security comparison is assigned last and
                    ' decides the flag; for example, User Name "Same as parent" with Security
                    ' "Full" gives a regular row.
                    If FoundUsername Then boolParentRow = _
                    (oDataRow("User Name") = "Same as parent")

                    If FoundSecurity Then boolParentRow = _
                            (oDataRow("Security") = "Same as parent")
                End If

                For i = 0 To oGrid.ColumnCount - 1
                    oGrid.Rows(oGrid.RowCount - 1).Cells(i).Value = _
                        CStr(Nvl(oDataRow.Item(i), ""))
                    ' The cell to the right of the Sub-Folders column is made current and set bold
                    ' for rows inherited from the parent and regular otherwise; making it current
                    ' also moves the grid's selection to that cell.
                    If oGrid.Columns(i).HeaderText = "Sub-Folders" Then
                        oGrid.CurrentCell =
                            oGrid.Rows(oGrid.RowCount - 1).Cells(i + 1)
                        If boolParentRow Then
                            oGrid.CurrentCell.Style.Font = _
                                    New Drawing.Font(Control.DefaultFont, FontStyle.Bold)
                        Else
                            oGrid.CurrentCell.Style.Font = _
                                            New Drawing.Font(Control.DefaultFont, FontStyle.Regular)
                        End If
                    End If

                Next

                oProgress.Increment()
            Next
            oGrid = Nothing
            ' Releases the drawing lock taken before the fill so the grid can repaint.
            LockWindowUpdate(0)
        End If

        Grd.Refresh()

        ' Every branch ends with the column headers visible, whatever the row count or resource.
        If _
            Grd.RowCount = 2 And _
            Not GObj_DataHandler.GStr_Resource = "Reports" _
            Then

            If Grd.RowCount > 1 Then
                Grd.ColumnHeadersVisible = True
            End If

        ElseIf _
            Grd.RowCount >= 1 _
        Then
            Grd.ColumnHeadersVisible = True
        Else
            Grd.ColumnHeadersVisible = True
        End If

        ' The connection was already closed after the fill; this call repeats the close on the
        ' normal exit path.
        CloseSQLConnection(dbConnection, True)

        If oDataAdapter IsNot Nothing Then
            oDataAdapter.Dispose()
            oDataAdapter = Nothing
        End If

        If oDS IsNot Nothing Then
            oDS.Dispose()
            oDS = Nothing
        End If

        If arr IsNot Nothing Then
            arr = Nothing
        End If

        oProgress = Nothing
        Exit Sub
' Resume Next continues at the statement after the one that failed, so a failing cell or row does
' not stop the fill. Error number 3265 resumes without the second log entry. The cleanup after
' this If is reached only when Err.Number is 0.
ErrHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "FillDGridSQL")
        LockWindowUpdate(0)
        If Err.Number <> 0 Then
            If Err.Number = 3265 Then Resume Next
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "FillGridSQL")
            Resume Next

        End If

        LockWindowUpdate(0)
        If oDataAdapter IsNot Nothing Then
            oDataAdapter.Dispose()
            oDataAdapter = Nothing
        End If

        If oDS IsNot Nothing Then
            oDS.Dispose()
            oDS = Nothing
        End If
        CloseSQLConnection(dbConnection, True)

    End Sub
    ''' <summary>
    ''' Binds the result table directly as the grid's data source rather than copying cells, so no
    ''' header string, progress control or font styling is applied.
    ''' </summary>
    Public Sub FillDGridSQLEX(ByRef Grd As Object, ByRef AStr_Query As String, ByRef AStr_DbFullPath As String, Optional ByRef AStr_GrdHeader As String = "", Optional ByRef blnMergeCol2 As Boolean = False, Optional ByRef blnClearGrid As Boolean = True)
        On Error GoTo ErrHandler
        Dim i As New Object, strPrevAdmin As String = String.Empty
        Dim dbConnection As SqlConnection = Nothing
        Dim oDataAdapter As SqlDataAdapter = Nothing
        Dim oDS As DataSet = Nothing
        Dim oGrid As Object = Nothing
        Dim oProgress As FennodexProgressControl
        Dim arr() As String = Nothing

        oProgress = Nothing
        If OpenSQLConnection(dbConnection, ADConnectionManager.GetSQLDBName()) Then
            oDataAdapter = New SQLDataAdapter(AStr_Query, dbConnection)
            oDS = New DataSet
            'Lock Window Update
            LockWindowUpdate(Grd.Handle.ToInt32)
            oDataAdapter.Fill(oDS, "ResultTable")

            If blnClearGrid Then
                Grd.DataSource = Nothing
            End If
            ' With rows, the grid shows the bound table; with none, only the column count is set,
            ' so the grid shows empty columns.
            If oDS.Tables("ResultTable").Rows.Count > 0 Then
                Grd.DataSource = oDS.Tables("ResultTable")
            Else
                Grd.ColumnCount = oDS.Tables("ResultTable").Columns.Count
            End If

            oDataAdapter = Nothing
            ' The connection is closed once the table is filled, since the DataTable already holds
            ' the data.
            CloseSQLConnection(dbConnection, True)
            LockWindowUpdate(0)
        End If

        Grd.Refresh()

        If _
            Grd.RowCount = 2 And _
            Not GObj_DataHandler.GStr_Resource = "Reports" _
            Then

            If Grd.RowCount > 1 Then
                Grd.ColumnHeadersVisible = True
            End If

        ElseIf _
            Grd.RowCount >= 1 _
        Then
            Grd.ColumnHeadersVisible = True
        Else
            Grd.ColumnHeadersVisible = True
        End If

        CloseSQLConnection(dbConnection, True)

        If oDataAdapter IsNot Nothing Then
            oDataAdapter.Dispose()
            oDataAdapter = Nothing
        End If

        If oDS IsNot Nothing Then
            oDS.Dispose()
            oDS = Nothing
        End If

        If arr IsNot Nothing Then
            arr = Nothing
        End If

        oProgress = Nothing
        Exit Sub
' Same handling as in FillDGridSQL, including log entries that name that method.
ErrHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "FillDGridSQL")
        LockWindowUpdate(0)
        If Err.Number <> 0 Then
            If Err.Number = 3265 Then Resume Next
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "FillGridSQL")
            Resume Next

        End If

        LockWindowUpdate(0)
        If oDataAdapter IsNot Nothing Then
            oDataAdapter.Dispose()
            oDataAdapter = Nothing
        End If

        If oDS IsNot Nothing Then
            oDS.Dispose()
            oDS = Nothing
        End If
        CloseSQLConnection(dbConnection, True)

    End Sub
    ''' <summary>
    ''' Builds a Jet 4.0 OLE DB connection string from DataSource, a database file path. Any failure
    ''' while creating or opening the connection returns False, and dbConnection may then hold a
    ''' connection that was never opened.
    ''' </summary>
    Public Function OpenOLEDBSQLConnection(ByRef dbConnection As OleDb.OleDbConnection, ByVal DataSource As String) As Boolean
        OpenOLEDBSQLConnection = False
        Try
            dbConnection = New OleDb.OleDbConnection("Provider = Microsoft.jet.oledb.4.0; data source = " & DataSource)

            dbConnection.Open()
            OpenOLEDBSQLConnection = True

        Catch ex As Exception
            OpenOLEDBSQLConnection = False
        End Try

        Return OpenOLEDBSQLConnection

    End Function

    ''' <summary>
    ''' Replaces the saved account list for a report: existing rows for strReportID are deleted
    ''' first, then one row is added per list view item, carrying the host name and, when given, the
    ''' task name.
    ''' </summary>
    Public Sub SaveAccountsListSQL(ByRef objListView As ListView, ByVal strTaskName As String, ByVal strReportID As String, ByVal strHostName As String, ByVal strDBName As String)
        Dim i As Short
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim strSQL As String = String.Empty
        Try
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "BRtblAccountsList]", strDBName, "[ReportID] = " & Quotes(strReportID))

            If OpenDBConnectionEx(objConn, strDBName) = True Then

                ' The "where 1=2" condition matches no rows, giving an empty recordset with the
                ' table's columns that new rows are appended to.
                If mGlob.OpenRecordsetEx(objConn, objRs, _
                    "Select * from [" & ADConnectionManager.GetSQLTablesName() & "BRtblAccountsList] where 1=2") = True Then

                    For i = 0 To objListView.Items.Count - 1
                        objRs.AddNew()

                        ' TaskName is written only when it is not blank after trimming; otherwise
                        ' the column keeps its default.
                        If ISEmpty(VB.Trim(strTaskName)) = False Then objRs("TaskName").Value = strTaskName
                        objRs("Server Name").Value = strHostName
                        objRs("Account Name").Value = objListView.Items(i).Text
                        objRs("ReportID").Value = strReportID
                        objRs.Update()

                    Next
                    Call CloseRecordsetEx(objRs)
                End If

                Call CloseDBConnectionEx(objConn)

            End If

        Catch excp As Exception
            ' Failures are logged and both recordset and connection are closed. The earlier delete
            ' is not undone, so a failure partway through the loop leaves only the rows already
            ' added.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "SaveAccountsListSQL")
            Call CloseRecordsetEx(objRs)
            Call CloseDBConnectionEx(objConn)
        Finally
            objRs = Nothing
        End Try

    End Sub

End Module
End Namespace
