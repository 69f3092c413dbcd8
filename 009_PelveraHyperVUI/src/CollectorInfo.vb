' Holds one scheduled task's settings as public fields that callers read and write directly; the
' constructor runs ResetToDefaults through ClassInitialize, so a new instance and a reset one
' start with the same values.
#Region " Imports "

#End Region

#Region " CollectorInfo "

Public Class CollectorInfo

#Region " Variables "

    Public m_strTaskName As String

    ''' <summary>
    ''' The Object-typed fields, this one included, hold Nothing after a reset, so code that reads
    ''' them gets Nothing until a caller assigns a value.
    ''' </summary>
    Public m_varMonthsSel As Object

    Public m_strStartDate As Date

    Public m_blnEndDate As Boolean

    Public m_strEndDate As Date


    Public m_blnRepeat As Boolean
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

#End Region

#Region " Functions "

    Public Sub ResetToDefaults()

        m_strTaskName = ""
        m_varMonthsSel = Nothing
        ' Date.Now is read once for the start date and again for the end date, so the two may
        ' differ by a few ticks.
        m_strStartDate = Date.Now
        m_blnEndDate = False
        m_strEndDate = Date.Now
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

    End Sub

#End Region

#Region " Class Initialize "

    Private Sub ClassInitialize()
        ResetToDefaults()
    End Sub

    ''' <summary>
    ''' A new instance starts with the same defaults ResetToDefaults restores.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Defaults are set only in ResetToDefaults, so changing a default there also changes what
        ' a new instance starts with.
        ClassInitialize()
    End Sub

#End Region

End Class

#End Region
