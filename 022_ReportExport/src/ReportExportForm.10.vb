' Runs one scheduled export task without user input. Load reads the task name from the command
' line, checks the license and the schedule and settings XML files, picks an Access or SQL Server
' backend, reads the task type and sizes the progress control. Activated then runs once: it hands
' the backend settings to the connection manager, builds a DataHandler bound to ResultGrid, and
' picks an export path from _statusText and _maxPages before closing the form. Load passes its
' result through _initializationOk, and both handlers use the _connection and _recordset fields,
' which FormClosed releases. FillDGrid fills a grid from a query on its own connection.
Imports System.IO
Imports WelraTor
Imports ARKWECommon.mGlob
Imports ARKWECommon
Imports CommonProject
Imports ARKWESchedule

Partial Friend Class ReportExportForm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Activated can fire more than once, but _activationStarted makes the work run only once. Any
    ''' runtime error jumps to ActivateError, which logs it, drops the handler and closes the form.
    ''' </summary>
    Private Sub OnFormActivated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        On Error GoTo ActivateError

        ' When Load failed a check, the application ends outright rather than closing the form.
        If Not _initializationOk Then
            End
        End If
        If _activationStarted Then Exit Sub
        _activationStarted = True

        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log"), eTrace.Info, "Schedule Start - " & _taskName, "Schedule", "Activate")
        HideCaret(txtStatus.Handle.ToInt32)
        HideCaret(txtFolderName.Handle.ToInt32)
        ' The task is matched case-insensitively by lowercasing both sides. On SQL Server the
        ' table name gets the prefix from GetSQLTablesName.
        If BackEndDatabase = Database.Access Then
            _recordset.Open("Select * From tblScheduledReports Where lcase(TaskName) = " & Quotes(LCase(_taskName)), _connection, 0, 1)
        Else
            _recordset.Open("Select * From [" & ADConnectionManager.GetSQLTablesName & "InfotblScheduledReports] Where LOWER(TaskName) = " & Quotes(LCase(_taskName)), _connection, 0, 1)
        End If
        _dataHandler = New DataHandler
        ' Copies the backend choices that Load resolved into the shared connection manager before
        ' any export runs.
        ADConnectionManager.BackEndDatabase = BackEndDatabase
        ADConnectionManager.SQLServerName = SQLServerName
        ADConnectionManager.SQLServerUserName = SQLServerUserName
        ADConnectionManager.SQLServerUserPassword = SQLServerUserPassword
        ADConnectionManager.CurrentAuthMode = CurrentAuthMode
        ADConnectionManager.EnumerationMode = _enumMode

        With _dataHandler
            .GStr_Interactive = "N"
            .ParentForm = Me
            .GGrid = ResultGrid
        End With
        ' Task type "Inventory" runs RunExport whatever _maxPages is. Otherwise _maxPages 1 or 2
        ' picks the path. Since only built-in tasks set _maxPages, any other task type leaves it
        ' at 0 and exports nothing.
        If _statusText = "Inventory" Then
            RunExport()
        ElseIf _maxPages = 1 Then
            If BackEndDatabase = Database.SQLServer Then
                ' The table timestamp is yyyyMMdd followed by HHmmss, a 14-character string; a run
                ' at 14:05:09 ends in "140509".
                _dataHandler.Gstr_TableTimeStamp = Format(Today, "yyyyMMdd").Trim & Format(TimeOfDay, "HHmmss")
                SQLExportTimeStamp = DateTime.Now.ToString()
            End If
            ExportReports()
        ElseIf _maxPages = 2 Then
            If BackEndDatabase = Database.SQLServer Then
                _dataHandler.Gstr_TableTimeStamp = Format(Today, "yyyyMMdd").Trim & Format(TimeOfDay, "HHmmss")
                SQLExportTimeStamp = DateTime.Now.ToString()
            End If
            RunExportTask()
            ' Files are cleared from the handler's export path only after the task export has
            ' finished.
            DeleteArkFiles(_dataHandler.Gstr_ExportPath)
        End If
        _dataHandler = Nothing

        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log"), eTrace.Info, "Schedule End - " & _taskName, "Schedule", "Activate")
        Me.Close()
        Exit Sub
ActivateError:
        ' Passes Err.Number in the slot where the success path passes eTrace.Info.
        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log"), Err.Number, "Schedule Failed - " & _taskName & " - " & Err.Description, "Schedule", "Activate")
        _dataHandler = Nothing
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each failed check sets _initializationOk to False and exits, so Activated later ends the
    ''' program. The task-row checks below call End directly instead.
    ''' </summary>
    Private Sub OnFormLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intEnumMode As Integer
        Dim IsXmlExists As Boolean
        Dim lic As LicenseInfo = New LicenseInfo
        _activationStarted = False
        _initializationOk = True
        _isExporting = True
        _maxPages = 0
        ' The whole command line is the task name, and it keys every lookup below.
        _taskName = Command()
        Me.Text = "ARKWE - Power Export Task - " & _taskName
        Dim _strResult As String
        Dim _blnSQLAuth As Boolean
        Dim strDbPath As String

        WriteToLogFile(CurrentPath("ARKWEErrorLog.Log"), eTrace.Info, Me.Text, "Schedule", "form_load")
        If Not lic.CheckEval(False, "Windows", "9.0.0") Then
            _initializationOk = False
            Exit Sub
        End If


        _strResult = String.Empty
        IsXmlExists = False
        ' Dir returns an empty string for a missing file, so a length of 0 means the file is
        ' absent. FindTaskBackEndDB returns the backend kind and sets IsXmlExists by reference; an
        ' empty result stops loading.
        If Len(Dir(CurrentPath("Schedules.XML"))) = 0 Then
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log"), eTrace.Info, "Could not find the Schedule database information(XML).", "Schedule", "form_load")
            _initializationOk = False
            Exit Sub
        Else
            _strResult = FindTaskBackEndDB(CurrentPath("Schedules.XML"), _taskName, IsXmlExists)
            If String.IsNullOrEmpty(_strResult) Then
                _initializationOk = False
                Exit Sub
            End If
        End If

        If Len(Dir(CurrentPath("Schedules.XML"))) = 0 Then
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log"), eTrace.Info, "Could not find the Schedule Enumeration information(XML).", "Schedule", "form_load")
            _initializationOk = False
            Exit Sub
        Else
            ' The enumeration mode read here is mapped to _enumMode further down.
            intEnumMode = FindEnumMode(CurrentPath("Schedules.XML"), _taskName, intEnumMode)
            If IsNothing(intEnumMode) Then
                _initializationOk = False
                Exit Sub
            End If
        End If

        ' This file is required even for Access tasks, because the check runs before the backend
        ' is chosen.
        If Len(Dir(Path.Combine(CurrentPath("Settings"), "SQLServerDetails.xml"))) = 0 Then
            WriteToLogFile(CurrentPath("ARKWEErrorLog.Log"), eTrace.Info, "Could not find the Schedule database information(XML).", "Schedule", "form_load")
            _initializationOk = False
            Exit Sub
        End If

        _blnSQLAuth = False
        ' Only the exact value "MDB" selects Access; any other non-empty value selects SQL Server.
        If _strResult = "MDB" Then
            BackEndDatabase = Database.Access
        Else
            BackEndDatabase = Database.SQLServer
        End If
        If BackEndDatabase = Database.SQLServer Then
            ADConnectionManager.BackEndDatabase = Database.SQLServer
            ' The IsXmlExists flag from the task lookup chooses the SingleDB layout; otherwise the
            ' layout is MultipleDB.
            If IsXmlExists Then
                ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.SingleDB
            Else
                ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.MultipleDB
            End If
            ' FindDatabase fills the auth flag, server name and user name by reference. True means
            ' Windows authentication. Otherwise SQL authentication is used, with the password
            ' taken from the stored profile for that user.
            strDbPath = FindDatabase(Path.Combine(CurrentPath("Settings"), "SQLServerDetails.xml"), _blnSQLAuth, SQLServerName, SQLServerUserName)
            If _blnSQLAuth Then
                CurrentAuthMode = ServerAuthenticationMode.WindowsAuthentication
            Else
                CurrentAuthMode = ServerAuthenticationMode.SQLAuthentication
                SQLServerUserPassword = ARKWECommon.ProfileManagment.GetPasswordForProfile(SQLServerUserName)
            End If
        End If
        ' The saved domain connections give the collectors the accounts to bind with.
        ADConnectionManager.ReadExistingDomainConnections(Path.Combine(CurrentPath("Settings"), "ConnectionDetails.xml"))

        ' Only 0 and 1 are copied; any other value leaves _enumMode unchanged.
        If intEnumMode = 0 Then
            _enumMode = 0
        ElseIf intEnumMode = 1 Then
            _enumMode = 1
        End If
        If BackEndDatabase = Database.Access Then
            If Len(Dir(CurrentPath("ARKInfo.src"))) = 0 Then
                WriteToLogFile(CurrentPath("ARKWEErrorLog.Log"), eTrace.Info, "Could not find the Schedule information database.", "Schedule", "form_load")
                _initializationOk = False
                Exit Sub
            End If
        End If
        LblStatus.Text = "Initializing..."
        txtStatus.Text = "Initializing..."

        If BackEndDatabase = Database.Access Then
            ' If no schedule row exists for the task, the program ends at once.
            If Not QueryHasRows("Select * from tblScheduleMain where lcase(TaskName) = " & Quotes(LCase(_taskName)), CurrentPath("ARKInfo.src")) Then End
        Else
            If Not QueryHasRows("Select * from [" & ADConnectionManager.GetSQLTablesName & "InfotblScheduleMain] where LOWER(TaskName) = " & Quotes(LCase(_taskName)), ADConnectionManager.GetSQLDBName) Then End
        End If

        ' The connection and recordset stay open in fields so Activated can reuse them.
        ' CursorLocation 3 is a client-side cursor, and 2, 3 in Open are the ADO dynamic cursor
        ' and optimistic lock.
        If BackEndDatabase = Database.Access Then
            _connection = CreateObject("ADODB.Connection")
            _recordset = CreateObject("ADODB.Recordset")
            _connection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & CurrentPath("ARKInfo.src"))
            _recordset.CursorLocation = 3
            _recordset.Open("Select * from tblScheduleMain where lcase(TaskName) = " & Quotes(LCase(_taskName)), _connection, 2, 3)
        Else
            If Not OpenDBConnectionEx(_connection, ADConnectionManager.GetSQLDBName) Then End
            OpenRecordsetEx_WithLocation(_connection, _recordset, "Select * from [" & ADConnectionManager.GetSQLTablesName & "InfotblScheduleMain] where LOWER(TaskName) = " & Quotes(LCase(_taskName)), CursorLocation.adUseClient)
        End If

        ' TaskType from the matching row decides the path Activated takes.
        _statusText = _recordset("TaskType").Value

        _recordset.Close()
        If _statusText = "Built-in" Then
            ' LoadScheduledReportSelections sets _maxPages, _isMinimized and _isValid by
            ' reference.
            LoadScheduledReportSelections(_taskName, CurrentPath("ARKInfo.src"), _maxPages, _isMinimized, _isValid)
        End If

        ' Each schedule row counts for two progress steps, so 5 rows give a maximum of 10. With no
        ' rows, the connection is released through OnFormClosed before End.
        If _maxPages = 0 Or _maxPages = 1 Then
            If BackEndDatabase = Database.Access Then
                _recordset.Open("Select * From tblSchedules Where lcase(TaskName) = " & Quotes(LCase(_taskName)), _connection, 2, 3)
            Else
                OpenRecordsetEx_WithLocation(_connection, _recordset, "Select * From [" & ADConnectionManager.GetSQLTablesName & "InfotblSchedules] Where LOWER(TaskName) = " & Quotes(LCase(_taskName)), CursorLocation.adUseClient)
            End If
            If _recordset.EOF Then
                OnFormClosed(Me, New System.Windows.Forms.FormClosedEventArgs(CloseReason.UserClosing))
                End
            End If
            _progressControl = New VssProgressControl
            _progressControl.Initialize()
            _progressControl.Maximum = _recordset.recordcount * 2
            _recordset.Close()
            txtStatus.Visible = False
            txtFolderName.Visible = False
            vssProgBar.Visible = True
            LblStatus.Visible = True
        ElseIf _maxPages = 2 Then
            txtStatus.Text = ""
            txtFolderName.Text = ""
            txtStatus.Visible = True
            txtFolderName.Visible = True
            LblStatus.Visible = False
            _progressControl = New VssProgressControl
            _progressControl.Initialize()
            _progressControl.Maximum = 6
        End If
    End Sub

    ''' <summary>
    ''' A startup path "C:\App" and "x.log" give "C:\App\x.log". If the path already ends in a
    ''' backslash, none is added. With IncludeBackSlash False the two are joined as they are.
    ''' </summary>
    Function ProgramFilePath(ByRef AStr_FileName As String, Optional ByVal IncludeBackSlash As Boolean = True) As String
        If IncludeBackSlash Then
            ProgramFilePath = Application.StartupPath & IIf(Not Strings.Right(Application.StartupPath, 1) = "\", "\", "") & AStr_FileName
        Else
            ProgramFilePath = Application.StartupPath & AStr_FileName
        End If

    End Function

    ''' <summary>
    ''' Closes the shared recordset and connection. Load also calls this directly before ending when
    ''' a task has no schedules.
    ''' </summary>
    Private Sub OnFormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        CloseRecordset(_recordset, True)
        CloseConnection(_connection)
    End Sub

    ''' <summary>
    ''' Opens its own connection and recordset, separate from the fields. On Access, AStr_DbFullPath
    ''' is the database file; on SQL Server it is the database name given to OpenDBConnectionEx.
    ''' </summary>
    Public Sub FillDGrid(ByRef Grd As System.Windows.Forms.DataGridView, ByVal AStr_Query As String, ByRef AStr_DbFullPath As String, Optional ByRef AStr_GrdHeader As String = "", Optional ByRef blnMergeCol2 As Boolean = False, Optional ByRef blnClearGrid As Boolean = True)
        On Error GoTo L0
        Dim strCols() As String
        Dim ConnObject As Object
        Dim RSObject As Object
        Dim i As Int16

        strCols = Nothing

        'Open connection
        If BackEndDatabase = Database.Access Then
            ConnObject = CreateObject("ADODB.Connection")
            RSObject = CreateObject("ADODB.Recordset")
            Grd.Parent.Refresh()
            ConnObject.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AStr_DbFullPath)
            'Use client cursor to enable RecordCount
            RSObject.CursorLocation = 3
            RSObject.Open(AStr_Query, ConnObject, 2, 3)
        ElseIf OpenDBConnectionEx(ConnObject, AStr_DbFullPath) Then
            OpenRecordsetEx_WithLocation(ConnObject, RSObject, AStr_Query, CursorLocation.adUseClient)
        End If
        RSObject.Requery()
        If RSObject.recordcount > 0 Then
        End If
        With Grd
            ' Errors while columns are rebuilt are ignored, and handling returns to L0 afterwards.
            On Error Resume Next
            If blnClearGrid Then

                .ColumnCount = 0
                '' Assign a grid header string if the user wants a custom header
                If AStr_GrdHeader = "" Then
                    .ColumnCount = RSObject.Fields.Count
                Else
                    ' The column count is the number of tabs. For the header "\tName\tSize", Split
                    ' gives "", "Name", "Size", so two columns are titled Name and Size and the
                    ' text before the first tab is skipped.
                    .ColumnCount = CountOccurrences(AStr_GrdHeader, vbTab)
                End If

                If AStr_GrdHeader = "" Then
                    For i = 0 To .ColumnCount - 1
                        .Columns(i).HeaderText = RSObject(i).Name
                    Next i
                Else
                    .RowCount = 0
                    strCols = AStr_GrdHeader.Split(vbTab)
                    For i = 1 To strCols.GetLength(0) - 1
                        .Columns(i - 1).HeaderText = strCols(i)
                    Next i
                    strCols = Nothing
                End If
            End If
            On Error GoTo L0

            ' Each record adds one row, and null fields become empty strings. Only ColumnCount
            ' fields are copied, so a custom header with fewer columns hides the extra fields.
            Do While Not RSObject.EOF
                .RowCount = .RowCount + 1
                For i = 0 To .ColumnCount - 1
                    .Rows(.RowCount - 1).Cells(i).Value = CStr(Nvl(RSObject(i).value, ""))
                Next i
                RSObject.MoveNext()

            Loop

        End With

' Reached both on normal completion and after an error; only a nonzero Err.Number is logged.
' Cleanup runs under Resume Next so that closing objects that never opened does not raise.
L0:
        If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, "Schedule", "FillDGrid")
        On Error Resume Next
        With Grd
            If _dataHandler.GStr_Resource = "Reports" Then
            ElseIf _dataHandler.GStr_Tab = "Resources-Folders" Or _dataHandler.GStr_Tab = "Resources-Files" Then
            End If
        End With
        RSObject.Close()
        ConnObject.Close()
        RSObject = Nothing
        ConnObject = Nothing
    End Sub

End Class
