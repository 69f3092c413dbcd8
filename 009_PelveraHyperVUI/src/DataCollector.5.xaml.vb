' The DataCollector window's code turns schedule and export choices into a Windows scheduled task,
' keeps an Access results table's columns in step with the chosen counters, and stores export and
' email settings for a scheduled report. CreateSchedule copies frequency controls from
' uptExportSettings and dates and repeat values from m_ScheduleInfo into a ScheduleTaskSettings
' and saves it. In Edit mode it first removes the task named by m_ScheduleName through the Task
' Scheduler COM service. FormTableCreateQueryForMDB either adds missing counter columns to an
' existing table or builds a CREATE TABLE whose leading columns depend on the area.
' InsertScheduleInfo appends one tblScheduledReports row using Access or SQL Server helpers,
' chosen by ADConnectionManager.BackEndDatabase, and all three methods log errors through
' WriteToLog instead of raising them.
Imports Pelvera.Windows.Application.Schedule
Imports Hyper_V_Suite_Common
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Management
Imports System.Security.Principal
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Media.Effects
Imports System.Xml.Schema
Partial Public Class DataCollector
    Inherits System.Windows.Window

#Region " Variable Declarations"

    ''' <summary>
    ''' Supplies the start and end dates, repeat values, selected months and schedule type that
    ''' CreateSchedule copies into the task; it is read without a Nothing check, so if it is unset
    ''' the outer Catch logs the failure and CreateSchedule returns Nothing.
    ''' </summary>
    Private m_ScheduleInfo As ScheduleInfo
    ''' <summary>
    ''' Export and email choices that InsertScheduleInfo writes into the report row; its IsDirty
    ''' flag is cleared only after the row is stored.
    ''' </summary>
    Private dataExportSettings As ExportSettings
    ''' <summary>
    ''' Settings page whose frequency combo, interval spinners, weekday checkboxes and date pickers
    ''' decide the run type and timing in CreateSchedule.
    ''' </summary>
    Private uptExportSettings As PgDataCollectorSettings
    ''' <summary>
    ''' Name of the existing task to stop and delete in Edit mode; it can differ from the stName
    ''' given to the new task.
    ''' </summary>
    Private m_ScheduleName As String
#End Region

    ''' <summary>
    ''' Fills and saves the task settings. Any error is logged, not raised, and Nothing is returned.
    ''' </summary>
    Private Function CreateSchedule(ByVal stName As String, ByVal strUser As String, ByVal strPwd As String) As ScheduleTaskSettings
        Dim ostTask As Object
        Dim ostFolder As Object
        Dim ost As New ScheduleTaskSettings
        Dim strTaskName As String
        Dim strWeek As String = ""

        Try
            ' These two values are set through the type itself, not through ost, so they apply to
            ' every ScheduleTaskSettings instance.
            ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath & "\HyperVMonitorSchedule.exe"
            ScheduleTaskSettings.AssociateProductScheduleHandle("HyperVSuiteScheduleMgr.JobScheduler", "HyperVSuiteScheduleMgrLIB_1286")

            ost.ScheduleTaskName = stName
            ost.UserName = strUser
            ost.Password = strPwd
            ost.EnableSchedule = True

            'Delete the exisiting task if mode is edit
            If gTaskSettings.Mode = "Edit" Then
                ' The inner Try keeps a failed lookup or delete from aborting the method: the
                ' error is logged, the new settings are still built and saved, and the old task
                ' may remain.
                Try
                    ostTask = CreateObject("Schedule.Service")
                    ostTask.Connect()
                    ostFolder = ostTask.GetFolder("\")
                    ' GetTask takes a path from the root folder, hence the leading backslash,
                    ' while DeleteTask takes the bare name; Stop(0) ends a running instance before
                    ' the delete.
                    ostTask = ostFolder.GetTask("\" & m_ScheduleName)

                    ostTask.Stop(0)
                    ostFolder.DeleteTask(m_ScheduleName, 0)
                Catch ex As Exception
                    WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "CreateSchedule-EditTask")
                End Try
            End If

            ''Schedule run settings
            Select Case uptExportSettings.cmbFrequency.Text
                Case "Daily"
                    ost.ScheduleRunType = ScheduleTaskRunType.Daily
                    ' Integer.Parse throws on empty or non-numeric spinner text, and the outer
                    ' Catch then returns Nothing; the same holds for every Parse below.
                    ost.DaysInterval = Integer.Parse(uptExportSettings.UDDay.Text.ToString)


                Case "Weekly"
                    ost.ScheduleRunType = ScheduleTaskRunType.Weekly
                    ost.WeeksInterval = Integer.Parse(uptExportSettings.UDWeek.Text.ToString)

                    ' Each name is prefixed with " | " only once strWeek is non-empty, so there is
                    ' no leading separator. For example, Monday and Friday checked give "Monday |
                    ' Friday", stored as "MONDAY | FRIDAY"; with no box checked the value is an
                    ' empty string.
                    strWeek = String.Empty
                    strWeek = If(uptExportSettings.Sunday.IsChecked, "Sunday", "")
                    strWeek = strWeek & If(uptExportSettings.Monday.IsChecked, If(strWeek = String.Empty, "", " | ") & "Monday", "")
                    strWeek = strWeek & If(uptExportSettings.Tuesday.IsChecked, If(strWeek = String.Empty, "", " | ") & "Tuesday", "")
                    strWeek = strWeek & If(uptExportSettings.Wednesday.IsChecked, If(strWeek = String.Empty, "", " | ") & "Wednesday", "")
                    strWeek = strWeek & If(uptExportSettings.Thursday.IsChecked, If(strWeek = String.Empty, "", " | ") & "Thursday", "")
                    strWeek = strWeek & If(uptExportSettings.Friday.IsChecked, If(strWeek = String.Empty, "", " | ") & "Friday", "")
                    strWeek = strWeek & If(uptExportSettings.Saturday.IsChecked, If(strWeek = String.Empty, "", " | ") & "Saturday", "")

                    ost.SelectedWeekDays = strWeek.ToUpper
                Case "Monthly"
                    ' With optDay checked a day number is used; otherwise the week position and
                    ' weekday are the zero-based SelectedIndex values of the two combos, which are
                    ' -1 when nothing is selected. SelectedMonths is set in both cases.
                    If uptExportSettings.optDay.IsChecked Then
                        ost.ScheduleRunType = ScheduleTaskRunType.MonthlyByDate
                        ost.DayOfMonth = Integer.Parse(uptExportSettings.UDMonthDay.Text.ToString)
                    Else
                        ost.ScheduleRunType = ScheduleTaskRunType.MonthlyByWeekDay

                        ost.WeekPart = uptExportSettings.cboWeek.SelectedIndex
                        ost.WeekDays = uptExportSettings.cboday.SelectedIndex
                    End If
                    ost.SelectedMonths = m_ScheduleInfo.m_varMonthsSel
                Case "Once"
                    ost.ScheduleRunType = ScheduleTaskRunType.OneTime
                    ost.StartDate = uptExportSettings.DtpOnce.SelectedDate
                    ' "HH:mm" is a 24-hour format, so 2:05 PM becomes "14:05".
                    ost.StartTime = uptExportSettings.dtpStartTime.Value.ToString("HH:mm")

                Case "At System startup"
                    ost.ScheduleRunType = ScheduleTaskRunType.WhenSystemStarts
                Case "At Logon"
                    ost.ScheduleRunType = ScheduleTaskRunType.WhenUserLogs
                Case "When idle"
                    ost.ScheduleRunType = ScheduleTaskRunType.WhenMachineIdle
                    ost.IdleInterval = Integer.Parse(uptExportSettings.UDMin.Text.ToString)

            End Select

            ' Overwrites StartTime by combo position: indexes 0 through 3 both get the same
            ' "HH:mm" value, and any other index keeps whatever the text-based Select set.
            Select Case uptExportSettings.cmbFrequency.SelectedIndex
                Case 0 To 2
                    ost.StartTime = uptExportSettings.dtpStartTime.Value.ToString("HH:mm")
                Case 3
                    ost.StartTime = uptExportSettings.dtpStartTime.Value.ToString("HH:mm")
            End Select

            'Start and end date and repeat interval for all schedule types
            Select Case m_ScheduleInfo.m_lScheduleType
                Case 0, 1, 2, 3, 4
                    ost.StartDate = m_ScheduleInfo.m_strStartDate

                    If m_ScheduleInfo.m_blnEndDate Then
                        strTaskName = m_ScheduleInfo.m_strEndDate
                        ost.EndDate = strTaskName
                    Else
                        ' An empty EndDate means the task has no end date.
                        ost.EndDate = ""
                    End If

                    ' When m_blnRepeat is False, the repeat fields keep their defaults on the new
                    ' ost.
                    If m_ScheduleInfo.m_blnRepeat = True Then
                        ost.IsRepeated = m_ScheduleInfo.m_blnRepeat
                        ost.RepeatedDuration = m_ScheduleInfo.m_varRepeatDur
                        ost.RepeatedCount = m_ScheduleInfo.m_varRepeatCnt
                        ost.StopTaskIfStillRunning = IIf(m_ScheduleInfo.m_stoptaskifstillRunning, ScheduleTaskStopType.AtEndoftheRepeatTask, ScheduleTaskStopType.NoStop)
                    End If
            End Select
            ' Reached only if every step above succeeded; any exception skips the save, and the
            ' caller receives Nothing.
            ost.SaveScheduleSettings()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ScheduleCreation", "CreateSchedule")
            ost = Nothing
        End Try
        Return ost
    End Function


    ''' <summary>
    ''' Runs Jet DDL for the area's table: ALTER TABLE ADD for counters missing from an existing
    ''' table, or CREATE TABLE otherwise. sCreateCmd is ByRef. On the alter path new columns are
    ''' appended to the caller's value; on the create path a known area replaces it. Either way the
    ''' caller gets back the final list with its trailing comma trimmed.
    ''' </summary>
    Private Sub FormTableCreateQueryForMDB(ByVal sDbPath As String, ByRef sCreateCmd As String, ByVal dvData As DataRow(), AreaName As String)
        Dim sTblname As String = ""
        Dim objDao As Object = Nothing
        Dim vlst As List(Of String) = Nothing
        Dim sTemp As String = ""
        Try

            sTblname = GetTableName(AreaName)
            objDao = CreateObject("ADODB.Connection")
            objDao.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDbPath)
            If IsTableExistsInMDB(sDbPath, sTblname) Then
                vlst = GetAllColumnsFromTableMDB(objDao, sTblname)
                For Each drVar As DataRow In dvData
                    sTemp = drVar("CounterVariable").ToString
                    ' Dots are removed to form column names, for example "Pages.Sec" becomes
                    ' "PagesSec", and both branches strip them the same way.
                    If sTemp.Contains(".") Then
                        sTemp = sTemp.Replace(".", "")
                    End If
                    ' The comparison ignores case, and vlst grows as columns are queued, so a
                    ' counter that appears twice in dvData is added only once.
                    If Not vlst.Contains(sTemp, StringComparer.OrdinalIgnoreCase) Then
                        vlst.Add(sTemp)
                        sCreateCmd = sCreateCmd & "[" & sTemp & "] Double,"
                    End If
                Next
                sCreateCmd = sCreateCmd.TrimEnd(",")
                ' When no counter is new and the caller passed nothing, no ALTER statement is
                ' issued.
                If Not String.IsNullOrEmpty(sCreateCmd) Then
                    Dim quer As String = "ALTER TABLE [" & sTblname & "] ADD" & sCreateCmd & ""
                    objDao.execute("Alter Table [" & sTblname & "] Add" & sCreateCmd & "", , adExecuteNoRecords)
                End If
            Else

                ' The leading columns depend on the area group: Host areas carry Counter Category,
                ' VM areas carry VM Name, and VM Summary has no Instance Name but adds a memo Hard
                ' Disk Name. For any other AreaName, the caller's sCreateCmd stays as the prefix.
                If (AreaName = "Host Memory" Or AreaName = "Host Processor" Or AreaName = "Host Network" Or AreaName = "Host Storage") Then
                    sCreateCmd = "[Domain Name] Text(255), [Host Name] Text(255),[Counter Category] Text(255),[Instance Name] Text(255),[Time Stamped Recorded] Date,"
                ElseIf (AreaName = "VM Memory" Or AreaName = "VM Processor" Or AreaName = "VM Network" Or AreaName = "VM Storage") Then
                    sCreateCmd = "[Domain Name] Text(255), [Host Name] Text(255),[VM Name] Text(255),[Instance Name] Text(255),[Time Stamped Recorded] Date,"
                ElseIf AreaName = "VM Summary" Then
                    sCreateCmd = "[Domain Name] Text(255), [Host Name] Text(255),[VM Name] Text(255),[Time Stamped Recorded] Date,[Hard Disk Name] memo,"
                End If

                For Each drVar As DataRow In dvData
                    sTemp = drVar("CounterVariable").ToString
                    If sTemp.Contains(".") Then
                        sTemp = sTemp.Replace(".", "")
                    End If
                    ' Duplicates are found by a case-insensitive substring search in the command
                    ' built so far, so a repeated counter yields one column.
                    If sCreateCmd.IndexOf("[" & sTemp & "] Double", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Continue For
                    End If
                    sCreateCmd = sCreateCmd & "[" & sTemp & "] Double,"
                Next
                sCreateCmd = sCreateCmd.TrimEnd(",")
                objDao.execute("Create Table [" & sTblname & "](" & sCreateCmd & ")", , adExecuteNoRecords)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "FormTableCreateQueryForMDB")
        Finally
            ' An ADO State of 0 means closed, so only an open connection is closed, whether the
            ' DDL succeeded or failed.
            If objDao IsNot Nothing AndAlso objDao.State <> 0 Then objDao.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Appends one row linking the task name to the report, filled from dataExportSettings and mail
    ''' strings. Nothing is written when the connection or the table cannot be opened.
    ''' </summary>
    Private Sub InsertScheduleInfo(ByRef strSchName As String, ByRef strReportName As String, Optional ByRef stremailid As String = "", Optional ByRef objFileTransfer As Object = Nothing)
        Dim objdatabase As Object = Nothing
        Dim rs As Object = Nothing
        Dim blnOpenDB As Boolean
        Dim blnTblExists As Boolean = False
        Dim strDatabasePath As String = String.Empty
        Dim strDatabaseName As String = String.Empty

        Try
            ' If the backend matches neither branch, blnOpenDB stays False and the method does
            ' nothing.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Msaccess Then
                objdatabase = CreateObject("ADODB.Connection")
                blnOpenDB = OpenConnection(objdatabase, GObj_DataHandler.DbName("Schedule"))

            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSql Then
                blnOpenDB = OpenDBConnectionEx(objdatabase, GObj_DataHandler.SingleSQLDbName("Schedule"))
                ' For SQL Server, the table name is assembled from GetSQLTablesName(), this
                ' resource name and "tblScheduledReports".
                strDatabaseName = GObj_DataHandler.GetTableResName("Schedule")
            End If

            If blnOpenDB Then
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Msaccess Then
                    rs = CreateObject("ADODB.Recordset")
                    ' "where 1=2" returns no rows. It opens an empty updatable recordset for
                    ' AddNew, and its success also confirms that the table exists.
                    blnTblExists = OpenRecordSet(rs, "Select * from tblScheduledReports where 1=2", objdatabase, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSSql Then
                    blnTblExists = OpenRecordsetEx(objdatabase, rs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strDatabaseName & "tblScheduledReports] where 1=2")
                End If
                If blnTblExists Then
                    Dim lstEmailID As New List(Of String)

                    Dim sentemailaddress As String = String.Empty

                    rs.AddNew()
                    rs("TaskName") = strSchName
                    rs("Report Name") = strReportName

                    rs("Export") = IIf(dataExportSettings.ExportReport, "Y", "N")
                    rs("Export Path") = dataExportSettings.ExportPath
                    rs("Export Format") = dataExportSettings.ExportFormat

                    rs("Email") = IIf(dataExportSettings.EmailReport, "Y", "N")
                    rs("Email Format") = dataExportSettings.EmailFormat
                    rs("Display Name") = dataExportSettings.DisplayName

                    ' Joins the addresses with semicolons and then trims one leading and one
                    ' trailing separator, so a and b become "a;b". An empty list falls back to
                    ' SentAddress.
                    If lstEmailID.Count > 0 Then
                        sentemailaddress = ""
                        For Each addr In lstEmailID
                            sentemailaddress = sentemailaddress & ";" & addr
                        Next

                        If sentemailaddress.EndsWith(";") Then
                            sentemailaddress = sentemailaddress.Remove(sentemailaddress.Length - 1, 1)
                        End If
                        If sentemailaddress.StartsWith(";") Then
                            sentemailaddress = sentemailaddress.Remove(0, 1)
                        End If
                    Else
                        sentemailaddress = dataExportSettings.SentAddress
                    End If

                    rs("To Address") = sentemailaddress
                    ' These four mail fields are not taken from dataExportSettings, unlike the
                    ' export and email flags above.
                    rs("From Address") = strfromaddress
                    rs("Mail Subject") = strmailsubject
                    rs("Mail Body") = strmailbody
                    rs("SMTP Server") = strmailserver

                    If dataExportSettings.ISZIP Then
                        rs("Is Zip") = "Y"
                    Else
                        rs("Is Zip") = "N"
                    End If
                    rs.Update()
                    ' Cleared only after Update succeeds, so a failed write leaves the settings
                    ' marked dirty.
                    dataExportSettings.IsDirty = False
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Msaccess Then
                        CloseRecordset(rs)
                    Else
                        CloseRecordsetEx(rs)
                    End If
                    ' Setting rs and objdatabase to Nothing after a normal close means the Finally
                    ' block does not close them a second time.
                    rs = Nothing
                End If
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Msaccess Then
                    CloseConnection(objdatabase)
                Else
                    CloseDBConnectionEx(objdatabase)
                End If
                objdatabase = Nothing
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "InsertScheduleInfo")

        Finally
            ' On the error path, a pending AddNew (a non-zero EditMode) is cancelled before the
            ' recordset and connection are closed with the helper that matches the backend.
            If rs IsNot Nothing AndAlso blnTblExists Then
                If rs.EditMode <> 0 Then rs.CancelUpdate()
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Msaccess Then
                    CloseRecordset(rs)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If
            If objdatabase IsNot Nothing AndAlso blnOpenDB Then
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.Msaccess Then
                    CloseConnection(objdatabase)
                Else
                    CloseDBConnectionEx(objdatabase)
                End If
            End If
            If rs IsNot Nothing Then rs = Nothing
            If objdatabase IsNot Nothing Then objdatabase = Nothing
        End Try
    End Sub

End Class
