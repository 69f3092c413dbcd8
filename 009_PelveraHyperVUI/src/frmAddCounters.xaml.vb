' Shows a WPF dialog with a tree of performance counters recorded for the selected host or VM
' monitoring tasks, where the user ticks the counters to report on. On load, each report category
' name in DSelectedReport drives a database read for every selected task, and the Collect methods
' merge the results into a per-category map of counter to task and a list of tasks. The Fill
' methods then group each category's counters by task and pass each group to a Load method, which
' builds the task node and one checkbox per counter. The check and uncheck handlers keep a working
' selection in step with the boxes, with one dictionary for host mode and one for VM mode. criOk
' copies that selection into DSelectedCounter only when it is not empty. blnformVM picks the mode
' and is read both on load and on OK.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.mVariables
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input

''' <summary>
''' The public members are the dialog's inputs and results: blnformVM, DSelectedReport,
''' DSelectedCounter and the DSelectedHost or DSelectedVM list go in, and DSelectedCounter and
''' blnDialogSucceed hold the outcome.
''' </summary>
Public Class frmAddCounters

    ''' <summary>
    ''' Source name passed to WriteToLog by each Catch block in this class.
    ''' </summary>
    Public Const MODULE_NAME = "Performance Reports-AddCounter"
    ''' <summary>
    ''' Map from counter name to category name. Nothing in this class assigns it, so it has to be
    ''' set before the window loads. The Load methods read it to pre-tick boxes, the uncheck
    ''' handlers remove entries from it at once, and criOk adds the new selection to it.
    ''' </summary>
    Public Property DSelectedCounter As Dictionary(Of String, String)

    ''' <summary>
    ''' Monitoring tasks read in host mode; each entry supplies the TaskName and HostName passed to
    ''' the database helper.
    ''' </summary>
    Public DSelectedHost As New List(Of PerformanceCollection)
    ''' <summary>
    ''' Monitoring tasks read in VM mode; each entry also supplies the VMName passed to the helper.
    ''' </summary>
    Public DSelectedVM As New List(Of PerformanceCollection)
    ''' <summary>
    ''' Keyed by report category name, for example "Host Memory" or "VM Storage"; only the keys
    ''' decide which categories are collected and shown. When a box of a category that is not yet
    ''' present is ticked, the check handlers add that category with the task part of the box's tag
    ''' as its value.
    ''' </summary>
    Public DSelectedReport As New Dictionary(Of String, String)
    ''' <summary>
    ''' True selects VM mode, meaning the VM lists, the VM dictionaries and the VMMemory handlers;
    ''' False selects host mode.
    ''' </summary>
    Public blnformVM As Boolean

    ''' <summary>
    ''' Per-category maps from counter name to the task value returned with it by the database
    ''' helper. They are keyed by counter name, so when two tasks report the same counter only the
    ''' first task's entry is kept.
    ''' </summary>
    Private dicHostMem As New Dictionary(Of String, String)
    Private dicHostProc As New Dictionary(Of String, String)
    Private dicHostNetwork As New Dictionary(Of String, String)
    Private dicHostStorage As New Dictionary(Of String, String)
    Private dicVMMem As New Dictionary(Of String, String)
    Private dicVMNetwork As New Dictionary(Of String, String)
    Private dicVMProc As New Dictionary(Of String, String)
    Private dicVMStorage As New Dictionary(Of String, String)
    Private dicVMSummary As New Dictionary(Of String, String)

    ''' <summary>
    ''' Distinct task values per category, in the order first seen. Each one becomes a task node in
    ''' the tree, and its counters are picked from the matching dictionary by value.
    ''' </summary>
    Private lstHostMemTaskID As New List(Of String)
    Private lstHostProcTaskID As New List(Of String)
    Private lstHostNetwTaskID As New List(Of String)
    Private lstHostStorTaskID As New List(Of String)
    Private lstVMMemTaskID As New List(Of String)
    Private lstVMProcTaskID As New List(Of String)
    Private lstVMNetwTaskID As New List(Of String)
    Private lstVMStorTaskID As New List(Of String)
    Private lstVMSummaryTaskID As New List(Of String)

    ''' <summary>
    ''' Set True only in criOk after a non-empty selection has been merged, and False by criCancel.
    ''' It stays False if the window is closed any other way.
    ''' </summary>
    Public blnDialogSucceed As Boolean = False

    ''' <summary>
    ''' Working selection for host mode, mapping counter name to category name. All four host
    ''' categories share it because every host checkbox uses the HostMemory handlers; the category
    ''' in the value tells the entries apart.
    ''' </summary>
    Private dicHostMemSelCounter As New Dictionary(Of String, String)
    ''' <summary>
    ''' Working selection for VM mode, mapping counter name to category name, shared by all five VM
    ''' categories.
    ''' </summary>
    Private dicVMMemSelCounter As New Dictionary(Of String, String)

    Public AvaiableInstance As Dictionary(Of String, String)

    ''' <summary>
    ''' Collection must run before filling, because the Fill methods read only the dictionaries and
    ''' task lists that the Collect methods build. Each report key is passed to the collector even
    ''' if it belongs to the other mode. The helper is still called for such a key, but none of the
    ''' collector's category branches keeps the result.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If blnformVM Then
                For Each TmpKey As String In DSelectedReport.Keys
                    CollectVMCounterFromDB(TmpKey)
                Next
                FillVMCountersIntoTreeview()
            Else
                For Each TmpKey As String In DSelectedReport.Keys
                    CollectHostCounterFromDB(TmpKey)
                Next
                FillCounterIntoTreeview()
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "Window_Loaded")
        End Try
    End Sub

    ''' <summary>
    ''' Reads one host category for every task in DSelectedHost and merges the results into that
    ''' category's dictionary and task list. A new dictionary per task means each merge sees only
    ''' that task's rows. A category name that matches none of the four branches leaves all state
    ''' unchanged.
    ''' </summary>
    Private Sub CollectHostCounterFromDB(ByVal strCollection As String)

        Dim TmpHostCounter As New Dictionary(Of String, String)
        Try

            For Each TmpPcollInst As PerformanceCollection In DSelectedHost
                TmpHostCounter = New Dictionary(Of String, String)
                ' IIf evaluates both of its arguments, so CurrentPath and SingleSQLDbName are both
                ' called whatever the back end is; only the one matching
                ' ADConnectionManager.BackEndDatabase is passed on. The helper fills
                ' TmpHostCounter with pairs whose keys become checkbox labels and whose values
                ' group them into task nodes.
                GetPerformanceCounterFromDB(IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access, _
                                                CurrentPath("ScheduleMonitor.lst", True), _
                                                GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), _
                                            TmpPcollInst.TaskName, TmpPcollInst.HostName, _
                                            strCollection, TmpHostCounter)

                If strCollection = "Host Memory" Then
                    For Each TmpKeyVal As KeyValuePair(Of String, String) In TmpHostCounter
                        ' A counter name already owned by an earlier task is skipped, and a task
                        ' is listed only when it contributes at least one new name. Example: task
                        ' A reports X and Y and task B reports only X; dicHostMem gets X→A and
                        ' Y→A, and only A appears in lstHostMemTaskID.
                        If Not dicHostMem.ContainsKey(TmpKeyVal.Key) Then
                            dicHostMem.Add(TmpKeyVal.Key, TmpKeyVal.Value)
                            If Not lstHostMemTaskID.Contains(TmpKeyVal.Value) Then lstHostMemTaskID.Add(TmpKeyVal.Value)
                        End If
                    Next
                ElseIf strCollection = "Host Processor" Then
                    For Each TmpKeyVal As KeyValuePair(Of String, String) In TmpHostCounter
                        If Not dicHostProc.ContainsKey(TmpKeyVal.Key) Then
                            dicHostProc.Add(TmpKeyVal.Key, TmpKeyVal.Value)
                            If Not lstHostProcTaskID.Contains(TmpKeyVal.Value) Then lstHostProcTaskID.Add(TmpKeyVal.Value)
                        End If
                    Next
                ElseIf strCollection = "Host Network" Then
                    For Each TmpKeyVal As KeyValuePair(Of String, String) In TmpHostCounter
                        If Not dicHostNetwork.ContainsKey(TmpKeyVal.Key) Then
                            dicHostNetwork.Add(TmpKeyVal.Key, TmpKeyVal.Value)
                            If Not lstHostNetwTaskID.Contains(TmpKeyVal.Value) Then lstHostNetwTaskID.Add(TmpKeyVal.Value)
                        End If
                    Next
                ElseIf strCollection = "Host Storage" Then
                    For Each TmpKeyVal As KeyValuePair(Of String, String) In TmpHostCounter
                        If Not dicHostStorage.ContainsKey(TmpKeyVal.Key) Then
                            dicHostStorage.Add(TmpKeyVal.Key, TmpKeyVal.Value)
                            If Not lstHostStorTaskID.Contains(TmpKeyVal.Value) Then lstHostStorTaskID.Add(TmpKeyVal.Value)
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectHostCounterFromDB")
        End Try
    End Sub

    ''' <summary>
    ''' VM counterpart of CollectHostCounterFromDB; each DSelectedVM entry also supplies VMName to
    ''' the query. The branches below match "VM Summary" without the trailing space that is used
    ''' only for the query.
    ''' </summary>
    Private Sub CollectVMCounterFromDB(ByVal strCollection As String)
        Dim TmpVMCounter As New Dictionary(Of String, String)
        Dim TaskID As String = ""
        Dim strHostName As String = ""
        Try
            For Each VMperfInstance As PerformanceCollection In DSelectedVM
                TmpVMCounter = New Dictionary(Of String, String)
                TaskID = VMperfInstance.TaskName
                strHostName = VMperfInstance.HostName
                ' The wizard and the runner keep the VM summary counters under "VM Summary " (with its space).
                GetVMPerformanceCounterFromDB(IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access, _
                                                CurrentPath("ScheduleMonitor.lst", True), _
                                                GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), _
                                              TaskID, strHostName, VMperfInstance.VMName, _
                                              IIf(strCollection = "VM Summary", "VM Summary ", strCollection), TmpVMCounter)
                ' Unlike the host merge, the task value is listed even when its counter name was
                ' already taken. A task whose counters all repeat earlier names still gets a task
                ' node, with nothing under it. Example: tasks A and B both report X; dicVMMem
                ' holds X→A while lstVMMemTaskID holds A and B.
                If strCollection = "VM Memory" Then
                    For Each TmpKeyVal As KeyValuePair(Of String, String) In TmpVMCounter
                        If Not dicVMMem.ContainsKey(TmpKeyVal.Key) Then
                            dicVMMem.Add(TmpKeyVal.Key, TmpKeyVal.Value)
                        End If
                        If Not lstVMMemTaskID.Contains(TmpKeyVal.Value) Then lstVMMemTaskID.Add(TmpKeyVal.Value)
                    Next
                ElseIf strCollection = "VM Processor" Then
                    For Each TmpKeyVal As KeyValuePair(Of String, String) In TmpVMCounter
                        If Not dicVMProc.ContainsKey(TmpKeyVal.Key) Then
                            dicVMProc.Add(TmpKeyVal.Key, TmpKeyVal.Value)
                        End If
                        If Not lstVMProcTaskID.Contains(TmpKeyVal.Value) Then lstVMProcTaskID.Add(TmpKeyVal.Value)
                    Next
                ElseIf strCollection = "VM Network" Then
                    For Each TmpKeyVal As KeyValuePair(Of String, String) In TmpVMCounter
                        If Not dicVMNetwork.ContainsKey(TmpKeyVal.Key) Then
                            dicVMNetwork.Add(TmpKeyVal.Key, TmpKeyVal.Value)
                        End If
                        If Not lstVMNetwTaskID.Contains(TmpKeyVal.Value) Then lstVMNetwTaskID.Add(TmpKeyVal.Value)
                    Next
                ElseIf strCollection = "VM Storage" Then
                    For Each TmpKeyVal As KeyValuePair(Of String, String) In TmpVMCounter
                        If Not dicVMStorage.ContainsKey(TmpKeyVal.Key) Then
                            dicVMStorage.Add(TmpKeyVal.Key, TmpKeyVal.Value)
                        End If
                        If Not lstVMStorTaskID.Contains(TmpKeyVal.Value) Then lstVMStorTaskID.Add(TmpKeyVal.Value)
                    Next
                ElseIf strCollection = "VM Summary" Then
                    ' Summary counters are merged the same way, but the tree shows them as one
                    ' flat list taken from dicVMSummary, not grouped by task.
                    For Each TmpKeyVal As KeyValuePair(Of String, String) In TmpVMCounter
                        If Not dicVMSummary.ContainsKey(TmpKeyVal.Key) Then
                            dicVMSummary.Add(TmpKeyVal.Key, TmpKeyVal.Value)
                        End If
                        If Not lstVMSummaryTaskID.Contains(TmpKeyVal.Value) Then lstVMSummaryTaskID.Add(TmpKeyVal.Value)
                    Next
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectVMCounterFromDB")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the host-mode tree. For each report key, in DSelectedReport order, it adds one
    ''' top-level node per task of that category, each holding the checkboxes of the counters that
    ''' map to that task.
    ''' </summary>
    Private Sub FillCounterIntoTreeview()
        Dim Pos As Integer
        Try

            ' The tree is cleared first because the Load methods find the node they just added by
            ' index, which assumes the tree starts empty.
            tvwPerformanceCounters.Items.Clear()

            For Each ReportSelected As String In DSelectedReport.Keys
                If ReportSelected = "Host Memory" Then

                    For Each TaskID As String In lstHostMemTaskID
                        ' Deferred query: it runs when the Load method enumerates it and yields
                        ' the KeyValuePair entries of dicHostMem whose value is this task.
                        Dim tmpSelHostMem = From Counter In dicHostMem _
                                            Where Counter.Value = TaskID _
                                            Select Counter

                        LoadHostMemoryCounter(tmpSelHostMem, tvwPerformanceCounters, Pos, TaskID)
                        ' Pos is not reset between categories because all host task nodes sit at
                        ' the top level of the same tree. Each Load call appends one node, so Pos
                        ' stays equal to that node's index. Example: two Host Memory tasks and
                        ' then one Host Processor task give indexes 0, 1 and 2.
                        Pos += 1
                    Next

                ElseIf ReportSelected = "Host Processor" Then

                    For Each TaskID As String In lstHostProcTaskID
                        Dim tmpSelHostProc = From Counter In dicHostProc _
                                            Where Counter.Value = TaskID _
                                            Select Counter

                        LoadHostProcessorCounter(tmpSelHostProc, tvwPerformanceCounters, Pos, TaskID)
                        Pos += 1
                    Next

                ElseIf ReportSelected = "Host Network" Then

                    For Each TaskID As String In lstHostNetwTaskID
                        Dim tmpSelHostNetwork = From Counter In dicHostNetwork _
                                            Where Counter.Value = TaskID _
                                            Select Counter

                        LoadHostNetworkCounter(tmpSelHostNetwork, tvwPerformanceCounters, Pos, TaskID)
                        Pos += 1
                    Next

                ElseIf ReportSelected = "Host Storage" Then

                    For Each TaskID As String In lstHostStorTaskID
                        Dim tmpSelHostStorage = From Counter In dicHostStorage _
                                            Where Counter.Value = TaskID _
                                            Select Counter

                        LoadHostStorageCounter(tmpSelHostStorage, tvwPerformanceCounters, Pos, TaskID)
                        Pos += 1
                    Next

                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "FillCounterIntoTreeview")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the VM-mode tree, which has one more level than the host tree: a category node per
    ''' report key, task nodes under it, and checkboxes under each task. Summary counters go
    ''' straight under their category node.
    ''' </summary>
    Private Sub FillVMCountersIntoTreeview()
        Try

            Dim RootPos As Integer
            Dim Pos As Integer
            Dim tmpTreevwitm As TreeViewItem
            Dim tmpTreevwitmRoot As TreeViewItem

            ' Cleared so that top-level indexes start at 0, matching the starting value of
            ' RootPos.
            tvwPerformanceCounters.Items.Clear()

            For Each ReportSelected As String In DSelectedReport.Keys
                If ReportSelected = "VM Memory" Then

                    Dim lblMemory As New TextBlock
                    lblMemory.Text = "Memory"
                    tmpTreevwitm = New TreeViewItem
                    tmpTreevwitmRoot = New TreeViewItem
                    tmpTreevwitm.Header = lblMemory
                    tmpTreevwitm.Visibility = Visibility.Visible
                    tmpTreevwitm.Tag = "VMCounters"
                    ' An empty placeholder child lets the category node show an expander. The Load
                    ' method removes it when it adds the first task node.
                    tmpTreevwitm.Items.Add(tmpTreevwitmRoot)
                    tmpTreevwitm.Margin = New Thickness(4)
                    tmpTreevwitm.IsExpanded = True

                    tvwPerformanceCounters.Items.Add(tmpTreevwitm)

                    ' Points tmpTreevwitmRoot at the category node itself, looked up by RootPos,
                    ' instead of at the placeholder; the task nodes are added under it.
                    tmpTreevwitmRoot = tvwPerformanceCounters.Items(RootPos)

                    For Each TaskID As String In lstVMMemTaskID
                        Dim tmpSelVMMem = From Counter In dicVMMem _
                                            Where Counter.Value = TaskID _
                                            Select Counter

                        ' Pos counts task nodes under this category. At 0 the Load method clears
                        ' the placeholder, and it uses Pos to find the node it has just appended.
                        LoadVMMemoryCounter(tmpSelVMMem, tmpTreevwitmRoot, Pos, TaskID)
                        Pos += 1
                    Next

                ElseIf ReportSelected = "VM Processor" Then

                    Dim lblProc As New TextBlock
                    lblProc.Text = "Processor"
                    tmpTreevwitm = New TreeViewItem
                    tmpTreevwitmRoot = New TreeViewItem
                    tmpTreevwitm.Header = lblProc
                    tmpTreevwitm.Visibility = Visibility.Visible
                    tmpTreevwitm.Tag = "VMCounters"
                    tmpTreevwitm.Items.Add(tmpTreevwitmRoot)
                    tmpTreevwitm.Margin = New Thickness(4)

                    tmpTreevwitm.IsExpanded = True

                    tvwPerformanceCounters.Items.Add(tmpTreevwitm)

                    tmpTreevwitmRoot = tvwPerformanceCounters.Items(RootPos)

                    For Each TaskID As String In lstVMProcTaskID
                        Dim tmpSelVMProc = From Counter In dicVMProc _
                                            Where Counter.Value = TaskID _
                                            Select Counter

                        LoadVMProcessorCounter(tmpSelVMProc, tmpTreevwitmRoot, Pos, TaskID)
                        Pos += 1
                    Next

                ElseIf ReportSelected = "VM Network" Then

                    Dim lblNetw As New TextBlock
                    lblNetw.Text = "Network"
                    tmpTreevwitm = New TreeViewItem
                    tmpTreevwitmRoot = New TreeViewItem
                    tmpTreevwitm.Header = lblNetw
                    tmpTreevwitm.Visibility = Visibility.Visible
                    tmpTreevwitm.Tag = "VMCounters"
                    tmpTreevwitm.Items.Add(tmpTreevwitmRoot)
                    tmpTreevwitm.Margin = New Thickness(4)

                    tvwPerformanceCounters.Items.Add(tmpTreevwitm)

                    tmpTreevwitm.IsExpanded = True

                    tmpTreevwitmRoot = tvwPerformanceCounters.Items(RootPos)

                    For Each TaskID As String In lstVMNetwTaskID
                        Dim tmpSelVMNetw = From Counter In dicVMNetwork _
                                            Where Counter.Value = TaskID _
                                            Select Counter

                        LoadVMNetworkCounter(tmpSelVMNetw, tmpTreevwitmRoot, Pos, TaskID)
                        Pos += 1
                    Next

                ElseIf ReportSelected = "VM Storage" Then
                    Dim lblStorage As New TextBlock
                    lblStorage.Text = "Storage"
                    tmpTreevwitm = New TreeViewItem
                    tmpTreevwitmRoot = New TreeViewItem
                    tmpTreevwitm.Header = lblStorage
                    tmpTreevwitm.Visibility = Visibility.Visible
                    tmpTreevwitm.Tag = "VMCounters"
                    tmpTreevwitm.Items.Add(tmpTreevwitmRoot)
                    tmpTreevwitm.Margin = New Thickness(4)

                    tmpTreevwitm.IsExpanded = True

                    tvwPerformanceCounters.Items.Add(tmpTreevwitm)

                    tmpTreevwitmRoot = tvwPerformanceCounters.Items(RootPos)

                    For Each TaskID As String In lstVMStorTaskID
                        Dim tmpSelVMStorage = From Counter In dicVMStorage _
                                            Where Counter.Value = TaskID _
                                            Select Counter

                        LoadVMStorageCounter(tmpSelVMStorage, tmpTreevwitmRoot, Pos, TaskID)
                        Pos += 1
                    Next

                ElseIf ReportSelected = "VM Summary" Then
                    Dim lblSummary As New TextBlock
                    lblSummary.Text = "VM Summary"
                    tmpTreevwitm = New TreeViewItem
                    tmpTreevwitmRoot = New TreeViewItem
                    tmpTreevwitm.Header = lblSummary
                    tmpTreevwitm.Visibility = Visibility.Visible
                    tmpTreevwitm.Tag = "VMCounters"
                    tmpTreevwitm.Items.Add(tmpTreevwitmRoot)
                    tmpTreevwitm.Margin = New Thickness(4)

                    tmpTreevwitm.IsExpanded = True

                    tvwPerformanceCounters.Items.Add(tmpTreevwitm)

                    ' Same lookup as for the other categories; the summary loader then replaces
                    ' this node's placeholder with the counter rows.
                    tmpTreevwitmRoot = tvwPerformanceCounters.Items(RootPos)

                    ' Summary counters are not split by task, so the whole dictionary is passed
                    ' with an empty task argument.
                    LoadVMSummaryCounter(dicVMSummary, tmpTreevwitmRoot, Pos, "")
                End If

                ' RootPos moves on once per report key, whether or not a node was added.
                ' Items(RootPos) therefore finds the node just added only while every key in
                ' DSelectedReport is one of the five VM category names.
                RootPos += 1
                ' Task nodes are indexed from 0 under each category node.
                Pos = 0
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "FillVMCountersIntoTreeview")
        End Try
    End Sub

    ''' <summary>
    ''' Checked handler for every host-mode checkbox; the box's Tag holds "task|category" and its
    ''' Content holds the counter name. Ticking records counter → category in dicHostMemSelCounter
    ''' and adds the category to DSelectedReport with its task if the category is absent. A counter
    ''' that is already recorded keeps its entry.
    ''' </summary>
    Private Sub HostMemoryCounterCheck(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim chkItem As New CheckBox
        Dim tmpTag As String = String.Empty
        Dim CounterName As String = String.Empty
        chkItem = e.OriginalSource
        tmpTag = chkItem.Tag
        ' Example: the Tag "T1|Host Memory" gives tmpTag "T1" and CounterCollection "Host Memory".
        ' Index 1 is read as the category, so the task part must not contain "|".
        Dim strArr() As String = tmpTag.Split("|")
        tmpTag = strArr(0)
        Dim CounterCollection As String = strArr(1)
        CounterName = CStr(chkItem.Content)
        ' IsChecked is a nullable Boolean, and any value other than True skips the update.
        If chkItem.IsChecked Then
            If IsNothing(dicHostMemSelCounter) Then dicHostMemSelCounter = New Dictionary(Of String, String)
            If Not dicHostMemSelCounter.ContainsKey(CStr(chkItem.Content)) Then dicHostMemSelCounter.Add(CounterName, CounterCollection)
            If Not DSelectedReport.ContainsKey(CounterCollection) Then DSelectedReport.Add(CounterCollection, tmpTag)
        End If
    End Sub

    ''' <summary>
    ''' Unchecked handler for host-mode checkboxes. It removes the counter from the working
    ''' selection and also directly from DSelectedCounter, so the removal reaches that map at once
    ''' whether the dialog then ends with OK or Cancel. The category stays in DSelectedReport.
    ''' </summary>
    Private Sub HostMemoryCounterUnCheck(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim chkItem As New CheckBox
        Dim tmpTag As String = String.Empty
        Dim CounterName As String = String.Empty
        chkItem = e.OriginalSource
        tmpTag = chkItem.Tag
        Dim strArr() As String = tmpTag.Split("|")
        tmpTag = strArr(0)
        Dim CounterCollection As String = strArr(1)
        CounterName = CStr(chkItem.Content)
        If chkItem.IsChecked = False Then
            If IsNothing(dicHostMemSelCounter) Then dicHostMemSelCounter = New Dictionary(Of String, String)
            If dicHostMemSelCounter.ContainsKey(CStr(chkItem.Content)) Then dicHostMemSelCounter.Remove(CStr(chkItem.Content))
            If DSelectedCounter.ContainsKey(CStr(chkItem.Content)) Then DSelectedCounter.Remove(CStr(chkItem.Content))
        End If
    End Sub

    ''' <summary>
    ''' VM-mode twin of HostMemoryCounterCheck, used by the checkboxes of all five VM categories; it
    ''' writes to dicVMMemSelCounter.
    ''' </summary>
    Private Sub VMMemoryCounterCheck(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim chkItem As New CheckBox
        Dim tmpTag As String = String.Empty
        Dim CounterName As String = String.Empty
        chkItem = e.OriginalSource
        tmpTag = chkItem.Tag
        Dim strArr() As String = tmpTag.Split("|")
        tmpTag = strArr(0)
        Dim CounterCollection As String = strArr(1)
        CounterName = CStr(chkItem.Content)
        If chkItem.IsChecked Then
            If IsNothing(dicVMMemSelCounter) Then dicVMMemSelCounter = New Dictionary(Of String, String)
            If Not dicVMMemSelCounter.ContainsKey(CStr(chkItem.Content)) Then dicVMMemSelCounter.Add(CounterName, CounterCollection)
            If Not DSelectedReport.ContainsKey(CounterCollection) Then DSelectedReport.Add(CounterCollection, tmpTag)
        End If
    End Sub

    ''' <summary>
    ''' VM-mode twin of HostMemoryCounterUnCheck. It also removes the counter from DSelectedCounter
    ''' immediately, not on OK.
    ''' </summary>
    Private Sub VMMemoryCounterUnCheck(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim chkItem As New CheckBox
        Dim tmpTag As String = String.Empty
        Dim CounterName As String = String.Empty
        chkItem = e.OriginalSource
        tmpTag = chkItem.Tag
        Dim strArr() As String = tmpTag.Split("|")
        tmpTag = strArr(0)
        Dim CounterCollection As String = strArr(1)
        CounterName = CStr(chkItem.Content)
        If chkItem.IsChecked = False Then
            If IsNothing(dicVMMemSelCounter) Then dicVMMemSelCounter = New Dictionary(Of String, String)
            If dicVMMemSelCounter.ContainsKey(CStr(chkItem.Content)) Then dicVMMemSelCounter.Remove(CStr(chkItem.Content))
            If DSelectedCounter.ContainsKey(CStr(chkItem.Content)) Then DSelectedCounter.Remove(CStr(chkItem.Content))
        End If
    End Sub

    ''' <summary>
    ''' OK handler. It requires at least one ticked counter in the current mode's working selection;
    ''' otherwise it shows an error and leaves the window open. It then adds each selected counter
    ''' that is missing from DSelectedCounter, leaves existing entries unchanged, and closes with
    ''' blnDialogSucceed set.
    ''' </summary>
    Private Sub criOk(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If blnformVM Then
            If Not IsNothing(dicVMMemSelCounter) Then
                If dicVMMemSelCounter.Count = 0 Then
                    MessageBox.Show("Select a Counters", GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            Else
                MessageBox.Show("Select a Counters", GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' Counters pre-ticked from DSelectedCounter are also in the working selection, so they
            ' are found here and skipped.
            For Each key As KeyValuePair(Of String, String) In dicVMMemSelCounter
                If Not DSelectedCounter.ContainsKey(key.Key) Then
                    DSelectedCounter.Add(key.Key, key.Value)
                End If
            Next
        Else
            If Not IsNothing(dicHostMemSelCounter) Then
                If dicHostMemSelCounter.Count = 0 Then
                    MessageBox.Show("Select a Counters", GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            Else
                MessageBox.Show("Select a Counters", GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            For Each key As KeyValuePair(Of String, String) In dicHostMemSelCounter
                If Not DSelectedCounter.ContainsKey(key.Key) Then
                    DSelectedCounter.Add(key.Key, key.Value)
                End If
            Next
        End If
        ' Set before Close so the flag is already True by the time the window has closed.
        blnDialogSucceed = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' DSelectedCounter keeps any removals the uncheck handlers made; only the additions criOk
    ''' would make are skipped.
    ''' </summary>
    Private Sub criCancel(ByVal sender As Object, ByVal e As RoutedEventArgs)
        blnDialogSucceed = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Appends one top-level task node headed by TaskID to tvwParent and fills it with one checkbox
    ''' per counter. HostMemoryCounter is typed Object, so the loop and Counter.Key and
    ''' Counter.Value are late-bound; FillCounterIntoTreeview passes a query of KeyValuePair(Of
    ''' String, String). Pos must be the index the new node will have in tvwParent.
    ''' </summary>
    Private Sub LoadHostMemoryCounter(ByVal HostMemoryCounter As Object, _
                                      ByVal tvwParent As TreeView, _
                                      ByVal Pos As Integer, _
                                      ByVal TaskID As String)
        Dim mainTreeItem As TreeViewItem = Nothing
        Dim mainSubTreeItem As TreeViewItem = Nothing
        Dim TreeItem As TextBlock = Nothing
        Dim stacPan As StackPanel = Nothing
        Dim chkCounter As CheckBox = Nothing
        Try
            TreeItem = New TextBlock
            TreeItem.Text = TaskID

            mainTreeItem = New TreeViewItem
            mainSubTreeItem = New TreeViewItem
            mainTreeItem.Header = TreeItem
            mainTreeItem.Visibility = Visibility.Visible
            mainTreeItem.Tag = "HostCounters"
            ' Placeholder child; it is cleared below once the node has been found again.
            mainTreeItem.Items.Add(mainSubTreeItem)
            mainTreeItem.Margin = New Thickness(4)

            tvwParent.Items.Add(mainTreeItem)

            Dim TmpSubTreeViewItem As TreeViewItem = New TreeViewItem

            ' The node just added is found by Pos rather than through mainTreeItem, so Pos must
            ' equal the tree's item count before the Add.
            TmpSubTreeViewItem = tvwParent.Items(Pos)

            ' Removes the placeholder so only counter rows remain under the task node.
            TmpSubTreeViewItem.Items.Clear()

            For Each Counter In HostMemoryCounter

                ''New Container for CheckBox
                stacPan = New StackPanel
                stacPan.Orientation = Orientation.Horizontal
                ''Checkbox with content
                chkCounter = New CheckBox
                ' A counter already in DSelectedCounter starts ticked. The handlers are attached
                ' afterwards, so setting IsChecked here raises no Checked event, which is why the
                ' counter is written to the working selection directly with this category as its
                ' value.
                If DSelectedCounter.ContainsKey(Counter.key) Then
                    chkCounter.IsChecked = True
                    dicHostMemSelCounter.Add(Counter.Key, "Host Memory")
                End If
                chkCounter.Margin = New Thickness(4)
                chkCounter.Content = Counter.Key
                ' The Tag carries the task value and the category separated by "|", and the check
                ' handlers split them apart.
                chkCounter.Tag = Counter.Value & "|Host Memory"
                ''Add into the stackpanel
                stacPan.Children.Add(chkCounter)
                'Adding event handler with chkbox
                AddHandler chkCounter.Checked, AddressOf HostMemoryCounterCheck
                ' Every host category uses these same HostMemory handlers and therefore the single
                ' dicHostMemSelCounter selection.
                AddHandler chkCounter.Unchecked, AddressOf HostMemoryCounterUnCheck
                ''New Treeviewitem (TmpSubTreeViewItem) is added with stackpanel element
                mainSubTreeItem = New TreeViewItem
                mainSubTreeItem.Header = stacPan
                mainSubTreeItem.Margin = New Thickness(4)
                TmpSubTreeViewItem.IsExpanded = True
                TmpSubTreeViewItem.Items.Add(mainSubTreeItem)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostMemoryCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Works like LoadHostMemoryCounter for the Host Processor category; only the category written
    ''' to the tag and to the working selection differs.
    ''' </summary>
    Private Sub LoadHostProcessorCounter(ByVal HostProcessorCounter As Object, _
                                        ByVal tvwParent As TreeView, _
                                        ByVal Pos As Integer, _
                                      ByVal TaskID As String)
        Dim mainTreeItem As TreeViewItem = Nothing
        Dim mainSubTreeItem As TreeViewItem = Nothing
        Dim TreeItem As TextBlock = Nothing
        Dim stacPan As StackPanel = Nothing
        Dim chkCounter As CheckBox = Nothing
        Try
            TreeItem = New TextBlock
            TreeItem.Text = TaskID

            mainTreeItem = New TreeViewItem
            mainSubTreeItem = New TreeViewItem
            mainTreeItem.Header = TreeItem
            mainTreeItem.Visibility = Visibility.Visible
            mainTreeItem.Tag = "HostCounters"
            mainTreeItem.Items.Add(mainSubTreeItem)
            mainTreeItem.Margin = New Thickness(4)

            tvwParent.Items.Add(mainTreeItem)

            Dim TmpSubTreeViewItem As TreeViewItem = New TreeViewItem

            TmpSubTreeViewItem = tvwParent.Items(Pos)

            TmpSubTreeViewItem.Items.Clear()

            For Each Counter In HostProcessorCounter

                ''New Container for CheckBox
                stacPan = New StackPanel
                stacPan.Orientation = Orientation.Horizontal
                ''Checkbox with content
                chkCounter = New CheckBox
                If DSelectedCounter.ContainsKey(Counter.Key) Then
                    chkCounter.IsChecked = True
                    ' Pre-ticked counters go into the shared host selection with "Host Processor"
                    ' as their category.
                    dicHostMemSelCounter.Add(Counter.Key, "Host Processor")
                End If
                chkCounter.Margin = New Thickness(4)
                chkCounter.Content = Counter.Key
                chkCounter.Tag = Counter.Value & "|Host Processor"
                ''Add into the stackpanel
                stacPan.Children.Add(chkCounter)
                'Adding event handler with chkbox
                AddHandler chkCounter.Checked, AddressOf HostMemoryCounterCheck
                AddHandler chkCounter.Unchecked, AddressOf HostMemoryCounterUnCheck
                ''New Treeviewitem (TmpSubTreeViewItem) is added with stackpanel element
                mainSubTreeItem = New TreeViewItem
                mainSubTreeItem.Header = stacPan
                mainSubTreeItem.Margin = New Thickness(4)
                TmpSubTreeViewItem.IsExpanded = True
                TmpSubTreeViewItem.Items.Add(mainSubTreeItem)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostProcessorCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Works like LoadHostMemoryCounter for the Host Network category; Pos must again equal the
    ''' tree's item count before the node is added.
    ''' </summary>
    Private Sub LoadHostNetworkCounter(ByVal tmpSelHostNetworkCounter As Object, _
                                      ByVal tvwParent As TreeView, _
                                      ByVal Pos As Integer, _
                                      ByVal TaskID As String)
        Dim mainTreeItem As TreeViewItem = Nothing
        Dim mainSubTreeItem As TreeViewItem = Nothing
        Dim TreeItem As TextBlock = Nothing
        Dim stacPan As StackPanel = Nothing
        Dim chkCounter As CheckBox = Nothing
        Try
            TreeItem = New TextBlock
            TreeItem.Text = TaskID

            mainTreeItem = New TreeViewItem
            mainSubTreeItem = New TreeViewItem
            mainTreeItem.Header = TreeItem
            mainTreeItem.Visibility = Visibility.Visible
            mainTreeItem.Tag = "HostCounters"
            mainTreeItem.Items.Add(mainSubTreeItem)
            mainTreeItem.Margin = New Thickness(4)

            tvwParent.Items.Add(mainTreeItem)

            Dim TmpSubTreeViewItem As TreeViewItem = New TreeViewItem

            TmpSubTreeViewItem = tvwParent.Items(Pos)

            TmpSubTreeViewItem.Items.Clear()

            For Each Counter In tmpSelHostNetworkCounter

                ''New Container for CheckBox
                stacPan = New StackPanel
                stacPan.Orientation = Orientation.Horizontal
                ''Checkbox with content
                chkCounter = New CheckBox
                If DSelectedCounter.ContainsKey(Counter.Key) Then
                    chkCounter.IsChecked = True
                    dicHostMemSelCounter.Add(Counter.Key, "Host Network")
                End If
                chkCounter.Margin = New Thickness(4)
                chkCounter.Content = Counter.Key
                chkCounter.Tag = Counter.Value & "|Host Network"
                ''Add into the stackpanel
                stacPan.Children.Add(chkCounter)
                'Adding event handler with chkbox
                AddHandler chkCounter.Checked, AddressOf HostMemoryCounterCheck
                AddHandler chkCounter.Unchecked, AddressOf HostMemoryCounterUnCheck
                ''New Treeviewitem (TmpSubTreeViewItem) is added with stackpanel element
                mainSubTreeItem = New TreeViewItem
                mainSubTreeItem.Header = stacPan
                mainSubTreeItem.Margin = New Thickness(4)
                TmpSubTreeViewItem.IsExpanded = True
                TmpSubTreeViewItem.Items.Add(mainSubTreeItem)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostNetworkCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Works like LoadHostMemoryCounter for the Host Storage category; the tag and the selection
    ''' entry carry "Host Storage".
    ''' </summary>
    Private Sub LoadHostStorageCounter(ByVal tmpSelHostStorageCounter As Object, _
                                     ByVal tvwParent As TreeView, _
                                     ByVal Pos As Integer, _
                                     ByVal TaskID As String)
        Dim mainTreeItem As TreeViewItem = Nothing
        Dim mainSubTreeItem As TreeViewItem = Nothing
        Dim TreeItem As TextBlock = Nothing
        Dim stacPan As StackPanel = Nothing
        Dim chkCounter As CheckBox = Nothing
        Try
            TreeItem = New TextBlock
            TreeItem.Text = TaskID

            mainTreeItem = New TreeViewItem
            mainSubTreeItem = New TreeViewItem
            mainTreeItem.Header = TreeItem
            mainTreeItem.Visibility = Visibility.Visible
            mainTreeItem.Tag = "HostCounters"
            mainTreeItem.Items.Add(mainSubTreeItem)
            mainTreeItem.Margin = New Thickness(4)

            tvwParent.Items.Add(mainTreeItem)

            Dim TmpSubTreeViewItem As TreeViewItem = New TreeViewItem

            TmpSubTreeViewItem = tvwParent.Items(Pos)

            TmpSubTreeViewItem.Items.Clear()

            For Each Counter In tmpSelHostStorageCounter

                ''New Container for CheckBox
                stacPan = New StackPanel
                stacPan.Orientation = Orientation.Horizontal
                ''Checkbox with content
                chkCounter = New CheckBox
                If DSelectedCounter.ContainsKey(Counter.Key) Then
                    chkCounter.IsChecked = True
                    dicHostMemSelCounter.Add(Counter.Key, _
                                             "Host Storage")
                End If
                chkCounter.Margin = New Thickness(4)
                chkCounter.Content = Counter.Key
                chkCounter.Tag = Counter.Value & "|Host Storage"
                ''Add into the stackpanel
                stacPan.Children.Add(chkCounter)
                'Adding event handler with chkbox
                AddHandler chkCounter.Checked, AddressOf HostMemoryCounterCheck
                AddHandler chkCounter.Unchecked, AddressOf HostMemoryCounterUnCheck
                ''New Treeviewitem (TmpSubTreeViewItem) is added with stackpanel element
                mainSubTreeItem = New TreeViewItem
                mainSubTreeItem.Header = stacPan
                mainSubTreeItem.Margin = New Thickness(4)
                TmpSubTreeViewItem.IsExpanded = True
                TmpSubTreeViewItem.Items.Add(mainSubTreeItem)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostStorageCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Appends one task node under the category node tvwParent and fills it with the task's
    ''' counters. Pos is the task's index among the category's children, and the category node is
    ''' expanded here. The counter source is late-bound, as in the host loaders.
    ''' </summary>
    Private Sub LoadVMMemoryCounter(ByVal tmpSelVMMemCounter As Object, _
                                    ByVal tvwParent As TreeViewItem, _
                                    ByVal Pos As Integer, _
                                    ByVal TaskID As String)
        Dim mainTreeItem As TreeViewItem = Nothing
        Dim mainSubTreeItem As TreeViewItem = Nothing
        Dim TreeItem As TextBlock = Nothing
        Dim stacPan As StackPanel = Nothing
        Dim chkCounter As CheckBox = Nothing
        Try
            ' Clears the placeholder created with the category node before its first task node is
            ' added.
            If Pos = 0 Then tvwParent.Items.Clear()
            TreeItem = New TextBlock
            TreeItem.Text = TaskID

            mainTreeItem = New TreeViewItem
            mainSubTreeItem = New TreeViewItem
            mainTreeItem.Header = TreeItem
            mainTreeItem.Visibility = Visibility.Visible
            mainTreeItem.Tag = "VMCounters"
            mainTreeItem.Items.Add(mainSubTreeItem)
            mainTreeItem.Margin = New Thickness(4)
            ' The category node is expanded on every call; only the first call changes anything.
            tvwParent.IsExpanded = True

            tvwParent.Items.Add(mainTreeItem)

            Dim TmpSubTreeViewItem As TreeViewItem = New TreeViewItem

            ' Looked up under the category node. This works because the placeholder was cleared at
            ' Pos 0, which leaves exactly Pos task nodes before this one. Example: the third task
            ' (Pos 2) is found at Items(2).
            TmpSubTreeViewItem = tvwParent.Items(Pos)

            ' Removes the task node's own placeholder child before the counter rows are added.
            TmpSubTreeViewItem.Items.Clear()

            For Each Counter In tmpSelVMMemCounter

                ''New Container for CheckBox
                stacPan = New StackPanel
                stacPan.Orientation = Orientation.Horizontal
                ''Checkbox with content
                chkCounter = New CheckBox
                ' As in the host loaders, the counter is pre-ticked before the handlers are
                ' attached, so it is recorded in dicVMMemSelCounter here rather than by
                ' VMMemoryCounterCheck.
                If DSelectedCounter.ContainsKey(Counter.Key) Then
                    chkCounter.IsChecked = True
                    dicVMMemSelCounter.Add(Counter.Key, "VM Memory")
                End If
                AddHandler chkCounter.Checked, AddressOf VMMemoryCounterCheck
                AddHandler chkCounter.Unchecked, AddressOf VMMemoryCounterUnCheck
                chkCounter.Margin = New Thickness(4)
                chkCounter.Content = Counter.Key
                ' The "task|category" tag format is split apart by VMMemoryCounterCheck and
                ' VMMemoryCounterUnCheck.
                chkCounter.Tag = Counter.Value & "|VM Memory"
                ''Add into the stackpanel
                stacPan.Children.Add(chkCounter)

                ''New Treeviewitem (TmpSubTreeViewItem) is added with stackpanel element
                mainSubTreeItem = New TreeViewItem
                mainSubTreeItem.Header = stacPan
                mainSubTreeItem.Margin = New Thickness(4)
                TmpSubTreeViewItem.IsExpanded = True

                TmpSubTreeViewItem.Items.Add(mainSubTreeItem)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMMemoryCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Works like LoadVMMemoryCounter for the VM Processor category, including clearing the
    ''' placeholder at Pos 0.
    ''' </summary>
    Private Sub LoadVMProcessorCounter(ByVal tmpSelVMProcCounter As Object, _
                                    ByVal tvwParent As TreeViewItem, _
                                    ByVal Pos As Integer, _
                                    ByVal TaskID As String)
        Dim mainTreeItem As TreeViewItem = Nothing
        Dim mainSubTreeItem As TreeViewItem = Nothing
        Dim TreeItem As TextBlock = Nothing
        Dim stacPan As StackPanel = Nothing
        Dim chkCounter As CheckBox = Nothing
        Try
            If Pos = 0 Then tvwParent.Items.Clear()
            TreeItem = New TextBlock
            TreeItem.Text = TaskID

            mainTreeItem = New TreeViewItem
            mainSubTreeItem = New TreeViewItem
            mainTreeItem.Header = TreeItem
            mainTreeItem.Visibility = Visibility.Visible
            mainTreeItem.Tag = "VMCounters"
            mainTreeItem.Items.Add(mainSubTreeItem)
            mainTreeItem.Margin = New Thickness(4)
            tvwParent.IsExpanded = True

            tvwParent.Items.Add(mainTreeItem)

            Dim TmpSubTreeViewItem As TreeViewItem = New TreeViewItem

            TmpSubTreeViewItem = tvwParent.Items(Pos)

            TmpSubTreeViewItem.Items.Clear()

            For Each Counter In tmpSelVMProcCounter

                ''New Container for CheckBox
                stacPan = New StackPanel
                stacPan.Orientation = Orientation.Horizontal
                ''Checkbox with content
                chkCounter = New CheckBox
                If DSelectedCounter.ContainsKey(Counter.Key) Then
                    chkCounter.IsChecked = True
                    dicVMMemSelCounter.Add(Counter.Key, "VM Processor")
                End If
                AddHandler chkCounter.Checked, AddressOf VMMemoryCounterCheck
                AddHandler chkCounter.Unchecked, AddressOf VMMemoryCounterUnCheck
                chkCounter.Margin = New Thickness(4)
                chkCounter.Content = Counter.Key
                chkCounter.Tag = Counter.Value & "|VM Processor"
                ''Add into the stackpanel
                stacPan.Children.Add(chkCounter)

                ''New Treeviewitem (TmpSubTreeViewItem) is added with stackpanel element
                mainSubTreeItem = New TreeViewItem
                mainSubTreeItem.Header = stacPan
                mainSubTreeItem.Margin = New Thickness(4)
                TmpSubTreeViewItem.IsExpanded = True

                TmpSubTreeViewItem.Items.Add(mainSubTreeItem)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMProcessorCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Works like LoadVMMemoryCounter for the VM Network category; the tag and the selection entry
    ''' carry "VM Network".
    ''' </summary>
    Private Sub LoadVMNetworkCounter(ByVal tmpSelVMNetworkCounter As Object, _
                                ByVal tvwParent As TreeViewItem, _
                                ByVal Pos As Integer, _
                                ByVal TaskID As String)
        Dim mainTreeItem As TreeViewItem = Nothing
        Dim mainSubTreeItem As TreeViewItem = Nothing
        Dim TreeItem As TextBlock = Nothing
        Dim stacPan As StackPanel = Nothing
        Dim chkCounter As CheckBox = Nothing
        Try
            If Pos = 0 Then tvwParent.Items.Clear()
            TreeItem = New TextBlock
            TreeItem.Text = TaskID

            mainTreeItem = New TreeViewItem
            mainSubTreeItem = New TreeViewItem
            mainTreeItem.Header = TreeItem
            mainTreeItem.Visibility = Visibility.Visible
            mainTreeItem.Tag = "VMCounters"
            mainTreeItem.Items.Add(mainSubTreeItem)
            mainTreeItem.Margin = New Thickness(4)
            tvwParent.IsExpanded = True

            tvwParent.Items.Add(mainTreeItem)

            Dim TmpSubTreeViewItem As TreeViewItem = New TreeViewItem

            TmpSubTreeViewItem = tvwParent.Items(Pos)

            TmpSubTreeViewItem.Items.Clear()

            For Each Counter In tmpSelVMNetworkCounter

                ''New Container for CheckBox
                stacPan = New StackPanel
                stacPan.Orientation = Orientation.Horizontal
                ''Checkbox with content
                chkCounter = New CheckBox
                If DSelectedCounter.ContainsKey(Counter.Key) Then
                    chkCounter.IsChecked = True
                    dicVMMemSelCounter.Add(Counter.Key, "VM Network")
                End If
                AddHandler chkCounter.Checked, AddressOf VMMemoryCounterCheck
                AddHandler chkCounter.Unchecked, AddressOf VMMemoryCounterUnCheck
                chkCounter.Margin = New Thickness(4)
                chkCounter.Content = Counter.Key
                chkCounter.Tag = Counter.Value & "|VM Network"
                ''Add into the stackpanel
                stacPan.Children.Add(chkCounter)

                ''New Treeviewitem (TmpSubTreeViewItem) is added with stackpanel element
                mainSubTreeItem = New TreeViewItem
                mainSubTreeItem.Header = stacPan
                mainSubTreeItem.Margin = New Thickness(4)
                TmpSubTreeViewItem.IsExpanded = True

                TmpSubTreeViewItem.Items.Add(mainSubTreeItem)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMNetworkCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Works like LoadVMMemoryCounter for the VM Storage category; the tag and the selection entry
    ''' carry "VM Storage".
    ''' </summary>
    Private Sub LoadVMStorageCounter(ByVal tmpSelVMStorageCounter As Object, _
                                ByVal tvwParent As TreeViewItem, _
                                ByVal Pos As Integer, _
                                ByVal TaskID As String)
        Dim mainTreeItem As TreeViewItem = Nothing
        Dim mainSubTreeItem As TreeViewItem = Nothing
        Dim TreeItem As TextBlock = Nothing
        Dim stacPan As StackPanel = Nothing
        Dim chkCounter As CheckBox = Nothing
        Try
            If Pos = 0 Then tvwParent.Items.Clear()
            TreeItem = New TextBlock
            TreeItem.Text = TaskID

            mainTreeItem = New TreeViewItem
            mainSubTreeItem = New TreeViewItem
            mainTreeItem.Header = TreeItem
            mainTreeItem.Visibility = Visibility.Visible
            mainTreeItem.Tag = "VMCounters"
            mainTreeItem.Items.Add(mainSubTreeItem)
            mainTreeItem.Margin = New Thickness(4)
            tvwParent.IsExpanded = True

            tvwParent.Items.Add(mainTreeItem)

            Dim TmpSubTreeViewItem As TreeViewItem = New TreeViewItem

            TmpSubTreeViewItem = tvwParent.Items(Pos)

            TmpSubTreeViewItem.Items.Clear()

            For Each Counter In tmpSelVMStorageCounter

                ''New Container for CheckBox
                stacPan = New StackPanel
                stacPan.Orientation = Orientation.Horizontal
                ''Checkbox with content
                chkCounter = New CheckBox
                If DSelectedCounter.ContainsKey(Counter.Key) Then
                    chkCounter.IsChecked = True
                    dicVMMemSelCounter.Add(Counter.Key, "VM Storage")
                End If
                AddHandler chkCounter.Checked, AddressOf VMMemoryCounterCheck
                AddHandler chkCounter.Unchecked, AddressOf VMMemoryCounterUnCheck
                chkCounter.Margin = New Thickness(4)
                chkCounter.Content = Counter.Key
                chkCounter.Tag = Counter.Value & "|VM Storage"
                ''Add into the stackpanel
                stacPan.Children.Add(chkCounter)

                ''New Treeviewitem (TmpSubTreeViewItem) is added with stackpanel element
                mainSubTreeItem = New TreeViewItem
                mainSubTreeItem.Header = stacPan
                mainSubTreeItem.Margin = New Thickness(4)
                TmpSubTreeViewItem.IsExpanded = True

                TmpSubTreeViewItem.Items.Add(mainSubTreeItem)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMStorageCounter")
        End Try
    End Sub

    ''' <summary>
    ''' Puts one checkbox per VM Summary counter directly under the category node, with no task
    ''' level in between.
    ''' </summary>
    Private Sub LoadVMSummaryCounter(ByVal tmpSelVMSummaryCounter As Dictionary(Of String, String), _
                                ByVal tvwParent As TreeViewItem, _
                                ByVal Pos As Integer, _
                                ByVal TaskID As String)
        Dim mainTreeItem As TreeViewItem = Nothing
        Dim stacPan As StackPanel = Nothing
        Dim chkCounter As CheckBox = Nothing
        Try
            ' Clears the placeholder unconditionally, since this loader fills its category node in
            ' a single call.
            tvwParent.Items.Clear()

            For Each counter As KeyValuePair(Of String, String) In tmpSelVMSummaryCounter

                stacPan = New StackPanel
                stacPan.Orientation = Orientation.Horizontal

                chkCounter = New CheckBox
                ' A counter that is already selected starts ticked and is recorded here, because
                ' the handlers attached just below cannot see this change.
                If DSelectedCounter.ContainsKey(counter.Key) Then
                    chkCounter.IsChecked = True
                    dicVMMemSelCounter.Add(counter.Key, "VM Summary")
                End If
                AddHandler chkCounter.Checked, AddressOf VMMemoryCounterCheck
                AddHandler chkCounter.Unchecked, AddressOf VMMemoryCounterUnCheck
                chkCounter.Margin = New Thickness(4)
                chkCounter.Content = counter.Key
                ' The task part of the tag is the counter's dictionary value, even though no task
                ' node is shown.
                chkCounter.Tag = counter.Value & "|VM Summary"

                stacPan.Children.Add(chkCounter)

                mainTreeItem = New TreeViewItem
                mainTreeItem.Header = stacPan
                mainTreeItem.Margin = New Thickness(4)
                tvwParent.IsExpanded = True

                ' Counter rows are added straight to the category node, so tvwParent's children
                ' are the checkboxes themselves.
                tvwParent.Items.Add(mainTreeItem)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMSummaryCounter")
        End Try
    End Sub

End Class
