' Drives a live Hyper-V monitoring report: a popup supplies the host, credentials, VMs, counters
' and sample interval, and a setup background worker then loads host and VM counters, draws the
' charts and starts the live timer. Each tick of that timer runs a second background worker until
' live monitoring is stopped. VM summary figures are read over WMI from a virtualization namespace
' chosen by the host's Windows version and passed one at a time to CollectVMSummary. That method
' keeps a figure only if the counter table has a matching host, VM and counter row, appends it to
' the shared summary collection and queues a chart refresh. Code on worker threads reaches the UI
' only through Dispatcher Invoke or BeginInvoke.
Imports System.ComponentModel
Imports System.Management
Imports System.Threading
Imports System.Windows.Threading
Imports Hyper_V_Suite_Common
Imports Hyper_V_Monitor_Analyzer
Imports HyperVCommonUtilities
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Pelvera.Windows.Management
Imports Pelvera.Windows.Application
Imports mGloblive.home
Imports System.Management.Automation

Partial Public Class MointorReport
    Inherits System.Windows.Controls.UserControl

    Private WithEvents tmrUpdater As System.Windows.Forms.Timer 'the timer for live data collection
    ''' <summary>
    ''' Run once on every tick of tmrUpdater; created on the first tick and reused after that.
    ''' </summary>
    Private WithEvents objBackGroundWorker As BackgroundWorker
    ''' <summary>
    ''' Runs the setup pass (objtmrBackGroundWorker_DoWork) after the popup is confirmed in
    ''' btnAddCounter_Click.
    ''' </summary>
    Private WithEvents objtmrBackGroundWorker As BackgroundWorker
    ''' <summary>
    ''' Read on every timer tick; once True, the next tick stops and disposes the timer.
    ''' </summary>
    Private boolStopLive As Boolean
    ''' <summary>
    ''' Passed to every ChartCollection created here and used as the number of back-filled points in
    ''' InitalizeVM.
    ''' </summary>
    Private intDuration As Integer
    ''' <summary>
    ''' Set to False when the counters change; tab selection changes are handled only while it is
    ''' True.
    ''' </summary>
    Private ISLoad2 As Boolean

    'public declaration
    Public DCounterList As Dictionary(Of String, String) 'the list of the requird counters selected by the user

    ''' <summary>
    ''' Sample interval in milliseconds, filled by CalculateSampleInterval from SampleInterVal and
    ''' SampleUnit.
    ''' </summary>
    Private IntSampleInterval As Double
    ''' <summary>
    ''' Comma-separated names of the selected VMs, built up one name at a time while LoadVMCounters
    ''' runs.
    ''' </summary>
    Private strVMList As String
    ''' <summary>
    ''' Counter instances chosen in the popup and bound as the ItemsSource of Counterlist.
    ''' </summary>
    Public objInstance As List(Of CounterInstance)

#Region "Methods to Collect and insert into Perf counter collection"

    ''' <summary>
    ''' Pre-fills the chart collection for one VM category with intDuration placeholder points, one
    ''' second apart, ending one second before dtCollected. The collection is created on first use,
    ''' and a category name not listed in the Select adds nothing.
    ''' </summary>
    Private Sub InitalizeVM(ByVal hostname As String, ByVal categoryname As String, ByVal countername As String, ByVal instance As String, ByVal dtCollected As DateTime)
        Dim CollectDayTimeNow As DateTime 'strores the date time stamp to display in proper format for the records collected
        Dim i As Integer 'variable used in reaping loop
        Try

            'create one counter collection for each type of counter
            'we have eight different counter VM Memory,VM Processor,VM Network,VM Storage,Host Memory,Host Processor,Host Network,Host Storage
            'instead of creating one collection for each separately, we create single collection

            CollectDayTimeNow = dtCollected
            Select Case categoryname
                Case "VM Memory"
                    If IsNothing(VMMemoryStats) Then
                        VMMemoryStats = New ChartCollection(Of PerfCounter)(intDuration)
                    End If
                    ' Example: with intDuration 3 and dtCollected at 10:00:05, points are added at
                    ' 10:00:04, 10:00:03 and 10:00:02, in that order.
                    For i = 0 To intDuration - 1

                        CollectDayTimeNow = CollectDayTimeNow.AddSeconds(-1)

                        If dtCollected = CollectDayTimeNow Then
                            Continue For
                        End If

                        ' Memory and processor placeholders set ByteCount to 0 explicitly; the
                        ' network and storage placeholders below leave it unset.
                        VMMemoryStats.AddItem(New PerfCounter() With {.Timestamp = CollectDayTimeNow, .ByteCount = 0, .HostName = hostname, .Counter = countername, .InstanceName = instance})

                    Next

                Case "VM Processor"
                    If IsNothing(VMProcessorStats) Then
                        VMProcessorStats = New ChartCollection(Of PerfCounter)(intDuration)
                    End If
                    For i = 0 To intDuration - 1

                        CollectDayTimeNow = CollectDayTimeNow.AddSeconds(-1)

                        If dtCollected = CollectDayTimeNow Then
                            Continue For
                        End If

                        VMProcessorStats.AddItem(New PerfCounter() With {.Timestamp = CollectDayTimeNow, .ByteCount = 0, .HostName = hostname, .Counter = countername, .InstanceName = instance})

                    Next

                Case "VM Network"
                    If IsNothing(VMNetworkStats) Then
                        VMNetworkStats = New ChartCollection(Of PerfCounter)(intDuration)
                    End If
                    For i = 0 To intDuration - 1

                        CollectDayTimeNow = CollectDayTimeNow.AddSeconds(-1)

                        If dtCollected = CollectDayTimeNow Then
                            Continue For
                        End If

                        VMNetworkStats.AddItem(New PerfCounter() With {.Timestamp = CollectDayTimeNow, .HostName = hostname, .Counter = countername, .InstanceName = instance})

                    Next

                Case "VM Storage"
                    If IsNothing(VMStorageStats) Then
                        VMStorageStats = New ChartCollection(Of PerfCounter)(intDuration)
                    End If
                    For i = 0 To intDuration - 1

                        CollectDayTimeNow = CollectDayTimeNow.AddSeconds(-1)

                        If dtCollected = CollectDayTimeNow Then
                            Continue For
                        End If

                        VMStorageStats.AddItem(New PerfCounter() With {.Timestamp = CollectDayTimeNow, .HostName = hostname, .Counter = countername, .InstanceName = instance})

                    Next

            End Select

        Catch ex As Exception
            ' Any failure is logged and the points already added stay in the collection.
            WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "InitalizeVM")
        End Try
    End Sub

    ''' <summary>
    ''' Reads summary figures for each VM in lstVMNames from SelectedHost and records the ones named
    ''' in lstVMSummary through CollectVMSummary. Memory figures come first, then processor and
    ''' memory demand, then disk sizes. A failure while connecting is logged and no VM is processed.
    ''' </summary>
    Private Sub GetVMSummaryInformation(ByVal lstVMNames As List(Of String), ByVal username As String, ByVal password As String, ByVal ISLocalCredential As Boolean)

        Dim IsVM60 As Boolean
        Dim HyperVScope As ManagementScope = Nothing
        Dim Path As ManagementPath = Nothing
        Dim GuestName As String = String.Empty
        Dim VM_ID As String = String.Empty
        Dim IpAddress As String = String.Empty
        Dim MacAddress As String = String.Empty
        Dim Heartbeatvalue As Integer = 0

        Dim EnabledState As UInt16 = 0
        Dim ProcessorCount As UInt16 = 0
        Dim CollectDayTimeNow As DateTime

        Dim strCPUUsage As UInt64
        Dim strAssignedMemory As UInt64
        Dim strMemoryDemand As UInt64
        Dim strMemoryPressure As UInt64

        Dim PowerState As Boolean

        Try

            Dim OSversion As String = String.Empty
            OSversion = Hyper_V_Suite_Common.mGlob.GetWindowsVersion(SelectedHost, username, password)
            ' Hosts reporting 6.0 or 6.1 use root\virtualization and every other version uses
            ' root\virtualization\v2; IsVM60 is True only for the v2 namespace and selects the
            ' disk query used later.
            If OSversion.StartsWith("6.0") Or OSversion.StartsWith("6.1") Then
                HyperVScope = New ManagementScope("\\" & SelectedHost & "\root\virtualization")
                IsVM60 = False
            Else
                HyperVScope = New ManagementScope("\\" & SelectedHost & "\root\virtualization\v2")
                IsVM60 = True
            End If

            ' Credentials are set only when both are given and the host is not this machine,
            ' because WMI refuses explicit credentials on local connections.
            If Not String.IsNullOrEmpty(username) And Not String.IsNullOrEmpty(password) And Not SelectedHost.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                HyperVScope.Options.Username = username
                HyperVScope.Options.Password = password
            End If

            HyperVScope.Connect()
            If HyperVScope.IsConnected Then
                For Each SelectedVM As String In lstVMNames
                    ' One timestamp per VM, so every figure recorded for that VM in this pass
                    ' shares the same time.
                    CollectDayTimeNow = DateTime.Now


                    Dim vms() As String = {SelectedVM}
                    ' These outputs are reset for each VM so that no value from the previous VM
                    ' can be recorded for this one.
                    strCPUUsage = 0
                    strAssignedMemory = 0
                    strMemoryDemand = 0
                    ProcessorCount = 0
                    strMemoryPressure = 0
                    VM_ID = ""

                    ' Fills strCPUUsage, strAssignedMemory and strMemoryDemand by reference and
                    ' records the start-up, minimum and maximum memory figures itself.
                    GetVMMemoryInformation(HyperVScope, lstVMSummary, SelectedVM, strCPUUsage, strAssignedMemory, strMemoryDemand, CollectDayTimeNow, ISLocalCredential)

                    ' A failure in the summary figures is logged here so the disk sizes below
                    ' are still collected for this VM.
                    Try

                        ' After this call the code reads ProcessorCount, VM_ID and MacAddress as
                        ' the sources for the figures recorded below.
                        VMSummaryInformation.GetSummaryInformation(vms, HyperVScope, "", "", "", VM_ID, MacAddress, IpAddress, Heartbeatvalue, EnabledState, ProcessorCount, "")


                        If lstVMSummary.Contains("CPU Usage %") Then
                            ' The processor count returned above is the value recorded under "CPU
                            ' Usage %".
                            CollectVMSummary(SelectedHost, SelectedVM, "CPU Usage %", "", ProcessorCount, CollectDayTimeNow, ISLocalCredential)

                        End If
                        If lstVMSummary.Contains("Assigned Memory (MB)") Then
                            ' The text in VM_ID is converted to a number for "Assigned Memory
                            ' (MB)"; if it is not numeric the conversion throws, the remaining
                            ' figures in this block are skipped, and the failure is logged.
                            CollectVMSummary(SelectedHost, SelectedVM, "Assigned Memory (MB)", "", Convert.ToDouble(VM_ID), CollectDayTimeNow, ISLocalCredential)
                        End If
                        If lstVMSummary.Contains("Memory Demand (MB)") Then
                            Try
                                ' Example: VM_ID "2048" and MacAddress "25" give 2048 * (100 - 25)
                                ' / 100 = 1536. If either conversion fails, the reset value 0 is
                                ' recorded.
                                strMemoryPressure = CDbl(VM_ID) * (100 - CDbl(MacAddress)) / 100
                            Catch ex As Exception
                            End Try

                            CollectVMSummary(SelectedHost, SelectedVM, "Memory Demand (MB)", "", strMemoryPressure, CollectDayTimeNow, ISLocalCredential)
                        End If

                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "GetVMSummaryInformation")
                    End Try

                    ' Disk sizes are collected outside the inner Try, so they are still read when
                    ' the summary block fails.
                    If lstVMSummary.Contains("Maximum Disk Size (GB)") Or lstVMSummary.Contains("Current Disk Size (GB)") Then
                        GetVMHardDiskInformation(HyperVScope, IsVM60, SelectedVM, lstVMSummary, CollectDayTimeNow, ISLocalCredential)
                    End If


                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "GetVMSummaryInformation")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Lists the virtual hard disks of one VM, using the query set that matches the namespace, and
    ''' records each disk's maximum and current size in GB, with the disk path as the instance name.
    ''' </summary>
    Private Sub GetVMHardDiskInformation(ByVal HyperVScope As ManagementScope, ByVal IsVM60 As Boolean, ByVal strSelectedVM As String, ByVal lstVMSummary As List(Of String), ByVal dtcollect As DateTime, ByVal ISLocalCredential As Boolean)

        Dim lstVirtualHardDiskpath As List(Of String) = Nothing
        Dim HardDiskPath As String = ""
        Dim BlockSize As Long
        Dim FileSize As Long

        Try
            If IsVM60 Then

                VMSummaryInformation.GetvirtualHardDiskPath(strSelectedVM, HyperVScope, lstVirtualHardDiskpath)


                ' If no path list is returned, the For Each throws on Nothing, and the exception
                ' is caught and logged.
                For Each VirtualHardDiskPath As String In lstVirtualHardDiskpath

                    VMSummaryInformation.GetVirtualHardDiskSettings(strSelectedVM, HyperVScope, VirtualHardDiskPath, HardDiskPath, "", "", "", BlockSize, "", FileSize)

                    If lstVMSummary.Contains("Maximum Disk Size (GB)") Then
                        If BlockSize <> 0 Then
                            ' Bytes become GB by dividing by 2^30, and the quotient is rounded to
                            ' a whole number when stored back in the Long. Example: 42949672960 /
                            ' 1073741824 = 40.
                            BlockSize = BlockSize / 1073741824
                        End If
                        CollectVMSummary(SelectedHost, strSelectedVM, "Maximum Disk Size (GB)", HardDiskPath, BlockSize, dtcollect, ISLocalCredential)
                    End If

                    If lstVMSummary.Contains("Current Disk Size (GB)") Then
                        If FileSize <> 0 Then
                            FileSize = FileSize / 1073741824
                        End If
                        CollectVMSummary(SelectedHost, strSelectedVM, "Current Disk Size (GB)", HardDiskPath, FileSize, dtcollect, ISLocalCredential)
                    End If

                Next

            Else

                ' Used for hosts on the older root\virtualization namespace; the sizes are
                ' converted and recorded in the same way as above.
                VMSummaryInformation.GetVirtualHardDiskPathforV(strSelectedVM, HyperVScope, lstVirtualHardDiskpath)

                For Each VirtualHardDiskPath As String In lstVirtualHardDiskpath
                    VMSummaryInformation.GetVirtualHardDiskInfoForV(strSelectedVM, HyperVScope, VirtualHardDiskPath, HardDiskPath, "", "", "", BlockSize, "", FileSize)

                    If lstVMSummary.Contains("Maximum Disk Size (GB)") Then
                        If BlockSize <> 0 Then
                            BlockSize = BlockSize / 1073741824
                        End If
                        CollectVMSummary(SelectedHost, strSelectedVM, "Maximum Disk Size (GB)", HardDiskPath, BlockSize, dtcollect, ISLocalCredential)
                    End If
                    If lstVMSummary.Contains("Current Disk Size (GB)") Then
                        If FileSize <> 0 Then
                            FileSize = FileSize / 1073741824
                        End If
                        CollectVMSummary(SelectedHost, strSelectedVM, "Current Disk Size (GB)", HardDiskPath, FileSize, dtcollect, ISLocalCredential)
                    End If

                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "GetVMHardDiskInformation")
        End Try
    End Sub

    ''' <summary>
    ''' Reads one VM's memory settings and hands CPUUsage, AssignedMemory and AssignedMemory_minimum
    ''' back to the caller by reference. It also records whichever memory figures lstVMSummary asks
    ''' for, all stamped with tmouvice.
    ''' </summary>
    Private Sub GetVMMemoryInformation(ByVal HyperVScope As ManagementScope, ByVal lstVMSummary As List(Of String), ByVal VMName As String, ByRef CPUUsage As UInt64, ByRef AssignedMemory As UInt64, ByRef AssignedMemory_minimum As UInt64, ByVal tmouvice As System.DateTime, ByVal ISLocalCredential As Boolean)
        Dim vms() As String = Nothing
        Dim DynamicMemory As Boolean = False
        Dim StartupRAM As UInt32 = 0
        Dim MinimumRAM As UInt32 = 0
        Dim MemoryUsage As String = String.Empty
        Try

            vms = {VMName}


            VMSummaryInformation.GetMemoryInformation(vms, HyperVScope, CPUUsage, AssignedMemory, AssignedMemory_minimum, DynamicMemory, MinimumRAM, StartupRAM, MemoryUsage)

            If lstVMSummary.Contains("Start Up Memory (MB)") Then
                ' Start-up memory is recorded from AssignedMemory_minimum, minimum memory from
                ' AssignedMemory and maximum memory from CPUUsage, as returned by
                ' GetMemoryInformation.
                CollectVMSummary(SelectedHost, VMName, "Start Up Memory (MB)", "", AssignedMemory_minimum, tmouvice, ISLocalCredential)
            End If
            If lstVMSummary.Contains("Minimum Memory (MB)") Then
                CollectVMSummary(SelectedHost, VMName, "Minimum Memory (MB)", "", AssignedMemory, tmouvice, ISLocalCredential)
            End If
            If lstVMSummary.Contains("Maximum Memory (MB)") Then
                CollectVMSummary(SelectedHost, VMName, "Maximum Memory (MB)", "", CPUUsage, tmouvice, ISLocalCredential)
            End If


        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "GetVMMemoryInformation")
        End Try
    End Sub

    ''' <summary>
    ''' Appends one summary value for a VM counter and queues a chart redraw. The value is kept only
    ''' when CounterTable holds a row for this host, VM and counter, so figures the user did not
    ''' select are dropped.
    ''' </summary>
    Private Sub CollectVMSummary(ByVal strhostname As String, ByVal vmname As String, ByVal countername As String, ByVal InstanceName As String, ByVal countervalue As Double, ByVal Collectiontime As DateTime, ByVal islocalcredential As Boolean)
        Dim FilterCriteria As String = String.Empty 'Filter criteria for selecting the records from datatabable

        Dim tempSummaryStats As List(Of String)
        Dim SummaryCounterValue As ChartCollection(Of PerfCounter)
        Dim SummaryStats As PerfCounter
        Dim CurrentStats As PerfCounter

        Dim CounterTableRows() As DataRow = Nothing

        Try
            Try

                'Create chart collection for summary stats object
                If IsNothing(VMSummaryStats) Then
                    ' The shared summary collection is created once and then grows on every call.
                    VMSummaryStats = New ChartCollection(Of PerfCounter)(intDuration)
                End If
                tempSummaryStats = New List(Of String)
                SummaryCounterValue = New ChartCollection(Of PerfCounter)(intDuration)
                SummaryStats = New PerfCounter

                ' Values are wrapped by Quotes so that DataTable.Select treats them as string
                ' literals. For example, it produces HostName = 'H1' And VMName = 'VM1' And
                ' CounterVariable ='CPU Usage %'.
                FilterCriteria = "HostName = " & Quotes(strhostname) & " And VMName = " & Quotes(vmname) & " And CounterVariable =" & Quotes(countername)
                CounterTableRows = CounterTable.Select(FilterCriteria)


                If Not IsNothing(CounterTableRows) Then
                    If CounterTableRows.Length > 0 Then

                        ' Loads the points already stored for this VM, counter and instance into
                        ' SummaryCounterValue before the new point is appended.
                        GetVMStats(countername, "VM Summary", vmname, InstanceName, SummaryCounterValue)

                        ' The point takes its time label from the collection time, so all figures
                        ' from one VM pass share one label.
                        CurrentStats = SummaryStats.Generate(countervalue, Collectiontime.ToLongTimeString)

                        CurrentStats.Counter = countername
                        ' The VM name is stored in HostName, which is the field used to tell
                        ' points of different VMs apart in the summary collection.
                        CurrentStats.HostName = vmname
                        CurrentStats.InstanceName = InstanceName

                        VMSummaryStats.AddItem(CurrentStats)
                        SummaryCounterValue.Add(CurrentStats)
                        ' Both branches queue the same redraw. BeginInvoke hands SetValueOnGraph
                        ' to the UI thread without blocking this worker thread.
                        If islocalcredential Then
                            ' The chart refresh is queued on the UI thread without waiting.
                            Me.Dispatcher.BeginInvoke(New Action(AddressOf SetValueOnGraph))

                        Else
                            Me.Dispatcher.BeginInvoke(New Action(AddressOf SetValueOnGraph))

                        End If

                    End If
                End If

            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "CollectVMMemory")
            End Try
        Finally
        End Try

    End Sub

    'Collects data on each tick of the timer unless the live monitoring is stopped
    Private Sub tmrUpdater_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrUpdater.Tick
        Try
            ' Each tick starts one run of objBackGroundWorker; if the previous run is still busy,
            ' RunWorkerAsync throws and the tick is only logged.
            If Not boolStopLive Then
                If IsNothing(objBackGroundWorker) Then
                    objBackGroundWorker = New BackgroundWorker
                End If
                objBackGroundWorker.RunWorkerAsync()
            Else
                ' The timer is disposed here, so a later start of live monitoring needs a new
                ' timer instance.
                tmrUpdater.Stop()
                tmrUpdater.Dispose()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "tmrUpdater_Tick")
        End Try
    End Sub

    'Sub to calculate i value or duration value
    Private Sub CalculateSampleInterval(ByVal i As Integer, ByVal Unit As String, ByRef IntSampleInterval As Double)
        ' Converts a count and unit into milliseconds. Example: 5 with "Minutes" gives 300000. Any
        ' other unit leaves the passed value unchanged.
        Select Case Unit
            Case "Seconds"
                IntSampleInterval = TimeSpan.FromSeconds(Convert.ToDouble(i)).TotalMilliseconds
            Case "Minutes"
                IntSampleInterval = TimeSpan.FromMinutes(Convert.ToDouble(i)).TotalMilliseconds
            Case "Hours"
                IntSampleInterval = TimeSpan.FromHours(Convert.ToDouble(i)).TotalMilliseconds
        End Select
    End Sub

#End Region

#Region "Events"

    Private Sub objBackGroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles objBackGroundWorker.DoWork
        Try
            ' Runs on the worker thread at each tick, with True marking live collection as active.
            ShowOrHideLiveStatus(True)
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "objBackGroundWorker_DoWork")
        End Try
    End Sub

    'Opens the Sample Rate window and allow user to select the Counter Name, Instance, VM Required for monitoring
    ''' <summary>
    ''' Opens the Sample Rate popup window and allows user to change the time interval
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>When user pressed the Change Counter Image at the left top corner of the Live monitor report window this event is fired profided the Live monitoring is started
    ''' </remarks>
    Private Sub btnAddCounter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim LiveWindowobj As New LiveWindow
            LiveWindowobj.Owner = System.Windows.Window.GetWindow(Me)

            ' The flag starts as True, so closing the popup without confirming leaves it True and
            ' nothing below runs.
            LiveWindowobj.blnDialogCancelled = True
            LiveWindowobj.btnAdd.IsEnabled = False
            LiveWindowobj.blnAdd = True
            LiveWindowobj.SelectedHost = Me.SelectedHost
            LiveWindowobj.UserName = Me.UserName
            LiveWindowobj.Password = Me.Password
            LiveWindowobj.hostVMlist = Me.lstVM
            LiveWindowobj.CounterTable = Me.CounterTable
            LiveWindowobj.Intervals = Me.SampleInterVal
            LiveWindowobj.Units = Me.SampleUnit
            ' The popup takes this flag as the text "True" or "False" and returns it in the same
            ' form.
            If IsLocalCredential Then
                LiveWindowobj.ISLocalCredential = "True"
            Else
                LiveWindowobj.ISLocalCredential = "False"
            End If


            LiveWindowobj.ShowDialog()

            If Not LiveWindowobj.blnDialogCancelled Then

                'Cancel the Old Background worker

                'Get the Selected Host,Counter,VM,Counter variables from the Select Counter popup

                Me.SelectedHost = LiveWindowobj.SelectedHost 'assign back changed selectedhost
                ' Every selection made in the popup replaces the current one before collection
                ' restarts.
                Me.DCounterList = LiveWindowobj.lstCounterName
                Me.Password = LiveWindowobj.Password
                Me.UserName = LiveWindowobj.UserName
                Me.lstCounter = LiveWindowobj.lstCounter
                Me.lstSelectedVM = LiveWindowobj.lstSelectedVM
                Me.lstVMSummary = LiveWindowobj.lstVMSummary
                Me.SampleInterVal = LiveWindowobj.Intervals
                Me.SampleUnit = LiveWindowobj.Units
                Me.lstVM = LiveWindowobj.hostVMlist
                Me.objInstance = LiveWindowobj.objInstance

                If LiveWindowobj.ISLocalCredential = "True" Then
                    Me.IsLocalCredential = True
                Else
                    Me.IsLocalCredential = False
                End If
                Me.CounterTable = LiveWindowobj.CounterTable

                'Stops the Timer which is used to collect data after each time interval and cancel the running Background worker 
                'Clears already existing ItemSource of CounterTable and assigns  new ItemSource

                If Not IsNothing(tmrUpdater) Then
                    ' The old timer is stopped so it cannot start new collection runs against the
                    ' replaced settings.
                    tmrUpdater.Stop()
                    tmrUpdater.Dispose()
                End If
                If Not IsNothing(objBackGroundWorker) Then
                    ' CancelAsync only sets CancellationPending, so a run already in progress
                    ' continues until its DoWork handler returns.
                    objBackGroundWorker.WorkerSupportsCancellation = True
                    If objBackGroundWorker.IsBusy Then
                        objBackGroundWorker.CancelAsync()
                        objBackGroundWorker.Dispose()
                    End If
                End If

                ' Setting the source to Nothing first makes the list rebind even when objInstance
                ' is the same object as before.
                Me.Counterlist.ItemsSource = Nothing ' Clears already existing ItemSource
                Me.Counterlist.ItemsSource = Me.objInstance ' Assigns new itemsource powered by chnaged hostname,counters,instance,resource intervals
                ' Tab selection changes are ignored until loading has finished again.
                Me.ISLoad2 = False
                Me.helpLiveMonitor.Items.Clear()

                mGloblive.home.TempList.Clear()
                ' The live indicator is hidden and a Loading control is shown in the wait panel
                ' while the setup worker runs.
                Me.img_live.Visibility = Visibility.Collapsed
                Me.mpnlWait.Visibility = System.Windows.Visibility.Visible
                Me.mpnlWait.Children.Clear()
                Dim objLoading As Hyper_V_Suite_Controls.Loading = New Hyper_V_Suite_Controls.Loading()
                Me.mpnlWait.Children.Insert(0, objLoading)

                If IsNothing(objtmrBackGroundWorker) Then
                    objtmrBackGroundWorker = New BackgroundWorker
                End If

                'Dont remove it....
                If Not IsNothing(objtmrBackGroundWorker) Then
                    objtmrBackGroundWorker.Dispose()
                End If

                ' Starts objtmrBackGroundWorker_DoWork, which rebuilds the counters and charts and
                ' starts a new live timer.
                objtmrBackGroundWorker.RunWorkerAsync()

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "btnAddCounter_Click")
        Finally

        End Try

    End Sub

    'Calls the specify chart according to selection of chart option from combo box
    Private Sub cboChartStyle_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            ' The chart is rebuilt through the dispatcher queue, after the selection change has
            ' finished.
            Me.Dispatcher.BeginInvoke(New Action(AddressOf Perfmon))

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "cboChartStyle_SelectionChanged")
        End Try
    End Sub

    Private Sub Thumb_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        Dim Height As Double
        Dim Width As Double

        Try
            ' The Canvas to resize is stored in the thumb's Tag.
            Dim canvasThumb As Controls.Primitives.Thumb = CType(sender, Controls.Primitives.Thumb)
            Dim DragItem As Controls.Canvas = CType(canvasThumb.Tag, Controls.Canvas)
            If Not IsNothing(canvasThumb.Tag) Then

                If Width >= 0 And Height >= 0 Then
                    ' New size is the current size plus the drag delta, clamped at 0. Example:
                    ' width 200 with a horizontal change of -250 gives -50, so the width is set to
                    ' 0.
                    Height = DragItem.Height + e.VerticalChange
                    Width = DragItem.Width + e.HorizontalChange
                    If Width < 0 Then
                        DragItem.Width = 0
                    Else
                        DragItem.Width = Width
                    End If

                    If Height < 0 Then
                        DragItem.Height = 0
                    Else
                        DragItem.Height = Height
                    End If

                    ' The thumb moves by the full delta even when the size was clamped.
                    Canvas.SetLeft(canvasThumb, Canvas.GetLeft(canvasThumb) + e.HorizontalChange)
                    Canvas.SetTop(canvasThumb, Canvas.GetTop(canvasThumb) + e.VerticalChange)
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "ShowPosition")
        End Try

    End Sub

    Private Sub Thumb_DragStarted(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragStartedEventArgs)

    End Sub


    Private Sub Thumb_DragCompleted(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragCompletedEventArgs)

    End Sub

#End Region

#Region "Enhancement"
    'The sub routine is used to collect data at each time interval
    Private Sub objtmrBackGroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles objtmrBackGroundWorker.DoWork
        Try

            ' The field is passed by reference, so this updates IntSampleInterval for the live
            ' timer.
            CalculateSampleInterval(SampleInterVal, SampleUnit, IntSampleInterval)


            'Below check is added to avoid the same instance data from being collected mutiple time

            If DCounterList.ContainsValue("Host Memory") Or DCounterList.ContainsValue("Host Processor") Or DCounterList.ContainsValue("Host Network") Or DCounterList.ContainsValue("Host Storage") Then
                ' Host counters are loaded once per setup run, and only when at least one host
                ' category is among the selected counters.
                Me.Dispatcher.BeginInvoke(New Action(AddressOf LoadHostCounters))
            End If
            strVMList = String.Empty
            If lstSelectedVM.Count > 0 Then
                For Each VirtualMachine As String In lstSelectedVM
                    strVMList = strVMList + VirtualMachine + ","
                    ' Invoke waits for LoadVMCounters to finish, so each call sees the list built
                    ' so far. Example: for VMs A and B it sees "A," and then "A,B,".
                    Me.Dispatcher.Invoke(New Action(AddressOf LoadVMCounters))
                Next
                ' After the loop the trailing comma is removed, so the list becomes "A,B".
                strVMList = strVMList.TrimEnd(","c)
            End If
            ShowOrHideLiveStatus(False)

            Try
                ' Both calls are queued at the same priority and run in order, so the charts load
                ' before the live timer starts.
                Me.Dispatcher.BeginInvoke(New Action(AddressOf LoadCounterCharts))
                Me.Dispatcher.BeginInvoke(New Action(AddressOf StartLiveTimer))
            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "objtmrBackGroundWorker_DoWork")
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "objtmrBackGroundWorker_DoWork")
        End Try
    End Sub

    Private Sub tabLivePerformance_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        Try
            ' SelectionChanged also bubbles up from child selectors, so only changes raised by the
            ' tab control itself are handled.
            If String.Equals(e.OriginalSource.Name.ToString(), "tabLivePerformance", StringComparison.InvariantCultureIgnoreCase) Then
                If ISLoad2 = True Then
                    Dim celected As TabItem

                    ' Reads the selected tab through the dispatcher. If no tab is selected,
                    ' celected stays Nothing and the Header access below throws, which is caught
                    ' and logged.
                    Me.Dispatcher.Invoke(New Action(Sub() celected = Me.helpLiveMonitor.SelectedItem))

                    ' The "Host" check runs first, so a header containing both "Host" and "VM"
                    ' shows the host summary. The show and select calls run in the order they are
                    ' queued.
                    If celected.Header.Contains("Host") Then
                        Me.Dispatcher.BeginInvoke(New Action(AddressOf ShowHostSummary))
                        Me.Dispatcher.BeginInvoke(New Action(AddressOf SelectHostSummary))

                    ElseIf celected.Header.Contains("VM") Then
                        Me.Dispatcher.BeginInvoke(New Action(AddressOf ShowVMSummary))
                        Me.Dispatcher.BeginInvoke(New Action(AddressOf SelectVMSummary))
                    End If
                End If

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "tabLivePerformance_SelectionChanged")
        End Try
    End Sub

#End Region

End Class
