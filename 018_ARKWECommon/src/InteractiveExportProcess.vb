' Exports the rows of a grid view to an HTML, CSV, Excel or SQL target chosen by the export
' settings, and shows a progress window while it runs. ExportFromGridView starts an updater
' process named "Export". The updater's ProcessStart handler sets up the progress display and then
' calls ProcessGridViewContents. For the file formats, that method builds the exporter with
' headers and an output path, appends the grid data, then ends the report, in that order.
' objExportSettingsInfo must be set before ExportFromGridView is called, since both methods read
' it; failures are logged and not raised.
Imports Pelvera.Windows.Application.UI
Imports VssLic
Imports System.IO
Imports System.Windows.Forms

Public Class InteractiveExportProcess
    ''' <summary>
    ''' Each of these three exporter fields is replaced with a new instance at the start of its
    ''' branch, so nothing from an earlier export carries into the next one.
    ''' </summary>
    Dim objcustomCSV As New CustomCSVExport
    Dim objCustomHTML As New CustomHTMLExport
    Dim objcustomXLS As New CustomExcelExport
    Public Property objExportSettingsInfo As ExportSettingsInfo
   
    ''' <summary>
    ''' Declared WithEvents so that objupdater_ProcessStart receives this updater's ProcessStart
    ''' event.
    ''' </summary>
    Private WithEvents objupdater As New ProcessStatusUpdater(False, ProcessStartThreadUsage.baseThread)
    Private Const mc_ModuleFileName As String = "InteractiveExportProcess"

    Public Sub ExportFromGridView()
        Try
            ' The process name "Export" must match the Case in objupdater_ProcessStart, or no
            ' export work runs.
            objupdater.StartProcess(objExportSettingsInfo.ParentForm, "Export", Nothing)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mc_ModuleFileName, "ExportFromGridView")
        End Try
    End Sub

    Public Sub ProcessGridViewContents()
        Try
            ' The status message is shown for every format, including a format string that matches
            ' no branch below.
            objupdater.OnProcessStatusUpdate("Processing Data. Please wait...")

            ' Format strings are compared exactly and case-sensitively, so "csv" or "Xls" takes no
            ' branch and produces no output.
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                objCustomHTML = New CustomHTMLExport()
                With objCustomHTML
                    .ReportHeaders.Add("Report Name:", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then
                        .ReportHeaders.Add("Generated on:", objExportSettingsInfo.ReportGenerateDate)

                    End If
                    ' When both are filled, only the domain becomes a header: DomainName "CORP"
                    ' with ServerName "SRV1" adds just "Domain "/"CORP". In VB a Nothing
                    ' DomainName equals "", so it falls through to the server header.
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.DomainName) Or Not String.IsNullOrEmpty(objExportSettingsInfo.ServerName) Then
                        If objExportSettingsInfo.DomainName <> "" Then
                            .ReportHeaders.Add("Domain ", objExportSettingsInfo.DomainName)
                        Else
                            .ReportHeaders.Add("Server ", objExportSettingsInfo.ServerName)
                        End If
                    End If


                    .ReportName = objExportSettingsInfo.ReportName
                    ' The extension is the format string itself, so ReportName "Users" gives
                    ' <ApplicationDirectoryPath>\Users.HTML.
                    .InputFileName = Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & "." & objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
               
                objcustomCSV = New CustomCSVExport()
                With objcustomCSV
                    .ReportHeaders.Add("Report Name:", objExportSettingsInfo.ReportName)

                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then
                        .ReportHeaders.Add("Generated on:", objExportSettingsInfo.ReportGenerateDate)

                    End If
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.DomainName) Or Not String.IsNullOrEmpty(objExportSettingsInfo.ServerName) Then
                        If objExportSettingsInfo.DomainName <> "" Then
                            .ReportHeaders.Add("Domain ", objExportSettingsInfo.DomainName)
                        Else
                            .ReportHeaders.Add("Server ", objExportSettingsInfo.ServerName)
                        End If
                    End If
                    .ReportName = objExportSettingsInfo.ReportName
                    .InputFileName = Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & "." & objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Then
                objcustomXLS = New CustomExcelExport()
                With objcustomXLS
               
                    .ReportHeaders.Add("Report Name:", objExportSettingsInfo.ReportName)
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) Then
                        .ReportHeaders.Add("Generated on:", objExportSettingsInfo.ReportGenerateDate)

                    End If
                    If Not String.IsNullOrEmpty(objExportSettingsInfo.DomainName) Or Not String.IsNullOrEmpty(objExportSettingsInfo.ServerName) Then
                        If objExportSettingsInfo.DomainName <> "" Then
                            .ReportHeaders.Add("Domain ", objExportSettingsInfo.DomainName)
                        Else
                            .ReportHeaders.Add("Server ", objExportSettingsInfo.ServerName)
                        End If
                    End If

                    ' The Excel file always gets the ".XLSX" extension, whatever the ExportFormat
                    ' text is.
                    .InputFileName = Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & ".XLSX")
                    .IsEval = objExportSettingsInfo.IsEval
                    .XLSVersion = objExportSettingsInfo.XLSVersion

                    .StartReportProcessing()
               
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "SQL" Then
                ' An SQLExportInfo instance that already exists is reused; a new one is created
                ' only when none exists yet.
                If objSQLExportInfo Is Nothing Then
                    objSQLExportInfo = New SQLExportInfo
                End If
            End If

            ' This second dispatch depends on the exporter that the first chain set up and started
            ' for the same format.
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                objCustomHTML.AppendDataFromGridView(objExportSettingsInfo.Grd)
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                objcustomCSV.AppendDataFromGridView(objExportSettingsInfo.Grd)
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Then
                objcustomXLS.AppendDataFromGridView(objExportSettingsInfo.Grd)
            ElseIf objExportSettingsInfo.ExportFormat = "SQL" Then

                If objExportSettingsInfo.SQLQueryList.Count > 0 Then
                    If GB_FullVersion Then
                        ' The loop body runs once and passes the whole SQLQueryList in a single
                        ' call, then exits; the loop variable itself is never used.
                        For Each sQuery As String In objExportSettingsInfo.SQLQueryList
                            objSQLExportInfo.ExportTOSQLInInteractiveMode(objExportSettingsInfo.ReportName, objExportSettingsInfo.SQLQueryList, Date.Now.ToString, "", Nothing)
                            Exit For
                        Next
                    Else
                        ' Without GB_FullVersion, or when the query list is empty, the grid's own
                        ' contents are exported to SQL instead of the queries.
                        objSQLExportInfo.ExportDataGridContentsToSQL(objExportSettingsInfo.Grd, objExportSettingsInfo.ReportName, Date.Now.ToString, "", Nothing)
                    End If
                Else
                    objSQLExportInfo.ExportDataGridContentsToSQL(objExportSettingsInfo.Grd, objExportSettingsInfo.ReportName, Date.Now.ToString, "", Nothing)
                End If

            End If


            ' SQL has no closing step; only the three file exporters are finished here.
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                objCustomHTML.EndReportProcessing()
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                objcustomCSV.EndReportProcessing()
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Then
                objcustomXLS.EndReportProcessing()

            End If
        Catch ex As Exception
            ' The details come from VB's Err object, which holds the exception caught above.
            WriteToLog(Err.Number, Err.Description, mc_ModuleFileName, "ProcessGridViewContents")
        End Try
    End Sub

    Private Sub objupdater_ProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles objupdater.ProcessStart
        ' The display is set to marquee mode and cannot be cancelled, so the export runs to
        ' completion once it starts.
        objupdater.MarqueeStyle = True
        objupdater.CanCancel = False
        objupdater.UpdaterUI.ShowInTaskbar = False
        Dim pName As String = e.ProcessName
        Select Case pName
            Case "Export"
                ' The export runs inside this event handler, so the handler returns only after
                ' ProcessGridViewContents has finished.
                ProcessGridViewContents()
        End Select
    End Sub
End Class
