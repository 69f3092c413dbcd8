' Supports the report-scheduling form in two ways: it removes stored schedule rows for reports
' that are no longer selected, and it fills the form's scheduling controls from an existing task.
' The purge builds one quoted, comma-separated list from a list control's items and uses it in
' "not in" clauses across several tables. It opens either an ADODB connection or a server
' connection, depending on the configured back end, and closes it the matching way. The loader
' fills a ScheduleSettings object from defaults and then from the scheduler before copying its
' fields into the form's controls.
Imports SELLETOCommon.mGlob
Imports SELLETOScanner.ScanInfo
Imports SELLETOScanner.ScanMgr
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports SELLETOCommon
Imports ReportSelection.MainModule
Imports ReportSelection.MainModule.GObj_DataHandler

Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

#Region ""
    ''' <summary>
    ''' Deletes stored rows whose report name or ID is not among the list's items, optionally only
    ''' for one task; blnScanOptions picks the scan-option tables instead of the criteria tables.
    ''' </summary>
    Private Sub PurgeRemovedReports(ByRef objList As Object, ByRef blnScanOptions As Boolean, Optional ByRef strTaskName As String = "", Optional ByRef blnReserved As Boolean = False)
        Dim strRep As String = ""
        Dim colDBObj As Object = Nothing, blnFlag As Boolean = False
        Dim strTblName As String = String.Empty
        Dim i As Short
        ' An empty list must stop here, because the Left call below would get length -1 and "not
        ' in ()" would not be valid SQL.
        If objList.Items.Count = 0 Then Exit Sub
        For i = 0 To objList.Items.Count - 1
            strRep = strRep & mGlob.Quotes(objList.Items(i)) & ","
        Next
        ' Drops the trailing comma, so two items A and B give their quoted forms joined as "A,B"
        ' without a final comma.
        strRep = Strings.Left(strRep, Len(strRep) - 1)
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            colDBObj = CreateObject("ADODB.Connection")
            ' On the MDB back end strTblName stays empty, so the table names below get only the
            ' GetSQLTablesName prefix.
            blnFlag = OpenConnection(colDBObj, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            blnFlag = mGlob.OpenDBConnectionEx(colDBObj, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            strTblName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If

        ' If the back end is neither MDB nor SQL, or the open fails, blnFlag stays False and
        ' nothing is deleted.
        If blnFlag = True Then
            ' A non-empty task name limits each delete to that task's rows; otherwise the rows of
            ' every task are purged.
            If Not mGlob.ISEmpty(strTaskName) Then
                colDBObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTblName & "tblScheduledReports] where [TaskName] = " & mGlob.Quotes(strTaskName) & " and  [Report Name] not in (" & strRep & ")", , adExecuteNoRecords)
                colDBObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTblName & "tblSchedules] where [TaskName] = " & mGlob.Quotes(strTaskName) & " and [STab] not in (" & strRep & ")", , adExecuteNoRecords)
            Else
                colDBObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTblName & "tblScheduledReports] where [Report Name] not in (" & strRep & ")", , adExecuteNoRecords)
                colDBObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTblName & "tblSchedules] where [STab] not in (" & strRep & ")", , adExecuteNoRecords)
            End If
            If blnScanOptions Then
                If Not mGlob.ISEmpty(strTaskName) Then
                    colDBObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTblName & "tblDomainScanOption] where [TaskName] = " & mGlob.Quotes(strTaskName) & " and [Report Name] not in (" & strRep & ")", , adExecuteNoRecords)
                    colDBObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTblName & "tblDomainSummaryHostsList] where [TaskName] = " & mGlob.Quotes(strTaskName) & " and [Report Name] not in (" & strRep & ")", , adExecuteNoRecords)
                Else
                    colDBObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTblName & "tblDomainScanOption] where [Report Name] not in (" & strRep & ")", , adExecuteNoRecords)
                    colDBObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTblName & "tblDomainSummaryHostsList] where [Report Name] not in (" & strRep & ")", , adExecuteNoRecords)
                End If
            Else
                If Not mGlob.ISEmpty(strTaskName) Then
                    ' The criteria tables match on ReportID, but they are compared against the
                    ' same list of item texts used for report names.
                    colDBObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTblName & "tblCriteria1] where [TaskName] = " & mGlob.Quotes(strTaskName) & " and [ReportID] not in (" & strRep & ")", , adExecuteNoRecords)
                    colDBObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTblName & "tblCriteria2] where [TaskName] = " & mGlob.Quotes(strTaskName) & " and [ReportID] not in (" & strRep & ")", , adExecuteNoRecords)
                Else
                    colDBObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTblName & "tblCriteria1] where [ReportID] not in (" & strRep & ")", , adExecuteNoRecords)
                    colDBObj.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName() & strTblName & "tblCriteria2] where [ReportID] not in (" & strRep & ")", , adExecuteNoRecords)
                End If
            End If
            ' Closes the connection with the helper that matches how it was opened above.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                CloseConnection(colDBObj)
            Else
                mGlob.CloseDBConnectionEx(colDBObj)
            End If
        End If
        colDBObj = Nothing
    End Sub

    ''' <summary>
    ''' Loads the default schedule, then the named task's details, into objSchedule, and shows them
    ''' in the form; returns False only when either load reports failure.
    ''' </summary>
    Private Function LoadTaskIntoForm(ByRef strTaskName As String, ByRef objSchedule As ScheduleSettings) As Boolean
        ' Errors on any later line are ignored, so a failed control assignment does not stop the
        ' load, and the function still returns True.
        On Error Resume Next
        Dim blnIsTaskExist As Boolean = False
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Dim blnFlag As Boolean = LoadDefaultSchedule(objSchedule)
        ' Each early exit restores the default cursor, because the wait cursor set above would
        ' otherwise remain.
        If blnFlag = False Then LoadTaskIntoForm = blnFlag : System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default : Exit Function
        Err.Clear()
        ' Existence is checked before the details are loaded; a missing task marks the schedule as
        ' one that must be re-created.
        blnIsTaskExist = DomainTreeBuilder.IsTaskExists(strTaskName)
        blnFlag = LoadTaskDetailsFromScheduler(strTaskName, objSchedule)
        If blnFlag = False Then LoadTaskIntoForm = blnFlag : System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default : Exit Function
        objSchedule.m_blnIsReCreated = Not blnIsTaskExist
        TxtTaskName.Text = objSchedule.m_strTaskName
        txtRunas.Text = objSchedule.m_strRunAs
        If blnIsTaskExist Then
            ' Types 0 to 2 map directly to combo indexes, and higher types shift down by one, so
            ' type 3 also selects index 2 and type 4 selects index 3. The Monthly case below then
            ' tells types 2 and 3 apart.
            cboScheduleTask.SelectedIndex = IIf(objSchedule.m_lScheduleType < 3, objSchedule.m_lScheduleType, objSchedule.m_lScheduleType - 1)
            Select Case cboScheduleTask.Text
                Case "Daily"
                    UDDay.Value = objSchedule.m_varvnInterval
                Case "Weekly"
                    WeekIntervalUpDown.Value = objSchedule.m_varvnInterval
                    ' Each day box is checked when its caption, upper-cased and with the mnemonic
                    ' "&" removed (for example "&Mon" becomes "MON"), appears anywhere in
                    ' m_varvmsMax.
                    chkday0.CheckState = IIf(InStr(objSchedule.m_varvmsMax, UCase(Replace(chkday0.Text, "&", ""))) > 0, CheckState.Checked, CheckState.Unchecked)
                    chkday1.CheckState = IIf(InStr(objSchedule.m_varvmsMax, UCase(Replace(chkday1.Text, "&", ""))) > 0, CheckState.Checked, CheckState.Unchecked)
                    chkday2.CheckState = IIf(InStr(objSchedule.m_varvmsMax, UCase(Replace(chkday2.Text, "&", ""))) > 0, CheckState.Checked, CheckState.Unchecked)
                    chkday3.CheckState = IIf(InStr(objSchedule.m_varvmsMax, UCase(Replace(chkday3.Text, "&", ""))) > 0, CheckState.Checked, CheckState.Unchecked)
                    chkday4.CheckState = IIf(InStr(objSchedule.m_varvmsMax, UCase(Replace(chkday4.Text, "&", ""))) > 0, CheckState.Checked, CheckState.Unchecked)
                    chkday5.CheckState = IIf(InStr(objSchedule.m_varvmsMax, UCase(Replace(chkday5.Text, "&", ""))) > 0, CheckState.Checked, CheckState.Unchecked)
                    chkday6.CheckState = IIf(InStr(objSchedule.m_varvmsMax, UCase(Replace(chkday6.Text, "&", ""))) > 0, CheckState.Checked, CheckState.Unchecked)
                Case "Monthly"
                    If objSchedule.m_lScheduleType = 2 Then
                        OptDay.Checked = True
                        ' The handler is called directly so whatever it does for this option runs
                        ' before the month-day value is assigned.
                        OnMonthDayCheckedChanged(OptDay, New EventArgs)
                        UDMonthDay.Value = objSchedule.m_varvnInterval
                    Else
                        OptThe.Checked = True
                        ' The same is done for the weekday option before its ordinal and day
                        ' selections are set.
                        OnScheduleCheckedChanged(OptThe, New EventArgs)
                        WeekOrdinalCombo.SelectedIndex = objSchedule.m_lRunWeek
                        cboday.SelectedIndex = objSchedule.m_lWeekDays
                    End If
                Case "Once"
                    DtpOnce.Value = objSchedule.m_strStartDate
                Case "At System startup"
                Case "At Logon"
                Case "When idle"
                    UDMin.Value = objSchedule.m_varvnInterval
            End Select
            ' Only the first four schedule entries take a start time, built from the stored date
            ' and time wrapped in "#" date-literal delimiters.
            Select Case cboScheduleTask.SelectedIndex
                Case 0, 1, 2, 3
                    dtpStartTime.Value = "#" & objSchedule.m_strStartDate & " " & objSchedule.m_strStartTime & "#"
            End Select
        End If
        LoadTaskIntoForm = True
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Function
#End Region

End Class
End Namespace
