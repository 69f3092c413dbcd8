' Exports every scheduled report row of the current recordset into a fresh timestamped folder
' under the task's export path. Each row gets its own append-mode TaskInfo text file recording its
' name, start time, end time and elapsed time. It is then run through RunReport or GenerateReport,
' depending on the host input option that ScheduleModule returns. Execution continues past runtime
' errors, and the last report error is rethrown once the loop and table cleanup finish.
Imports ARKWECommon.ADConnectionManager
Imports System.IO

Partial Class ReportExportForm
    Inherits System.Windows.Forms.Form

    Private Sub ExportReports()
        ' Any runtime error moves on to the next statement, so callers check Err.Number after the
        ' steps that matter instead of catching exceptions.
        On Error Resume Next
        Dim hostOption As Short
        Dim report As WelraTor.Reports
        Dim taskExportPath As String
        Dim scanProfileType As ScheduleModule.ScanProfileType
        Dim reportError As Exception = Nothing

        Dim scanProfileName As String = ""

        With _dataHandler
            ' Reads the current row before the loop starts, so the export path comes from the
            ' first report row.
            taskExportPath = _recordset("Export Path").value & "\" & _taskName
            MkDir(taskExportPath)
            ' Clears the error MkDir raises when the task folder already exists, so it is not
            ' later taken for a report failure.
            Err.Clear()
            ' Colons are replaced because Windows paths cannot contain them, e.g. a time of
            ' 14:05:09 becomes 14.05.09 in the folder name.
            .Gstr_ExportPath = taskExportPath & "\" & Format(Today, "yyyy-MM-dd") & " " & Replace(TimeOfDay, ":", ".")
            MkDir(.Gstr_ExportPath)
            ScheduleModule.ReportExportPath = .Gstr_ExportPath

            If ARKWECommon.ADConnectionManager.BackEndDatabase = BackEndDB.Access Then
                .CheckDb("Reports")
            Else
                .CheckScheduleSQLDB("Reports", _dataHandler.Gstr_TableTimeStamp)
            End If

            Do Until _recordset.EOF
                report = New WelraTor.Reports
                report.GObj_DataHandler = _dataHandler

                ' Connection settings are copied from ScheduleModule into the shared connection
                ' manager on every row, before any report code uses them.
                ARKWECommon.ADConnectionManager.BackEndDatabase = ScheduleModule.BackEndDatabase
                ARKWECommon.ADConnectionManager.SQLServerName = ScheduleModule.SQLServerName
                ARKWECommon.ADConnectionManager.SQLServerUserName = ScheduleModule.SQLServerUserName
                ARKWECommon.ADConnectionManager.SQLServerUserPassword = ScheduleModule.SQLServerUserPassword
                ARKWECommon.ADConnectionManager.CurrentAuthMode = ScheduleModule.CurrentAuthMode

                ValidatorInfo = New ARKWECommon.ValidatorStreamInfo()

                ' Clears Err so that the log call and the later failure check only see errors from
                ' this report.
                Err.Clear()
                .GStr_FileName = report.GetReportName(_recordset("Report Name").value)
                ARKWECommon.mGlob.WriteToLog(Err.Number, "Schedule", "frmExporter-CollectBuiltinReport", "Selected Report: " & .GStr_FileName)

                report.EnumMode = _enumMode

                report = Nothing

                ' Opened with append set to True, so a report name repeated in the same run adds
                ' to the same TaskInfo file.
                ValidatorInfo.OpenStream = New StreamWriter(.Gstr_ExportPath & "\" & "TaskInfo(" & .GStr_FileName & ")" & ".txt", True)
                ARKWECommon.mGlob.InitTaskLog(.Gstr_ExportPath & "\" & "TaskInfo(" & .GStr_FileName & ")" & ".txt", ValidatorInfo.OpenStream)

                ValidatorInfo.OpenStream.WriteLine("Task Name: " & _taskName)
                ValidatorInfo.OpenStream.WriteLine("Report Name: " & .GStr_FileName)
                ValidatorInfo.TaskStartTime = DateTime.Now.ToLocalTime().ToString()
                ValidatorInfo.OpenStream.WriteLine("Started at: " & ValidatorInfo.TaskStartTime.ToString())
                .GStr_Path = .Gstr_ExportPath & "\"
                .Gstr_ExportFormat = _recordset("Export Format").value

                ' Only the exact value "Y" selects the row's printer; any other value leaves the
                ' printer name empty.
                If _recordset("Print").value = "Y" Then
                    _printerName = _recordset("Printer").value
                Else
                    _printerName = ""
                End If

                hostOption = ScheduleModule.GetReportHostInputOption((IIf(ScheduleModule.BackEndDatabase = BackEndDB.Access, ARKWECommon.mGlob.CurrentPath("ARKInfo.src", True), GetSQLDBName())), _recordset("Report Name").value, _taskName, scanProfileName, scanProfileType)

                ' Option 1 runs with the row's scan profile; any other value besides 0 and 1 runs
                ' nothing for the row.
                If hostOption = 0 Then
                    RunReport(_recordset("Email").value, _recordset("Email Format").value, _recordset("To Address").value, _recordset("From Address").value, _recordset("Mail Subject").value, _recordset("Mail Body").value, _recordset("SMTP Server").value, _recordset("Is Zip").value)
                ElseIf hostOption = 1 Then
                    GenerateReport(_recordset("Email").value, _recordset("Email Format").value, _recordset("To Address").value, _recordset("From Address").value, _recordset("Mail Subject").value, _recordset("Mail Body").value, _recordset("SMTP Server").value, _recordset("Is Zip").value, scanProfileName, scanProfileType, ScheduleModule.HostInputOption.HostInputOptionFromScanProfile)
                End If
                ' A failed report is kept; the remaining reports still run, and the error then goes
                ' to OnFormActivated, which logs the run as failed.
                If Err.Number <> 0 Then reportError = Err.GetException()

                ' Removes the intermediate .ark files in the export folder before the next report
                ' runs.
                Call Kill(.GStr_Path & "*.ark")

                ' The next row is fetched before the log is closed, and the closing lines still
                ' use this report's ValidatorInfo.
                _recordset.MoveNext()

                ValidatorInfo.TaskEndTime = DateTime.Now.ToLocalTime().ToString()
                ValidatorInfo.OpenStream.WriteLine("Ended at: " & ValidatorInfo.TaskEndTime)
                ValidatorInfo.OpenStream.WriteLine("Total Time Elapsed: " & ValidatorInfo.GetTotalTimeElapsed())
                ValidatorInfo.OpenStream.Flush()
                ValidatorInfo.OpenStream.Close()
            Loop

            Me.DropTaskSQLTables_test(_dataHandler.SingleSQLDbName("."))
            On Error GoTo 0
            ' Error handling is restored first, so this Throw reaches the caller; only the last
            ' failing report's error survives.
            If reportError IsNot Nothing Then Throw reportError
        End With
    End Sub
End Class
