' Shows a dialog where the user picks performance counters for a host or a VM from a tree of check
' boxes, and keeps the picks in public dictionaries. On load, global flags choose host or VM mode.
' The matching Fill method queries the counter store once per category and passes each non-empty
' result to a Load method, which appends one top-level node and fills it with check boxes. The
' dictionaries given to the loaders decide which boxes start ticked, and the Checked and Unchecked
' handlers then add or remove entries as the user clicks. OK and Cancel only set blnDialogSucceed
' and close, leaving the caller to read the dictionaries.
Imports Pelvera.Hyper_V.Scheduler
Imports Pelvera.Hyper_V.Common
Imports Pelvera.Hyper_V.UI.Common
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Interaction logic for WCustomize.xaml
''' </summary>
Partial Public Class WCustomize
    Inherits System.Windows.Window

    ''' <summary>
    ''' Used as the log source by the Load methods; the Fill methods and ParentNode_Expanded log
    ''' under "Data Collector" instead.
    ''' </summary>
    Public Const MODULE_NAME As String = "LiveMonitor-Customize"
    ''' <summary>
    ''' Selected host counters for one category, keyed by the check box Content, with the part of
    ''' the box's Tag before '|' as the value. Entries already present when the tree is built tick
    ''' the matching boxes, so a caller can seed these before showing the window and read them back
    ''' afterwards.
    ''' </summary>
    Public lstHostMemory As New Dictionary(Of String, String)
    Public lstHostProcessor As New Dictionary(Of String, String)
    Public lstHostNetwork As New Dictionary(Of String, String)
    Public lstHostStorage As New Dictionary(Of String, String)
    ''' <summary>
    ''' Same shape as the host dictionaries, but filled and emptied by the VM handlers from boxes
    ''' built by the VM loaders.
    ''' </summary>
    Public lstVMMemory As New Dictionary(Of String, String)
    Public lstVMProcessor As New Dictionary(Of String, String)
    Public lstVMNetwork As New Dictionary(Of String, String)
    Public lstVMStorage As New Dictionary(Of String, String)

    Dim lstHostcounter As New List(Of String)
    Dim lstHYPerVcounter As New List(Of String)
    Dim lstVirtualMcounter As New List(Of String)
    Dim lstOtherCounter As New List(Of String)
    Public lstReport As New List(Of String)

    Private xVar_Hostname As String
    Private xVar_Vmname As String
    ''' <summary>
    ''' Passed unchanged to the counter query in both Fill methods, together with HostName and the
    ''' category name.
    ''' </summary>
    Public TaskName As String
    ''' <summary>
    ''' Tree items whose Expanded event has already been handled; ParentNode_Expanded skips any item
    ''' found here, so each item is handled once. The list is never cleared, so an item that is
    ''' collapsed and expanded again is skipped.
    ''' </summary>
    Public AlreadyExpandedList As New List(Of TreeViewItem)

    ''' <summary>
    ''' Passed as the host argument to the counter query in host mode and in VM mode alike.
    ''' </summary>
    Public Property HostName As String
        Get
            Return xVar_Hostname
        End Get
        Set(ByVal value As String)
            xVar_Hostname = value
        End Set
    End Property

    Public Property VMName As String
        Get
            Return xVar_Vmname
        End Get
        Set(ByVal value As String)
            xVar_Vmname = value
        End Set
    End Property
    ''' <summary>
    ''' Set to True only by OK and to False by Cancel, and False from the start, so closing the
    ''' window any other way also reads as not confirmed.
    ''' </summary>
    Public blnDialogSucceed As Boolean = False
    ''' <summary>
    ''' Chooses host or VM mode from two global flags. The host flag is tested first, so it wins
    ''' when both are set, and with neither set the tree is left untouched. The order in which
    ''' categories are added to lstcounters fixes the order of the top-level nodes.
    ''' </summary>
    Private Sub WCustomize_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim lstcounters As New List(Of String)
        If Hyper_V_Suite_Common.mVariables.IS_RESOURCE_HOST = True Then
            grpCounter.Header = "Available Host Counters"
            lstcounters.Add("Host Memory")
            lstcounters.Add("Host Processor")
            lstcounters.Add("Host Network")
            lstcounters.Add("Host Storage")
            FillCountersForHost(HostName, lstcounters)
        ElseIf Hyper_V_Suite_Common.mVariables.IS_RESOURCE_VM = True Then
            grpCounter.Header = "Available VM Counters"
            lstcounters.Add("VM Memory")
            lstcounters.Add("VM Processor")
            lstcounters.Add("VM Network")
            lstcounters.Add("VM Storage")
            FillCountersForVM(HostName, lstcounters)
        End If
    End Sub

    ''' <summary>
    ''' Handles Checked for boxes built by the four host loaders. The Tag holds 'counter|category',
    ''' and Split on '|' gives the counter at index 0 and the category at index 1. For example, Tag
    ''' 'X|Host Network' with Content 'Net A' adds 'Net A' -&gt; 'X' to lstHostNetwork. A Tag with
    ''' no '|' makes arri(1) throw, a counter that itself contains '|' moves part of it into the
    ''' category slot, and a category outside the four host names changes nothing.
    ''' </summary>
    Private Sub lstMemory_OnChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Chk As New CheckBox
        Dim strCounter As String = ""
        Dim strType As String
        Dim strcontent As String = ""
        Chk = DirectCast(e.OriginalSource, CheckBox)
        strCounter = Chk.Tag
        Dim i As String = strCounter
        Dim arri() As String = i.Split("|")
        strCounter = arri(0)
        strType = arri(1)
        strcontent = Chk.Content
        ' The ContainsKey test keeps Dictionary.Add from throwing when the key is already present,
        ' and the first counter stored for a key is kept.
        If Chk.IsChecked Then
            Select Case strType
                Case "Host Memory"
                    If Not lstHostMemory.ContainsKey(Chk.Content) Then
                        lstHostMemory.Add(strcontent, strCounter)
                    End If

                Case "Host Processor"
                    If Not lstHostProcessor.ContainsKey(Chk.Content) Then lstHostProcessor.Add(strcontent, strCounter)

                Case "Host Network"
                    If Not lstHostNetwork.ContainsKey(Chk.Content) Then lstHostNetwork.Add(strcontent, strCounter)

                Case "Host Storage"
                    If Not lstHostStorage.ContainsKey(Chk.Content) Then lstHostStorage.Add(strcontent, strCounter)

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Mirror of lstMemory_OnChecked. It parses the same Tag and removes the box's Content key from
    ''' the dictionary named by the category. A key that is not present is left alone.
    ''' </summary>
    Private Sub lstMemory_OnUnchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Chk As New CheckBox
        Dim strCounter As String = ""
        Dim strType As String
        Dim strContent As String = ""
        Chk = DirectCast(e.OriginalSource, CheckBox)
        strCounter = Chk.Tag
        Dim i As String = strCounter
        Dim arri() As String = i.Split("|")
        strCounter = arri(0)
        strType = arri(1)
        strContent = Chk.Content

        If Chk.IsChecked = False Then
            Select Case strType
                Case "Host Memory"
                    If lstHostMemory.ContainsKey(Chk.Content) Then lstHostMemory.Remove(strContent)

                Case "Host Processor"
                    If lstHostProcessor.ContainsKey(Chk.Content) Then lstHostProcessor.Remove(strContent)

                Case "Host Network"
                    If lstHostNetwork.ContainsKey(Chk.Content) Then lstHostNetwork.Remove(strContent)

                Case "Host Storage"
                    If lstHostStorage.ContainsKey(Chk.Content) Then lstHostStorage.Remove(strContent)

            End Select
        End If
    End Sub
    ''' <summary>
    ''' VM counterpart of lstMemory_OnChecked, wired to boxes from all four VM loaders. The category
    ''' after '|' picks lstVMMemory, lstVMProcessor, lstVMNetwork or lstVMStorage, so Tag 'C|VM
    ''' Storage' with Content 'Disk 1' stores 'Disk 1' -&gt; 'C' in lstVMStorage.
    ''' </summary>
    Private Sub lstVMMemory_OnChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Chk As New CheckBox
        Dim strCounter As String = ""
        Dim strType As String
        Dim strContent As String = ""
        Chk = DirectCast(e.OriginalSource, CheckBox)
        strCounter = Chk.Tag
        Dim i As String = strCounter
        Dim arri() As String = i.Split("|")
        strCounter = arri(0)
        strType = arri(1)
        strContent = Chk.Content

        If Chk.IsChecked Then
            Select Case strType
                Case "VM Memory"
                    ' Guards Add against a key that is already stored, so a second Checked for the
                    ' same Content keeps the first value.
                    If Not lstVMMemory.ContainsKey(Chk.Content) Then
                        lstVMMemory.Add(strContent, strCounter)
                    End If
                Case "VM Processor"
                    If Not lstVMProcessor.ContainsKey(Chk.Content) Then
                        lstVMProcessor.Add(strContent, strCounter)
                    End If

                Case "VM Network"
                    If Not lstVMNetwork.ContainsKey(Chk.Content) Then
                        lstVMNetwork.Add(strContent, strCounter)
                    End If

                Case "VM Storage"
                    If Not lstVMStorage.ContainsKey(Chk.Content) Then
                        lstVMStorage.Add(strContent, strCounter)
                    End If

            End Select
        End If

    End Sub
    ''' <summary>
    ''' Mirror of lstVMMemory_OnChecked. It removes the box's Content key from the VM dictionary
    ''' chosen by the Tag's category and ignores keys that are absent.
    ''' </summary>
    Private Sub lstVMMemory_OnUnchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Chk As New CheckBox
        Dim strCounter As String = ""
        Dim strType As String
        Dim strContent As String = ""
        Chk = DirectCast(e.OriginalSource, CheckBox)
        strCounter = Chk.Tag
        Dim i As String = strCounter
        Dim arri() As String = i.Split("|")
        strCounter = arri(0)
        strType = arri(1)
        strContent = Chk.Content

        If Chk.IsChecked = False Then
            Select Case strType
                Case "VM Memory"
                    If lstVMMemory.ContainsKey(Chk.Content) Then
                        lstVMMemory.Remove(strContent)
                    End If

                Case "VM Processor"
                    If lstVMProcessor.ContainsKey(Chk.Content) Then
                        lstVMProcessor.Remove(strContent)
                    End If

                Case "VM Network"
                    If lstVMNetwork.ContainsKey(Chk.Content) Then
                        lstVMNetwork.Remove(strContent)
                    End If

                Case "VM Storage"

                    If lstVMStorage.ContainsKey(Chk.Content) Then
                        lstVMStorage.Remove(strContent)
                    End If

            End Select
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the tree for host mode. For each category it fills a fresh dictionary from the
    ''' counter store and, when that dictionary has entries, calls the loader for that category.
    ''' intUpdate counts loader calls, and each call appends exactly one top-level node, so the
    ''' count is the index where the next loader finds its new node. Any exception ends the loop and
    ''' is logged, and categories loaded before it stay in the tree.
    ''' </summary>
    Private Sub FillCountersForHost(ByVal strHost As String, ByVal lstCounter As List(Of String))
        Dim lsTmp As TreeViewItem = Nothing
        Dim lstTmp2 As TreeViewItem = Nothing
        Dim trvhost As TreeView = Me.tvwEnterprise
        Dim intUpdate As Integer = 0
        Try
            ' An empty list returns before the handler is attached or the tree is cleared, so any
            ' existing tree is kept.
            If lstCounter.Count = 0 Then Exit Sub
            ' Expanded bubbles up from every nested TreeViewItem, so this one handler on the tree
            ' sees expansions at all levels. Each call adds a further handler, so a second call to
            ' a Fill method would run ParentNode_Expanded twice per expansion.
            tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New System.Windows.RoutedEventHandler(AddressOf ParentNode_Expanded))
            ' Clearing first makes the tree's item indexes start at zero, which keeps them equal
            ' to intUpdate.
            trvhost.Items.Clear()
            For Each strCounterType As String In lstCounter
                Dim lstCounterList As New Dictionary(Of String, String)
                ' The first argument is a list-file path when the back end is Access, and a SQL
                ' database name otherwise. IIf is an ordinary function, so both expressions are
                ' evaluated before one is chosen. The query's results come back in lstCounterList.
                mGloblive.GetPerformanceCounterFromDB(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), Me.TaskName, strHost, strCounterType, lstCounterList)
                ' A category that comes back empty gets no node and does not advance intUpdate.
                ' For example, if memory is empty but processor has entries, the processor node is
                ' built at index 0.
                If lstCounterList.Count > 0 Then
                    Select Case strCounterType
                        Case "Host Memory"
                            Me.LoadHostMemoryCounter(Me.lstHostMemory, trvhost, intUpdate, strCounterType, lstCounterList)
                            intUpdate += 1
                        Case "Host Processor"
                            Me.LoadHostProcessorCounter(Me.lstHostProcessor, trvhost, intUpdate, strCounterType, lstCounterList)
                            intUpdate += 1
                        Case "Host Network"
                            Me.LoadHostNetworkCounter(Me.lstHostNetwork, trvhost, intUpdate, strCounterType, lstCounterList)
                            intUpdate += 1
                        Case "Host Storage"
                            Me.LoadHostStorageCounter(Me.lstHostStorage, trvhost, intUpdate, strCounterType, lstCounterList)
                            intUpdate += 1
                    End Select
                End If
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Data Collector", "FillCountersForHost")
        End Try
    End Sub
    ''' <summary>
    ''' Appends a top-level node titled with the category, then lists one check box per counter
    ''' under it, ticking those whose key is in lstCounterSave. The box Content is the dictionary
    ''' key and the Tag is the value plus '|Host Memory', which the host handlers parse. The other
    ''' host loaders follow the same steps, with their own Tag suffix.
    ''' </summary>
    Private Sub LoadHostMemoryCounter(ByVal lstCounterSave As Dictionary(Of String, String), ByVal trvhost As TreeView, ByVal intUpdate As Integer, ByVal type As String, ByVal lstCounterList As Dictionary(Of String, String))
        Try
            '' create header nodes 
            Dim txtblock As New TextBlock
            txtblock.Text = type
            Dim rootnode As New TreeViewItem
            Dim hiddennode As New TreeViewItem
            rootnode.Header = txtblock
            rootnode.Visibility = System.Windows.Visibility.Visible
            rootnode.Tag = "HostCounters"
            ' The placeholder child makes the node show as expandable before its real children
            ' exist. It is removed by the Items.Clear call a few lines below.
            rootnode.Items.Add(hiddennode)
            rootnode.Margin = New System.Windows.Thickness(4)
            trvhost.Items.Add(rootnode)
            '' counters node
            Dim nodecounters As New TreeViewItem
            ' Fetches the node just added. The Fill method cleared the tree and every earlier
            ' loader call added exactly one node, so index intUpdate is the last item. Any other
            ' index would fill another category's node or be out of range.
            nodecounters = trvhost.Items(intUpdate)
            nodecounters.Items.Clear()
            For Each entry As String In lstCounterList.Keys
                Dim value As String = ""
                ' entry comes from this dictionary's own Keys, so TryGetValue always finds it.
                lstCounterList.TryGetValue(entry, value)
                '' create stack panel
                Dim stkpnl As New StackPanel
                stkpnl.Orientation = Orientation.Horizontal
                '' add child controls
                Dim hchk As New CheckBox
                ' IsChecked is set before the handlers are attached, so pre-ticking a saved
                ' counter runs no handler and leaves lstCounterSave unchanged.
                If lstCounterSave.ContainsKey(entry) Then
                    hchk.IsChecked = True
                Else
                    hchk.IsChecked = False
                End If
                AddHandler hchk.Checked, AddressOf lstMemory_OnChecked
                AddHandler hchk.Unchecked, AddressOf lstMemory_OnUnchecked
                hchk.Margin = New System.Windows.Thickness(4)
                hchk.Content = entry
                ' Builds 'counter|category'; for example, value 'X' gives 'X|Host Memory', which
                ' the host handlers split back into 'X' and 'Host Memory'.
                hchk.Tag = value & "|Host Memory"
                stkpnl.Children.Add(hchk)
                '' add to child node 1
                Dim vmnode As New TreeViewItem
                vmnode.Header = stkpnl
                vmnode.Margin = New System.Windows.Thickness(4)
                nodecounters.Items.Add(vmnode)
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostMemoryCounter")
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as LoadHostMemoryCounter, with '|Host Processor' as the Tag suffix, which makes
    ''' the host handlers store picks in lstHostProcessor.
    ''' </summary>
    Private Sub LoadHostProcessorCounter(ByVal lstCounterSave As Dictionary(Of String, String), ByVal trvhost As TreeView, ByVal intUpdate As Integer, ByVal type As String, ByVal lstCounterList As Dictionary(Of String, String))
        Try
            '' create header nodes 
            Dim txtblock As New TextBlock
            txtblock.Text = type
            Dim rootnode As New TreeViewItem
            Dim hiddennode As New TreeViewItem
            rootnode.Header = txtblock
            rootnode.Visibility = System.Windows.Visibility.Visible
            rootnode.Tag = "HostCounters"
            rootnode.Items.Add(hiddennode)
            rootnode.Margin = New System.Windows.Thickness(4)
            trvhost.Items.Add(rootnode)
            '' counters node
            Dim nodecounters As New TreeViewItem
            nodecounters = trvhost.Items(intUpdate)
            nodecounters.Items.Clear()
            For Each entry As String In lstCounterList.Keys
                Dim value As String = ""
                lstCounterList.TryGetValue(entry, value)
                '' create stack panel
                Dim stkpnl As New StackPanel
                stkpnl.Orientation = Orientation.Horizontal
                '' add child controls
                Dim hchk As New CheckBox
                If lstCounterSave.ContainsKey(entry) Then
                    hchk.IsChecked = True
                Else
                    hchk.IsChecked = False
                End If
                ' The handlers named for memory serve every host category; the Tag suffix alone
                ' decides which dictionary changes.
                AddHandler hchk.Checked, AddressOf lstMemory_OnChecked
                AddHandler hchk.Unchecked, AddressOf lstMemory_OnUnchecked
                hchk.Margin = New System.Windows.Thickness(4)
                hchk.Content = entry
                hchk.Tag = value & "|Host Processor"
                stkpnl.Children.Add(hchk)
                '' add to child node 1
                Dim vmnode As New TreeViewItem
                vmnode.Header = stkpnl
                vmnode.Margin = New System.Windows.Thickness(4)
                nodecounters.Items.Add(vmnode)
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostProcessorCounter")
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as LoadHostMemoryCounter, with '|Host Network' as the Tag suffix, so picks go to
    ''' lstHostNetwork.
    ''' </summary>
    Private Sub LoadHostNetworkCounter(ByVal lstCounterSave As Dictionary(Of String, String), ByVal trvhost As TreeView, ByVal intUpdate As Integer, ByVal type As String, ByVal lstCounterList As Dictionary(Of String, String))
        Try
            '' create header nodes 
            Dim txtblock As New TextBlock
            txtblock.Text = type
            Dim rootnode As New TreeViewItem
            Dim hiddennode As New TreeViewItem
            rootnode.Header = txtblock
            rootnode.Visibility = System.Windows.Visibility.Visible
            rootnode.Tag = "HostCounters"
            rootnode.Items.Add(hiddennode)
            rootnode.Margin = New System.Windows.Thickness(4)
            trvhost.Items.Add(rootnode)
            '' counters node
            Dim nodecounters As New TreeViewItem
            nodecounters = trvhost.Items(intUpdate)
            nodecounters.Items.Clear()
            For Each entry As String In lstCounterList.Keys
                Dim value As String = ""
                lstCounterList.TryGetValue(entry, value)
                '' create stack panel
                Dim stkpnl As New StackPanel
                stkpnl.Orientation = Orientation.Horizontal
                '' add child controls
                Dim hchk As New CheckBox
                If lstCounterSave.ContainsKey(entry) Then
                    hchk.IsChecked = True
                Else
                    hchk.IsChecked = False
                End If
                AddHandler hchk.Checked, AddressOf lstMemory_OnChecked
                AddHandler hchk.Unchecked, AddressOf lstMemory_OnUnchecked
                hchk.Margin = New System.Windows.Thickness(4)
                hchk.Content = entry
                hchk.Tag = value & "|Host Network"
                stkpnl.Children.Add(hchk)
                '' add to child node 1
                Dim vmnode As New TreeViewItem
                vmnode.Header = stkpnl
                vmnode.Margin = New System.Windows.Thickness(4)
                nodecounters.Items.Add(vmnode)
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostNetworkCounter")
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as LoadHostMemoryCounter, with '|Host Storage' as the Tag suffix, so picks go to
    ''' lstHostStorage.
    ''' </summary>
    Private Sub LoadHostStorageCounter(ByVal lstCounterSave As Dictionary(Of String, String), ByVal trvhost As TreeView, ByVal intUpdate As Integer, ByVal type As String, ByVal lstCounterList As Dictionary(Of String, String))
        Try
            '' create header nodes 
            Dim txtblock As New TextBlock
            txtblock.Text = type
            Dim rootnode As New TreeViewItem
            Dim hiddennode As New TreeViewItem
            rootnode.Header = txtblock
            rootnode.Visibility = System.Windows.Visibility.Visible
            rootnode.Tag = "HostCounters"
            rootnode.Items.Add(hiddennode)
            rootnode.Margin = New System.Windows.Thickness(4)
            ' Of the host categories, only this one starts expanded.
            rootnode.IsExpanded = True
            trvhost.Items.Add(rootnode)
            '' counters node
            Dim nodecounters As New TreeViewItem
            nodecounters = trvhost.Items(intUpdate)
            nodecounters.Items.Clear()
            For Each entry As String In lstCounterList.Keys
                Dim value As String = ""
                lstCounterList.TryGetValue(entry, value)
                '' create stack panel
                Dim stkpnl As New StackPanel
                stkpnl.Orientation = Orientation.Horizontal
                '' add child controls
                Dim hchk As New CheckBox
                If lstCounterSave.ContainsKey(entry) Then
                    hchk.IsChecked = True
                Else
                    hchk.IsChecked = False
                End If
                AddHandler hchk.Checked, AddressOf lstMemory_OnChecked
                AddHandler hchk.Unchecked, AddressOf lstMemory_OnUnchecked
                hchk.Margin = New System.Windows.Thickness(4)
                hchk.Content = entry
                hchk.Tag = value & "|Host Storage"
                stkpnl.Children.Add(hchk)
                '' add to child node 1
                Dim vmnode As New TreeViewItem
                vmnode.Header = stkpnl
                vmnode.Margin = New System.Windows.Thickness(4)
                nodecounters.Items.Add(vmnode)
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostStorageCounter")
        End Try
    End Sub
    ''' <summary>
    ''' VM-mode twin of FillCountersForHost. It follows the same clear, query and load sequence,
    ''' uses the same intUpdate index counting, and logs any exception the same way. strHost
    ''' receives HostName.
    ''' </summary>
    Private Sub FillCountersForVM(ByVal strHost As String, ByVal lstCounter As List(Of String))
        Dim trvhost As TreeView = Me.tvwEnterprise
        Dim intUpdate As Integer = 0
        Try
            If lstCounter.Count = 0 Then Exit Sub
            tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New System.Windows.RoutedEventHandler(AddressOf ParentNode_Expanded))
            trvhost.Items.Clear()
            For Each strCounterType As String In lstCounter
                Dim lstCounterList As New Dictionary(Of String, String)
                ' Same store selection as the host query; both path expressions are evaluated, and
                ' lstCounterList comes back with the counters for this category.
                mGloblive.GetPerformanceCounterFromDB(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), Me.TaskName, strHost, strCounterType, lstCounterList)
                If lstCounterList.Count > 0 Then
                    Select Case strCounterType
                        Case "VM Memory"
                            Me.LoadVMMemoryCounter(Me.lstVMMemory, trvhost, intUpdate, strCounterType, lstCounterList)
                            intUpdate += 1
                        Case "VM Processor"
                            Me.LoadVMProcessorCounter(Me.lstVMProcessor, trvhost, intUpdate, strCounterType, lstCounterList)
                            intUpdate += 1
                        Case "VM Network"
                            Me.LoadVMNetworkCounter(Me.lstVMNetwork, trvhost, intUpdate, strCounterType, lstCounterList)
                            intUpdate += 1
                        Case "VM Storage"
                            Me.LoadVMStorageCounter(Me.lstVMStorage, trvhost, intUpdate, strCounterType, lstCounterList)
                            intUpdate += 1
                    End Select
                End If
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Data Collector", "FillCountersForVM")
        End Try
    End Sub
    ''' <summary>
    ''' Builds a three-level branch: the category node, then one group node for each distinct value
    ''' in lstCounterList, then under each group the boxes for the keys mapped to that value. lstt
    ''' records group values in first-seen order, which matches the group nodes' positions, so
    ''' lstt.IndexOf(value) finds a value's group. Boxes use the VM handlers, with the Tag set to
    ''' the value plus '|VM Memory'.
    ''' </summary>
    Private Sub LoadVMMemoryCounter(ByVal lstCounterSave As Dictionary(Of String, String), ByVal trvhost As TreeView, ByVal intUpdate As Integer, ByVal type As String, ByVal lstCounterList As Dictionary(Of String, String))
        Dim nodevm As TreeViewItem = Nothing
        Dim lstt As New List(Of String)
        Dim j As Integer = 0
        Try
            '' create header nodes 
            Dim txtblock As New TextBlock
            txtblock.Text = type
            Dim rootnode As New TreeViewItem
            Dim hiddennode As New TreeViewItem
            rootnode.Header = txtblock
            rootnode.Visibility = System.Windows.Visibility.Visible
            rootnode.Tag = "VMCounters"
            rootnode.Items.Add(hiddennode)
            rootnode.Margin = New System.Windows.Thickness(4)
            trvhost.Items.Add(rootnode)
            '' counters node
            Dim nodecounters As New TreeViewItem
            ' Same index rule as the host loaders: the node just appended sits at intUpdate,
            ' because each earlier VM loader call added one node.
            nodecounters = trvhost.Items(intUpdate)
            nodecounters.Items.Clear()
            For Each entry As String In lstCounterList.Keys
                Dim value As String = ""
                lstCounterList.TryGetValue(entry, value)
                ' The first time a value is seen, a group node headed by that value is created and
                ' the value is recorded in lstt.
                If Not (lstt.Contains(value)) Then
                    lstt.Add(value)
                    '' create header nodes 
                    txtblock = New TextBlock
                    txtblock.Text = value
                    rootnode = New TreeViewItem
                    hiddennode = New TreeViewItem
                    rootnode.Header = txtblock
                    rootnode.Visibility = System.Windows.Visibility.Visible
                    rootnode.Tag = "VMCounters"
                    rootnode.Items.Add(hiddennode)
                    rootnode.Margin = New System.Windows.Thickness(4)
                    nodecounters.Items.Add(rootnode)
                    '' contents child
                    nodevm = nodecounters.Items.Item(j)
                    j = j + 1
                    nodevm.Items.Clear()
                End If

                Dim stkpnlptr As New StackPanel
                stkpnlptr.Orientation = Orientation.Horizontal
                '' add child controls
                Dim hchkptr As New CheckBox
                ' Ticked before the handlers are attached, so a saved counter does not trigger
                ' lstVMMemory_OnChecked.
                If lstCounterSave.ContainsKey(entry) Then
                    hchkptr.IsChecked = True
                Else
                    hchkptr.IsChecked = False
                End If
                AddHandler hchkptr.Checked, AddressOf lstVMMemory_OnChecked
                AddHandler hchkptr.Unchecked, AddressOf lstVMMemory_OnUnchecked

                hchkptr.Margin = New System.Windows.Thickness(4)
                hchkptr.Content = entry
                ' Same Tag format as the host boxes, so the value serves as the group header and
                ' is also what gets stored when the box is checked.
                hchkptr.Tag = value & "|VM Memory"
                stkpnlptr.Children.Add(hchkptr)
                '' add to child node 1
                Dim nodesubvm As New TreeViewItem
                nodesubvm.Header = stkpnlptr
                nodesubvm.Margin = New System.Windows.Thickness(4)
                ' Each box goes under the group node for its value. For example,
                ' values A, B, A give group A with two boxes and group B with one.
                DirectCast(nodecounters.Items.Item(lstt.IndexOf(value)), TreeViewItem).Items.Add(nodesubvm)
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostMemoryCounter")
        End Try
    End Sub
    ''' <summary>
    ''' Same grouping as LoadVMMemoryCounter, with '|VM Processor' as the Tag suffix, so picks land
    ''' in lstVMProcessor.
    ''' </summary>
    Private Sub LoadVMProcessorCounter(ByVal lstCounterSave As Dictionary(Of String, String), ByVal trvhost As TreeView, ByVal intUpdate As Integer, ByVal type As String, ByVal lstCounterList As Dictionary(Of String, String))
        Dim nodevm As TreeViewItem = Nothing
        Dim lstt As New List(Of String)
        Dim j As Integer = 0
        Try
            '' create header nodes 
            Dim txtblock As New TextBlock
            txtblock.Text = type
            Dim rootnode As New TreeViewItem
            Dim hiddennode As New TreeViewItem
            rootnode.Header = txtblock
            rootnode.Visibility = System.Windows.Visibility.Visible
            rootnode.Tag = "VMCounters"
            rootnode.Items.Add(hiddennode)
            rootnode.Margin = New System.Windows.Thickness(4)
            trvhost.Items.Add(rootnode)
            '' counters node
            Dim nodecounters As New TreeViewItem
            nodecounters = trvhost.Items(intUpdate)
            nodecounters.Items.Clear()
            For Each entry As String In lstCounterList.Keys
                Dim value As String = ""
                lstCounterList.TryGetValue(entry, value)
                If Not (lstt.Contains(value)) Then
                    lstt.Add(value)
                    '' create header nodes 
                    txtblock = New TextBlock
                    txtblock.Text = value
                    rootnode = New TreeViewItem
                    hiddennode = New TreeViewItem
                    rootnode.Header = txtblock
                    rootnode.Visibility = System.Windows.Visibility.Visible
                    rootnode.Tag = "VMCounters"
                    rootnode.Items.Add(hiddennode)
                    rootnode.Margin = New System.Windows.Thickness(4)
                    nodecounters.Items.Add(rootnode)
                    '' contents child
                    nodevm = nodecounters.Items.Item(j)
                    j = j + 1
                    nodevm.Items.Clear()
                End If

                Dim stkpnlptr As New StackPanel
                stkpnlptr.Orientation = Orientation.Horizontal
                '' add child controls
                Dim hchkptr As New CheckBox
                If lstCounterSave.ContainsKey(entry) Then
                    hchkptr.IsChecked = True
                Else
                    hchkptr.IsChecked = False
                End If
                ' The handlers named for memory serve every VM category; the Tag suffix decides
                ' which VM dictionary changes.
                AddHandler hchkptr.Checked, AddressOf lstVMMemory_OnChecked
                AddHandler hchkptr.Unchecked, AddressOf lstVMMemory_OnUnchecked

                hchkptr.Margin = New System.Windows.Thickness(4)
                hchkptr.Content = entry
                hchkptr.Tag = value & "|VM Processor"
                stkpnlptr.Children.Add(hchkptr)
                '' add to child node 1
                Dim nodesubvm As New TreeViewItem
                nodesubvm.Header = stkpnlptr
                nodesubvm.Margin = New System.Windows.Thickness(4)
                DirectCast(nodecounters.Items.Item(lstt.IndexOf(value)), TreeViewItem).Items.Add(nodesubvm)
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostProcessorCounter")
        End Try
    End Sub
    ''' <summary>
    ''' Same grouping as LoadVMMemoryCounter, with '|VM Network' as the Tag suffix, so picks land in
    ''' lstVMNetwork.
    ''' </summary>
    Private Sub LoadVMNetworkCounter(ByVal lstCounterSave As Dictionary(Of String, String), ByVal trvhost As TreeView, ByVal intUpdate As Integer, ByVal type As String, ByVal lstCounterList As Dictionary(Of String, String))
        Dim nodevm As TreeViewItem = Nothing
        Dim lstt As New List(Of String)
        Dim j As Integer = 0
        Try
            '' create header nodes 
            Dim txtblock As New TextBlock
            txtblock.Text = type
            Dim rootnode As New TreeViewItem
            Dim hiddennode As New TreeViewItem
            rootnode.Header = txtblock
            rootnode.Visibility = System.Windows.Visibility.Visible
            rootnode.Tag = "VMCounters"
            rootnode.Items.Add(hiddennode)
            rootnode.Margin = New System.Windows.Thickness(4)
            trvhost.Items.Add(rootnode)
            '' counters node
            Dim nodecounters As New TreeViewItem
            nodecounters = trvhost.Items(intUpdate)
            nodecounters.Items.Clear()
            For Each entry As String In lstCounterList.Keys
                Dim value As String = ""
                lstCounterList.TryGetValue(entry, value)
                If Not (lstt.Contains(value)) Then
                    lstt.Add(value)
                    '' create header nodes 
                    txtblock = New TextBlock
                    txtblock.Text = value
                    rootnode = New TreeViewItem
                    hiddennode = New TreeViewItem
                    rootnode.Header = txtblock
                    rootnode.Visibility = System.Windows.Visibility.Visible
                    rootnode.Tag = "VMCounters"
                    rootnode.Items.Add(hiddennode)
                    rootnode.Margin = New System.Windows.Thickness(4)
                    nodecounters.Items.Add(rootnode)
                    '' contents child
                    nodevm = nodecounters.Items.Item(j)
                    j = j + 1
                    nodevm.Items.Clear()
                End If

                Dim stkpnlptr As New StackPanel
                stkpnlptr.Orientation = Orientation.Horizontal
                '' add child controls
                Dim hchkptr As New CheckBox
                If lstCounterSave.ContainsKey(entry) Then
                    hchkptr.IsChecked = True
                Else
                    hchkptr.IsChecked = False
                End If
                AddHandler hchkptr.Checked, AddressOf lstVMMemory_OnChecked
                AddHandler hchkptr.Unchecked, AddressOf lstVMMemory_OnUnchecked

                hchkptr.Margin = New System.Windows.Thickness(4)
                hchkptr.Content = entry
                hchkptr.Tag = value & "|VM Network"
                stkpnlptr.Children.Add(hchkptr)
                '' add to child node 1
                Dim nodesubvm As New TreeViewItem
                nodesubvm.Header = stkpnlptr
                nodesubvm.Margin = New System.Windows.Thickness(4)
                DirectCast(nodecounters.Items.Item(lstt.IndexOf(value)), TreeViewItem).Items.Add(nodesubvm)
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostNetworkCounter")
        End Try
    End Sub
    ''' <summary>
    ''' Same grouping as LoadVMMemoryCounter, with '|VM Storage' as the Tag suffix, so picks land in
    ''' lstVMStorage.
    ''' </summary>
    Private Sub LoadVMStorageCounter(ByVal lstCounterSave As Dictionary(Of String, String), ByVal trvhost As TreeView, ByVal intUpdate As Integer, ByVal type As String, ByVal lstCounterList As Dictionary(Of String, String))
        Dim nodevm As TreeViewItem = Nothing
        Dim lstt As New List(Of String)
        Dim j As Integer = 0
        Try
            '' create header nodes 
            Dim txtblock As New TextBlock
            txtblock.Text = type
            Dim rootnode As New TreeViewItem
            Dim hiddennode As New TreeViewItem
            rootnode.Header = txtblock
            rootnode.Visibility = System.Windows.Visibility.Visible
            rootnode.Tag = "VMCounters"
            rootnode.Items.Add(hiddennode)
            rootnode.Margin = New System.Windows.Thickness(4)
            ' Of the VM categories, only this one starts expanded; its group nodes stay collapsed.
            rootnode.IsExpanded = True
            trvhost.Items.Add(rootnode)
            '' counters node
            Dim nodecounters As New TreeViewItem
            nodecounters = trvhost.Items(intUpdate)
            nodecounters.Items.Clear()
            For Each entry As String In lstCounterList.Keys
                Dim value As String = ""
                lstCounterList.TryGetValue(entry, value)
                If Not (lstt.Contains(value)) Then
                    lstt.Add(value)
                    '' create header nodes 
                    txtblock = New TextBlock
                    txtblock.Text = value
                    rootnode = New TreeViewItem
                    hiddennode = New TreeViewItem
                    rootnode.Header = txtblock
                    rootnode.Visibility = System.Windows.Visibility.Visible
                    rootnode.Tag = "VMCounters"
                    rootnode.Items.Add(hiddennode)
                    rootnode.Margin = New System.Windows.Thickness(4)
                    nodecounters.Items.Add(rootnode)
                    '' contents child
                    nodevm = nodecounters.Items.Item(j)
                    j = j + 1
                    nodevm.Items.Clear()
                End If

                '' create stack panel
                Dim stkpnlptr As New StackPanel
                stkpnlptr.Orientation = Orientation.Horizontal
                '' add child controls
                Dim hchkptr As New CheckBox
                If lstCounterSave.ContainsKey(entry) Then
                    hchkptr.IsChecked = True
                Else
                    hchkptr.IsChecked = False
                End If
                AddHandler hchkptr.Checked, AddressOf lstVMMemory_OnChecked
                AddHandler hchkptr.Unchecked, AddressOf lstVMMemory_OnUnchecked

                hchkptr.Margin = New System.Windows.Thickness(4)
                hchkptr.Content = entry
                hchkptr.Tag = value & "|VM Storage"
                stkpnlptr.Children.Add(hchkptr)
                '' add to child node 1
                Dim nodesubvm As New TreeViewItem
                nodesubvm.Header = stkpnlptr
                nodesubvm.Margin = New System.Windows.Thickness(4)
                DirectCast(nodecounters.Items.Item(lstt.IndexOf(value)), TreeViewItem).Items.Add(nodesubvm)
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHostStorageCounter")
        End Try
    End Sub
    ''' <summary>
    ''' Runs for every TreeViewItem expansion in the tree. The first expansion of an item records it
    ''' and shows the wait cursor. For an item whose Tag is 'Host Counters' or 'VM Counters', it
    ''' also reads the header TextBlock's text into strHost. Later expansions of the same item
    ''' return at once. The Finally block clears the cursor override on every exit, including early
    ''' returns and exceptions.
    ''' </summary>
    Private Sub ParentNode_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ActualNode As New TreeViewItem
        Dim strHost As String = ""
        Try
            ' OriginalSource is the item that expanded, not the tree that owns the handler,
            ' because the event is routed up from that item.
            ActualNode = DirectCast(e.OriginalSource, TreeViewItem)
            If AlreadyExpandedList.Contains(ActualNode) Then
                Exit Sub
            Else
                Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                ' The item is recorded before its header is read, so an item whose header read
                ' throws is still skipped next time.
                AlreadyExpandedList.Add(ActualNode)
                Dim txtblock As TextBlock
                If ActualNode.Tag = "Host Counters" Then
                    txtblock = New TextBlock
                    ' The header is taken as a TextBlock; a header of another type makes this
                    ' assignment throw, and the exception is logged.
                    txtblock = ActualNode.Header
                    strHost = txtblock.Text
                ElseIf ActualNode.Tag = "VM Counters" Then
                    txtblock = New TextBlock
                    txtblock = ActualNode.Header
                    strHost = txtblock.Text
                End If
                Mouse.OverrideCursor = Nothing
            End If
            Exit Sub
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Data Collector", "ParentNode_Expanded")
            Exit Sub
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' The dictionaries keep whatever was toggled before Cancel, so this flag is the only sign that
    ''' the picks were not confirmed.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        blnDialogSucceed = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Marks the selection as confirmed. The dictionaries already hold the picks, because the check
    ''' handlers update them on every click.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        blnDialogSucceed = True
        Me.Close()
    End Sub
End Class
