' Polls Windows performance counters for the selected host through PowerShell's Get-Counter,
' either in a local runspace or after opening a remote session with stored credentials, and routes
' each sample to a per-category collector. DCounterList maps a counter path fragment to a category
' such as "Host Memory" or "VM Network"; SaveCounterValueToChartCollection uses that category to
' pick a collector, and for VM categories also the first selected VM named in the path. Each host
' collector keeps a running per-category ChartCollection, checks CounterTable for a matching
' host-level row, and then hands the sample to the UI thread through the Dispatcher, either to
' save it or to update a chart depending on the StartCollection flag. ClearChartCollection
' discards the shared category collections so the host collectors here rebuild theirs on next use,
' and the FillGrid methods bind the live-monitor tab's ListBox and toggle it against a placeholder
' Grid.
Imports System.Data
Imports System.Data.DataColumn
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Management
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Security
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports Hyper_V_Suite_Common

Partial Public Class MointorReport
    Inherits UserControl

    ''' <summary>
    ''' Passed to every ChartCollection constructor below, so the shared per-category collections
    ''' and the per-call ones are all built with the same setting.
    ''' </summary>
    Private _IntervalCollection As Integer


    ''' <summary>
    ''' Runs one Get-Counter poll for SelectedHost and forwards each matching sample;
    ''' StartCollection is passed through unchanged and decides, in the collectors, whether samples
    ''' are saved or used to update the charts. Exceptions anywhere in the poll are logged rather
    ''' than raised.
    ''' </summary>
    Private Sub GetPerformanceCounterForHost(ByVal StartCollection As Boolean)


        Dim Rs As Runspace = Nothing
        Dim Psh As PowerShell = Nothing
        Dim HostSession As New Collection(Of PSSession)
        Dim Pwd As SecureString = New SecureString()
        Dim Res As New Collection(Of PSObject)

        ' Typed Object so the counter result members (Length, Path, InstanceName, CookedValue) are
        ' resolved by late binding at run time.
        Dim TimeStamp, CounterSample, dateValue As Object

        Dim strExtraInfromation As String = ""
        Try

            ' The local path is taken for the machine's own name or when IsLocalCredential is set;
            ' Or evaluates both operands, unlike OrElse.
            If SelectedHost = System.Environment.MachineName Or IsLocalCredential Then
                Rs = RunspaceFactory.CreateRunspace()
                Psh = PowerShell.Create()
                Dim CmdLets As New PSCommand

                Rs.Open()

                CmdLets.AddCommand("Get-Counter")
                CmdLets.AddParameter("ComputerName", SelectedHost)
                ' lstCounter supplies every counter path to sample, so one Get-Counter call covers
                ' all categories at once.
                CmdLets.AddParameter("Counter", lstCounter)

                Psh.Commands = CmdLets
                Psh.Runspace = Rs
                Res = Psh.Invoke()

                ' Each result is one sample set whose TimeStamp applies to all its CounterSamples.
                ' A sample is compared against every DCounterList key ignoring case, so a path
                ' containing two keys is forwarded once per key; e.g. key "Memory" matches a path
                ' ending in "\memory\available mbytes".
                For Each obj As PSObject In Res
                    TimeStamp = obj.Properties("TimeStamp").Value
                    CounterSample = obj.Properties("CounterSamples").Value
                    ' An empty CounterSamples set is skipped, so nothing is forwarded for that
                    ' timestamp.
                    If CounterSample.Length > 0 Then
                        For Each CounterRes As Object In CounterSample
                            For Each VM As KeyValuePair(Of String, String) In DCounterList
                                Dim PathForCounter As String = CounterRes.Path
                                If PathForCounter.ToLower.Contains(VM.Key.ToLower) Then

                                    ' TimeStamp is an Object here and is converted to the Date
                                    ' parameter at the call.
                                    SaveCounterValueToChartCollection(PathForCounter, CounterRes.InstanceName, CounterRes.CookedValue, VM.Value, VM.Key, TimeStamp, StartCollection)

                                End If
                            Next

                        Next
                    End If
                Next


            Else
                ' The stored password is copied character by character into the SecureString,
                ' since PSCredential takes its password only in that form.
                Dim profname As String = Password
                For Each Ch In profname
                    Pwd.AppendChar(Ch)
                Next
                Dim PsUser As PSCredential = New PSCredential(UserName, Pwd)
                Rs = RunspaceFactory.CreateRunspace()
                Psh = PowerShell.Create()
                Dim CmdLets As New PSCommand
                CmdLets.AddCommand("New-PSSession")
                CmdLets.AddParameter("ComputerName", SelectedHost)
                CmdLets.AddParameter("Credential", PsUser)

                Psh.Commands = CmdLets
                Rs.Open()
                Psh.Runspace = Rs
                ' New-PSSession runs in the new runspace with the credential and the returned
                ' sessions are kept in HostSession; the same PowerShell instance is then reused
                ' with a fresh command list for Get-Counter.
                HostSession = Psh.Invoke(Of Runspaces.PSSession)()

                CmdLets = New PSCommand
                CmdLets.AddCommand("Get-Counter")
                CmdLets.AddParameter("ComputerName", SelectedHost)
                CmdLets.AddParameter("Counter", lstCounter)
                Psh.Commands = CmdLets

                Res = Psh.Invoke()
                ' Non-terminating errors from Get-Counter do not throw, so they are read from the
                ' error stream and logged one by one; any results that did arrive are still
                ' processed below.
                If Psh.Streams.Error.Count > 0 Then

                    For Each er As ErrorRecord In Psh.Streams.Error

                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, er.Exception.Message, "Live Monitor-Report", "GetCounterFromHost-CollectCounter")

                    Next

                End If


                ' Same matching and forwarding as the local branch above.
                For Each obj As PSObject In Res
                    TimeStamp = obj.Properties("TimeStamp").Value
                    CounterSample = obj.Properties("CounterSamples").Value
                    If CounterSample.Length > 0 Then
                        For Each CounterRes As Object In CounterSample
                            For Each VM As KeyValuePair(Of String, String) In DCounterList
                                Dim PathForCounter As String = CounterRes.Path
                                If PathForCounter.ToLower.Contains(VM.Key.ToLower) Then

                                    SaveCounterValueToChartCollection(PathForCounter, CounterRes.InstanceName, CounterRes.CookedValue, VM.Value, VM.Key, TimeStamp, StartCollection)

                                End If
                            Next

                        Next
                    End If
                Next
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "GetPerformanceCounterForHost")
        Finally
            ' Cleanup runs for both branches and after a logged error; Res is cleared so the
            ' returned PSObjects are not held after the poll.
            Rs.Close()
            Rs.Dispose()
            Psh.Dispose()
            Res.Clear()
            Rs = Nothing


        End Try
    End Sub

    ''' <summary>
    ''' Resets the live-monitor tab to its first page, then scans that page's content children,
    ''' reached through late-bound Content.Content.Children, for a ListBox bound to the host list
    ''' and a Grid. Types are matched by exact name, so a subclass of ListBox or Grid is not
    ''' recognised.
    ''' </summary>
    Private Sub FillGridIntoHost()
        Try
            Dim lb As ListBox
            Dim g As Grid
            tabLiveMonitor.SelectedIndex = 0
            For Each child In tabLiveMonitor.SelectedItem.content.content.children

                If child.GetType.ToString = "System.Windows.Controls.ListBox" Then
                    lb = CType(child, ListBox)
                    ' Binding before setting index 0 makes the first host selected whenever the
                    ' list is non-empty.
                    lb.ItemsSource = home.TempList
                    lb.SelectedIndex = 0
                ElseIf child.GetType.ToString = "System.Windows.Controls.Grid" Then
                    g = child
                End If
            Next
            ' If no ListBox was found, lb stays Nothing and ValidateListBoxItems leaves visibility
            ' unchanged.
            ValidateListBoxItems(lb, g)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "FillGridIntoHost")
        End Try
    End Sub
    ''' <summary>
    ''' Same scan as FillGridIntoHost but on whichever tab is currently selected, binding the VM
    ''' list instead of the host list.
    ''' </summary>
    Private Sub FillGridIntoVM()
        Try
            Dim lb As ListBox
            Dim g As Grid
            For Each child In tabLiveMonitor.SelectedItem.content.content.children

                If child.GetType.ToString = "System.Windows.Controls.ListBox" Then
                    lb = CType(child, ListBox)
                    lb.ItemsSource = vmHome.TempVMList
                    lb.SelectedIndex = 0
                ElseIf child.GetType.ToString = "System.Windows.Controls.Grid" Then
                    g = child
                End If
            Next
            ValidateListBoxItems(lb, g)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "FillGridIntoVM")
        End Try

    End Sub


    ''' <summary>
    ''' Routes one sample by its DCounterList category. Host categories go straight to the host
    ''' collectors for SelectedHost; VM categories first look for the VM whose name appears in the
    ''' counter path. Any other category is ignored.
    ''' </summary>
    Private Sub SaveCounterValueToChartCollection(ByVal PathForCounter As String, ByVal InstName As String, ByVal CookedValue As Double,
                                                  ByVal VMNameTemp As String, ByVal counter As String, ByVal dateValue As Date, ByVal StartCollection As Boolean)
        Dim availableCounter As Boolean = False

        Try

            Select Case VMNameTemp
                Case "Host Memory"
                    CollectHostMemory(SelectedHost, PathForCounter, InstName, CookedValue, dateValue, StartCollection, counter)
                Case "Host Processor"
                    CollectHostProcessor(SelectedHost, PathForCounter, InstName, CookedValue, dateValue, StartCollection, counter)
                Case "Host Network"
                    CollectHostNetwork(SelectedHost, PathForCounter, InstName, CookedValue, dateValue, StartCollection, counter)
                Case "Host Storage"
                    CollectStorage(SelectedHost, PathForCounter, InstName, CookedValue, dateValue, StartCollection, counter)
                Case "VM Memory"
                    ' Only the first VM in lstSelectedVM whose name the path contains, ignoring
                    ' case, gets the sample; with VMs "Web" then "Web2", a path naming "web2" is
                    ' credited to "Web" because that name is checked first. A path naming no
                    ' selected VM is dropped.
                    For Each Vm In lstSelectedVM
                        If PathForCounter.ToLower.Contains(Vm.ToLower) Then
                            CollectVMMemory(SelectedHost, Vm, PathForCounter, InstName, CookedValue, dateValue, StartCollection)
                            Exit For
                        End If
                    Next
                Case "VM Processor"
                    For Each Vm In lstSelectedVM
                        If PathForCounter.ToLower.Contains(Vm.ToLower) Then
                            CollectVMProcessor(SelectedHost, Vm, PathForCounter, InstName, CookedValue, dateValue, StartCollection)
                            Exit For
                        End If
                    Next
                Case "VM Network"

                    For Each Vm In lstSelectedVM
                        If PathForCounter.ToLower.Contains(Vm.ToLower) Then
                            CollectVMNetwork(SelectedHost, Vm, PathForCounter, InstName, CookedValue, dateValue, StartCollection)
                            Exit For
                        End If
                    Next
                Case "VM Storage"

                    For Each Vm In lstSelectedVM
                        If PathForCounter.ToLower.Contains(Vm.ToLower) Then
                            CollectVMStorage(SelectedHost, Vm, PathForCounter, InstName, CookedValue, dateValue, StartCollection)
                            Exit For
                        End If
                    Next

            End Select
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "SaveCounterValueToChartCollection")
        End Try
    End Sub

    ''' <summary>
    ''' Clears and releases all eight category collections, host and VM; each is set to Nothing
    ''' after clearing so that a collector's IsNothing check creates a fresh collection on the next
    ''' sample.
    ''' </summary>
    Private Sub ClearChartCollection()
        Try

            If Not IsNothing(HMemoryStats) Then
                HMemoryStats.Clear()
                HMemoryStats = Nothing
            End If
            If Not IsNothing(HProcessorStats) Then
                HProcessorStats.Clear()
                HProcessorStats = Nothing
            End If
            If Not IsNothing(HNetworkStats) Then
                HNetworkStats.Clear()
                HNetworkStats = Nothing
            End If
            If Not IsNothing(HStorageStats) Then
                HStorageStats.Clear()
                HStorageStats = Nothing
            End If


            If Not IsNothing(VMMemoryStats) Then
                VMMemoryStats.Clear()
                VMMemoryStats = Nothing
            End If
            If Not IsNothing(VMProcessorStats) Then
                VMProcessorStats.Clear()
                VMProcessorStats = Nothing
            End If
            If Not IsNothing(VMNetworkStats) Then
                VMNetworkStats.Clear()
                VMNetworkStats = Nothing
            End If
            If Not IsNothing(VMStorageStats) Then
                VMStorageStats.Clear()
                VMStorageStats = Nothing
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "ClearChartCollection")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the ListBox and hides the placeholder Grid when the list has items, and the reverse
    ''' when it is empty. With no ListBox nothing changes; a ListBox without a Grid raises an
    ''' exception that the Catch logs.
    ''' </summary>
    Private Sub ValidateListBoxItems(ByVal lb As ListBox, ByVal g As Grid)
        Try
            If Not lb Is Nothing Then
                If lb.Items.Count > 0 Then
                    g.Visibility = System.Windows.Visibility.Collapsed
                    lb.Visibility = System.Windows.Visibility.Visible
                Else
                    g.Visibility = System.Windows.Visibility.Visible
                    lb.Visibility = System.Windows.Visibility.Collapsed
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "ValidateListBoxItems")
        End Try
    End Sub
    Private Sub ValidateTabControl()
        Try
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "ValidateTabControl")
        End Try
    End Sub
#Region "Chart Collection"
    ''' <summary>
    ''' Records one host memory sample. The counter name is the text after the last backslash of the
    ''' path, e.g. "\\HOST\Memory\Available MBytes" gives "Available MBytes"; with no backslash
    ''' LastIndexOf returns -1 and the whole path is used. The sample is kept only if CounterTable
    ''' has a row for this host with an empty VMName and that counter name.
    ''' </summary>
    Private Sub CollectHostMemory(ByVal HostName As String, ByVal Path As String, ByVal InstName As String, ByVal CookedValue As Double, _
                                   ByVal TimeStamp As Date, ByVal StartChartCollection As Boolean, ByVal counter As String)
        Dim item As PerfCounter
        Dim hshMemory As ChartCollection(Of PerfCounter)
        ' Local copies captured by the lambdas passed to the Dispatcher, so the deferred UI work
        ' sees this call's values.
        Dim CounterValue As Double = CookedValue
        Dim HostName1 As String = HostName
        Dim InstName1 As String = InstName
        Dim Time1 As Date = TimeStamp
        Dim CounterVariable As String = ""
        Dim startindex As Integer
        Dim HostFileter As String = String.Empty
        Try
            ' The shared collection is created on first use, including after ClearChartCollection
            ' has set it to Nothing.
            If IsNothing(HMemoryStats) Then
                HMemoryStats = New ChartCollection(Of PerfCounter)(_IntervalCollection)
            End If
            startindex = Path.LastIndexOf("\")
            CounterVariable = Path.Substring(startindex + 1)
            ' VMName is matched against an empty quoted string, so only host-level counter rows
            ' qualify.
            HostFileter = "HostName = " & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & " And VMName = " & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) _
                                             & " And CounterVariable =" & Hyper_V_Suite_Common.mGlob.Quotes(CounterVariable)
            Dim rows() As DataRow = CounterTable.Select(HostFileter)
            If IsNothing(rows) = False AndAlso rows.Length > 0 Then
                ' A fresh per-call collection handed to GetHostStats before the new sample is
                ' appended to it, and then passed to UpdateHostMemory.
                hshMemory = New ChartCollection(Of PerfCounter)(_IntervalCollection)
                item = New PerfCounter
                GetHostStats(CounterVariable, "Host Memory", HostName, InstName, hshMemory)
                ' Generate builds the chart point from the cooked value and the time of day as a
                ' long time string, so the date part of the timestamp is not in this label.
                Dim TempStats = item.Generate(CookedValue, TimeStamp.ToLongTimeString)
                TempStats.Counter = CounterVariable
                TempStats.HostName = HostName
                TempStats.InstanceName = InstName
                ' The same point goes to the shared HMemoryStats through AddItem and to the
                ' per-call collection through Add.
                HMemoryStats.AddItem(TempStats)
                hshMemory.Add(TempStats)
                ' When collection is starting, SaveHostMem is queued on the UI thread without
                ' waiting; otherwise UpdateHostMemory runs through Invoke, which blocks this
                ' thread until the UI work finishes, unlike the processor and network collectors,
                ' which queue both calls.
                If StartChartCollection = True Then
                    Me.Dispatcher.BeginInvoke(New Action(Sub() SaveHostMem(CounterVariable, CounterValue, Time1, InstName1)))
                Else
                    Me.Dispatcher.Invoke(Sub() UpdateHostMemory(CounterVariable, CounterValue, Time1, InstName1, hshMemory))
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "CollectHostMemory")
        Finally
            item = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Processor variant of CollectHostMemory with the same counter-name extraction and
    ''' CounterTable check; here the per-call collection is created before the check, and both UI
    ''' calls are queued with BeginInvoke.
    ''' </summary>
    Private Sub CollectHostProcessor(ByVal HostName As String, ByVal Path As String, ByVal InstName As String, ByVal CookedValue As Double, _
                                  ByVal TimeStamp As Date, ByVal StartChartCollection As Boolean, ByVal counter As String)
        Dim hshProcessor As ChartCollection(Of PerfCounter)
        Dim item As PerfCounter
        Dim CounterValue As Double = CookedValue
        Dim HostName1 As String = HostName
        Dim InstName1 As String = InstName
        Dim Time1 As Date = TimeStamp
        Dim CounterVariable As String = ""
        Dim startindex As Integer
        Dim HostFileter As String = String.Empty
        Try
            hshProcessor = New ChartCollection(Of PerfCounter)(_IntervalCollection)
            If IsNothing(HProcessorStats) Then
                HProcessorStats = New ChartCollection(Of PerfCounter)(_IntervalCollection)
            End If
            startindex = Path.LastIndexOf("\")
            CounterVariable = Path.Substring(startindex + 1)
            Dim lstInstance As New List(Of String)
            HostFileter = "HostName = " & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & " And VMName = " & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) _
                                            & " And CounterVariable =" & Hyper_V_Suite_Common.mGlob.Quotes(CounterVariable)
            Dim rows() As DataRow = CounterTable.Select(HostFileter)
            If IsNothing(rows) = False AndAlso rows.Length > 0 Then

                item = New PerfCounter
                GetHostStats(CounterVariable, "Host Processor", HostName, InstName, hshProcessor)

                Dim TempStats = item.Generate(CookedValue, TimeStamp.ToLongTimeString)
                TempStats.Counter = CounterVariable
                TempStats.HostName = HostName
                TempStats.InstanceName = InstName
                HProcessorStats.AddItem(TempStats)

                hshProcessor.Add(TempStats)
                If StartChartCollection = True Then
                    Me.Dispatcher.BeginInvoke(New Action(Sub() SaveHostProc(CounterVariable, CounterValue, Time1, InstName1)))
                Else
                    ' BeginInvoke returns at once, so UpdateHostProcessor may run after this
                    ' method has exited; the captured locals keep its arguments fixed.
                    Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateHostProcessor(CounterVariable, CounterValue, Time1, InstName1, hshProcessor)))
                End If
                item = Nothing
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "CollectHostProcessor")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Network variant of CollectHostMemory; it differs only in its collections, its GetHostStats
    ''' category and in queuing the update with BeginInvoke instead of waiting on Invoke.
    ''' </summary>
    Private Sub CollectHostNetwork(ByVal HostName As String, ByVal Path As String, ByVal InstName As String, ByVal CookedValue As Double, _
                              ByVal TimeStamp As Date, ByVal StartChartCollection As Boolean, ByVal counter As String)
        Dim item As PerfCounter
        Dim hshNetwork As ChartCollection(Of PerfCounter)
        Dim CounterValue As Double = CookedValue
        Dim HostName1 As String = HostName
        Dim InstName1 As String = InstName
        Dim Time1 As Date = TimeStamp
        Dim CounterVariable As String = ""
        Dim startindex As Integer
        Dim HostFileter As String = String.Empty
        Try
            If IsNothing(HNetworkStats) Then
                HNetworkStats = New ChartCollection(Of PerfCounter)(_IntervalCollection)
            End If
            startindex = Path.LastIndexOf("\")
            CounterVariable = Path.Substring(startindex + 1)
            ' As in the memory collector, only a host-level row for this counter name lets the
            ' sample through.
            HostFileter = "HostName = " & Hyper_V_Suite_Common.mGlob.Quotes(HostName) & " And VMName = " & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty) _
                                            & " And CounterVariable =" & Hyper_V_Suite_Common.mGlob.Quotes(CounterVariable)
            Dim rows() As DataRow = CounterTable.Select(HostFileter)
            If IsNothing(rows) = False AndAlso rows.Length > 0 Then
                hshNetwork = New ChartCollection(Of PerfCounter)(_IntervalCollection)
                item = New PerfCounter
                GetHostStats(CounterVariable, "Host Network", HostName, InstName, hshNetwork)

                Dim TempStats = item.Generate(CookedValue, TimeStamp.ToLongTimeString)
                TempStats.Counter = CounterVariable
                TempStats.HostName = HostName
                TempStats.InstanceName = InstName
                HNetworkStats.AddItem(TempStats)
                hshNetwork.Add(TempStats)
                If StartChartCollection = True Then
                    Me.Dispatcher.BeginInvoke(New Action(Sub() SaveHostNw(CounterVariable, CounterValue, Time1, InstName1)))
                Else
                    Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateHostNetwork(CounterVariable, CounterValue, Time1, InstName1, hshNetwork)))
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor-Report", "CollectHostNetwork")
        Finally
        End Try
    End Sub
#End Region

End Class
