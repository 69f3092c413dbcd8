Namespace ReportSelection
    ''' <summary>
    ''' A scheduled export task as DomainTreeBuilder.MoveDataForTaskEx moves it between the
    ''' Schedule and TempScheduleInfo databases.
    ''' </summary>
    Friend Class TaskSettings
        Public TaskName As String
        Public TaskType As DomainTreeBuilder.TaskType
        Public ScheduledReportCategory As PowerExportForm.ReportCategory
        Public HasCustomData As Boolean
        Public HasReportRequiringUsersListSelection As Boolean
        Public HasReportRequiringSharesListSelection As Boolean
    End Class

    ''' <summary>
    ''' The task the Power Export wizard creates ("Create") or edits (gTaskSettings).
    ''' </summary>
    Friend Class ExportTaskSettings
        Inherits TaskSettings
        Public Mode As String
        ''' <summary>Set when the wizard saved changes.</summary>
        Public IsDirty As Boolean
        ''' <summary>Set when saving the task failed.</summary>
        Public TaskError As Boolean
    End Class

    ''' <summary>
    ''' The schedule of a task and the account it runs as, as the schedule page,
    ''' AdvancedScheduleForm and MonthSelectionForm fill it and DomainTreeBuilder.SaveTask turns it
    ''' into a trigger. m_lScheduleType: 0 daily, 1 weekly, 2 monthly on days, 3 monthly on a week
    ''' day, 4 once, 5 at start-up, 6 at log-on, 7 when idle. m_varvnInterval is the day/week
    ''' interval, the days of the month, or the idle minutes; m_varvmsMax the week days
    ''' ("|Monday|Friday"); m_varMonthsSel the months ("January|March|").
    ''' </summary>
    Friend Class ScheduleSettings
        Public m_strTaskName As String
        Public m_strTaskParameters As String
        Public m_strRunAs As String
        Public m_strPassword As String
        Public m_lScheduleType As Integer
        Public m_varvnInterval As String
        Public m_varvmsMax As String
        Public m_varMonthsSel As String
        Public m_lWeekDays As Integer
        Public m_lRunWeek As Integer
        Public m_strStartDate As String
        Public m_strStartTime As String
        Public m_blnEndDate As Boolean
        Public m_strEndDate As String
        Public m_blnRepeat As Boolean
        Public m_lRepeatFlag As Integer
        Public m_varRepeatCnt As Object
        Public m_varRepeatDur As Object
        Public m_blnIsReCreated As Boolean
    End Class

    ''' <summary>
    ''' A saved search (PowerSearch.dat) as LoadSavedSearchReports lists it.
    ''' </summary>
    Public Class PowerSearchInfo
        Public SearchName As String
        Public SearchDescription As String
        Public SearchType As String
    End Class
End Namespace
