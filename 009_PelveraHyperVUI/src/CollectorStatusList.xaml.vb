' Holds one report's name, export folder and host name as plain string properties. The setters do
' no checks and raise no change events, so anything that reads these values only sees what was set
' before it read them.
Imports System.Windows.Media.Animation

Imports Pelvera.Hyper_V.Management
Imports Pelvera.Windows.Application.UI


Public Class CollectorSummaryItem
#Region "Declarations"
    Private _reportName As String
    Private _reportDetails As String
    Private _exportFolder As String
    Private _reportStatus As String
    Private _hostName As String
#End Region
    Public Property ReportName() As String
        Get
            Return _reportName
        End Get
        Set(ByVal value As String)
            _reportName = value
        End Set
    End Property

    ''' <summary>
    ''' The value is stored exactly as given, so a null or empty folder path passes through
    ''' unchanged to whoever reads it.
    ''' </summary>
    Public Property ExportFolder() As String
        Get
            Return _exportFolder
        End Get
        Set(ByVal value As String)
            _exportFolder = value
        End Set
    End Property

    Public Property HostName() As String
        Get
            Return _hostName
        End Get
        Set(ByVal value As String)
            _hostName = value
        End Set
    End Property
End Class
