' Shows performance report rows for a selected host or VM in a list view, saves the active chart
' as an image, and passes report settings to a PerformanceReports object. The report name comes
' from the header of the tab selected in mGloblive.PReportTab and the interval from
' mGloblive.PReportType. QueryForSelectedReport joins two lookup results into a table name and
' adds a host or VM filter, and LoadReportView runs that query against the back end chosen by
' ADConnectionManager.BackEndDatabase. LoadReportView keeps the query and database name in
' strViewQuery and strDBName, which export and email reuse, so a report must be loaded before
' either of those is used. After each load, the tool bar buttons and the empty panel follow the
' row count of lstDisplay.
Imports System.Windows
Imports System.Windows.Input
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
Imports CustomControls
Imports Hyper_V_Suite_Common

Public Class PerformanceJobPanel
    ''' <summary>
    ''' One instance lives as long as the panel; both the Generate button and the Chart tab copy the
    ''' same six mGloblive values into it.
    ''' </summary>
    Dim objPerformanceReports As New PerformanceReports
    ''' <summary>
    ''' Last query built by LoadReportView; it stays Nothing until the first load, and export and
    ''' email pass it on as is.
    ''' </summary>
    Dim strViewQuery As String
    ''' <summary>
    ''' Database name that goes with strViewQuery; the two are always set together in
    ''' LoadReportView.
    ''' </summary>
    Dim strDBName As String

    '******************************************************************
    '         Function PerformanceJobPanel
    '******************************************************************
    Public Sub New()
        InitializeComponent()
    End Sub

    '******************************************************************
    '         Function GetActiveReportChart
    'Return the chart control based on the selected chart style
    '******************************************************************
    Private Function GetActiveReportChart() As Chart
        ' Stays unassigned, so if the selected caption matches none of the five cases below, the
        ' caller receives Nothing.
        Dim ReportChart As Chart

        ' SelectedItem.content is late bound, so the combo items must expose a Content property
        ' whose text exactly matches one of these captions.
        Select Case cboChartStyle.SelectedItem.content
            Case "Pie Chart"
                Return ReportPieChart
            Case "Column Chart"
                Return ReportColumnChart
            Case "Area Chart"
                Return ReportAreaChart
            Case "Bar Chart"
                Return ReportBarChart
            Case "Line Chart"
                Return ReportLineChart
        End Select

        Return ReportChart
    End Function

    '******************************************************************
    '         Sub btnSave_Click
    'Saves the entire report as image
    '******************************************************************
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The chart is picked before the dialog opens, so the saved image uses the style selected
        ' when Save was clicked.
        Dim ReportChart As Chart = GetActiveReportChart()
        Dim saveFileDlg As SaveFileDialog = New SaveFileDialog()
        Dim bSaveSuccess As Nullable(Of Boolean)
        Try
            With saveFileDlg
                .CheckFileExists = False
                ' Seven filter entries; FilterIndex is 1-based, so the value 2 set below
                ' preselects the Bitmap entry rather than the combined image entry.
                .Filter = "Image Files (*.BMP;*.JPG;*.GIF)|*.BMP;*.JPG;*.GIF|Bitmap Image Files (*.BMP)|*.BMP|JPEG Image Files (*.JPG)|*.JPG|GIF Image Files (*.GIF)|*.GIF|TIFF Image Files (*.TIF;*.TIFF)|*.TIF;*.TIFF|PNG Image Files (*.PNG)|*.PNG|All Files (*.*)|*.*"
                ' The suggested file name is the current interval text, for example "By Daily".
                .FileName = mGloblive.PReportType
                .FilterIndex = 2
                Dim dF = .FileName.ToString()
                .OverwritePrompt = True
                ' The dialog opens in the folder returned by CurrentPath("").
                .InitialDirectory = Hyper_V_Suite_Common.mGlob.CurrentPath("")
            End With
            ' ShowDialog returns a Nullable(Of Boolean); GetValueOrDefault turns Nothing into
            ' False, so only an explicit confirmation leads to rendering.
            bSaveSuccess = saveFileDlg.ShowDialog()

            If bSaveSuccess.GetValueOrDefault = True Then
                ' Pixel size is the chart's laid-out size converted with CInt at 96 DPI, so one
                ' device-independent unit becomes one pixel; CInt rounds to even, so a 600.4 by
                ' 400.6 chart gives a 600 by 401 bitmap.
                Dim renderBitmap As RenderTargetBitmap = _
                    New RenderTargetBitmap( _
                        CInt(ReportChart.ActualWidth), _
                        CInt(ReportChart.ActualHeight), _
                        96, _
                        96, _
                        System.Windows.Media.PixelFormats.Pbgra32)

                ' Render draws the chart's visual tree as it is laid out at this moment.
                renderBitmap.Render(ReportChart)
                ' FileMode.Create truncates an existing file; the user has already confirmed
                ' overwriting through OverwritePrompt.
                Using stream As FileStream = New FileStream(saveFileDlg.FileName, FileMode.Create)
                    ' PNG is the default encoder, used for .PNG and for any extension not matched
                    ' below, so "report.xyz" is written as PNG data.
                    Dim pngEncoder As BitmapEncoder = New PngBitmapEncoder()
                    ' Upper-casing the extension makes the match case-insensitive, so ".jpg" and
                    ' ".JPG" both pick the JPEG encoder.
                    Select Case Path.GetExtension(saveFileDlg.FileName).ToUpperInvariant()
                        Case ".BMP"
                            pngEncoder = New BmpBitmapEncoder()
                        Case ".JPG", ".JPEG"
                            pngEncoder = New JpegBitmapEncoder()
                        Case ".GIF"
                            pngEncoder = New GifBitmapEncoder()
                        Case ".TIF", ".TIFF"
                            pngEncoder = New TiffBitmapEncoder()
                    End Select
                    ' The whole image is written as a single frame.
                    pngEncoder.Frames.Add(BitmapFrame.Create(renderBitmap))
                    pngEncoder.Save(stream)
                End Using
            End If
        Catch ex As Exception
            ' Errors from the dialog, rendering or writing the file all end here and are logged
            ' with Err.Number and Err.Description.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "PerformanceJobPanel", "btnSave_Click")
        Finally
            ReportChart = Nothing
            saveFileDlg = Nothing
        End Try
    End Sub

    '******************************************************************
    '         Sub btnGenerate_Click
    'Passes the selected report settings to the performance reports
    '******************************************************************
    Private Sub btnGenerate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' This copy of the six global settings is repeated in the Chart tab branch of
            ' PerformanceJobReport_SelectionChanged, so any change to what is passed must be made
            ' in both places.
            objPerformanceReports.ReportTabControl = mGloblive.PReportTab
            objPerformanceReports.SelectedHost = mGloblive.PSelectedHost
            objPerformanceReports.SelectedVM = mGloblive.PSelectedVM
            objPerformanceReports.StartTime = mGloblive.PStartTime
            objPerformanceReports.EndTime = mGloblive.PEndTime
            objPerformanceReports.ReportType = mGloblive.PReportType
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "PerformanceJobPanel", "btnGenerate_Click")
        End Try
    End Sub

    '******************************************************************
    '         Sub SelectionChanged
    '******************************************************************
    Private Sub SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboChartStyle.SelectionChanged
    End Sub

    '******************************************************************
    '         Sub Hyperlink_Click
    'Load the report based on the selected tab for the selected host/Vm
    '******************************************************************
    Private Sub Hyperlink_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Fills the same list as LoadReportView. Unlike LoadReportView, it does not clear
        ' ItemsSource or columns, does not store strViewQuery or strDBName, and does not update
        ' the tool bar.
        Dim lstHost As New ListView
        Dim objGrid As New GridView
        Dim strSQLQuery As String = ""
        Dim strDatabaseName As String = ""
        Try
            ' The wait cursor is reset both after the fill and in the Catch block, so a failed
            ' load does not leave it stuck.
            Mouse.OverrideCursor = Cursors.Wait
            lstHost = lstDisplay
            objGrid = TryCast(lstHost.View, GridView)
            ' The trimmed tab header must exactly match one of the captions in
            ' GetTableNameForSelectedReport for a table name to be built.
            Dim strReportName = mGloblive.PReportTab.SelectedItem.Header.Trim.ToString
            strSQLQuery = QueryForSelectedReport(strReportName, mGloblive.PReportType, "", "")
            ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called whatever
            ' the back end; the Object result is converted to String on assignment.
            strDatabaseName = IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, mGlob.GObj_Monitor_DataHandler.DbName("PerformanceReports"), mGlob.GObj_DataHandler.SingleSQLDbName("PerformanceReports"))
            ' Back end 0 fills through FillDGridEx and every other value through FillDGridSQLEX,
            ' while QueryForSelectedReport builds a query only for 0 and 1.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.FillDGridEx(lstHost, objGrid, strSQLQuery, strDatabaseName, "", False, True, False)
            Else
                mGlob.FillDGridSQLEX(lstHost, objGrid, strSQLQuery, strDatabaseName, "", False, True, False)
            End If
            Mouse.OverrideCursor = Nothing
        Catch ex As Exception
            Mouse.OverrideCursor = Nothing
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "", "Hyperlink_Click")
        End Try

    End Sub

    '******************************************************************
    '     Sub btnMail_Click
    '******************************************************************
    Private Sub btnMail_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub
    '******************************************************************
    '         Sub btnprint_Click
    '******************************************************************
    Private Sub btnprint_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub
    '******************************************************************
    '     Sub btnExport_Click
    'Export the report into excel, html or PDF file
    '******************************************************************
    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Export relies on strDBName and strViewQuery left by the last LoadReportView; host,
        ' report name and timestamp are read fresh at click time.
        Dim ExportInfoEmailInfo As ARKWECommon.ExportSettingsInfo
        ExportInfoEmailInfo = New ARKWECommon.ExportSettingsInfo
        Dim hostname = mGloblive.PSelectedHost
        ExportInfoEmailInfo.HostName = hostname
        ExportInfoEmailInfo.ApplicationDirectoryPath = Hyper_V_Suite_Common.mGlob.CurrentPath("")
        ' The header is not trimmed here, unlike on the load path, so the report name passed on
        ' keeps any surrounding spaces.
        ExportInfoEmailInfo.ReportName = mGloblive.PReportTab.SelectedItem.Header.ToString
        ' DateTime.Now.ToString formats with the current culture, so the stored date text follows
        ' the user's regional settings.
        ExportInfoEmailInfo.ReportGenerateDate = DateTime.Now.ToString()
        mGlob.ExportReportUsingReportServicesForAnalyzer(ExportInfoEmailInfo, strDBName, strViewQuery, False, Nothing)
    End Sub

    '******************************************************************
    '         Sub btnAlert_Click
    '******************************************************************
    Private Sub btnAlert_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub
    '******************************************************************
    '     Sub btnHelp_Click
    '******************************************************************
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub
    '******************************************************************
    '         Sub btnEmail_Click
    ' mails the report as Excel,PDF,HTML
    '******************************************************************
    Private Sub btnEmail_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Email sends the same stored query and database as export, with the current tab header,
        ' selected host and timestamp.
        mGlob.EmailReportViewerDataEXUpdatedForAnalyzer(mGloblive.PReportTab.SelectedItem.Header.ToString, strViewQuery, strDBName, "", mGloblive.PSelectedHost, "", False, False, DateTime.Now.ToString(), Nothing, False, Nothing)
    End Sub
    '******************************************************************
    '         Function GetTableNameForSelectedReport
    'returns the Table name for the selected report
    '******************************************************************
    Public Function GetTableNameForSelectedReport(ByVal strReportName As String) As String

        ' Maps a tab caption to a table name prefix. A caption outside these eight reaches End
        ' Function and returns Nothing, which concatenates as an empty string.
        Select Case strReportName
            Case "Host Memory"
                Return "tblHostMemory"
            Case "Host Processor"
                Return "tblHostProcessor"
            Case "Host Network"
                Return "tblHostNetwork"
            Case "Host Storage"
                Return "tblHostStorage"
            Case "VM Memory"
                Return "tblVMMemory"
            Case "VM Processor"
                Return "tblVMProcessor"
            Case "VM Network"
                Return "tblVMNetwork"
            Case "VM Storage"
                Return "tblVMStorage"
        End Select
    End Function

    '******************************************************************
    '         Function GetFieldsForReport
    'Get the fields available for the selected report
    '******************************************************************
    Public Function GetFieldsForReport(ByVal strReportType As String) As String
        ' Maps an interval caption to a shorter field label; an unmatched caption returns Nothing.
        Select Case strReportType
            Case "Every Half Hourly"
                Return "Half Hourly"
            Case "By Hourly"
                Return "Hourly"
            Case "By Hour of day"
                Return "Hour Day"
            Case "By Daily"
                Return "Daily"
            Case "By Day of week"
                Return "WeekDay"
            Case "By Weekly"
                Return "Week"
            Case "By Monthly"
                Return "Month"
            Case "Do Not Summarize"
                Return "Summarize"
        End Select
    End Function
    '******************************************************************
    '         Function GetTableNameForReportType
    'returns the Table name based on the selected report interval type either
    'Hourly, Half Hourly etc
    '******************************************************************
    Public Function GetTableNameForReportType(ByVal strReportType As String) As String
        ' Gives the table suffix for an interval; combined with the prefix above, "Host Memory"
        ' with "By Daily" gives tblHostMemoryDaily.
        Select Case strReportType
            Case "Every Half Hourly"
                Return "HalfHourly"
            Case "By Hourly"
                Return "Hourly"
            Case "By Hour of day"
                Return "Hourofday"
            Case "By Daily"
                Return "Daily"
            Case "By Day of week"
                Return "DayofWeek"
            Case "By Weekly"
                Return "Weekly"
            Case "By Monthly"
                Return "Montly"
            Case "Do Not Summarize"
                Return "Summarize"
        End Select
    End Function
    '******************************************************************
    '         Function QueryForSelectedReport
    'Returns the Query for the selected report
    '******************************************************************
    Public Function QueryForSelectedReport(ByVal strReportName As String, ByVal strReportType As String, ByVal strInstance As String, ByVal strCounter As String) As String
        Dim strQuery As String = ""
        Dim strCountQuery As String = ""
        Dim strFilterQuery As String = ""
        Try
            ' The host flag is checked first, so if both flags are set only the host filter
            ' applies; if neither is set, no Where clause is added and every row in the table is
            ' returned.
            If Hyper_V_Suite_Common.mVariables.IS_RESOURCE_HOST = True Then
                strFilterQuery = " Where [Host Name]=" & _
                                 Hyper_V_Suite_Common.mGlob.Quotes(mGloblive.PSelectedHost)
            ElseIf Hyper_V_Suite_Common.mVariables.IS_RESOURCE_VM = True Then
                ' Filters by both host name and VM name, each passed through mGlob.Quotes.
                strFilterQuery = " Where [Host Name]=" & _
                                          Hyper_V_Suite_Common.mGlob.Quotes(mGloblive.PSelectedHost) & "AND [VM Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(mGloblive.PSelectedVM)
            End If
            ' Back end 0 uses the joined name directly; back end 1 puts the text from
            ' GetSQLTablesName in front. Any other value leaves strQuery as "".
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                Dim strTableName As String = GetTableNameForSelectedReport(strReportName) & GetTableNameForReportType(strReportType)
                strQuery = "SELECT * FROM  [" & strTableName & "]" & strFilterQuery
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                Dim strtblName = Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName
                ' For example, "VM Processor" with "By Hourly" gives the returned prefix followed
                ' by tblVMProcessorHourly.
                Dim strTableName As String = strtblName & GetTableNameForSelectedReport(strReportName) & GetTableNameForReportType(strReportType)
                strQuery = "SELECT * FROM [" & strTableName & "]" & strFilterQuery
            End If
        Catch ex As Exception
            ' After an exception, whatever strQuery held at that moment is returned, which is ""
            ' if it failed before the Select was built.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "", "QueryForSelectedReport")
        End Try

        Return strQuery
    End Function

    '******************************************************************
    '         Sub PerformanceJobReport_SelectionChanged
    'Loading the report based on the selected tab
    '******************************************************************
    Private Sub PerformanceJobReport_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            ' SelectionChanged bubbles up from nested selectors such as the list view and combo
            ' boxes; checking OriginalSource's name limits the handling to the tab control itself.
            If String.Equals(e.OriginalSource.Name.ToString(), "JobReportTabControl", StringComparison.InvariantCultureIgnoreCase) Then
                ' Nothing is loaded until mGloblive.blnJobExist is True.
                If mGloblive.blnJobExist = True Then
                    Dim strSelectedTab = JobReportTabControl.SelectedItem.Header.trim
                    ' The Chart tab only refreshes the report object's settings and exits,
                    ' skipping the grid reload and the tool bar update.
                    If strSelectedTab = "Chart" Then
                        objPerformanceReports.ReportTabControl = mGloblive.PReportTab
                        objPerformanceReports.SelectedHost = mGloblive.PSelectedHost
                        objPerformanceReports.SelectedVM = mGloblive.PSelectedVM
                        objPerformanceReports.StartTime = mGloblive.PStartTime
                        objPerformanceReports.EndTime = mGloblive.PEndTime
                        objPerformanceReports.ReportType = mGloblive.PReportType
                        Exit Sub
                    End If
                    ' Called here, this reflects the list's previous contents; LoadReportView
                    ' calls it again once the new rows are in place.
                    ValidateToolBarControl()
                    LoadReportView()
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "PerformanceJobReport", "JobReportTabControl_SelectionChanged")
        End Try

    End Sub

    '******************************************************************
    '         Sub LoadReportView
    'Generate the report for the selected report and host/vms and
    'fill the report view
    '******************************************************************
    Private Sub LoadReportView()
        Dim lstHost As New ListView
        Dim objGrid As New GridView
        Dim strSQLQuery As String = ""
        Dim strDatabaseName As String = ""
        Dim strReportName As String = ""
        Try
            Mouse.OverrideCursor = Cursors.Wait
            'To load the grid
            lstHost = lstDisplay
            objGrid = TryCast(lstHost.View, GridView)
            strReportName = mGloblive.PReportTab.SelectedItem.Header.Trim.ToString
            strSQLQuery = QueryForSelectedReport(strReportName, mGloblive.PReportType, "", "")
            strDatabaseName = IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, mGlob.GObj_Monitor_DataHandler.DbName("PerformanceReports"), mGlob.GObj_DataHandler.SingleSQLDbName("PerformanceReports"))
            ' Clearing the source and columns first keeps the previous report's columns from
            ' staying when the new query reads a different table.
            lstHost.ItemsSource = Nothing
            objGrid.Columns.Clear()
            ' Stored before the fill, so export and email use this query even if the fill throws.
            strViewQuery = strSQLQuery
            strDBName = strDatabaseName
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.FillDGridEx(lstHost, objGrid, strSQLQuery, strDatabaseName, "", False, True, False)
            Else
                mGlob.FillDGridSQLEX(lstHost, objGrid, strSQLQuery, strDatabaseName, "", False, True, False)
            End If
            ' Called after the fill so Export and Email are enabled only when the new result has
            ' rows.
            ValidateToolBarControl()
            ' Switches between the list and the empty panel based on the rows just loaded.
            CheckToolBarforGridCount(lstHost)
            Mouse.OverrideCursor = Nothing
        Catch ex As Exception
            Mouse.OverrideCursor = Nothing
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "PerformanceJobPanel", "LoadReportView")
        End Try
    End Sub

    '******************************************************************
    '     Function ValidateToolBarControl()
    ' Enable/Disable of menu  bar based on the grid rows
    '******************************************************************
    Private Sub ValidateToolBarControl()
        ' Starts False so the buttons stay disabled unless the list exists and has items.
        Dim blnValidateState As Boolean = False
        Dim lstview As ListView = Nothing
        Try
            lstview = lstDisplay

            If Not lstview Is Nothing Then
                If lstview.HasItems Then
                    blnValidateState = True
                Else
                    blnValidateState = False
                End If
            Else
                blnValidateState = False
            End If
            ' Export and Email always share the same enabled state.
            btnExport.IsEnabled = blnValidateState
            btnEmail.IsEnabled = blnValidateState
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "PerformanceJobPanel", "ValidateToolBarControl")
        End Try
    End Sub

    '******************************************************************
    '         Sub CheckToolBarforGridCount()
    ' Shows the list or the empty panel based on the grid count
    '******************************************************************
    Private Sub CheckToolBarforGridCount(ByVal lstview As ListView)
        ' A Nothing list leaves both visibilities as they were; otherwise, one or more items shows
        ' the list and collapses Backpnl, and zero items does the reverse.
        If Not lstview Is Nothing Then
            If lstview.Items.Count > 0 Then
                Backpnl.Visibility = System.Windows.Visibility.Collapsed
                lstview.Visibility = System.Windows.Visibility.Visible
            Else
                Backpnl.Visibility = System.Windows.Visibility.Visible
                lstview.Visibility = System.Windows.Visibility.Collapsed
            End If
        End If
    End Sub


End Class
