''' <summary>
''' The report on show, as the report windows leave it after a fill: the export, e-mail and
''' customise buttons of every job panel act on it.
''' </summary>
Partial Public Class JobPanel
    Public Shared RDomainName As String = ""
    Public Shared RHostName As String = ""
    Public Shared RReportName As String = ""
    Public Shared RDBName As String = ""
    Public Shared ReportViewerQuery As String = ""
    Public Shared RGeneratedDate As String = ""
    Public Shared IsCustomized As Boolean
    Public Shared IsFiltered As Boolean
End Class
