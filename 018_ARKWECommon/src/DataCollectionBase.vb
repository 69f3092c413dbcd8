''' <summary>
''' Holds the settings shared by one data collection run: the application path, user name and
''' password, domain, resource, tab, host and VM names, error log file, report ID and database, a
''' scan option, a window handle, two Boolean status flags and a time stamp. It has no logic, and
''' only mstrVMName is a plain field.
''' </summary>
Public Class DataCollectionBase

    Private Const cstrReportName As String = "HardwareInfo"
    Public Property mstrAppPath As String
    Public Property mstrUserName As String
    Public Property mstrPassword As String
    Public Property mstrDomainName As String
    Public Property mstrResourceName As String
    Public Property mstrTabName As String
    Public Property mstrHostName As String
    Public mstrVMName As String
    Public Property mstrErrorLogFile As String
    Public Property mstrReportID As String
    Public Property mstrReportDBName As String
    Public Property miScanOption As Short
    Public Property mClientWndHandle As Integer
    Public Property mblnReportCollectionCanceled As Boolean
    Public Property mblnReportCollectionComplete As Boolean
    Public Property TimeStamp As String

End Class
