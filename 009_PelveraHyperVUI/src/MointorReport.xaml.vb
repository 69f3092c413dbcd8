' Shows live performance charts for a host and its virtual machines inside a tabbed user control.
' On first load it hides the instance picker when there are no instances, shows a loading
' indicator and starts a background worker. The tab and column builders choose chart cell
' templates by the text selected in cboChartStyle. GetCounterFromHost is written to run off the UI
' thread: it gathers host counters and VM summaries, running both in parallel when both lists have
' entries, and then queues graph and loading-indicator updates back through the Dispatcher.
' Teardown on unload runs only when blntabClose is set.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.IO
Imports Pelvera.Management.Reporting
Imports System.Text
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Controls
Imports Hyper_V_Suite_Common.LiveMon

Partial Public Class MointorReport
    Inherits System.Windows.Controls.UserControl

#Region "Variables"

    ''' <summary>
    ''' Passed as the category argument of every WriteToLog call in this class, so all of its log
    ''' entries share this label.
    ''' </summary>
    Const animationType As String = "Live Monitor-Report"
    ''' <summary>
    ''' Set to True only during the blntabClose teardown in UserControl_Unloaded.
    ''' </summary>
    Private blnUnloaded As Boolean
    Private _selectedHost As String
    Private _selectedVM As String
    Private _username As String
    Private _password As String
    Private _sampleCount As Integer
    Private _sampleUnit As String
    Private _sampleInterval As Integer
    ''' <summary>
    ''' Starts False. GetCounterFromHost passes its negation to GetPerformanceCounterForHost, so
    ''' only the first pass gets True. The flag is set after that pass even if fetching failed,
    ''' because the inner catch swallows errors.
    ''' </summary>
    Private chartInitialized As Boolean

    ''' <summary>
    ''' These nine collections, four for the host and five for the VM, are exposed through the
    ''' matching Stats properties at the end of the class.
    ''' </summary>
    Private _hostMemoryStats As mGloblive.ChartCollection(Of PerfCounter)
    Private _hostProcessorStats As mGloblive.ChartCollection(Of PerfCounter)
    Private _hostNetworkStats As mGloblive.ChartCollection(Of PerfCounter)
    Private _hostStorageStats As mGloblive.ChartCollection(Of PerfCounter)


    Private _vmMemoryStats As mGloblive.ChartCollection(Of PerfCounter)
    Private _vmProcessorStats As mGloblive.ChartCollection(Of PerfCounter)
    Private _vmNetworkStats As mGloblive.ChartCollection(Of PerfCounter)
    Private _vmStorageStats As mGloblive.ChartCollection(Of PerfCounter)
    Private _vmSummaryStats As mGloblive.ChartCollection(Of PerfCounter)
    ''' <summary>
    ''' Acts as a one-shot trigger: UserControl_Loaded does its setup only while this is True and
    ''' then clears it.
    ''' </summary>
    Public blnExist As Boolean
    ''' <summary>
    ''' Must be True for UserControl_Unloaded to tear anything down. Unloaded also fires when the
    ''' control merely leaves the visual tree, for example when another tab is selected.
    ''' </summary>
    Public blntabClose As Boolean
    Public Property CounterTable As DataTable
    Public Property IsLocalCredential As Boolean
    Public Property lstVMSummary As List(Of String)

    Private totalPhysicalMemory As Double

    Dim _btnclk As String
    Dim dtHostInstance As DataTable
    Dim dtVMInstance As DataTable
    Dim HostInstanceCount As Integer
    Dim VMInstanceCount As Integer
    Dim HMemory As Integer
    Dim HProcessor As Integer
    Dim HNetwork As Integer
    Dim HStorage As Integer
    Dim VMMemory As Integer
    Dim VMProcessor As Integer

#End Region

#Region "Colunm Creation"
    ''' <summary>
    ''' WPF raises Loaded each time the control re-enters the visual tree. Because blnExist is reset
    ''' inside, the instance list, loading indicator and worker start happen once per arming of
    ''' blnExist.
    ''' </summary>
    Private Sub UserControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            ' The instance panel is collapsed in two cases: when objInstance is Nothing and when
            ' it is empty. It is bound only when it has at least one entry.
            If blnExist = True Then
                CboInstance.ItemsSource = Nothing
                If Not IsNothing(objInstance) Then
                    If objInstance.Count > 0 Then
                        CboInstance.ItemsSource = objInstance
                    Else
                        PnlInstance.Visibility = System.Windows.Visibility.Collapsed
                    End If
                Else
                    PnlInstance.Visibility = System.Windows.Visibility.Collapsed
                End If
                blnExist = False

                ' Hands this control's chart-style combo and chart panel to shared fields so code
                ' outside this class can reach them.
                SelectedCbItem = cboChartStyle
                pnlChart = pnlChartView


                ' The chart panel is disabled and the refresh button hidden while the loading
                ' indicator shows.
                pnlChart.IsEnabled = False
                btnRefreshInstance.Visibility = System.Windows.Visibility.Collapsed
                LoadingPanel.Visibility = System.Windows.Visibility.Visible
                ' Clearing before inserting leaves exactly one Loading control in the panel, even
                ' if setup runs again.
                LoadingPanel.Children.Clear()
                Dim objLoading As New Hyper_V_Suite_Controls.Loading()
                LoadingPanel.Children.Insert(0, objLoading)
                ' The worker is created only when absent. UserControl_Unloaded disposes it and
                ' sets it to Nothing, so a later load gets a fresh one.
                If IsNothing(objtmrBackGroundWorker) Then
                    objtmrBackGroundWorker = New BackgroundWorker
                End If
                ' BackgroundWorker.RunWorkerAsync throws InvalidOperationException if the worker
                ' is still busy. That exception lands in the catch below and is logged.
                objtmrBackGroundWorker.RunWorkerAsync()
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, animationType, "UserControl_Loaded")
        End Try
    End Sub


    ''' <summary>
    ''' Adds a tab whose content is a new JobPanelLiveMonitor. It then finds the ListView inside
    ''' that panel and gives it the four metric columns from HostListViewColumns.
    ''' </summary>
    Private Sub CreateHostTabItem(ByVal strHeaderItem As String, ByVal strTag As String, Optional ByVal blnSaveasPDF As Boolean = False)
        Dim tabNew As TabItem = Nothing
        Dim objgridview As GridView
        Dim objListView As ListView = New ListView
        objgridview = New GridView
        Try
            Dim objPanel As JobPanelLiveMonitor
            Dim strTabClickItem As String = strTag
            ' Builds one string from the invalid file-name and path characters plus the listed
            ' punctuation. The next line turns it into a single regex character class, and every
            ' match is stripped from the tag. Example: "Web,Srv (1)" becomes "WebSrv 1", and the
            ' space removal below gives the tab Name "WebSrv1". Header and Tag keep the unstripped
            ' text.
            Dim strFilter As String = String.Format("{0}{1}{2}", New String(Path.GetInvalidFileNameChars()), New String(Path.GetInvalidPathChars()), New String(New Char() {","c, "-"c, "."c, "("c, ")"c, "&"c, "#"c, "!"c, "*"c, "%"c, "^"c}))
            Dim rgx As New System.Text.RegularExpressions.Regex(String.Format("[{0}]", System.Text.RegularExpressions.Regex.Escape(strFilter)))
            strTabClickItem = rgx.Replace(strTabClickItem, "")

            tabNew = New TabItem
            objPanel = New JobPanelLiveMonitor
            ' The first panel made keeps the cards of every host and VM tab (mGloblive.vmHome).
            If IsNothing(vmHome) Then
                vmHome = objPanel
                vmHome.VMList = New System.Collections.ObjectModel.ObservableCollection(Of CounterReport)
                vmHome.TempVMList = New System.Collections.ObjectModel.ObservableCollection(Of CounterReport)
            End If
            With tabNew
                .Name = strTabClickItem.Replace(" ", "")
                .Visibility = System.Windows.Visibility.Visible
                .Header = strHeaderItem
                .Tag = strTag
                .Content = objPanel
                .VerticalAlignment = VerticalAlignment.Stretch
                .HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
                .VerticalContentAlignment = VerticalAlignment.Stretch
                .HorizontalContentAlignment = System.Windows.HorizontalAlignment.Stretch
            End With

            ' The new tab is selected right away, so SelectedItem in the loop below refers to it.
            tabLivePerformance.Items.Add(tabNew)
            tabLivePerformance.SelectedItem = tabNew


            ' Walks the new panel's children through late binding. If more than one ListView is
            ' present, the last one wins. If none is found, the columns go onto the detached
            ' GridView created above.
            For Each item In tabLivePerformance.SelectedItem.content.content.children
                If item.GetType().ToString() = "System.Windows.Controls.ListView" Then
                    objListView = CType(item, System.Windows.Controls.ListView)
                    ' TryCast yields Nothing when the view is not a GridView. HostListViewColumns
                    ' then fails on Columns, and that error is logged there.
                    objgridview = TryCast(item.view, GridView)
                End If
            Next


            HostListViewColumns(objgridview)

        Catch ex As Exception
            ' Errors in this method are shown to the user in a message box rather than written to
            ' the log.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds Memory, Processor, Network and Storage columns, each 450 wide. Each cell template key
    ''' is the style prefix (Column, Line or Bar) plus the metric plus "Template", for example "Line
    ''' Chart" with Network gives LineNetworkTemplate.
    ''' </summary>
    Private Sub HostListViewColumns(ByVal GridView As GridView)
        Dim gvColumn As GridViewColumn
        Dim TemplateColumn As DataTemplate

        Try
            ' Existing columns are cleared first, so calling this again after a style change does
            ' not duplicate them.
            If GridView.Columns.Count > 0 Then
                GridView.Columns.Clear()
            End If

            gvColumn = New GridViewColumn
            gvColumn.Header = "Memory"
            ' If the selected text matches none of the three styles, the Memory column gets no
            ' template. The later columns keep the empty DataTemplate created just before their
            ' checks.
            If cboChartStyle.SelectedValue.Content.ToString = "Column Chart" Then
                TemplateColumn = Resources("ColumnMemoryTemplate")
            ElseIf cboChartStyle.SelectedValue.Content.ToString = "Line Chart" Then
                TemplateColumn = Resources("LineMemoryTemplate")
            ElseIf cboChartStyle.SelectedValue.Content.ToString = "Bar Chart" Then
                TemplateColumn = Resources("BarMemoryTemplate")
            End If
            gvColumn.CellTemplate = TemplateColumn
            gvColumn.Width = 450
            GridView.Columns.Add(gvColumn)

            gvColumn = New GridViewColumn
            TemplateColumn = New DataTemplate
            gvColumn.Header = "Processor"
            If cboChartStyle.SelectedValue.Content.ToString = "Column Chart" Then
                TemplateColumn = Resources("ColumnProcessorTemplate")
            ElseIf cboChartStyle.SelectedValue.Content.ToString = "Line Chart" Then
                TemplateColumn = Resources("LineProcessorTemplate")
            ElseIf cboChartStyle.SelectedValue.Content.ToString = "Bar Chart" Then
                TemplateColumn = Resources("BarProcessorTemplate")
            End If
            gvColumn.CellTemplate = TemplateColumn
            gvColumn.Width = 450
            GridView.Columns.Add(gvColumn)

            gvColumn = New GridViewColumn
            TemplateColumn = New DataTemplate
            gvColumn.Header = "Network"
            If cboChartStyle.SelectedValue.Content.ToString = "Column Chart" Then
                TemplateColumn = Resources("ColumnNetworkTemplate")
            ElseIf cboChartStyle.SelectedValue.Content.ToString = "Line Chart" Then
                TemplateColumn = Resources("LineNetworkTemplate")
            ElseIf cboChartStyle.SelectedValue.Content.ToString = "Bar Chart" Then
                TemplateColumn = Resources("BarNetworkTemplate")
            End If
            gvColumn.CellTemplate = TemplateColumn
            gvColumn.Width = 450
            GridView.Columns.Add(gvColumn)

            gvColumn = New GridViewColumn
            TemplateColumn = New DataTemplate
            gvColumn.Header = "Storage"
            If cboChartStyle.SelectedValue.Content.ToString = "Column Chart" Then
                TemplateColumn = Resources("ColumnStorageTemplate")
            ElseIf cboChartStyle.SelectedValue.Content.ToString = "Line Chart" Then
                TemplateColumn = Resources("LineStorageTemplate")
            ElseIf cboChartStyle.SelectedValue.Content.ToString = "Bar Chart" Then
                TemplateColumn = Resources("BarStorageTemplate")
            End If
            gvColumn.CellTemplate = TemplateColumn
            gvColumn.Width = 450
            GridView.Columns.Add(gvColumn)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, animationType, "LoadColumnsIntoListView")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces Counterlist's view with a new GridView of counter rows. A fresh GridView is built
    ''' on every call, so the Clear check below never finds columns.
    ''' </summary>
    Private Sub HostCounterListViewColumns()
        Dim objgridview As New GridView
        Dim TemplateColumn As DataTemplate

        Try
            If objgridview.Columns.Count > 0 Then
                objgridview.Columns.Clear()
                objgridview.Columns.Clear()
            End If
            ' The Counter value stays bound but is hidden: its width is zero and its header uses
            ' hiddenStyle.
            Dim gvColumn = New GridViewColumn
            gvColumn.Header = "Counter"
            gvColumn.DisplayMemberBinding = New System.Windows.Data.Binding("Counter")
            gvColumn.HeaderContainerStyle = Resources("hiddenStyle")
            gvColumn.Width = 0
            objgridview.Columns.Add(gvColumn)

            gvColumn = New GridViewColumn
            gvColumn.Header = "Counter Name"
            gvColumn.DisplayMemberBinding = New System.Windows.Data.Binding("CounterName")
            objgridview.Columns.Add(gvColumn)

            gvColumn = New GridViewColumn
            gvColumn.Header = "Instance Name"
            gvColumn.DisplayMemberBinding = New System.Windows.Data.Binding("InstanceName")
            objgridview.Columns.Add(gvColumn)

            gvColumn = New GridViewColumn
            gvColumn.Header = "Value"
            ' Unlike the per-metric tab columns, "Column Chart" maps to the plain ChartTemplate
            ' key here.
            If cboChartStyle.SelectedValue.Content.ToString = "Column Chart" Then
                TemplateColumn = Resources("ChartTemplate")
            ElseIf cboChartStyle.SelectedValue.Content.ToString = "Line Chart" Then
                TemplateColumn = Resources("LineChartTemplate")
            ElseIf cboChartStyle.SelectedValue.Content.ToString = "Bar Chart" Then
                TemplateColumn = Resources("BarChartTemplate")
            End If
            gvColumn.CellTemplate = TemplateColumn
            gvColumn.Width = 450
            objgridview.Columns.Add(gvColumn)
            Counterlist.View = objgridview

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, animationType, "LoadHostColumnsIntoListView")
        End Try

    End Sub

    ''' <summary>
    ''' Same layout as HostCounterListViewColumns, with an extra hidden VMName column first, so each
    ''' row also carries its VM without showing it.
    ''' </summary>
    Private Sub VMCounterListViewColumns()
        Dim TemplateColumn As DataTemplate
        Dim objgridview = New GridView
        Try
            If objgridview.Columns.Count > 0 Then
                objgridview.Columns.Clear()
            End If

            Dim gvColumn = New GridViewColumn
            gvColumn.Header = "VM Name"
            gvColumn.DisplayMemberBinding = New System.Windows.Data.Binding("VMName")
            gvColumn.HeaderContainerStyle = Resources("hiddenStyle")
            gvColumn.Width = 0
            objgridview.Columns.Add(gvColumn)

            gvColumn = New GridViewColumn
            gvColumn.Header = "Counter"
            gvColumn.DisplayMemberBinding = New System.Windows.Data.Binding("Counter")
            gvColumn.HeaderContainerStyle = Resources("hiddenStyle")
            gvColumn.Width = 0
            objgridview.Columns.Add(gvColumn)

            gvColumn = New GridViewColumn
            gvColumn.Header = "Counter Name"
            gvColumn.DisplayMemberBinding = New System.Windows.Data.Binding("CounterName")
            objgridview.Columns.Add(gvColumn)

            gvColumn = New GridViewColumn
            gvColumn.Header = "Instance Name"
            gvColumn.DisplayMemberBinding = New System.Windows.Data.Binding("InstanceName")
            objgridview.Columns.Add(gvColumn)

            gvColumn = New GridViewColumn
            gvColumn.Header = "Value"
            If cboChartStyle.SelectedValue.Content.ToString = "Column Chart" Then
                TemplateColumn = Resources("ChartTemplate")
            ElseIf cboChartStyle.SelectedValue.Content.ToString = "Line Chart" Then
                TemplateColumn = Resources("LineChartTemplate")
            ElseIf cboChartStyle.SelectedValue.Content.ToString = "Bar Chart" Then
                TemplateColumn = Resources("BarChartTemplate")
            End If
            gvColumn.CellTemplate = TemplateColumn
            gvColumn.Width = 450
            objgridview.Columns.Add(gvColumn)
            Counterlist.View = objgridview
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, animationType, "LoadVMColumnsIntoListView")
        End Try
    End Sub

#End Region


    Private Sub UserControl_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' Order matters here: the timer first, then ClearChartCollection, then both workers.
            ' Each worker is set to Nothing after disposal, so the Nothing checks here and in
            ' UserControl_Loaded stay accurate.
            If blntabClose = True Then

                blnUnloaded = True

                If Not IsNothing(tmrUpdater) Then
                    ' The timer is stopped before ClearChartCollection so no further tick arrives. It is a
                    ' Windows Forms timer, so ticks run on this UI thread and cannot interleave
                    ' with this handler.
                    tmrUpdater.Stop()
                    tmrUpdater.Dispose()
                End If

                ClearChartCollection()

                If Not IsNothing(objBackGroundWorker) Then
                    objBackGroundWorker.Dispose()
                    objBackGroundWorker = Nothing
                End If

                If Not IsNothing(objtmrBackGroundWorker) Then
                    objtmrBackGroundWorker.Dispose()
                    objtmrBackGroundWorker = Nothing
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, animationType, "UserControl_Unloaded")
        End Try

    End Sub

    ''' <summary>
    ''' Uses Dispatcher.BeginInvoke for every UI step, so it can run on a worker thread. When
    ''' blnSaveasPDF is True, only data is gathered: no balloon tips, loading toggle or graph update
    ''' are queued.
    ''' </summary>
    Private Sub GetCounterFromHost(ByVal blnSaveasPDF As Boolean)
        Try
            Dim HostCounterTask, VMCounterTask As Task
            Try
                If Not blnSaveasPDF Then
                    ' Balloon tips are queued only before any tab panel has become vmHome.
                    If IsNothing(vmHome) Then
                        Dispatcher.BeginInvoke(New Action(AddressOf ShowBallonTips))
                    End If
                    ' ShowHideLoading is queued once before fetching and once after, so the
                    ' indicator toggles around the work.
                    Dispatcher.BeginInvoke(New Action(AddressOf ShowHideLoading))
                End If

                ' Which work runs depends on the two lists. If both have entries, host counters
                ' and the VM summary run as two parallel tasks. If only lstCounter has entries,
                ' only the host fetch runs, and if only lstVMSummary does, only the VM summary
                ' runs. If neither does, nothing is fetched, but the graph update is still queued.
                ' Because VB "And" does not short-circuit, both Count properties are always read.
                If lstVMSummary.Count > 0 And lstCounter.Count > 0 Then

                    HostCounterTask = Task.Factory.StartNew(Sub()
                                                                GetPerformanceCounterForHost(Not chartInitialized)
                                                            End Sub)
                    VMCounterTask = Task.Factory.StartNew(Sub()
                                                              GetVMSummary(lstSelectedVM, UserName, Password, blnSaveasPDF)
                                                          End Sub)
                    ' WaitAll blocks until both tasks finish. A failure in either arrives as an
                    ' AggregateException and is logged by the catch below, after which the graph
                    ' update still proceeds.
                    Task.WaitAll(HostCounterTask, VMCounterTask)
                ElseIf lstCounter.Count > 0 Then
                    GetPerformanceCounterForHost(Not chartInitialized)
                ElseIf lstVMSummary.Count > 0 Then
                    GetVMSummary(lstSelectedVM, UserName, Password, blnSaveasPDF)
                End If
            Catch ex As Exception
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, animationType, "GetCounterFromHost-PowerShell")
            End Try
            If blnSaveasPDF Then
            Else
                ' BeginInvoke queues these in order, so SetValueOnGraph runs before the second
                ' ShowHideLoading call on the UI thread.
                Dispatcher.BeginInvoke(New Action(AddressOf SetValueOnGraph))
                Dispatcher.BeginInvoke(New Action(AddressOf ShowHideLoading))
            End If

            chartInitialized = True
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, animationType, "GetCounterFromHost")
        End Try
    End Sub

#Region "Live Performance Report"

    ''' <summary>
    ''' Sets the value of the selected host to a local variable.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SelectedHost() As String
        Set(ByVal value As String)
            _selectedHost = value
        End Set
        Get
            Return _selectedHost
        End Get
    End Property

    Public Property SelectedVM() As String
        Set(ByVal value As String)
            _selectedVM = value
        End Set
        Get
            Return _selectedVM
        End Get
    End Property

    ''' <summary>
    ''' UserName and Password are read in GetCounterFromHost and passed with lstSelectedVM to
    ''' GetVMSummary.
    ''' </summary>
    Public Property UserName() As String
        Set(ByVal value As String)
            _username = value
        End Set
        Get
            Return _username
        End Get
    End Property

    ''' <summary>
    ''' Sets the value of the password to a local variable.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Password() As String
        Set(ByVal value As String)
            _password = value
        End Set
        Get
            Return _password
        End Get
    End Property

    ''' <summary>
    ''' Sets the Sample unit to other form.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SampleUnit() As String
        Set(ByVal value As String)
            _sampleUnit = value
        End Set
        Get
            Return _sampleUnit
        End Get
    End Property

    ''' <summary>
    ''' Sets the sample Interval to other form.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SampleInterVal() As Integer
        Set(ByVal value As Integer)
            _sampleInterval = value
        End Set
        Get
            Return _sampleInterval
        End Get
    End Property


    ''' <summary>
    ''' Each chart collection property hands out and replaces its backing field by reference. A
    ''' caller that sets one shares that same collection object with this control.
    ''' </summary>
    Public Property HMemoryStats As mGloblive.ChartCollection(Of PerfCounter)
        Set(ByVal value As mGloblive.ChartCollection(Of PerfCounter))
            _hostMemoryStats = value
        End Set
        Get
            Return _hostMemoryStats
        End Get
    End Property

    Public Property HProcessorStats As mGloblive.ChartCollection(Of PerfCounter)
        Get
            Return _hostProcessorStats
        End Get
        Set(ByVal value As mGloblive.ChartCollection(Of PerfCounter))
            _hostProcessorStats = value
        End Set
    End Property

    Public Property HNetworkStats As mGloblive.ChartCollection(Of PerfCounter)
        Get
            Return _hostNetworkStats
        End Get
        Set(ByVal value As mGloblive.ChartCollection(Of PerfCounter))
            _hostNetworkStats = value
        End Set
    End Property

    Public Property HStorageStats As mGloblive.ChartCollection(Of PerfCounter)
        Get
            Return _hostStorageStats
        End Get
        Set(ByVal value As mGloblive.ChartCollection(Of PerfCounter))
            _hostStorageStats = value
        End Set
    End Property

    ''' <summary>
    ''' The VM collections follow the same pattern as the host ones. VMSummaryStats is the fifth and
    ''' has no host counterpart.
    ''' </summary>
    Public Property VMMemoryStats As mGloblive.ChartCollection(Of PerfCounter)
        Set(ByVal value As mGloblive.ChartCollection(Of PerfCounter))
            _vmMemoryStats = value
        End Set
        Get
            Return _vmMemoryStats
        End Get
    End Property

    Public Property VMProcessorStats As mGloblive.ChartCollection(Of PerfCounter)
        Set(ByVal value As mGloblive.ChartCollection(Of PerfCounter))
            _vmProcessorStats = value
        End Set
        Get
            Return _vmProcessorStats
        End Get
    End Property

    Public Property VMNetworkStats As mGloblive.ChartCollection(Of PerfCounter)
        Get
            Return _vmNetworkStats
        End Get
        Set(ByVal value As mGloblive.ChartCollection(Of PerfCounter))
            _vmNetworkStats = value
        End Set
    End Property

    Public Property VMStorageStats As mGloblive.ChartCollection(Of PerfCounter)
        Get
            Return _vmStorageStats
        End Get
        Set(ByVal value As mGloblive.ChartCollection(Of PerfCounter))
            _vmStorageStats = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing here leaves _vmSummaryStats empty until something sets it again.
    ''' </summary>
    Public Property VMSummaryStats As mGloblive.ChartCollection(Of PerfCounter)
        Get
            Return _vmSummaryStats
        End Get
        Set(ByVal value As mGloblive.ChartCollection(Of PerfCounter))
            _vmSummaryStats = value
        End Set
    End Property

#End Region
End Class
