''' <summary>
''' Members that Pelvera.ReportServices (026) uses on the export writers and settings of this
''' library: its ScheduleExporter fills ExportSettingsInfo and drives the writers late-bound, one
''' Append call per query reader. The HTML and Excel writers take a reader's rows through their
''' DataTable path, which applies the evaluation row cap; the highlight arguments are for the
''' CSV writer of 026 and are not used here.
''' </summary>
Partial Public Class ExportSettingsInfo
    Public Property ApplicationName As String
    Public Property ApplicationVersion As String
    Public Property ErrorLogFilePath As String
    Public Property CurrentDateTime As String
    Public Property ReportHeadervalues As Dictionary(Of String, String)
End Class

Partial Public Class CustomHTMLExport
    Public Property Productname As String
    Public Property ProductVersion As String

    Public Function AppendDatareaderforSQL(ByVal dataReader As IDataReader, ByVal Headers As List(Of String), ByVal ParamArray HighlightOptions() As Object) As Boolean
        Return AppendDataFromDataTable(ReaderToTable(dataReader))
    End Function
    Public Function AppendDatareaderforSQLite(ByVal dataReader As IDataReader, ByVal Headers As List(Of String), ByVal ParamArray HighlightOptions() As Object) As Boolean
        Return AppendDataFromDataTable(ReaderToTable(dataReader))
    End Function
    Public Function AppendDatareaderforMDB(ByVal dataReader As IDataReader, ByVal Headers As List(Of String), ByVal ParamArray HighlightOptions() As Object) As Boolean
        Return AppendDataFromDataTable(ReaderToTable(dataReader))
    End Function
    Public Function AppendDatareaderforCompareACLUsingSQL(ByVal dataReader As IDataReader, ByVal Headers As List(Of String), ByVal ParamArray HighlightOptions() As Object) As Boolean
        Return AppendDataFromDataTable(ReaderToTable(dataReader))
    End Function
    Public Function AppendDatareaderforCompareACLUsingMDB(ByVal dataReader As IDataReader, ByVal Headers As List(Of String), ByVal ParamArray HighlightOptions() As Object) As Boolean
        Return AppendDataFromDataTable(ReaderToTable(dataReader))
    End Function
    ''' <summary>
    ''' The legends are not written to the HTML page.
    ''' </summary>
    Public Function EndReportProcessing(ByVal legends As String) As Boolean
        Return EndReportProcessing()
    End Function
End Class

Partial Public Class CustomExcelExport
    Public Property ReportName As String
    Public Property Productname As String
    Public Property ProductVersion As String

    Public Function AppendDatareaderforSQL(ByVal dataReader As IDataReader, ByVal Headers As List(Of String), ByVal ParamArray HighlightOptions() As Object) As Boolean
        Return AppendDataFromDataTable(ReaderToTable(dataReader))
    End Function
    Public Function AppendDatareaderforSQLite(ByVal dataReader As IDataReader, ByVal Headers As List(Of String), ByVal ParamArray HighlightOptions() As Object) As Boolean
        Return AppendDataFromDataTable(ReaderToTable(dataReader))
    End Function
    Public Function AppendDatareaderforMDB(ByVal dataReader As IDataReader, ByVal Headers As List(Of String), ByVal ParamArray HighlightOptions() As Object) As Boolean
        Return AppendDataFromDataTable(ReaderToTable(dataReader))
    End Function
    Public Function AppendDatareaderforCompareACLUsingSQL(ByVal dataReader As IDataReader, ByVal Headers As List(Of String), ByVal ParamArray HighlightOptions() As Object) As Boolean
        Return AppendDataFromDataTable(ReaderToTable(dataReader))
    End Function
    Public Function AppendDatareaderforCompareACLUsingMDB(ByVal dataReader As IDataReader, ByVal Headers As List(Of String), ByVal ParamArray HighlightOptions() As Object) As Boolean
        Return AppendDataFromDataTable(ReaderToTable(dataReader))
    End Function
    ''' <summary>
    ''' The legends are not written to the workbook.
    ''' </summary>
    Public Function EndReportProcessing(ByVal legends As String) As Boolean
        Return EndReportProcessing()
    End Function
End Class

Friend Module ReportReaderTable
    ''' <summary>
    ''' Reads the rest of a query reader into a table whose columns are the reader's, in order.
    ''' </summary>
    Friend Function ReaderToTable(ByVal dataReader As IDataReader) As DataTable
        Dim objTable As New DataTable
        objTable.Load(dataReader)
        Return objTable
    End Function
End Module
