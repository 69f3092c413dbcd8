''' <summary>
''' Holds the report name, ExportAs, ExportFolder and Email strings for one entry. Each is exposed
''' through a read-write property over a private backing field. There is no validation, so values,
''' including Nothing, are stored exactly as given, and unset properties stay Nothing.
''' </summary>
Public Class SummaryItem
#Region "Declaration"
    Private _ReportName As String
    Private _ExportAs As String
    Private _ExportFolder As String
    Private _Email As String
#End Region
#Region "Properties"
    Public Property ReportName As String
        Get
            Return Me._ReportName
        End Get
        Set(ByVal value As String)
            Me._ReportName = value
        End Set
    End Property
    Public Property ExportAs As String
        Get
            Return Me._ExportAs
        End Get
        Set(ByVal value As String)
            Me._ExportAs = value
        End Set
    End Property
    Public Property ExportFolder As String
        Get
            Return Me._ExportFolder
        End Get
        Set(ByVal value As String)
            Me._ExportFolder = value
        End Set
    End Property
    Public Property Email As String
        Get
            Return Me._Email
        End Get
        Set(ByVal value As String)
            Me._Email = value
        End Set
    End Property
#End Region
End Class
