' Builds and drives a tree of scheduled monitoring tasks, their hosts and virtual machines, and
' starts live data loading for the selected task. Expanding a node tagged Task reads its host and
' VM lists through mGloblive.GetSelectedHosts, from a list file or a SQL database depending on
' ADConnectionManager.BackEndDatabase, and rebuilds its children either as host nodes with nested
' VM nodes or as VM nodes alone. Selecting a node passes NodeClicked to the UI dispatcher via a
' thread-pool task. NodeClicked uses NodeSelected to fill the shared TaskName, DHost and DVM
' state, then starts the shared BackgroundWorker, or replays itself once that worker finishes if
' it is busy. The node Tag strings Task, HOST and VM, together with the TextBlock inside each
' header, carry the data the handlers read back, and lstHost gathers the host and VM names met
' while building the tree.
Imports System.Management
Imports System.Windows

Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Threading.Tasks
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.mVariables
Imports System.ComponentModel

Partial Public Class LiveReport
    Inherits System.Windows.Controls.UserControl

    Private xr As System.Windows.Threading.DispatcherTimer
    Private xs As Boolean
    ''' <summary>
    ''' Interval in milliseconds for the updater timer that btnAddCounter_Click creates after a
    ''' successful customize dialog.
    ''' </summary>
    Private ScheduleIntervalMs As Double

    ''' <summary>
    ''' Appends one Task node under Node, with an icon and a TextBlock holding the task name side by
    ''' side in its header.
    ''' </summary>
    Private Sub AddTaskNode(ByVal Node As TreeViewItem, ByVal strTaskName As String, ByVal strTaskStatus As String)
        Dim tviParentTask As New TreeViewItem
        Dim tvpChildTask As TreeViewItem
        Dim txtParentTask As New TextBlock
        Dim spTemp As New StackPanel

        tvpChildTask = Nothing

        Try

            spTemp = New StackPanel
            spTemp.Orientation = Orientation.Horizontal

            txtParentTask = New TextBlock

            Dim Img As New Image()
            Img.Source = New BitmapImage(New Uri("/Images/HyperVSchedule.ico", UriKind.Relative))
            Img.Height = 15
            spTemp.Children.Add(Img)

            txtParentTask.Text = strTaskName
            ' The status rides on the TextBlock's Tag, and NodeSelected reads it back into
            ' TaskStatus.
            txtParentTask.Tag = strTaskStatus
            txtParentTask.Margin = New Thickness(4, 0, 0, 0)
            spTemp.Children.Add(txtParentTask)

            tviParentTask = New TreeViewItem
            tviParentTask.Header = spTemp
            ' This Task tag is the marker that ParentNode_Expanded and NodeSelected test before
            ' treating a node as a task.
            tviParentTask.Tag = "Task"
            tviParentTask.Margin = New Thickness(4)
            Node.Items.Add(tviParentTask)

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "FillTaskNode")
            ' Setting these locals to Nothing only drops the references; an item already added to
            ' Node stays in the tree.
            tviParentTask = Nothing
            txtParentTask = Nothing
            spTemp = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Mouse Expand Event
    ''' </summary>
    Private Sub ParentNode_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Rebuilds a task node's children from the schedule source each time it is expanded; nodes
        ' with any other tag are left alone.
        Dim tbtText As New TextBlock
        Dim ChkNode As New CheckBox
        Dim tnParentNode As New TreeViewItem
        Dim StpText As New StackPanel
        Dim tnChildNode As New TreeViewItem
        Dim strMainNode As String = ""
        Try
            Mouse.OverrideCursor = Cursors.Wait
            Dim strTaskName As String = ""

            Dim strSTaskOwner As String = ""
            ' Expanded is a routed event, so this handler also sees expansions of nested host
            ' nodes; OriginalSource is the item that actually expanded, and the Tag test limits
            ' rebuilding to task nodes. A source that is not a TreeViewItem makes DirectCast
            ' throw, which is logged.
            tnParentNode = DirectCast(e.OriginalSource, TreeViewItem)

            If tnParentNode.Tag = "Task" Then
                StpText = DirectCast(tnParentNode.Header, StackPanel)
                ' Children are cleared and rebuilt on every expansion, so they follow the current
                ' contents of the schedule source.
                tnParentNode.Items.Clear()
                Dim obj As Object
                ' If the header held several TextBlocks the last one would win; AddTaskNode puts
                ' exactly one there.
                For Each obj In StpText.Children
                    If obj.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        tbtText = obj
                        strMainNode = tbtText.Text
                    End If
                Next
                Dim objTask As New Hyper_V_Suite_Monitor_Analyzer.DataHandler
                Dim TaskHost As New Dictionary(Of String, String)
                Dim TaskVM As New Dictionary(Of String, String)
                Dim strHostIsSelected As String = ""
                ' IIf is a function, so both branches are evaluated: SingleSQLDbName is called
                ' even when BackEndDatabase is 0 and the ScheduleMonitor.lst path is used.
                mGloblive.GetSelectedHosts(IIf(ADConnectionManager.BackEndDatabase = 0, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), objTask.SingleSQLDbName("MonitorSchedule")), strMainNode, TaskHost, TaskVM, strHostIsSelected)
                ' Y means hosts were chosen for the task, so hosts become children with their VMs
                ' nested under them. Otherwise the VMs go straight under the task with an empty
                ' host name, and AddVmToTreeview takes each VM's host from the dictionary value.
                If strHostIsSelected = "Y" Then
                    If TaskHost.Count > 0 Then
                        AddHostToTreeview(tnParentNode, TaskHost, strMainNode, TaskVM)
                    End If
                Else
                    If TaskVM.Count > 0 Then
                        AddVmToTreeview(tnParentNode, TaskVM, strMainNode, "")
                    End If
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "ParentNode_Expanded")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fill Host node into Treeview
    ''' </summary>
    Private Sub AddHostToTreeview(ByVal NodeName As TreeViewItem, ByVal HostDict As Dictionary(Of String, String), ByVal strTaskName As String, ByVal VmDict As Dictionary(Of String, String))
        ' Adds one HOST node per HostDict entry under NodeName and fills each with the VMs whose
        ' host value matches that host name, ignoring case. It relies on NodeName being empty on
        ' entry, which ParentNode_Expanded ensures, because each new node is fetched back by the
        ' running index i.
        Dim ChkNode As CheckBox
        Dim tnChildNode As TreeViewItem
        Dim tnParentNode As TreeViewItem = Nothing
        Dim tbtText As New TextBlock
        Dim StpText As New StackPanel
        Dim tnEmptyNode As TreeViewItem = Nothing
        ChkNode = Nothing
        tnChildNode = Nothing
        Try
            Dim i As Integer
            Dim key As String
            Dim val As String
            i = 0
            For Each key In HostDict.Keys
                val = ""
                HostDict.TryGetValue(key, val)

                StpText = New StackPanel
                StpText.Orientation = Orientation.Horizontal
                tbtText = New TextBlock
                ChkNode = New CheckBox

                Dim Img As New Image()
                Img.Source = New BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                Img.Height = 15
                StpText.Children.Add(Img)

                ' Hosts enter lstHost with an empty value; a name already present, whether host or
                ' VM, keeps its existing entry.
                If Not lstHost.ContainsKey(key) Then
                    lstHost.Add(key, "")
                End If

                tbtText.Text = key
                tbtText.Tag = strTaskName
                StpText.Children.Add(tbtText)

                tnParentNode = New TreeViewItem
                tnEmptyNode = New TreeViewItem
                ' The placeholder child gives the host an expander. AddVmToTreeview clears it at
                ' once, so a host with no matching VMs ends up with no children.
                If VmDict.Count > 0 Then
                    tnParentNode.Items.Add(tnEmptyNode)
                End If
                tnParentNode.Header = StpText
                tnParentNode.Tag = "HOST"
                tnParentNode.Margin = New Thickness(4)
                NodeName.Items.Add(tnParentNode)
                tnChildNode = DirectCast(NodeName.Items(i), TreeViewItem)
                Dim HostVmDict As New Dictionary(Of String, String)
                ' Example: VmDict {vm1: HV01, vm2: hv01, vm3: HV02} gives host HV01 the VMs vm1
                ' and vm2, and vm3 goes under HV02. A VM whose host is not in HostDict appears
                ' under no host.
                For Each vmKey As String In VmDict.Keys
                    If String.Equals(VmDict(vmKey), key, StringComparison.OrdinalIgnoreCase) Then
                        HostVmDict.Add(vmKey, VmDict(vmKey))
                    End If
                Next
                AddVmToTreeview(tnChildNode, HostVmDict, strTaskName, key)
                i = i + 1
            Next

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "FillHostIntoTreeview")
        End Try
    End Sub

    ''' <summary>
    ''' Fill VMs into Treeview
    ''' </summary>
    Private Sub AddVmToTreeview(ByVal NodeName As TreeViewItem, ByVal VmDict As Dictionary(Of String, String), ByVal strTaskName As String, ByVal strHostName As String)
        ' Replaces NodeName's children with one VM leaf per VmDict entry. Each VM's TextBlock
        ' carries host|task in its Tag; with host HV01 and task Nightly the Tag is HV01|Nightly.
        Dim tnParentNode As TreeViewItem = Nothing
        Dim tbtText As New TextBlock
        Dim StpText As New StackPanel
        Dim tnEmptyNode As TreeViewItem = Nothing
        Dim ChkNode As CheckBox
        ChkNode = Nothing
        Try
            NodeName.Items.Clear()
            Dim key As String

            For Each key In VmDict.Keys
                Dim strVmHost As String = strHostName
                ' An empty strHostName means the caller passed VMs without a host level, so the
                ' host comes from the dictionary value for that VM.
                If ISEmpty(strVmHost) Then
                    VmDict.TryGetValue(key, strVmHost)
                End If

                StpText = New StackPanel
                StpText.Orientation = Orientation.Horizontal
                tbtText = New TextBlock
                ' The first entry for a name wins, so a VM whose name is already a host key keeps
                ' that key's empty value.
                If Not lstHost.ContainsKey(key) Then
                    lstHost.Add(key, strVmHost)
                End If
                Dim Img As New Image()
                Img.Source = New BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                Img.Height = 15
                StpText.Children.Add(Img)
                tbtText.Text = key
                tbtText.Tag = strVmHost & "|" & strTaskName
                tbtText.Margin = New Thickness(4, 0, 0, 0)
                StpText.Children.Add(tbtText)
                tnParentNode = New TreeViewItem
                tnEmptyNode = New TreeViewItem

                tnParentNode.Header = StpText
                tnParentNode.Tag = "VM"
                tnParentNode.Margin = New Thickness(4)
                NodeName.Items.Add(tnParentNode)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor", "FillHostIntoTreeview")
        End Try
    End Sub

    Private Sub ParentNode_Collapsed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Tasks are loaded only once. If FillTreeWithTasks fails, blnFormExist stays False, so the next
        ' collapse tries again.
        If Not blnFormExist Then
            ' tbcVertical is hidden before the attempt and stays hidden when loading fails; the
            ' message names the local machine from the COMPUTERNAME environment variable.
            tbcVertical.Visibility = Visibility.Collapsed
            If Not FillTreeWithTasks() Then
                MsgBox("Unable to load Scheduled Tasks for '" & Environ("COMPUTERNAME") & "'", MsgBoxStyle.Information, GStr_MsgCap)
                Exit Sub
            Else
                blnFormExist = True
            End If
        End If
    End Sub

    Private Sub LiveReport_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        xs = True
        If Not IsNothing(xr) Then
            xr.Stop()
        End If
        ' tmrUpdater is disposed but not set to Nothing, so later IsNothing checks in this class
        ' still find the disposed instance and stop and dispose it again.
        If Not IsNothing(tmrUpdater) Then
            tmrUpdater.Stop()
            tmrUpdater.Dispose()
        End If
    End Sub

    Private Sub tvwEnterPrise_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwEnterPrise.SelectedItemChanged
        Try
            ' And does not short-circuit, so both conditions are always evaluated; selecting
            ' ViewContent3 starts no loading.
            If tvwEnterPrise.Items.Count >= 1 And tvwEnterPrise.SelectedItem IsNot ViewContent3 Then
                Dim tvw As New TreeView()
                ' SelectedItemChanged is raised by the TreeView itself, so OriginalSource is the
                ' tree; any other source makes DirectCast throw, which is logged.
                tvw = DirectCast(e.OriginalSource, TreeView)
                txtMEssage.Visibility = Visibility.Collapsed
                tcMonitor.Visibility = Visibility.Collapsed
                If Not IsNothing(tmrUpdater) Then
                    tmrUpdater.Stop()
                    tmrUpdater.Dispose()
                End If
                ' The task runs TaskRun on the thread pool, and TaskRun only queues NodeClicked
                ' back onto the UI dispatcher, so loading starts after this handler has returned.
                Dim objTask As New Task(Sub() TaskRun(tvw))
                objTask.Start()
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "tvwEnterPrise_SelectedItemChanged")
        End Try
    End Sub
    ''' <summary>
    ''' Clear all ChartCollections
    ''' </summary>
    Private Sub ClearChartCollection()
        ' Each collection is checked separately so one that was never created does not block the
        ' rest; an exception from any Clear is logged and the remaining ones are skipped.
        Try
            If Not IsNothing(HMemoryStats) Then
                HMemoryStats.Clear()
            End If
            If Not IsNothing(HProcessorStats) Then
                HProcessorStats.Clear()
            End If
            If Not IsNothing(HNetworkStats) Then
                HNetworkStats.Clear()
            End If
            If Not IsNothing(HStorageStats) Then
                HStorageStats.Clear()
            End If
            If Not IsNothing(VMMemoryStats) Then
                VMMemoryStats.Clear()
            End If
            If Not IsNothing(VMProcessorStats) Then
                VMProcessorStats.Clear()
            End If
            If Not IsNothing(VMNetworkStats) Then
                VMNetworkStats.Clear()
            End If
            If Not IsNothing(VMStorageStats) Then
                VMStorageStats.Clear()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "ClearChartCollection")
        End Try
    End Sub

    Private Sub TaskRun(ByVal tvwNode As TreeView)
        Try
            ' WPF controls may only be touched on the thread that owns them, so NodeClicked is
            ' queued to this control's Dispatcher. BeginInvoke returns at once, and exceptions
            ' thrown inside NodeClicked are not caught here.
            Dispatcher.BeginInvoke(New Action(Sub() NodeClicked(tvwNode)))
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "TaskRun")
        End Try
    End Sub
    ''' <summary>
    ''' Select Node and fill Items
    ''' </summary>
    Private Sub NodeSelected(ByRef tvwNode As TreeView, ByRef IsDone As Boolean)
        ' Fills the shared TaskName, TaskStatus, DHost and DVM from the selected task and shows
        ' the host and VM grids that have data. IsDone becomes True only for a Task node; for
        ' other nodes it keeps the caller's value, and any exception sets it False.
        Dim StpText As New StackPanel
        Dim tbtText As New TextBlock
        Dim strHostIsSelected As String = ""
        Try
            Mouse.OverrideCursor = Cursors.Wait
            ' SelectedItem is typed Object, so Tag and Header are resolved late; a null selection
            ' throws here and is handled as a failure.
            If tvwNode.SelectedItem.Tag = "Task" Then
                StpText = DirectCast(tvwNode.SelectedItem.Header, StackPanel)
                Dim obj As Object
                For Each obj In StpText.Children
                    If obj.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        tbtText = obj
                        TaskName = tbtText.Text
                        TaskStatus = tbtText.Tag
                    End If
                Next

                Dim objMonitorDataHandler As New Hyper_V_Suite_Monitor_Analyzer.DataHandler
                Dim HostDict As New Dictionary(Of String, String)
                Dim VMDict As New Dictionary(Of String, String)

                mGloblive.GetSelectedHosts(IIf(ADConnectionManager.BackEndDatabase = 0, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), objMonitorDataHandler.SingleSQLDbName("MonitorSchedule")), TaskName, HostDict, VMDict, strHostIsSelected)
                ' DHost stays empty unless hosts were selected, while DVM always receives the VMs.
                ' The grid visibility below follows the raw dictionaries.
                DHost = New Dictionary(Of String, String)
                DVM = New Dictionary(Of String, String)

                If strHostIsSelected = "Y" Then
                    DHost = HostDict
                End If
                DVM = VMDict
                If HostDict.Count > 0 Then
                    dgHost.Visibility = Visibility.Visible
                Else
                    dgHost.Visibility = Visibility.Collapsed
                End If
                If VMDict.Count > 0 Then
                    dgVm.Visibility = Visibility.Visible
                Else
                    dgVm.Visibility = Visibility.Collapsed
                End If

                IsDone = True

            End If
        Catch ex As Exception
            IsDone = False
            WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "NodeSelected")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub
    Private Sub ReloadWhenWorkerDone(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' Removing itself first makes this a one-shot handler, so each busy deferral in
        ' NodeClicked replays only once. It reloads from tvwEnterPrise, so the replay uses
        ' whatever is selected when the worker finishes. RunWorkerCompleted arrives on the context
        ' captured by RunWorkerAsync, which is the UI thread here.
        RemoveHandler objBackGroundWorker.RunWorkerCompleted, AddressOf ReloadWhenWorkerDone
        NodeClicked(tvwEnterPrise)
    End Sub
    Public Sub NodeClicked(ByVal Node As TreeView)
        ' Loads the task selected in Node. It shows a loading spinner, resets the temporary report
        ' lists and runs the shared BackgroundWorker, or defers to ReloadWhenWorkerDone while a
        ' run is still in progress.
        Dim IsDone As Boolean = False
        Try
            If Not IsNothing(Node) Then
                NodeSelected(Node, IsDone)
                If IsDone Then
                    tbcVertical.Visibility = Visibility.Collapsed
                    Loadingtxt.Visibility = Visibility.Visible
                    Dim img As New Hyper_V_Suite_Controls.Loading
                    ' Clearing first keeps a single spinner in the panel across repeated clicks.
                    Loadingtxt.Children.Clear()
                    Loadingtxt.Children.Insert(0, img)
                    Loadingtxt.Visibility = Visibility.Visible
                    TempReportItem.Clear()
                    TempItem.Clear()
                    If IsNothing(objBackGroundWorker) Then
                        objBackGroundWorker = New System.ComponentModel.BackgroundWorker
                    ElseIf objBackGroundWorker.IsBusy Then
                        RemoveHandler objBackGroundWorker.RunWorkerCompleted, AddressOf ReloadWhenWorkerDone
                        AddHandler objBackGroundWorker.RunWorkerCompleted, AddressOf ReloadWhenWorkerDone
                        Exit Sub
                    Else
                        objBackGroundWorker.Dispose()
                    End If

                    ' Both lists are detached before the new run so rows from the previous task do
                    ' not show while it loads.
                    lstv2.ItemsSource = Nothing
                    lstv.ItemsSource = Nothing
                    objBackGroundWorker.RunWorkerAsync()
                Else
                    ' A non-task selection or a failed lookup empties both lists without starting
                    ' the worker.
                    lstv2.ItemsSource = Nothing
                    lstv.ItemsSource = Nothing
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "NodeClicked")
        End Try
    End Sub

    ''' <summary>
    ''' Add Counter Click Event.
    ''' </summary>
    Private Sub btnAddCounter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Opens the WCustomize dialog for the selected task and, when it succeeds, takes back the
        ' edited counter lists and restarts the updater timer.
        Dim IsDone As Boolean = False
        Try

            If tvwEnterPrise.Items.Count >= 1 And tvwEnterPrise.SelectedItem IsNot ViewContent3 Then
                NodeSelected(tvwEnterPrise, IsDone)
                If IsDone Then


                    Dim objWCustomize As New WCustomize
                    objWCustomize.TaskName = TaskName
                    objWCustomize.lstReport = lstReport
                    objWCustomize.HostName = SelectedHost
                    objWCustomize.VMName = SelectedVM
                    ' Only one set of counter lists is handed over; when both flags are set,
                    ' IS_RESOURCE_HOST wins.
                    If IS_RESOURCE_HOST Then
                        objWCustomize.lstHostMemory = lstHostMemory
                        objWCustomize.lstHostProcessor = lstHostProcessor
                        objWCustomize.lstHostNetwork = lstHostNetwork
                        objWCustomize.lstHostStorage = lstHostStorage

                    ElseIf IS_RESOURCE_VM Then
                        objWCustomize.lstVMMemory = lstVMMemory
                        objWCustomize.lstVMProcessor = lstVMProcessor
                        objWCustomize.lstVMStorage = lstVMStorage
                        objWCustomize.lstVMNetwork = lstVMNetwork
                    End If

                    objWCustomize.ShowDialog()
                    ' Success is read from blnDialogSucceed rather than from ShowDialog's return
                    ' value; when it is False the lists and the running timer are left as they
                    ' were.
                    Dim blnResult = objWCustomize.blnDialogSucceed
                    If blnResult Then
                        If IS_RESOURCE_HOST Then
                            lstHostMemory = objWCustomize.lstHostMemory
                            lstHostProcessor = objWCustomize.lstHostProcessor
                            lstHostNetwork = objWCustomize.lstHostNetwork
                            lstHostStorage = objWCustomize.lstHostStorage
                        ElseIf IS_RESOURCE_VM Then
                            lstVMMemory = objWCustomize.lstVMMemory
                            lstVMProcessor = objWCustomize.lstVMProcessor
                            lstVMStorage = objWCustomize.lstVMStorage
                            lstVMNetwork = objWCustomize.lstVMNetwork
                        End If

                        objWCustomize = Nothing


                        ' The updater is replaced only after a successful dialog: the old timer is
                        ' stopped and disposed, CallCollect(True) runs, then a new Windows Forms
                        ' timer starts.
                        If Not IsNothing(tmrUpdater) Then
                            tmrUpdater.Stop()
                            tmrUpdater.Dispose()
                        End If
                        CallCollect(True)
                        tmrUpdater = New System.Windows.Forms.Timer
                        ' Timer.Interval is an Integer, so the Double is converted on assignment;
                        ' a value below 1 makes the Windows Forms timer throw
                        ' ArgumentOutOfRangeException, which is caught and logged below.
                        tmrUpdater.Interval = ScheduleIntervalMs
                        tmrUpdater.Start()

                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "btnAddCounter_Click")

        End Try
    End Sub
    Private Sub AddCustomReport(ByVal StrReportName As String)
        ' Adds a hidden GenReport entry to TempItem for one of eight known report names, matched
        ' ignoring case and culture. Host and VM variants map to the same counter, so vm network
        ' and Host Network both add Counter Network; any other name adds nothing. TempItem is
        ' created on first use.
        If IsNothing(TempItem) Then
            TempItem = New List(Of GenReport)
        End If
        If String.Equals(StrReportName, "Host Memory", StringComparison.InvariantCultureIgnoreCase) Or String.Equals(StrReportName, "VM Memory", StringComparison.InvariantCultureIgnoreCase) Then
            Dim objItem As New GenReport
            objItem.Counter = "Memory"
            objItem.Visibility = Visibility.Collapsed
            TempItem.Add(objItem)
            objItem = Nothing
        ElseIf String.Equals(StrReportName, "Host Processor", StringComparison.InvariantCultureIgnoreCase) Or String.Equals(StrReportName, "VM Processor", StringComparison.InvariantCultureIgnoreCase) Then
            Dim objItem As New GenReport
            objItem.Counter = "Processor"
            objItem.Visibility = Visibility.Collapsed
            TempItem.Add(objItem)
            objItem = Nothing
        ElseIf String.Equals(StrReportName, "Host Network", StringComparison.InvariantCultureIgnoreCase) Or String.Equals(StrReportName, "VM Network", StringComparison.InvariantCultureIgnoreCase) Then
            Dim objItem As New GenReport
            objItem.Counter = "Network"
            objItem.Visibility = Visibility.Collapsed
            TempItem.Add(objItem)
            objItem = Nothing
        ElseIf String.Equals(StrReportName, "Host Storage", StringComparison.InvariantCultureIgnoreCase) Or String.Equals(StrReportName, "VM Storage", StringComparison.InvariantCultureIgnoreCase) Then
            Dim objItem As New GenReport
            objItem.Counter = "Storage"
            objItem.Visibility = Visibility.Collapsed
            TempItem.Add(objItem)
            objItem = Nothing
        End If
    End Sub

End Class
