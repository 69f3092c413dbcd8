' Fills the form's scheduling controls from an existing scheduled task. LoadTaskDetails first lets
' LoadDefaultSchedule seed the ScheduleSettings object. LoadTaskDetailsFromScheduler then
' overwrites it from the task's first trigger, read through the PelveraTaskScheduler types.
' Finally the fields are copied into the controls, chosen by schedule type.
' LoadTaskDetailsFromManager fills the same fields by late binding to a COM job scheduler instead,
' and the shared ScheduleSettings object keeps earlier values in any field a later step does not
' write.
Imports PelveraTaskScheduler
Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

	'************************* Load Tasks Details [Start]***********************'
	''' <summary>
	''' update values of the schedule based on the schedule type
	''' </summary>
	''' <param name="taskName">task name</param>
	''' <param name="scheduleInfo">tmudtask object to update values</param>
	''' <returns>boolean True/false</returns> 
	''' <remarks></remarks>
	Private Function LoadTaskDetails(ByRef taskName As String, ByRef scheduleInfo As ScheduleSettings) As Boolean

        Dim taskSettings As New ScheduleTaskSettings
        Dim result As Boolean
        Dim taskexist As Boolean

        Try
            ' Shows the wait cursor while the task is read; the default cursor is restored on each
            ' path that sets the result.
            Cursor.Current = Cursors.WaitCursor
            ' Defaults are loaded before the scheduler read, so fields a trigger type leaves
            ' untouched keep a defined value, for example the end-date flag when the trigger has
            ' no end date.
            result = LoadDefaultSchedule(scheduleInfo)
            If Not result Then
                LoadTaskDetails = result
                Cursor.Current = Cursors.Default
                Exit Function
            End If

            Err.Clear()

            ' Existence is checked before loading; the controls beyond the name and run-as account
            ' are filled only when the task exists.
            taskexist = taskSettings.IsTaskExists(taskName)
            result = LoadTaskDetailsFromScheduler(taskName, scheduleInfo)

            If Not result Then
                LoadTaskDetails = result
                Cursor.Current = Cursors.Default
                Exit Function
            End If

            ' Marks the settings as to be re-created when the task did not exist yet.
            scheduleInfo.m_blnIsReCreated = Not (taskexist)

            TxtTaskName.Text = scheduleInfo.m_strTaskName
            txtRunas.Text = scheduleInfo.m_strRunAs

            If taskexist = True Then
                ' Schedule types 0 to 2 map to the same combo index and higher types shift down by
                ' one, so types 2 and 3 share the Monthly entry: type 3 gives index 2, and type 5
                ' gives index 4.
                cboScheduleTask.SelectedIndex = IIf(scheduleInfo.m_lScheduleType < 3, scheduleInfo.m_lScheduleType, scheduleInfo.m_lScheduleType - 1)
                Select Case cboScheduleTask.Text
                    Case "Daily"
                        UDDay.Value = scheduleInfo.m_varvnInterval
                    Case "Weekly"
                        WeekIntervalUpDown.Value = scheduleInfo.m_varvnInterval
                        ' Each day box is checked when its caption, with the "&" mnemonic marker
                        ' removed, occurs anywhere in the stored day string, and InStr returns 0
                        ' when it does not; for example, caption "&Mon" is searched as "Mon".
                        chkday0.CheckState = IIf(InStr(scheduleInfo.m_varvmsMax, Replace(chkday0.Text, "&", "")) > 0, CheckState.Checked, CheckState.Unchecked)
                        chkday1.CheckState = IIf(InStr(scheduleInfo.m_varvmsMax, Replace(chkday1.Text, "&", "")) > 0, CheckState.Checked, CheckState.Unchecked)
                        chkday2.CheckState = IIf(InStr(scheduleInfo.m_varvmsMax, Replace(chkday2.Text, "&", "")) > 0, CheckState.Checked, CheckState.Unchecked)
                        chkday3.CheckState = IIf(InStr(scheduleInfo.m_varvmsMax, Replace(chkday3.Text, "&", "")) > 0, CheckState.Checked, CheckState.Unchecked)
                        chkday4.CheckState = IIf(InStr(scheduleInfo.m_varvmsMax, Replace(chkday4.Text, "&", "")) > 0, CheckState.Checked, CheckState.Unchecked)
                        chkday5.CheckState = IIf(InStr(scheduleInfo.m_varvmsMax, Replace(chkday5.Text, "&", "")) > 0, CheckState.Checked, CheckState.Unchecked)
                        chkday6.CheckState = IIf(InStr(scheduleInfo.m_varvmsMax, Replace(chkday6.Text, "&", "")) > 0, CheckState.Checked, CheckState.Unchecked)
                    Case "Monthly"
                        ' Type 2 is the day-of-month form; any other type landing on Monthly (type
                        ' 3) uses the ordinal week-day form.
                        If scheduleInfo.m_lScheduleType = 2 Then
                            OptDay.Checked = True
                            ' The change handler is called directly, with the option as sender,
                            ' before the value controls are set.
                            OnMonthDayCheckedChanged(OptDay, New System.EventArgs)
                            UDMonthDay.Value = CDec(scheduleInfo.m_varvnInterval)
                        Else
                            OptThe.Checked = True
                            OnScheduleCheckedChanged(OptThe, New System.EventArgs)
                            WeekOrdinalCombo.SelectedIndex = scheduleInfo.m_lRunWeek
                            cboday.SelectedIndex = scheduleInfo.m_lWeekDays
                        End If
                    Case "Once"
                        DtpOnce.Value = scheduleInfo.m_strStartDate
                    Case "At System startup"
                    Case "At Logon"
                    Case "When idle"
                        Dim idleText As String = scheduleInfo.m_varvnInterval
                        ' Takes the number in front of the last " Minutes", so "10 Minutes" yields
                        ' 10; text without that suffix makes Substring throw, which the Catch
                        ' logs, and the function returns False.
                        Dim idleMinutes As Int32 = Convert.ToInt32(idleText.Substring(0, idleText.LastIndexOf(" Minutes")))
                        UDMin.Value = Convert.ToDecimal(idleMinutes)
                        UDMin.Update()

                End Select
                ' Start date and time are applied only for combo indices 0 to 3; the other entries
                ' take no start time here.
                Select Case cboScheduleTask.SelectedIndex
                    Case 0, 1, 2, 3
                        ' Date and time are joined between "#" signs and the resulting string is
                        ' converted implicitly to the picker's value.
                        dtpStartTime.Value = "#" & scheduleInfo.m_strStartDate & " " & scheduleInfo.m_strStartTime & "#"
                End Select
            End If

            ' Only reached when every step above succeeded; an exception skips it, and the
            ' function returns the Boolean default False.
            LoadTaskDetails = True
            Cursor.Current = Cursors.Default

        Catch E As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, E.Message, "ARKWE-Main-frmPowerExport", "LoadTaskDetails")
        End Try

    End Function

	''' <summary>
	''' update values of the schedule based on the schedule type
	''' </summary>
	''' <param name="taskName">task name</param>
	''' <param name="scheduleInfo">tmudtask object to update values</param>
	''' <returns>boolean True/false</returns> 
	''' <remarks></remarks>
	Private Function LoadTaskDetailsFromManager(ByRef taskName As String, ByRef scheduleInfo As ScheduleSettings) As Boolean
		' With On Error Resume Next every failing late-bound call is skipped and execution
		' continues with the next statement, so fields whose read fails keep their earlier values.
		On Error Resume Next
		Dim result As Boolean

		Dim jobScheduler As Object = Nothing
		Dim getjob As Object = Nothing
		Dim runas As Object = Nothing
		Dim runWeek As Object = Nothing
		Dim weekDays As Object = Nothing
		Dim scheduletype As Object = Nothing
		Dim weekstring As Object = Nothing
		Dim detailInfo As Object = Nothing


		result = True

		' The function name is never assigned on this path, so it returns False.
		If scheduleInfo Is Nothing Then
			result = False
			Exit Function
		End If

		Err.Clear()

        ' Late-bound COM creation; if it fails, the error is logged below and result becomes
        ' False, but the remaining reads still run and fail one by one.
        jobScheduler = CreateObject("ARKWEScheduleMgr.JobScheduler")

        jobScheduler.ScheduleHandle = "ARKWEScheduleMgrLIB_1286"

		If Err.Number Then
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ModGlob", "GetTaskDetails")
			Err.Clear()
			result = False

		End If

		scheduleInfo.m_strTaskName = taskName

		' Only the first schedule of the job is read.
		getjob = jobScheduler.Job(taskName)
		runas = getjob.Schedule(1)

		scheduleInfo.m_strRunAs = getjob.Account
		scheduleInfo.m_lScheduleType = runas.ScheduleType

		' Each schedule type fills a different set of fields through the getters' out parameters;
		' types 5 and 6 need no extra data.
		Select Case runas.ScheduleType

			Case 0
				runas.GetDaysInterval(scheduleInfo.m_varvnInterval)

			Case 1
				runas.GetWeekInfo(scheduletype, weekstring)
				scheduleInfo.m_varvnInterval = scheduletype
				scheduleInfo.m_varvmsMax = weekstring
			Case 2
				runas.GetMonthlyDateInfo(scheduletype, detailInfo)
				scheduleInfo.m_varvnInterval = scheduletype
				scheduleInfo.m_varMonthsSel = detailInfo
			Case 3
				runas.GetMonthlyDOWInfo(runWeek, weekDays, detailInfo)
				scheduleInfo.m_lRunWeek = runWeek
				scheduleInfo.m_lWeekDays = weekDays
				scheduleInfo.m_varMonthsSel = detailInfo
			Case 4
				scheduleInfo.m_strStartDate = FormatScheduleDate(runas.StartDate)
            Case 5, 6
            Case 7
                getjob.GetTaskIdleTime(scheduletype, detailInfo)
                scheduleInfo.m_varvnInterval = scheduletype
                scheduleInfo.m_varvmsMax = detailInfo

        End Select

        ' Types 0 to 4 carry dates, start time and repetition, so for type 4 the start date set
        ' above is written again in MM/dd/yyyy form.
        Select Case runas.ScheduleType
            Case 0, 1, 2, 3, 4
                scheduleInfo.m_strStartDate = Format(runas.StartDate, "MM/dd/yyyy")
                scheduleInfo.m_strEndDate = Format(runas.EndDate, "MM/dd/yyyy")
                scheduleInfo.m_strStartTime = runas.StartTime
                scheduleInfo.m_blnEndDate = (runas.EndDate <> "")

				Dim ISRepeat As Object = Nothing
				Dim RepeatDuration As Object = Nothing
				Dim repeatFlag As Object = Nothing
                runas.GetRepeatTask(ISRepeat, RepeatDuration, repeatFlag)
                scheduleInfo.m_varRepeatCnt = CInt(ISRepeat)
                scheduleInfo.m_varRepeatDur = CInt(RepeatDuration)
                ' Repetition counts as on only when both count and duration are nonzero; for
                ' example, count 3 with duration 0 gives False.
                scheduleInfo.m_blnRepeat = (scheduleInfo.m_varRepeatCnt <> 0) And (scheduleInfo.m_varRepeatDur <> 0)

            ' Types without dates clear the end-date and repeat flags, so values from the defaults
            ' do not apply.
            Case Else
                scheduleInfo.m_blnEndDate = False
                scheduleInfo.m_blnRepeat = False

        End Select
		' Dropping the references lets the COM objects be released.
		runas = Nothing
		getjob = Nothing
		jobScheduler = Nothing
		jobScheduler = Nothing


		LoadTaskDetailsFromManager = result
        Exit Function
    End Function

	''' <summary>
	''' update values of the schedule based on the schedule type
	''' </summary>
	''' <param name="taskName">task name</param>
	''' <param name="scheduleInfo">tmudtask object to update values</param>
	''' <returns>boolean True/false</returns> 
	''' <remarks></remarks>
    Private Function LoadTaskDetailsFromScheduler(ByRef taskName As String, ByRef scheduleInfo As ScheduleSettings) As Boolean

        Dim result As Boolean
        Dim STask As New ScheduleTaskSettings

        Try

            result = True
            If scheduleInfo Is Nothing Then
                result = False
                LoadTaskDetailsFromScheduler = result
                Exit Function
            End If


            Err.Clear()

            ' The returned settings object replaces the empty one created above.
            STask = STask.LoadScheduleSettings(taskName)

            scheduleInfo.m_strTaskName = taskName
            If STask.UserName.Contains("\") Then
                scheduleInfo.m_strRunAs = STask.UserName
            Else
                scheduleInfo.m_strRunAs = Environment.UserDomainName & "\" & STask.UserName
            End If

            ' Both patterns come from the current culture, so the stored date strings follow the
            ' user's regional settings.
            Dim strTimeFormat As String = String.Empty
            strTimeFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern.ToString()

            Dim strdateFormat As String = String.Empty
            strdateFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToString()

            Dim triggerList As New List(Of ScheduleTrigger)

            Dim StrTrigger As New ScheduleTrigger

            ' Only the first trigger is used; with no triggers, the default-constructed trigger is
            ' kept and its run type decides which branch runs.
            If Not STask.Triggers Is Nothing Then
                If STask.Triggers.Count > 0 Then
                    StrTrigger = STask.Triggers(0)
                End If
            End If

            Dim varvnlist, varvmslist As List(Of String)
            Dim varvms, varMonths As String
            Dim repeatCount, repeatDuration, repeatFlag As Object

            Select Case StrTrigger.ScheduleRunType
                Case ScheduleTaskRunType.Daily
                    scheduleInfo.m_varvnInterval = StrTrigger.DaysInterval
                    scheduleInfo.m_lScheduleType = ScheduleTaskRunType.Daily
                Case ScheduleTaskRunType.Weekly
                    scheduleInfo.m_varvnInterval = StrTrigger.WeeksInterval
                    varvms = StrTrigger.SelectedWeekDays
                    ' The last three characters of the weekday string are dropped before storing;
                    ' a string shorter than three characters throws, and the function returns
                    ' False.
                    scheduleInfo.m_varvmsMax = varvms.Substring(0, varvms.Length - 3)
                    scheduleInfo.m_lScheduleType = ScheduleTaskRunType.Weekly
                Case ScheduleTaskRunType.Monthly

                    ' Integer.Parse throws on a value that is not a single integer, which ends the
                    ' load with False.
                    scheduleInfo.m_varvnInterval = Integer.Parse(StrTrigger.DaysOfMonth)

                    varMonths = StrTrigger.SelectedMonths
                    scheduleInfo.m_varMonthsSel = varMonths.Substring(0, varMonths.Length - 3)
                    scheduleInfo.m_lScheduleType = ScheduleTaskRunType.Monthly
                Case ScheduleTaskRunType.MonthlyDOW

                    ' The order of these two lists must match the items of cboday and
                    ' WeekOrdinalCombo, since LoadTaskDetails uses the looked-up indices as
                    ' SelectedIndex values.
                    varvnlist = New List(Of String)()
                    varvnlist.Add("Monday")
                    varvnlist.Add("Tuesday")
                    varvnlist.Add("Wednesday")
                    varvnlist.Add("Thursday")
                    varvnlist.Add("Friday")
                    varvnlist.Add("Saturday")
                    varvnlist.Add("Sunday")

                    varvmslist = New List(Of String)()
                    varvmslist.Add("First")
                    varvmslist.Add("Second")
                    varvmslist.Add("Third")
                    varvmslist.Add("Fourth")
                    varvmslist.Add("Last")

                    ' The same three-character trimming is applied before each lookup, and a name
                    ' not in the list gives -1.
                    scheduleInfo.m_lRunWeek = varvmslist.IndexOf(StrTrigger.SelectedWeekParts.Substring(0, StrTrigger.SelectedWeekParts.Length - 3))
                    scheduleInfo.m_lWeekDays = varvnlist.IndexOf(StrTrigger.SelectedWeekDays.Substring(0, StrTrigger.SelectedWeekDays.Length - 3))
                    varMonths = StrTrigger.SelectedMonths
                    scheduleInfo.m_varMonthsSel = varMonths.Substring(0, varMonths.Length - 3)
                    scheduleInfo.m_lScheduleType = ScheduleTaskRunType.MonthlyDOW
                Case ScheduleTaskRunType.Once
                    scheduleInfo.m_strStartDate = System.Convert.ToDateTime(StrTrigger.StartDateTime).ToString(strdateFormat)

                    scheduleInfo.m_lScheduleType = ScheduleTaskRunType.Once
                Case ScheduleTaskRunType.WhenIdle
                    scheduleInfo.m_varvnInterval = STask.IdleInterval
                    scheduleInfo.m_lScheduleType = ScheduleTaskRunType.WhenIdle
                Case ScheduleTaskRunType.Logon
                    scheduleInfo.m_lScheduleType = ScheduleTaskRunType.Logon
                Case ScheduleTaskRunType.Startup
                    scheduleInfo.m_lScheduleType = ScheduleTaskRunType.Startup

            End Select

            Select Case StrTrigger.ScheduleRunType
                Case ScheduleTaskRunType.Once, ScheduleTaskRunType.Daily, ScheduleTaskRunType.Weekly, ScheduleTaskRunType.Monthly, ScheduleTaskRunType.MonthlyDOW, ScheduleTaskRunType.WhenIdle
                    ' For the types listed here the start date is stored in short date form; for
                    ' Once this repeats the value set above.
                    scheduleInfo.m_strStartDate = System.Convert.ToDateTime(StrTrigger.StartDateTime).ToString(strdateFormat)
                    ' The end date first gets date-and-time form; it is replaced by the raw
                    ' trigger value when the trigger has an end date.
                    scheduleInfo.m_strEndDate = System.Convert.ToDateTime(StrTrigger.EndDateTime).ToString(strdateFormat & " " & strTimeFormat)
                    scheduleInfo.m_strStartTime = Format(StrTrigger.StartDateTime, "HH:mm")
                    ' Without an end date, m_blnEndDate keeps the value from the defaults.
                    If StrTrigger.HasEndDate Then
                        scheduleInfo.m_strEndDate = StrTrigger.EndDateTime
                        scheduleInfo.m_blnEndDate = StrTrigger.HasEndDate
                    End If
                    repeatCount = Nothing
                    repeatDuration = Nothing
                    repeatFlag = Nothing
                    ' Repeat values and m_blnRepeat are set only for repeated triggers.
                    If StrTrigger.IsRepeated Then
                        scheduleInfo.m_blnRepeat = True
                        scheduleInfo.m_varRepeatCnt = StrTrigger.RepeatCount
                        scheduleInfo.m_varRepeatDur = StrTrigger.RepeatDuration
                        scheduleInfo.m_lRepeatFlag = StrTrigger.IsRepeated
                    End If

                ' Logon, Startup and any other run type clear the end-date and repeat flags.
                Case Else
                    scheduleInfo.m_blnEndDate = False
                    scheduleInfo.m_blnRepeat = False

            End Select


        Catch E As Exception
            ' Any exception, including the parse and trimming failures above, is logged and turns
            ' the result False.
            ARKWECommon.mGlob.WriteToLog(Err.Number, E.Message, "ARKWE-Main-frmPowerExport", "GetTaskDetails")
            result = False
        End Try

        LoadTaskDetailsFromScheduler = result

    End Function

	'************************* Load Tasks Details [End]************************'
End Class
End Namespace
