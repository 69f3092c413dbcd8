' Draws a performance report for the selected hosts or VMs. On first load it checks the monitor
' database and runs PerformanceReport.Collect. It then calls FillChart once per host or VM,
' instance and counter; each call queries one summary table and adds twin series to the live chart
' and to ReportExportChart. Shared fields hold the selection, and SelectedHost and SelectedVM are
' overwritten before each query. FillChart's size figures are summed and passed to
' SetHeightAndWidthForChart once all drawing is done. The grid tab runs LoadReportView, whose
' UNION query also feeds export and email.
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Threading
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls.DataVisualization
Imports System.Windows.Controls.DataVisualization.Charting
Imports Microsoft.Win32
Imports Hyper_V_Suite_Monitor_Analyzer
Imports Hyper_V_Suite_Common
Imports System.Data.OleDb

Partial Public Class PerformanceReports
    Inherits UserControl
    ''' <summary>
    ''' Passed as the module name to WriteToLog in most handlers and to the monitor data handler's
    ''' database checks and name lookups, so log entries and database calls from this control carry
    ''' the same tag.
    ''' </summary>
    Public Const MODULE_NAME As String = "PerformanceReports"
    'Definiton of global variables
    Private m_SelectedCounter As Dictionary(Of String, String)
    ''' <summary>
    ''' Host selections, one PerformanceCollection per entry. A host name may occur in more than one
    ''' entry, since RefreshData_Click matches entries on TaskName and HostName together. That is
    ''' why every loop over this list skips host names it has already seen.
    ''' </summary>
    Public lstHost As New List(Of PerformanceCollection)
    ''' <summary>
    ''' Current host for the WHERE clauses of both query builders. The drawing loops and
    ''' LoadReportView overwrite it for each host or VM before calling FillChart or
    ''' QueryForSelectedReport, so after a redraw it holds the last one handled.
    ''' </summary>
    Public SelectedHost As String
    ''' <summary>
    ''' Current VM for the VM WHERE clauses; it is set together with SelectedHost in the VM loops
    ''' and stays at the last VM drawn.
    ''' </summary>
    Public SelectedVM As String
    ''' <summary>
    ''' Passed to PerformanceReport, and used by GetTableNameForConnection and GetVolumeFromPath to
    ''' build table and file names.
    ''' </summary>
    Public TaskName As String
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Maps each selected counter name (key) to the report category it belongs to (value). Host
    ''' drawing loops pick the counters for a category by matching the value, while VM loops use
    ''' every key. RefreshData_Click and btnAddCounter_Click replace the whole dictionary with the
    ''' one their dialog hands back.
    ''' </summary>
    Public Property SelectedCounter() As Dictionary(Of String, String)
        Get
            Return m_SelectedCounter
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            m_SelectedCounter = value
        End Set
    End Property
    ''' <summary>
    ''' Header of the column last sorted by HeaderClick. It is compared by reference to decide
    ''' whether a click flips the direction or starts ascending, and is used to clear the arrow
    ''' template once another column is sorted.
    ''' </summary>
    Private _sortedColumn As GridViewColumnHeader = Nothing
    ''' <summary>
    ''' Direction applied by the last HeaderClick; a second click on the same header flips it.
    ''' </summary>
    Private _sortDirection As ListSortDirection = System.ComponentModel.ListSortDirection.Ascending
    ''' <summary>
    ''' Selected report categories as keys, such as "Host Memory" or "VM Summary"; this control
    ''' reads only the keys itself. When several are present, the VM path and the grid query use
    ''' only the last key, through mGlob.ReportName.
    ''' </summary>
    Public SelectedReport As New Dictionary(Of String, String)
    ''' <summary>
    ''' VM selections, each carrying HostName and VMName; used in place of lstHost whenever
    ''' blnFromVM is True.
    ''' </summary>
    Public lstVM As New List(Of PerformanceCollection)
    ''' <summary>
    ''' UNION query last built by LoadReportView. btnEmail_Click and btnExport_Click pass it on, so
    ''' it stays empty until the grid tab has been loaded at least once.
    ''' </summary>
    Public ReportViewerQuery As String
    ''' <summary>
    ''' Report time range; passed to PerformanceReport.Collect and printed in the chart title.
    ''' </summary>
    Public StartTime As Date
    Public EndTime As Date
    ''' <summary>
    ''' Summary period such as "Day" or "Do Not Summarize". It selects the table name suffix, the
    ''' x-axis column name and the per-row sizing factor in FillChart.
    ''' </summary>
    Public ReportType As String
    Private m_ExportStyle As String
    ''' <summary>
    ''' Gate for cboChartStyle_SelectionChanged and tcReport_SelectionChanged. Redraw routines set
    ''' it False before resetting the chart style combo, so the reset does not start a second
    ''' redraw, and set it True once drawing is finished. FillChart also sets it True on entry.
    ''' </summary>
    Public blnTabHeader As Boolean
    ''' <summary>
    ''' One-shot flag so ContentControl_Loaded runs the initial collection only once, even when
    ''' Loaded fires again.
    ''' </summary>
    Public blnTabAdded As Boolean = True
    Public AlreadyExpandedList As New List(Of TreeViewItem)
    ''' <summary>
    ''' True when the report covers VMs (lstVM), False for hosts (lstHost). It switches the drawing
    ''' loops, the WHERE clauses, the instance panel and the wording of the title.
    ''' </summary>
    Public blnFromVM As Boolean
    ''' <summary>
    ''' Instance list the chart was last drawn from: either the full result of Collect or
    ''' instInstance after instance filtering. cboChartStyle_SelectionChanged redraws from it, and
    ''' FillChart and SetHeightAndWidthForChart read its count for sizing.
    ''' </summary>
    Dim lstChartsToolTip As New List(Of CounterInstance)
    ''' <summary>
    ''' Database path recorded by FillChart (the Access file or the SQL database name), later handed
    ''' to export and email.
    ''' </summary>
    Private strCurrentTblUsd As String
    ''' <summary>
    ''' One CollectionSeries per drawn series, holding its colour and title, bound to lstlegendsbox;
    ''' cleared at the start of each redraw.
    ''' </summary>
    Public lstLegends As New List(Of CollectionSeries)
    ''' <summary>
    ''' Passed through to PerformanceReport, and replaced from the PerformanceWindow result when the
    ''' user confirms an edit.
    ''' </summary>
    Public SelectedCounterCategory As String
    ''' <summary>
    ''' Instances ticked in CboInstance, identified by InstanceName plus HostName.
    ''' FillInstanceIntoComboBox seeds it with every listed instance, and the check box handlers add
    ''' and remove entries. ShowSelectedInstance and the host path of GeneratingChartDrilling draw
    ''' from it.
    ''' </summary>
    Private instInstance As New List(Of CounterInstance)
    ''' <summary>
    ''' WPF raises Loaded each time the control enters the visual tree, for example when its tab is
    ''' shown again, so blnTabAdded limits this setup to the first time. The database or SQL tables
    ''' are checked before any query runs. The tab control stays collapsed until CollectReportData
    ''' has drawn and made it visible.
    ''' </summary>
    Private Sub ContentControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If blnTabAdded = True Then
            blnTabAdded = False
            ' The Access and SQL Server back ends each need their own check before any report
            ' query can run.
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                mGlob.GObj_Monitor_DataHandler.CheckDb(MODULE_NAME)
            Else
                mGlob.GObj_Monitor_DataHandler.CheckSQLDBTables(MODULE_NAME)
            End If
            Me.ReportTabControl.Visibility = Visibility.Collapsed
            ' Passing Nothing is enough here, because CollectReportData takes its category from
            ' SelectedReport whenever that dictionary has entries.
            CollectReportData(Nothing, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Generic Function to extract data based on the selected counters
    ''' </summary>
    ''' <param name="StrCategory"></param>
    ''' <param name="HostInstanceList"></param>
    ''' <remarks></remarks>
    Private Sub CollectReportData(ByVal StrCategory As String, ByVal HostInstanceList As List(Of String))
        ' Sums the size figure each FillChart call returns (row count times a per-row factor).
        ' SetHeightAndWidthForChart uses the total to decide whether the chart must grow beyond
        ' the window.
        Dim m_intCount As Integer = 0
        Try
            ' All five charts and the legend list are cleared first because FillChart only ever
            ' adds series; without this step a redraw would stack new series on top of the old
            ' ones.
            Me.ReportColumnChart.Series.Clear()
            Me.ReportLineChart.Series.Clear()
            Me.ReportBarChart.Series.Clear()
            Me.ReportAreaChart.Series.Clear()
            Me.ReportExportChart.Series.Clear()
            lstLegends.Clear()
            ' PerformanceReport does the data collection; its CounterInstance list afterwards
            ' decides which instance series get drawn.
            Dim objReport As New Hyper_V_Suite_Monitor_Analyzer.PerformanceReport
            If SelectedReport.Count > 0 Then
                ' The loop leaves StrCategory and Hyper_V_Suite_Common.mGlob.ReportName set to the last key of
                ' SelectedReport. A category passed in is overwritten whenever SelectedReport is
                ' not empty.
                For Each itm As KeyValuePair(Of String, String) In SelectedReport
                    StrCategory = itm.Key
                    Hyper_V_Suite_Common.mGlob.ReportName = itm.Key
                Next
            End If
            ' PerformanceReport receives the whole current selection, together with the shared
            ' monitor data handler, before Collect runs.
            objReport.HostName = SelectedHost
            objReport.VMName = SelectedVM
            objReport.TaskName = TaskName
            objReport.ISFromVM = blnFromVM
            objReport.GObj_DataHandler = mGlob.GObj_Monitor_DataHandler
            objReport.Counters = SelectedCounter
            objReport.lstHost = lstHost
            objReport.lstVM = lstVM
            objReport.lstReport = SelectedReport
            objReport.SelectedCounterCategory = SelectedCounterCategory
            ' Collect runs for the chosen category, ReportType and time range. The instances it
            ' finds are read back from CounterInstance on the next line.
            objReport.Collect(StrCategory, "", "", ReportType, StartTime, EndTime)
            Dim lstCounters As List(Of CounterInstance) = objReport.CounterInstance
            ' Kept so a later chart-style change can redraw the same instances without collecting
            ' again.
            lstChartsToolTip = lstCounters
            ' Host Memory charts get no instance picker, so the instance panel is hidden instead
            ' of filled.
            If String.Equals("Host Memory", StrCategory, StringComparison.InvariantCultureIgnoreCase) = False Then
                FillInstanceIntoComboBox(lstCounters)
            Else
                Me.PnlInstance.Visibility = Visibility.Collapsed
            End If
            ' Drawing always starts in the first chart style. On first load blnTabHeader is still
            ' False, and RefreshData_Click clears it before calling, so this reset does not fire a
            ' redraw of its own.
            Me.cboChartStyle.SelectedIndex = 0
            Dim strChartStyle As String = Me.cboChartStyle.SelectedItem.Content.ToString
            Me.lstlegendsbox.ItemsSource = Nothing
            ' VM path: every instance Collect reported for a VM is drawn once per selected
            ' counter. A VM without instances is still drawn once per counter, with an empty
            ' instance name passed to the query.
            If blnFromVM = True Then
                Dim lsthosts As New List(Of String)
                For Each col As PerformanceCollection In Me.lstVM
                    If lsthosts.Contains(col.VMName) Then
                        Continue For
                    End If
                    lsthosts.Add(col.VMName)
                    ' Both are set before FillChart runs, because QueryForSelectedReportIntoChart
                    ' reads SelectedHost and SelectedVM for its WHERE clause.
                    Me.SelectedHost = col.HostName
                    Me.SelectedVM = col.VMName
                    ' Instances are matched to this VM by VMName alone.
                    Dim Countercatlist As List(Of CounterInstance) = lstCounters.Where(Function(InstanceCategory) InstanceCategory.VMName = col.VMName).ToList
                    If Countercatlist.Count > 0 Then
                        For Each host As CounterInstance In Countercatlist
                            For Each item1 As String In Me.SelectedCounter.Keys
                                Dim intCount As Integer = 0
                                Dim col3 As SolidColorBrush
                                ' Each series gets its own random colour, which FillChart applies
                                ' to the data points and records in the legend.
                                GenerateColor(col3)
                                ' The VM name, not the host, is passed as the series label, so the
                                ' series titles read VM-counter(instance).
                                FillChart(item1, Me.SelectedVM, StrCategory, strChartStyle, host.InstanceName, blnFromVM, intCount, col3)
                                m_intCount += intCount
                            Next
                        Next
                    Else
                        For Each item1 As String In Me.SelectedCounter.Keys
                            Dim intCount As Integer = 0
                            Dim col3 As SolidColorBrush
                            GenerateColor(col3)
                            FillChart(item1, Me.SelectedVM, StrCategory, strChartStyle, "", blnFromVM, intCount, col3)
                            m_intCount += intCount
                        Next
                    End If
                Next
            Else
                ' Host path: for each distinct host and each report category, the counters whose
                ' value matches that category are drawn for every instance Collect found on the
                ' host. Example: SelectedCounter {C1→Host Processor, C2→Host Network}, both
                ' categories selected, and instances I1 and I2 on host H. This gives I1-C1 and
                ' I2-C1 for Host Processor, then I1-C2 and I2-C2 for Host Network, four series in
                ' all.
                Dim lsthosts As New List(Of String)
                For Each col As PerformanceCollection In Me.lstHost
                    If lsthosts.Contains(col.HostName) Then
                        Continue For
                    End If
                    lsthosts.Add(col.HostName)
                    Me.SelectedHost = col.HostName
                    For Each category As String In Me.SelectedReport.Keys
                        StrCategory = category
                        ' A LINQ query held as Object. It is re-evaluated each time it is
                        ' enumerated, and its items are read late-bound through .Key.
                        Dim selCounters As Object = (From Counter In Me.SelectedCounter Where Counter.Value = StrCategory Select Counter)
                        ' In this path, unlike the VM path, a host with no instances draws
                        ' nothing.
                        Dim lstcounter As List(Of CounterInstance) = lstCounters.Where(Function(InstanceCategory) InstanceCategory.HostName = col.HostName).ToList
                        For Each Instcat As CounterInstance In lstcounter
                            For Each counterinst As Object In selCounters
                                Dim item1 As String = counterinst.Key
                                Dim intCount As Integer = 0
                                Dim col3 As SolidColorBrush
                                GenerateColor(col3)
                                FillChart(item1, col.HostName, StrCategory, strChartStyle, Instcat.InstanceName, blnFromVM, intCount, col3)
                                m_intCount += intCount
                            Next
                        Next
                    Next
                Next
            End If
            ' ItemsSource was set to Nothing before drawing and is rebound here so the list box
            ' shows the refilled lstLegends; a List(Of T) raises no change notifications of its
            ' own.
            Me.lstlegendsbox.ItemsSource = lstLegends
            ' Counter names are joined with commas for the title. TrimEnd drops the trailing
            ' comma, and an empty SelectedCounter gives an empty string.
            Dim getselectedcounters As String = ""
            For Each counterinst As String In SelectedCounter.Keys
                getselectedcounters = getselectedcounters & counterinst & ","
            Next
            getselectedcounters = getselectedcounters.TrimEnd(",")
            Dim lblselected As New TextBlock
            lblselected.HorizontalAlignment = HorizontalAlignment.Left
            ' VM names are collected for the title, skipping names already present in the text
            ' built so far.
            If blnFromVM Then
                Dim vmName As String = ""
                For Each host As PerformanceCollection In Me.lstVM
                    If vmName.Contains(host.VMName) Then
                        Continue For
                    Else
                        vmName = vmName & host.VMName & ","
                    End If
                Next
                ' The label wording follows the number of entries in lstVM: more than one entry
                ' gives "Selected VM(s):", a single entry gives "Selected VM:".
                If Me.lstVM.Count > 1 Then
                    lblselected.Text = "Selected VM(s):  " & vmName.TrimEnd(",") & vbCrLf & _
                                            "Selected Counters:  " & getselectedcounters & vbCrLf & _
                                            "Summarize By:  " & Me.ReportType & vbCrLf & _
                                            "From [" & Me.StartTime & "]  To [" & Me.EndTime & "]"
                Else
                    lblselected.Text = "Selected VM:  " & vmName.TrimEnd(",") & vbCrLf & _
                                            "Selected Counters:  " & getselectedcounters & vbCrLf & _
                                            "Summarize By:  " & Me.ReportType & vbCrLf & _
                                            "From [" & Me.StartTime & "]  To [" & Me.EndTime & "]"
                End If
            Else
                ' Host names are de-duplicated by splitting the text built so far on commas and
                ' looking for an exact match. Example: hosts A, B, A give "A,B,", which TrimEnd
                ' turns into "A,B".
                Dim HostName As String = ""
                For Each host As PerformanceCollection In lstHost
                    If Array.IndexOf(HostName.Split(","c), host.HostName) >= 0 Then
                        Continue For
                    Else
                        HostName = HostName & host.HostName & ","
                    End If
                Next
                If lstHost.Count > 1 Then
                    lblselected.Text = "Selected Host(s):  " & HostName.TrimEnd(",") & vbCrLf & _
                                            "Selected Counters:  " & getselectedcounters & vbCrLf & _
                                            "Summarize By:  " & Me.ReportType & vbCrLf & _
                                            "From [" & Me.StartTime & "]  To [" & Me.EndTime & "]"
                Else
                    lblselected.Text = "Selected Host:  " & HostName.TrimEnd(",") & vbCrLf & _
                                            "Selected Counters:  " & getselectedcounters & vbCrLf & _
                                            "Summarize By:  " & Me.ReportType & vbCrLf & _
                                            "From [" & Me.StartTime & "]  To [" & Me.EndTime & "]"
                End If
            End If
            ' The chart is picked after drawing. cboChartStyle was reset to its first item, so
            ' this is the chart for that style.
            Dim currentChart As Charting.Chart = GetCurrentChart()
            ' Sizing runs after all FillChart calls, because each FillChart call resets the chart
            ' sizes to the pie chart's size.
            SetHeightAndWidthForChart(strChartStyle, lblselected, m_intCount)
            Me.ReportTabControl.Visibility = Visibility.Visible
            ' Shows the chart and legend when the chart has series, or the placeholder panel when
            ' nothing was drawn. EnableChartIcons then enables or disables Save and Add Counter to
            ' match.
            ValidateChartControl(currentChart)
            EnableChartIcons(currentChart)
            ' The gate opens only now, so chart-style and tab events could not redraw while the
            ' series above were being built.
            blnTabHeader = True
        Catch ex As Exception
            ' Err.Number is the VB error number of the caught exception. A failure ends the
            ' redraw, keeping whatever series were already added.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectReportData")
        End Try
    End Sub
    ''' <summary>
    ''' Shows the grid for the chosen style and hides the others, then titles the live chart with
    ''' the TextBlock and the export chart with its text. Column, line and area charts grow only
    ''' when ChartRowCount exceeds the window width, taking ChartRowCount × SelectedReport.Count +
    ''' SelectedCounter.Count + lstChartsToolTip.Count. Example: 1,500 in a 1,200-wide window, with
    ''' 1 category, 2 counters and 3 instances, gives 1,505. Otherwise the chart takes its grid's
    ''' width.
    ''' </summary>
    Private Sub SetHeightAndWidthForChart(ByVal strChartStyle As String, ByVal b As TextBlock, ByVal ChartRowCount As Integer)
        Try
            Dim mWindow As Window
            Dim SelletoIntWidth As Integer
            mWindow = Window.GetWindow(Me)
            ' ActualWidth is a Double; assigning it to an Integer rounds it to a whole number of
            ' units.
            SelletoIntWidth = mWindow.ActualWidth
            ' Pie Chart matches no case, so a pie chart keeps the size FillChart gave it and
            ' receives no title here.
            Select Case strChartStyle
                Case "Column Chart"
                    ColumnChartGrid.Visibility = Visibility.Visible
                    BarChartGrid.Visibility = Visibility.Collapsed
                    AreaChartGrid.Visibility = Visibility.Collapsed
                    LineChartGrid.Visibility = Visibility.Collapsed
                    ' A TextBlock can have only one parent element, so the live chart takes the
                    ' TextBlock itself and the export chart only its text.
                    ReportColumnChart.Title = b
                    ReportExportChart.Title = b.Text
                    If ChartRowCount > SelletoIntWidth Then
                        ReportColumnChart.Width = ChartRowCount * SelectedReport.Count + Me.SelectedCounter.Count + lstChartsToolTip.Count
                        ReportExportChart.Width = ChartRowCount * SelectedReport.Count + Me.SelectedCounter.Count + lstChartsToolTip.Count
                    Else
                        ReportColumnChart.Width = ColumnChartGrid.Width
                        ReportExportChart.Width = ColumnExportGrid.Width
                    End If
                Case "Line Chart"
                    ColumnChartGrid.Visibility = Visibility.Collapsed
                    BarChartGrid.Visibility = Visibility.Collapsed
                    AreaChartGrid.Visibility = Visibility.Collapsed
                    LineChartGrid.Visibility = Visibility.Visible
                    ReportLineChart.Title = b
                    ReportExportChart.Title = b.Text
                    If ChartRowCount > SelletoIntWidth Then
                        ReportLineChart.Width = ChartRowCount * SelectedReport.Count + Me.SelectedCounter.Count + lstChartsToolTip.Count
                        ReportExportChart.Width = ChartRowCount * SelectedReport.Count + Me.SelectedCounter.Count + lstChartsToolTip.Count
                    Else
                        ReportLineChart.Width = LineChartGrid.Width
                        ReportExportChart.Width = ColumnExportGrid.Width
                    End If
                Case "Area Chart"
                    ColumnChartGrid.Visibility = Visibility.Collapsed
                    BarChartGrid.Visibility = Visibility.Collapsed
                    AreaChartGrid.Visibility = Visibility.Visible
                    LineChartGrid.Visibility = Visibility.Collapsed
                    ReportAreaChart.Title = b
                    ReportExportChart.Title = b.Text
                    If ChartRowCount > SelletoIntWidth Then
                        ReportAreaChart.Width = ChartRowCount * SelectedReport.Count + Me.SelectedCounter.Count + lstChartsToolTip.Count
                        ReportExportChart.Width = ChartRowCount * SelectedReport.Count + Me.SelectedCounter.Count + lstChartsToolTip.Count
                    Else
                        ReportAreaChart.Width = AreaChartGrid.Width
                        ReportExportChart.Width = ColumnExportGrid.Width
                    End If
                Case "Bar Chart"
                    ColumnChartGrid.Visibility = Visibility.Collapsed
                    BarChartGrid.Visibility = Visibility.Visible
                    AreaChartGrid.Visibility = Visibility.Collapsed
                    LineChartGrid.Visibility = Visibility.Collapsed
                    ReportBarChart.Title = b
                    ReportExportChart.Title = b.Text
                    ' Bar charts grow vertically instead. When the total exceeds the window
                    ' height, both charts take ChartRowCount as their height. Example: 40 daily
                    ' rows × 25 = 1,000 against an 800-high window gives a 1,000-high bar chart.
                    If ChartRowCount > mWindow.ActualHeight Then
                        ReportBarChart.Height = ChartRowCount
                        ReportExportChart.Height = ChartRowCount
                    Else
                        ReportBarChart.Height = BarChartGrid.Height
                        ' The export chart takes ChartRowCount in both branches, so its height
                        ' always equals the bar total.
                        ReportExportChart.Height = ChartRowCount
                    End If
            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "SetHeightAndWidthForChart")
        End Try
    End Sub
    ''' <summary>
    ''' Show Selected Instance
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowSelectedInstance()
        ' Redraws from the instances ticked in CboInstance without collecting the data again.
        ' blnTabHeader is cleared first so that resetting the chart style below does not trigger
        ' cboChartStyle_SelectionChanged.
        Dim m_intCount As Integer = 0
        Dim strChartStyle As String = ""
        Dim getselectedcounters As String = ""
        Try
            Me.blnTabHeader = False
            Me.ReportColumnChart.Series.Clear()
            Me.ReportLineChart.Series.Clear()
            Me.ReportBarChart.Series.Clear()
            Me.ReportAreaChart.Series.Clear()
            Me.ReportExportChart.Series.Clear()
            Me.lstLegends.Clear()
            Me.cboChartStyle.SelectedIndex = 0
            strChartStyle = Me.cboChartStyle.SelectedItem.Content.ToString
            Me.lstlegendsbox.ItemsSource = Nothing
            ' instInstance becomes the redraw source, so a later chart-style change keeps the
            ' user's instance filter.
            lstChartsToolTip = instInstance
            If blnFromVM = True Then
            Else
                Dim lsthosts As New List(Of String)
                For Each col As PerformanceCollection In Me.lstHost
                    If lsthosts.Contains(col.HostName) Then
                        Continue For
                    End If
                    lsthosts.Add(col.HostName)
                    Me.SelectedHost = col.HostName
                    For Each category As String In Me.SelectedReport.Keys
                        Dim selCounters As Object = (From Counter In Me.SelectedCounter Where Counter.Value = category Select Counter)
                        ' Only ticked instances for this host are used. Entries added by
                        ' Instance_Checked carry just InstanceName and HostName, which is all this
                        ' loop reads.
                        Dim lstcounter As List(Of CounterInstance) = instInstance.Where(Function(InstanceCategory) InstanceCategory.HostName = col.HostName).ToList
                        For Each Instcat As CounterInstance In lstcounter
                            For Each counterinst As Object In selCounters
                                Dim item1 As String = counterinst.Key
                                Dim intCount As Integer = 0
                                Dim col3 As SolidColorBrush
                                GenerateColor(col3)
                                ' Each ticked instance is combined with each counter of the
                                ' current category, so 2 ticked instances and 3 matching counters
                                ' give 6 series for the host.
                                FillChart(item1, col.HostName, category, strChartStyle, Instcat.InstanceName, blnFromVM, intCount, col3)
                                m_intCount += intCount
                            Next
                        Next
                    Next
                Next
            End If
            Me.lstlegendsbox.ItemsSource = Me.lstLegends
            For Each counterinst As String In SelectedCounter.Keys
                getselectedcounters = getselectedcounters & counterinst & ","
            Next
            getselectedcounters = getselectedcounters.TrimEnd(",")
            Dim lblselected As New TextBlock
            lblselected.HorizontalAlignment = HorizontalAlignment.Left
            If blnFromVM Then
            Else
                Dim HostName As String = ""
                For Each host As PerformanceCollection In lstHost
                    If Array.IndexOf(HostName.Split(","c), host.HostName) >= 0 Then
                        Continue For
                    Else
                        HostName = HostName & host.HostName & ","
                    End If
                Next
                If lstHost.Count > 1 Then
                    lblselected.Text = "Selected Host(s):  " & HostName.TrimEnd(",") & vbCrLf & _
                                            "Selected Counters:  " & getselectedcounters & vbCrLf & _
                                            "Summarize By:  " & Me.ReportType & vbCrLf & _
                                            "From [" & Me.StartTime & "]  To [" & Me.EndTime & "]"
                Else
                    lblselected.Text = "Selected Host:  " & HostName.TrimEnd(",") & vbCrLf & _
                                            "Selected Counters:  " & getselectedcounters & vbCrLf & _
                                            "Summarize By:  " & Me.ReportType & vbCrLf & _
                                            "From [" & Me.StartTime & "]  To [" & Me.EndTime & "]"
                End If
            End If
            Dim currentChart As Charting.Chart = GetCurrentChart()
            ' Title and sizing follow the same rules as in CollectReportData: sizing after all
            ' series are drawn, with the summed size figures.
            SetHeightAndWidthForChart(strChartStyle, lblselected, m_intCount)
            Me.ReportTabControl.Visibility = Visibility.Visible
            ValidateChartControl(currentChart)
            EnableChartIcons(currentChart)
            blnTabHeader = True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "ShowSelectedInstance")
        End Try
    End Sub
#Region "Fill Instance Into Combobox "
    ''' <summary>
    ''' Filling Instance in combo box
    ''' </summary>
    ''' <param name="lstInstance">Instance<see cref="CounterInstance"></param>
    ''' <remarks></remarks>
    Private Sub FillInstanceIntoComboBox(ByVal lstInstance As List(Of CounterInstance))
        ' Builds the instance picker as a flat list of items. Each host with instances gets a
        ' disabled bold header item and a separator, followed by one ComboBoxItem holding a
        ' CheckBox per instance.
        Dim l2 As CheckBox = Nothing
        Dim l3 As ComboBoxItem = Nothing
        Dim l4 As Separator = Nothing
        Dim CounterList As List(Of CounterInstance) = Nothing
        Dim hostlist As New List(Of String)
        Try
            ' Items are cleared so repeated calls do not append hosts twice. instInstance is not
            ' cleared; every listed instance is added to it if missing, so after a fresh fill all
            ' listed instances count as ticked.
            Me.CboInstance.Items.Clear()
            ' VMs get no instance picker; the panel is hidden and instInstance is left as it is.
            If blnFromVM Then
                Me.PnlInstance.Visibility = Visibility.Collapsed
            Else
                Me.PnlInstance.Visibility = Visibility.Visible
                For Each itm As PerformanceCollection In lstHost
                    ' Where always returns a list, never Nothing, so the Count check is what
                    ' filters out hosts without instances.
                    CounterList = lstInstance.Where(Function(instance) instance.HostName = itm.HostName).ToList
                    If Not IsNothing(CounterList) Then
                        If CounterList.Count > 0 Then
                            ' A host listed under two tasks gets a single header. The check comes
                            ' after the Count check, so a host is recorded only once it has
                            ' instances.
                            If hostlist.Contains(itm.HostName) Then
                                Continue For
                            End If
                            hostlist.Add(itm.HostName)
                            l3 = New ComboBoxItem
                            l3.Content = itm.HostName
                            ' The header is disabled and not hit-testable, so it cannot be
                            ' selected or ticked.
                            l3.IsEnabled = False
                            l3.IsHitTestVisible = False
                            l3.Foreground = System.Windows.Media.Brushes.Black
                            l3.FontWeight = FontWeights.Bold
                            Me.CboInstance.Items.Add(l3)
                            l4 = New Separator
                            l4.Background = Brushes.Black
                            Me.CboInstance.Items.Add(l4)
                            For Each instance As CounterInstance In CounterList
                                l3 = New ComboBoxItem
                                l3.Margin = New System.Windows.Thickness(4)
                                l2 = New CheckBox
                                l2.Width = 180
                                Dim l1 As New AccessText
                                l1.TextWrapping = TextWrapping.Wrap
                                l1.Text = instance.InstanceName
                                ' The host name travels on the AccessText's Tag; the check
                                ' handlers read Text and Tag back to find the matching
                                ' instInstance entry.
                                l1.Tag = itm.HostName
                                l2.Content = l1
                                ' Keeps instInstance free of duplicate InstanceName and HostName
                                ' pairs. VB's And evaluates both comparisons every time.
                                Dim state As List(Of CounterInstance) = instInstance.Where(Function(state1) state1.InstanceName = instance.InstanceName And state1.HostName = itm.HostName).ToList
                                If state.Count <= 0 Then
                                    instInstance.Add(instance)
                                End If
                                ' IsChecked is set before the handlers are attached, so this
                                ' initial tick does not run Instance_Checked; the seeding above
                                ' does that work instead.
                                l2.IsChecked = True
                                AddHandler l2.Checked, AddressOf Instance_Checked
                                AddHandler l2.Unchecked, AddressOf Instance_UnChecked
                                l3.Content = l2
                                Me.CboInstance.Items.Add(l3)
                            Next
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "FillInstanceIntoComboBox")
        Finally
            If Not IsNothing(hostlist) Then
                hostlist.Clear()
            End If
            If Not IsNothing(CounterList) Then
                CounterList.Clear()
            End If
            CounterList = Nothing
            hostlist = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Handles a tick: reads the instance name from the AccessText content and the host name from
    ''' its Tag, then adds that pair to instInstance if no entry already has it. e.OriginalSource
    ''' must be a CheckBox built by FillInstanceIntoComboBox; other content makes a cast fail, and
    ''' the error is logged. The combo text is reset to the prompt afterwards.
    ''' </summary>
    Private Sub Instance_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim counterlist As List(Of CounterInstance)
        Dim instname As String = ""
        Dim Hostname As String = ""
        Dim check As New CheckBox
        Dim instanceText As AccessText
        Try
            check = CType(e.OriginalSource, CheckBox)
            instanceText = CType(check.Content, AccessText)
            instname = instanceText.Text
            ' Tag is an Object, so assigning it to a String converts it late-bound; it holds the
            ' host name set in FillInstanceIntoComboBox.
            Hostname = instanceText.Tag
            If check.IsChecked Then
                counterlist = instInstance.Where(Function(state) state.InstanceName = instname And state.HostName = Hostname).ToList
                If counterlist.Count <= 0 Then
                    ' New entries carry only InstanceName and HostName, which is all the drawing
                    ' loops read from instInstance.
                    instInstance.Add(New CounterInstance With {.InstanceName = instname, .HostName = Hostname})
                End If
            End If
            ' Puts the prompt text back in the combo box after each tick.
            Me.CboInstance.Text = " ---Select Instances---"
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "Instance_UnChecked")
        End Try
    End Sub

    ''' <summary>
    ''' Handles an untick by removing every instInstance entry with that instance name and host
    ''' name. The matches are first copied with ToList, so they can be removed from instInstance
    ''' while looping; looping over instInstance itself while removing would throw.
    ''' </summary>
    Private Sub Instance_UnChecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim counterlist As List(Of CounterInstance)
        Dim instance As CounterInstance
        Dim instname As String = ""
        Dim Hostname As String = ""
        Dim check As New CheckBox
        Dim instanceText As AccessText
        Try
            check = CType(e.OriginalSource, CheckBox)
            instanceText = CType(check.Content, AccessText)
            instname = instanceText.Text
            Hostname = instanceText.Tag
            If check.IsChecked = False Then
                counterlist = instInstance.Where(Function(state) state.InstanceName = instname And state.HostName = Hostname).ToList
                If counterlist.Count > 0 Then
                    For Each instance In counterlist
                        instInstance.Remove(instance)
                    Next
                End If
            End If
            Me.CboInstance.Text = " ---Select Instances---"
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "Instance_UnChecked")
        End Try
    End Sub
#End Region
#Region "Get Current Chart"
    ''' <summary>
    ''' Get Current Chart
    ''' </summary>
    ''' <returns>Current Chart<see cref="Chart"></returns>
    ''' <remarks></remarks>
    Private Function GetCurrentChart() As Charting.Chart
        ' Content is compared late-bound with the style names. A style not listed falls out of the
        ' Select Case and returns Nothing.
        Dim strSelectedChartStyle As Object = Me.cboChartStyle.SelectedItem.content
        Select Case strSelectedChartStyle
            Case "Pie Chart"
                Return Me.ReportPieChart
            Case "Column Chart"
                Return Me.ReportColumnChart
            Case "Area Chart"
                Return Me.ReportAreaChart
            Case "Bar Chart"
                Return Me.ReportBarChart
            Case "Line Chart"
                Return Me.ReportLineChart
        End Select
    End Function
#End Region
#Region "Get Current Grid"
    ''' <summary>
    ''' Maps the chart style to the grid that hosts its chart. Pie Chart has an empty case and, like
    ''' any unlisted style, returns Nothing, because a function that reaches its end without Return
    ''' yields its type's default value.
    ''' </summary>
    Private Function GetCurrentGrid() As Grid
        Dim strSelectedChartStyle As Object = Me.cboChartStyle.SelectedItem.content
        Select Case strSelectedChartStyle
            Case "Pie Chart"
            Case "Column Chart"
                Return Me.ColumnChartGrid
            Case "Area Chart"
                Return Me.AreaChartGrid
            Case "Bar Chart"
                Return Me.BarChartGrid
            Case "Line Chart"
                Return Me.LineChartGrid
        End Select
    End Function
#End Region
#Region "Get Volum From Path"
    ''' <summary>
    ''' Returns NodePath followed by the TaskName field and "_HyperVCollector.lst"; HostName and
    ''' VolumeName take no part in the result.
    ''' </summary>
    Private Function GetVolumeFromPath(ByVal HostName As String, ByVal VolumeName As String, ByVal NodePath As String) As Object
        Return NodePath & TaskName & "_HyperVCollector.lst"
    End Function
#End Region
    ''' <summary>
    ''' SelectionChanged is a routed event, so selections in the combo boxes and list view inside
    ''' the tab control bubble up to this handler; the name check keeps only the tab control's own
    ''' changes. Switching to the Chart tab does nothing. Any other tab loads the grid through
    ''' LoadReportView, but only while blnTabHeader is True, so tab changes during a redraw are
    ''' ignored.
    ''' </summary>
    Private Sub tcReport_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' e.OriginalSource is read late-bound, which works for any source that exposes a Name
        ' property, as every FrameworkElement does.
        Dim name As String = e.OriginalSource.Name.ToString
        If String.Equals(name, "ReportTabControl", StringComparison.InvariantCultureIgnoreCase) = True AndAlso blnTabHeader = True Then
            ' The header is trimmed before the comparison, so " Chart " with surrounding spaces
            ' still matches.
            If Me.ReportTabControl.SelectedItem.Header.Trim.ToString = "Chart" Then
                Exit Sub
            End If
            ValidateGridToolBarControl()
            LoadReportView()
        End If
    End Sub
    ''' <summary>
    ''' Redraws after counters are added. It repeats Collect and the drawing loops of
    ''' CollectReportData, but hosts are drawn from instInstance (the ticked instances) rather than
    ''' from the fresh Collect result. A host with no ticked instances is still drawn once per
    ''' matching counter. The instance picker is not refilled. Size figures are summed into
    ''' intTotalHostCount for SetHeightAndWidthForChart.
    ''' </summary>
    Private Sub GeneratingChartDrilling(ByVal StrCategory As String, ByVal ListOfHosts As List(Of String))
        Dim intTotalHostCount As Integer = 0
        Try
            Dim objReport As New Hyper_V_Suite_Monitor_Analyzer.PerformanceReport
            ' Cleared before the chart style combo is reset below, so that reset does not start a
            ' second redraw.
            blnTabHeader = False
            Me.ReportColumnChart.Series.Clear()
            Me.ReportLineChart.Series.Clear()
            Me.ReportBarChart.Series.Clear()
            Me.ReportAreaChart.Series.Clear()
            Me.ReportExportChart.Series.Clear()
            Me.lstLegends.Clear()

            ' The category is chosen the same way as in CollectReportData. mGlob.ReportName is
            ' what VM redraws in cboChartStyle_SelectionChanged and the grid query in
            ' LoadReportView read later.
            If SelectedReport.Count > 0 Then
                For Each itm As KeyValuePair(Of String, String) In SelectedReport
                    StrCategory = itm.Key
                    Hyper_V_Suite_Common.mGlob.ReportName = itm.Key
                Next
            End If
            objReport.HostName = SelectedHost
            objReport.VMName = SelectedVM
            objReport.TaskName = TaskName
            objReport.ISFromVM = blnFromVM
            objReport.GObj_DataHandler = mGlob.GObj_Monitor_DataHandler
            objReport.Counters = SelectedCounter
            objReport.lstHost = lstHost
            objReport.lstVM = lstVM
            objReport.lstReport = SelectedReport
            objReport.SelectedCounterCategory = SelectedCounterCategory
            objReport.Collect(StrCategory, "", "", ReportType, StartTime, EndTime)
            Dim lstCounters As List(Of CounterInstance) = objReport.CounterInstance
            Me.cboChartStyle.SelectedIndex = 0
            Dim strChartStyle As String = Me.cboChartStyle.SelectedItem.Content.ToString
            Me.lstlegendsbox.ItemsSource = Nothing
            If blnFromVM = True Then
                ' VMs redraw from the fresh Collect result, while hosts, below, keep the instance
                ' filter held in instInstance.
                lstChartsToolTip = lstCounters
                Dim lsthosts1 As New List(Of String)
                For Each col As PerformanceCollection In Me.lstVM
                    If lsthosts1.Contains(col.VMName) Then
                        Continue For
                    End If
                    lsthosts1.Add(col.VMName)
                    Me.SelectedHost = col.HostName
                    Me.SelectedVM = col.VMName
                    Dim Countercatlist As List(Of CounterInstance) = lstCounters.Where(Function(InstanceCategory) InstanceCategory.VMName = col.VMName).ToList
                    If Countercatlist.Count > 0 Then
                        For Each host As CounterInstance In Countercatlist
                            For Each item1 As String In Me.SelectedCounter.Keys
                                Dim intCount As Integer = 0
                                Dim col3 As SolidColorBrush
                                GenerateColor(col3)
                                FillChart(item1, Me.SelectedVM, StrCategory, strChartStyle, host.InstanceName, blnFromVM, intCount, col3)
                                intTotalHostCount += intCount
                            Next
                        Next
                    Else
                        For Each item1 As String In Me.SelectedCounter.Keys
                            Dim intCount As Integer = 0
                            Dim col3 As SolidColorBrush
                            GenerateColor(col3)
                            FillChart(item1, Me.SelectedVM, StrCategory, strChartStyle, "", blnFromVM, intCount, col3)
                            intTotalHostCount += intCount
                        Next
                    End If
                Next

            Else
                lstChartsToolTip = instInstance
                Dim lsthosts1 As New List(Of String)
                For Each col As PerformanceCollection In Me.lstHost
                    If lsthosts1.Contains(col.HostName) Then
                        Continue For
                    End If
                    lsthosts1.Add(col.HostName)
                    Me.SelectedHost = col.HostName

                    For Each category As String In Me.SelectedReport.Keys
                        StrCategory = category
                        Dim selCounters As Object = (From Counter In Me.SelectedCounter Where Counter.Value = StrCategory Select Counter)
                        Dim lstcounter As List(Of CounterInstance) = instInstance.Where(Function(InstanceCategory) InstanceCategory.HostName = col.HostName).ToList
                        ' A host without ticked instances still gets one series per matching
                        ' counter, drawn with an empty instance name.
                        If lstcounter.Count > 0 Then
                            For Each Instcat As CounterInstance In lstcounter
                                For Each counterinst As Object In selCounters
                                    Dim item1 As String = counterinst.Key
                                    Dim intCount As Integer = 0
                                    Dim col3 As SolidColorBrush
                                    GenerateColor(col3)
                                    FillChart(item1, col.HostName, StrCategory, strChartStyle, Instcat.InstanceName, blnFromVM, intCount, col3)
                                    intTotalHostCount += intCount
                                Next
                            Next
                        Else
                            For Each counterinst As Object In selCounters
                                Dim item1 As String = counterinst.Key
                                Dim intCount As Integer = 0
                                Dim col3 As SolidColorBrush
                                GenerateColor(col3)
                                FillChart(item1, col.HostName, StrCategory, strChartStyle, "", blnFromVM, intCount, col3)
                                intTotalHostCount += intCount
                            Next
                        End If
                    Next
                Next
            End If
            Me.lstlegendsbox.ItemsSource = Me.lstLegends
            Dim getselectedcounters As String = ""
            For Each counterinst As String In SelectedCounter.Keys
                getselectedcounters = getselectedcounters & counterinst & ","
            Next
            getselectedcounters = getselectedcounters.TrimEnd(",")
            Dim lblselected As New TextBlock
            lblselected.HorizontalAlignment = HorizontalAlignment.Left
            If blnFromVM Then
                Dim vmName As String = ""
                For Each host As PerformanceCollection In Me.lstVM
                    If vmName.Contains(host.VMName) Then
                        Continue For
                    Else
                        vmName = vmName & host.VMName & ","
                    End If
                Next
                If Me.lstVM.Count > 1 Then
                    lblselected.Text = "Selected VM(s):  " & vmName.TrimEnd(",") & vbCrLf & _
                                            "Selected Counters:  " & getselectedcounters & vbCrLf & _
                                            "Summarize By:  " & Me.ReportType & vbCrLf & _
                                            "From [" & Me.StartTime & "]  To [" & Me.EndTime & "]"
                Else
                    lblselected.Text = "Selected VM:  " & vmName.TrimEnd(",") & vbCrLf & _
                                            "Selected Counters:  " & getselectedcounters & vbCrLf & _
                                            "Summarize By:  " & Me.ReportType & vbCrLf & _
                                            "From [" & Me.StartTime & "]  To [" & Me.EndTime & "]"
                End If
            Else
                Dim HostName As String = ""
                For Each host As PerformanceCollection In lstHost
                    If Array.IndexOf(HostName.Split(","c), host.HostName) >= 0 Then
                        Continue For
                    Else
                        HostName = HostName & host.HostName & ","
                    End If
                Next
                If lstHost.Count > 1 Then
                    lblselected.Text = "Selected Host(s):  " & HostName.TrimEnd(",") & vbCrLf & _
                                            "Selected Counters:  " & getselectedcounters & vbCrLf & _
                                            "Summarize By:  " & Me.ReportType & vbCrLf & _
                                            "From [" & Me.StartTime & "]  To [" & Me.EndTime & "]"
                Else
                    lblselected.Text = "Selected Host:  " & HostName.TrimEnd(",") & vbCrLf & _
                                            "Selected Counters:  " & getselectedcounters & vbCrLf & _
                                            "Summarize By:  " & Me.ReportType & vbCrLf & _
                                            "From [" & Me.StartTime & "]  To [" & Me.EndTime & "]"
                End If
            End If
            Dim currentChart As Charting.Chart = GetCurrentChart()
            ' Sizing comes after all series are drawn, because every FillChart call resets the
            ' chart sizes.
            SetHeightAndWidthForChart(strChartStyle, lblselected, intTotalHostCount)
            Me.ReportTabControl.Visibility = Visibility.Visible
            ValidateChartControl(currentChart)
            EnableChartIcons(currentChart)
            blnTabHeader = True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectReportData")
        End Try
    End Sub
    ''' <summary>
    ''' Export and Email are enabled only when lstDisplay has rows. Both send ReportViewerQuery,
    ''' which LoadReportView sets while it loads those rows.
    ''' </summary>
    Private Sub ValidateGridToolBarControl()
        Dim blnIsItemFound As Boolean = False
        Dim lstViewControl As ListView = Nothing
        Try
            lstViewControl = Me.lstDisplay
            If lstViewControl IsNot Nothing Then
                If lstViewControl.HasItems = True Then
                    blnIsItemFound = True
                Else
                    blnIsItemFound = False
                End If
            Else
                blnIsItemFound = False
            End If
            Me.btnExport.IsEnabled = blnIsItemFound
            Me.btnEmail.IsEnabled = blnIsItemFound
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "PerformanceJobPanel", "ValidateToolBarControl")
        End Try
    End Sub
    ''' <summary>
    ''' Save and Add Counter follow the current chart: enabled when it has at least one series,
    ''' disabled otherwise. CurrentChart must not be Nothing here.
    ''' </summary>
    Private Sub EnableChartIcons(ByVal CurrentChart As Charting.Chart)
        If CurrentChart.Series.Count > 0 Then
            Me.btnAddCounter.IsEnabled = True
            Me.btnSave.IsEnabled = True
        Else
            Me.btnSave.IsEnabled = False
            Me.btnAddCounter.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Swaps between the list view and the Backpnl placeholder according to the row count; a
    ''' Nothing list view leaves both as they are.
    ''' </summary>
    Private Sub ValidateLstViewControl(ByVal LstView As ListView)
        If Not LstView Is Nothing Then
            If LstView.Items.Count > 0 Then
                Me.Backpnl.Visibility = Visibility.Collapsed
                LstView.Visibility = Visibility.Visible
            Else
                Me.Backpnl.Visibility = Visibility.Visible
                LstView.Visibility = Visibility.Collapsed
            End If
        End If
    End Sub
    ''' <summary>
    ''' With series, shows the given chart and the legend and hides the placeholder. With none,
    ''' shows Backchartpnl and collapses every chart and the legend, so no stale chart stays on
    ''' screen.
    ''' </summary>
    Private Sub ValidateChartControl(ByVal CurrentChart As Charting.Chart)
        Try
            If CurrentChart.Series.Count > 0 Then
                Me.Backchartpnl.Visibility = Visibility.Collapsed
                CurrentChart.Visibility = Visibility.Visible
                lstlegendsbox.Visibility = Visibility.Visible
            Else
                Me.Backchartpnl.Visibility = Visibility.Visible
                CurrentChart.Visibility = Visibility.Collapsed
                ReportAreaChart.Visibility = Visibility.Collapsed
                ReportColumnChart.Visibility = Visibility.Collapsed
                ReportPieChart.Visibility = Visibility.Collapsed
                ReportBarChart.Visibility = Visibility.Collapsed
                ReportLineChart.Visibility = Visibility.Collapsed
                lstlegendsbox.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "ValidateChartControl")
        End Try
    End Sub
    ''' <summary>
    ''' Saves the export chart, not the on-screen one, as an image; the export chart holds a twin of
    ''' every drawn series and has a plain-text title. The current grid is hidden and the export
    ''' grid shown while the save dialog is open, and visibility is switched back on both outcomes.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim dlg As New SaveFileDialog
        ' Taken before the dialog so the grid can be hidden now and shown again afterwards.
        Dim objTreeview As Grid = GetCurrentGrid()
        Try
            With dlg
                .CheckFileExists = False
                .Filter = "Image Files (*.BMP;*.JPG;*.GIF)|*.BMP;*.JPG;*.GIF|" & _
                          "Bitmap Image Files (*.BMP)|*.BMP|" & _
                          "JPEG Image Files (*.JPG)|*.JPG|" & _
                          "GIF Image Files (*.GIF)|*.GIF|" & _
                          "TIFF Image Files (*.TIF;*.TIFF)|*.TIF;*.TIFF|" & _
                          "PNG Image Files (*.PNG)|*.PNG|" & _
                          "All Files (*.*)|*.*"
                ' The report type is offered as the default file name. Filter indexes start at 1,
                ' so FilterIndex 2 preselects the bitmap filter.
                .FileName = ReportType
                .FilterIndex = 2
                .FileName.ToString()
                ' OverwritePrompt asks before an existing file is replaced; CheckFileExists False
                ' lets the user type a new name.
                .OverwritePrompt = True
                .InitialDirectory = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)
            End With
            objTreeview.Visibility = Visibility.Collapsed
            ' Made visible before the modal dialog opens. The dialog's message loop lets layout
            ' run, so GetDescendantBounds measures a laid-out chart.
            ColumnExportGrid.Visibility = Visibility.Visible
            ReportExportChart.Visibility = Visibility.Visible
            Dim blnDidItWork As Nullable(Of Boolean) = dlg.ShowDialog()
            If blnDidItWork = True Then
                'capture UIElement that you want to take as an image
                Dim bounds As Rect = VisualTreeHelper.GetDescendantBounds(ReportExportChart)
                ' The bitmap takes the chart's descendant bounds at 96 DPI, so one
                ' device-independent unit becomes one pixel; CInt rounds any fractional size.
                Dim bitmap As New RenderTargetBitmap(CInt(bounds.Width), CInt(bounds.Height), 96, 96, PixelFormats.Pbgra32)
                bitmap.Render(ReportExportChart)
                ' FileMode.Create replaces an existing file, and the Using block closes the stream
                ' even if encoding fails.
                Using fs As New FileStream(dlg.FileName, FileMode.Create)
                    Dim encoder As BitmapEncoder
                    ' The encoder follows the file extension, compared without regard to case. Any
                    ' other extension, or a name without one, is written as PNG. Example:
                    ' report.tiff uses the TIFF encoder.
                    Select Case System.IO.Path.GetExtension(dlg.FileName).ToUpperInvariant()
                        Case ".BMP"
                            encoder = New BmpBitmapEncoder
                        Case ".JPG", ".JPEG"
                            encoder = New JpegBitmapEncoder
                        Case ".GIF"
                            encoder = New GifBitmapEncoder
                        Case ".TIF", ".TIFF"
                            encoder = New TiffBitmapEncoder
                        Case Else
                            encoder = New PngBitmapEncoder
                    End Select
                    ' The encoder writes a single frame made from the rendered bitmap.
                    encoder.Frames.Add(BitmapFrame.Create(bitmap))
                    encoder.Save(fs)
                End Using
                ColumnExportGrid.Visibility = Visibility.Collapsed
                ReportExportChart.Visibility = Visibility.Collapsed
                objTreeview.Visibility = Visibility.Visible
            Else
                ColumnExportGrid.Visibility = Visibility.Collapsed
                ReportExportChart.Visibility = Visibility.Collapsed
                objTreeview.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnSave_Click")
        End Try
    End Sub
#Region "Get Table Name For Chart"
    ''' <summary>
    ''' Maps a report category to a monitor table name, for example "VM Storage" to
    ''' "tblVMMonitorStorage"; an unlisted category returns Nothing.
    ''' </summary>
    Private Function GetTableNameForChart(ByVal strChartType As String) As String
        Select Case strChartType
            Case "Host Memory"
                Return "tblHostMonitorMemory"
            Case "Host Processor"
                Return "tblHostMonitorProcessor"
            Case "Host Network"
                Return "tblHostMonitorNetwork"
            Case "Host Storage"
                Return "tblHostMonitorStorage"
            Case "VM Memory"
                Return "tblVMMonitorMemory"
            Case "VM Processor"
                Return "tblVMMonitorProcessor"
            Case "VM Network"
                Return "tblVMMonitorNetwork"
            Case "VM Storage"
                Return "tblVMMonitorStorage"
            Case "VM Summary"
                Return "tblVMSummaryMonitor"
        End Select
    End Function
#End Region
#Region "Get Table Name For Connection"
    ''' <summary>
    ''' Builds a monitor table name from the data handler's "DataCollector" resource name, then the
    ''' TaskName field, then "_" and the monitor table suffix. An unlisted category returns the
    ''' empty string set at the start.
    ''' </summary>
    Private Function GetTableNameForConnection(ByVal strChartType As String, ByVal strTaskName As String) As String
        Dim strTableName As String = ""
        Select Case strChartType
            Case "Host Memory"
                strTableName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_tblHostMonitorMemory"
            Case "Host Processor"
                strTableName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_tblHostMonitorProcessor"
            Case "Host Network"
                strTableName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_tblHostMonitorNetwork"
            Case "Host Storage"
                strTableName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_tblHostMonitorStorage"
            Case "VM Memory"
                strTableName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_tblVMMonitorMemory"
            Case "VM Processor"
                strTableName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_tblVMMonitorProcessor"
            Case "VM Network"
                strTableName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_tblVMMonitorNetwork"
            Case "VM Storage"
                strTableName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_tblVMMonitorStorage"
            Case "VM Summary"
                strTableName = mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & TaskName & "_tblVMSummaryMonitor"
        End Select
        Return strTableName
    End Function
#End Region
#Region "Load Report View"
    ''' <summary>
    ''' Fills lstDisplay for the grid tab with one query per host or VM entry, all for the current
    ''' report category. The queries are joined with UNION and run against the Access file or the
    ''' SQL database. The combined text is also stored in the ReportViewerQuery field for export and
    ''' email. The wait cursor is cleared in Finally, so an error does not leave it showing.
    ''' </summary>
    Private Sub LoadReportView()
        Try
            Dim objListView As New ListView
            Dim gridView As New GridView
            Dim strDatabasePath As String = ""
            Dim query As String = ""
            ' This local variable shadows the ReportViewerQuery field; only the finished text is
            ' copied to the field.
            Dim ReportViewerQuery As String = ""
            Dim col5 As PerformanceCollection
            Dim col6 As PerformanceCollection
            Mouse.OverrideCursor = Cursors.Wait
            objListView = Me.lstDisplay
            gridView = TryCast(objListView.View, GridView)
            If blnFromVM = True Then
                ' Entries are not de-duplicated here, so a VM listed twice adds its query twice;
                ' SQL UNION then drops the duplicate rows.
                For Each col5 In Me.lstVM
                    Me.SelectedVM = col5.VMName
                    Me.SelectedHost = col5.HostName
                    ' Hyper_V_Suite_Common.mGlob.ReportName holds the last key of SelectedReport, set while collecting
                    ' the chart data.
                    query = QueryForSelectedReport(Hyper_V_Suite_Common.mGlob.ReportName, ReportType, "", "")
                    ' IIf evaluates both of its arguments, so DbName and SingleSQLDbName both run
                    ' on every pass; only the choice of result depends on the back end.
                    strDatabasePath = IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access, mGlob.GObj_Monitor_DataHandler.DbName(MODULE_NAME), _
                                          mGlob.GObj_Monitor_DataHandler.SingleSQLDbName(MODULE_NAME))
                    ' ItemsSource and the columns are cleared so FillDGridEx or FillDGridSQLEX can
                    ' rebuild them for the new query.
                    objListView.ItemsSource = Nothing
                    gridView.Columns.Clear()
                    ReportViewerQuery = ReportViewerQuery & query & " &"
                Next
            Else
                For Each col6 In Me.lstHost
                    Me.SelectedHost = col6.HostName
                    query = QueryForSelectedReport(Hyper_V_Suite_Common.mGlob.ReportName, ReportType, "", "")
                    strDatabasePath = IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access, mGlob.GObj_Monitor_DataHandler.DbName(MODULE_NAME), _
                                          mGlob.GObj_DataHandler.SingleSQLDbName(MODULE_NAME))
                    objListView.ItemsSource = Nothing
                    gridView.Columns.Clear()
                    ReportViewerQuery = ReportViewerQuery & query & " &"
                Next
            End If
            ' Turns the " &" separators into UNION. Example for two hosts: "q1 &q2 &" trims to "q1
            ' &q2 ", which becomes "q1 UNION q2 " and ends as "q1 UNION q2".
            ReportViewerQuery = ReportViewerQuery.TrimEnd("&")
            ReportViewerQuery = ReportViewerQuery.Replace("&", "UNION ")
            ReportViewerQuery = ReportViewerQuery.TrimEnd(" ")
            Me.ReportViewerQuery = ReportViewerQuery
            ' strDatabasePath holds the value from the last loop pass, or the empty string when
            ' there were no entries.
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                mGlob.FillDGridEx(objListView, gridView, ReportViewerQuery, strDatabasePath, "", False, True, False)
            Else
                mGlob.FillDGridSQLEX(objListView, gridView, ReportViewerQuery, strDatabasePath, "", False, True, False)
            End If
            ' Rechecked after filling, so Export and Email follow the new row count.
            ValidateGridToolBarControl()
            ValidateLstViewControl(objListView)
            Mouse.OverrideCursor = Nothing
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "PerformanceJobPanel", "LoadReportView")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub
#End Region
#Region "Query For Selected Report Into Chart Added for service monitoring"
    ''' <summary>
    ''' Function to Generate query to fill Chart
    ''' </summary>
    ''' <param name="strReportName"></param>
    ''' <param name="strReportType"></param>
    ''' <param name="strInstance"></param>
    ''' <param name="strCounter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function QueryForSelectedReportIntoChart(ByVal strReportName As String, ByVal strReportType As String, ByVal strInstance As String, ByVal strCounter As String) As String
        ' Builds the query for one chart series. It selects two columns, the counter value first
        ' and the summary period second, because FillChart reads column 0 as the value and column
        ' 1 as the label. Example: counter C, Host Processor and Day on Access give SELECT
        ' DISTINCT [C],[Summarize(By Day)] FROM [tblHostProcessorDaily], followed by the host and
        ' instance WHERE clause.
        Dim Query As String = ""
        Dim strWhereClause As String = ""
        Dim strFields As String = ""
        Try
            ' Dots and slashes in the counter name are replaced by spaces before the bracketed
            ' column name is built; "Reads/sec" becomes "Reads sec".
            If strCounter.Contains(".") Or strCounter.Contains("/") Or strCounter.Contains("\") Then
                strCounter = strCounter.Replace("/", " ")
                strCounter = strCounter.Replace("\", " ")
                strCounter = strCounter.Replace(".", " ")
            End If
            Dim strReportTypeField As String = GetFieldsForReport(strReportType)
            ' Host series filter on host and instance. VM series also filter on the VM name, and
            ' for VM Summary the instance is matched against [Hard Disk Name] instead of [Instance
            ' Name].
            If blnFromVM = False Then
                ' Each value goes through mGlob.Quotes before it is placed in the SQL text.
                strWhereClause = " Where [Host Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedHost) & "AND [Instance Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(strInstance)
            Else
                If String.Equals(strReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase) = True Then
                    strWhereClause = " Where [Host Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedHost) & "AND [VM Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(SelectedVM) & " AND [Hard Disk Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(strInstance)
                Else
                    strWhereClause = " Where [Host Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedHost) & "AND [VM Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(SelectedVM) & " AND [Instance Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(strInstance)
                End If
            End If
            strFields = "[" & strCounter & "],[" & strReportTypeField & "]"
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                Dim strTableName As String = GetTableNameForSelectedReport(strReportName) & GetTableNameForReportType(strReportType)
                Query = "SELECT DISTINCT " & strFields & " FROM  [" & strTableName & "]" & strWhereClause
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SqlServer Then
                ' SQL Server table names get the prefix from ADConnectionManager.GetSQLTablesName
                ' in front of the same name used for Access.
                Dim strTableName As String = ADConnectionManager.GetSQLTablesName() + GetTableNameForSelectedReport(strReportName) & GetTableNameForReportType(strReportType)
                Query = "SELECT DISTINCT " & strFields & " FROM [" & strTableName & "]" & strWhereClause
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "QueryForSelectedReport")
        End Try
        ' If the back end is neither Access nor SqlServer, or an error was logged, the empty
        ' string is returned.
        Return Query
    End Function
#End Region
#Region "Query For Selected Report"
    ''' <summary>
    ''' Generating Query
    ''' </summary>
    ''' <param name="strReportName">Report Name<see cref="String"></param>
    ''' <param name="strReportType">Report Type<see cref="String"></param>
    ''' <param name="strInstance">Insance<see cref="String"></param>
    ''' <param name="strCounter">CounterName<see cref="String"></param> 
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function QueryForSelectedReport(ByVal strReportName As String, ByVal strReportType As String, ByVal strInstance As String, ByVal strCounter As String) As String
        ' Builds the grid query for one host or VM. Every category selects all columns except VM
        ' Summary, which lists Host Name, VM Name, the summary period column and each selected
        ' counter. Example for VM Summary and Day, with counters Current Disk Size (GB) and
        ' Maximum Disk Size (GB): [Host Name],[VM Name],[Summarize(By Day)],[Hard Disk
        ' Name],[Current Disk Size (GB)],[Maximum Disk Size (GB)].
        Dim Query As String = ""
        Dim strWhereClause As String = ""
        Dim strFields As String = ""
        Try
            ' Applies only when counters are selected and the category is VM Summary; for any
            ' other category strFields stays empty and the query uses SELECT *.
            If Me.SelectedCounter.Count > 0 AndAlso String.Equals("VM Summary", strReportName, StringComparison.InvariantCultureIgnoreCase) = True Then
                Dim strReportTypeField As String = GetFieldsForReport(strReportType)
                strFields = "[Host Name],[VM Name],[" & strReportTypeField & "],"
                For Each i As String In SelectedCounter.Keys
                    ' [Hard Disk Name] is added once, just before the first disk-size counter; the
                    ' Contains check stops it being added a second time.
                    If String.Equals(i, "Current Disk Size (GB)", StringComparison.InvariantCultureIgnoreCase) = True Or String.Equals(i, "Maximum Disk Size (GB)", StringComparison.InvariantCultureIgnoreCase) = True Then
                        If strFields.Contains("Hard Disk Name") = False Then
                            strFields = strFields & "[Hard Disk Name],"
                        End If
                    End If
                    strFields = strFields & "[" & i & "]" & ","
                Next
                strFields = strFields.TrimEnd(",")
            End If
            ' The WHERE clause narrows to SelectedHost, plus SelectedVM for VM reports;
            ' LoadReportView sets both before each call.
            If blnFromVM = True Then
                strWhereClause = " Where [Host Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedHost) & "AND [VM Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(SelectedVM)
            Else
                strWhereClause = " Where [Host Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedHost)
            End If
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                ' The table name is the category table plus the period suffix; for example, Host
                ' Memory with Week gives tblHostMemoryWeekly.
                Dim strTableName As String = GetTableNameForSelectedReport(strReportName) & GetTableNameForReportType(strReportType)
                If String.Equals("VM Summary", strReportName, StringComparison.InvariantCultureIgnoreCase) = True Then
                    Query = "SELECT" & strFields & " FROM  [" & strTableName & "]" & strWhereClause
                Else
                    Query = "SELECT * FROM  [" & strTableName & "]" & strWhereClause
                End If
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SqlServer Then
                Dim strTableName As String = ADConnectionManager.GetSQLTablesName() + GetTableNameForSelectedReport(strReportName) & GetTableNameForReportType(strReportType)
                If String.Equals("VM Summary", strReportName, StringComparison.InvariantCultureIgnoreCase) = True Then
                    Query = "SELECT" & strFields & " FROM  [" & strTableName & "]" & strWhereClause
                Else
                    Query = "SELECT * FROM  [" & strTableName & "]" & strWhereClause
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "", "QueryForSelectedReport")
        End Try

        Return Query
    End Function
#End Region
#Region "GetTableNameForSelectedReport"
    ''' <summary>
    ''' Function to Generate Table Name based on the Selected report
    ''' </summary>
    ''' <param name="strReportName">Report Type<see cref="String"></param>
    ''' <returns>TableName<see cref="String"></returns>
    ''' <remarks></remarks>
    Function GetTableNameForSelectedReport(ByVal strReportName As String) As String
        ' Unlisted names fall out of the Select Case and return Nothing, which adds nothing when
        ' concatenated in the callers.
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
            Case "VM Summary"
                Return "tblVMSummary"
        End Select
    End Function
#End Region
#Region "Get Fields For Report"
    ''' <summary>
    ''' Function to generate fileds based on the reportType
    ''' </summary>
    ''' <param name="strReportType">Report Type<see cref="String"></param>
    ''' <returns>FieldName<see cref="String"></returns>
    ''' <remarks></remarks>
    Public Function GetFieldsForReport(ByVal strReportType As String) As String
        ' Returns the summary period column that the queries select and that FillChart uses as the
        ' x-axis label; an unlisted report type returns Nothing.
        Select Case strReportType
            Case "Every 15 minutes of the day"
                Return "Summarize(By Every 15 minutes of the day)"
            Case "Every Half hour of the day"
                Return "Summarize(By Every Half hour of the day)"
            Case "Every Hour of the day"
                Return "Summarize(By Every Hour of the day)"
            Case "Day"
                Return "Summarize(By Day)"
            Case "Day of week"
                Return "Summarize(By Day of week)"
            Case "Week"
                Return "Summarize(By Week)"
            Case "Month"
                Return "Summarize(By Month)"
            Case "Do Not Summarize"
                Return "Summarize(Raw Data)"
        End Select
    End Function
#End Region
#Region "Get Table Name For Report Type"
    ''' <summary>
    ''' Function to generate table Name based on the report type
    ''' </summary>
    ''' <param name="strReportType">Report Type<see cref="String"></param>
    ''' <returns>TableName<see cref="String"></returns>
    ''' <remarks></remarks>
    Public Function GetTableNameForReportType(ByVal strReportType As String) As String
        ' Returns the table name suffix for a summary period, which is appended to the category
        ' table name; the empty report type gives an empty suffix. Example: "Every Hour of the
        ' day" gives "Hourofday".
        Select Case strReportType
            Case "Every 15 minutes of the day"
                Return "FifteenMinutesofday"
            Case "Every Half hour of the day"
                Return "HalfHourofday"
            Case "Every Hour of the day"
                Return "Hourofday"
            Case "Day"
                Return "Daily"
            Case "Day of week"
                Return "DayofWeek"
            Case "Week"
                Return "Weekly"
            Case "Month"
                Return "Montly"
            Case "Do Not Summarize"
                Return "Summarize"
            Case ""
                Return ""
        End Select
    End Function
#End Region
#Region "Fill Chart"
    ''' <summary>
    ''' Filling Chart based on the Chart type selected
    ''' </summary>
    ''' <param name="CompareField">COUNTER NAME</param>
    ''' <param name="strHostName">Hostname</param>
    ''' <param name="strReport">Category</param>
    ''' <param name="strChartStyle">Chart Style</param>
    ''' <param name="strInstanceName">INSTANCE NAME</param>
    ''' <remarks></remarks>
    Public Sub FillChart(ByVal CompareField As String, _
                   ByVal strHostName As String, _
                    ByVal strReport As String, ByVal strChartStyle As String, _
                    ByVal strInstanceName As String, ByVal IsFromVM As Boolean, Optional ByRef intCount As Integer = 0, Optional ByVal color As SolidColorBrush = Nothing)

        ' Draws one series. It queries the summary table for one counter and instance and turns
        ' each row into a point. It then adds a twin series to the live chart of the chosen style
        ' and to ReportExportChart, records the legend entry, and returns a size figure through
        ' intCount for SetHeightAndWidthForChart. With no rows, no series is added and intCount
        ' becomes 0 for every listed report type.
        Dim sqlConn As SqlConnection = Nothing
        Dim command As SqlCommand = Nothing
        Dim sqlAdp As SqlDataAdapter = Nothing
        Dim blnCheckGroup As Boolean = False
        Dim strDBPath As String = String.Empty
        Dim dt As New DataTable
        Dim m_String As String = ""
        Dim lstKeyValue As New List(Of KeyValuePair(Of String, Double))
        Dim colSeriesObj As New CollectionSeries
        Try
            ' Opening the gate here lets cboChartStyle_SelectionChanged react as soon as any
            ' series has been drawn.
            blnTabHeader = True
            strDBPath = IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access, mGlob.GObj_Monitor_DataHandler.DbName(MODULE_NAME), _
                                      mGlob.GObj_Monitor_DataHandler.SingleSQLDbName(MODULE_NAME))
            ' The query is built before the VM Summary check below, so clearing strInstanceName
            ' there changes only the series title, not the query.
            Dim mQuery As String = QueryForSelectedReportIntoChart(strReport, ReportType, strInstanceName, CompareField)
            ' Recorded for later use by btnEmail_Click and btnExport_Click.
            strCurrentTblUsd = strDBPath
            ' For VM Summary only the two disk-size counters keep the instance, the hard disk, in
            ' their title; the other counters are titled host-counter.
            If String.Equals(strReport, "VM Summary", StringComparison.InvariantCultureIgnoreCase) = True Then
                If String.Equals(CompareField, "Maximum Disk Size (GB)") = True Or String.Equals(CompareField, "Current Disk Size (GB)") = True Then
                Else
                    strInstanceName = ""
                End If
            End If
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                ' Access files are opened through the Jet OLE DB provider, with the database path
                ' as the data source. The adapter opens and closes its own connection during Fill.
                Dim sConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBPath
                Dim da As New OleDbDataAdapter(mQuery, sConnection)
                Dim mybuild As New OleDbCommandBuilder(da)
                dt = New DataTable
                da.Fill(dt)
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SqlServer Then
                ' The SQL connection is opened and closed through mGlob; if Fill throws, the
                ' Finally block closes it.
                Hyper_V_Suite_Common.mGlob.OpenSQLConnection(sqlConn, strDBPath)
                command = New SqlCommand(mQuery, sqlConn)
                sqlAdp = New SqlDataAdapter(command)
                dt = New DataTable
                sqlAdp.Fill(dt)
                Hyper_V_Suite_Common.mGlob.CloseSQLConnection(sqlConn, False)
            End If

            lstKeyValue = New List(Of KeyValuePair(Of String, Double))
            Dim m_objDict As New List(Of PerformanceCharts)
            ' Column 0 is the counter value and column 1 the period label. A Nothing or DBNull
            ' value is drawn as 0 rather than skipped, so every period keeps its label on the
            ' axis.
            If dt.Rows.Count > 0 Then
                For Each objRow As DataRow In dt.Rows
                    If Not IsNothing(objRow(0)) And Not IsDBNull(objRow(0)) And Not IsNothing(objRow(1)) Then
                        m_String = objRow(1).ToString
                        ' Two shapes are built from each row: KeyValuePair entries for bar and
                        ' line series, and PerformanceCharts objects, which also carry the colour,
                        ' for column and area series.
                        lstKeyValue.Add(New KeyValuePair(Of String, Double)(objRow(1).ToString, CDbl(objRow(0))))
                        Dim obj As New PerformanceCharts
                        obj.strDatetime = objRow(1).ToString
                        obj.CounterValue = CDbl(objRow(0))
                        obj.Color = color
                        m_objDict.Add(obj)
                    Else
                        m_String = objRow(1).ToString
                        lstKeyValue.Add(New KeyValuePair(Of String, Double)(objRow(1).ToString, 0))
                        Dim obj As New PerformanceCharts
                        obj.strDatetime = objRow(1).ToString
                        obj.CounterValue = 0
                        obj.Color = color
                        m_objDict.Add(obj)
                    End If
                Next
            End If
            ' All charts are first sized like the pie chart; SetHeightAndWidthForChart later
            ' widens or heightens the one in use.
            Me.ReportExportChart.Width = ReportPieChart.Width
            Me.ReportExportChart.Height = ReportPieChart.Height
            Me.ReportColumnChart.Width = ReportPieChart.Width
            Me.ReportColumnChart.Height = ReportPieChart.Height
            Me.ReportLineChart.Height = ReportPieChart.Height
            Me.ReportLineChart.Width = ReportPieChart.Width
            Me.ReportBarChart.Width = ReportPieChart.Width
            Me.ReportBarChart.Height = ReportPieChart.Height
            Me.ReportAreaChart.Height = ReportPieChart.Height
            Me.ReportAreaChart.Width = ReportPieChart.Width
            ' Pie charts take the rows only through DataContext; this call adds no series and no
            ' legend entry for them.
            If strChartStyle = "Pie Chart" Then
                Me.ReportColumnChart.Visibility = Visibility.Hidden
                Me.ReportAreaChart.Visibility = Visibility.Hidden
                Me.ReportBarChart.Visibility = Visibility.Hidden
                Me.ReportLineChart.Visibility = Visibility.Hidden
                Me.ReportPieChart.Visibility = Visibility.Visible
                Me.ReportPieChart.Title = CompareField
                ReportPieChart.DataContext = lstKeyValue
                Me.ReportPieChart.Width = Me.Width - Me.ReportColumnChart.Width
            ElseIf strChartStyle = "Column Chart" Then
                If lstKeyValue.Count > 0 Then
                    ReportPieChart.Visibility = Visibility.Hidden
                    Me.ReportAreaChart.Visibility = Visibility.Hidden
                    Me.ReportBarChart.Visibility = Visibility.Hidden
                    Me.ReportLineChart.Visibility = Visibility.Hidden
                    Me.ReportColumnChart.Visibility = Visibility.Visible
                    Me.ReportExportChart.Visibility = Visibility.Hidden
                    ' A series can belong to only one chart, so grpChart goes to the visible chart
                    ' and grpChart1, bound to the same points, goes to the export chart.
                    Dim grpChart As New ColumnSeries
                    Dim grpChart1 As New ColumnSeries
                    grpChart.IndependentValueBinding = New Binding("strDatetime")
                    grpChart.DependentValueBinding = New Binding("CounterValue")
                    grpChart1.IndependentValueBinding = New Binding("strDatetime")
                    grpChart1.DependentValueBinding = New Binding("CounterValue")
                    Dim colst As New Style(GetType(ColumnDataPoint))
                    colst.Setters.Add(New Setter(Control.BackgroundProperty, color))
                    ' Column points take their style from the ColorByPreferenceColumn resource,
                    ' found through FindResource.
                    grpChart.DataPointStyle = CType(Me.FindResource("ColorByPreferenceColumn"), Style)
                    grpChart.DataContext = m_objDict
                    grpChart.ItemsSource = m_objDict
                    grpChart1.DataContext = m_objDict
                    grpChart1.ItemsSource = m_objDict
                    ' Titles read host-counter, or host-counter(instance) when an instance is
                    ' given; the legend shows the same text.
                    If String.IsNullOrEmpty(strInstanceName) Then
                        grpChart1.Title = strHostName & "-" & CompareField
                        grpChart.Title = strHostName & "-" & CompareField
                    Else
                        grpChart.Title = strHostName & "-" & CompareField & "(" & strInstanceName & ")"
                        grpChart1.Title = strHostName & "-" & CompareField & "(" & strInstanceName & ")"
                    End If

                    colSeriesObj.Color = color
                    colSeriesObj.Legend = grpChart.Title

                    ReportColumnChart.Series.Add(grpChart)
                    ReportExportChart.Series.Add(grpChart1)
                    grpChart = Nothing
                    grpChart1 = Nothing
                End If
            ElseIf strChartStyle = "Area Chart" Then
                If lstKeyValue.Count > 0 Then
                    ReportPieChart.Visibility = Visibility.Hidden
                    Me.ReportColumnChart.Visibility = Visibility.Hidden
                    Me.ReportBarChart.Visibility = Visibility.Hidden
                    Me.ReportLineChart.Visibility = Visibility.Hidden
                    Me.ReportAreaChart.Visibility = Visibility.Visible
                    Dim grpChart As New AreaSeries
                    Dim grpChart1 As New AreaSeries
                    grpChart.IndependentValueBinding = New Binding("strDatetime")
                    grpChart.DependentValueBinding = New Binding("CounterValue")
                    grpChart1.IndependentValueBinding = New Binding("strDatetime")
                    grpChart1.DependentValueBinding = New Binding("CounterValue")
                    Dim colst As New Style(GetType(AreaDataPoint))
                    colst.Setters.Add(New Setter(Control.BackgroundProperty, color)) 'Point style color based on Series Color
                    grpChart.DataPointStyle = colst
                    grpChart.DataContext = m_objDict
                    grpChart.ItemsSource = m_objDict
                    grpChart1.DataContext = m_objDict
                    grpChart1.ItemsSource = m_objDict
                    If String.IsNullOrEmpty(strInstanceName) Then
                        grpChart.Title = strHostName & "-" & CompareField
                        grpChart1.Title = strHostName & "-" & CompareField
                    Else
                        grpChart.Title = strHostName & "-" & CompareField & "(" & strInstanceName & ")"
                        grpChart1.Title = strHostName & "-" & CompareField & "(" & strInstanceName & ")"
                    End If

                    colSeriesObj.Color = color
                    colSeriesObj.Legend = grpChart.Title

                    Me.ReportAreaChart.Series.Add(grpChart)
                    Me.ReportExportChart.Series.Add(grpChart1)
                End If

            ElseIf strChartStyle = "Bar Chart" Then
                If lstKeyValue.Count > 0 Then
                    Me.ReportColumnChart.Visibility = Visibility.Hidden
                    Me.ReportAreaChart.Visibility = Visibility.Hidden
                    Me.ReportPieChart.Visibility = Visibility.Hidden
                    Me.ReportLineChart.Visibility = Visibility.Hidden
                    Me.ReportBarChart.Visibility = Visibility.Visible
                    Dim grpChart As New BarSeries
                    Dim grpChart1 As New BarSeries
                    ' Bar and line series bind to the KeyValuePair list, with Key as the category
                    ' and Value as the value.
                    grpChart.IndependentValueBinding = New Binding("Key")
                    grpChart.DependentValueBinding = New Binding("Value")
                    grpChart1.IndependentValueBinding = New Binding("Key")
                    grpChart1.DependentValueBinding = New Binding("Value")
                    Dim colst As New Style(GetType(BarDataPoint))
                    colst.Setters.Add(New Setter(Control.BackgroundProperty, color)) 'Point style color based on Series Color
                    grpChart.DataPointStyle = colst
                    grpChart.DataContext = lstKeyValue
                    grpChart.ItemsSource = lstKeyValue
                    grpChart1.DataContext = lstKeyValue
                    grpChart1.ItemsSource = lstKeyValue
                    If String.IsNullOrEmpty(strInstanceName) Then
                        grpChart.Title = strHostName & "-" & CompareField
                        grpChart1.Title = strHostName & "-" & CompareField
                    Else
                        grpChart.Title = strHostName & "-" & CompareField & "(" & strInstanceName & ")"
                        grpChart1.Title = strHostName & "-" & CompareField & "(" & strInstanceName & ")"
                    End If
                    colSeriesObj.Color = color
                    colSeriesObj.Legend = grpChart.Title

                    Me.ReportBarChart.Series.Add(grpChart)
                    Me.ReportExportChart.Series.Add(grpChart1)
                End If
            ElseIf strChartStyle = "Line Chart" Then
                If lstKeyValue.Count > 0 Then
                    Me.ReportColumnChart.Visibility = Visibility.Hidden
                    Me.ReportAreaChart.Visibility = Visibility.Hidden
                    ReportPieChart.Visibility = Visibility.Hidden
                    Me.ReportBarChart.Visibility = Visibility.Hidden
                    Me.ReportLineChart.Visibility = Visibility.Visible
                    Dim grpChart As New LineSeries
                    Dim grpChart1 As New LineSeries
                    grpChart.IndependentValueBinding = New Binding("Key")
                    grpChart.DependentValueBinding = New Binding("Value")
                    ' Both line series draw their lines with the DashedPolyLine style resource.
                    grpChart.PolylineStyle = CType(Me.FindResource("DashedPolyLine"), Style)
                    grpChart1.IndependentValueBinding = New Binding("Key")
                    grpChart1.DependentValueBinding = New Binding("Value")
                    grpChart1.PolylineStyle = CType(Me.FindResource("DashedPolyLine"), Style)
                    Dim colst As New Style(GetType(LineDataPoint))
                    colst.Setters.Add(New Setter(Control.BackgroundProperty, color)) 'Point style color based on Series Color
                    grpChart.DataPointStyle = colst
                    grpChart.DataContext = lstKeyValue
                    grpChart.ItemsSource = lstKeyValue
                    grpChart1.DataContext = lstKeyValue
                    grpChart1.ItemsSource = lstKeyValue
                    If String.IsNullOrEmpty(strInstanceName) Then
                        grpChart.Title = strHostName & "-" & CompareField
                        grpChart1.Title = strHostName & "-" & CompareField
                    Else

                        grpChart.Title = strHostName & "-" & CompareField & "(" & strInstanceName & ")"

                        grpChart1.Title = strHostName & "-" & CompareField & "(" & strInstanceName & ")"
                    End If

                    colSeriesObj.Color = color
                    colSeriesObj.Legend = grpChart.Title
                    Me.ReportLineChart.Series.Add(grpChart)
                    ReportExportChart.Series.Add(grpChart1)
                End If
            End If
            ' A legend entry is added only when a series was drawn, because Color and Legend are
            ' set only inside the drawing branches. Pie charts, empty results and a Nothing colour
            ' add none.
            If IsNothing(colSeriesObj.Color) = False And IsNothing(colSeriesObj.Legend) = False Then
                lstLegends.Add(colSeriesObj)
            End If
            ' intCount is the row count times a per-row factor that depends on the chart style and
            ' the report type. Bar charts use 25 per row, or 20 for Month, so 12 monthly rows give
            ' 240.
            If strChartStyle = "Bar Chart" Then
                Select Case ReportType
                    Case "Every 15 minutes of the day"
                        intCount = lstKeyValue.Count * 25
                        Exit Select
                    Case "Every Half hour of the day"
                        intCount = lstKeyValue.Count * 25
                        Exit Select
                    Case "Every Hour of the day"
                        intCount = lstKeyValue.Count * 25
                        Exit Select
                    Case "Day"
                        intCount = lstKeyValue.Count * 25
                        Exit Select
                    Case "Day of week"
                        intCount = lstKeyValue.Count * 25
                        Exit Select
                    Case "Week"
                        intCount = lstKeyValue.Count * 25
                        Exit Select
                    Case "Month"
                        intCount = lstKeyValue.Count * 20
                        Exit Select
                    Case "Do Not Summarize"
                        intCount = lstKeyValue.Count * 25
                        Exit Select
                    Case ""
                        intCount = lstKeyValue.Count * 25
                        Exit Select
                End Select
            Else
                ' Other styles use 30, 25 or 20 per row. For 15-minute and raw data the factor
                ' depends on how many series share the chart: more than one counter or instance
                ' gives 30 or 35, and a single series gives 20 or 75. Example: 96 raw rows for one
                ' counter and one instance give 96 × 75 = 7,200.
                Select Case ReportType
                    Case "Every 15 minutes of the day"
                        If SelectedCounter.Count > 1 Then
                            intCount = lstKeyValue.Count * 30
                        Else
                            If lstChartsToolTip.Count > 1 Then
                                intCount = lstKeyValue.Count * 30
                            Else
                                intCount = lstKeyValue.Count * 20
                            End If
                        End If
                        Exit Select
                    Case "Every Half hour of the day"
                        intCount = lstKeyValue.Count * 30
                        Exit Select
                    Case "Every Hour of the day"
                        intCount = lstKeyValue.Count * 30
                        Exit Select
                    Case "Day"
                        intCount = lstKeyValue.Count * 30
                        Exit Select
                    Case "Day of week"
                        intCount = lstKeyValue.Count * 30
                        Exit Select
                    Case "Week"
                        intCount = lstKeyValue.Count * 25
                        Exit Select
                    Case "Month"
                        intCount = lstKeyValue.Count * 25
                        Exit Select
                    Case "Do Not Summarize"
                        If SelectedCounter.Count > 1 Then
                            intCount = lstKeyValue.Count * 35
                        Else
                            If lstChartsToolTip.Count > 1 Then
                                intCount = lstKeyValue.Count * 35
                            Else
                                intCount = lstKeyValue.Count * 75
                            End If
                        End If
                        Exit Select
                    Case ""
                        intCount = lstKeyValue.Count * 20
                        Exit Select
                End Select
            End If
        Catch ex As Exception
            ' Err.Description gives the message of the caught exception; the partly built series
            ' state is dropped.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FillChart")
        Finally
            ' Closes the SQL connection if an error left it open; for Access the adapter has
            ' already handled its own connection.
            If Not IsNothing(sqlConn) AndAlso sqlConn.State <> ConnectionState.Closed Then
                Hyper_V_Suite_Common.mGlob.CloseSQLConnection(sqlConn, False)
            End If
            sqlConn = Nothing
            command = Nothing
            blnCheckGroup = False
            strDBPath = Nothing
            dt = Nothing
            lstKeyValue = Nothing
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Returns, through the ByRef brush, an opaque colour whose red, green and blue are each from 0
    ''' to 254, since the upper bound of Next is exclusive. A new Random seeded from the current
    ''' millisecond is created on each call. The one-millisecond sleep makes back-to-back calls less
    ''' likely to reuse a seed and so get the same colour.
    ''' </summary>
    Private Sub GenerateColor(ByRef brush As SolidColorBrush)
        Dim c As Color
        Dim rnd As New Random(DateTime.Now.Millisecond)
        Thread.Sleep(1)
        c = Color.FromArgb(255, rnd.[Next](255), rnd.[Next](255), rnd.[Next](255))
        brush = New SolidColorBrush(c)
    End Sub
    ''' <summary>
    ''' Reopens PerformanceWindow to edit the report. On confirm, the window's selections replace
    ''' this control's fields and CollectReportData redraws. On cancel, the snapshots taken first
    ''' restore entries: the window was given the live lstHost, lstVM and SelectedCounter, so any
    ''' entry it removed is added back, matched by task, host and VM or by counter name. Entries it
    ''' added stay.
    ''' </summary>
    Private Sub RefreshData_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim objMainWindow As Window = Nothing
        Dim lstHostNew As New List(Of PerformanceCollection)
        Dim lstVMNew As New List(Of PerformanceCollection)
        Dim lstReportNew As New Dictionary(Of String, String)
        Dim objWindow As New PerformanceWindow
        Try
            ' The snapshots are copied item by item, so they survive any changes the window makes
            ' to the live collections.
            For Each item As PerformanceCollection In lstHost
                lstHostNew.Add(item)
            Next
            For Each item As PerformanceCollection In lstVM
                lstVMNew.Add(item)
            Next
            For Each item As KeyValuePair(Of String, String) In SelectedCounter
                lstReportNew.Add(item.Key, item.Value)
            Next
            objMainWindow = Window.GetWindow(Me)
            objWindow.Owner = objMainWindow
            objWindow.IS_EDIT = True
            ' Starts as True; only a False value after ShowDialog makes this handler apply the
            ' window's selections.
            objWindow.IsDialogCancelled = True
            objWindow.lstHost = lstHost
            objWindow.lstVM = lstVM

            objWindow.blnFromVM = blnFromVM
            objWindow.ReportType = ReportType
            objWindow.SelectedCounter = SelectedCounter
            objWindow.SelectedReport = SelectedReport
            objWindow.PstartTime = StartTime
            objWindow.PEndTime = EndTime
            objWindow.ShowDialog()
            If objWindow.IsDialogCancelled = False Then

                ' Cleared before the redraw, so resetting the chart style combo inside
                ' CollectReportData does not fire cboChartStyle_SelectionChanged on the old data.
                blnTabHeader = False
                lstHost = objWindow.lstHost
                lstVM = objWindow.lstVM
                SelectedCounter = objWindow.SelectedCounter
                SelectedReport = objWindow.SelectedReport
                StartTime = objWindow.PstartTime
                EndTime = objWindow.PEndTime
                blnFromVM = objWindow.blnFromVM
                ReportType = objWindow.ReportType

                SelectedCounterCategory = objWindow.SelectedCounterCategory

                objWindow = Nothing
                CollectReportData(Nothing, Nothing)
            Else
                For Each host As PerformanceCollection In lstHostNew
                    ' A snapshot host is restored only when no current entry has the same TaskName
                    ' and HostName.
                    Dim lstoldhost As List(Of PerformanceCollection) = lstHost.Where(Function(lsthost1) lsthost1.TaskName = host.TaskName And lsthost1.HostName = host.HostName).ToList
                    If lstoldhost.Count <= 0 Then
                        lstHost.Add(host)
                    End If
                    lstoldhost.Clear()
                Next
                For Each host As PerformanceCollection In lstVMNew
                    Dim lstoldhost As List(Of PerformanceCollection) = lstVM.Where(Function(lsthost1) lsthost1.TaskName = host.TaskName And lsthost1.HostName = host.HostName And lsthost1.VMName = host.VMName).ToList
                    If lstoldhost.Count <= 0 Then
                        lstVM.Add(host)
                    End If
                    lstoldhost.Clear()
                Next
                For Each item As KeyValuePair(Of String, String) In lstReportNew
                    If Not SelectedCounter.ContainsKey(item.Key) Then
                        SelectedCounter.Add(item.Key, item.Value)
                    End If
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "RefreshData_Click")
        Finally
            objWindow = Nothing
            lstHostNew.Clear()
            lstVMNew.Clear()
            lstReportNew.Clear()
            lstHostNew = Nothing
            lstVMNew = Nothing
            lstReportNew = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Emails the grid report using the query and database path from the last LoadReportView and
    ''' FillChart runs. Host reports pass host names in the host argument and VM reports pass VM
    ''' names in the last argument, leaving the other one empty.
    ''' </summary>
    Private Sub btnEmail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim strHostName As String = ""
        Dim strVMName As String = ""
        Try
            If blnFromVM = True Then
                For Each item As PerformanceCollection In Me.lstVM
                    If strVMName.Contains(item.VMName) = False Then
                        strVMName = strVMName & item.VMName & ","
                    End If
                Next
            Else
                For Each item As PerformanceCollection In Me.lstHost
                    ' Exact-match de-duplication on the comma-split list; for VMs, names already
                    ' present in the text are skipped.
                    If Array.IndexOf(strHostName.Split(","c), item.HostName) < 0 Then
                        strHostName = strHostName & item.HostName & ","
                    End If
                Next
            End If
            EmailReportViewerDataEXUpdatedForAnalyzer(ReportType, Me.ReportViewerQuery, Me.strCurrentTblUsd, "", "", _
                                                      strHostName.TrimEnd(","), False, False, DateTime.Now.ToString, _
                                                      "", False, strVMName.TrimEnd(","))
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnEmail_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Exports the grid report through report services with the same query and database path that
    ''' email uses. The report name is the summary period, and the generation time is the current
    ''' local time.
    ''' </summary>
    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim strHostName As String = ""
        Dim strVMName As String = ""
        Try
            Dim objExportSettingsInfo As New ExportSettingsInfo
            If blnFromVM = True Then
                For Each item As PerformanceCollection In Me.lstVM
                    If strVMName.Contains(item.VMName) = False Then
                        strVMName = strVMName & item.VMName & ","
                    End If
                Next
            Else
                For Each item As PerformanceCollection In lstHost
                    If Array.IndexOf(strHostName.Split(","c), item.HostName) < 0 Then
                        strHostName = strHostName & item.HostName & ","
                    End If
                Next
            End If
            objExportSettingsInfo.HostName = strHostName.TrimEnd(",")
            objExportSettingsInfo.VMName = strVMName.TrimEnd(",")
            objExportSettingsInfo.ReportGenerateDate = DateTime.Now.ToString
            With objExportSettingsInfo
                .ApplicationDirectoryPath = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)
                .ReportName = ReportType
                ExportReportUsingReportServicesForAnalyzer(objExportSettingsInfo, Me.strCurrentTblUsd, Me.ReportViewerQuery, False, Nothing)
            End With
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnExport_Click")
        End Try

    End Sub

    ''' <summary>
    ''' Redraws in the newly chosen style from the stored instance list without collecting again,
    ''' and only while blnTabHeader is True. VM series are drawn for all counters. Host series loop
    ''' over each SelectedReport category and its matching counters, and hosts with no stored
    ''' instances are drawn with an empty instance name.
    ''' </summary>
    Private Sub cboChartStyle_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboChartStyle.SelectionChanged
        Try
            Dim lstHostNew As New List(Of String)
            If blnTabHeader Then
                lstLegends.Clear()
                Me.ReportColumnChart.Series.Clear()
                Me.ReportLineChart.Series.Clear()
                Me.ReportBarChart.Series.Clear()
                Me.ReportAreaChart.Series.Clear()
                Me.ReportExportChart.Series.Clear()
                Dim intCount As Integer = 0
                If blnFromVM Then
                    For Each item As PerformanceCollection In Me.lstVM
                        If lstHostNew.Contains(item.VMName) Then
                            Continue For
                        Else
                            lstHostNew.Add(item.VMName)
                            Me.SelectedHost = item.HostName
                            Me.SelectedVM = item.VMName
                            ' lstChartsToolTip keeps the last drawn instance source, so an
                            ' instance filter applied earlier still holds.
                            Dim categoryList As List(Of CounterInstance) = lstChartsToolTip.Where(Function(CounterName) (CounterName.VMName = item.VMName)).ToList
                            If categoryList.Count > 0 Then
                                For Each cat As CounterInstance In categoryList
                                    For Each catName As String In Me.SelectedCounter.Keys
                                        Dim intCount1 As Integer = 0
                                        Dim col3 As SolidColorBrush
                                        GenerateColor(col3)
                                        ' For VMs the category is Hyper_V_Suite_Common.mGlob.ReportName; for hosts each
                                        ' SelectedReport key is used.
                                        FillChart(catName, Me.SelectedVM, Hyper_V_Suite_Common.mGlob.ReportName, Me.cboChartStyle.SelectedItem.Content.ToString, cat.InstanceName, blnFromVM, intCount1, col3)
                                        intCount += intCount1
                                    Next
                                Next
                            Else
                                For Each catName As String In Me.SelectedCounter.Keys
                                    Dim intCount1 As Integer = 0
                                    Dim col3 As SolidColorBrush
                                    GenerateColor(col3)
                                    FillChart(catName, Me.SelectedVM, Hyper_V_Suite_Common.mGlob.ReportName, Me.cboChartStyle.SelectedItem.Content.ToString, "", blnFromVM, intCount1, col3)
                                    intCount += intCount1
                                Next
                            End If
                        End If
                    Next

                Else
                    For Each item As PerformanceCollection In lstHost
                        If lstHostNew.Contains(item.HostName) Then
                            Continue For
                        Else
                            lstHostNew.Add(item.HostName)
                            Me.SelectedHost = item.HostName
                            For Each categpry As String In Me.SelectedReport.Keys
                                Dim instanceList As Object = From Counter In SelectedCounter Where Counter.Value = categpry Select Counter
                                Dim categoryList As List(Of CounterInstance) = lstChartsToolTip.Where(Function(CounterName) (CounterName.HostName = item.HostName)).ToList
                                If categoryList.Count > 0 Then
                                    For Each cat As CounterInstance In categoryList
                                        For Each counterinst As Object In instanceList
                                            Dim catName As String = counterinst.Key
                                            Dim intCount1 As Integer = 0
                                            Dim col3 As SolidColorBrush
                                            GenerateColor(col3)
                                            FillChart(catName, item.HostName, categpry, Me.cboChartStyle.SelectedItem.Content.ToString, cat.InstanceName, blnFromVM, intCount1, col3)
                                            intCount += intCount1
                                        Next
                                    Next
                                Else
                                    For Each counterinst As Object In instanceList
                                        Dim catName As String = counterinst.Key
                                        Dim intCount1 As Integer = 0
                                        Dim col3 As SolidColorBrush
                                        GenerateColor(col3)
                                        FillChart(catName, item.HostName, categpry, Me.cboChartStyle.SelectedItem.Content.ToString, "", blnFromVM, intCount1, col3)
                                        intCount += intCount1
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If
                ' Rebinding through Nothing makes the list box pick up the refilled legend list.
                Me.lstlegendsbox.ItemsSource = Nothing
                Me.lstlegendsbox.ItemsSource = lstLegends
                Dim getselectedcategory As String = ""
                For Each counterinst As String In SelectedCounter.Keys
                    getselectedcategory = getselectedcategory & counterinst & ","
                Next
                getselectedcategory = getselectedcategory.TrimEnd(",")
                Dim lblselected As New TextBlock
                lblselected.HorizontalAlignment = HorizontalAlignment.Left
                If blnFromVM Then
                    Dim vmname As String = ""
                    For Each host As PerformanceCollection In Me.lstVM
                        If vmname.Contains(host.VMName) Then
                            Continue For
                        Else
                            vmname = vmname & host.VMName & ","
                        End If
                    Next
                    ' In this handler the title always uses the singular labels, with one space
                    ' after each colon.
                    lblselected.Text = "Selected VM: " & vmname.TrimEnd(",") & vbCrLf & _
                                            "Selected Counters: " & getselectedcategory & vbCrLf & _
                                            "Summarize By: " & Me.ReportType & vbCrLf & _
                                            "From [" & Me.StartTime & "]  To [" & Me.EndTime & "]"
                Else
                    Dim HostName As String = ""
                    For Each host As PerformanceCollection In Me.lstHost
                        If Array.IndexOf(HostName.Split(","c), host.HostName) >= 0 Then
                            Continue For
                        Else
                            HostName = HostName & host.HostName & ","
                        End If
                    Next
                    lblselected.Text = "Selected Host: " & HostName.TrimEnd(",") & vbCrLf & _
                                            "Selected Counters: " & getselectedcategory & vbCrLf & _
                                            "Summarize By: " & Me.ReportType & vbCrLf & _
                                            "From [" & Me.StartTime & "]  To [" & Me.EndTime & "]"
                End If
                ' Sizing uses the summed size figures, after all series have been drawn.
                SetHeightAndWidthForChart(Me.cboChartStyle.SelectedItem.Content.ToString, lblselected, intCount)
                Dim currentChart As Charting.Chart = GetCurrentChart()
                ValidateChartControl(currentChart)
                EnableChartIcons(currentChart)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "cboChartStyle_SelectionChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Opens frmAddCounters on the live counter, host, report and VM selections. On success the
    ''' returned counters and reports are taken over and GeneratingChartDrilling redraws. Otherwise,
    ''' counters removed in the dialog are restored from the copy taken first. blnTabHeader is
    ''' cleared before the redraw so the style reset does not start another one.
    ''' </summary>
    Private Sub btnAddCounter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim objAddCounters As frmAddCounters
        Dim lstSelectedCounter As New Dictionary(Of String, String)
        Try
            ' Copied key by key so the original counters can be restored if the dialog is
            ' cancelled.
            For Each item As KeyValuePair(Of String, String) In Me.SelectedCounter
                If lstSelectedCounter.ContainsKey(item.Key) = False Then
                    lstSelectedCounter.Add(item.Key, item.Value)
                End If
            Next
            objAddCounters = New frmAddCounters
            objAddCounters.DSelectedCounter = Me.SelectedCounter
            objAddCounters.DSelectedHost = lstHost
            objAddCounters.DSelectedReport = SelectedReport
            objAddCounters.DSelectedVM = lstVM
            objAddCounters.blnformVM = blnFromVM
            objAddCounters.Owner = Window.GetWindow(Me)
            objAddCounters.ShowDialog()
            If objAddCounters.blnDialogSucceed = True Then
                Me.SelectedCounter = objAddCounters.DSelectedCounter
                blnTabHeader = False
                Me.SelectedReport = objAddCounters.DSelectedReport
                GeneratingChartDrilling(Nothing, Nothing)
            Else
                For Each item As KeyValuePair(Of String, String) In lstSelectedCounter
                    If Not Me.SelectedCounter.ContainsKey(item.Key) Then
                        Me.SelectedCounter.Add(item.Key, item.Value)
                    End If
                Next
            End If
            objAddCounters = Nothing
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnAddCounter_Click")
        Finally
            lstSelectedCounter.Clear()
            lstSelectedCounter = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sorts lstDisplay when a column header is clicked: a new column starts ascending, and a
    ''' repeated click on the same column flips the direction. The header text is used as the sort
    ''' property, and the arrow template moves to the clicked column.
    ''' </summary>
    Private Sub HeaderClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim headerClicked As GridViewColumnHeader
        Dim direction As ListSortDirection
        ' if the original source was a GridViewColumnHeader.
        headerClicked = TryCast(e.OriginalSource, GridViewColumnHeader)
        ' Padding headers, the filler after the last column, are ignored.
        If Not headerClicked Is Nothing AndAlso _
            headerClicked.Role <> GridViewColumnHeaderRole.Padding Then
            'Specify outside sort direction.
            If headerClicked IsNot _sortedColumn Then
                direction = ListSortDirection.Ascending
            Else
                If _sortDirection = ListSortDirection.Ascending Then
                    direction = ListSortDirection.Descending
                Else
                    direction = ListSortDirection.Ascending
                End If
            End If
            ' Get the header name
            Dim header As String = TryCast(headerClicked.Column.Header, String)
            'Sort by header name
            Sort(header, direction)
            If direction = ListSortDirection.Ascending Then
                headerClicked.Column.HeaderTemplate = TryCast(Resources("HeaderTemplateArrowUp"), DataTemplate)
            Else
                headerClicked.Column.HeaderTemplate = TryCast(Resources("HeaderTemplateArrowDown"), DataTemplate)
            End If

            ' Remove arrow from previously sorted header
            If _sortedColumn IsNot Nothing AndAlso _sortedColumn IsNot headerClicked Then
                _sortedColumn.Column.HeaderTemplate = Nothing
            End If
            _sortedColumn = headerClicked
            _sortDirection = direction
        End If

    End Sub

    ''' <summary>
    ''' Replaces any earlier sort with a single SortDescription on the default collection view of
    ''' lstDisplay's items, then refreshes the view. sortBy is used as a property name, so it must
    ''' match how the rows expose their columns.
    ''' </summary>
    Private Sub Sort(ByVal sortBy As String, ByVal direction As ListSortDirection)

        Dim dataView As ICollectionView = CollectionViewSource.GetDefaultView(Me.lstDisplay.ItemsSource)

        dataView.SortDescriptions.Clear()
        Dim sd As New SortDescription(sortBy, direction)
        dataView.SortDescriptions.Add(sd)
        dataView.Refresh()
    End Sub

    ''' <summary>
    ''' Redraws from the ticked instances; when none are ticked it shows a message instead, since
    ''' ShowSelectedInstance would have nothing to draw.
    ''' </summary>
    Private Sub btnRefreshInstance_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If instInstance.Count > 0 Then
                ShowSelectedInstance()
            Else
                MessageBox.Show("Select atlease one instance field", "VM Performance Analyzer", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnRefreshInstance_Click")
        End Try
    End Sub

#Region "ComboBox InstanceGrid_selectionchanged"
    ''' <summary>
    ''' Selecting an item in the instance combo only resets its text to the prompt; ticks are
    ''' handled by the check box events.
    ''' </summary>
    Private Sub CboInstance_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles CboInstance.SelectionChanged
        Me.CboInstance.Text = " ---Select Instances---"
    End Sub
#End Region
End Class
