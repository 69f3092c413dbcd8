' Collects live performance samples for a host's storage and for a VM's memory, processor, network
' and storage, keeps them in shared per-category collections, and hands each series to DrawChart
' on the UI thread. Each Collect method cuts the counter path down to its last segment and checks
' CounterTable for a matching configured counter. It then pulls the earlier history for that
' counter through GetHostStats or GetVMStats, appends the new sample to both the shared store and
' a fresh per-call series, and queues the drawing through the Dispatcher. The Get methods also
' trim the shared store by one entry per call once more than five matching samples exist.
' InitalizeHost pre-fills a host store with zero-valued samples at earlier timestamps, so a chart
' starts with a populated time axis.
Imports Hyper_V_Suite_Common

Partial Public Class MointorReport
    Inherits System.Windows.Controls.UserControl

#Region "Declarations"

    ''' <summary>
    ''' Capacity passed to every ChartCollection created in this file, and the number of filler
    ''' samples InitalizeHost writes per call; with zero or less, InitalizeHost adds nothing.
    ''' </summary>
    Dim queueCount As Integer

#End Region

#Region "Functions"

    ''' <summary>
    ''' Records one host storage sample and redraws its chart (index 0, HStorageChartReport). It is
    ''' the only collector here that forwards a resolution, and only when initialize is False.
    ''' </summary>
    Private Sub CollectStorage(ByVal hostname As String, ByVal InstanceCounter As String, ByVal Instance As String,
                               ByVal pIOReadBytesPerSec As Double, ByVal timestamp As Date, ByVal initialize As Boolean, ByVal resolution As String)
        Dim counter_variable As String = String.Empty
        Dim query As String = String.Empty
        Dim hsearchrows() As DataRow = Nothing
        Dim hsearchquery As String = String.Empty
        Try
            ' The shared host storage store is created lazily on the first sample, so GetHostStats
            ' can query it later in this same call.
            If IsNothing(HStorageStats) Then HStorageStats = New mGloblive.ChartCollection(Of PerfCounter)(queueCount)
            ' Keeps only the text after the last backslash, so a path ending in \Disk Read
            ' Bytes/sec yields Disk Read Bytes/sec; with no backslash, LastIndexOf gives -1 and
            ' Substring(0) keeps the whole string.
            Dim index As Integer = InstanceCounter.LastIndexOf("\")
            counter_variable = InstanceCounter.Substring(index + 1)
            ' Host-level rows are the ones with an empty VMName; the filter uses DataTable.Select
            ' expression syntax, with each value passed through Quotes.
            hsearchquery = "HostName = " & Hyper_V_Suite_Common.mGlob.Quotes(hostname) & " And VMName = " & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) & " And CounterVariable =" & Hyper_V_Suite_Common.mGlob.Quotes(counter_variable)
            hsearchrows = CounterTable.Select(hsearchquery)
            ' Only counters registered in CounterTable for this host are stored and charted; with
            ' no matching row the sample is dropped without any log entry.
            If Not IsNothing(hsearchrows) AndAlso hsearchrows.Length > 0 Then
                Dim ReadIO = New mGloblive.ChartCollection(Of PerfCounter)(queueCount)
                Dim StorageChart = New PerfCounter
                ' History is gathered before the new sample is stored, so ReadIO holds the earlier
                ' matching samples in store order, followed by the new one last.
                GetHostStats(counter_variable, "Host Storage", hostname, Instance, ReadIO)
                ' Generate builds the point from the raw value and the time as a long time string;
                ' the identifying fields set next are what GetHostStats matches on in later calls.
                Dim pStorage As PerfCounter = StorageChart.Generate(pIOReadBytesPerSec, timestamp.ToLongTimeString)
                pStorage.Counter = counter_variable
                pStorage.HostName = hostname
                pStorage.InstanceName = Instance
                ' The sample goes into the shared store, which persists across calls, and into the
                ' local series, which is the only thing the chart receives.
                HStorageStats.AddItem(pStorage)
                ReadIO.Add(pStorage)

                ' BeginInvoke queues the draw on the UI thread and returns at once, so this method
                ' never touches chart controls itself; ReadIO is captured by the lambda and is not
                ' used again here.
                If initialize Then
                    Me.Dispatcher.BeginInvoke(New Action(Sub() DrawChart(ReadIO, hostname, 0, counter_variable, "HStorageChartReport")))
                Else
                    Me.Dispatcher.BeginInvoke(New Action(Sub() DrawChart(ReadIO, hostname, 0, counter_variable, "HStorageChartReport", resolution)))
                End If
            End If
        Catch ex As Exception
            ' Any failure, such as a null counter path, is logged under the tag CollectHostStorage
            ' and the sample is lost; nothing is rethrown to the caller.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "CollectHostStorage")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Same flow as CollectStorage but for one VM: CounterTable rows are matched on the VM name,
    ''' and the sample's HostName field holds vmname; chart index 1, VMMChartReport.
    ''' </summary>
    Private Sub CollectVMMemory(ByVal hostname As String, ByVal vmname As String, ByVal InstanceCounter As String, ByVal Instance As String,
                                ByVal pIOReadBytesPerSec As Double, ByVal timestamp As Date, ByVal initialize As Boolean)
        Dim counter_variable As String = String.Empty
        Dim vmInstanceList As List(Of String) = Nothing
        Dim vmsearchquery As String = String.Empty
        Dim vmsearchrows() As DataRow = Nothing
        vmsearchrows = Nothing
        Try
            Dim index As Integer = InstanceCounter.LastIndexOf("\")
            counter_variable = InstanceCounter.Substring(index + 1)
            If IsNothing(VMMemoryStats) Then VMMemoryStats = New mGloblive.ChartCollection(Of PerfCounter)(queueCount)
            vmInstanceList = New List(Of String)
            ' Unlike the other collectors, the series and the point generator are created before
            ' the CounterTable check, so they exist even when no row matches.
            Dim ReadIO = New mGloblive.ChartCollection(Of PerfCounter)(queueCount)
            Dim MemoryChart = New PerfCounter
            ' A sample is kept only if CounterTable has a row for this exact host, VM and counter
            ' combination.
            vmsearchquery = "HostName = " & Hyper_V_Suite_Common.mGlob.Quotes(hostname) & " And VMName = " & Hyper_V_Suite_Common.mGlob.Quotes(vmname) & " And CounterVariable =" & Hyper_V_Suite_Common.mGlob.Quotes(counter_variable)
            vmsearchrows = CounterTable.Select(vmsearchquery)
            If Not IsNothing(vmsearchrows) AndAlso vmsearchrows.Length > 0 Then
                GetVMStats(counter_variable, "VM Memory", vmname, Instance, ReadIO)
                Dim pMemory As PerfCounter = MemoryChart.Generate(pIOReadBytesPerSec, timestamp.ToLongTimeString)
                pMemory.Counter = counter_variable
                ' HostName is set to vmname rather than hostname, because GetVMStats receives
                ' vmname in its hostname parameter and matches on this field.
                pMemory.HostName = vmname
                pMemory.InstanceName = Instance
                VMMemoryStats.AddItem(pMemory)
                ReadIO.Add(pMemory)
                ' Both branches make the same call with no resolution argument, so the initialize
                ' flag does not change how VM memory charts are drawn.
                If initialize Then
                    Me.Dispatcher.BeginInvoke(New Action(Sub() DrawChart(ReadIO, vmname, 1, counter_variable, "VMMChartReport")))
                Else
                    Me.Dispatcher.BeginInvoke(New Action(Sub() DrawChart(ReadIO, vmname, 1, counter_variable, "VMMChartReport")))
                End If
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "CollectVMMemory")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Processor counterpart of CollectVMMemory: samples go into VMProcessorStats and are drawn as
    ''' chart index 2 into VMPChartReport.
    ''' </summary>
    Private Sub CollectVMProcessor(ByVal hostname As String, ByVal vmname As String, ByVal InstanceCounter As String, ByVal Instance As String,
                                   ByVal pIOReadBytesPerSec As Double, ByVal timestamp As Date, ByVal initialize As Boolean)
        Dim counter_variable As String = String.Empty
        Dim vmInstanceList As List(Of String) = Nothing
        Dim vmsearchquery As String = String.Empty
        Dim vmsearchrows() As DataRow = Nothing
        vmsearchrows = Nothing
        Try
            Dim index As Integer = InstanceCounter.LastIndexOf("\")
            counter_variable = InstanceCounter.Substring(index + 1)
            ' The processor store is created lazily, before the CounterTable check, so it exists
            ' even if no counter row matches.
            If IsNothing(VMProcessorStats) Then VMProcessorStats = New mGloblive.ChartCollection(Of PerfCounter)(queueCount)
            vmInstanceList = New List(Of String)
            vmsearchquery = "HostName = " & Hyper_V_Suite_Common.mGlob.Quotes(hostname) & " And VMName = " & Hyper_V_Suite_Common.mGlob.Quotes(vmname) & " And CounterVariable =" & Hyper_V_Suite_Common.mGlob.Quotes(counter_variable)
            vmsearchrows = CounterTable.Select(vmsearchquery)
            If Not IsNothing(vmsearchrows) AndAlso vmsearchrows.Length > 0 Then
                Dim ReadIO = New mGloblive.ChartCollection(Of PerfCounter)(queueCount)
                Dim ProcessorChart = New PerfCounter
                ' History for this VM, counter and instance is copied into ReadIO before the new
                ' point is stored, keeping the new point last in the series.
                GetVMStats(counter_variable, "VM Processor", vmname, Instance, ReadIO)
                Dim pProcessor As PerfCounter = ProcessorChart.Generate(pIOReadBytesPerSec, timestamp.ToLongTimeString)
                pProcessor.Counter = counter_variable
                pProcessor.HostName = vmname
                pProcessor.InstanceName = Instance
                VMProcessorStats.AddItem(pProcessor)
                ReadIO.Add(pProcessor)

                ' Both branches issue the same draw call, with no resolution passed.
                If initialize Then
                    Me.Dispatcher.BeginInvoke(New Action(Sub() DrawChart(ReadIO, vmname, 2, counter_variable, "VMPChartReport")))
                Else
                    Me.Dispatcher.BeginInvoke(New Action(Sub() DrawChart(ReadIO, vmname, 2, counter_variable, "VMPChartReport")))
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "CollectVMProcessor")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Network counterpart of CollectVMMemory: samples go into VMNetworkStats and are drawn as
    ''' chart index 3 into VMNChartReport.
    ''' </summary>
    Private Sub CollectVMNetwork(ByVal hostname As String, ByVal vmname As String, ByVal InstanceCounter As String, ByVal Instance As String,
                                 ByVal pIOReadBytesPerSec As Double, ByVal timestamp As Date, ByVal initialize As Boolean)
        Dim counter_variable As String = String.Empty
        Dim vmInstanceList As List(Of String) = Nothing
        Dim vmsearchquery As String = String.Empty
        Dim vmsearchrows() As DataRow = Nothing
        vmsearchrows = Nothing
        Try
            Dim index As Integer = InstanceCounter.LastIndexOf("\")
            counter_variable = InstanceCounter.Substring(index + 1)
            If IsNothing(VMNetworkStats) Then VMNetworkStats = New mGloblive.ChartCollection(Of PerfCounter)(queueCount)
            vmsearchquery = "HostName = " & Hyper_V_Suite_Common.mGlob.Quotes(hostname) & " And VMName = " & Hyper_V_Suite_Common.mGlob.Quotes(vmname) & " And CounterVariable =" & Hyper_V_Suite_Common.mGlob.Quotes(counter_variable)
            vmsearchrows = CounterTable.Select(vmsearchquery)
            If Not IsNothing(vmsearchrows) AndAlso vmsearchrows.Length > 0 Then
                Dim ReadIO = New mGloblive.ChartCollection(Of PerfCounter)(queueCount)
                Dim NetworkChart = New PerfCounter
                ' Reads from VMNetworkStats and may trim its oldest match before the new sample is
                ' added below.
                GetVMStats(counter_variable, "VM Network", vmname, Instance, ReadIO)
                Dim pNetwork As PerfCounter = NetworkChart.Generate(pIOReadBytesPerSec, timestamp.ToLongTimeString)
                pNetwork.Counter = counter_variable
                pNetwork.HostName = vmname
                pNetwork.InstanceName = Instance
                VMNetworkStats.AddItem(pNetwork)
                ReadIO.Add(pNetwork)
                If initialize Then
                    Me.Dispatcher.BeginInvoke(New Action(Sub() DrawChart(ReadIO, vmname, 3, counter_variable, "VMNChartReport")))
                Else
                    Me.Dispatcher.BeginInvoke(New Action(Sub() DrawChart(ReadIO, vmname, 3, counter_variable, "VMNChartReport")))
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "CollectVMNetwork")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Storage counterpart of CollectVMMemory: samples go into VMStorageStats and are drawn as
    ''' chart index 4 into VMSChartReport, separate from the host store used by CollectStorage.
    ''' </summary>
    Private Sub CollectVMStorage(ByVal hostname As String, ByVal vmname As String, ByVal InstanceCounter As String, ByVal Instance As String,
                                 ByVal pIOReadBytesPerSec As Double, ByVal timestamp As Date, ByVal initialize As Boolean)
        Dim counter_variable As String = String.Empty
        Dim vmInstanceList As List(Of String) = Nothing
        Dim vmsearchquery As String = String.Empty
        Dim vmsearchrows() As DataRow = Nothing
        vmsearchrows = Nothing
        Try
            Dim index As Integer = InstanceCounter.LastIndexOf("\")
            counter_variable = InstanceCounter.Substring(index + 1)
            If IsNothing(VMStorageStats) Then VMStorageStats = New mGloblive.ChartCollection(Of PerfCounter)(queueCount)
            vmsearchquery = "HostName = " & Hyper_V_Suite_Common.mGlob.Quotes(hostname) & " And VMName = " & Hyper_V_Suite_Common.mGlob.Quotes(vmname) & " And CounterVariable =" & Hyper_V_Suite_Common.mGlob.Quotes(counter_variable)
            vmsearchrows = CounterTable.Select(vmsearchquery)
            If Not IsNothing(vmsearchrows) AndAlso vmsearchrows.Length > 0 Then
                Dim ReadIO = New mGloblive.ChartCollection(Of PerfCounter)(queueCount)
                Dim StorageChart = New PerfCounter
                ' Reads from VMStorageStats, keyed on vmname, so VM storage history never mixes
                ' with HStorageStats.
                GetVMStats(counter_variable, "VM Storage", vmname, Instance, ReadIO)
                Dim pStorage As PerfCounter = StorageChart.Generate(pIOReadBytesPerSec, timestamp.ToLongTimeString)
                pStorage.Counter = counter_variable
                pStorage.HostName = vmname
                pStorage.InstanceName = Instance
                VMStorageStats.AddItem(pStorage)
                ReadIO.Add(pStorage)
                If initialize Then
                    Me.Dispatcher.BeginInvoke(New Action(Sub() DrawChart(ReadIO, vmname, 4, counter_variable, "VMSChartReport")))
                Else
                    Me.Dispatcher.BeginInvoke(New Action(Sub() DrawChart(ReadIO, vmname, 4, counter_variable, "VMSChartReport")))
                End If
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "CollectVMStorage")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Copies every sample in the chosen host store whose Counter, HostName and InstanceName all
    ''' match into the caller's queue, in store order, then trims the store. The name argument picks
    ''' the store; an unrecognised name leaves queue unchanged.
    ''' </summary>
    Private Sub GetHostStats(ByVal value As String, ByVal name As String, ByVal hostname As String, ByVal instance As String, ByRef queue As mGloblive.ChartCollection(Of PerfCounter))
        Dim InstanceChart As PerfCounter = Nothing
        Dim queryResult As Object = Nothing
        Dim parentqueue As New mGloblive.ChartCollection(Of PerfCounter)(queueCount)
        Try
            Select Case name
                Case "Host Memory"
                    ' The query is deferred and only runs during the For Each below; the store is
                    ' modified only after that loop ends, so the removal does not disturb the
                    ' enumeration.
                    queryResult = (From PerformanceCounter In HMemoryStats.queue Where (PerformanceCounter.Counter = value AndAlso PerformanceCounter.HostName = hostname AndAlso PerformanceCounter.InstanceName = instance) Select PerformanceCounter)
                    For Each counter As PerfCounter In queryResult
                        queue.Add(counter)
                        ' parentqueue is a local tally of the matches, used only for the size
                        ' check and cleared in Finally.
                        parentqueue.AddItem(counter)
                    Next
                    ' With more than five matches, this removes from the shared store the first
                    ' sample placed in queue, which is the oldest match when the caller passes an
                    ' empty queue. Only one sample goes per call: a store holding 8 matches drops
                    ' to 7, while queue still holds all 8.
                    If parentqueue.queue.Count > 5 Then HMemoryStats.RemoveItem(queue.queue.Item(0))

                Case "Host Processor"
                    queryResult = (From PerformanceCounter In HProcessorStats.queue Where (PerformanceCounter.Counter = value AndAlso PerformanceCounter.HostName = hostname AndAlso PerformanceCounter.InstanceName = instance) Select PerformanceCounter)
                    For Each counter As PerfCounter In queryResult
                        queue.Add(counter)
                        parentqueue.AddItem(counter)
                    Next
                    ' Same copy and trim rule as Host Memory, applied to HProcessorStats.
                    If parentqueue.queue.Count > 5 Then HProcessorStats.RemoveItem(queue.queue.Item(0))

                Case "Host Network"
                    queryResult = (From PerformanceCounter In HNetworkStats.queue Where (PerformanceCounter.Counter = value AndAlso PerformanceCounter.HostName = hostname AndAlso PerformanceCounter.InstanceName = instance) Select PerformanceCounter)
                    For Each counter As PerfCounter In queryResult
                        queue.Add(counter)
                        parentqueue.AddItem(counter)
                    Next
                    ' Same copy and trim rule, applied to HNetworkStats.
                    If parentqueue.queue.Count > 5 Then HNetworkStats.RemoveItem(queue.queue.Item(0))

                Case "Host Storage"
                    queryResult = (From PerformanceCounter In HStorageStats.queue Where (PerformanceCounter.Counter = value AndAlso PerformanceCounter.HostName = hostname AndAlso PerformanceCounter.InstanceName = instance) Select PerformanceCounter)
                    For Each counter As PerfCounter In queryResult
                        queue.Add(counter)
                        parentqueue.AddItem(counter)
                    Next
                    ' Same copy and trim rule, applied to HStorageStats, which CollectStorage
                    ' creates before calling here.
                    If parentqueue.queue.Count > 5 Then HStorageStats.RemoveItem(queue.queue.Item(0))
            End Select
        Catch ex As Exception
            ' A failure is logged under GetHostStats; any samples already copied into queue stay
            ' there for the caller.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "GetHostStats")
        Finally
            ' Finally empties and releases the local tally whether or not the query failed.
            parentqueue.Clear()
            parentqueue = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' VM counterpart of GetHostStats, with the same match, copy and trim rules plus a VM Summary
    ''' case over VMSummaryStats; hostname here carries the VM name stored in each sample's
    ''' HostName.
    ''' </summary>
    Private Sub GetVMStats(ByVal value As String, ByVal name As String, ByVal hostname As String, ByVal instance As String, ByRef queue As mGloblive.ChartCollection(Of PerfCounter))
        Dim InstanceChart As PerfCounter = Nothing
        Dim queryResult As Object = Nothing
        Dim parentqueue As New mGloblive.ChartCollection(Of PerfCounter)(queueCount)
        Dim vmsearchquery As String = String.Empty
        Dim vmsearchrows() As DataRow = Nothing
        Try

            Select Case name
                Case "VM Memory"
                    queryResult = (From PerformanceCounter In VMMemoryStats.queue Where (PerformanceCounter.Counter = value AndAlso PerformanceCounter.HostName = hostname AndAlso PerformanceCounter.InstanceName = instance) Select PerformanceCounter)
                    For Each counter As PerfCounter In queryResult
                        queue.Add(counter)
                        parentqueue.AddItem(counter)
                    Next
                    ' More than five matches removes the first sample copied into queue from
                    ' VMMemoryStats; queue itself keeps it.
                    If parentqueue.queue.Count > 5 Then VMMemoryStats.RemoveItem(queue.queue.Item(0))
                Case "VM Processor"
                    queryResult = (From PerformanceCounter In VMProcessorStats.queue Where (PerformanceCounter.Counter = value AndAlso PerformanceCounter.HostName = hostname AndAlso PerformanceCounter.InstanceName = instance) Select PerformanceCounter)
                    For Each counter As PerfCounter In queryResult
                        queue.Add(counter)
                        parentqueue.AddItem(counter)
                    Next
                    ' Same trim rule, applied to VMProcessorStats.
                    If parentqueue.queue.Count > 5 Then VMProcessorStats.RemoveItem(queue.queue.Item(0))
                Case "VM Network"
                    queryResult = (From PerformanceCounter In VMNetworkStats.queue Where (PerformanceCounter.Counter = value AndAlso PerformanceCounter.HostName = hostname AndAlso PerformanceCounter.InstanceName = instance) Select PerformanceCounter)
                    For Each counter As PerfCounter In queryResult
                        queue.Add(counter)
                        parentqueue.AddItem(counter)
                    Next
                    ' Same trim rule, applied to VMNetworkStats.
                    If parentqueue.queue.Count > 5 Then VMNetworkStats.RemoveItem(queue.queue.Item(0))

                Case "VM Storage"
                    queryResult = (From PerformanceCounter In VMStorageStats.queue Where (PerformanceCounter.Counter = value AndAlso PerformanceCounter.HostName = hostname AndAlso PerformanceCounter.InstanceName = instance) Select PerformanceCounter)
                    For Each counter As PerfCounter In queryResult
                        queue.Add(counter)
                        parentqueue.AddItem(counter)
                    Next
                    ' Same trim rule, applied to VMStorageStats.
                    If parentqueue.queue.Count > 5 Then VMStorageStats.RemoveItem(queue.queue.Item(0))

                Case "VM Summary"
                    queryResult = (From PerformanceCounter In VMSummaryStats.queue Where (PerformanceCounter.Counter = value AndAlso PerformanceCounter.HostName = hostname AndAlso PerformanceCounter.InstanceName = instance) Select PerformanceCounter)
                    For Each counter As PerfCounter In queryResult
                        queue.Add(counter)
                        parentqueue.AddItem(counter)
                    Next
                    ' Same trim rule, applied to VMSummaryStats.
                    If parentqueue.queue.Count > 5 Then VMSummaryStats.RemoveItem(queue.queue.Item(0))

            End Select
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "GetVMStats")
        Finally
            ' The local tally is cleared even when a store is Nothing and the query throws.
            parentqueue.Clear()
            parentqueue = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Back-fills the chosen host store with queueCount zero-valued samples, each older than
    ''' timestamp and added newest first, so a chart has earlier points before real data arrives.
    ''' </summary>
    Private Sub InitalizeHost(ByVal hostname As String, ByVal InstanceParent As String, ByVal InstanceCounter As String, ByVal Instance As String, ByVal timestamp As Date)
        Dim timeFill As Date = timestamp
        Try
            Select Case InstanceParent
                Case "Host Memory"
                    ' Example: with timestamp 10:00:10 and queueCount 3, samples are added at
                    ' 10:00:09, 10:00:08 and 10:00:07, all with ByteCount 0.
                    For i As Integer = 0 To queueCount - 1
                        timeFill = timeFill.AddSeconds(-1)
                        If timestamp.Equals(timeFill) Then Continue For
                        ' The store must already exist; if it is Nothing, the exception is caught
                        ' below and logged, and no filler is written. Counter is stored as the
                        ' InstanceCounter passed in, so GetHostStats matches these fillers only if
                        ' that value equals the short name the collectors derive.
                        HMemoryStats.AddItem(New PerfCounter() With {.Timestamp = timeFill, .ByteCount = 0, .HostName = hostname, .Counter = InstanceCounter, .InstanceName = Instance})
                    Next

                Case "Host Processor"
                    For i As Integer = 0 To queueCount - 1
                        ' Processor filler steps back two seconds per sample: with timestamp
                        ' 10:00:10 and queueCount 3, the points fall at 10:00:08, 10:00:06 and
                        ' 10:00:04.
                        timeFill = timeFill.AddSeconds(-1)
                        timeFill = timeFill.AddSeconds(-1)
                        If timestamp.Equals(timeFill) Then Continue For
                        HProcessorStats.AddItem(New PerfCounter() With {.Timestamp = timeFill, .ByteCount = 0, .HostName = hostname, .Counter = InstanceCounter, .InstanceName = Instance})
                    Next
                Case "Host Network"
                    For i As Integer = 0 To queueCount - 1
                        timeFill = timeFill.AddSeconds(-1)
                        If timestamp.Equals(timeFill) Then Continue For
                        HNetworkStats.AddItem(New PerfCounter() With {.Timestamp = timeFill, .ByteCount = 0, .HostName = hostname, .Counter = InstanceCounter, .InstanceName = Instance})
                    Next
                Case "Host Storage"
                    For i As Integer = 0 To queueCount - 1
                        timeFill = timeFill.AddSeconds(-1)
                        If timestamp.Equals(timeFill) Then Continue For
                        ' Fills HStorageStats, the same store CollectStorage reads, so its history
                        ' starts with these zero points.
                        HStorageStats.AddItem(New PerfCounter() With {.Timestamp = timeFill, .ByteCount = 0, .HostName = hostname, .Counter = InstanceCounter, .InstanceName = Instance})
                    Next

            End Select

        Catch ex As Exception
            ' A failure is logged under InitalizeHost; samples added before the failure stay in
            ' the store.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "InitalizeHost")
        End Try
    End Sub

#End Region

End Class
