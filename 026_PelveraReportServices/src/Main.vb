Imports System.Windows.Forms

''' <summary>
''' Interactive counterpart of ScheduleExporter: the constructor asks the user for the format and
''' file of the report, then each ExportReportsInteractivewith* call appends one query's rows (or
''' the caller's DataTable) and EndCustomExportprocess finishes. When the user cancels, or picks
''' the SQL format (IsSQLFormatSelected, exported by the caller), no writer is made and the other
''' calls do nothing.
''' </summary>
Public Class Main
    Private strMethodName As String = "Pelvera.ReportServices - Main"
    Dim objScheduleExporter As ScheduleExporter = Nothing
    ''' <summary>
    ''' True when the user picked the SQL format in the export dialog.
    ''' </summary>
    Public Property IsSQLFormatSelected As Boolean
    ''' <summary>
    ''' Grouping for workbooks, taken by every export call besides its own flag.
    ''' </summary>
    Public Property IncludeGrouping As Boolean

    ''' <summary>
    ''' strReportFormat ("HTML", "CSV", "XLS", "XLSX" or "SQL") is the format first offered; on
    ''' return it holds the one chosen, or "" when the dialog was cancelled. HideSQLFormat leaves
    ''' the SQL format out of the dialog.
    ''' </summary>
    Public Sub New(ByVal strapplicationName As String, ByVal strApplicationShortName As String, ByVal strapplicationVersion As String, ByVal strapplicationDirectoryPath As String, ByVal strerrorLogFilePath As String, ByVal isEvalVersion As Boolean,
                   ByVal strReportName As String, ByVal strReportGeneratedDate As String, ByRef objCustomformat As Object,
                   Optional ByVal ReportHeaders As Dictionary(Of String, String) = Nothing, Optional ByVal MaxiEvalRecordCount As Long = 10, Optional ByRef strReportFormat As String = "HTML", Optional ByVal HideSQLFormat As Boolean = False, Optional ByVal ColumnCount As Integer = 0, Optional ByVal strLicenseType As String = "", Optional ByVal IsGroupingNeeded As Boolean = False)
        Dim lstFormats As New List(Of String)(New String() {"HTML", "CSV", "XLSX"})
        Dim dlgExport As New SaveFileDialog
        Try
            ErrLogFilePath = strerrorLogFilePath
            Me.IncludeGrouping = IsGroupingNeeded
            dlgExport.Filter = "HTML Files (*.HTML)|*.HTML|CSV Files (*.CSV)|*.CSV|Excel Workbook (*.XLSX)|*.XLSX"
            If Not HideSQLFormat Then
                lstFormats.Add("SQL")
                dlgExport.Filter &= "|SQL Server Database|*.*"
            End If
            ' "XLS" is offered as the workbook entry, as ScheduleExporter writes XLS as XLSX.
            dlgExport.FilterIndex = Math.Max(lstFormats.IndexOf(If(UCase(strReportFormat) = "XLS", "XLSX", UCase(strReportFormat))), 0) + 1
            dlgExport.InitialDirectory = strapplicationDirectoryPath
            dlgExport.FileName = strReportName
            dlgExport.OverwritePrompt = True
            If dlgExport.ShowDialog() <> DialogResult.OK Then
                strReportFormat = ""
                Exit Sub
            End If
            strReportFormat = lstFormats(dlgExport.FilterIndex - 1)
            If strReportFormat = "SQL" Then
                IsSQLFormatSelected = True
                Exit Sub
            End If
            ' The file lands where the user chose: its folder and name stand for the directory and
            ' report name that ScheduleExporter combines with the format.
            objScheduleExporter = New ScheduleExporter(strapplicationName, strApplicationShortName, strapplicationVersion, IO.Path.GetDirectoryName(dlgExport.FileName), strerrorLogFilePath, isEvalVersion,
                                                       IO.Path.GetFileNameWithoutExtension(dlgExport.FileName), strReportGeneratedDate, strReportFormat, objCustomformat, ReportHeaders, MaxiEvalRecordCount, ColumnCount, strLicenseType)
        Catch ex As Exception
            WriteToLog(Err.Number.ToString(), ex.Message, strMethodName, "New")
        Finally
            dlgExport.Dispose()
        End Try
    End Sub

    'MDB
    Public Sub ExportReportsInteractivewithMDB(ByVal CustomformatObject As Object, ByVal MDBFilename As String, ByVal StrQuery As String,
                                       Optional IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ColumnName As String = "", Optional ByVal grdData As DataTable = Nothing, Optional ByVal IncludeGrouping As Boolean = False)
        If objScheduleExporter Is Nothing Then Exit Sub
        If grdData IsNot Nothing Then
            AppendDataTable(CustomformatObject, grdData)
        Else
            objScheduleExporter.ScheduleReportExportMDB(CustomformatObject, MDBFilename, StrQuery, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName, IncludeGrouping Or Me.IncludeGrouping)
        End If
    End Sub

    'SQL
    Public Sub ExportReportsInteractivewithSQL(ByVal CustomformatObject As Object, ByVal SQLQuery As String, ByVal DatabaseName As String, ByVal SqlServername As String, ByVal AuthenticationMode As AuthenticationMode, ByVal UserName As String, ByVal Password As String,
                                       Optional IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ColumnName As String = "", Optional ByVal grdData As DataTable = Nothing, Optional ByVal IncludeGrouping As Boolean = False)
        If objScheduleExporter Is Nothing Then Exit Sub
        If grdData IsNot Nothing Then
            AppendDataTable(CustomformatObject, grdData)
        Else
            objScheduleExporter.ScheduleReportExportSQL(CustomformatObject, SQLQuery, DatabaseName, SqlServername, AuthenticationMode, UserName, Password, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName, IncludeGrouping Or Me.IncludeGrouping)
        End If
    End Sub

    'SQLite
    Public Sub ExportReportsInteractivewithSQLite(ByVal CustomformatObject As Object, ByVal ApplicationDBFilename As String, ByVal StrQuery As String,
                                       Optional IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ColumnName As String = "", Optional ByVal grdData As DataTable = Nothing, Optional ByVal IncludeGrouping As Boolean = False)
        If objScheduleExporter Is Nothing Then Exit Sub
        If grdData IsNot Nothing Then
            AppendDataTable(CustomformatObject, grdData)
        Else
            objScheduleExporter.ScheduleReportExportSQLite(CustomformatObject, ApplicationDBFilename, StrQuery, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName, IncludeGrouping Or Me.IncludeGrouping)
        End If
    End Sub

    ''' <summary>
    ''' Writes the rows the caller already holds; the writer applies the evaluation row cap.
    ''' </summary>
    Private Sub AppendDataTable(ByVal CustomformatObject As Object, ByVal grdData As DataTable)
        Try
            CustomformatObject.AppendDataFromDatatable(grdData)
        Catch ex As Exception
            WriteToLog(Err.Number.ToString(), ex.Message, strMethodName, "AppendDataTable")
        End Try
    End Sub

    ''' <summary>
    ''' Call once after the last export call.
    ''' </summary>
    Public Sub EndCustomExportprocess(ByVal objCustomformat As Object, Optional Legends As String = "")
        If objScheduleExporter IsNot Nothing Then objScheduleExporter.EndCustomExportprocess(objCustomformat, Legends)
    End Sub
End Class
