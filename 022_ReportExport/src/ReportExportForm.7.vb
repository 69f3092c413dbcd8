Imports System.IO

Partial Friend Class ReportExportForm
    Inherits System.Windows.Forms.Form

    Private Sub RunExport()
        ' Any failing statement is skipped and execution continues with the next one, so a failed
        ' export or log write does not stop the remaining reports.
        On Error Resume Next
        Dim hostInputOption As Short
        Dim profileType As ScheduleModule.ScanProfileType
        Dim hostOption As String
        Dim exportFolder As String
        Dim reportName As String
        Dim resourceName As String = String.Empty
        Dim subReportName As String

        hostOption = ""

        With _dataHandler
            exportFolder = _recordset("Export Path").value & "\" & _taskName
            ' Dir returns an empty string when the folder is missing; the attribute flags let it
            ' also find read-only, hidden or system folders, so those are not created again.
            If Len(Dir(exportFolder, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Directory)) = 0 Then
                If Not ScheduleModule.CreateFolder(exportFolder) Then
                    Exit Sub
                End If
            End If
            ' Clears any error left by the Dir or folder checks.
            Err.Clear()

            ' A new folder is made for each run. Colons in the time are swapped for dots because
            ' Windows folder names cannot hold them, so "14:05:09" becomes "14.05.09".
            .Gstr_ExportPath = exportFolder & "\" & Format(Today, "yyyy-MM-dd") & " " & Replace(CStr(TimeOfDay), ":", ".")
            ' Other code reads the run folder from ScheduleModule.
            ScheduleModule.ReportExportPath = .Gstr_ExportPath
            If Len(Dir(.Gstr_ExportPath, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Directory)) = 0 Then
                If Not ScheduleModule.CreateFolder(.Gstr_ExportPath) Then
                    Exit Sub
                End If
            End If

            'Do everything you need to do here with the relevant values from the record in the DB (table labelled eg."Sch20000910094523")
            'Do until all records are processed in the TaskList Table which relates to this scheduled task.
            Do While Not _recordset.EOF
                reportName = _recordset("Report Name").Value

                ' Only the text handed to GetDisplayTabNameFromInternalTabName changes, because
                ' the split below trims both halves anyway.
                If reportName = "Domains-Shares" Then
                    reportName = "Domains - Shares"
                End If

                ' Splits at the first hyphen, so "Users and Groups - Members" gives "Users and
                ' Groups" and "Members". A name without a hyphen is used whole as the resource.
                If InStr(reportName, "-") > 0 Then
                    resourceName = Mid(reportName, 1, InStr(reportName, "-") - 1).Trim
                Else
                    resourceName = reportName.Trim
                End If
                subReportName = Mid(reportName, InStr(reportName, "-") + 1).Trim
                'Set SQL/Access db name for the export tab to write to when saving the report

                If BackEndDatabase = 1 Then
                    'UPGRADE_WARNING: Couldn't resolve default property of object _dataHandler.Gstr_TableTimeStamp. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    'UPGRADE_WARNING: Couldn't resolve default property of object SQLExportTimeStamp. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    _dataHandler.Gstr_TableTimeStamp = "Sch" & Format(Today, "yyyyMMdd").Trim & Format(TimeOfDay, "HHmmss")
                    SQLExportTimeStamp = System.DateTime.Now.ToString()
                End If

                ValidatorInfo = New ARKWECommon.ValidatorStreamInfo
                ' Opened in append mode, so a second run of the same report in this folder adds to
                ' the existing log.
                ValidatorInfo.OpenStream = New StreamWriter(.Gstr_ExportPath & "\" & "TaskInfo(" & _recordset("Report Name").Value & ").txt", True)
                ARKWECommon.mGlob.InitTaskLog(.Gstr_ExportPath & "\" & "TaskInfo(" & _recordset("Report Name").Value & ").txt", ValidatorInfo.OpenStream)
                ValidatorInfo.OpenStream.WriteLine("Task Name: " & _taskName)
                ValidatorInfo.OpenStream.WriteLine("Report Name: " & _recordset("Report Name").Value)
                ValidatorInfo.TaskStartTime = System.DateTime.Now.ToLocalTime().ToString()
                ValidatorInfo.OpenStream.WriteLine("Started at: " & ValidatorInfo.TaskStartTime)


                ' The two combined resources are renamed to their internal names. The tab comes
                ' from the display-name lookup and the file keeps the stored report name. The Else
                ' branch swaps these two roles.
                If resourceName = "Users and Groups" Then
                    _dataHandler.GStr_Resource = "Users"
                    resourceName = "Users"
                    reportName = "Users-" & subReportName
                    'UPGRADE_WARNING: Couldn't resolve default property of object GetDisplayTabNameFromInternalTabName(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    reportName = ScheduleModule.GetDisplayTabNameFromInternalTabName(reportName)
                    .GStr_FileName = _recordset("Report Name").Value
                    .GStr_Tab = reportName
                ElseIf resourceName = "Shares and Resources" Then
                    _dataHandler.GStr_Resource = "Resources"
                    resourceName = "Resources"
                    reportName = "Resources" & "-" & subReportName
                    'UPGRADE_WARNING: Couldn't resolve default property of object GetDisplayTabNameFromInternalTabName(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    reportName = ScheduleModule.GetDisplayTabNameFromInternalTabName(reportName)
                    .GStr_FileName = _recordset("Report Name").Value
                    .GStr_Tab = reportName
                Else
                    _dataHandler.GStr_Resource = resourceName
                    reportName = ScheduleModule.GetDisplayTabNameFromInternalTabName(reportName)
                    .GStr_FileName = reportName
                    .GStr_Tab = _recordset("Report Name").Value
                End If

                ' The trailing backslash is needed because the cleanup pattern "*.ark" is appended
                ' directly to this path.
                .GStr_Path = .Gstr_ExportPath & "\"

                'UPGRADE_WARNING: Couldn't resolve default property of object _dataHandler.Gstr_ExportFormat. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                .Gstr_ExportFormat = _recordset("Export Format").value

                If _recordset("Print").Value = "Y" Then
                    _printerName = _recordset("Printer").value
                Else
                    _printerName = ""
                End If

                ' Back end 0 uses the path of ARKInfo.src. Any other value uses the SQL database
                ' name.
                Dim rptOptn As String = IIf(BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath("ARKInfo.src", True), ARKWECommon.ADConnectionManager.GetSQLDBName())
                'UPGRADE_WARNING: Couldn't resolve default property of object GetReportHostInputOption(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                hostInputOption = GetReportHostInputOption(rptOptn, _recordset("Report Name").value, _taskName, hostOption, profileType)

                ' Only options 0 and 1 export anything. For other values the log is still closed
                ' and cleanup still runs.
                Select Case hostInputOption
                    Case 0
                        Call ExportScheduleData(_taskName, _recordset("Report Name").value, _recordset("Export").value, _recordset("Export Format").value, _recordset("Print").value, _printerName, resourceName, Nothing, IIf(BackEndDatabase = 0, _dataHandler.DbName(resourceName), _dataHandler.SingleSQLDbName(resourceName)), _recordset("Email").value, _recordset("Email Format").value, _recordset("To Address").value, _recordset("From Address").value, _recordset("Mail Subject").value, _recordset("Mail Body").value, _recordset("SMTP Server").value, _recordset("Is Zip").value)
                    Case 1
                        Call PrepareStandardReportData(IIf(BackEndDatabase = 0, _dataHandler.DbName(resourceName), _dataHandler.SingleSQLDbName(resourceName)), resourceName, _recordset("Report Name").value, reportName, hostInputOption, hostOption, profileType, Nothing, _recordset("Export").value, _recordset("Export Format").value, _recordset("Print").value, _printerName, _recordset("Email").value, _recordset("Email Format").value, _recordset("To Address").value, _recordset("From Address").value, _recordset("Mail Subject").value, _recordset("Mail Body").value, _recordset("SMTP Server").value, _recordset("Is Zip").value)
                End Select
                ' Advancing here, before the log is closed, keeps the loop moving even when the
                ' export above failed.
                _recordset.MoveNext()
                ValidatorInfo.TaskEndTime = System.DateTime.Now.ToLocalTime().ToString()
                ValidatorInfo.OpenStream.WriteLine("Ended at: " & ValidatorInfo.TaskEndTime.ToString)
                ValidatorInfo.OpenStream.WriteLine("Total Time Elapsed: " & ValidatorInfo.GetTotalTimeElapsed())
                ValidatorInfo.OpenStream.Flush()
                ValidatorInfo.OpenStream.Close()

                ' Runs for every report, whatever the back end, after that report's log is closed.
                DropTaskSQLTables_test(_dataHandler.SingleSQLDbName(resourceName))
                'Delete the files that get created following a report so that next time a report is run there will be no conflict with file names.
                Kill(.GStr_Path & "*.ark")
            Loop
        End With

    End Sub
End Class
