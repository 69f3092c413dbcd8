' Holds one report's output settings: export format and path, printing, e-mail delivery and
' zipping, criteria and names, and a dirty flag. The constructor calls InitializeClass, which
' calls Initialize to apply the defaults: HTML export to the path from
' ARKWECommon.mGlob.CurrentPath with exporting on, printing and e-mail off, and most strings set
' to vbNullString. Apart from Initialize, the members only store and return values; nothing here
' validates, saves or sends.
Namespace ReportSelection
Friend Class ReportExportSettings
    ' to indicate if anything in the report setting has been changed, and the report need to be saved 
    Private m_blnIsDirty As Boolean
    Private m_strExportFormat As String
    Private m_strReportName As String
    ''' <summary>
    ''' The String.Empty initializer runs before the constructor body, but Initialize then sets this
    ''' field to vbNullString, so a new object's DisplayName is Nothing.
    ''' </summary>
    Private m_strDisplayName As String = String.Empty

    Public Property DisplayName() As String
        Get
            Return m_strDisplayName
        End Get
        Set(ByVal value As String)
            m_strDisplayName = value
        End Set
    End Property

    Private m_strExportPath As String
    Private m_strCriteriaDesc As String
    Private m_strReportTitle As String
    Private m_strFileName As String
    Private m_strTaskName As String
    Private m_blnExportReport As Boolean
    Private m_blnPrintReport As Boolean
    Private m_strPrinterName As String
    Private m_blnIsStandardReport As Boolean
    ''' <summary>
    ''' Declared as Object although the property exposes a String; the setter stores the string and
    ''' the getter converts it back with CStr.
    ''' </summary>
    Private m_strApplyExportSettingsTo As Object
    Private m_strCustomGroupsList As String
    Private m_strCriteria1 As String
    Private m_strCriteria2 As String
    Private m_strReportID As String
    ''' <summary>
    ''' One As clause covers the whole list, so all four fields are Strings.
    ''' </summary>
    Private m_strMailSubject, m_strMailBody, m_strFromAddress, m_strSentToAddress As String
    Private m_blnIsZip As Boolean
    Private m_blnIsEmailReport As Boolean
    Private m_strMailServerSMTP As String
    Private m_strEmailFormat As String

    ''' <summary>
    ''' These start as String.Empty, and unlike the other settings, Initialize does not reset them.
    ''' </summary>
    Public Property ValidationSMTPServer() As String = String.Empty

    Public Property ValidationFromAddress() As String = String.Empty

    Public Property ValidationToAddress() As String = String.Empty

    Public Property ValidationSubject() As String = String.Empty

    Public Property ValidationBodyMessage() As String = String.Empty

    Public Property MailSubject() As String
        Get
            Return m_strMailSubject
        End Get
        Set(ByVal Value As String)
            m_strMailSubject = Value
        End Set
    End Property

    Public Property MailBody() As String
        Get
            Return m_strMailBody
        End Get
        Set(ByVal Value As String)
            m_strMailBody = Value
        End Set
    End Property

    Public Property ISZIP() As Boolean
        Get
            Return m_blnIsZip
        End Get
        Set(ByVal Value As Boolean)
            m_blnIsZip = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialize sets this and ISZIP to False, so e-mail delivery and zipping are off unless a
    ''' caller turns them on.
    ''' </summary>
    Public Property EmailReport() As Boolean
        Get
            Return m_blnIsEmailReport
        End Get
        Set(ByVal Value As Boolean)
            m_blnIsEmailReport = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialize resets this through the property rather than the field; the setter only stores,
    ''' so the effect is the same.
    ''' </summary>
    Public Property SentAddress() As String
        Get
            Return m_strSentToAddress
        End Get
        Set(ByVal Value As String)
            m_strSentToAddress = Value
        End Set
    End Property

    Public Property FromAddress() As String
        Get
            Return m_strFromAddress
        End Get
        Set(ByVal Value As String)
            m_strFromAddress = Value
        End Set
    End Property

    Public Property SMTPServer() As String
        Get
            Return m_strMailServerSMTP
        End Get
        Set(ByVal Value As String)
            m_strMailServerSMTP = Value
        End Set
    End Property
    Public Property EmailFormat() As String
        Get
            Return m_strEmailFormat
        End Get
        Set(ByVal Value As String)
            m_strEmailFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialize sets the ID to Nothing, which for a String is the same value vbNullString gives
    ''' the other fields.
    ''' </summary>
    Public Property ReportID() As String

        Get
            Return m_strReportID
        End Get
        Set(ByVal value As String)
            m_strReportID = value
        End Set
    End Property

    Public Property ApplyExportSettingsTo() As String

        Get
            Return CStr(m_strApplyExportSettingsTo)
        End Get
        Set(ByVal Value As String)
            m_strApplyExportSettingsTo = Value
        End Set
    End Property

    Public Property CustomGroupsList() As String

        Get
            Return m_strCustomGroupsList
        End Get
        Set(ByVal Value As String)
            m_strCustomGroupsList = Value
        End Set
    End Property

    Public Property Criteria1() As String

        Get
            Return m_strCriteria1
        End Get
        Set(ByVal Value As String)
            m_strCriteria1 = Value
        End Set
    End Property

    Public Property Criteria2() As String

        Get
            Return m_strCriteria2
        End Get
        Set(ByVal Value As String)
            m_strCriteria2 = Value
        End Set
    End Property

    ''' <summary>
    ''' No setter in this class marks the object dirty, so code that changes settings must set
    ''' IsDirty itself; Initialize clears it.
    ''' </summary>
    Public Property IsDirty() As Boolean
        Get
            IsDirty = m_blnIsDirty
        End Get
        Set(ByVal Value As Boolean)
            m_blnIsDirty = Value
        End Set
    End Property
    Public Property IsStandardReport() As Boolean
        Get
            IsStandardReport = m_blnIsStandardReport
        End Get
        Set(ByVal Value As Boolean)
            m_blnIsStandardReport = Value
        End Set
    End Property
    Public Property TaskName() As String
        Get
            TaskName = m_strTaskName
        End Get
        Set(ByVal Value As String)
            m_strTaskName = Value
        End Set
    End Property

    Public Property FileName() As String
        Get
            FileName = m_strFileName
        End Get
        Set(ByVal Value As String)
            m_strFileName = Value
        End Set
    End Property
    Public Property ReportTitle() As String
        Get
            ReportTitle = m_strReportTitle
        End Get
        Set(ByVal Value As String)
            m_strReportTitle = Value
        End Set
    End Property
    Public Property CriteriaDesc() As String
        Get
            CriteriaDesc = m_strCriteriaDesc
        End Get
        Set(ByVal Value As String)
            m_strCriteriaDesc = Value
        End Set
    End Property
    Public Property ReportName() As String
        Get
            ReportName = m_strReportName
        End Get
        Set(ByVal Value As String)
            m_strReportName = Value
        End Set
    End Property
    Public Property ExportPath() As String
        Get
            ExportPath = m_strExportPath
        End Get
        Set(ByVal Value As String)
            m_strExportPath = Value
        End Set
    End Property
    ''' <summary>
    ''' Initialize sets this to True and PrintReport to False, so a fresh settings object exports
    ''' but does not print.
    ''' </summary>
    Public Property ExportReport() As Boolean
        Get
            ExportReport = m_blnExportReport
        End Get
        Set(ByVal Value As Boolean)
            m_blnExportReport = Value
        End Set
    End Property
    Public Property PrintReport() As Boolean
        Get
            PrintReport = m_blnPrintReport
        End Get
        Set(ByVal Value As Boolean)
            m_blnPrintReport = Value
        End Set
    End Property
    Public Property PrinterName() As String
        Get
            PrinterName = m_strPrinterName
        End Get
        Set(ByVal Value As String)
            m_strPrinterName = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to "HTML"; any string is stored as given, with no check against a list of formats.
    ''' </summary>
    Public Property ExportFormat() As String
        Get
            ExportFormat = m_strExportFormat
        End Get
        Set(ByVal Value As String)
            m_strExportFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Public, so an existing object can be reset to the defaults; each call repeats the
    ''' export-path lookup and leaves the Validation properties untouched.
    ''' </summary>
    Public Sub Initialize()
        m_blnIsDirty = False
        m_strExportFormat = "HTML"
        m_blnPrintReport = False
        ' The default path is whatever the shared ARKWECommon.mGlob.CurrentPath returns when
        ' Initialize runs.
        m_strExportPath = ARKWECommon.mGlob.CurrentPath("Export", True)
        m_blnExportReport = True '' bydefualt is export report 
        ' vbNullString is a null String reference: VB's = "" comparison and Len treat it as empty,
        ' but String instance members called on these fields throw NullReferenceException.
        m_strCriteriaDesc = vbNullString
        m_blnIsStandardReport = False
        m_strReportTitle = vbNullString
        m_strTaskName = vbNullString
        m_strFileName = vbNullString
        m_strReportName = vbNullString
        m_strApplyExportSettingsTo = vbNullString
        m_strCriteria1 = vbNullString
        m_strCriteria2 = vbNullString
        m_strCustomGroupsList = vbNullString
        m_strPrinterName = vbNullString
        ' Mail setting Info
        m_strMailSubject = vbNullString
        m_strMailBody = vbNullString
        m_blnIsZip = False
        m_blnIsEmailReport = False
        m_strMailServerSMTP = vbNullString
        SentAddress = vbNullString
        m_strEmailFormat = vbNullString
        m_strReportID = Nothing
        m_strFromAddress = vbNullString
        m_strDisplayName = vbNullString
    End Sub

    ''' <summary>
    ''' Only forwards to Initialize, so a new object gets the same defaults that a later reset
    ''' applies.
    ''' </summary>
    Private Sub InitializeClass()
        Initialize()
    End Sub

    Public Sub New()
        InitializeClass()
    End Sub

End Class
End Namespace
