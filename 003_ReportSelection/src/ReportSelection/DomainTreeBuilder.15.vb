' Turns saved schedule settings into scheduler trigger and action objects, checks task names
' against the task scheduler, and moves a task's stored report data between the schedule tables
' and their temporary copies. CreateTrigger maps a numeric schedule type onto a trigger and calls
' GetDefaultMonths when no months are chosen, while CreateAction points every task at the same
' runner program with the task name as its argument. The name checks either look up a job through
' the COM scheduler object or through ScheduleTaskSettings, and report problems through message
' boxes. MoveDataForTaskEx picks table names by back-end database kind and direction, then calls
' the matching Access or SQL helper for each kind of task data.
Imports PelveraTaskScheduler
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder
#Region "Create Trigger"
    'DESCRIPTION: This Function creates and returns an instance of the ScheduleTrigger class.
    Private Function CreateTrigger(ByVal e As ScheduleSettings) As ScheduleTrigger
        ' tempTrigger is built step by step per schedule type; an unknown type still returns a
        ' trigger with EnableSchedule set and no run type chosen.
        Dim tempTrigger As ScheduleTrigger
        Try
            Dim nScheduleType As Integer
            Dim lDay As Integer
            Dim lWeek As Integer
            Dim lWeekParts As Integer
            Dim strFinalDateTime As String
            tempTrigger = New ScheduleTrigger
            nScheduleType = e.m_lScheduleType
            tempTrigger.EnableSchedule = True
            Select Case nScheduleType
                Case 0 'DAILY
                    Dim strDateTime As String = String.Empty
                    tempTrigger.ScheduleRunType = ScheduleTaskRunType.ScheduleDaily
                    ' Integer.Parse throws on a non-numeric interval, which sends control to the
                    ' Catch below instead of returning a half-filled trigger.
                    lDay = Integer.Parse(e.m_varvnInterval)
                    tempTrigger.DaysInterval = lDay
                    strDateTime = e.m_strStartDate & " " & e.m_strStartTime
                    ' The start value is the date and time strings joined with a space and parsed
                    ' by CDate, so both parts must parse together under the current culture.
                    tempTrigger.StartDateTime = CDate(strDateTime)
                Case 1 'WEEKLY
                    Dim sDateTime As String = String.Empty
                    tempTrigger.ScheduleRunType = ScheduleTaskRunType.ScheduleWeekly
                    sDateTime = e.m_strStartDate & " " & e.m_strStartTime
                    tempTrigger.StartDateTime = CDate(sDateTime)
                    lWeek = Integer.Parse(e.m_varvnInterval)
                    tempTrigger.WeeksInterval = lWeek
                    ' Selected week days arrive pipe-separated and may start with a pipe;
                    ' TrimStart drops the leading ones, so "|Monday|Friday" becomes
                    ' "Monday|Friday".
                    tempTrigger.SelectedWeekDays = e.m_varvmsMax.TrimStart("|")
                Case 2 'MONTHLY - Absolute date 
                    Dim strDateTime As String = String.Empty
                    Dim strMonthsSel As String = String.Empty
                    Dim lstDefaultMonths As New List(Of String)
                    Dim strMonth As String
                    lstDefaultMonths = GetDefaultMonths()
                    ' Comparing a string to Nothing with = is also true for an empty string, so
                    ' both cases fall back to all twelve months.
                    If e.m_varMonthsSel = Nothing Then
                        For Each strMonth In lstDefaultMonths
                            ' Each month gets a trailing pipe, giving
                            ' "January|February|...|December|", the same pipe-separated form used
                            ' for user choices.
                            strMonthsSel = strMonthsSel & strMonth & "|"
                        Next
                        ' The default list is written back into e.m_varMonthsSel, so the settings
                        ' object holds the months the trigger was built with.
                        e.m_varMonthsSel = strMonthsSel
                    End If
                    tempTrigger.ScheduleRunType = ScheduleTaskRunType.ScheduleMonthly
                    ' For this type the interval field carries the day of the month rather than a
                    ' count of days.
                    tempTrigger.DaysOfMonth = e.m_varvnInterval
                    strDateTime = e.m_strStartDate & " " & e.m_strStartTime
                    tempTrigger.StartDateTime = CDate(strDateTime)
                    tempTrigger.SelectedMonths = e.m_varMonthsSel
                Case 3 'MONTHLY - Relative date
                    Dim strDateTime As String = String.Empty
                    Dim strMonthsSel As String = String.Empty
                    Dim lstDefaultMonths As New List(Of String)
                    Dim strMonth As String
                    ' wkDays and wkParts are lookup tables indexed by the stored numbers; their
                    ' order fixes which index means which name, so entries must not be reordered.
                    Dim wkDays As New List(Of String)
                    Dim wkParts As New List(Of String)
                    lstDefaultMonths = GetDefaultMonths()
                    If e.m_varMonthsSel = Nothing Then
                        For Each strMonth In lstDefaultMonths
                            strMonthsSel = strMonthsSel & strMonth & "|"
                        Next
                        e.m_varMonthsSel = strMonthsSel
                    End If
                    wkDays.Add("Monday")
                    wkDays.Add("Tuesday")
                    wkDays.Add("Wednesday")
                    wkDays.Add("Thursday")
                    wkDays.Add("Friday")
                    wkDays.Add("Saturday")
                    wkDays.Add("Sunday")
                    wkParts.Add("First")
                    wkParts.Add("Second")
                    wkParts.Add("Third")
                    wkParts.Add("Fourth")
                    wkParts.Add("last")
                    tempTrigger.ScheduleRunType = ScheduleTaskRunType.ScheduleMonthlyDOW
                    strDateTime = e.m_strStartDate & " " & e.m_strStartTime
                    tempTrigger.StartDateTime = CDate(strDateTime)
                    lWeekParts = e.m_lWeekDays
                    ' The index from m_lWeekDays selects the week part, so 0 gives "First" and 4
                    ' gives "last"; an index of 5 or more throws and is handled by the Catch.
                    tempTrigger.SelectedWeekParts = wkParts(lWeekParts)
                    lWeekParts = e.m_lRunWeek
                    ' The index from m_lRunWeek selects the day, so 0 gives "Monday" and 6 gives
                    ' "Sunday".
                    tempTrigger.SelectedWeekDays = wkDays(lWeekParts)
                    tempTrigger.SelectedMonths = e.m_varMonthsSel
                Case 4 'EVENT
                    tempTrigger.ScheduleRunType = ScheduleTaskRunType.ScheduleEvent
                    strFinalDateTime = e.m_strStartDate & " " & e.m_strStartTime
                    tempTrigger.StartDateTime = CDate(strFinalDateTime)
                Case 5
                    tempTrigger.ScheduleRunType = ScheduleTaskRunType.ScheduleAtSystemStart
                Case 6
                    tempTrigger.ScheduleRunType = ScheduleTaskRunType.ScheduleOnLogon
                Case 7
                    tempTrigger.ScheduleRunType = ScheduleTaskRunType.ScheduleOnIdle
                    ' For the idle type the interval field is parsed as the idle time instead of a
                    ' day or week count.
                    tempTrigger.IdleInterval = Integer.Parse(e.m_varvnInterval)
            End Select

            ' This second Select only decides whether end-date and repeat settings apply: types 0
            ' to 4 and 7 fall through to them, while 5, 6 and any other value leave the Try and
            ' skip them.
            Select Case nScheduleType
                Case Is = 0, Is = 1, Is = 2, Is = 3, Is = 4
                Case Is = 5, Is = 6
                    Exit Try
                Case Is = 7
                Case Else
                    Exit Try
            End Select
            ' End date, repeat count and repeat duration are copied only when the end-date flag is
            ' set, and each only if it holds a value.
            If e.m_blnEndDate = True Then
                If IsNothing(e.m_strEndDate) = False Then
                    tempTrigger.EndDateTime = e.m_strEndDate
                End If
                If IsNothing(e.m_varRepeatCnt) = False Then
                    tempTrigger.RepeatCount = e.m_varRepeatCnt
                End If
                If IsNothing(e.m_varRepeatDur) = False Then
                    tempTrigger.RepeatDuration = e.m_varRepeatDur
                End If
            End If
        Catch myErr As Exception
            ' Any failure is logged and rethrown, so the caller never gets a partly set trigger.
            mGlob.WriteToLog(Err.Number, myErr.Message, "ARKWE-Main-mGlob", "CreateTrigger")
            Throw
        End Try
        Return tempTrigger
    End Function
#End Region
#Region "Creating Task Action object"
    ''' <summary>
    ''' Every task gets the same runner executable from the application folder, and the task name is
    ''' its only argument, so the runner must find the task's stored settings by that name.
    ''' </summary>
    Private Function CreateAction(ByVal e As ScheduleSettings) As ScheduleTaskAction
        Dim tempAction As ScheduleTaskAction
        Try
            tempAction = New ScheduleTaskAction
            tempAction.ActionType = ScheduleTaskActionType.ActionExeCommand
            ' The path is built from Application.StartupPath, so the runner has to sit beside the
            ' main program.
            tempAction.ScheduleTaskRunnerAbsolutePath = Application.StartupPath & "\ARKWE WindowsSchedule.exe"
            tempAction.ScheduleTaskRunnerArguments = e.m_strTaskName
        Catch myErr As Exception
            mGlob.WriteToLog(Err.Number, myErr.Message, "ARKWE-Main-mGlob", "CreateAction")
        End Try
        Return tempAction
    End Function
#End Region
#Region "Fill the list with Default Monthnames"
    'DESCRIPTION: This method fills the members of the list with the 
    'default month names that are used in scheduling a task
    Private Function GetDefaultMonths() As List(Of String)
        ' Returns the twelve English month names in calendar order; CreateTrigger joins them when
        ' no months were selected.
        Dim tempList As New List(Of String)
        Try
            tempList.Add("January")
            tempList.Add("February")
            tempList.Add("March")
            tempList.Add("April")
            tempList.Add("May")
            tempList.Add("June")
            tempList.Add("July")
            tempList.Add("August")
            tempList.Add("September")
            tempList.Add("October")
            tempList.Add("November")
            tempList.Add("December")
        Catch myErr As Exception
            mGlob.WriteToLog(Err.Number, myErr.Message, "ARKWE-Main-mGlob", "GetDefaultMonths")
        End Try
        Return tempList
    End Function
#End Region
#Region "Task Name Validation"
    ''' <summary>
    ''' Checks a name through the COM job scheduler under On Error Resume Next, so errors are read
    ''' from Err instead of being thrown.
    ''' </summary>
    Public Function IsTaskNameValid1(ByRef strTaskName As Object, Optional ByVal strMode As String = "Create") As Boolean
        On Error Resume Next
        Dim Task As Object
        Dim objJob As Object
        IsTaskNameValid1 = True
        If Len(strTaskName) = 0 Then
            IsTaskNameValid1 = False
            MsgBox("Enter a name for the Task.", vbExclamation, "ARKWE")
            Exit Function
        End If
        If strMode = "Create" Then
            Task = CreateObject("ARKWEScheduleMgr.JobScheduler")
            Task.ScheduleHandle = "ARKWEScheduleMgrLIB_1286"
            ' A failure to create the scheduler or set its handle is logged and cleared here so it
            ' cannot be mistaken for the result of the lookup below.
            If Err.Number <> 0 Then
                mGlob.WriteToLog(Err.Number, Err.Description, "ModGlob", "IsTaskNameValid")
                Err.Clear()
            End If
            Err.Clear()
            objJob = Task.Job(strTaskName)
            ' A job lookup that raises no error means the job exists, so the name is rejected; a
            ' lookup error is taken to mean the name is free.
            If Err.Number = 0 Then
                IsTaskNameValid1 = False
                MsgBox("The Task Name that you have specified already exists.", vbExclamation, "ARKWE")
                Exit Function
            End If
        End If
        Task = Nothing
        objJob = Nothing
    End Function
    ''' <summary>
    ''' Uses ScheduleTaskSettings.IsTaskExists to reject empty or existing names; the result is set
    ''' to True first, so only the explicit failures or an unset path give False.
    ''' </summary>
    Public Function IsTaskNameValid(ByRef strTaskName As Object, Optional ByVal strMode As String = "Create") As Boolean
        Dim ScheduledTasks As New ScheduleTaskSettings
        Try
            IsTaskNameValid = True
            If Len(strTaskName) = 0 Then
                IsTaskNameValid = False
                MsgBox("Enter a name for the Task.", vbExclamation, "ARKWE")
                Exit Function
            End If

            ' Only the "Create" mode checks for an existing task, since other modes reuse a name
            ' that is expected to exist.
            If strMode = "Create" Then
                Err.Clear()
                If ScheduledTasks.IsTaskExists(strTaskName) = True Then
                    IsTaskNameValid = False
                    MsgBox("The Task Name that you have specified already exists.", vbExclamation, "ARKWE")
                    Exit Function
                End If
            End If
        Catch myErr As Exception
            mGlob.WriteToLog(Err.Number, myErr.Message, "ARKWE-Main-mGlob", "IsTaskNameValid")
        End Try
    End Function
#End Region
#Region "Check Taskname"
    ''' <summary>
    ''' Returns False when a scheduler task already has this name and True otherwise; the result is
    ''' set to True inside the Try, so a swallowed exception also gives True.
    ''' </summary>
    Function CheckTaskName(ByRef strtaskname As Object) As Boolean
        Dim res As Object, objScheduler As Object, strres As String, Tnames() As Object, J As Object, s As String
        CheckTaskName = False
        res = New Object
        strres = String.Empty
        Try
            CheckTaskName = True
            objScheduler = CreateObject("ARKWEScheduleMgr.JobScheduler")
            objScheduler.ScheduleHandle = "ARKWEScheduleMgrLIB_1286"
            ' GetTasks returns file-style task names, which are trimmed of ".job" before
            ' comparing.
            Tnames = objScheduler.GetTasks(res)
            strres = strtaskname.ToString
            For Each J In Tnames
                s = String.Empty
                s = CStr(J)
                s = Trim(s.Replace(".job", ""))
                s = s.ToLower
                strres = strres.ToLower
                Dim i As Integer = 0
                ' The comparison ignores case, so "Weekly Audit.job" from the scheduler matches a
                ' requested "weekly audit" and ends the loop with False.
                i = String.Compare(strres, s, True)
                If i = 0 Then
                    CheckTaskName = False
                    Exit For
                End If
            Next
        Catch ex As Exception
        Finally
            objScheduler = Nothing
        End Try
    End Function
#End Region
#Region "Check if the Date is Valid in a Month"
    'DESCRIPTION: This method will check if the day of the month specified 
    ' will occur in at least one of the months that the user has selected
    Function ValidDayofMonth(ByRef strMonthsSel As String, ByRef strDayofMonth As Short) As Boolean
        ' The months string is pipe-separated; an empty or blank string returns False without any
        ' message.
        Dim aryMonths() As String, I As Short
        ValidDayofMonth = False
        If Len(Trim(strMonthsSel)) <> 0 Then
            ValidDayofMonth = True
            aryMonths = Split(strMonthsSel, "|")
            ' Each month is tried by building a day/month/year string for the current year and
            ' testing it with IsDate; the first month where it parses ends the loop.
            For I = 0 To UBound(aryMonths)
                If IsDate(strDayofMonth & "/" & Trim(aryMonths(I)) & "/" & Year(Now)) Then Exit For
            Next
            If I > UBound(aryMonths) Then
                ValidDayofMonth = False
                MsgBox("The day of the month specified does not occur in any of the months specified.", vbExclamation, "ARKWE")
            End If
        End If
    End Function
#End Region
#Region "IsTaskExists"
    ''' <summary>
    ''' Runs under On Error Resume Next; an empty name returns False without calling the scheduler.
    ''' </summary>
    Public Function IsTaskExists(ByRef strTaskName As String) As Boolean
        On Error Resume Next
        Dim Task As Object, objJob As Object
        IsTaskExists = False
        If Len(strTaskName) = 0 Then Exit Function
        Err.Clear()
        Task = CreateObject("ARKWEScheduleMgr.JobScheduler")
        Task.ScheduleHandle = "ARKWEScheduleMgrLIB_1286"
        If Err.Number <> 0 Then
            mGlob.WriteToLog(Err.Number, Err.Description, "ModGlob", "IsTaskExists")
            Err.Clear()
        End If
        Err.Clear()
        ' Err was cleared just before, so Err.Number after Job reflects only this lookup: zero
        ' means the job was found.
        objJob = Task.Job(strTaskName)
        If Err.Number = 0 Then
            IsTaskExists = True
        End If
        Task = Nothing
        objJob = Nothing
    End Function
#End Region
    ''' <summary>
    ''' Copies one task's data between the live schedule tables and the temporary ones; "Temp"
    ''' copies into the temporary tables and any other value copies back.
    ''' </summary>
    Public Sub MoveDataForTaskEx(ByVal strMoveDataTo As String, ByRef ScheduledTaskInfo As TaskSettings)
        Dim bHasCustomData As Boolean, bIsStandardTask As Boolean, bIsPermissionBasedTask As Boolean, bIsDomainUserResourceTask As Boolean
        Dim hDBQuery As Object = Nothing, strTaskName As String, strTargetScheduleTable As String, strSourceScheduleTable As String
        Dim strTargetScheduleInfoTable As String = String.Empty, strSourceScheduleInfoTable As String = String.Empty
        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
        ' A BackEndDatabase value of 0 uses DbName table names and the Access-style helpers below;
        ' any other value uses SingleSQLDbName and the SQL helpers.
        If ADConnectionManager.BackEndDatabase = 0 Then
            If strMoveDataTo = "Temp" Then
                strSourceScheduleTable = GObj_DataHandler.DbName("Schedule")
                strTargetScheduleTable = GObj_DataHandler.DbName("TempScheduleInfo")
            Else
                strSourceScheduleTable = GObj_DataHandler.DbName("TempScheduleInfo")
                strTargetScheduleTable = GObj_DataHandler.DbName("Schedule")
            End If
        Else
            If strMoveDataTo = "Temp" Then
                ' The info table names are filled only when copying to Temp on the SQL back end;
                ' in the other branches they stay empty strings when passed on.
                strSourceScheduleTable = GObj_DataHandler.SingleSQLDbName("Schedule") : strSourceScheduleInfoTable = GObj_DataHandler.GetTableResName("Schedule")
                strTargetScheduleTable = GObj_DataHandler.SingleSQLDbName("TempScheduleInfo") : strTargetScheduleInfoTable = GObj_DataHandler.GetTableResName("TempScheduleInfo")
            Else
                strSourceScheduleTable = GObj_DataHandler.SingleSQLDbName("TempScheduleInfo") : strTargetScheduleTable = GObj_DataHandler.SingleSQLDbName("Schedule")
            End If
        End If
        strTaskName = ScheduledTaskInfo.TaskName : bHasCustomData = ScheduledTaskInfo.HasCustomData
        ' A standard task clears both report flags, but the category checks that follow still run
        ' and can set them again.
        If ScheduledTaskInfo.TaskType = TaskType.TaskTypeStandard Then bIsStandardTask = True : bIsPermissionBasedTask = False : bIsDomainUserResourceTask = False
        If ScheduledTaskInfo.ScheduledReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_PERMISSIONS_REPORTS Then bIsPermissionBasedTask = True : bIsDomainUserResourceTask = False
        If ScheduledTaskInfo.ScheduledReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS Then bIsDomainUserResourceTask = True
        If ADConnectionManager.BackEndDatabase = 0 Then
            ' Export information and task settings are moved for every task before the
            ' type-specific data.
            MoveExportInfo(strMoveDataTo, strSourceScheduleTable, strTargetScheduleTable, bIsStandardTask, strTaskName)
        Else
            MoveExportInfoOfReportsForTaskSQL(strMoveDataTo, strSourceScheduleTable, strTargetScheduleTable, bIsStandardTask, strSourceScheduleInfoTable, strTargetScheduleInfoTable, strTaskName)
        End If
        If ADConnectionManager.BackEndDatabase = 0 Then
            SaveTaskSettings(strMoveDataTo, strSourceScheduleTable, strTargetScheduleTable, bIsStandardTask, strTaskName, bIsPermissionBasedTask, bIsDomainUserResourceTask)
        Else
            SaveTaskSchedule(strMoveDataTo, strSourceScheduleTable, strTargetScheduleTable, bIsStandardTask, strSourceScheduleInfoTable, strTargetScheduleInfoTable, strTaskName, bIsPermissionBasedTask, bIsDomainUserResourceTask)
        End If
        ' Only non-standard tasks carry report criteria, custom data and permission selections, so
        ' standard tasks skip this whole block.
        If Not bIsStandardTask Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                MoveReportCriteriaForTask(strMoveDataTo, strSourceScheduleTable, strTargetScheduleTable, strTaskName)
            Else
                MoveCriteriaInfoOfReportsForTaskSQL(strMoveDataTo, strSourceScheduleTable, strTargetScheduleTable, strTaskName)
            End If
            ' Custom data is moved only when the task records that it has some.
            If bHasCustomData Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    MoveCustomDataForTask(strMoveDataTo, strSourceScheduleTable, strTargetScheduleTable)
                Else
                    MoveCustomDataForTaskSQL(strMoveDataTo, strSourceScheduleTable, strTargetScheduleTable)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' The users-list and shares-list flags from the task settings tell the permission
                ' helper which selections to copy.
                CopyPermissionsReportForTask(strMoveDataTo, strSourceScheduleTable, strTargetScheduleTable, strTaskName, ScheduledTaskInfo.HasReportRequiringUsersListSelection, ScheduledTaskInfo.HasReportRequiringSharesListSelection)
            Else
                MovePermissionsReportTaskSettings(strMoveDataTo, strSourceScheduleTable, strTargetScheduleTable, strTaskName, ScheduledTaskInfo.HasReportRequiringUsersListSelection, ScheduledTaskInfo.HasReportRequiringSharesListSelection)
            End If
        End If
        ' The wait cursor set at the start is restored only after all helper calls have finished.
        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
    End Sub
End Module
End Namespace
