''' <summary>
''' Holds values in auto-implemented properties with no logic, among them a DataGridView, a parent
''' Form and two lists of query strings. Both lists start empty rather than Nothing,
''' IsSQLExportSupported starts False, and every other property starts at its type's default.
''' </summary>
Public Class ExportSettingsInfo

    Public Property EvalRecordInfo() As Integer
    Public Property ReportName() As String
    Public Property ApplicationDirectoryPath() As String
    Public Property IsEval() As Boolean
    Public Property MaxEvalRecordCount() As Integer
    Public Property ExportFormat() As String
    Public Property Grd() As System.Windows.Forms.DataGridView
    Public Property ReportGenerateDate() As String
    Public Property DomainName() As String
    Public Property ServerName() As String
    Public Property ParentForm() As System.Windows.Forms.Form
    Public Property XLSVersion As String
    Public Property SQLQueryList As New List(Of String)
    Public Property SQLQueryListExpEmail As New List(Of String)
    Public Property IsSQLExportSupported As Boolean = False

End Class
