' Runs the live performance view: background workers read the monitoring schedule and the selected
' counters and reports for each host and VM of a task, trigger collection, and then push list, tab
' and status updates onto the WPF dispatcher. objBackGroundWorker does the first pass: it reads
' the schedule interval and unit, shows or collapses the host and VM sections, and calls
' CallCollect(False). On each tick, tmrUpdater starts objtmrBackGroundWorker, which repeats the
' pass with CallCollect(True) and refreshes the grids and lists. Both passes share SelectedHost,
' SelectedVM, lstReport and the per-category counter dictionaries, and rewrite them for each host
' or VM just before collecting it. Data access switches between an ADO COM connection and the Ex
' helpers according to ADConnectionManager.BackEndDatabase.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Controls.DataVisualization.Charting
Imports Hyper_V_Suite_Common
Imports System.Management.Automation
Imports Reporter_Analyzer
Imports Hyper_V_Suite_Common.Performance_Monitor

Partial Public Class LiveReport
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Read by LoadVMChartCounter as the number of interval steps to go back from the timestamp,
    ''' and passed when a VM chart collection is first created.
    ''' </summary>
    Private xq As Integer

    ''' <summary>
    ''' Pads one of the four VM chart collections with placeholder samples spaced TimeInterval apart
    ''' and ending at objTimeStamp. Example: xq = 5, TimeInterval = 10, "Minutes", timestamp 12:00
    ''' gives a start of 11:10. The loop steps to 11:20, 11:30, 11:40, 11:50 and 12:00, and skips
    ''' 12:00, so four placeholders are added.
    ''' </summary>
    Private Sub LoadVMChartCounter(ByVal strHostName As String, ByVal strCounterType As String, ByVal strCounterName As String, ByVal strInstanceName As String, ByVal objTimeStamp As Date)

        ''------------------------------------------------------------------------------------------------------------------------------------------------------------
        ''' Procedure   :   LoadVMChartCounter
        ''' Input       :   strHostName, strCounterType, strCounterName, strInstanceName, objTimeStamp
        ''' Output      :   None
        ''' Purpose     :   To display max data points based on count increment on time of day
        '''------------------------------------------------------------------------------------------------------------------------------------------------------------

        Try


            ' Any TimeUnit other than "Minutes" or "Hours" leaves this at the default Date in
            ' every step, so each placeholder gets that same timestamp and none of them is
            ' skipped.
            Dim objStartTime As Date

            If Me.TimeUnit = "Minutes" Then
                objStartTime = objTimeStamp.AddMinutes(-(xq * TimeInterval))
            ElseIf Me.TimeUnit = "Hours" Then
                objStartTime = objTimeStamp.AddHours(-(xq * TimeInterval))
            End If
            ' An unrecognised counter type matches no case and adds nothing. Each collection is
            ' created only on first use, so repeated calls append to the existing collection.
            Select Case strCounterType
                Case "VM Memory"
                    If IsNothing(VMMemoryStats) Then
                        VMMemoryStats = New ChartCollection(Of CollectorSample)(xq)
                    End If
                    For intIndex As Integer = 0 To (xq - 1)
                        If Me.TimeUnit = "Minutes" Then
                            objStartTime = objStartTime.AddMinutes(Me.TimeInterval)
                        ElseIf Me.TimeUnit = "Hours" Then
                            objStartTime = objStartTime.AddHours(Me.TimeInterval)
                        End If
                        ' The slot equal to objTimeStamp is left out so that the real sample for
                        ' that time is not duplicated by a placeholder.
                        If objTimeStamp = objStartTime Then
                            Continue For
                        End If
                        ' Memory and processor placeholders carry ByteCount = 0, while the network
                        ' and storage branches below leave ByteCount unset.
                        VMMemoryStats.AddItem(New CollectorSample With {.Timestamp = objStartTime, .ByteCount = 0, .HostName = strHostName,
                                                                    .Counter = strCounterName, .InstanceName = strInstanceName})
                    Next
                Case "VM Processor"
                    If IsNothing(VMProcessorStats) Then
                        VMProcessorStats = New ChartCollection(Of CollectorSample)(xq)
                    End If
                    For intIndex As Integer = 0 To (xq - 1)
                        If Me.TimeUnit = "Minutes" Then
                            objStartTime = objStartTime.AddMinutes(Me.TimeInterval)
                        ElseIf Me.TimeUnit = "Hours" Then
                            objStartTime = objStartTime.AddHours(Me.TimeInterval)
                        End If
                        If objTimeStamp = objStartTime Then
                            Continue For
                        End If
                        VMProcessorStats.AddItem(New CollectorSample With {.Timestamp = objStartTime, .ByteCount = 0, .HostName = strHostName,
                                                                    .Counter = strCounterName, .InstanceName = strInstanceName})
                    Next
                Case "VM Network"
                    If IsNothing(VMNetworkStats) Then
                        VMNetworkStats = New ChartCollection(Of CollectorSample)(xq)
                    End If
                    For intIndex As Integer = 0 To (xq - 1)
                        If Me.TimeUnit = "Minutes" Then
                            objStartTime = objStartTime.AddMinutes(Me.TimeInterval)
                        ElseIf Me.TimeUnit = "Hours" Then
                            objStartTime = objStartTime.AddHours(Me.TimeInterval)
                        End If
                        If objTimeStamp = objStartTime Then
                            Continue For
                        End If
                        VMNetworkStats.AddItem(New CollectorSample With {.Timestamp = objStartTime, .HostName = strHostName,
                                                                    .Counter = strCounterName, .InstanceName = strInstanceName})
                    Next
                Case "VM Storage"
                    If IsNothing(VMStorageStats) Then
                        VMStorageStats = New ChartCollection(Of CollectorSample)(xq)
                    End If
                    For intIndex As Integer = 0 To (xq - 1)
                        If Me.TimeUnit = "Minutes" Then
                            objStartTime = objStartTime.AddMinutes(Me.TimeInterval)
                        ElseIf Me.TimeUnit = "Hours" Then
                            objStartTime = objStartTime.AddHours(Me.TimeInterval)
                        End If
                        If objTimeStamp = objStartTime Then
                            Continue For
                        End If
                        VMStorageStats.AddItem(New CollectorSample With {.Timestamp = objStartTime, .HostName = strHostName,
                                                                    .Counter = strCounterName, .InstanceName = strInstanceName})
                    Next
            End Select
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "InitalizeVM")
        End Try
    End Sub
    ''' <summary>
    ''' Appends the distinct instance names recorded in Livedata for one host and counter to the
    ''' caller's list, skipping names it already holds. Repeated calls therefore accumulate rather
    ''' than replace, and the list must already exist.
    ''' </summary>
    Private Sub GetCounterInstanceFromDB(ByVal strDataSource As String, ByVal strCounterName As String, ByRef lstInstance As List(Of String), ByVal strHostName As String)

        'This function will get instance details for performance counters.

        Dim objADO_Connection As Object = Nothing
        Dim Connectionstatus As Boolean = False
        Dim objRsCounterInstance As Object = Nothing
        Dim blnRScounterInstance As Boolean = False

        Try
            ' BackEndDatabase = 0 takes the ADO COM path through mGloblive.OpenConnection. Any
            ' other value uses the shared OpenDBConnectionEx helper, and the matching open, read
            ' and close helpers must be used as a pair throughout.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                objADO_Connection = CreateObject("ADODB.Connection")
                'Getting ADODB Connection
                Connectionstatus = mGloblive.OpenConnection(objADO_Connection, strDataSource)
            Else
                Connectionstatus = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objADO_Connection, strDataSource)
            End If
            If Connectionstatus Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    objRsCounterInstance = CreateObject("ADODB.Recordset")
                    ' Single quotes in the host and counter names are doubled so that they stay
                    ' inside the SQL string literals.
                    blnRScounterInstance = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objRsCounterInstance, "SELECT DISTINCT [Instance Name] FROM Livedata WHERE [Host Name] = '" & Replace(strHostName, "'", "''") & "' AND Counter ='" & Replace(strCounterName, "'", "''") & "'", objADO_Connection)
                Else
                    blnRScounterInstance = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objADO_Connection, objRsCounterInstance, "SELECT DISTINCT [Instance Name] FROM Livedata WHERE [Host Name] = '" & Replace(strHostName, "'", "''") & "' AND Counter ='" & Replace(strCounterName, "'", "''") & "'")
                End If
                ' When the recordset fails to open, the list is left untouched and only the
                ' connection is closed.
                If blnRScounterInstance Then
                    Do Until objRsCounterInstance.EOF
                        If Not lstInstance.Contains(objRsCounterInstance("Instance Name").Value) Then lstInstance.Add(objRsCounterInstance("Instance Name").Value)
                        objRsCounterInstance.MoveNext()
                    Loop
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(objRsCounterInstance)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRsCounterInstance)
                    End If
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objADO_Connection)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objADO_Connection)
                End If
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "GetCounterInstanceFromDB")
        Finally
            ' The Finally block closes the recordset and connection on every path, including after
            ' a logged exception.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(objRsCounterInstance)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRsCounterInstance)
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(objADO_Connection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objADO_Connection)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as GetCounterInstanceFromDB, but it reads the distinct [Hard Disk Name] values
    ''' for the host and counter and appends those not already in the caller's list.
    ''' </summary>
    Private Sub GetHardDiskNameFromDB(ByVal strDataSource As String, ByVal strCounterName As String, ByRef lstHardDisk As List(Of String), ByVal strHostName As String)

        'This function will get hard disk details for performance counters.

        Dim objADO_Connection As Object = Nothing
        Dim Connectionstatus As Boolean = False
        Dim objRsHardDisk As Object = Nothing
        Dim blnRshardisk As Boolean = False

        Try
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                objADO_Connection = CreateObject("ADODB.Connection")
                'Getting ADODB Connection
                Connectionstatus = mGloblive.OpenConnection(objADO_Connection, strDataSource)
            Else
                Connectionstatus = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objADO_Connection, strDataSource)
            End If
            If Connectionstatus Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    objRsHardDisk = CreateObject("ADODB.Recordset")
                    ' Quotes are doubled in both names before they are built into the query, as in
                    ' the instance lookup.
                    blnRshardisk = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objRsHardDisk, "SELECT DISTINCT [Hard Disk Name] FROM Livedata WHERE [Host Name] = '" & Replace(strHostName, "'", "''") & "' AND Counter ='" & Replace(strCounterName, "'", "''") & "'", objADO_Connection)
                Else
                    blnRshardisk = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objADO_Connection, objRsHardDisk, "SELECT DISTINCT [Hard Disk Name] FROM Livedata WHERE [Host Name] = '" & Replace(strHostName, "'", "''") & "' AND Counter ='" & Replace(strCounterName, "'", "''") & "'")
                End If
                If blnRshardisk Then
                    Do Until objRsHardDisk.EOF
                        If Not lstHardDisk.Contains(objRsHardDisk("Hard Disk Name").Value) Then lstHardDisk.Add(objRsHardDisk("Hard Disk Name").Value)
                        objRsHardDisk.MoveNext()
                    Loop
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(objRsHardDisk)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRsHardDisk)
                    End If
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(objADO_Connection)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objADO_Connection)
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "GetHardDiskNameFromDB")
        Finally
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(objRsHardDisk)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRsHardDisk)
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(objADO_Connection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objADO_Connection)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the four host counter dictionaries for one host of the task, reading each
    ''' category's counters from the schedule store. That store is the ScheduleMonitor.lst file when
    ''' BackEndDatabase is 0, and otherwise the MonitorSchedule SQL database.
    ''' </summary>
    Private Sub LoadHostPerformanceCounters(ByVal strHostname As String, ByVal strTaskName As String)
        '------------------------------------------------------------------
        'Purpose: To Retrieve Selected Host performance counters
        'Argument:String as Host Name and Task Name
        '---------------------------------------------------------------------
        Dim lstCounterList As New List(Of String)
        Dim lstCounters As New Dictionary(Of String, String)
        Dim strItemName As String
        Dim objError As Exception
        Try
            ' All four are emptied first, so if a category fails partway through, the categories
            ' after it are left empty rather than holding the previous host's counters.
            lstHostMemory.Clear()
            lstHostProcessor.Clear()
            lstHostNetwork.Clear()
            lstHostStorage.Clear()
            lstCounterList.Add("Host Memory")
            lstCounterList.Add("Host Processor")
            lstCounterList.Add("Host Network")
            lstCounterList.Add("Host Storage")
            For Each strItemName In lstCounterList
                ' A new dictionary is made for each category because the fields below take the
                ' instance itself. Reusing one dictionary would make all four fields point at the
                ' same data.
                lstCounters = New Dictionary(Of String, String)
                mGloblive.GetPerformanceCounterFromDB(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst"), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), strTaskName, strHostname, strItemName, lstCounters)
                If strItemName = "Host Memory" Then
                    lstHostMemory = lstCounters
                ElseIf strItemName = "Host Processor" Then
                    lstHostProcessor = lstCounters
                ElseIf strItemName = "Host Network" Then
                    lstHostNetwork = lstCounters
                ElseIf strItemName = "Host Storage" Then
                    lstHostStorage = lstCounters
                End If
            Next
        Catch ex As Exception
            objError = ex
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, objError.Message, "Live Performance Data-Window", "LoadHostPerformanceCounters")
        Finally
            lstCounterList.Clear()
            lstCounters = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the five VM counter dictionaries; strItemName is the host the VM belongs to, as the
    ''' callers pass the DVM value. The lookups use the same schedule store choice as the host
    ''' loader.
    ''' </summary>
    Private Sub LoadVMPerformanceCounters(ByVal strTaskName As String, ByVal strItemName As String)
        '------------------------------------------------------------------
        'Purpose: To Retrieve Selected VM performance counters
        'Argument:String as Task Name and Host Name from where the VM Present
        '---------------------------------------------------------------------
        Dim lstCounterList As New List(Of String)
        Dim lstCounters As New Dictionary(Of String, String)
        Dim strCounterName As String
        Dim objError As Exception
        Try
            lstVMMemory.Clear()
            lstVMNetwork.Clear()
            lstVMProcessor.Clear()
            lstVMStorage.Clear()
            lstVMSummary.Clear()
            lstCounterList.Add("VM Memory")
            lstCounterList.Add("VM Processor")
            lstCounterList.Add("VM Network")
            lstCounterList.Add("VM Storage")
            ' The wizard and the runner keep the VM summary counters under "VM Summary " (with its space).
            lstCounterList.Add("VM Summary ")
            For Each strCounterName In lstCounterList
                lstCounters = New Dictionary(Of String, String)
                mGloblive.GetPerformanceCounterFromDB(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst"), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), strTaskName, strItemName, strCounterName, lstCounters)
                If strCounterName = "VM Memory" Then
                    lstVMMemory = lstCounters
                ElseIf strCounterName = "VM Processor" Then
                    lstVMProcessor = lstCounters
                ElseIf strCounterName = "VM Network" Then
                    lstVMNetwork = lstCounters
                ElseIf strCounterName = "VM Storage" Then
                    lstVMStorage = lstCounters
                ElseIf strCounterName = "VM Summary " Then
                    lstVMSummary = lstCounters
                End If
            Next
        Catch ex As Exception
            objError = ex
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, objError.Message, "Live Performance Data-Window", "LoadVMPerformanceCounters")
        Finally
            lstCounterList.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Each timer tick starts one refresh pass on a separate worker so that database reads and
    ''' collection stay off the UI thread.
    ''' </summary>
    Private Sub tmrUpdater_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrUpdater.Tick
        Try
            ' When the tested flag is False a refresh pass is started; otherwise the timer is
            ' stopped and disposed, so no further ticks start work.
            If xs = False Then
                If Not IsNothing(objBackGroundWorker) Then
                    ' The first-pass worker is disposed here. The refresh uses its own worker,
                    ' created on the first tick and reused on later ones.
                    objBackGroundWorker.Dispose()
                End If
                If IsNothing(objtmrBackGroundWorker) Then
                    objtmrBackGroundWorker = New BackgroundWorker
                End If
                ' If the previous pass is still running, RunWorkerAsync throws
                ' InvalidOperationException. The Catch logs it and that tick does no work.
                objtmrBackGroundWorker.RunWorkerAsync()
            Else
                Me.tmrUpdater.Stop()
                Me.tmrUpdater.Dispose()
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "tmrUpdater_Tick")
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the collection pass for every host in DHost and every VM in DVM, then refreshes the
    ''' host and VM grids and lists on the UI thread. Unlike the first pass, it does not call
    ''' GetVMStatus for each VM.
    ''' </summary>
    Private Sub objtmrBackGroundWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles objtmrBackGroundWorker.DoWork
        If DHost.Count > 0 Then
            For Each strHost In DHost.Keys
                lstReport = New List(Of String)
                LoadHostPerformanceCounters(strHost, TaskName)
                ' This pass tests BackEnd.XML and calls CurrentPath with an extra True argument to
                ' pick the schedule source, while the first pass tests BackEndDatabase = 0.
                mGloblive.GetSelectedReports(IIf(ADConnectionManager.BackEndDatabase = BackEnd.XML, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), TaskName, strHost, lstReport)
                ' SelectedHost and lstReport are shared fields, so each host's values are written
                ' just before its CallCollect and are overwritten by the next host.
                SelectedHost = strHost
                CallCollect(True)
            Next

        End If
        ' DVM maps the VM name (key) to its host (value). Both go into SelectedVM and SelectedHost
        ' before CallCollect.
        If DVM.Count > 0 Then
            For Each strVM In DVM
                lstReport = New List(Of String)
                LoadVMPerformanceCounters(TaskName, strVM.Value)
                SelectedVM = strVM.Key
                SelectedHost = strVM.Value
                mGloblive.GetSelectedReportsForVM(IIf(ADConnectionManager.BackEndDatabase = BackEnd.XML, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), TaskName, strVM.Value, strVM.Key, lstReport)
                CallCollect(True)
            Next
        End If
        ' Controls can only be touched on the UI thread, so the grids are filled through
        ' Dispatcher.Invoke. Invoke waits for the UI thread, so the lists are refreshed only after
        ' both grids are filled.
        Me.Dispatcher.Invoke(New System.Action(Sub()
                                                   FillGridIntoHost()
                                                   FillGridIntoVM()
                                               End Sub))
        Me.Dispatcher.Invoke(New System.Action(Sub() RefreshHostDisplay()))
        Me.Dispatcher.Invoke(New System.Action(Sub() RefreshVMDisplay()))
    End Sub

    ''' <summary>Shows the values the last collection added to the host list.</summary>
    Private Sub RefreshHostDisplay()
        ' Items.Refresh rebuilds the list's view from its items, so values changed in place by the
        ' collection become visible.
        lstDisplay.Items.Refresh()
    End Sub

    ''' <summary>Shows the values the last collection added to the VM list.</summary>
    Private Sub RefreshVMDisplay()
        lstReportView.Items.Refresh()
    End Sub

    ''' <summary>
    ''' For each report list, shows it when it has items and otherwise shows its status text
    ''' instead, so exactly one of the pair is visible. A Nothing list view is skipped.
    ''' </summary>
    Private Sub validatelistview()
        Dim objListView As System.Windows.Controls.ListView = Nothing
        Try
            objListView = Me.lvwHostReport
            If Not objListView Is Nothing Then
                If objListView.Items.Count > 0 Then
                    Me.lvwHostReport.Visibility = System.Windows.Visibility.Visible
                    Me.txtExpandHostStatus.Visibility = System.Windows.Visibility.Collapsed
                Else
                    Me.txtExpandHostStatus.Visibility = System.Windows.Visibility.Visible
                    Me.lvwHostReport.Visibility = System.Windows.Visibility.Collapsed
                End If
            End If
            objListView = Me.lvwVMReport
            If Not objListView Is Nothing Then
                If objListView.Items.Count > 0 Then
                    Me.lvwVMReport.Visibility = System.Windows.Visibility.Visible
                    Me.txtExpandVMStatus.Visibility = System.Windows.Visibility.Collapsed
                Else
                    Me.lvwVMReport.Visibility = System.Windows.Visibility.Collapsed
                    Me.txtExpandVMStatus.Visibility = System.Windows.Visibility.Visible
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "validatelistview")
        End Try
    End Sub

    ''' <summary>
    ''' Selects the VM tab whenever it is visible, and the host tab otherwise.
    ''' </summary>
    Private Sub ValidateTabControl()
        Try
            If Me.tbtmParentVM.Visibility = System.Windows.Visibility.Visible Then
                Me.tabControlhostandvm.SelectedItem = Me.tbtmParentVM
            Else
                Me.tabControlhostandvm.SelectedItem = Me.tbtmParentHost
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "ValidateTabControl")
        End Try
    End Sub
    ''' <summary>
    ''' Fills the interval and status labels from ScheduleInterval, ScheduleUnit and TaskStatus,
    ''' which the first pass reads before calling this.
    ''' </summary>
    Private Sub SetDescriptionForStatus()
        Dim value As String = ""
        Try
            Me.txtTimeinterval.Visibility = System.Windows.Visibility.Visible
            Me.txtTaskStatus.Visibility = System.Windows.Visibility.Visible
            ' Any unit other than "Minutes" or "Hours" leaves the suffix empty. Example: ScheduleInterval =
            ' 15 with "Minutes" shows "Time Interval: 15 Minute(s)".
            If ScheduleUnit = "Minutes" Then
                value = "Minute(s)"
            ElseIf ScheduleUnit = "Hours" Then
                value = "Hour(s)"
            End If
            Me.txtTimeinterval.Content = "Time Interval: " & ScheduleInterval & " " & value
            ' A Nothing or empty TaskStatus is shown as "Not Running".
            If Not String.IsNullOrEmpty(TaskStatus) Then
                Me.txtTaskStatus.Content = "Task Status: " & TaskStatus
            Else
                Me.txtTaskStatus.Content = "Task Status:  Not Running"
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "SetDescriptionForStatus")
        End Try
    End Sub
    ''' <summary>
    ''' First pass, run once on a worker thread. It loads the schedule, collects every host and VM
    ''' of the task with CallCollect(False), and then lays out the sections, tabs and labels through
    ''' the dispatcher.
    ''' </summary>
    Private Sub objBackGroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles objBackGroundWorker.DoWork
        Try

            ' ScheduleInterval and ScheduleUnit are used below by GetValueForTimePeriod and
            ' SetDescriptionForStatus, so this call comes first.
            mGloblive.FindScheduleInterval(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst"), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), TaskName, ScheduleInterval, ScheduleUnit)

            ' The schedule values are copied into recTimeInterval and recTimeUnit before
            ' GetValueForTimePeriod is given ScheduleIntervalMs as its third argument.
            recTimeInterval = ScheduleInterval
            recTimeUnit = ScheduleUnit
            GetValueForTimePeriod(ScheduleInterval, ScheduleUnit, ScheduleIntervalMs)
            ' A section with no hosts or no VMs is collapsed rather than shown empty.
            If DHost.Count > 0 Then
                Me.Dispatcher.Invoke(Sub() Me.GridHost.Visibility = System.Windows.Visibility.Visible)
                For Each strHostname As String In DHost.Keys
                    lstReport = New List(Of String)
                    LoadHostPerformanceCounters(strHostname, TaskName)
                    mGloblive.GetSelectedReports(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst"), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), TaskName, strHostname, lstReport)
                    SelectedHost = strHostname
                    CallCollect(False)
                Next
            Else
                Me.Dispatcher.Invoke(Sub() Me.GridHost.Visibility = System.Windows.Visibility.Collapsed)
            End If
            If DVM.Count > 0 Then
                Me.Dispatcher.Invoke(Sub() Me.grdVMSection.Visibility = System.Windows.Visibility.Visible)
                For Each KeyVal As KeyValuePair(Of String, String) In DVM
                    lstReport = New List(Of String)
                    LoadVMPerformanceCounters(TaskName, KeyVal.Value)
                    SelectedVM = KeyVal.Key
                    SelectedHost = KeyVal.Value
                    ' Only this first pass requests the VM status before collecting, using the
                    ' VM's host and name with an empty second argument.
                    GetVMStatus(KeyVal.Value, "", KeyVal.Key)
                    mGloblive.GetSelectedReportsForVM(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst"), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), TaskName, KeyVal.Value, KeyVal.Key, lstReport)
                    CallCollect(False)
                Next
            Else
                Me.Dispatcher.Invoke(Sub() Me.grdVMSection.Visibility = System.Windows.Visibility.Collapsed)
            End If
            ' Each Invoke waits for the UI thread, so these steps run in order. validatelistview
            ' sets list and status visibility before the tab is chosen and the status text is
            ' written.
            Me.Dispatcher.Invoke(Sub() Me.validatelistview())
            Me.Dispatcher.Invoke(Sub() Me.ValidateTabControl())
            Me.Dispatcher.Invoke(Sub() Me.SetDescriptionForStatus())
            Me.Dispatcher.Invoke(Sub() Me.ShowHide())
            Me.Dispatcher.Invoke(Sub() Me.AutoAssignVMLastSelectedCounter())
            Me.Dispatcher.Invoke(Sub() Me.UpdateGrpVMSummaryVisibility())
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Performance Data-Window", "objBackGroundWorker_DoWork")
        End Try
    End Sub

End Class
