' Two routines save a ScheduleSettings task description to a task scheduler, and each returns
' False and shows a message box when the save fails. SaveTask1 works through a late-bound COM
' scheduler object. It adds the task in "Create" mode, opens it for editing, and sets the account,
' executable, schedule pattern and timing before calling the manager's SaveTask. SaveTask builds a
' trigger and an action with CreateTrigger and CreateAction, puts them in a new settings object
' and calls SaveSettings, which reports failure as an error string.
Imports System.Globalization
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder

#Region "Save Task"

  ''' <summary>
  ''' Under On Error Resume Next a failing call does not stop execution. Only three results are
  ''' checked: creating the manager, AddTask in "Create" mode and the final save. Each of these
  ''' returns False when it fails, and every other error is passed over silently.
  ''' </summary>
  Public Function SaveTask1(ByRef strMode As String, ByRef ATaskInfo As ScheduleSettings) As Boolean
    On Error Resume Next
    Dim blnRet As Boolean = True
    Err.Clear()
    Dim varSchedManager As Object
    Dim varTaskSchedule As Object
    varSchedManager = CreateObject("ARKWEScheduleMgr.JobScheduler")
    ' A failed CreateObject is logged and the cursor is reset to the default before returning
    ' False.
    If Err.Number <> 0 Then
      WriteToLog(Err.Number, Err.Description, "ModGlob", "SaveTask")
      System.Windows.Forms.Cursor.Current = Cursors.Default
      blnRet = False
      Return (blnRet)
    End If
    varSchedManager.ScheduleHandle = "ARKWEScheduleMgrLIB_1286"
    ' The mode test is exact and case-sensitive. Any other value, such as "Edit", skips AddTask,
    ' so EditTask expects the task to exist already.
    If strMode = "Create" Then
      Dim strName As String = ATaskInfo.m_strTaskName
      varSchedManager.AddTask(ATaskInfo.m_strTaskName)
      If Err.Number <> 0 Then
        WriteToLog(Err.Number, Err.Description, "ModGlob", "SaveTask")
        System.Windows.Forms.Cursor.Current = Cursors.Default
        blnRet = False
        Return (blnRet)
      End If
    End If
    varTaskSchedule = varSchedManager.EditTask(ATaskInfo.m_strTaskName)

    If ATaskInfo.m_strRunAs <> "" Then

      ' The account is written only when a run-as name is present and the password is neither
      ' blank nor a single ".". A password of "." keeps whatever account the task already stores.
      If ATaskInfo.m_strPassword <> "." And Len(Trim(ATaskInfo.m_strPassword)) > 0 Then
        varTaskSchedule.Account = ATaskInfo.m_strRunAs
        Dim strName As String = ATaskInfo.m_strRunAs
        varTaskSchedule.Password = ATaskInfo.m_strPassword
        Dim strPassword As String = ATaskInfo.m_strPassword
      End If
    End If
    ' The executable path and parameters are written only for new or re-created tasks, so a plain
    ' edit keeps the existing command.
    If strMode = "Create" Or ATaskInfo.m_blnIsReCreated Then
      varTaskSchedule.ApplicationName = ProgramFilePath("ARKWESchedule.exe", True)
      varTaskSchedule.Parameters = ATaskInfo.m_strTaskParameters
    End If
    Err.Clear()
    Dim JI As Object
    ' Schedule slot 1 is filled according to m_lScheduleType. Type 0 sets a day interval, 1 weekly
    ' info, 2 monthly dates and 3 a monthly day-of-week. Types 4–7 only set ScheduleType, and type
    ' 7 also passes its interval to SetTaskIdleTime as both arguments. Any other value leaves the
    ' schedule unchanged.
    JI = varTaskSchedule.EditSchedule(1)
    Select Case ATaskInfo.m_lScheduleType
      Case 0
        JI.SetDaysInterval(ATaskInfo.m_varvnInterval)
        Dim intInterval As Integer = ATaskInfo.m_varvnInterval
      Case 1
        JI.SetWeekInfo(ATaskInfo.m_varvnInterval, ATaskInfo.m_varvmsMax)
        Dim intInterval As Integer = ATaskInfo.m_varvnInterval
        Dim AMaxMins As Object = ATaskInfo.m_varvmsMax
      Case 2
        Dim intInterval As Integer = ATaskInfo.m_varvnInterval
        Dim varMonths As Object = ATaskInfo.m_varMonthsSel
        JI.SetMonthlyDateInfo(intInterval, varMonths)
      Case 3
        Dim intInterval As Integer = ATaskInfo.m_lRunWeek
        Dim icurrentDay As Integer = ATaskInfo.m_lWeekDays
        Dim varMonths As Object = ATaskInfo.m_varMonthsSel
        JI.SetMonthlyDOWInfo(icurrentDay, intInterval, varMonths)
      Case 4
        JI.ScheduleType = 4
      Case 5
        JI.ScheduleType = 5
      Case 6
        JI.ScheduleType = 6
      Case 7
        JI.ScheduleType = 7
        Dim intInterval As Integer = ATaskInfo.m_varvnInterval
        varTaskSchedule.SetTaskIdleTime(intInterval, intInterval)
    End Select
    ' Start, end and repeat data are written only for types 0–4. The start date is parsed with the
    ' current culture and rewritten in the invariant "G" pattern, MM/dd/yyyy HH:mm:ss, so the COM
    ' side receives culture-independent text.
    Select Case ATaskInfo.m_lScheduleType
      Case 0, 1, 2, 3, 4
        Dim strTime As String = CDate(ATaskInfo.m_strStartDate).ToString("G", CultureInfo.InvariantCulture)
        JI.StartDate = strTime
        strTime = ATaskInfo.m_strStartTime
        JI.StartTime = strTime

        If ATaskInfo.m_blnEndDate = True Then
          strTime = CDate(ATaskInfo.m_strEndDate).ToString("G", CultureInfo.InvariantCulture)
          JI.EndDate = strTime
        Else
          ' An empty string is written rather than leaving any earlier end date in place.
          JI.EndDate = ""
        End If

        If ATaskInfo.m_blnRepeat = True Then
          JI.SetRepeatTask(ATaskInfo.m_varRepeatDur, ATaskInfo.m_varRepeatCnt, ATaskInfo.m_lRepeatFlag)
          Dim varDuration As Object = ATaskInfo.m_varRepeatDur
          Dim varCount As Object = ATaskInfo.m_varRepeatCnt
          Dim lFlag As Integer = ATaskInfo.m_lRepeatFlag
          JI.SetRepeatTask(varDuration, varCount, lFlag)
        Else
          ' With repeating off, zero duration, count and flag are passed.
          JI.SetRepeatTask(0, 0, 0)
        End If
    End Select
    ' Errors ignored earlier are cleared here, so this check reflects only the save call.
    Err.Clear()
    varSchedManager.SaveTask()
    ' Any save failure is reported as an account problem, with wording that depends on whether the
    ' task was being created.
    If Err.Number <> 0 Then
      blnRet = False
      If strMode = "Create" Then
        MsgBox("The new task has been created, but may not run because the account information could not " & _
        "be set.You will need to run ARKWE and enter the information for " & _
        "this task. The specific error is:" & vbCrLf & _
        Err.Description & vbCrLf, MsgBoxStyle.Exclamation, "ARKWE")
      Else
        MsgBox("The task may not run because the account information could not be set.  You will need to " & _
        "run the Task Scheduler and use the task Properties to check the information for this task. The " & _
         "specific error is:" & vbCrLf & _
        Err.Description & vbCrLf, MsgBoxStyle.Exclamation, "ARKWE")
      End If
    End If
    varSchedManager = Nothing
    varTaskSchedule = Nothing
    JI = Nothing
    Return blnRet
  End Function

  ''' <summary>
  ''' The result is True only when SaveSettings leaves the error string empty. An error message or
  ''' any exception returns blnRet, which stays False. Exceptions are logged without a message box.
  ''' </summary>
  Function SaveTask(ByRef strMode As String, ByRef ATaskInfo As ScheduleSettings) As Boolean
    Dim blnRet As Boolean
    Dim strErrMsg As String = String.Empty
    Dim SchedTrigger As PelveraTaskScheduler.ScheduleTrigger
    Dim SchedAction As PelveraTaskScheduler.ScheduleTaskAction
    Dim SchedSetting As PelveraTaskScheduler.ScheduleTaskSettings
    Try
      SchedTrigger = Nothing
      SchedAction = Nothing
      SchedSetting = Nothing
      Try
        If strMode = "Edit" Then
        End If

        Dim strTime As String
        SchedSetting = New PelveraTaskScheduler.ScheduleTaskSettings

        SchedTrigger = CreateTrigger(ATaskInfo)
        Dim strStartDate As String = String.Empty
        Dim strStartTime As String = String.Empty
        Dim strStartDateTime As String = String.Empty
        ' Run type 7 gets an explicit start: the date as yyyy-MM-dd plus the time, re-rendered in
        ' the current culture's short patterns. With en-US patterns "M/d/yyyy h:mm tt" the seconds
        ' are dropped. The idle interval becomes text, so 10 gives "10 Minutes", and the task is
        ' limited to idle runs.
        If SchedTrigger.ScheduleRunType = CType(7, PelveraTaskScheduler.ScheduleTaskRunType) Then

          'to set the start date and time
          strStartDate = CDate(ATaskInfo.m_strStartDate).ToString("yyyy-MM-dd")
          ' The start time is parsed with the current culture and rewritten in 24-hour form, for
          ' example "14:30:00".
          strStartTime = Convert.ToDateTime(ATaskInfo.m_strStartTime).ToString("HH:mm:ss")
          strStartDateTime = ""
          strStartDateTime = strStartDate & " " & strStartTime

          'to convert the datetime format in Dynamic datetime format based on the region language
          Dim CurrentTimeFormat As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern.ToString
          Dim CurrentDateFormat As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToString
          SchedSetting.StartDateTime = Convert.ToDateTime(strStartDateTime).ToString(CurrentDateFormat + " " + CurrentTimeFormat)
          SchedSetting.IdleInterval = SchedTrigger.IdleInterval.ToString & " Minutes"
          SchedSetting.IsRunOnIdleOnly = True
          strTime = strStartDateTime
          ' The trigger receives the same moment as a DateTime value, parsed back from the
          ' yyyy-MM-dd form.
          SchedTrigger.StartDateTime = CDate(strTime)
        End If

        SchedAction = CreateAction(ATaskInfo)

        SchedSetting.ScheduleTaskName = ATaskInfo.m_strTaskName
        SchedSetting.EnableSchedule = True
        SchedSetting.Author = ATaskInfo.m_strRunAs
        SchedSetting.UserName = ATaskInfo.m_strRunAs
        SchedSetting.Password = ATaskInfo.m_strPassword
        ' New lists replace any existing ones, so the saved task has exactly one action and one
        ' trigger.
        SchedSetting.Actions = New System.Collections.Generic.List(Of PelveraTaskScheduler.ScheduleTaskAction)
        SchedSetting.Triggers = New System.Collections.Generic.List(Of PelveraTaskScheduler.ScheduleTrigger)
        SchedSetting.Actions.Add(SchedAction)
        SchedSetting.Triggers.Add(SchedTrigger)
        SchedSetting.SaveSettings(strErrMsg)

        If strErrMsg = "" Then
          Return True
        Else
          blnRet = False
          If strMode = "Create" Then
            MsgBox("The specific error is:" & vbCrLf & _
                 strErrMsg & vbCrLf, MsgBoxStyle.Exclamation, "ARKWE")
            WriteToLog(Err.Number, "Create" + " - " + strErrMsg, "ARKWE-Main-mGlob", "SaveTask")
          Else

            MsgBox("The task may not run because the account information could not be set." & vbCrLf & _
             "The specific error is:" & vbCrLf & _
             strErrMsg & vbCrLf, MsgBoxStyle.Exclamation, "ARKWE")
            WriteToLog(Err.Number, "Edit" + " - " + strErrMsg, "ARKWE-Main-mGlob", "SaveTask")
          End If
        End If
      Catch ex As Exception

        ' Exceptions raised while building or saving are logged under the routine's name and leave
        ' the result False.
        WriteToLog(Err.Number, ex.Message, "ARKWE-Main-mGlob", "SaveTask")
      End Try

    Catch ex As Exception
      WriteToLog(Err.Number, ex.Message, "ARKWE-Main-mGlob", "SaveTask")
    End Try

    Return blnRet
  End Function

#End Region

End Module
End Namespace
