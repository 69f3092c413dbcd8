Imports System.Management
Imports System.Windows
Imports System.Windows.Controls

' The chart cards of the live monitor: each counter of a host or VM shows as a card in
' vmHome.VMList (and TempVMList for the host whose tab is selected), made at its first sample and
' given the latest points after that.
Partial Public Class MointorReport

    Private Shared ReadOnly ChartKinds() As String = {"Storage", "Memory", "Processor", "Network", "Storage"}

    ''' <summary>
    ''' Shows the points of objChart on the card of strHostVMName's counter, making the card at the
    ''' first sample. intKind is 0 host storage, 1 VM memory, 2 VM processor, 3 VM network, 4 VM storage.
    ''' Storage and memory cards are kept by their chart states (MointorReport.5.xaml.vb).
    ''' </summary>
    Private Sub DrawChart(ByVal objChart As ChartCollection(Of PerfCounter), ByVal strHostVMName As String, ByVal intKind As Integer, ByVal strCounterName As String, ByVal strChartName As String, Optional ByVal strResolution As String = "")
        Dim objLast As PerfCounter = objChart.queue(objChart.queue.Count - 1)
        Dim strKind As String = ChartKinds(intKind)
        Dim blnHasCard As Boolean = mGloblive.vmHome.VMList.Any(Function(objCard) objCard.HostVMName = strHostVMName AndAlso objCard.Counter = strKind AndAlso objCard.CounterName = strCounterName AndAlso objCard.InstanceName = objLast.InstanceName)
        If strKind = "Storage" Then
            Dim objState As New StorageCounterState With {.CounterName = strCounterName, .CounterValue = objLast.ByteCount, .InstanceName = objLast.InstanceName, .TimeStamp = CDate(objLast.Timestamp), .HostVMName = strHostVMName, .Owner = Me}
            Dim objChartState As New StorageCounterState.StorageChartState With {.Chart = objChart, .CounterState = objState}
            If blnHasCard Then objChartState.UpdateStorageChartData() Else objChartState.AddStorageChartReport()
        ElseIf strKind = "Memory" Then
            MemoryChart(strHostVMName, strCounterName, objLast, objChart, blnHasCard)
        ElseIf Not UpdateChartCards(strKind, strHostVMName, strCounterName, objLast.InstanceName, objChart) Then
            AddChartCard(strKind, strHostVMName, strCounterName, objLast.InstanceName, objLast, objChart)
        End If
    End Sub

    ''' <summary>The memory card of a host or VM counter: given the new points, or made at the first sample.</summary>
    Private Sub MemoryChart(ByVal strHostVMName As String, ByVal strCounterName As String, ByVal objLast As PerfCounter, ByVal objChart As ChartCollection(Of PerfCounter), ByVal blnHasCard As Boolean)
        Dim objState As New MemoryCounterState With {.CounterName = strCounterName, .CounterValue = objLast.ByteCount, .InstanceName = objLast.InstanceName, .TimeStamp = CDate(objLast.Timestamp), .HostVMName = strHostVMName, .Owner = Me}
        Dim objChartState As New MemoryCounterState.MemoryChartState With {.Sample = objLast, .Chart = objChart, .CounterState = objState}
        If blnHasCard Then objChartState.UpdateMemoryChartData() Else objChartState.AddMemoryChartReport()
    End Sub

    Private Sub SaveHostMem(ByVal strCounter As String, ByVal dblValue As Double, ByVal dtTime As Date, ByVal strInstance As String)
        SaveHostCard("Memory", HMemoryStats, strCounter, dblValue, dtTime, strInstance)
    End Sub

    Private Sub SaveHostProc(ByVal strCounter As String, ByVal dblValue As Double, ByVal dtTime As Date, ByVal strInstance As String)
        SaveHostCard("Processor", HProcessorStats, strCounter, dblValue, dtTime, strInstance)
    End Sub

    Private Sub SaveHostNw(ByVal strCounter As String, ByVal dblValue As Double, ByVal dtTime As Date, ByVal strInstance As String)
        SaveHostCard("Network", HNetworkStats, strCounter, dblValue, dtTime, strInstance)
    End Sub

    Private Sub UpdateHostMemory(ByVal strCounter As String, ByVal dblValue As Double, ByVal dtTime As Date, ByVal strInstance As String, ByVal objChart As ChartCollection(Of PerfCounter))
        MemoryChart(SelectedHost, strCounter, New PerfCounter With {.ByteCount = dblValue, .Timestamp = dtTime.ToLongTimeString, .Counter = strCounter, .HostName = SelectedHost, .InstanceName = strInstance}, objChart, True)
    End Sub

    Private Sub UpdateHostProcessor(ByVal strCounter As String, ByVal dblValue As Double, ByVal dtTime As Date, ByVal strInstance As String, ByVal objChart As ChartCollection(Of PerfCounter))
        UpdateChartCards("Processor", SelectedHost, strCounter, strInstance, objChart)
    End Sub

    Private Sub UpdateHostNetwork(ByVal strCounter As String, ByVal dblValue As Double, ByVal dtTime As Date, ByVal strInstance As String, ByVal objChart As ChartCollection(Of PerfCounter))
        UpdateChartCards("Network", SelectedHost, strCounter, strInstance, objChart)
    End Sub

    ''' <summary>The first sample of a host counter: its card, holding the samples kept so far.</summary>
    Private Sub SaveHostCard(ByVal strKind As String, ByVal objStats As ChartCollection(Of PerfCounter), ByVal strCounter As String, ByVal dblValue As Double, ByVal dtTime As Date, ByVal strInstance As String)
        Dim objChart As New ChartCollection(Of PerfCounter)(_IntervalCollection)
        Dim objFilter As New CounterFilter With {.Counter = strCounter, .HostName = SelectedHost, .InstanceName = strInstance}
        For Each objSample As PerfCounter In objStats.queue.Where(AddressOf objFilter.IsMatch1)
            objChart.Add(objSample)
        Next
        Dim objLast As New PerfCounter With {.ByteCount = dblValue, .Timestamp = dtTime.ToLongTimeString, .Counter = strCounter, .HostName = SelectedHost, .InstanceName = strInstance}
        If strKind = "Memory" Then MemoryChart(SelectedHost, strCounter, objLast, objChart, False) Else AddChartCard(strKind, SelectedHost, strCounter, strInstance, objLast, objChart)
    End Sub

    ''' <summary>Points the cards of this counter at the new points; False when there is no card yet.</summary>
    Private Function UpdateChartCards(ByVal strKind As String, ByVal strHostVMName As String, ByVal strCounterName As String, ByVal strInstance As String, ByVal objChart As ChartCollection(Of PerfCounter)) As Boolean
        Dim blnFound As Boolean = False
        For Each objCard As CounterReport In mGloblive.vmHome.VMList.Concat(mGloblive.vmHome.TempVMList).ToList()
            If objCard.HostVMName = strHostVMName AndAlso objCard.Counter = strKind AndAlso objCard.CounterName = strCounterName AndAlso objCard.InstanceName = strInstance Then
                objCard.CounterData = objChart.queue
                blnFound = True
            End If
        Next
        Return blnFound
    End Function

    ''' <summary>
    ''' A new card, shown as a column chart (the other chart types stay to switch to), 250 by 200.
    ''' Its label is "Name(Instance)", or the name alone with no instance.
    ''' </summary>
    Private Sub AddChartCard(ByVal strKind As String, ByVal strHostVMName As String, ByVal strCounterName As String, ByVal strInstance As String, ByVal objLast As PerfCounter, ByVal objChart As ChartCollection(Of PerfCounter))
        Dim objCard As New CounterReport With {.HostVMName = strHostVMName, .Counter = strKind, .CounterName = strCounterName, .InstanceName = strInstance, .CounterData = objChart.queue,
                                               .CounterValue = objLast.ByteCount, .TimeStamp = CDate(objLast.Timestamp),
                                               .BarVisibility = "Collapsed", .ColumnVisibility = "Visible", .LineVisibility = "Collapsed", .DataVisibility = "Collapsed",
                                               .ColumnChecked = True, .BarChecked = False, .LineChecked = False, .DataChecked = False,
                                               .ColumnEnabled = False, .BarEnabled = True, .LineEnabled = True, .DataEnabled = True, .Width = 250, .Height = 200}
        objCard.CounterInstance = If(Not Hyper_V_Suite_Common.mGlob.ISEmpty(strInstance), strCounterName & "(" & strInstance & ")", strCounterName)
        Dim objTab As TabItem = TryCast(tabLivePerformance.SelectedItem, TabItem)
        If objTab IsNot Nothing AndAlso objTab.Tag IsNot Nothing AndAlso String.Equals(objTab.Tag.ToString(), strHostVMName) Then mGloblive.vmHome.TempVMList.Add(objCard)
        mGloblive.vmHome.VMList.Add(objCard)
    End Sub

    ''' <summary>
    ''' The summary of each selected VM of the host (processor load and memory in use), read over
    ''' WMI and shown on its "Summary" cards.
    ''' </summary>
    Private Sub GetVMSummary(ByVal lstVMs As List(Of String), ByVal strUser As String, ByVal strPassword As String, ByVal blnSaveasPDF As Boolean)
        Dim msc As ManagementScope = Nothing
        Try
            ' As GetVMSummaryInformation (Report.xaml.vb): hosts reporting 6.0 or 6.1 are read in
            ' root\virtualization, the others in root\virtualization\v2, with the credentials only
            ' for a host other than this machine.
            Dim OSversion As String = Hyper_V_Suite_Common.mGlob.GetWindowsVersion(SelectedHost, strUser, strPassword)
            msc = New ManagementScope("\\" & SelectedHost & If(OSversion.StartsWith("6.0") Or OSversion.StartsWith("6.1"), "\root\virtualization", "\root\virtualization\v2"))
            If Not String.IsNullOrEmpty(strUser) And Not String.IsNullOrEmpty(strPassword) And Not SelectedHost.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                msc.Options.Username = strUser
                msc.Options.Password = strPassword
            End If
            msc.Connect()
            For Each strVM As String In lstVMs
                Dim strUpTime As String = "", strCreated As String = "", strHeartbeat As String = "", strMemoryUsage As String = "", strMemoryAvailable As String = "", strGuestOS As String = "", strNotes As String = ""
                Dim intBuffer As Integer, intProcessors As UShort, intLoad As UShort
                HyperVCommonUtilities.VMSummaryInformation.GetSummaryInformation(New String() {strVM}, msc, strUpTime, strCreated, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOS, intBuffer, intProcessors, intLoad, strNotes)
                Dim dtNow As Date = Now
                Dim strName As String = strVM
                Dim dblLoad As Double = intLoad
                Dim dblMemory As Double = Val(strMemoryUsage)
                If Not blnSaveasPDF Then
                    Dispatcher.Invoke(Sub()
                                          ShowSummaryValue(strName, "Processor Load", dblLoad, dtNow)
                                          ShowSummaryValue(strName, "Memory Usage", dblMemory, dtNow)
                                      End Sub)
                End If
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "GetVMSummary")
        End Try
    End Sub

    Private Sub ShowSummaryValue(ByVal strVM As String, ByVal strCounterName As String, ByVal dblValue As Double, ByVal dtTime As Date)
        Dim objChart As New ChartCollection(Of PerfCounter)(Math.Max(queueCount, 1))
        Dim objSample As New PerfCounter With {.ByteCount = dblValue, .Timestamp = dtTime.ToLongTimeString, .Counter = strCounterName, .HostName = strVM, .InstanceName = ""}
        objChart.Add(objSample)
        If Not UpdateChartCards("Summary", strVM, strCounterName, "", objChart) Then AddChartCard("Summary", strVM, strCounterName, "", objSample, objChart)
    End Sub

    ''' <summary>The first time the monitor opens, its help list says how to add counters.</summary>
    Private Sub ShowBallonTips()
        helpLiveMonitor.Visibility = Visibility.Visible
    End Sub

    ''' <summary>The wait panel shows while counters are read and goes when they are in (called in pairs).</summary>
    Private Sub ShowHideLoading()
        mpnlWait.Visibility = If(mpnlWait.Visibility = Visibility.Visible, Visibility.Collapsed, Visibility.Visible)
    End Sub

    ''' <summary>The cards of the host whose tab is selected are shown again with the new points.</summary>
    Private Sub SetValueOnGraph()
        Dim objTab As TabItem = TryCast(tabLivePerformance.SelectedItem, TabItem)
        If objTab IsNot Nothing Then ShowListbox(objTab, False)
    End Sub

    ''' <summary>
    ''' True: one live reading of the chosen counters (each timer tick). False: the counters are set
    ''' up, so switching between the host and VM tabs works again.
    ''' </summary>
    Private Sub ShowOrHideLiveStatus(ByVal blnCollect As Boolean)
        If blnCollect Then
            GetCounterFromHost(False)
        Else
            ISLoad2 = True
        End If
    End Sub

    ''' <summary>The tab of the host whose counters are monitored.</summary>
    Private Sub LoadHostCounters()
        AddMonitorTab(SelectedHost)
    End Sub

    ''' <summary>The tab of the VM last added to strVMList.</summary>
    Private Sub LoadVMCounters()
        Dim arrVMs() As String = strVMList.TrimEnd(","c).Split(","c)
        AddMonitorTab(arrVMs(arrVMs.Length - 1))
    End Sub

    Private Sub AddMonitorTab(ByVal strName As String)
        If String.IsNullOrEmpty(strName) Then Exit Sub
        For Each objTab As TabItem In tabLivePerformance.Items
            If objTab.Tag IsNot Nothing AndAlso String.Equals(objTab.Tag.ToString(), strName) Then Exit Sub
        Next
        CreateHostTabItem(strName, strName)
    End Sub

    ''' <summary>The first reading, taken off the UI thread; the cards are made from it.</summary>
    Private Sub LoadCounterCharts()
        Task.Factory.StartNew(Sub() GetCounterFromHost(False))
    End Sub

    ''' <summary>Live readings follow every sample interval until the monitoring is stopped.</summary>
    Private Sub StartLiveTimer()
        boolStopLive = False
        tmrUpdater = New System.Windows.Forms.Timer With {.Interval = Math.Max(1, CInt(IntSampleInterval))}
        tmrUpdater.Start()
    End Sub

    ''' <summary>The cards show as the chart type chosen (column, bar, line, or the figures).</summary>
    Private Sub Perfmon()
        Dim strStyle As String = cboChartStyle.Text
        ' The first style is selected as the tab's XAML loads, before the first tab has made any card.
        If mGloblive.vmHome Is Nothing Then Exit Sub
        For Each objCard As CounterReport In mGloblive.vmHome.VMList
            objCard.ColumnVisibility = If(strStyle.Contains("Column"), "Visible", "Collapsed")
            objCard.BarVisibility = If(strStyle.Contains("Bar"), "Visible", "Collapsed")
            objCard.LineVisibility = If(strStyle.Contains("Line"), "Visible", "Collapsed")
            objCard.DataVisibility = If(strStyle.Contains("Data"), "Visible", "Collapsed")
        Next
    End Sub

    Private Sub ShowHostSummary()
        SetValueOnGraph()
    End Sub

    Private Sub ShowVMSummary()
        SetValueOnGraph()
    End Sub

    ''' <summary>The first card of the tab is selected.</summary>
    Private Sub SelectHostSummary()
        SelectFirstCard()
    End Sub

    Private Sub SelectVMSummary()
        SelectFirstCard()
    End Sub

    Private Sub SelectFirstCard()
        Dim objTab As TabItem = TryCast(tabLivePerformance.SelectedItem, TabItem)
        If objTab Is Nothing Then Exit Sub
        For Each objChild As Object In objTab.Content.Content.Children
            If TypeOf objChild Is ListBox AndAlso CType(objChild, ListBox).Items.Count > 0 Then CType(objChild, ListBox).SelectedIndex = 0
        Next
    End Sub

End Class
