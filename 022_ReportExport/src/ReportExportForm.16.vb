' Builds folder-permission reports and copies their grid results into other storage.
' LoadSharedFolderPaths reads the folder list for a report and task from tblSharedFoldersList. It
' uses a Jet file or the SQL back end, chosen by BackEndDatabase. PrepareFolderPermissionsReport
' can first validate those folders into Validation Info.txt, then drives a Reports object folder
' by folder to fill the grid. The grid can then be saved into a fresh Jet file or a DataTable;
' both savers take column names from BuildHeaderList and map grid cells to them by position.
' _dataHandler carries the table timestamp, tab name and grid between these steps.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Timers
Imports System.Data.SqlClient
Imports ARKWECommon.mGlob
Imports ARKWECommon.clsCommon
Imports ARKWESchedule.ImpersonationHelper
Imports WelraTor
Imports Microsoft.VisualBasic.FileIO
Imports ARKWECommon.RegistryHandler
Imports Pelvera.DirectoryServices.ADEBase.SecurityConstant
Partial Friend Class ReportExportForm
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Shared by option loading, report-store checks, the Reports object and FillDGrid, so all
    ''' steps see the same timestamp, tab name and grid.
    ''' </summary>
    Dim _dataHandler As DataHandler = New DataHandler
    Dim _computerList As New Dictionary(Of String, String)

    ''' <summary>
    ''' Returns True only when at least one row was read; folderPaths is then resized to exactly the
    ''' row count. Any exception is logged and the function keeps its default False.
    ''' </summary>
    Private Function LoadSharedFolderPaths(reportId As String, taskName As String, dbPath As String, ByRef folderPaths As Object, tablePrefix As String) As Boolean
        Dim hasFolders As Boolean
        Dim index As Int16
        Dim connection = Nothing
        Dim recordset = Nothing
        Try
            ' Zero selects a Jet file opened straight from dbPath; any other value goes through
            ' the shared SQL connection helper.
            If BackEndDatabase = 0 Then
                connection = CreateObject("ADODB.Connection")
                connection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath)
            Else
                OpenDBConnectionEx(connection, dbPath)
            End If
            hasFolders = False
            ' ADO State is nonzero once the connection is open, so a failed open skips the query
            ' and returns False.
            If connection.State Then
                If BackEndDatabase = 0 Then
                    recordset = CreateObject("ADODB.Recordset")
                    ' A client-side cursor makes RecordCount exact; a forward-only server cursor
                    ' can report -1, which would break the ReDim below.
                    recordset.CursorLocation = 3
                    recordset.Open("Select [Folder Path] from [tblSharedFoldersList] where [ReportID] = " & Quotes(reportId) & " And [TaskName] = " & Quotes(taskName), connection, 0, 1)
                Else
                    ' The SQL table name joins the common prefix from ADConnectionManager with
                    ' tablePrefix before tblSharedFoldersList.
                    OpenRecordsetEx_WithLocation(connection, recordset, "Select [Folder Path] from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & tablePrefix & "tblSharedFoldersList] where [ReportID] = " & Quotes(reportId) & " And [TaskName] = " & Quotes(taskName), CursorLocation.adUseClient)
                End If
                If recordset.State Then
                    If Not recordset.EOF Then
                        ' For three matching rows this allocates slots 0 to 2.
                        ReDim folderPaths(recordset.recordcount - 1)
                        hasFolders = True
                    End If
                    ' Starts at -1 so the first increment fills slot 0.
                    index = -1
                    Do While Not recordset.EOF
                        index += 1
                        folderPaths(index) = (CType(recordset("Folder Path"), Object).Value)
                        recordset.MoveNext()

                    Loop
                    recordset.Close()
                End If
                connection.Close()
            End If
            ' Set only after the reads finish, so an exception leaves the result False.
            LoadSharedFolderPaths = hasFolders
        Catch exceptionObject As System.Exception
            WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Schedule", "PrepareSharedFoldersList", Nothing)
        Finally
            ' Runs on success and on error, so objects left open by an exception are still
            ' released.
            CloseRecordset(recordset, True)
            CloseConnection(connection)
            recordset = Nothing
            connection = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Errors jump to L1, which logs, closes the validation stream if it is open, and resumes at L0
    ''' for cleanup.
    ''' </summary>
    Private Sub PrepareFolderPermissionsReport(reportId As String, taskName As String, dbPath As String, tablePrefix As String)
        On Error GoTo L1
        Dim isFirstFolder, optionFlag, includeMembership, includeSid As Boolean
        Dim index As Int32
        Dim report As Reports
        Dim dbName, query, option1, option2, option3, option4, option5, option6, validateFolders As String
        Dim validationFailed As Boolean
        Dim folderPaths As Object() = Nothing

        optionFlag = False
        includeMembership = False
        includeSid = False

        validateFolders = String.Empty
        option1 = String.Empty
        option5 = String.Empty
        option3 = String.Empty
        option4 = String.Empty
        option2 = String.Empty
        option6 = String.Empty
        validationFailed = False

        ' Fills the option flags and strings by reference; validateFolders holds "Y" when folder
        ' validation is requested.
        GetFolderPermBuiltinReportLevelOptions(dbPath, reportId, optionFlag, _dataHandler.Gstr_TableTimeStamp, includeMembership, includeSid, validateFolders, option1, option5, option3, option4, option2, option6, taskName)
        If validateFolders = "Y" Then
            ' Opened in append mode and kept on ValidatorInfo so ValidatePermissionReportFolders
            ' can write its findings into the same stream.
            ValidatorInfo.OpenValidatorStream = New StreamWriter(ReportExportFolderPath("Validation Info.txt"), True)
            InitTaskLog(ReportExportFolderPath("Validation Info.txt"), ValidatorInfo.OpenValidatorStream)
            ValidatorInfo.OpenValidatorStream.WriteLine("Task Name: " & _taskName)
            ValidatorInfo.OpenValidatorStream.WriteLine("Validation started at: " & Date.Now.ToLocalTime.ToString)
            ValidatorInfo.OpenValidatorStream.WriteLine()
            txtStatus.Text = "Validating share folder(s)..."
            ValidatePermissionReportFolders(reportId, taskName, dbPath, tablePrefix, validationFailed)
            ValidatorInfo.OpenValidatorStream.WriteLine("Validation ended at: " & Date.Now.ToLocalTime.ToString)
            ValidatorInfo.OpenValidatorStream.Flush()
            ValidatorInfo.OpenValidatorStream.Close()
            ' The stream is already closed here, so stopping on a failed validation leaves nothing
            ' open and loads no data.
            If validationFailed Then
                WriteToLog(Err.Number, "Report generation has been stopped, since validation of the input share folders resulted in error", "Schedule", "PrepareFolderPermissionreport")
                Exit Sub
            End If

            txtStatus.Text = "Finishing share folder(s) validation..."
        End If

        ' The report only runs when the folder list has at least one entry.
        If LoadSharedFolderPaths(reportId, taskName, dbPath, folderPaths, tablePrefix) Then
            If BackEndDatabase = 0 Then
                ' Makes sure the Reports store exists for the active back end before Collect
                ' writes to it.
                _dataHandler.CheckDb("Reports")
            Else
                _dataHandler.CheckScheduleSQLDB("Reports", _dataHandler.Gstr_TableTimeStamp)
            End If

            report = New Reports
            report.GObj_DataHandler = _dataHandler
            ' For example, reportId "Report214" gives the tab name "Reports-Report214".
            _dataHandler.GStr_Tab = "Reports-" & reportId

            ' Handles are passed as Int32 so the report can update these two text boxes while it
            ' runs.
            report.PermissionsReportStatusWindowHandle = txtStatus.Handle.ToInt32
            report.PermissionsReportFolderNameWindowHandle = txtFolderName.Handle.ToInt32
            ' Copies this form's connection settings into the shared manager before Collect, which
            ' relies on them.
            ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDatabase
            ARKWECommon.ADConnectionManager.SQLServerName = SQLServerName
            ARKWECommon.ADConnectionManager.SQLServerUserName = SQLServerUserName
            ARKWECommon.ADConnectionManager.SQLServerUserPassword = SQLServerUserPassword
            ARKWECommon.ADConnectionManager.CurrentAuthMode = CurrentAuthMode
            ' Only these eight report IDs get the text boxes directly and the membership and SID
            ' flags.
            If reportId = "Report214" Or reportId = "Report215" Or reportId = "Report224" Or reportId = "Report225" Or reportId = "Report211" Or reportId = "Report212" Or reportId = "Report222" Or reportId = "Report223" Then
                report.ConnectionMGRObject = Nothing
                report.PermissionReportFolderTexbox_PowerExport = txtStatus
                report.PermissionReportFolderProcessingTexbox_PowerExport = txtFolderName
                report.IncludeMembership = includeMembership
                report.IncludeSID = includeSid
            End If
            ' Collect receives the whole folder array at once; the per-folder queries are read
            ' below.
            report.Collect(reportId, 0, False, Nothing, Nothing, Nothing, folderPaths, Nothing, Nothing, False)

            If BackEndDatabase = 0 Then
                dbName = _dataHandler.DbName("Reports")
            Else
                dbName = _dataHandler.SingleSQLDbName("Reports")
            End If
            ' isFirstFolder is True only for slot 0, even when that slot is blank and gets
            ' skipped.
            For index = 0 To UBound(folderPaths)
                isFirstFolder = index = 0
                ' Blank or whitespace-only paths produce no query and no grid fill.
                If Not ISEmpty(Trim(folderPaths(index))) Then
                    report.PutUNCFolderPathName(folderPaths(index))
                    query = report.Query
                    FillDGrid(_dataHandler.GGrid, report.Query, dbName, report.GetGridHeader, False, isFirstFolder)

                    ' Keeps the database and query of the last non-blank folder processed.
                    _lastDbName = dbName
                    _lastQuery = query
                End If
            Next
            report = Nothing
        End If
L0:
        ' Reached both after normal completion and through Resume L0 after an error.
        If Not IsNothing(folderPaths) Then
            folderPaths = Nothing
        End If
        report = Nothing
        Exit Sub
L1:
        WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Schedule", "PrepareFolderPermissionsReport", Nothing)
        ' AndAlso stops at the first false test, so no member of a missing ValidatorInfo is read.
        If validateFolders = "Y" AndAlso ValidatorInfo IsNot Nothing AndAlso ValidatorInfo.OpenValidatorStream IsNot Nothing Then ValidatorInfo.OpenValidatorStream.Close()
        Resume L0

    End Sub

    ''' <summary>
    ''' While exporting, forces a repaint and pumps messages so text changes show during
    ''' long-running work.
    ''' </summary>
    Private Sub RefreshFolderNameTextBox(sender As Object, e As EventArgs) Handles txtFolderName.TextChanged
        If _isExporting Then
            txtFolderName.Refresh()
            Application.DoEvents()
        End If
    End Sub

    Private Sub RefreshStatusTextBox(sender As Object, e As EventArgs) Handles txtStatus.TextChanged
        If _isExporting Then
            txtStatus.Refresh()
            Application.DoEvents()
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    '"This function closes the opend DB Connection"
    Public Sub CloseOLEDBConnection(ByRef dbConnection As OleDb.OleDbConnection)
        ' The first branch handles an open connection and clears the caller's variable. The second
        ' handles one that exists but is not open. Any exception is swallowed.
        Try
            If dbConnection.State = Data.ConnectionState.Open Then
                dbConnection.Close()
                dbConnection.Dispose()
                dbConnection = Nothing
            End If
            If Not dbConnection Is Nothing Then
                dbConnection.Close()
                dbConnection.Dispose()
                dbConnection = Nothing

            End If

        Catch ex As Exception


        End Try

    End Sub

    '"This function opens the given DataSource Connection"
    Public Function OpenOLEDBConnection(ByRef dbConnection As OleDb.OleDbConnection, ByVal DataSource As String) As Boolean
        Dim Flag As Boolean = False
        Try
            ' Returns True only when Open succeeds; if it fails, dbConnection may still hold an
            ' unopened connection object.
            dbConnection = New OleDb.OleDbConnection("Provider = Microsoft.jet.oledb.4.0; data source = " & DataSource)
            dbConnection.Open()
            Flag = True
        Catch ex As Exception
            Flag = False
        End Try
        Return Flag
    End Function

    ''' <summary>
    ''' Writes the grid into tblPermissions in a fresh TempPermissionForPrint.ark file under
    ''' strDBPath. The table layout depends on the numeric report ID, and an unknown ID returns
    ''' False.
    ''' </summary>
    Function SavePermissionDataInMDBForReportViwer(ByVal objGrid As DataGridView, ByVal strReportID As String, ByVal strDBPath As String) As Boolean
        Dim Col As Integer
        Dim tmpstrColName As String
        Dim strSelectCols As Object
        Dim Row As Integer
        Dim mdbCats = Nothing
        Dim rs As Object = Nothing
        Dim Str_QueryString As String
        Dim ReporID As Integer
        ' The caller passes a folder; the fixed file name is appended here.
        strDBPath = strDBPath & "\TempPermissionForPrint.ark"

        SavePermissionDataInMDBForReportViwer = False

        Try
            ' Dir returns an empty string when the file is absent; an existing file is deleted so
            ' CreateMDB can create it again.
            If Len(Dir(strDBPath, FileAttribute.Normal)) <> 0 Then Kill(strDBPath)


            'Prepare selected Column List to add in Table
            tmpstrColName = BuildHeaderList(objGrid, True)
            strSelectCols = tmpstrColName.Split(","c)
            If strReportID <> "" Then
                ' For example "Report222" becomes 222; an empty ID leaves 0, which falls to the
                ' Exit Function branch.
                ReporID = Replace(strReportID, "Report", "", 1)
            End If
            ' IDs 214 and 224 share one layout, and 215 and 225 share another.
            If ReporID = 222 Then
                Str_QueryString = "Create table [tblPermissions] ([User Name] Text(255), [Folder Path] Text(255), [Sub-Folders] Text(255), [Owner] Text(255), [Security] Text(255), [Inherited] Text(6), [Apply To] Text(255))"
            ElseIf ReporID = 211 Then
                Str_QueryString = "Create table [tblPermissions] ([Folder Path] Text(255), [Sub-Folders] Text(255), [Owner] Text(255), [User Name] TEXT(255), [Security] Text(255), [Inherited] Text(6), [Apply To] Text(255))"
            ElseIf ReporID = 223 Then
                Str_QueryString = "Create table [tblPermissions] ([User name] Text(255), [Folder or File Name] Text(255), [Folder or File Type]  Text(35), [Folder or File Path] Text(255), [Owner] Text(255), [Security] Text(255), [Inherited] Text(6), [Apply To] Text(255))"
            ElseIf ReporID = 212 Then
                Str_QueryString = "Create table [tblPermissions] ([Folder or File Path] Text(255), [Folder or File Name] Text(255),[Folder or File Type] Text(255), [Owner] Text(255), [User Name] Text(255), [Security] TEXT(255), [Inherited] Text(6), [Apply To] Text(255))"
            ElseIf ReporID = 213 Then
                Str_QueryString = "Create table [tblPermissions] ([Folder Path] Text(255), [Sub-Folders] Text(255), [Owner] Text(255), [User Name] TEXT(255), [Security] Text(255), [Inherited] Text(6), [Apply To] Text(255),[Type(Inherited & Explicit)] memo)"
            ElseIf ReporID = 224 Then
                Str_QueryString = "Create table [tblPermissions] ([Folder Path] Text(255), [Sub-Folders] Text(255), [Owner] Text(255), [User/Group Name] TEXT(255), [Type (Inherited & Explicit)]memo,[Effective Permissions] memo)"
            ElseIf ReporID = 214 Then
                Str_QueryString = "Create table [tblPermissions] ([Folder Path] Text(255), [Sub-Folders] Text(255), [Owner] Text(255), [User/Group Name] TEXT(255), [Type (Inherited & Explicit)]memo,[Effective Permissions] memo)"
            ElseIf ReporID = 215 Then
                Str_QueryString = "Create table [tblPermissions] ([Folder or File Path] Text(255), [Folder or File Name] Text(255),[Folder or File Type] Text(255), [Owner] Text(255), [User/Group Name] Text(255), [Type (Inherited & Explicit)] memo,[Effective Permissions] memo)"
            ElseIf ReporID = 225 Then
                Str_QueryString = "Create table [tblPermissions] ([Folder or File Path] Text(255), [Folder or File Name] Text(255),[Folder or File Type] Text(255), [Owner] Text(255), [User/Group Name] Text(255), [Type (Inherited & Explicit)] memo,[Effective Permissions] memo)"

            Else
                ' Unsupported IDs return False after any earlier file was already deleted.
                Exit Function
            End If

            'Created New Table for PermissionReport
            If CreateMDB(strDBPath) Then

                'Open DB to ADD New Table
                mdbCats = CreateObject("ADODB.Connection")

                ''Description: To open a recordset 
                rs = CreateObject("ADODB.RecordSet")

                If OpenConnection(mdbCats, strDBPath) Then

                    'CreateNew Table for the report based on the String
                    mdbCats.execute(Str_QueryString, , adExecuteNoRecords)

                    ''Select Data from source table to add in destination Table in MDB

                    If OpenRecordSet(rs, "SELECT * FROM [tblPermissions] WHERE 1=2", mdbCats, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, CursorLocation.adUseServer) Then
                        ' The recordset was opened with a condition that matches no row, so it
                        ' serves only as an insert cursor.
                        For Row = 0 To objGrid.RowCount - 1
                            ' Cleared per row so the check after Update reflects only this row.
                            Err.Clear()
                            rs.AddNew
                            For Col = 0 To objGrid.ColumnCount - 1
                                ' Grid column Col is stored in the field named by header Col, so
                                ' header texts must match the field names created above.
                                rs(Trim(strSelectCols(Col))) = objGrid.Rows(Row).Cells(Col).Value

                            Next Col
                            rs.Update()
                            If Err.Number Then
                                SavePermissionDataInMDBForReportViwer = False
                                WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "frmBuiltinReport", "SaveInsightDataInMDBForReportViwer", "")
                                Exit For
                            End If
                        Next Row
                        SavePermissionDataInMDBForReportViwer = True
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "frmBuiltinReport", "SavePermissionDataInMDBForReportViwer", "")
            SavePermissionDataInMDBForReportViwer = False

        Finally
            ' Runs on every path, including the early Exit Function for unsupported IDs.
            CloseConnection(mdbCats)
            CloseRecordset(rs, True)

        End Try
    End Function

    ''' <summary>
    ''' Adds one text-named column per grid header to ResultTable, then copies each grid row into it
    ''' by column position. ResultTable must already exist and must not hold columns with the same
    ''' names.
    ''' </summary>
    Function SavePermissionDataInTableForReportViwer(ByVal objGrid As DataGridView, ByRef ResultTable As DataTable) As Boolean
        Dim Col As Integer
        Dim strSelectCols As Object
        Dim Row As Integer
        Dim tempRow As DataRow
        Dim csvColHeader As String
        Dim strColHeader As String = String.Empty
        SavePermissionDataInTableForReportViwer = False

        Try
            ''Description: To prepare header data
            csvColHeader = BuildHeaderList(objGrid, True)
            ' BuildHeaderList returns Nothing for a grid with no columns; the table is then left
            ' untouched and the result stays False.
            If csvColHeader Is Nothing = False Then
                strSelectCols = csvColHeader.Split(","c)

                For Each strColHeader In strSelectCols
                    ResultTable.Columns.Add(strColHeader)
                Next

                For Row = 0 To objGrid.RowCount - 1
                    Err.Clear()

                    tempRow = ResultTable.NewRow()

                    For Col = 0 To objGrid.ColumnCount - 1
                        tempRow(Col) = objGrid.Rows(Row).Cells(Col).Value
                    Next Col

                    ResultTable.Rows.Add(tempRow)
                    If Err.Number Then
                        SavePermissionDataInTableForReportViwer = False
                        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "frmBuiltinReport", "SaveInsightDataInTableForReportViwer", "")
                        Exit For
                    End If
                Next Row
                SavePermissionDataInTableForReportViwer = True
            End If
        Catch ex As Exception
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "frmExporter", "SavePermissionDataInTableForReportViewer", "")
            SavePermissionDataInTableForReportViwer = False


        End Try
    End Function

    ''' <summary>
    ''' For headers "Owner" and "Security", plainNames False gives "[Owner],[Security]" and True
    ''' gives "Owner,Security". A grid with no columns gives Nothing.
    ''' </summary>
    Private Function BuildHeaderList(ByRef grid As DataGridView, Optional plainNames As Boolean = False) As String
        'Function prepares columns list. Takes grid and boolean value to indicate whether 
        'gets called from classes or not as millennium parmeter
        Dim columnIndex As Short

        ' Starting from Nothing works because concatenating Nothing with a string yields just the
        ' string.
        Dim columnList As String = Nothing

        If grid.ColumnCount > 0 Then
            If plainNames = False Then
                columnList = columnList & "[" & grid.Columns(0).HeaderText & "]"
                For columnIndex = 1 To grid.ColumnCount - 1
                    columnList = columnList & ",[" & grid.Columns(columnIndex).HeaderText & "]"
                Next
            Else
                columnList = columnList & grid.Columns(0).HeaderText
                For columnIndex = 1 To grid.ColumnCount - 1
                    columnList = columnList & "," & grid.Columns(columnIndex).HeaderText
                Next
            End If
        End If
        BuildHeaderList = columnList

    End Function

    ''' <summary>
    ''' ADOX Catalog.Create builds an empty Jet database at strPath and fails if the file already
    ''' exists. Errors are logged and the result is False.
    ''' </summary>
    Public Function CreateMDB(ByVal strPath As String) As Boolean
        Dim mdbDBCreate As Object

        On Error GoTo L0

        CreateMDB = True
        ''Description: To crate Database Struture
        mdbDBCreate = CreateObject("ADOX.Catalog")
        mdbDBCreate.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath)

        mdbDBCreate = Nothing

        Exit Function
L0:
        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "CreateMDB", "")

        CreateMDB = False

    End Function

    ''' <summary>
    ''' Deletes rows from a table, optionally filtered. For example, ("tblX", path, "[ID]=1") runs
    ''' "Delete from tblX Where [ID]=1" with 128, ADO's adExecuteNoRecords.
    ''' </summary>
    Public Function Zap(ByVal Astr_TableName As String, ByVal Astr_DbName As String, Optional ByVal astrCondition As String = "") As Boolean
        On Error GoTo L0

        Dim mdbConDatabase As Object

        mdbConDatabase = CreateObject("ADODB.Connection")
        OpenConnection(mdbConDatabase, Astr_DbName)
        mdbConDatabase.Execute("Delete from " & Astr_TableName & _
            IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), , 128S)
        CloseConnection(mdbConDatabase)

        ' Reached only without error; an error jumps to L0, which closes the connection and
        ' returns the default False.
        Return True
L0:
        CloseConnection(mdbConDatabase)
    End Function

End Class
