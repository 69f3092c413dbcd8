' Keeps the editing state of a scheduled task and the full set of schedule settings in two
' separate holders. ScheduledTask wraps private fields in properties. Its constructor fills Mode
' and the export format, then runs Initialize through InitProperties, and Initialize can be called
' again later to reset the flags. ScheduleInfo exposes public fields directly and sets them all in
' ResetToDefaults, which its constructor calls the same way. Neither class checks values or ties
' fields together; callers set and read them.
Imports Pelvera.Hyper_V

Public Class ScheduledTask
    Private m_strTaskName As String
    Private m_strMode As String
    Private m_blnDirty As Boolean
    Private m_eTaskType As TaskTypeEnum
    Private m_blnCustomData As Boolean
    Private m_blnExportNow As Boolean
    Private m_blnTaskError As Boolean
    Private m_blnSelectUsers As Boolean
    Private m_blnSelectShares As Boolean
    Private m_strTaskExportFormat As String
    ''' <summary>
    ''' Resets the name, mode, type, error and dirty state and the four option flags.
    ''' TaskExportFormat is not touched, so it keeps its value through a reset.
    ''' </summary>
    Public Sub Initialize()
        m_blnTaskError = False
        m_strTaskName = Nothing
        m_strMode = Nothing
        m_blnDirty = False
        m_eTaskType = TaskTypeEnum.TaskTypeUnknown
        m_blnCustomData = False
        m_blnExportNow = False
        m_blnSelectUsers = False
        m_blnSelectShares = False
    End Sub

    Public Property TaskType() As TaskTypeEnum
        Get
            ' Assigning to the property name sets the getter's result; every getter in this class
            ' uses that form.
            TaskType = m_eTaskType
        End Get
        Set(ByVal value As TaskTypeEnum)
            m_eTaskType = value
        End Set
    End Property

    Public Property TaskName() As String
        Get
            TaskName = m_strTaskName
        End Get
        Set(ByVal value As String)
            m_strTaskName = value
        End Set
    End Property

    Public Property TaskExportFormat() As String
        Get
            TaskExportFormat = m_strTaskExportFormat
        End Get
        Set(ByVal value As String)
            m_strTaskExportFormat = value
        End Set
    End Property

    Public Property Mode() As String

        Get
            Mode = m_strMode
        End Get
        Set(ByVal value As String)
            m_strMode = value
        End Set
    End Property

    ''' <summary>
    ''' No setter in this class marks the task dirty, so callers must set and clear this flag
    ''' themselves.
    ''' </summary>
    Public Property IsDirty() As Boolean
        Get
            IsDirty = m_blnDirty
        End Get
        Set(ByVal value As Boolean)
            m_blnDirty = value
        End Set
    End Property

    Public Property TaskError() As Boolean

        Get
            TaskError = m_blnTaskError
        End Get
        Set(ByVal value As Boolean)
            m_blnTaskError = value
        End Set
    End Property

    Public Property ExportReportNow() As Boolean

        Get
            ExportReportNow = m_blnExportNow
        End Get
        Set(ByVal value As Boolean)
            m_blnExportNow = value
        End Set
    End Property

    Public Property HasCustomData() As Boolean
        Get
            HasCustomData = m_blnCustomData
        End Get
        Set(ByVal value As Boolean)
            m_blnCustomData = value
        End Set
    End Property

    Public Property HasReportRequiringUsersListSelection() As Boolean
        Get
            HasReportRequiringUsersListSelection = m_blnSelectUsers
        End Get
        Set(ByVal value As Boolean)
            m_blnSelectUsers = value
        End Set
    End Property

    Public Property HasReportRequiringSharesListSelection() As Boolean
        Get
            HasReportRequiringSharesListSelection = m_blnSelectShares
        End Get
        Set(ByVal value As Boolean)
            m_blnSelectShares = value
        End Set
    End Property

    ''' <summary>
    ''' Private hook the constructor uses; it only delegates to Initialize.
    ''' </summary>
    Private Sub InitProperties()
        Initialize()
    End Sub


    Public Sub New()
        m_strMode = "Create"
        ' Only the constructor gives the export format a starting value, since Initialize leaves
        ' it alone.
        m_strTaskExportFormat = String.Empty
        InitProperties()
    End Sub
End Class

''' <summary>
''' Plain field bag for a task's full schedule; New calls ResetToDefaults, so every field starts at
''' the values set there.
''' </summary>
Public Class ScheduleInfo

    Public m_strTaskName As String
    Public m_varMonthsSel As Object 'It is an object as we may get the value as null in vbcomobject
    ''' <summary>
    ''' DateTime despite the str prefix; ResetToDefaults sets it to the current local time.
    ''' </summary>
    Public m_strStartDate As DateTime
    Public m_blnEndDate As Boolean
    Public m_strEndDate As DateTime
    Public m_blnRepeat As Boolean
    ''' <summary>
    ''' Object fields can hold Nothing; ResetToDefaults leaves them Nothing.
    ''' </summary>
    Public m_varRepeatCnt As Object
    Public m_varRepeatDur As Object
    Public m_lRepeatFlag As Integer
    Public m_strPassword As String
    Public m_strRunAs As String
    Public m_strStartTime As String
    Public m_lScheduleType As Integer
    Public m_varvnInterval As Object
    Public m_varvmsMax As Object
    Public m_lRunWeek As Integer
    Public m_lWeekDays As Integer
    Public m_blnIsReCreated As Boolean
    Public m_strTaskParameters As String
    Public m_stoptaskifstillRunning As Boolean

    ''' <summary>
    ''' Reassigns every field: strings become empty, numbers zero, Booleans False and Object fields
    ''' Nothing. The two dates read DateTime.Now separately, so they can differ by a few ticks.
    ''' </summary>
    Public Sub ResetToDefaults()

        m_strTaskName = ""
        m_varMonthsSel = Nothing
        ' Now is local time and includes the time of day, not just the date.
        m_strStartDate = System.DateTime.Now
        m_blnEndDate = False
        m_strEndDate = System.DateTime.Now
        m_blnRepeat = False
        m_varRepeatCnt = Nothing
        m_varRepeatDur = Nothing
        m_lRepeatFlag = 0
        m_strPassword = ""
        m_strRunAs = ""
        m_strStartTime = ""
        m_lScheduleType = 0
        m_varvnInterval = Nothing
        m_varvmsMax = Nothing
        m_lRunWeek = 0
        m_lWeekDays = 0
        m_blnIsReCreated = False
        m_strTaskParameters = ""
        m_stoptaskifstillRunning = False
    End Sub
    ''' <summary>
    ''' Constructor hook; it only delegates to ResetToDefaults.
    ''' </summary>
    Private Sub InitProperties()
        ResetToDefaults()
    End Sub

    ''' <summary>
    ''' The fields are public and nothing checks them, so callers can change them freely after
    ''' construction.
    ''' </summary>
    Public Sub New()
        InitProperties()
    End Sub
End Class
