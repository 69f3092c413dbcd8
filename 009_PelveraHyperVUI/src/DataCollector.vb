' Reads the settings of a named scheduled task into a ScheduleInfo object that the caller passes
' in and that carries the results back. GetTaskDetails first asks a COM job scheduler component
' for the task's job and its first schedule. If no job comes back, it hands off to
' GetTaskDetailsOfTriggers, which reads the task through the Windows Task Scheduler service
' instead. That path calls ReadXMLTEXT to cut the calendar trigger out of the task's XML, then
' maps each trigger type onto the same schedule type codes the first path uses.
Imports System.Management
Imports System
Imports System.Windows
Imports Hyper_V_Suite_Common
Imports Pelvera.Hyper_V
Imports Hyper_V_Suite.ReporterAnalyzer
Imports System.Windows.Forms.CheckBox
Imports System.Linq
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Partial Public Class DataCollector
    Inherits Window

    ''' <summary>
    ''' This function reads the task information from the schedule service.
    ''' </summary>
    ''' <param name="strTaskName">Name of the task</param>
    ''' <param name="clsScheduleInfo">Instance of the schedule info class, acts as a vessel to transfer the information across the functions</param>
    Private Function GetTaskDetails(ByRef strTaskName As String, ByRef clsScheduleInfo As ScheduleInfo) As Boolean
        ' Returns False only when clsScheduleInfo is Nothing or the scheduler object cannot be
        ' created; every other outcome, including the fallback path, returns True.
        GetTaskDetails = False
        ' From here on, a failing statement is skipped and execution moves to the next line, so a
        ' missing field leaves its ScheduleInfo member unchanged instead of stopping the function.
        On Error Resume Next
        Dim ObjSch As Object = Nothing
        Dim lngMinutes As Object = Nothing
        Dim lngWeekInterval As Object = Nothing
        Dim strWeekDaysSel As Object = Nothing
        Dim lngMonth As Object = Nothing
        Dim strMonthsSel As Object = Nothing
        Dim lngRunWeek As Object = Nothing
        Dim lngWeekDays As Object = Nothing
        Dim ObjSchTasks As Object = Nothing
        Dim ObjSchSettings As Object = Nothing
        Dim blnVariant As Boolean = True
        If clsScheduleInfo Is Nothing Then
            blnVariant = False
            GetTaskDetails = blnVariant
            Exit Function
        End If
        Err.Clear()
        ' A creation failure is logged and marks the result False, but execution continues, and
        ' the calls that follow on the missing object are skipped by the error handler.
        ObjSchTasks = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        ObjSchTasks.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
        If Err.Number Then
            WriteToLog(Err.Number, Err.Description, "ModGlob", "GetTaskDetails")
            Err.Clear()
            blnVariant = False
        End If
        ' The name is stored before the lookup so that it is filled even when the trigger-based
        ' fallback is used.
        clsScheduleInfo.m_strTaskName = strTaskName
        ObjSchSettings = ObjSchTasks.Job(strTaskName)
        ObjSch = ObjSchSettings.Schedule(1)
        ' When the job lookup yields Nothing, the failed Schedule(1) call above has already been
        ' skipped by the error handler, so this test still runs and switches to reading the task
        ' through the Task Scheduler service.
        If IsNothing(ObjSchSettings) Then
            GetTaskDetailsOfTriggers(strTaskName, clsScheduleInfo)
            blnVariant = True
            GetTaskDetails = blnVariant
            Exit Function
        End If
        clsScheduleInfo.m_strRunAs = ObjSchSettings.Account

        ' Schedule type codes are 0 daily interval, 1 weekly, 2 monthly by date, 3 monthly by day
        ' of week, 4 one-time, and 7 idle; 5 and 6 carry no extra fields.
        clsScheduleInfo.m_lScheduleType = CInt(ObjSch.ScheduleType)
        Select Case ObjSch.ScheduleType()
            Case 0
                Call ObjSch.GetDaysInterval(clsScheduleInfo.m_varvnInterval)

            Case 1
                Call ObjSch.GetWeekInfo(lngWeekInterval, strWeekDaysSel)
                clsScheduleInfo.m_varvnInterval = lngWeekInterval
                clsScheduleInfo.m_varvmsMax = strWeekDaysSel

            Case 2
                Call ObjSch.GetMonthlyDateInfo(lngMonth, strMonthsSel)
                clsScheduleInfo.m_varvnInterval = lngMonth
                clsScheduleInfo.m_varMonthsSel = strMonthsSel

            Case 3
                Call ObjSch.GetMonthlyDOWInfo(lngRunWeek, lngWeekDays, strMonthsSel)
                clsScheduleInfo.m_lRunWeek = lngRunWeek
                clsScheduleInfo.m_lWeekDays = lngWeekDays
                clsScheduleInfo.m_varMonthsSel = strMonthsSel

            Case 4
                ' For type 4, the shared block below then sets m_strStartDate again, with the
                ' MM/dd/yyyy format.
                clsScheduleInfo.m_strStartDate = CDate(UTCToLocal(ObjSch.StartDate))

            Case 5, 6
            Case 7
                Call ObjSchSettings.GetTaskIdleTime(lngMinutes, strWeekDaysSel)
                clsScheduleInfo.m_varvnInterval = lngMinutes
                clsScheduleInfo.m_varvmsMax = strWeekDaysSel
            Case Else

        End Select
        Select Case ObjSch.ScheduleType
            Case 0, 1, 2, 3, 4
                ' Types 0 to 4 all share start, end and repeat settings, so they are read once
                ' here after the type-specific fields.
                clsScheduleInfo.m_strStartDate = Format(ObjSch.StartDate, "MM/dd/yyyy")
                clsScheduleInfo.m_strEndDate = Format(ObjSch.EndDate, "MM/dd/yyyy")
                clsScheduleInfo.m_strStartTime = ObjSch.StartTime
                ' The end date counts as set only when the schedule returns a non-empty EndDate.
                clsScheduleInfo.m_blnEndDate = Not (ObjSch.EndDate = "")
                Dim lngMyRepeatTaskCnt As Object = Nothing
                Dim lngMyrepeatTaskInter As Object = Nothing
                Dim lngMyRepeatStopTaskSelection As Object = Nothing
                Call ObjSch.GetRepeatTask(lngMyRepeatTaskCnt, lngMyrepeatTaskInter, lngMyRepeatStopTaskSelection)
                clsScheduleInfo.m_varRepeatCnt = CInt(lngMyRepeatTaskCnt)
                clsScheduleInfo.m_varRepeatDur = CInt(lngMyrepeatTaskInter)

                ' A stop selection of exactly 1 means stop the task if it is still running; any
                ' other value, including an empty one, means keep it running.
                If lngMyRepeatStopTaskSelection = 1 Then
                    clsScheduleInfo.m_stoptaskifstillRunning = True
                Else
                    clsScheduleInfo.m_stoptaskifstillRunning = False
                End If

                ' Repeat is on only when both values are non-zero; for example, a count of 3 with
                ' a duration of 0 gives False.
                clsScheduleInfo.m_blnRepeat = CBool(clsScheduleInfo.m_varRepeatCnt <> 0 And clsScheduleInfo.m_varRepeatDur <> 0)
            Case Else
                clsScheduleInfo.m_blnEndDate = False
                clsScheduleInfo.m_blnRepeat = False
        End Select
        ObjSch = Nothing
        ObjSchSettings = Nothing
        ObjSchTasks = Nothing
        ObjSchTasks = Nothing
        GetTaskDetails = blnVariant
    End Function
    ''' <summary>
    ''' Parse the xml text into the relevant variables
    ''' </summary>
    Private Function GetTaskDetailsOfTriggers(ByVal strTaskName As String, ByRef clsScheduleInfo As ScheduleInfo) As Boolean
        Dim lngScheduleBy As String = Nothing
        Dim strStartBoundary As String = Nothing
        Dim vbDateInfo As String = Nothing
        Dim lngRunWeek As String = Nothing
        Dim objTaskDef As String = Nothing
        Dim objSchedule As Object = Nothing
        Dim objTask As Object = Nothing
        Dim objTaskTrigger As Object = Nothing
        Dim strTriggerText As String = Nothing

        Try
            ' Connect with no arguments opens the Task Scheduler service on the local machine with
            ' the current user's credentials, and the task is looked up under the root folder by
            ' name.
            objSchedule = CreateObject("Schedule.Service")
            objSchedule.Connect()
            Dim rootFolder As Object = objSchedule.GetFolder("\")
            objTask = rootFolder.GetTask("\" & strTaskName)
            strTriggerText = objTask.Definition.xmlText
            ' objTaskDef receives the text of the CalendarTrigger element, or stays Nothing if the
            ' XML has none.
            ReadXMLTEXT(strTriggerText, objTaskDef)
            ' The Triggers collection is 1-based, so only the task's first trigger is read.
            objTaskTrigger = objTask.Definition.Triggers(1)
            Dim startTime As Date = objTaskTrigger.StartBoundary
            Dim triggerType As String = objTaskTrigger.Type.ToString
            ' The trigger type is held as a string and compared against numeric cases through VB
            ' conversion; types 1 to 5 (time, daily, weekly, monthly, monthly day-of-week) map to
            ' schedule codes 4, 0, 1, 2 and 3.
            Select Case triggerType
                Case 0
                    Call objTaskTrigger.GetDaysInterval(clsScheduleInfo.m_varvnInterval)
                Case 1
                    clsScheduleInfo.m_lScheduleType = 4
                Case 2
                    clsScheduleInfo.m_lScheduleType = 0
                    clsScheduleInfo.m_varvnInterval = objTaskTrigger.DaysInterval
                Case 3
                    clsScheduleInfo.m_lScheduleType = 1
                    ParseTaskDefinitionText(objTaskDef, "ScheduleByWeek", strStartBoundary, vbDateInfo, lngRunWeek, lngScheduleBy)
                    clsScheduleInfo.m_varvnInterval = objTaskTrigger.WeeksInterval.ToString()
                    vbDateInfo = vbDateInfo.Trim()
                    ' Parsed values come back ending in a "|" separator, so for example "mon|wed|"
                    ' becomes "MON|WED" after trimming and upper-casing.
                    vbDateInfo = vbDateInfo.TrimEnd("|"c)
                    clsScheduleInfo.m_varvmsMax = vbDateInfo.ToUpper()
                Case 4
                    clsScheduleInfo.m_lScheduleType = 2
                    ParseTaskDefinitionText(objTaskDef, "ScheduleByMonth", strStartBoundary, vbDateInfo, lngRunWeek, lngScheduleBy)
                    strStartBoundary = strStartBoundary.Trim()
                    strStartBoundary = strStartBoundary.TrimEnd("|"c)
                    lngScheduleBy = lngScheduleBy.Trim()
                    lngScheduleBy = lngScheduleBy.TrimEnd("|"c)
                    clsScheduleInfo.m_varvnInterval = Convert.ToInt32(lngScheduleBy)
                    clsScheduleInfo.m_varMonthsSel = strStartBoundary.ToUpper()
                Case 5
                    clsScheduleInfo.m_lScheduleType = 3
                    ParseTaskDefinitionText(objTaskDef, "ScheduleByMonthDayOfWeek", strStartBoundary, vbDateInfo, lngRunWeek, lngScheduleBy)
                    strStartBoundary = strStartBoundary.Trim()
                    strStartBoundary = strStartBoundary.TrimEnd("|"c)
                    lngRunWeek = lngRunWeek.TrimEnd("|"c)
                    ' The parsed week number is shifted down by one, so "2|" is stored as 1.
                    clsScheduleInfo.m_lRunWeek = Convert.ToInt32(lngRunWeek) - 1
                    clsScheduleInfo.m_varMonthsSel = strStartBoundary.ToUpper()
                Case 6
                Case 7
            End Select
            Select Case triggerType
                Case 0, 1, 2, 3, 4
                    If Not IsNothing(startTime) Then
                        clsScheduleInfo.m_strStartDate = Format(startTime, "MM/dd/yyyy")
                    End If
                    If Not IsNothing(objTaskTrigger.EndBoundary) Then
                        clsScheduleInfo.m_strEndDate = Format(objTaskTrigger.EndBoundary, "MM/dd/yyyy")
                        ' The end-date flag is set only when EndBoundary is a non-empty value.
                        clsScheduleInfo.m_blnEndDate = objTaskTrigger.EndBoundary <> ""
                    End If
                Case Else
                    clsScheduleInfo.m_blnEndDate = False
                    clsScheduleInfo.m_blnRepeat = False
            End Select
        Catch ex As Exception
            ' Errors are logged and not rethrown; the function's return value is never assigned,
            ' so callers always receive False.
            WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "GetTaskDetailsOfTriggers")
        Finally
            objTaskTrigger = Nothing
            objTask = Nothing
            objSchedule = Nothing
            objSchedule = Nothing
        End Try
    End Function

    Private Sub ReadXMLTEXT(ByVal strText As String, ByRef strTaskDefinition As String)
        Try

            ' Takes the text from the first "<Triggers>" up to, but not including, the last
            ' "</Triggers>"; if either tag is missing, the negative index makes Substring throw,
            ' and the catch logs the error.
            Dim strIndexText As String = strText.Substring(strText.IndexOf("<Triggers>"), strText.LastIndexOf("</Triggers>") - strText.IndexOf("<Triggers>"))
            ' Every space is removed before the closing tag cut off by the substring is added
            ' back, so the fragment parses as one element.
            strIndexText = strIndexText.Replace(" ", "")
            strIndexText += "</Triggers>"
            Dim objXmlReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(New StringReader(strIndexText))
            Dim objXmlDocument As System.Xml.Linq.XDocument = XDocument.Load(objXmlReader)
            ' The fragment starts at "<Triggers>", which leaves behind any namespace declared on
            ' the enclosing task element, so the plain name CalendarTrigger matches.
            Dim objChildRowgeneral_items As IEnumerable(Of XElement) = objXmlDocument.Descendants("CalendarTrigger")
            For Each objChildgeneralValue As Object In objChildRowgeneral_items
                ' Each match overwrites the output, so the last CalendarTrigger wins; with no
                ' match, the ByRef argument keeps its incoming value.
                strTaskDefinition = objChildgeneralValue.ToString
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "ReadXMLTEXT")
        End Try
    End Sub
End Class
