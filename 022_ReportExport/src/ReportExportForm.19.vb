' Runs the folder-permissions report for a scheduled task from this form:
' PrepareFolderPermissionsReport reads the report's options, can validate the share folders
' through ValidatePermissionReportFolders, loads the folder list, has a Reports object collect
' data, then exports and emails by backend. Both report methods load the share-folder paths, check
' the Reports databases (the base Access one plus nine numbered ones, or one SQL Server schedule
' database) and copy connection settings into ADConnectionManager before using Reports. They share
' state through _dataHandler, _recordset, ValidatorInfo and the txtStatus and txtFolderName boxes.
' GetExportOrEmailRecordSet opens a recordset for a query and passes it to InitializeExportDetails
' with the task's export format.
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports WelraTor
Imports ARKWECommon
Imports Pelvera.ReportServices
Imports Pelvera.DirectoryServices

Partial Friend Class ReportExportForm
    Inherits Form

#Region " Variables"
    'Common connection variables

#End Region

#Region "Permissions Report functions"

    ''' <summary>
    ''' Checks the share folders of a permissions report through
    ''' Reports.ValidateFolderPermissionsInputs, which sets bSuccess by reference. If the folder
    ''' paths cannot be loaded, the validator is not called and bSuccess keeps the caller's value.
    ''' Any runtime error is logged and the method returns normally, so callers get no exception.
    ''' </summary>
    Private Sub ValidatePermissionReportFolders(ByVal reportId As String, ByVal taskId As String, ByVal reportDesc As String, ByVal tableTimeStamp As String, ByRef bSuccess As Boolean)
        On Error GoTo ErrorHandler
        Dim intBackEndDBType As Integer
        Dim bPermandWorkFolder As Boolean
        Dim bIncludeMember As Boolean
        Dim bIncludeSID As Boolean
        Dim strValidate As String
        Dim strValidateInvalidFolder As String
        Dim strSMTPServer As String
        Dim strEmailToAddress As String
        Dim strEmailFromAddress As String
        Dim strSMTPUserName As String
        Dim strEmailFromName As String

        Dim reportGUI As Reports
        Dim arrErrorMessages As Object()
        arrErrorMessages = Nothing
        bPermandWorkFolder = False
        bIncludeMember = False
        bIncludeSID = False
        ' Assigning Nothing to an Integer gives 0, so report IDs outside the eight listed below
        ' pass 0 as the backend type.
        intBackEndDBType = Nothing
        strValidate = String.Empty

        strValidateInvalidFolder = String.Empty
        strEmailFromAddress = String.Empty
        strSMTPServer = String.Empty
        strEmailToAddress = String.Empty
        strSMTPUserName = String.Empty
        strEmailFromName = String.Empty

        ' Fills the locals with this report's options for the task. In this method only the
        ' membership and SID flags are used afterwards; the validation and SMTP values are read
        ' but not acted on here.
        GetFolderPermBuiltinReportLevelOptions(reportDesc, reportId, bPermandWorkFolder, _
                                                   _dataHandler.Gstr_TableTimeStamp, bIncludeMember, bIncludeSID, strValidate, strValidateInvalidFolder, _
                                                   strSMTPServer, strEmailToAddress, strEmailFromAddress, _
                                                   strSMTPUserName, strEmailFromName, taskId)

        ' The array filled here with the share-folder paths is the one later handed to the
        ' validator as its folder input.
        If _
            LoadSharedFolderPaths(reportId, taskId, reportDesc, _
                           arrErrorMessages, tableTimeStamp) Then
            ' Backend 0 is Access, which has a base Reports database and nine numbered ones (1 to
            ' 9) to check. Any other value takes the SQL Server branch, which checks a single
            ' schedule database keyed by the table timestamp.
            If BackEndDatabase = 0 Then
                'Access Backend
                _dataHandler.CheckDb("Reports")
                Dim dbNumber As Integer
                For dbNumber = 1 To 9
                    _dataHandler.CheckDbWithCount("Reports", dbNumber)
                Next dbNumber
            Else
                'SQL Server Backend
                _dataHandler.CheckScheduleSQLDB("Reports", _dataHandler.Gstr_TableTimeStamp)
            End If

            reportGUI = New Reports
            reportGUI.GObj_DataHandler = _dataHandler
            ' GStr_Tab is set on the shared data handler, so it now names this report until
            ' another report overwrites it.
            _dataHandler.GStr_Tab = "Reports-" & reportId

            ' Window handles are passed as 32-bit integers so Reports can write progress into the
            ' status and folder-name boxes of this form.
            reportGUI.PermissionsReportStatusWindowHandle = txtStatus.Handle.ToInt32()
            reportGUI.PermissionsReportFolderNameWindowHandle = txtFolderName.Handle.ToInt32()

            ' The form's backend type, server, credentials and authentication mode are copied into
            ' the shared ADConnectionManager before the validator runs.
            ADConnectionManager.BackEndDatabase = BackEndDatabase
            ADConnectionManager.SQLServerName = SQLServerName
            ADConnectionManager.SQLServerUserName = SQLServerUserName
            ADConnectionManager.SQLServerUserPassword = SQLServerUserPassword
            ADConnectionManager.CurrentAuthMode = CurrentAuthMode
            ' Exactly eight report IDs get the extra setup. Report214, 224, 211 and 222 use
            ' backend type 1. Report215, 225, 212 and 223 use type 2. For example, "Report212"
            ' takes the Else branch and gets 2.
            If reportId = "Report214" Or reportId = "Report215" Or reportId = "Report224" Or reportId = "Report225" Or reportId = "Report211" Or reportId = "Report212" Or reportId = "Report222" Or reportId = "Report223" Then
                If reportId = "Report214" Or reportId = "Report224" Or reportId = "Report211" Or reportId = "Report222" Then
                    intBackEndDBType = 1
                Else
                    intBackEndDBType = 2
                End If
                reportGUI.ConnectionMGRObject = Nothing
                ' For these reports the text boxes themselves are also handed over, along with the
                ' membership and SID options and the shared validator info that holds the open
                ' validation stream.
                reportGUI.PermissionReportFolderTexbox_PowerExport = txtStatus
                reportGUI.PermissionReportFolderProcessingTexbox_PowerExport = txtFolderName
                reportGUI.IncludeMembership = bIncludeMember
                reportGUI.IncludeSID = bIncludeSID
                reportGUI.ValidatorInfo = ValidatorInfo

            End If
            ' Runs validation on the loaded folders with 0 and False as the second and third
            ' arguments, writing the outcome into bSuccess.
            reportGUI.ValidateFolderPermissionsInputs(reportId, 0, False, intBackEndDBType, _
                                                            arrErrorMessages, bSuccess)

            reportGUI = Nothing

        End If

' The normal path and the error path both end here. Releasing the references lets the same cleanup
' serve both routes.
Finish:
        If Not IsNothing(arrErrorMessages) Then
            arrErrorMessages = Nothing
        End If

        reportGUI = Nothing
        Exit Sub
ErrorHandler:
        ' Errors are appended to the error log in the export folder, tagged with the Schedule
        ' category and this method's name, and Resume Finish clears the error before cleanup.
        WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Schedule", "ValidatePermissionsReportFolders", Nothing)
        Resume Finish
    End Sub

    ''' <summary>
    ''' Opens a connection and recordset for AStr_Query against AStr_DbFullPath, requeries it and
    ''' passes it with the current task's export format to InitializeExportDetails. The recordset
    ''' and connection are closed before returning, so callers only see its effects through
    ''' InitializeExportDetails.
    ''' </summary>
    Public Function GetExportOrEmailRecordSet(ByVal AStr_Query As String, ByRef AStr_DbFullPath As String)
        On Error GoTo CleanUp
        Dim LObj_DbConObject As Object
        Dim LObj_RsObject As Object
        LObj_DbConObject = Nothing
        LObj_RsObject = Nothing

        If BackEndDatabase = 0 Then
            ' For the Access backend, late-bound ADO objects are opened through the Jet 4.0 OLE DB
            ' provider with AStr_DbFullPath as the data source.
            LObj_DbConObject = CreateObject("ADODB.Connection")
            LObj_RsObject = CreateObject("ADODB.Recordset")
            LObj_DbConObject.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AStr_DbFullPath)
            ' Cursor location 3 is the ADO client-side cursor, the same choice the SQL branch
            ' makes with CursorLocation.adUseClient. The Open call then uses ADO's dynamic cursor
            ' (2) and optimistic locking (3).
            LObj_RsObject.CursorLocation = 3
            LObj_RsObject.Open(AStr_Query, LObj_DbConObject, 2, 3)

        Else
            ' If the SQL Server connection cannot be opened, no recordset is opened. The Requery
            ' below then raises, which jumps to CleanUp.
            If OpenDBConnectionEx(LObj_DbConObject, AStr_DbFullPath) Then
                OpenRecordsetEx_WithLocation(LObj_DbConObject, LObj_RsObject, AStr_Query, CursorLocation.adUseClient)
            End If
        End If

        LObj_RsObject.Requery()
        ' The export format comes from the "Export Format" field of the current row in the shared
        ' _recordset, not from the query just run.
        InitializeExportDetails(LObj_RsObject, _recordset("Export Format").value.ToString)

CleanUp:
        ' Resume Next lets cleanup run even when either object is Nothing or already closed.
        ' Errors from the Close calls are ignored.
        On Error Resume Next
        LObj_RsObject.Close()
        LObj_DbConObject.Close()
        LObj_RsObject = Nothing
        LObj_DbConObject = Nothing
    End Function


    ''' <summary>
    ''' Branches on the export format: "HTML", "CSV" or an empty string. Any exception is written to
    ''' the common log under the Schedule category instead of being rethrown.
    ''' </summary>
    Public Sub InitializeExportDetails(ByRef InputRecordSet As Object, ByVal ExportFormat As String)
        Try
            Select Case ExportFormat
                Case "HTML"
                Case "CSV"
                Case ""

            End Select
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "Schedule", "InitializeExportDetails")
        End Try
    End Sub

    ''' <summary>
    ''' Builds, exports and optionally emails a folder-permissions report for a scheduled task.
    ''' Yes/no options arrive as "Y" strings. Validation can stop the run early, and the backend
    ''' value decides whether the Access or SQL Server path runs. Errors are logged and the method
    ''' returns normally.
    ''' </summary>
    Private Sub PrepareFolderPermissionsReport(ByVal reportId As String, _
                                         ByVal taskId As String, ByVal reportDesc As String, _
                                         ByVal tableTimeStamp As String, ByVal bEmailTask As String, _
                                         ByVal taskStartTime As String, ByVal emailFromName As String, _
                                         ByVal smtpUserName As String, ByVal emailFromAddress As String, _
                                         ByVal emailToAddress As String, ByVal smtpServer As String, _
                                         ByVal attachReportInMail As String, _
                                         ByVal chkExport As String)
        On Error GoTo ErrorHandler
        Dim loopCount As Integer
        Dim bPermandWorkFolder As Boolean
        Dim bIncludeMember As Boolean
        Dim bIncludeSID As Boolean
        Dim strValidate As String
        Dim strValidateInvalidFolder As String
        Dim strSMTPServer As String
        Dim strEmailToAddress As String
        Dim strEmailFromAddress As String
        Dim strSMTPUserName As String
        Dim strEmailFromName As String
        Dim objColNamesAndValues As Dictionary(Of String, String)
        Dim reportDBFullFilePath As String
        Dim queryString As String
        Dim arrDistinctFolders() As Object
        Dim objScheduleExporter As ScheduleExporter
        Dim ObjScheduleExporterDBFullPath As Object
        Dim objGUIReports As Reports
        Dim ObjMailer As Mailer
        Dim blnFirstIteration As Boolean
        Dim strReportName As String
        Dim strExportFormat As String
        Dim ReportNameFile As String
        Dim ReportType As String
        Dim ConversionType As String
        Dim SqlConnection1 As SqlConnection
        Dim SqlConnection2 As SqlConnection
        Dim arrMappings() As String
        Dim bIsEvaluationMode As Boolean
        Dim bEnableValidateReport As Boolean
        Dim bAttachReportInMail As Boolean

        objColNamesAndValues = Nothing
        objScheduleExporter = Nothing
        ObjScheduleExporterDBFullPath = Nothing
        bPermandWorkFolder = False
        bIncludeMember = False
        bIncludeSID = False
        strValidate = String.Empty
        strValidateInvalidFolder = String.Empty
        strExportFormat = String.Empty
        strReportName = String.Empty
        ObjMailer = Nothing
        bIsEvaluationMode = False
        ReportNameFile = String.Empty
        bAttachReportInMail = False
        bEnableValidateReport = False
        ConversionType = String.Empty
        strSMTPServer = String.Empty
        strEmailToAddress = String.Empty
        strEmailFromAddress = String.Empty
        strSMTPUserName = String.Empty
        strEmailFromName = String.Empty

        ' The validation flags and SMTP settings read here drive only the validation step. The
        ' main report mail uses the emailFrom, emailTo, smtpServer and smtpUserName parameters
        ' instead.
        GetFolderPermBuiltinReportLevelOptions(reportDesc, reportId, bPermandWorkFolder, _
                                                   _dataHandler.Gstr_TableTimeStamp, bIncludeMember, bIncludeSID, strValidate, strValidateInvalidFolder, _
                                                   strSMTPServer, strEmailToAddress, strEmailFromAddress, _
                                                   strSMTPUserName, strEmailFromName, taskId)
        'If validation is enabled
        If strValidate = "Y" Then
            ' The invalid-folder flag decides whether a validation failure stops the run. With
            ' "N", failures are recorded but the report is still generated.
            If strValidateInvalidFolder = "Y" Then
                bEnableValidateReport = True
            Else
                bEnableValidateReport = False
            End If

            ' The validation file in the export folder is opened in append mode. It is stored on
            ' ValidatorInfo before validation starts, so the Reports validator can write into it
            ' through that shared object.
            ValidatorInfo.OpenValidatorStream = New StreamWriter(ReportExportFolderPath("Validation Info" & ".txt"), True)
            InitTaskLog(ReportExportFolderPath("Validation Info" & ".txt"), ValidatorInfo.OpenValidatorStream)
            ValidatorInfo.OpenValidatorStream.WriteLine("Task Name: " & _taskName)
            ValidatorInfo.OpenValidatorStream.WriteLine("Validation started at: " & DateTime.Now.ToLocalTime().ToString)
            ValidatorInfo.OpenValidatorStream.WriteLine()
            txtStatus.Text = "Validating share folder(s)..."
            Dim bValidationFailed As Boolean = False
            ' The flag filled by the validator is read below as a failure indicator. If it is True
            ' and stopping is enabled, generation is abandoned.
            ValidatePermissionReportFolders(reportId, taskId, reportDesc, tableTimeStamp, bValidationFailed)
            ValidatorInfo.OpenValidatorStream.WriteLine("Validation ended at: " & DateTime.Now.ToLocalTime().ToString)
            ' The stream is flushed and closed before the failure mail is built, so the file on
            ' disk is complete when the Mailer is given its name.
            ValidatorInfo.OpenValidatorStream.Flush()
            ValidatorInfo.OpenValidatorStream.Close()
            If bValidationFailed = True Then
                If bEnableValidateReport = True Then
                    ARKWECommon.mGlob.WriteToLog(Err.Number, "Report generation has been stopped, since validation of the input share folders resulted in error", "Schedule", "PrepareFolderPermissionreport")
                    ' The failure mail uses the validation file name as its report name, the
                    ' export path, and the SMTP settings read from the report options. Exit Sub
                    ' then skips collection, export and the Finish block.
                    Dim ObjMailerValidation As New Mailer("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", _
                                                    "Validation Info" & ".txt", _dataHandler.Gstr_ExportPath, _
                                                   ReportExportFolderPath("ARKWEErrorLog.Log"), bIsEvaluationMode, 10, strSMTPServer, strSMTPUserName)

                    ObjMailerValidation.SendMailInScheduleMode(strEmailFromName, strEmailFromAddress, strEmailToAddress, _
                                                              "", Pelvera.ReportServices.mGlob.AuthenticationMode.WindowsAuthentication, _
                                                              "", "", "", "", "")
                    ObjMailerValidation = Nothing
                    Exit Sub
                End If
            End If
            txtStatus.Text = "Finishing share folder(s) validation..."

        End If

        ' Loads the share folders into arrDistinctFolders. Every later loop walks this array from
        ' index 0 to UBound and skips entries that are blank after trimming.
        If _
         LoadSharedFolderPaths(reportId, taskId, reportDesc, _
                        arrDistinctFolders, tableTimeStamp) Then
            If BackEndDatabase = 0 Then
                'Access Backend
                _dataHandler.CheckDb("Reports")
                Dim dbNumber As Integer
                For dbNumber = 1 To 9
                    _dataHandler.CheckDbWithCount("Reports", dbNumber)
                Next dbNumber
            Else
                'SQL Server Backend
                _dataHandler.CheckScheduleSQLDB("Reports", _dataHandler.Gstr_TableTimeStamp)
            End If

            objGUIReports = New Reports()
            objGUIReports.GObj_DataHandler = _dataHandler
            _dataHandler.GStr_Tab = "Reports-" & reportId

            objGUIReports.PermissionsReportStatusWindowHandle = txtStatus.Handle.ToInt32()
            objGUIReports.PermissionsReportFolderNameWindowHandle = txtFolderName.Handle.ToInt32()

            objGUIReports.ValidatorInfo = ValidatorInfo
            ADConnectionManager.BackEndDatabase = BackEndDatabase
            ADConnectionManager.SQLServerName = SQLServerName
            ADConnectionManager.SQLServerUserName = SQLServerUserName
            ADConnectionManager.SQLServerUserPassword = SQLServerUserPassword
            ADConnectionManager.CurrentAuthMode = CurrentAuthMode
            ' The same eight report IDs as in validation get the text boxes and the membership and
            ' SID options. Unlike validation, ValidatorInfo is assigned for every report.
            If reportId = "Report214" Or reportId = "Report215" Or reportId = "Report224" Or reportId = "Report225" Or reportId = "Report211" Or reportId = "Report212" Or reportId = "Report222" Or reportId = "Report223" Then


                objGUIReports.ConnectionMGRObject = Nothing
                objGUIReports.PermissionReportFolderTexbox_PowerExport = txtStatus
                objGUIReports.PermissionReportFolderProcessingTexbox_PowerExport = txtFolderName
                objGUIReports.IncludeMembership = bIncludeMember
                objGUIReports.IncludeSID = bIncludeSID

            End If
            ' The task's export format decides the SQL path. With "SQL", the Reports object is
            ' flagged for SQL export and no ScheduleExporter is created below.
            strExportFormat = _dataHandler.Gstr_ExportFormat
            If strExportFormat = "SQL" Then
                objGUIReports.IsSQLExport = True
            Else
                objGUIReports.IsSQLExport = False
            End If

            ' Collects permission data for the whole folder array before any per-folder query is
            ' built from it.
            objGUIReports.Collect(reportId, 0, False, Nothing, Nothing, Nothing, arrDistinctFolders, Nothing, Nothing, False)


            ' ReportType holds the Reports database name for the current backend. It is passed to
            ' the mailers and stored as _lastDbName.
            If BackEndDatabase = 0 Then
                ReportType = _dataHandler.DbName("Reports")
            Else
                ReportType = _dataHandler.SingleSQLDbName("Reports")
            End If
            strReportName = objGUIReports.GetReportName(_recordset("Report Name").value)
            ' Evaluation mode is the inverse of GB_FullVersion. It is passed to the Mailer and
            ' ScheduleExporter constructors and, for SQL export, chooses between bulk copy and the
            ' grid path.
            If GB_FullVersion = False Then
                bIsEvaluationMode = True
            Else
                bIsEvaluationMode = False
            End If
            If bEmailTask = "Y" Then

                ReportNameFile = strReportName

                If GB_FullVersion = False Then
                    bIsEvaluationMode = True
                Else
                    bIsEvaluationMode = False
                End If
                If attachReportInMail = "Y" Then
                    bAttachReportInMail = True
                Else
                    bAttachReportInMail = False
                End If

                Cursor.Current = Cursors.WaitCursor
                ' Colons, slashes and equals signs in the report name are turned into hyphens, so
                ' "Q1: a/b=c" becomes "Q1- a-b-c" before it is used as the mailed report's name
                ' and header.
                ReportNameFile = ReportNameFile.Replace(":", "-")
                ReportNameFile = ReportNameFile.Replace("/", "-")
                ReportNameFile = ReportNameFile.Replace("=", "-")

                ' Despite its name, ConversionType holds the export path, which the Mailer
                ' receives as its output location.
                ConversionType = _dataHandler.Gstr_ExportPath
                ObjMailer = New Mailer("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", _
                                                       ReportNameFile, ConversionType, _
                                                      ReportExportFolderPath("ARKWEErrorLog.Log"), bIsEvaluationMode, 10, smtpServer, smtpUserName)
                ObjMailer.AddReportHeader("Report Name", ReportNameFile)

            End If
            txtStatus.Text = "Exporting report..."
            Me.Refresh()
            ' Column/value pairs passed to the exporter. The report name is added only when it is
            ' non-empty, so an empty name gives an empty dictionary.
            objColNamesAndValues = New Dictionary(Of String, String)
            With objColNamesAndValues
                If Not String.IsNullOrEmpty(strReportName) Then
                    .Add("Report Name", strReportName)
                End If
            End With

            If chkExport = "Y" Then

                If strExportFormat <> "SQL" Then
                    ' ObjScheduleExporterDBFullPath starts as Nothing. The same variable is passed
                    ' to this constructor, to every per-folder export call and to the final
                    ' EndCustomExportprocess.
                    objScheduleExporter = New ScheduleExporter("Admin Report Kit for Windows Enterprise", "ARKWE", "9.0", _dataHandler.Gstr_ExportPath, ApplicationPath("ARKWEErrorLog.Log"), _
                                                               bIsEvaluationMode, strReportName, Now.ToString, strExportFormat, _
                                                               ObjScheduleExporterDBFullPath, objColNamesAndValues, 10L, 0, "")

                End If
            End If

            ' Advances the shared progress control once after setup, whichever backend is used.
            _progressControl.Increment()

            If BackEndDatabase = 0 Then
                ' For Access, each file in the export folder whose name starts with "ARKBR" is
                ' exported once per non-blank folder. With 2 such files and 3 folders,
                ' ScheduleReportExportMDB runs 6 times.
                For Each reportDBFullFilePath In _
                    Directory.GetFiles(ReportExportFolderPath(""), _
                                       "ARKBR*")

                    For loopCount = 0 To UBound(arrDistinctFolders)
                        blnFirstIteration = (loopCount = 0)
                        If ISEmpty(Trim(arrDistinctFolders(loopCount))) = False Then
                            ' Setting the folder on the Reports object changes what its Query
                            ' property returns, so Query must be read after this call for each
                            ' folder.
                            objGUIReports.PutUNCFolderPathName(arrDistinctFolders(loopCount))
                            queryString = objGUIReports.Query
                            If chkExport = "Y" Then

                                objScheduleExporter.ScheduleReportExportMDB(ObjScheduleExporterDBFullPath, reportDBFullFilePath, queryString, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", False)
                            End If
                            ' _lastDbName and _lastQuery are overwritten for each folder, so
                            ' afterwards they hold the values for the last non-blank folder
                            ' processed.
                            _lastDbName = ReportType
                            _lastQuery = queryString
                        End If
                    Next
                Next
                If bEmailTask = "Y" Then
                    txtStatus.Text = "Emailing report..."

                    Me.Refresh()
                    Dim ListofSimultaneousFolders As List(Of String)
                    ListofSimultaneousFolders = Nothing
                    ListofSimultaneousFolders = New List(Of String)
                    ' The email rebuilds one query per non-blank folder. MakeQueryForMultiple
                    ' combines them into a single query, and the list itself is also passed to the
                    ' mail call.
                    For loopCount = 0 To UBound(arrDistinctFolders)
                        blnFirstIteration = (loopCount = 0)
                        If ISEmpty(Trim(arrDistinctFolders(loopCount))) = False Then
                            objGUIReports.PutUNCFolderPathName(arrDistinctFolders(loopCount))
                            queryString = objGUIReports.Query
                            ListofSimultaneousFolders.Add(queryString)

                            _lastDbName = ReportType
                            _lastQuery = queryString
                        End If
                    Next
                    ObjMailer.SendMailInScheduleModeUsingMDB(emailFromName, emailFromAddress, emailToAddress, _
                                                    strExportFormat, _
                                                    bAttachReportInMail, _
                                                    ObjMailer.MakeQueryForMultiple(ListofSimultaneousFolders), ReportType, _
                                                    "", False, _
                                                    Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", _
                                                    "", ListofSimultaneousFolders, "")
                    ListofSimultaneousFolders = Nothing

                End If

            End If


            _progressControl.Increment()

            ' Only backend value 1 runs the SQL Server export and email. A value other than 0 or 1
            ' runs neither backend block.
            If BackEndDatabase = 1 Then

                If chkExport = "Y" Then
                    _sqlExportInfo = New SQLExportInfo
                    ' These fresh connections are replaced by the ones from
                    ' InitializeSQlConnection when the format is "SQL". Both are passed to the
                    ' bulk copy, and the bulk copy runs only if the first one is open.
                    SqlConnection1 = New SqlClient.SqlConnection
                    SqlConnection2 = New SqlClient.SqlConnection

                    If (strExportFormat = "SQL") Then
                        SqlConnection1 = _sqlExportInfo.InitializeSQlConnection(reportId)
                        SqlConnection2 = _sqlExportInfo.InitializeSQlConnection(reportId)

                        If SqlConnection1.State = ConnectionState.Open Then
                            For loopCount = 0 To UBound(arrDistinctFolders)
                                blnFirstIteration = (loopCount = 0)
                                If ISEmpty(Trim(arrDistinctFolders(loopCount))) = False Then
                                    objGUIReports.PutUNCFolderPathName(arrDistinctFolders(loopCount))
                                    queryString = objGUIReports.Query

                                    Dim strBuilderFields As New StringBuilder
                                    ' Source name and task run time are prefixed to the report's
                                    ' field list. If Fields returned "Folder,Account", the mapping
                                    ' input would be "Source Name,Task Run Time,Folder,Account".
                                    strBuilderFields.Append("Source Name").Append(",").Append("Task Run Time").Append(",")
                                    strBuilderFields.Append(objGUIReports.Fields)

                                    arrMappings = _sqlExportInfo.GetFieldMapping(strBuilderFields.ToString)
                                    txtStatus.Text = "Exporting to SQL..."
                                    ' A full version bulk-copies each folder's rows straight to
                                    ' SQL. An evaluation version fills ResultGrid per folder and
                                    ' exports the grid contents once after the loop.
                                    If GB_FullVersion = True Then
                                        _sqlExportInfo.ExportTOSQLUsingBulkCopy(strReportName, queryString, SQLExportTimeStamp, _taskName, SqlConnection1, SqlConnection2, arrMappings)
                                    Else
                                        FillGridViewForEvalSQlExport(ResultGrid, queryString)
                                    End If
                                    Me.Refresh()
                                End If
                            Next
                            If GB_FullVersion = False Then
                                _sqlExportInfo.ExportDataGridContentsToSQL(ResultGrid, strReportName, SQLExportTimeStamp, _taskName, Nothing)
                            End If

                            _sqlExportInfo.TerminateSQlConnection(SqlConnection1)
                            _sqlExportInfo.TerminateSQlConnection(SqlConnection2)

                        End If
                    End If

                    ' This pass runs for every export format when exporting is enabled. It exports
                    ' each non-blank folder with the server name, user and password from
                    ' ADConnectionManager, mapping its authentication mode onto the
                    ' report-services enum.
                    For loopCount = 0 To UBound(arrDistinctFolders)
                        blnFirstIteration = (loopCount = 0)
                        If ISEmpty(Trim(arrDistinctFolders(loopCount))) = False Then
                            objGUIReports.PutUNCFolderPathName(arrDistinctFolders(loopCount))
                            queryString = objGUIReports.Query

                            txtStatus.Text = "Exporting report..."
                            Me.Refresh()
                            objScheduleExporter.ScheduleReportExportSQL(ObjScheduleExporterDBFullPath, queryString, reportDesc, ADConnectionManager.SQLServerName, IIf(ADConnectionManager.CurrentAuthMode = ServerAuthenticationMode.SQLAuthentication, Pelvera.ReportServices.AuthenticationMode.SQLAuthentication, Pelvera.ReportServices.AuthenticationMode.WindowsAuthentication), ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, _
                                                                         False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", False)
                            _lastDbName = ReportType
                            _lastQuery = queryString

                        End If
                    Next

                End If
                ' The combined email query is built on the SQL backend even when no email is sent,
                ' because it also becomes _lastQuery.
                Dim ListofSimultaneousFoldersforSQLserver As List(Of String)
                ListofSimultaneousFoldersforSQLserver = Nothing
                ListofSimultaneousFoldersforSQLserver = New List(Of String)
                queryString = String.Empty
                For loopCount = 0 To UBound(arrDistinctFolders)
                    blnFirstIteration = (loopCount = 0)
                    If ISEmpty(Trim(arrDistinctFolders(loopCount))) = False Then
                        objGUIReports.PutUNCFolderPathName(arrDistinctFolders(loopCount))
                        ' A folder's unordered query is appended only when it differs,
                        ' case-insensitively, from the text built so far. With queries qa and qb,
                        ' the result is "qa UNION ALL qb". A second folder whose query equals qa
                        ' alone is skipped.
                        If String.Equals(queryString, objGUIReports.QueryWithoutOrder, StringComparison.InvariantCultureIgnoreCase) = False Then
                            If (Not String.IsNullOrWhiteSpace(queryString)) Then
                                queryString = queryString & Space(1) & "UNION ALL" & Space(1)
                            End If
                            queryString = queryString & objGUIReports.QueryWithoutOrder
                        End If
                    End If
                Next
                ' GROUP BY and ORDER BY text is appended once after the union, separated from it
                ' by a single space.
                queryString = queryString & Space(1) & objGUIReports.GroupBy & objGUIReports.OrderBy
                _lastDbName = ReportType
                _lastQuery = queryString

                If bEmailTask = "Y" Then
                    txtStatus.Text = "Emailing report..."
                    Me.Refresh()
                    ' The SQL Server mail runs the combined query itself against ReportType, using
                    ' the current ADConnectionManager server, credentials and authentication mode.
                    ObjMailer.SendMailInScheduleMode(emailFromName, emailFromAddress, emailToAddress, _
                                             strExportFormat, bAttachReportInMail, _
                                             queryString, ADConnectionManager.CurrentAuthMode, _
                                             ReportType, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, "", _
                                             False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "", "", "")
                    ListofSimultaneousFoldersforSQLserver = Nothing

                End If
                ListofSimultaneousFoldersforSQLserver = Nothing

                ' This third progress step happens only on the SQL Server backend.
                _progressControl.Increment()
            End If

            If bEmailTask = "Y" Then
                txtStatus.Text = "Emailing report..."
                Me.Refresh()
            Else
                txtStatus.Text = "Exporting report..."
                Me.Refresh()
            End If
            ' Ends the export run for the shared exporter when exporting was requested, after
            ' every per-folder export call.
            If chkExport = "Y" Then
                objScheduleExporter.EndCustomExportprocess(ObjScheduleExporterDBFullPath, "")
            End If

            objGUIReports = Nothing
        End If

' Both the normal end and the error path come here to release the folder array, the Reports object
' and the exporter path object.
Finish:
        If Not IsNothing(arrDistinctFolders) Then
            arrDistinctFolders = Nothing
        End If

        objGUIReports = Nothing
        ObjScheduleExporterDBFullPath = Nothing
        Exit Sub
ErrorHandler:
        ' Errors are appended to the export folder's error log under the name
        ' "PrepareFolderPermissionsReportEx", and Resume Finish ends the method without
        ' rethrowing.
        WriteToLogFile(ReportExportFolderPath("ARKWEErrorLog.Log"), Err.Number, Err.Description, "Schedule", "PrepareFolderPermissionsReportEx", Nothing)
        Resume Finish
    End Sub
#End Region

End Class
