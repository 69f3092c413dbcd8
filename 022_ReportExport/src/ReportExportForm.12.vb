' Sizes grid columns to their text, fills the domain and server tables, and looks up a domain
' controller's host name for the export form. QueryHasRows is the shared test for whether a query
' returns any rows. ResetDomainData and GetDomainHostName use it to fill a table through an
' external ARKInfo object or ARKWECommon only when that table has no matching rows. Database
' access uses a Jet connection when ScheduleModule.BackEndDatabase is 0, and ScheduleModule's Ex
' routines otherwise.
Imports ARKWECommon

Partial Friend Class ReportExportForm
    Inherits System.Windows.Forms.Form

    Private Sub AutoSizeColumns(ByRef grid As Object)
        ' A DataGridView sizes itself, so the rest handles a late-bound grid that exposes Rows,
        ' Cols and TextMatrix.
        If TypeOf grid Is DataGridView Then grid.AutoResizeColumns() : Exit Sub
        ' The index is the column number and holds Cols+1 entries, but column 0 is never measured
        ' or resized.
        Dim colWidths() As Double = New Double(CInt(grid.Cols)) {}

        Dim rowIndex As Short
        Dim colIndex As Short
        Dim textWidth As Short
        Dim baseRowHeight As Short
        With grid
            If .Rows = 0 Then Exit Sub
            For rowIndex = 0 To .Rows - 1
                For colIndex = 1 To .Cols - 1
                    ' Width is measured in the parent's font with trailing spaces as padding, and
                    ' bold cells are measured again with the parent font made bold and then
                    ' restored.
                    textWidth = grid.Parent.TextWidth(grid.TextMatrix(rowIndex, colIndex) & "    ")
                    ' Selecting the cell makes CellFontBold report that cell.
                    .Row = rowIndex
                    .Col = colIndex
                    If CBool(.CellFontBold) Then
                        grid.Parent.FontBold = True
                        textWidth = grid.Parent.TextWidth(grid.TextMatrix(rowIndex, colIndex) & "     ")
                        grid.Parent.FontBold = False
                    End If
                    ' Keeps the widest text seen in each column across all rows.
                    If colWidths(colIndex) < textWidth Then colWidths(colIndex) = textWidth
                Next colIndex
            Next rowIndex
            baseRowHeight = .get_RowHeight(0)
            For colIndex = 1 To .Cols - 1
                ' A column wider than half the grid is capped at half. Rows still at row 0's
                ' height are doubled, for example from 240 to 480, so a later wide column finds
                ' 480, not 240, and leaves those rows alone.
                If colWidths(colIndex) > (.Width / 2) Then
                    .set_ColWidth(colIndex, (.Width / 2))
                    For rowIndex = 1 To .Rows - 1
                        If .get_RowHeight(rowIndex) = baseRowHeight Then .set_RowHeight(rowIndex, baseRowHeight * 2)
                    Next rowIndex
                Else
                    grid.set_ColWidth(colIndex, colWidths(colIndex))
                End If
            Next colIndex
        End With
    End Sub

    ''' <summary>
    ''' When clearTables is True, tblDomains and tblServers are emptied first, so the empty check
    ''' below triggers a reload.
    ''' </summary>
    Private Overloads Sub ResetDomainData(Optional ByRef clearTables As Boolean = False)

        ' Every error resumes at the next statement, so a failed Open or Execute does not stop the
        ' method.
        On Error GoTo ErrorHandler
        Dim connection As Object
        Dim domainInfo As Object
        If clearTables = True Then
            connection = CreateObject("ADODB.Connection", "")
            With connection
                .Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _dataHandler.DbName("Reports"))
                .Execute("Delete from tblDomains")
                .Execute("Delete from tblServers")
                .Close()
            End With
            connection = Nothing
        End If

        ' The database checked depends on the back end, but GetDomainList is always given
        ' DbName("Reports").
        If QueryHasRows("Select * from tblDomains", IIf(ScheduleModule.BackEndDatabase = 0, _dataHandler.DbName("Reports"), _dataHandler.SingleSQLDbName("Reports"))) = False Then
            domainInfo = CreateObject("NTFSSecurityAuditorSupport.ARKInfo", "")
            domainInfo.ErrorLogFileName = mGlob.CurrentPath("ARKWEErrorLog.Log", True)
            domainInfo.GetDomainList(_dataHandler.DbName("Reports"))
            domainInfo = Nothing
        End If
        Exit Sub
ErrorHandler:
        Resume Next
    End Sub

    Private Overloads Sub LoadComputersInDomain(ByRef domainName As String)

        Dim domainInfo As Object
        domainInfo = CreateObject("NTFSSecurityAuditorSupport.ARKInfo", "")
        domainInfo.ErrorLogFileName = mGlob.CurrentPath("ARKWEErrorLog.Log", True)
        domainInfo.GetComputersInDomain(domainName, _dataHandler.DbName("Reports"))
        domainInfo = Nothing
    End Sub

    ''' <summary>
    ''' Returns True when the query yields at least one row. Any error jumps to CleanUp with the
    ''' result still False, and whatever objects exist are closed by the same back-end test used to
    ''' open them.
    ''' </summary>
    Private Overloads Function QueryHasRows(ByRef sql As String, ByRef databasePath As String) As Boolean

        On Error GoTo CleanUp
        Dim connection As Object = Nothing
        Dim recordset As Object = Nothing
        QueryHasRows = False
        If ScheduleModule.BackEndDatabase = 0 Then
            connection = CreateObject("ADODB.Connection", "")
            recordset = CreateObject("ADODB.Recordset", "")
            connection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & databasePath)
            recordset.Open(sql, connection, 0, 1)
        Else
            If ScheduleModule.OpenDBConnectionEx(connection, databasePath) = True Then
                ScheduleModule.OpenRecordsetEx(connection, recordset, sql)
            End If
        End If
        ' If OpenDBConnectionEx fails, recordset stays Nothing, so this raises an error and
        ' control falls to CleanUp returning False.
        QueryHasRows = Not recordset.EOF
CleanUp:
        If ScheduleModule.BackEndDatabase = 0 Then
            ScheduleModule.CloseRecordset(recordset, True)
        Else
            ScheduleModule.CloseRecordsetEx(recordset)
        End If
        If ScheduleModule.BackEndDatabase = 0 Then
            ScheduleModule.CloseConnection(connection)
            Exit Function
        End If
        ScheduleModule.CloseDBConnectionEx(connection)
    End Function

    ''' <summary>
    ''' Each search restarts one character past the last hit, so overlapping matches count: "aaa"
    ''' with "aa" finds 1, then 2, then 0, giving 2.
    ''' </summary>
    Private Function CountOccurrences(ByVal text As String, ByVal searchText As String) As Short

        Dim count As Short
        Dim position As Short

        count = 0
        position = 0
        Do
            position = InStr((position + 1), text, searchText)
            count = count + 1
        Loop Until position = 0
        ' The loop also counts the final failed search, hence the minus one.
        CountOccurrences = (count - 1)
    End Function

    ''' <summary>
    ''' If tblServers in ARKMain.lst has no rows for the domain, they are fetched first. The method
    ''' then returns the Host Name of the first 'DC' row, or "" when there is none.
    ''' </summary>
    Private Function GetDomainHostName(ByRef domainName As String) As String
        Dim hostName As String

        Dim connection As Object = Nothing
        Dim recordset As Object = Nothing
        hostName = ""

        ' Doubling apostrophes keeps the domain name inside the SQL string literal.
        If QueryHasRows("Select * from tblServers where DomainName='" & Replace(domainName, "'", "''") & "'", mGlob.CurrentPath("ARKMain.lst", True)) = False Then
            ARKWECommon.Utilities.GetComputersInDomain(domainName, mGlob.CurrentPath("ARKMain.lst", True))
        End If

        connection = CreateObject("ADODB.Connection", "")
        recordset = CreateObject("ADODB.Recordset", "")
        connection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mGlob.CurrentPath("ARKMain.lst", True))
        If connection.State Then
            recordset.Open("Select * from tblServers where DomainName='" & Replace(domainName, "'", "''") & "' and [Server Type] = 'DC'", connection, 0, 1)
            If recordset.State Then
                If Not recordset.EOF Then
                    hostName = recordset("Host Name").value
                End If
                recordset.Close()
                recordset = Nothing
            End If
            connection.Close()
            connection = Nothing
        End If
        GetDomainHostName = hostName
    End Function
End Class
