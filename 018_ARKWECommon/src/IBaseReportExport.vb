Imports System.IO
''' <summary>
''' Callers go through StartReportProcessing, AddReportHeader, AppendRecordSet and then
''' EndReportProcessing. Each step returns False on failure instead of throwing.
''' </summary>
Public Interface IBaseReportExport
    Property DataAvailable As Boolean
    Property InputFileName As String
    ''' <summary>
    ''' Headers form the first content line, so add them before any recordset is appended.
    ''' </summary>
    Property ReportHeaders As Dictionary(Of String, String)
    Property IsReportInitialized As Boolean
    Property IsRecordSetAdded As Boolean
    Property ReportManager As Object
    Property ItemWriter As StreamWriter
    ''' <summary>
    ''' Retrieves the data to be exported and initializes the report object
    ''' </summary>
    ''' <returns>
    ''' <c>True</c> if successful; otherwise <c>False</c>
    ''' </returns>
    Function StartReportProcessing() As Boolean
    ''' <summary>
    ''' Assigns the report headers which form the first content line
    ''' </summary>
    ''' <param name="HeaderName">Name of the header.</param>
    ''' <param name="HeaderValue">The header value.</param>
    ''' <returns>
    ''' <c>True</c> if successful; otherwise <c>False</c>
    ''' </returns>
    Function AddReportHeader(ByVal HeaderName As String, ByVal HeaderValue As String) As Boolean
    ''' <summary>
    ''' Appends a the specified recordset as a set of rows in the report
    ''' </summary>
    ''' <param name="objRecordset">The object recordset.</param>
    ''' <returns>
    ''' <c>True</c> if successful; otherwise <c>False</c>
    ''' </returns>
    Function AppendRecordSet(ByVal objRecordset As Object) As Boolean
    ''' <summary>
    ''' Closes the report.
    ''' </summary>
    ''' <returns>
    ''' <c>True</c> if successful; otherwise <c>False</c>
    ''' </returns>
    Function EndReportProcessing() As Boolean
End Interface
