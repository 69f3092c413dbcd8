' Fills a tree node with one checkbox per performance counter, read from a chosen counter category
' on a named remote machine. GetPerformanceCounterForHost covers the host categories Memory,
' Processor, Network Interface and LogicalDisk. GetPerformanceCounterForVM hands VM categories to
' one builder per category. Each checkbox is pre-checked when lstCounterCategory already holds a
' matching counter and is wired to chkAutoAdded_OnChecked and chkAutoAdded_OnUnchecked. Each also
' carries a pipe-separated Tag: category, machine or VM name, group label and help text. Every
' builder clears its node first, and any exception is logged through mGlob.WriteToLog instead of
' being raised.
Imports System.DirectoryServices
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports Hyper_V_Suite_Common

Partial Public Class PgHostSelection
    Inherits System.Windows.Controls.Page


    'Class level declaration
#Region "perfmon"
    ''' <summary>
    ''' Builds the child checkboxes of nodeAdd for one host category on machine clsName. The
    ''' Processor branch is also taken when pCounter is "Processor", but the category it opens is
    ''' still the category argument. A category matching no branch leaves nodeAdd empty, because the
    ''' clear above has already run.
    ''' </summary>
    Private Sub GetPerformanceCounterForHost(ByVal clsName As String, ByVal category As String, ByVal nodeAdd As TreeViewItem, Optional ByVal pCounter As String = "")
        Try
            ' Clearing first means that calling this again for the same node rebuilds its list
            ' rather than adding duplicates.
            nodeAdd.Items.Clear()
            Dim instances As String()
            Dim pc As System.Diagnostics.PerformanceCounterCategory
            Dim listCounters As New ArrayList
            If category = "Memory" Then

                ' Memory is read with GetCounters() and no instance name, so each counter in the
                ' category appears exactly once.
                pc = New PerformanceCounterCategory("Memory", clsName)

                listCounters.AddRange(pc.GetCounters())
                For Each counter As PerformanceCounter In listCounters
                    Dim sp As New StackPanel
                    sp.Orientation = System.Windows.Controls.Orientation.Horizontal
                    Dim chk As New CheckBox
                    Try
                        ' In this branch a counter is pre-checked when any saved entry has the
                        ' same counter name, whatever its category. Any exception in the lookup is
                        ' swallowed and leaves the box unchecked.
                        Dim a = (From ct As CounterCategoryClass In lstCounterCategory Where ct.CounterName = counter.CounterName).ToList()
                        If a.count > 0 Then
                            chk.IsChecked = True
                        End If
                    Catch ex As Exception
                    End Try
                    ' The handlers are attached after IsChecked is set, so the pre-check above
                    ' does not raise chkAutoAdded_OnChecked for counters that are already
                    ' selected.
                    AddHandler chk.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler chk.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    chk.Content = counter.CounterName
                    ' The Tag has four fields split by "|". For host HV01 it reads
                    ' "Memory|HV01|Host Memory|" followed by the counter's help text.
                    chk.Tag = "Memory" & "|" & clsName & "|" & "Host Memory" & "|" & counter.CounterHelp.ToString
                    chk.Margin = New Thickness(4)
                    sp.Children.Add(chk)

                    Dim nodeadd1 = New TreeViewItem()
                    nodeadd1.Header = sp
                    nodeadd1.Margin = New Thickness(4)
                    nodeAdd.Items.Add(nodeadd1)
                Next
            ElseIf category = "Processor" Or pCounter = "Processor" Then

                ' Opened from category, not from pCounter, so the counters listed come from
                ' whatever category was passed in.
                pc = New PerformanceCounterCategory(category, clsName)
                instances = pc.GetInstanceNames()
                If Not instances.Length = 0 Then
                    For j As Integer = 0 To instances.Length - 1
                        ' Only the "_Total" instance contributes counters. If the category has no
                        ' instance of that exact name, listCounters stays empty and no checkboxes
                        ' are added.
                        If String.Equals(instances(j), "_Total") Then
                            listCounters.AddRange(pc.GetCounters(instances(j)))
                        End If
                    Next
                End If

                For Each counter As PerformanceCounter In listCounters

                    Dim sp As New StackPanel
                    sp.Orientation = System.Windows.Controls.Orientation.Horizontal
                    Dim chk As New CheckBox
                    ' Unlike the other host branches, this lookup has no inner Try, so an
                    ' exception here reaches the outer handler and stops the rest of the list.
                    If lstCounterCategory.Count > 0 Then
                        ' Here both category and counter name must match, so a same-named counter
                        ' saved under another category does not pre-check this box.
                        Dim xx = (From ct In lstCounterCategory Where ct.CounterCategory = category AndAlso ct.CounterName = counter.CounterName).ToList()
                        If xx.Count > 0 Then
                            chk.IsChecked = True
                        End If
                    End If
                    AddHandler chk.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler chk.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    chk.Margin = New Thickness(4)
                    chk.Content = counter.CounterName
                    chk.Tag = category & "|" & clsName & "|" & "Host Processor" & "|" & counter.CounterHelp.ToString
                    sp.Children.Add(chk)

                    Dim nodeadd1 = New TreeViewItem()
                    nodeadd1.Header = sp
                    nodeadd1.Margin = New Thickness(4)
                    nodeAdd.Items.Add(nodeadd1)
                Next

            ElseIf category = "Network Interface" Then

                ' Collects counters from every network adapter instance, since each instance
                ' exposes its own copy of the counter set.
                Dim listForNic As New ArrayList
                pc = New PerformanceCounterCategory("Network Interface", clsName)
                instances = pc.GetInstanceNames()
                Dim nicDic As New Dictionary(Of String, String)
                If Not instances.Length = 0 Then
                    For index As Integer = 0 To instances.Length - 1
                        listForNic.AddRange(pc.GetCounters(instances(index)))
                    Next
                    For Each counter As PerformanceCounter In listForNic
                        ' Keeps each counter name once, with the help text of the first instance
                        ' seen. Two adapters that both report "Bytes Total/sec" therefore give a
                        ' single checkbox.
                        If Not nicDic.ContainsKey(counter.CounterName) Then
                            nicDic.Add(counter.CounterName, counter.CounterHelp.ToString)
                        End If
                    Next
                End If

                For Each kvp As KeyValuePair(Of String, String) In nicDic
                    Dim sp As New StackPanel
                    sp.Orientation = System.Windows.Controls.Orientation.Horizontal
                    Dim chk As New CheckBox
                    Try
                        Dim xx = (From ct In lstCounterCategory Where ct.CounterCategory = "Network Interface" AndAlso ct.CounterName = kvp.Key).ToList()
                        If xx.count > 0 Then
                            chk.IsChecked = True
                        End If
                    Catch ex As Exception
                    End Try
                    AddHandler chk.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler chk.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    chk.Margin = New Thickness(4)
                    chk.Content = kvp.Key
                    ' The Tag names the host, not an adapter, so the selection refers to the
                    ' counter across the host's adapters rather than to one instance.
                    chk.Tag = "Network Interface" & "|" & clsName & "|" & "Host Network" & "|" & kvp.Value.ToString
                    sp.Children.Add(chk)

                    Dim nodeadd1 = New TreeViewItem()
                    nodeadd1.Header = sp
                    nodeadd1.Margin = New Thickness(4)
                    nodeAdd.Items.Add(nodeadd1)
                Next kvp

            ElseIf category = "LogicalDisk" Then

                ' Same gathering as the network branch, applied to every logical disk instance on
                ' the host.
                Dim listForLD As New ArrayList
                Dim ldDic As New Dictionary(Of String, String)

                pc = New PerformanceCounterCategory("LogicalDisk", clsName)
                instances = pc.GetInstanceNames()
                If Not instances.Length = 0 Then
                    For index As Integer = 0 To instances.Length - 1
                        listForLD.AddRange(pc.GetCounters(instances(index)))
                    Next
                    For Each counter As PerformanceCounter In listForLD
                        ' Repeated counter names from several disk instances collapse into one
                        ' entry, keeping the first help text found.
                        If Not ldDic.ContainsKey(counter.CounterName) Then
                            ldDic.Add(counter.CounterName, counter.CounterHelp.ToString)
                        End If
                    Next
                End If
                For Each kvp As KeyValuePair(Of String, String) In ldDic
                    Dim sp As New StackPanel
                    sp.Orientation = System.Windows.Controls.Orientation.Horizontal
                    Dim chk As New CheckBox
                    Try
                        Dim xx = (From ct In lstCounterCategory Where ct.CounterCategory = "LogicalDisk" AndAlso ct.CounterName = kvp.Key).ToList()
                        If xx.count > 0 Then
                            chk.IsChecked = True
                        End If
                    Catch ex As Exception
                    End Try
                    AddHandler chk.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler chk.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    chk.Margin = New Thickness(4)
                    chk.Content = kvp.Key
                    ' The group label "Host Storage" sits in the third Tag field, alongside the
                    ' host's other group labels.
                    chk.Tag = "LogicalDisk" & "|" & clsName & "|" & "Host Storage" & "|" & kvp.Value.ToString
                    sp.Children.Add(chk)

                    Dim nodeadd1 = New TreeViewItem()
                    nodeadd1.Header = sp
                    nodeadd1.Margin = New Thickness(4)
                    nodeAdd.Items.Add(nodeadd1)
                Next kvp

            End If

        Catch ex As Exception
            ' Any failure, including an unreachable host or a missing category, is logged here.
            ' Nodes added before the failure stay in the tree.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Data Collector", "GetPerformanceCounterForHost")
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on the VM category names "Memory", "Processor", "Network" and "Storage". Any
    ''' other value does nothing, and the node is not cleared.
    ''' </summary>
    Private Sub GetPerformanceCounterForVM(ByVal clsName As String, ByVal vm As String, ByVal category As String, ByVal nodeadd As TreeViewItem)
        Try
            If category = "Memory" Then
                GetVMMemoryPerformanceCounters(clsName, vm, nodeadd)
            ElseIf category = "Processor" Then
                GetVMProcessorPerformanceCounters(clsName, vm, nodeadd)
            ElseIf category = "Network" Then
                GetVMNetworkPerformanceCounters(clsName, vm, nodeadd)
            ElseIf category = "Storage" Then
                GetVMStoragePerformanceCounters(clsName, vm, nodeadd)
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Data Collector", "GetPerformanceCounterForVM")
        End Try
    End Sub

    ''' <summary>
    ''' Lists the counters of the KEY_DMAC_MEMORY category on hostName for the VM named vm. If that
    ''' category does not exist on the host, a single "No Counters Exist" node is shown instead.
    ''' </summary>
    Private Sub GetVMMemoryPerformanceCounters(ByVal hostName As String, ByVal vm As String, ByVal treeview As TreeViewItem)
        Try
            treeview.Items.Clear()
            Dim listForcounter As New ArrayList
            Dim pc As New PerformanceCounterCategory(KEY_DMAC_MEMORY, hostName)
            ' Existence is checked before any instance or counter is read, so a missing category
            ' takes the placeholder path rather than the exception path.
            If PerformanceCounterCategory.Exists(KEY_DMAC_MEMORY, hostName) Then
                Dim instances As String() = pc.GetInstanceNames()
                Dim memoryDic As New Dictionary(Of String, String)
                If Not instances.Length = 0 Then
                    ' Exit For stops after the first instance, so the counter list comes from that
                    ' one instance alone.
                    For j As Integer = 0 To instances.Length - 1
                        listForcounter.AddRange(pc.GetCounters(instances(j)))
                        Exit For
                    Next
                    For Each counter As PerformanceCounter In listForcounter
                        If Not memoryDic.ContainsKey(counter.CounterName) Then
                            memoryDic.Add(counter.CounterName, counter.CounterHelp.ToString)
                        End If
                    Next
                End If

                For Each kvp As KeyValuePair(Of String, String) In memoryDic
                    Dim sp As New StackPanel
                    sp.Orientation = System.Windows.Controls.Orientation.Horizontal
                    Dim chk As New CheckBox
                    Try
                        If lstCounterCategory.Count > 0 Then
                            ' Matching is by counter name only, so a saved counter with this name
                            ' in any category pre-checks the box.
                            Dim xx = (From ct In lstCounterCategory Where ct.CounterName = kvp.Key).ToList()
                            If xx.Count > 0 Then
                                chk.IsChecked = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    AddHandler chk.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler chk.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    chk.Margin = New Thickness(4)
                    chk.Content = kvp.Key
                    ' The second Tag field holds the VM name rather than the host name, so the
                    ' host is not recorded in this Tag.
                    chk.Tag = KEY_DMAC_MEMORY & "|" & vm & "|" & "VM Memory" & "|" & kvp.Value
                    sp.Children.Add(chk)

                    Dim nodeadd1 = New TreeViewItem()
                    nodeadd1.Header = sp
                    nodeadd1.Margin = New Thickness(4)
                    treeview.Items.Add(nodeadd1)
                Next kvp
            Else
                ' Placeholder row made of an icon and the text "No Counters Exist". It is used
                ' when the category is absent on the host.
                Dim sp As New StackPanel
                sp.Orientation = System.Windows.Controls.Orientation.Horizontal
                Dim lblNoCounters As New TextBlock()
                Dim imgRadio As New Image()
                imgRadio.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                imgRadio.Height = 15
                sp.Children.Add(imgRadio)
                lblNoCounters.Text = "No Counters Exist"
                sp.Children.Add(lblNoCounters)

                Dim nodeadd1 = New TreeViewItem
                nodeadd1.Header = sp
                ' The placeholder's Tag "NoCounters" is set on the tree item itself. Counter rows
                ' leave the item's Tag unset and put theirs on the checkbox, which tells the two
                ' kinds apart.
                nodeadd1.Tag = "NoCounters"
                nodeadd1.Margin = New Thickness(4)
                treeview.Items.Add(nodeadd1)
                ' Expanding the parent makes the placeholder message visible without the user
                ' having to open the node.
                treeview.IsExpanded = True
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Data Collector", "GetVMMemoryPerformanceCounters")
        End Try
    End Sub

    ''' <summary>
    ''' Same shape as the VM memory builder but for KEY_DMAC_PROCESSOR on clsName. It adds a
    ''' fallback for a category that reports no instances.
    ''' </summary>
    Private Sub GetVMProcessorPerformanceCounters(ByVal clsName As String, ByVal vmName As String, ByVal treeview As TreeViewItem)
        Try
            treeview.Items.Clear()
            Dim memoryDic As New Dictionary(Of String, String)
            Dim listForcounter As New ArrayList

            Dim pc As New PerformanceCounterCategory(KEY_DMAC_PROCESSOR, clsName)

            If PerformanceCounterCategory.Exists(KEY_DMAC_PROCESSOR, clsName) Then

                Dim instances As String() = pc.GetInstanceNames()
                If Not instances.Length = 0 Then
                    ' As in the memory builder, only the first instance's counters are read before
                    ' the loop exits.
                    For j As Integer = 0 To instances.Length - 1
                        listForcounter.AddRange(pc.GetCounters(instances(j)))
                        Exit For
                    Next
                    For Each counter As PerformanceCounter In listForcounter
                        If Not memoryDic.ContainsKey(counter.CounterName) Then
                            memoryDic.Add(counter.CounterName, counter.CounterHelp.ToString)
                        End If
                    Next
                Else
                    ' When no instance names are returned, the counters are read without an
                    ' instance. The list is then still filled rather than left empty.
                    listForcounter.AddRange(pc.GetCounters)
                    For Each counter As PerformanceCounter In listForcounter
                        If Not memoryDic.ContainsKey(counter.CounterName) Then
                            memoryDic.Add(counter.CounterName, counter.CounterHelp.ToString)
                        End If
                    Next
                End If
                For Each kvp As KeyValuePair(Of String, String) In memoryDic
                    Dim sp As New StackPanel
                    sp.Orientation = System.Windows.Controls.Orientation.Horizontal
                    Dim chk As New CheckBox
                    Try

                        If lstCounterCategory.Count > 0 Then
                            ' Pre-check matching again uses only the counter name, ignoring the
                            ' category.
                            Dim xx = (From ct In lstCounterCategory Where ct.CounterName = kvp.Key).ToList()
                            If xx.Count > 0 Then
                                chk.IsChecked = True
                            End If
                        End If

                    Catch ex As Exception
                    End Try
                    AddHandler chk.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler chk.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    chk.Margin = New Thickness(4)
                    chk.Content = kvp.Key
                    ' The Tag carries the VM name and the group label "VM Processor", and its last
                    ' field is the help text stored in memoryDic.
                    chk.Tag = KEY_DMAC_PROCESSOR & "|" & vmName & "|" & "VM Processor" & "|" & kvp.Value
                    sp.Children.Add(chk)

                    Dim nodeadd1 = New TreeViewItem()
                    nodeadd1.Header = sp
                    nodeadd1.Margin = New Thickness(4)
                    treeview.Items.Add(nodeadd1)
                Next kvp
            Else
                Dim sp As New StackPanel
                sp.Orientation = System.Windows.Controls.Orientation.Horizontal
                Dim lblNoCounters As New TextBlock()
                Dim imgRadio As New Image()
                imgRadio.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                imgRadio.Height = 15
                sp.Children.Add(imgRadio)
                lblNoCounters.Text = "No Counters Exist"
                sp.Children.Add(lblNoCounters)

                Dim nodeadd1 = New TreeViewItem
                nodeadd1.Header = sp
                nodeadd1.Tag = "NoCounters"
                nodeadd1.Margin = New Thickness(4)
                treeview.Items.Add(nodeadd1)
                treeview.IsExpanded = True
            End If
        Catch ex As Exception
            ' Logged under MODULE_NAME, whereas the other methods here pass the literal "Data
            ' Collector".
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMProcessorPerformanceCounters")
        End Try
    End Sub

#End Region
End Class
