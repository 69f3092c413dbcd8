' Creates or updates scheduled tasks through a late-bound scheduler COM object, and keeps a record
' of each task's schedule in an XML settings file. SaveTask opens the scheduler and adds the task
' in Create mode. It then fills in the account, program, trigger and repeat settings from a
' ScheduleInfo and commits them with the scheduler's own SaveTask. The three
' CheckandCreateTaskSetting routines share one pattern: make sure the file exists, load it into a
' DataSet, insert or update the row keyed by task name in the first table, and write the whole set
' back. Daily, weekly and monthly rows share that one table, and SetRowValue adds any column a
' routine needs that the loaded table lacks. No routine lets an exception reach its caller:
' SaveTask reports failure through its Boolean result, and the others log the error and return.
Option Explicit On

Imports System.Globalization
Imports System.Security.Cryptography
Imports System.IO
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports Hyper_V_Suite_Common


 '***********************************************************************'
 '* FROM HERE....
 '*
 '* Module     :   mGlob
 '* Purpose    :   Contains Global Constants, declarations and subroutines
 '*                related to Global area used.
 '*


Partial Public Module mGlob


    ''' <summary>
    ''' Returns True unless the scheduler object cannot be created, AddTask fails in Create mode, or
    ''' the final commit raises an error. strMode is compared only with "Create" and "Edit". Any
    ''' other value skips the add step but still sets the program path below.
    ''' </summary>
    Public Function SaveTask(ByRef strMode As String, ByRef ATaskInfo As ScheduleInfo) As Boolean
        ' With Resume Next, a failing statement just moves on to the next one and leaves its error
        ' in Err. That is why the code clears Err before each step whose outcome it tests.
        On Error Resume Next

        Dim TaskSch, TaskStg, TrigInfo As Object
        Dim MonStr As String
        Dim mnDays, tRetVal, tRepWithDurVal, tRepWithCntVal As Object
        Dim tRepWithFlagVal As Integer
        Dim iInterval, iWeekDays As Integer
        Dim TaskName, Password As String

        ' The result starts as True, and each failure path below sets it to False before leaving
        ' or finishing.
        SaveTask = True

        Err.Clear()
        ' Every member used on TaskSch, TaskStg and TrigInfo is bound at run time. A call the
        ' object does not support raises an error, and Resume Next passes over it.
        TaskSch = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        If Err.Number <> 0 Then
            Call WriteToLog(Err.Number, Err.Description, "ModGlob", "SaveTask")
            Cursor.Current = Cursors.Default
            SaveTask = False
            Exit Function
        End If
        TaskSch.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"

        ' Only Create adds a new task. EditTask below runs in every mode, so in Edit mode the name
        ' must already be known to the scheduler.
        If strMode = "Create" Then
            TaskName = ATaskInfo.m_strTaskName
            TaskSch.AddTask(ATaskInfo.m_strTaskName)

            If Err.Number <> 0 Then
                Call WriteToLog(Err.Number, Err.Description, "ModGlob", "SaveTask")
                Cursor.Current = Cursors.Default
                SaveTask = False
                Exit Function
            End If
        End If


        ' TaskStg is the settings object for the named task. Account, program, parameters and idle
        ' time are set on it, while the trigger is reached through its EditSchedule.
        TaskStg = TaskSch.EditTask(ATaskInfo.m_strTaskName)

        If ATaskInfo.m_strRunAs <> "" Then
            ' Not binds more loosely than =, so this reads as: the password is not a single dot
            ' and is not blank after trimming. For example, RunAs set with the password "." leaves
            ' the account untouched.
            If Not ATaskInfo.m_strPassword = "." And Len(Trim(ATaskInfo.m_strPassword)) > 0 Then
                TaskStg.Account = ATaskInfo.m_strRunAs
                TaskName = ATaskInfo.m_strRunAs
                TaskStg.Password = ATaskInfo.m_strPassword
                Password = ATaskInfo.m_strPassword
            End If
        End If

        ' This parses as (strMode <> "Edit") Or m_blnIsReCreated. A plain edit keeps the task's
        ' existing program and parameters. Create, or an edit of a recreated task, points the task
        ' at the path ProgramFilePath returns for the schedule executable and passes the stored
        ' parameters.
        If Not strMode = "Edit" Or ATaskInfo.m_blnIsReCreated = True Then
            TaskStg.ApplicationName = ProgramFilePath("HyperVManagementSuiteSchedule.exe", True)
            TaskStg.Parameters = ATaskInfo.m_strTaskParameters
        End If

        Err.Clear()
        ' Trigger 1 is the trigger configured for every schedule type.
        TrigInfo = TaskStg.EditSchedule(1)

        ' The type code picks the trigger setter: 0 calls SetDaysInterval, 1 calls SetWeekInfo,
        ' and 2 and 3 call the two monthly setters. Codes 4 to 6 only set ScheduleType, and 7 also
        ' sets an idle time. Any code outside 0 to 7 leaves the trigger as EditSchedule returned
        ' it.
        Select Case ATaskInfo.m_lScheduleType
            Case 0
                Call TrigInfo.SetDaysInterval(ATaskInfo.m_varvnInterval)
                tRetVal = ATaskInfo.m_varvnInterval

            Case 1
                Call TrigInfo.SetWeekInfo(ATaskInfo.m_varvnInterval, ATaskInfo.m_varvmsMax)
                tRetVal = ATaskInfo.m_varvnInterval
                mnDays = ATaskInfo.m_varvmsMax

            Case 2
                iInterval = ATaskInfo.m_varvnInterval
                mnDays = ATaskInfo.m_varMonthsSel
                Call TrigInfo.SetMonthlyDateInfo(iInterval, mnDays)

            Case 3
                iInterval = ATaskInfo.m_lRunWeek
                iWeekDays = ATaskInfo.m_lWeekDays
                mnDays = ATaskInfo.m_varMonthsSel
                ' The argument order here is weekdays, then the run-week value, then the months.
                ' Type 2 instead passes the interval first.
                Call TrigInfo.SetMonthlyDOWInfo(iWeekDays, iInterval, mnDays)

            Case 4
                TrigInfo.ScheduleType = 4

            Case 5
                TrigInfo.ScheduleType = 5

            Case 6
                TrigInfo.ScheduleType = 6

            Case 7
                TrigInfo.ScheduleType = 7
                iInterval = ATaskInfo.m_varvnInterval
                ' The same interval value is passed as both idle-time arguments.
                TaskStg.SetTaskIdleTime(iInterval, iInterval)
        End Select

        ' Only types 0 to 4 get start, end and repeat settings. Types 5, 6 and 7 keep whatever the
        ' trigger already holds for these.
        Select Case ATaskInfo.m_lScheduleType
            Case 0, 1, 2, 3, 4
                ' The start date is formatted with the invariant general pattern, month/day/year
                ' followed by 24-hour time. The string handed to the scheduler therefore does not
                ' change with the user's regional settings.
                MonStr = ATaskInfo.m_strStartDate.ToString("G", CultureInfo.InvariantCulture)
                TrigInfo.StartDate = MonStr
                MonStr = ATaskInfo.m_strStartTime
                TrigInfo.StartTime = MonStr
                ' With no end date the empty string is sent, replacing any end date the trigger
                ' held from an earlier save.
                If ATaskInfo.m_blnEndDate Then
                    MonStr = ATaskInfo.m_strEndDate.ToString("G", CultureInfo.InvariantCulture)
                    TrigInfo.EndDate = MonStr
                Else
                    TrigInfo.EndDate = ""
                End If

                If ATaskInfo.m_blnRepeat = True Then
                    ' SetRepeatTask takes duration, count and flag in that order. The second call
                    ' below passes the same values again, after the flag has been held in an
                    ' Integer.
                    Call TrigInfo.SetRepeatTask(ATaskInfo.m_varRepeatDur, ATaskInfo.m_varRepeatCnt, ATaskInfo.m_lRepeatFlag)
                    tRepWithDurVal = ATaskInfo.m_varRepeatDur
                    tRepWithCntVal = ATaskInfo.m_varRepeatCnt
                    tRepWithFlagVal = ATaskInfo.m_lRepeatFlag
                    Call TrigInfo.SetRepeatTask(tRepWithDurVal, tRepWithCntVal, tRepWithFlagVal)
                Else
                    ' When repeat is off, all three repeat arguments are sent as zero, replacing
                    ' the repeat values the trigger held before.
                    Call TrigInfo.SetRepeatTask(0, 0, 0)
                End If
        End Select


        ' Clearing Err here means the check below reacts only to a failure of the commit itself.
        Err.Clear()
        Call TaskSch.SaveTask()

        ' A failed commit returns False and shows a warning. In Create mode the task was already
        ' added, so the message says it exists but may not run.
        If Err.Number <> 0 Then
            SaveTask = False
            If strMode = "Create" Then
                MsgBox("The new task has been created, but may not run because the account information could not be set." & vbCrLf & "The specific error is:" & vbCrLf & Err.Description & vbCrLf, MsgBoxStyle.Exclamation, "SELLETO")
            Else
                MsgBox("The task may not run because the account information could not be set." & vbCrLf & "The specific error is:" & vbCrLf & Err.Description & vbCrLf, MsgBoxStyle.Exclamation, "SELLETO")
            End If
        End If

        TaskSch = Nothing
        TaskStg = Nothing
        TrigInfo = Nothing

    End Function

    ''' <summary>
    ''' Makes sure the settings file exists, then hands the same arguments to CreateTaskXMLFile. A
    ''' missing file is created by writing an empty DataSet named Schedules, which produces a root
    ''' element with no tables.
    ''' </summary>
    Public Sub CheckandCreateTaskName(ByVal SettingsFileName As String, ByVal TaskName As String, ByVal StartDate As String, ByVal EndDate As String, ByVal StartTime As String)

        Dim Ds As New DataSet("Schedules")

        Try
            If Not File.Exists(SettingsFileName) Then
                Ds.WriteXml(SettingsFileName)
            End If

            CreateTaskXMLFile(SettingsFileName, TaskName, StartDate, EndDate, StartTime)

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "CheckandCreateTaskName")
        Finally
            Ds = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' Inserts or updates the row for TaskName with daily schedule values in the first table of the
    ''' settings file. An existing row keeps the values of any columns this routine does not write.
    ''' Any exception is logged and nothing is returned to the caller.
    ''' </summary>
    Public Sub CheckandCreateTaskSettingForDaily(ByVal SettingsFileName As String,
                                                 ByVal TaskName As String,
                                                 ByVal ScheduleType As String,
                                                 ByVal DayInterval As Integer,
                                                 ByVal StartDate As String,
                                                 ByVal EndDate As String,
                                                 ByVal StartTime As String,
                                                 ByVal blnRepeat As Boolean,
                                                 ByVal RepeatCount As Integer,
                                                 ByVal IRepeatDuration As Object,
                                                 ByVal strMode As String)


        Dim Ds As New DataSet("Schedules")
        Dim DsLoad As New DataSet("Schedules")

        Try

            If Not File.Exists(SettingsFileName) Then
                Ds.WriteXml(SettingsFileName)
            End If

            ' A file holding only the empty root reads back with no tables. The first save to a
            ' new file therefore goes into the branch that builds the table.
            DsLoad.ReadXml(SettingsFileName)
            If DsLoad.Tables.Count <= 0 Then

                Dim dataTable As New DataTable("Database Details")
                dataTable.Columns.Add("TaskName")
                dataTable.Columns.Add("ScheduleType")
                dataTable.Columns.Add("DayInterval")
                dataTable.Columns.Add("StartDate")
                dataTable.Columns.Add("EndDate")
                dataTable.Columns.Add("StartTime")
                dataTable.Columns.Add("RepeatExist")
                dataTable.Columns.Add("RepeatDuration")
                dataTable.Columns.Add("RepeatCount")
                dataTable.Columns.Add("ScheduleMode")

                ' The key lets rows be found by name and rejects a second row with the same name.
                dataTable.PrimaryKey = New DataColumn() {dataTable.Columns("TaskName")}

                Dim dataRow As DataRow = dataTable.NewRow()
                dataRow("TaskName") = TaskName
                dataRow("ScheduleType") = ScheduleType
                dataRow("DayInterval") = DayInterval
                dataRow("StartDate") = StartDate
                dataRow("EndDate") = EndDate
                dataRow("StartTime") = StartTime
                dataRow("RepeatExist") = blnRepeat
                dataRow("RepeatDuration") = IRepeatDuration
                dataRow("RepeatCount") = RepeatCount
                dataRow("ScheduleMode") = strMode

                dataTable.Rows.Add(dataRow)
                dataRow = Nothing


                ' This branch runs only when the set has no tables, so the new table is always
                ' added here.
                If Not DsLoad.Tables.Contains(dataTable.TableName) Then
                    DsLoad.Tables.Add(dataTable)
                End If

                dataTable = Nothing
            Else

                Dim dataTable As DataTable = DsLoad.Tables(0)
                ' WriteXml with only a file name writes no schema, so a loaded table carries no
                ' key and it is set again on every call. If the file already holds two rows with
                ' the same name, this throws, and the catch logs it without saving.
                dataTable.PrimaryKey = New DataColumn() {DsLoad.Tables(0).Columns("TaskName")}

                ' Rows.Find depends on the key set just above. Nothing means this name has not
                ' been saved before, so a new row is added.
                Dim dataRow As DataRow = DsLoad.Tables(0).Rows.Find(TaskName)
                If Not dataRow Is Nothing Then
                    ' Column 0 gets the name in both branches. In tables built by these routines,
                    ' TaskName is the first column.
                    dataRow(0) = TaskName
                Else
                    dataRow = DsLoad.Tables(0).NewRow()
                    dataRow(0) = TaskName
                    DsLoad.Tables(0).Rows.Add(dataRow)
                End If
                ' SetRowValue is used instead of direct indexing because the shared table may have
                ' been created by the weekly or monthly routine and lack columns such as
                ' DayInterval.
                SetRowValue(dataRow, "ScheduleType", ScheduleType)
                SetRowValue(dataRow, "DayInterval", DayInterval)
                SetRowValue(dataRow, "StartDate", StartDate)
                SetRowValue(dataRow, "EndDate", EndDate)
                SetRowValue(dataRow, "StartTime", StartTime)
                SetRowValue(dataRow, "RepeatExist", blnRepeat)
                SetRowValue(dataRow, "RepeatDuration", IRepeatDuration)
                SetRowValue(dataRow, "RepeatCount", RepeatCount)
                SetRowValue(dataRow, "ScheduleMode", strMode)
                dataRow = Nothing

            End If

            ' AcceptChanges marks every row unchanged. WriteXml then writes the current values of
            ' all rows and replaces the whole file.
            DsLoad.AcceptChanges()

            DsLoad.WriteXml(SettingsFileName)


        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "CheckandCreateTaskName")
        Finally
            Ds = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same insert-or-update flow as the daily routine, but stores the week interval
    ''' and the selected-weekdays string instead of DayInterval. A new file first saved here gets
    ''' the weekly column set, and later daily or monthly saves add their own columns to it.
    ''' </summary>
    Public Sub CheckandCreateTaskSettingForWeekly(ByVal SettingsFileName As String,
                                                  ByVal TaskName As String,
                                                 ByVal ScheduleType As String,
                                                 ByVal WeekInterval As Integer,
                                                 ByVal strSelectedWeek As String,
                                                 ByVal StartDate As String,
                                                 ByVal EndDate As String,
                                                 ByVal StartTime As String,
                                                 ByVal blnRepeat As Boolean,
                                                 ByVal RepeatCount As Integer,
                                                 ByVal IRepeatDuration As Object,
                                                 ByVal strMode As String)

        Dim Ds As New DataSet("Schedules")
        Dim DsLoad As New DataSet("Schedules")

        Try

            If Not File.Exists(SettingsFileName) Then
                Ds.WriteXml(SettingsFileName)
            End If

            DsLoad.ReadXml(SettingsFileName)

            If DsLoad.Tables.Count <= 0 Then


                Dim dataTable As New DataTable("Database Details")
                dataTable.Columns.Add("TaskName")
                dataTable.Columns.Add("ScheduleType")
                dataTable.Columns.Add("WeekInterval")
                dataTable.Columns.Add("WeekDays")
                dataTable.Columns.Add("StartDate")
                dataTable.Columns.Add("EndDate")
                dataTable.Columns.Add("StartTime")
                dataTable.Columns.Add("RepeatExist")
                dataTable.Columns.Add("RepeatDuration")
                dataTable.Columns.Add("RepeatCount")
                dataTable.Columns.Add("ScheduleMode")

                dataTable.PrimaryKey = New DataColumn() {dataTable.Columns("TaskName")}

                Dim dataRow As DataRow = dataTable.NewRow()
                dataRow("TaskName") = TaskName
                dataRow("ScheduleType") = ScheduleType
                dataRow("WeekInterval") = WeekInterval
                dataRow("WeekDays") = strSelectedWeek
                dataRow("StartDate") = StartDate
                dataRow("EndDate") = EndDate
                dataRow("StartTime") = StartTime
                dataRow("RepeatExist") = blnRepeat
                dataRow("RepeatDuration") = IRepeatDuration
                dataRow("RepeatCount") = RepeatCount
                dataRow("ScheduleMode") = strMode

                dataTable.Rows.Add(dataRow)
                dataRow = Nothing


                If Not DsLoad.Tables.Contains(dataTable.TableName) Then
                    DsLoad.Tables.Add(dataTable)
                End If

                dataTable = Nothing

            Else

                ' Only the first table is used, whichever routine created it.
                Dim dataTable As DataTable = DsLoad.Tables(0)
                dataTable.PrimaryKey = New DataColumn() {DsLoad.Tables(0).Columns("TaskName")}

                Dim dataRow As DataRow = DsLoad.Tables(0).Rows.Find(TaskName)
                If Not dataRow Is Nothing Then
                    dataRow(0) = TaskName
                Else
                    dataRow = DsLoad.Tables(0).NewRow()
                    dataRow(0) = TaskName
                    DsLoad.Tables(0).Rows.Add(dataRow)
                End If
                SetRowValue(dataRow, "ScheduleType", ScheduleType)
                SetRowValue(dataRow, "WeekInterval", WeekInterval)
                SetRowValue(dataRow, "WeekDays", strSelectedWeek)
                SetRowValue(dataRow, "StartDate", StartDate)
                SetRowValue(dataRow, "EndDate", EndDate)
                SetRowValue(dataRow, "StartTime", StartTime)
                SetRowValue(dataRow, "RepeatExist", blnRepeat)
                SetRowValue(dataRow, "RepeatDuration", IRepeatDuration)
                SetRowValue(dataRow, "RepeatCount", RepeatCount)
                SetRowValue(dataRow, "ScheduleMode", strMode)
                dataRow = Nothing

            End If

            DsLoad.AcceptChanges()

            DsLoad.WriteXml(SettingsFileName)


        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "CheckandCreateSettingForWeekly")
        Finally
            Ds = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Monthly variant that stores MonthType together with both the day of month and the week index
    ''' and weekday, whatever blnMonthType holds.
    ''' </summary>
    Public Sub CheckandCreateTaskSettingForMontly(ByVal SettingsFileName As String,
                                                 ByVal TaskName As String,
                                                 ByVal ScheduleType As String,
                                                 ByVal blnMonthType As Boolean,
                                                 ByVal IdayofMonth As Integer,
                                                 ByVal IweekIndex As Integer,
                                                 ByVal IweekDay As Integer,
                                                 ByVal strSelectedMonth As String,
                                                 ByVal StartDate As String,
                                                 ByVal EndDate As String,
                                                 ByVal StartTime As String,
                                                 ByVal blnRepeat As Boolean,
                                                 ByVal RepeatCount As Integer,
                                                 ByVal IRepeatDuration As Object,
                                                 ByVal strMode As String)


        Dim Ds As New DataSet("Schedules")
        Dim DsLoad As New DataSet("Schedules")

        Try

            If Not File.Exists(SettingsFileName) Then
                Ds.WriteXml(SettingsFileName)
            End If

            DsLoad.ReadXml(SettingsFileName)
            ' A table is built only when the loaded file has none, exactly as in the daily and
            ' weekly routines.
            If DsLoad.Tables.Count <= 0 Then


                Dim dataTable As New DataTable("Database Details")
                dataTable.Columns.Add("TaskName")
                dataTable.Columns.Add("ScheduleType")
                dataTable.Columns.Add("MonthType")
                dataTable.Columns.Add("DayofMonth")
                dataTable.Columns.Add("WeekIndex")
                dataTable.Columns.Add("WeekDay")
                dataTable.Columns.Add("SelectedMonth")
                dataTable.Columns.Add("StartDate")
                dataTable.Columns.Add("EndDate")
                dataTable.Columns.Add("StartTime")
                dataTable.Columns.Add("RepeatExist")
                dataTable.Columns.Add("RepeatDuration")
                dataTable.Columns.Add("RepeatCount")
                dataTable.Columns.Add("ScheduleMode")

                dataTable.PrimaryKey = New DataColumn() {dataTable.Columns("TaskName")}

                Dim dataRow As DataRow = dataTable.NewRow()
                dataRow("TaskName") = TaskName
                dataRow("ScheduleType") = ScheduleType
                dataRow("MonthType") = blnMonthType
                dataRow("DayofMonth") = IdayofMonth
                dataRow("WeekIndex") = IweekIndex
                dataRow("WeekDay") = IweekDay
                dataRow("SelectedMonth") = strSelectedMonth
                dataRow("StartDate") = StartDate
                dataRow("EndDate") = EndDate
                dataRow("StartTime") = StartTime
                dataRow("RepeatExist") = blnRepeat
                dataRow("RepeatDuration") = IRepeatDuration
                dataRow("RepeatCount") = RepeatCount
                dataRow("ScheduleMode") = strMode

                dataTable.Rows.Add(dataRow)
                dataRow = Nothing


                If Not DsLoad.Tables.Contains(dataTable.TableName) Then
                    DsLoad.Tables.Add(dataTable)
                End If

                dataTable = Nothing

            Else

                ' The key is set again here for the same reason as in the daily routine: the
                ' loaded table has no schema.
                Dim dataTable As DataTable = DsLoad.Tables(0)
                dataTable.PrimaryKey = New DataColumn() {DsLoad.Tables(0).Columns("TaskName")}

                Dim dataRow As DataRow = DsLoad.Tables(0).Rows.Find(TaskName)
                If Not dataRow Is Nothing Then
                    dataRow(0) = TaskName
                Else
                    dataRow = DsLoad.Tables(0).NewRow()
                    dataRow(0) = TaskName
                    DsLoad.Tables(0).Rows.Add(dataRow)
                End If
                ' An existing row keeps values in columns not written here, such as DayInterval
                ' from an earlier daily save under the same name.
                SetRowValue(dataRow, "ScheduleType", ScheduleType)
                SetRowValue(dataRow, "MonthType", blnMonthType)
                SetRowValue(dataRow, "DayofMonth", IdayofMonth)
                SetRowValue(dataRow, "WeekIndex", IweekIndex)
                SetRowValue(dataRow, "WeekDay", IweekDay)
                SetRowValue(dataRow, "SelectedMonth", strSelectedMonth)
                SetRowValue(dataRow, "StartDate", StartDate)
                SetRowValue(dataRow, "EndDate", EndDate)
                SetRowValue(dataRow, "StartTime", StartTime)
                SetRowValue(dataRow, "RepeatExist", blnRepeat)
                SetRowValue(dataRow, "RepeatDuration", IRepeatDuration)
                SetRowValue(dataRow, "RepeatCount", RepeatCount)
                SetRowValue(dataRow, "ScheduleMode", strMode)
                dataRow = Nothing

            End If

            DsLoad.AcceptChanges()

            DsLoad.WriteXml(SettingsFileName)

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "SELLETOHyperV-mMain", "CheckandCreateSettingForWeekly")
        Finally
            Ds = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Sets a named field on a row, adding the column first when the loaded table lacks it.
    ''' </summary>
    Private Sub SetRowValue(ByVal dataRow As DataRow, ByVal columnName As String, ByVal value As Object)
        ' Columns.Add with only a name creates a String column, so the value is stored as text.
        ' For example, DayInterval 3 becomes "3" and a True repeat flag becomes "True".
        If Not dataRow.Table.Columns.Contains(columnName) Then
            dataRow.Table.Columns.Add(columnName)
        End If
        ' Assigning by name would throw for an absent column, and the check above prevents that.
        dataRow(columnName) = value
    End Sub

End Module
'*
'* TILL HERE...
'*
'************************************************************************
