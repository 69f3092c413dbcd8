' Runs a scheduled export task by walking the report rows of the shared _recordset. For each row
' it prepares a timestamped run folder and writes start and end entries to TaskInfo.txt and
' TaskStatus.txt. It then calls GenerateReport, which checks the chosen printer, prepares the
' report databases and copies account lists through CopyAccountsList when the report needs them,
' before collecting, printing, exporting and mailing the report. State passes through shared
' fields: the current recordset row, _dataHandler's path and name properties, _printerName and
' _taskName. Report errors travel back to RunExportTask, which carries on with later rows and
' rethrows the stored error after dropping the task's SQL tables.
#Region "Namespaces"
Imports WelraTor
Imports ARKWECommon
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System
Imports System.IO
Imports System.Data
Imports OleDb
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Principal
Imports System.Security.Permissions

Imports System.Windows.Forms

Imports Microsoft.VisualBasic.DateAndTime
#End Region

Partial Friend Class ReportExportForm
    Inherits System.Windows.Forms.Form

#Region "Variables"
#End Region

    ''' <summary>
    ''' Loops from the recordset's current position to EOF. On Error Resume Next keeps one failing
    ''' report from stopping the rows after it, and Err is read right after GenerateReport to catch
    ''' such failures.
    ''' </summary>
    Private Sub RunExportTask()
        On Error Resume Next

        Dim exportFolder As String
        Dim reportInfo As New Reports
        Dim reportError As Exception = Nothing
        With _dataHandler
            ' The export folder and timestamped run folder are worked out once, from the row
            ' current on entry. Every report in the task therefore writes into the same run
            ' folder, even if later rows hold a different Export Path.
            exportFolder = _recordset("Export Path").value & "\" & _taskName
            MkDir(exportFolder)
            ' MkDir raises an error when the folder already exists. Clearing it keeps that error
            ' from being taken later for a report failure.
            Err.Clear()
            ' Colons in the time of day become dots because Windows folder names cannot contain
            ' colons. The name is the date in yyyy-MM-dd form, a space, then the time.
            .Gstr_ExportPath = exportFolder & "\" & Format(Today, "yyyy-MM-dd") & " " & Replace(TimeOfDay, ":", ".")
            If Not System.IO.Directory.Exists(.Gstr_ExportPath) Then

                System.IO.Directory.CreateDirectory(.Gstr_ExportPath)

            End If

            While Not _recordset.EOF
                reportInfo = New Reports
                reportInfo.GObj_DataHandler = _dataHandler
                ' These settings are copied into the shared ADConnectionManager on every row, so
                ' the Reports calls below see the scheduler's current back end and credentials.
                ARKWECommon.ADConnectionManager.BackEndDatabase = ScheduleModule.BackEndDatabase
                ARKWECommon.ADConnectionManager.SQLServerName = ScheduleModule.SQLServerName
                ARKWECommon.ADConnectionManager.SQLServerUserName = ScheduleModule.SQLServerUserName
                ARKWECommon.ADConnectionManager.SQLServerUserPassword = ScheduleModule.SQLServerUserPassword
                ARKWECommon.ADConnectionManager.CurrentAuthMode = ScheduleModule.CurrentAuthMode

                ' This Reports instance is needed only for the report's display name, so it is
                ' released at once. GenerateReport creates its own instance.
                .GStr_FileName = reportInfo.GetReportName(_recordset("Report Name").value)
                reportInfo = Nothing
                ' GStr_Path ends in a backslash, so the file names below are appended to it
                ' directly.
                .GStr_Path = .Gstr_ExportPath & "\"

                .Gstr_ExportFormat = _recordset("Export Format").value

                ' Only the value Y turns on printing. Any other value leaves _printerName empty,
                ' so GenerateReport skips the printer lookup.
                If _recordset("Print").value = "Y" Then
                    _printerName = _recordset("Printer").value
                Else
                    _printerName = ""
                End If

                ' TaskInfo.txt is opened for append, so one file gathers the entries of every row
                ' in the run folder. mGlob is handed the same writer so other code can log into
                ' it.
                ValidatorInfo = New ValidatorStreamInfo
                'Open log file
                ValidatorInfo.OpenStream = New StreamWriter(.GStr_Path & "TaskInfo.txt", True)
                'We have opened / created TaskInfo.txt, so update mGlob
                'about it
                mGlob.InitTaskLog(.GStr_Path & "TaskInfo.txt", ValidatorInfo.OpenStream)
                ValidatorInfo.OpenStream.WriteLine("Task Name: " & _taskName)
                ValidatorInfo.TaskStartTime = Date.Now.ToLocalTime.ToString
                ValidatorInfo.OpenStream.WriteLine("Started at: " & ValidatorInfo.TaskStartTime)
                ValidatorInfo.OpenStream.WriteLine()


                ' TaskStatus.txt is opened with append set to False, which overwrites what an
                ' earlier row wrote. It holds only the start line and is closed straight away.
                ValidatorInfo.OpenTaskUpdaterStream = New StreamWriter(
                Path.Combine(.GStr_Path, "TaskStatus.txt"), False)
                'Write task's start time in TaskUpdaterStream
                ValidatorInfo.OpenTaskUpdaterStream.WriteLine(
                "Task started at: " &
                ValidatorInfo.TaskStartTime)
                ValidatorInfo.OpenTaskUpdaterStream.WriteLine()
                ValidatorInfo.OpenTaskUpdaterStream.Close()


                ' An error raised inside GenerateReport comes back here under Resume Next, so the
                ' next statement still finds it in Err.
                GenerateReport(_recordset("Email").value, _recordset("Email Format").value, _recordset("To Address").value, _recordset("From Address").value, _recordset("Mail Subject").value, _recordset("Mail Body").value, _recordset("SMTP Server").value, _recordset("Is Zip").value)
                ' As in ExportReports, a failed report is kept and its error goes to OnFormActivated
                ' once the remaining rows have run.
                If Err.Number <> 0 Then reportError = Err.GetException()

                ' Temporary .ark files in the run folder, such as TempPermissionForPrint.ark
                ' handed to SendPowerMail, are deleted once the row's report is done.
                Kill(.GStr_Path & "*.ark")
                ValidatorInfo.TaskEndTime = Date.Now.ToLocalTime.ToString
                ValidatorInfo.OpenStream.WriteLine("Ended at: " & ValidatorInfo.TaskEndTime)
                ValidatorInfo.OpenStream.WriteLine("Total Time Elapsed: " & ValidatorInfo.GetTotalTimeElapsed)

                ' Flushing before Close makes sure the end time and elapsed time reach the file.
                ValidatorInfo.OpenStream.Flush()
                ValidatorInfo.OpenStream.Close()

                ' The status file normally exists from the earlier write, so the second branch
                ' appends the end and elapsed times. The first branch rebuilds the whole file,
                ' start time included, only if it is missing.
                If Not File.Exists(Path.Combine(.GStr_Path, "TaskStatus.txt")) Then
                    ValidatorInfo.OpenTaskUpdaterStream = New StreamWriter _
                     (
                     Path.Combine(.GStr_Path, "TaskStatus.txt"), False
                     )

                    ValidatorInfo.OpenTaskUpdaterStream.WriteLine(
                      "Task started at: " & ValidatorInfo.TaskStartTime)
                    ValidatorInfo.OpenTaskUpdaterStream.WriteLine(
                      "Task ended at: " & ValidatorInfo.TaskEndTime)

                    ValidatorInfo.OpenTaskUpdaterStream.WriteLine(
                 "Total Time Elapsed: " &
                 ValidatorInfo.GetTotalTimeElapsed)
                    ValidatorInfo.OpenTaskUpdaterStream.Close()
                Else
                    ValidatorInfo.OpenTaskUpdaterStream = New StreamWriter _
                     (
                     Path.Combine(.GStr_Path, "TaskStatus.txt"), True
                     )

                    ValidatorInfo.OpenTaskUpdaterStream.WriteLine()
                    ValidatorInfo.OpenTaskUpdaterStream.WriteLine(
                      "Task ended at: " & ValidatorInfo.TaskEndTime)

                    ValidatorInfo.OpenTaskUpdaterStream.WriteLine(
                 "Total Time Elapsed: " &
                 ValidatorInfo.GetTotalTimeElapsed)
                    ValidatorInfo.OpenTaskUpdaterStream.Close()
                End If

                _recordset.MoveNext
            End While
            ' The task's SQL tables are dropped once, after all rows, whether or not any report
            ' failed.
            DropTaskSQLTables_test(_dataHandler.SingleSQLDbName("."))
            ' Error trapping is switched off before the rethrow, so the stored exception reaches
            ' the caller instead of being swallowed by Resume Next.
            On Error GoTo 0
            If reportError IsNot Nothing Then Throw reportError
        End With

    End Sub

    ''' <summary>
    ''' Deletes each .ark file in the folder and tries Kill on any file that File.Delete left
    ''' behind. Resume Next skips files that neither call could remove.
    ''' </summary>
    Private Sub DeleteArkFiles(ByRef folderPath As String)
        On Error Resume Next
        Dim fileName As String


        For Each fileName In Directory.GetFiles(folderPath, "*.ark")


            File.Delete(fileName)


            If File.Exists(fileName) Then
                Kill(fileName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The string flags come straight from the task row: email must be Y1 to send mail, and isZip
    ''' must be Y to zip the attachment.
    ''' </summary>
    Private Sub GenerateReport(ByVal email As String, ByVal emailFormat As String, ByVal toAddress As String, ByVal fromAddress As String, ByVal mailSubject As String, ByVal mailBody As String, ByVal smtpServer As String, ByVal isZip As String)

        ' A failed copy of the task's lists ends the report before it is collected, exported and
        ' mailed, and the error goes to RunExportTask.
        On Error GoTo 0

        Dim sharesRequired As Boolean
        Dim usersRequired As Boolean
        Dim printerFound As Boolean

        Dim installedPrinter As Object
        Dim reportSettings As WelraTor.Reports
        Dim foundPrinter As String
        Dim domainOrHost As String = ""
        foundPrinter = ""
        ' A named printer must match an installed printer's name. If none matches, the report is
        ' skipped with no error raised, and RunExportTask still logs the row's end time.
        If Not _printerName = "" Then
            printerFound = False

            For Each installedPrinter In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                If installedPrinter = _printerName Then
                    foundPrinter = installedPrinter
                    printerFound = True
                    Exit For
                End If
            Next

            If Not printerFound Then
                Exit Sub
            End If
        End If

        With _dataHandler

            ' Setting ColumnCount to 0 removes every column from the parent form's result grid
            ' before the new report fills it.
            .ParentForm.ResultGrid.ColumnCount = 0

            .GStr_Resource = "Reports"
            ScheduleModule.ReportExportPath = .Gstr_ExportPath

            txtStatus.Text = "Collecting report settings..."
            ' Refresh repaints the form so the status text shows while the long work below runs.
            Me.Refresh()
            reportSettings = New Reports
            reportSettings.GObj_DataHandler = _dataHandler
            ARKWECommon.ADConnectionManager.BackEndDatabase = ScheduleModule.BackEndDatabase
            ARKWECommon.ADConnectionManager.SQLServerName = ScheduleModule.SQLServerName
            ARKWECommon.ADConnectionManager.SQLServerUserName = ScheduleModule.SQLServerUserName
            ARKWECommon.ADConnectionManager.SQLServerUserPassword = ScheduleModule.SQLServerUserPassword
            ARKWECommon.ADConnectionManager.CurrentAuthMode = ScheduleModule.CurrentAuthMode


            ' A BackEndDatabase of 0 is the Jet back end, matching the Jet connection strings in
            ' CopyAccountsList. For it, CheckDb runs for Reports and CheckDbWithCount runs for
            ' indexes 1 to 9. The SQL back end instead checks one schedule database keyed by the
            ' table timestamp.
            If ScheduleModule.BackEndDatabase = 0 Then
                _dataHandler.CheckDb("Reports")
                For dbIndex As Integer = 1 To 9
                    _dataHandler.CheckDbWithCount("Reports", dbIndex)
                Next
            Else
                _dataHandler.CheckScheduleSQLDB("Reports", _dataHandler.Gstr_TableTimeStamp)
            End If
            usersRequired = reportSettings.IsUsersListSelectionRequired(_recordset("Report Name").Value)
            sharesRequired = reportSettings.IsSharesListSelectionRequired(_recordset("Report Name").Value)
            WriteReportLevelOptions()
            If usersRequired Then
                CopyAccountsList()
            End If
            ' A completed report advances the progress control four times. The early exit for a
            ' missing printer advances it none.
            _progressControl.Increment()
            If sharesRequired Then
                WriteSharedFoldersList()
            End If
            _progressControl.Increment()

            txtStatus.Text = "Collecting report..."
            Me.Refresh()

            ' IIf evaluates both DbName and SingleSQLDbName whatever the back end, then passes
            ' only the result that matches it.
            PrepareFolderPermissionsReport(_recordset("Report Name").Value, _taskName, IIf(ScheduleModule.BackEndDatabase = 0, _dataHandler.DbName("Reports"), _dataHandler.SingleSQLDbName("Reports")), _dataHandler.Gstr_TableTimeStamp, email, emailFormat, toAddress, fromAddress, mailSubject, mailBody, smtpServer, isZip, _recordset("Export").value)
            _progressControl.Increment()
            .GStr_Tab = reportSettings.GetReportName(_recordset("Report Name").value)
            ' Printing happens only when the printer lookup above found a match.
            If foundPrinter <> "" Then PrintReport(.GStr_Tab, ResultGrid)

            ' The domain is preferred and the host is the fallback. The email block repeats the
            ' same choice, so domainOrHost is also set when only mailing is on.
            If _recordset("Export").value = "Y1" Then
                If Not ScheduleModule.ISEmpty(.GStr_Domain) Then
                    domainOrHost = .GStr_Domain
                ElseIf Not ScheduleModule.ISEmpty(.GStr_Host) Then
                    domainOrHost = .GStr_Host
                End If
            End If
            If email = "Y1" Then
                If Not ScheduleModule.ISEmpty(.GStr_Domain) Then
                    domainOrHost = .GStr_Domain
                ElseIf Not ScheduleModule.ISEmpty(.GStr_Host) Then
                    domainOrHost = .GStr_Host
                End If

                'PERMISSIONS
                Dim pFlag As Boolean

                ' The grid's permission data is copied into a DataTable, which is handed to
                ' SendPowerMail as its last argument.
                Dim tblPermissionsExcel As New DataTable
                SavePermissionDataInTableForReportViwer(ResultGrid, tblPermissionsExcel)

                If isZip = "Y" Then
                    pFlag = True
                Else
                    pFlag = False
                End If
                ScheduleModule.SendPowerMail(.Gstr_ExportPath, toAddress, fromAddress, smtpServer, mailSubject, mailBody, .Gstr_ExportFormat, pFlag, domainOrHost, .GStr_Tab, "SELECT * FROM [tblPermissions]", .Gstr_ExportPath & "\TempPermissionForPrint.ark", False, "", True, tblPermissionsExcel)
            End If
            _progressControl.Increment()
            reportSettings = Nothing
        End With

    End Sub

    ''' <summary>
    ''' This has no error handler, so an error here ends the method and goes on through
    ''' GenerateReport to RunExportTask.
    ''' </summary>
    Private Sub CopyAccountsList()

        ' The ADO objects are late bound through COM, so their members are resolved only at run
        ' time.
        Dim infoConnection As Object = Nothing
        Dim reportsConnection As Object = Nothing
        Dim accountsRecordset As Object = Nothing
        Dim infoTablePrefix As String = String.Empty
        Try
        infoConnection = CreateObject("ADODB.Connection")
        reportsConnection = CreateObject("ADODB.Connection")
        accountsRecordset = CreateObject("ADODB.Recordset")

        If ScheduleModule.BackEndDatabase = 0 Then
            ' ARKInfo.src holds the source account list, and the task's own Reports database
            ' receives the copy.
            infoConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mGlob.CurrentPath("ARKInfo.src", True))
            reportsConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _dataHandler.DbName("Reports"))
        Else
            ' Connect to ARK SQL database.
            ScheduleModule.OpenDBConnectionEx(infoConnection, ARKWECommon.ADConnectionManager.GetSQLDBName)
            ' Connect to supplied SQL table.
            ScheduleModule.OpenDBConnectionEx(reportsConnection, _dataHandler.SingleSQLDbName("Reports"))

            ' Only the SQL back end uses a prefix. The Jet query reads the plain [tblAccountsList]
            ' table.
            infoTablePrefix = ARKWECommon.ADConnectionManager.GetSQLTablesName & "Info"
        End If

        ' ADO State is a bit flag in which 1 means open. And-ing the two states is nonzero here
        ' when both connections are open.
        If infoConnection.State And reportsConnection.State Then
            ' Query from Info table
            accountsRecordset.Open("Select * from [" + infoTablePrefix + "tblAccountsList] where TaskName = " & ScheduleModule.Quotes(_taskName) & " and ReportID = " & ScheduleModule.Quotes(_recordset("Report Name").value), infoConnection, 0, 1)

            ' Query from own table.
            If accountsRecordset.State Then
                While Not accountsRecordset.EOF
                    ' Each source row becomes one insert into this run's table, whose name is
                    ' built from the SQL tables prefix, the table timestamp and tblAccountsList.
                    ' TaskName comes from _taskName, while the other three values come from the
                    ' source row, each quoted by ScheduleModule.Quotes.
                    reportsConnection.Execute("Insert into [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & _dataHandler.Gstr_TableTimeStamp & "tblAccountsList] ([TaskName],[ReportID],[Server Name],[Account Name])" & " values (" & ScheduleModule.Quotes(_taskName) & "," & ScheduleModule.Quotes(accountsRecordset("ReportID").value) & "," & ScheduleModule.Quotes(accountsRecordset("Server Name").value) & "," & ScheduleModule.Quotes(accountsRecordset("Account Name").value) & ")")
                    accountsRecordset.MoveNext
                End While
                accountsRecordset.Close()
            End If
            ' The info connection is closed here when both opened, and below otherwise; the reports
            ' connection is closed below regardless.
            infoConnection.Close()
        End If

        Finally
            ' The Finally block runs on success and on error alike, so the recordset and both
            ' connections are closed even when a query or insert fails.
            ScheduleModule.CloseRecordset(accountsRecordset, True)
            ScheduleModule.CloseConnection(infoConnection)
            ScheduleModule.CloseConnection(reportsConnection)
        End Try

        infoConnection = Nothing

        accountsRecordset = Nothing
        reportsConnection = Nothing

    End Sub

End Class
