' Builds the counter-selection subtrees of the live monitoring window: each method clears a given
' TreeViewItem and fills it with one CheckBox row per performance counter read from a host or from
' Hyper-V categories on that host. Host counters come from the Memory, Processor, Network
' Interface and LogicalDisk categories, while VM requests are routed by category label to
' per-resource builders. Every box is pre-checked when lstCounterCategory already holds a matching
' selection, and is wired to Counter_Checked and Counter_Unchecked. The box's Tag carries
' category, host, an attribute label and the counter help text joined by "|". Errors are written
' through WriteToLog instead of being raised to the caller.
Imports Pelvera.Management.Hyper_V.Common
Imports Hyper_V_Suite_Common
Imports DomainDataCollector
Imports Pelvera.Management.Hyper_V.PerfomanceMonitor
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

Partial Public Class LiveWindow
    Inherits Window

#Region "Variable Declaration"

#End Region


#Region "Monitor"

    ''' <summary>
    ''' Rebuilds the child node with one checkbox per counter of categoryName on strHostName; Type =
    ''' "Processor" sends another category name down the same _Total-instance path as "Processor". A
    ''' category that matches no branch leaves child empty.
    ''' </summary>
    Private Sub GetPerformanceCounterForHost(ByVal strHostName As String, ByVal categoryName As String, ByVal child As TreeViewItem, Optional ByVal Type As String = "")

        Try
            ' Clearing first makes repeated expansion replace the rows instead of stacking
            ' duplicates; if a later step throws, the node keeps only the rows added before the
            ' failure.
            child.Items.Clear()

            Dim lstCounters As New ArrayList

            'Memory
            If categoryName = "Memory" Then

                ' Memory is read as a whole category with no instance name, so each of its
                ' counters appears once.
                Dim memCate As New PerformanceCounterCategory("Memory", strHostName)
                lstCounters.AddRange(memCate.GetCounters())

                For Each counter As PerformanceCounter In lstCounters

                    Dim stackP As New StackPanel
                    stackP.Orientation = Orientation.Horizontal

                    Dim Counters As New CheckBox

                    Try

                        ' A counter counts as already selected when a stored entry matches host,
                        ' category, the "Host Memory" label and counter name; the label must equal
                        ' the one written into the Tag below.
                        Dim exists As Object = (From a In lstCounterCategory Where a.HostName = strHostName _
                                                                    And a.CounterCategory = categoryName _
                                                                    And a.Attributes = "Host Memory" _
                                                                    And a.CounterName = counter.CounterName).ToList

                        If exists.count > 0 Then
                            Counters.IsChecked = True
                        End If

                    Catch ex As Exception
                        ' A failed lookup only loses the pre-check; the checkbox is still built
                        ' and added below.
                        WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetPerformanceCOunterForHost-Checked")
                    End Try

                    ' The handlers are attached after IsChecked is set, so pre-checking a stored
                    ' selection does not raise Counter_Checked and re-add it.
                    AddHandler Counters.Checked, AddressOf Me.Counter_Checked
                    AddHandler Counters.Unchecked, AddressOf Me.Counter_Unchecked

                    Counters.Content = counter.CounterName
                    ' For example, a "Pages/sec" counter on HOST01 gets the Tag
                    ' "Memory|HOST01|Host Memory|" followed by its help text; the display name
                    ' itself is carried in Content, not in the Tag.
                    Counters.Tag = "Memory" & "|" & strHostName & "|Host Memory|" & counter.CounterHelp.ToString()
                    Counters.Margin = New Thickness(4)
                    stackP.Children.Add(Counters)

                    ' The checkbox is wrapped in a horizontal StackPanel used as the header of a
                    ' new leaf under child.
                    Dim real As New TreeViewItem
                    real.Header = stackP
                    real.Margin = New Thickness(4)
                    child.Items.Add(real)

                Next

                'Processor & Hyper_V
            ElseIf categoryName = "Processor" Or Type = "Processor" Then

                ' Unlike the Memory branch, this one uses the caller's categoryName, so the Type
                ' override can point it at any multi-instance category.
                Dim ProcessorCateg As New PerformanceCounterCategory(categoryName, strHostName)

                Dim linelength As String() = ProcessorCateg.GetInstanceNames()

                If linelength.Length <> 0 Then
                    For intCount = 0 To linelength.Length - 1

                        ' Only the exact, case-sensitive instance "_Total" contributes counters; a
                        ' category without it yields no rows and child stays empty.
                        If String.Equals(linelength(intCount), "_Total") Then
                            lstCounters.AddRange(ProcessorCateg.GetCounters(linelength(intCount)))
                        End If

                    Next

                End If

                For Each counter As PerformanceCounter In lstCounters

                    Dim stackP As New StackPanel
                    stackP.Orientation = Orientation.Horizontal

                    Dim Counters As New CheckBox

                    ' This lookup has no local Try, so an exception here goes to the outer handler
                    ' and stops building the remaining rows.
                    If lstCounterCategory.Count > 0 Then

                        Dim exists As Object = (From a In lstCounterCategory Where a.HostName = strHostName _
                                                                   And a.CounterCategory = categoryName _
                                                                   And a.Attributes = "Host Processor" _
                                                                   And a.CounterName = counter.CounterName).ToList

                        If exists.Count > 0 Then
                            Counters.IsChecked = True
                        End If

                    End If

                    AddHandler Counters.Checked, AddressOf Me.Counter_Checked
                    AddHandler Counters.Unchecked, AddressOf Me.Counter_Unchecked

                    Counters.Margin = New Thickness(4)
                    Counters.Content = counter.CounterName
                    ' The Tag starts with categoryName rather than a fixed string, so with the
                    ' Type override it records the real category that was read.
                    Counters.Tag = categoryName & "|" & strHostName & "|Host Processor|" & counter.CounterHelp.ToString()
                    stackP.Children.Add(Counters)

                    Dim real As New TreeViewItem
                    real.Header = stackP
                    real.Margin = New Thickness(4)
                    child.Items.Add(real)

                Next

                'Network
            ElseIf categoryName = "Network Interface" Then

                Dim networkCounters As New ArrayList
                ' Network counters are gathered for every adapter instance, then collapsed by name
                ' so the user picks a counter once per host rather than per adapter.
                Dim networkCategory As New PerformanceCounterCategory("Network Interface", strHostName)

                Dim linelength As String() = networkCategory.GetInstanceNames()

                Dim NetworkObjectused As New Dictionary(Of String, String)

                If linelength.Length <> 0 Then

                    For intCount = 0 To linelength.Length - 1

                        ' With, say, three adapters each exposing the same counter set, this
                        ' collects three copies of every counter.
                        networkCounters.AddRange(networkCategory.GetCounters(linelength(intCount)))

                    Next

                    For Each counter As System.Diagnostics.PerformanceCounter In networkCounters
                        ' Only the first help text seen for a name is kept; a second "Bytes
                        ' Total/sec" from another adapter is skipped by ContainsKey.
                        If NetworkObjectused.ContainsKey(counter.CounterName) = False Then
                            NetworkObjectused.Add(counter.CounterName, counter.CounterHelp.ToString())
                        End If
                    Next

                End If

                ' Rows follow the dictionary's enumeration of the deduplicated names; when the
                ' category has no instances, the dictionary is empty and no rows are added.
                For Each kvp As KeyValuePair(Of String, String) In NetworkObjectused

                    Dim StackP As New StackPanel
                    StackP.Orientation = Orientation.Horizontal

                    Dim Counters As New CheckBox

                    Try
                        Dim exists As Object = (From a In lstCounterCategory Where a.HostName = strHostName _
                                                                  And a.CounterCategory = categoryName _
                                                                  And a.Attributes = "Host Network" _
                                                                  And a.CounterName = kvp.Key).ToList

                        If exists.count > 0 Then
                            Counters.IsChecked = True
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetPerformanceCOunterForHost-Checked")
                    End Try

                    AddHandler Counters.Checked, AddressOf Me.Counter_Checked
                    AddHandler Counters.Unchecked, AddressOf Me.Counter_Unchecked

                    Counters.Margin = New Thickness(4)
                    Counters.Content = kvp.Key
                    ' The Tag's last field is the help text kept for that name during
                    ' deduplication.
                    Counters.Tag = "Network Interface" & "|" & strHostName & "|Host Network|" & kvp.Value.ToString()
                    StackP.Children.Add(Counters)

                    Dim Real As New TreeViewItem
                    Real.Header = StackP
                    Real.Margin = New Thickness(4)
                    child.Items.Add(Real)

                Next

                'Storage
            ElseIf categoryName = "LogicalDisk" Then

                Dim diskCounters As New ArrayList
                Dim storagePerformanceCounter As New Dictionary(Of String, String)

                ' Logical disks are handled like network adapters: counters from every drive
                ' instance are merged by counter name.
                Dim diskCategory = New PerformanceCounterCategory("LogicalDisk", strHostName)

                Dim linelength As String() = diskCategory.GetInstanceNames()

                If linelength.Length <> 0 Then

                    For intCount = 0 To linelength.Length - 1
                        diskCounters.AddRange(diskCategory.GetCounters(linelength(intCount)))
                    Next

                    For Each counter As PerformanceCounter In diskCounters
                        If storagePerformanceCounter.ContainsKey(counter.CounterName) = False Then
                            ' The help text stored is that of the first instance that reported the
                            ' name.
                            storagePerformanceCounter.Add(counter.CounterName, counter.CounterHelp.ToString())
                        End If

                    Next
                End If

                For Each kvp As KeyValuePair(Of String, String) In storagePerformanceCounter

                    Dim StackP As New StackPanel
                    StackP.Orientation = Orientation.Horizontal

                    Dim Counters As New CheckBox

                    Try
                        Dim exists As Object = (From a In lstCounterCategory Where a.HostName = strHostName _
                                                                  And a.CounterCategory = categoryName _
                                                                  And a.Attributes = "Host Storage" _
                                                                  And a.CounterName = kvp.Key).ToList

                        If exists.count > 0 Then
                            Counters.IsChecked = True
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetPerformanceCOunterForHost-Checked")
                    End Try


                    AddHandler Counters.Checked, AddressOf Me.Counter_Checked
                    AddHandler Counters.Unchecked, AddressOf Me.Counter_Unchecked

                    Counters.Margin = New Thickness(4)
                    Counters.Content = kvp.Key
                    ' Host Storage is the label the pre-check query above matches against, so both
                    ' must change together.
                    Counters.Tag = "LogicalDisk" & "|" & strHostName & "|Host Storage|" & kvp.Value.ToString()
                    StackP.Children.Add(Counters)

                    Dim Real As New TreeViewItem
                    Real.Header = StackP
                    Real.Margin = New Thickness(4)
                    child.Items.Add(Real)

                Next

            End If
        Catch ex As Exception
            ' Catches errors such as an unreachable host or an absent category, which the
            ' PerformanceCounterCategory calls above can raise.
            WriteToLog(Err.Number, ex.Message, "Data Collector", "GetPerformanceCounterForHost")
        End Try

    End Sub

    ''' <summary>
    ''' Routes a VM request by label; Memory and Processor go to the builders below. A label outside
    ''' the four listed does nothing, not even clearing child.
    ''' </summary>
    Private Sub GetPerformanceCounterForVM(ByVal strHostName As String, ByVal strVMName As String, ByVal strCategoryName As String, ByVal child As TreeViewItem)
        Try

            If strCategoryName = "Memory" Then
                GetVMMemoryPerformanceCOunters(strHostName, strVMName, child)
            ElseIf strCategoryName = "Processor" Then
                GetVMProcessorPerformanceCOunters(strHostName, strVMName, child)
            ElseIf strCategoryName = "Network" Then
                GetVMNetworkPerformanceCOunters(strHostName, strVMName, child)
            ElseIf strCategoryName = "Storage" Then
                GetVMStoragePerformanceCOunters(strHostName, strVMName, child)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "GetPerformanceCounterForVM")
        End Try

    End Sub

    ''' <summary>
    ''' Lists the counter names of the Hyper-V Dynamic Memory Balancer category on the host as
    ''' checkboxes for strVMName; the names are not filtered by the VM, which only takes part in the
    ''' pre-check match.
    ''' </summary>
    Private Sub GetVMMemoryPerformanceCOunters(ByVal strHostName As String, ByVal strVMName As String, ByVal child As TreeViewItem)

        Dim strCategoryName As String
        strCategoryName = "Hyper-V Dynamic Memory Balancer"


        Dim valueExist As Boolean

        Dim MemoryCategory As PerformanceCounterCategory
        Dim Counters As CheckBox
        Dim StackP As StackPanel
        Dim instanceNames As String()
        Dim MemoryPerformanceCounter As New Dictionary(Of String, String)
        Dim instanceList As New List(Of String)
        Dim Real As TreeViewItem
        Dim lstcounters As New ArrayList

        Try

            ' Cleared before the existence check, so a host without this category ends with an
            ' empty node and no placeholder row.
            child.Items.Clear()

            lstcounters = New ArrayList

            ' The local machine is matched case-insensitively and read through the local
            ' overloads; any other name goes through the remote-machine overloads.
            If String.Equals(strHostName, Environment.MachineName, StringComparison.InvariantCultureIgnoreCase) Then
                MemoryCategory = New PerformanceCounterCategory(strCategoryName)
                valueExist = PerformanceCounterCategory.Exists(strCategoryName)
            Else
                MemoryCategory = New PerformanceCounterCategory(strCategoryName, strHostName)
                valueExist = PerformanceCounterCategory.Exists(strCategoryName, strHostName)
            End If

            If valueExist Then
                instanceNames = MemoryCategory.GetInstanceNames()

                If instanceNames.Length <> 0 Then
                    Dim inst As Integer

                    ' Exit For ends the loop after the first instance, so counter names come only
                    ' from instanceNames(0); that is enough when every instance shares the same
                    ' counter set.
                    For inst = 0 To instanceNames.Length - 1
                        lstcounters.AddRange(MemoryCategory.GetCounters(instanceNames(inst)))
                        Exit For
                    Next

                    For Each counter As PerformanceCounter In lstcounters
                        If MemoryPerformanceCounter.ContainsKey(counter.CounterName) = False Then
                            MemoryPerformanceCounter.Add(counter.CounterName, counter.CounterHelp.ToString())
                        End If
                    Next
                Else
                    ' With no instances, counters are read from the category as a whole.
                    lstcounters.AddRange(MemoryCategory.GetCounters())
                    For Each counter As PerformanceCounter In lstcounters
                        If MemoryPerformanceCounter.ContainsKey(counter.CounterName) = False Then
                            MemoryPerformanceCounter.Add(counter.CounterName, counter.CounterHelp.ToString())
                        End If
                    Next
                End If
                ' An empty dictionary falls to the placeholder row, so the user sees a message
                ' instead of a blank node.
                If MemoryPerformanceCounter.Count > 0 Then
                    For Each kvp As KeyValuePair(Of String, String) In MemoryPerformanceCounter

                        StackP = New StackPanel
                        StackP.Orientation = Orientation.Horizontal

                        Dim exists As Object

                        Counters = New CheckBox

                        Try


                            If lstCounterCategory.Count > 0 Then
                                ' Unlike the host lookups, this match also requires the stored
                                ' VMName, so the same counter can be checked for one VM and
                                ' unchecked for another.
                                exists = (From a In lstCounterCategory Where a.HostName = strHostName _
                                                                             And a.VMName = strVMName _
                                                                             And a.CounterCategory = strCategoryName _
                                                                             And a.Attributes = "VM Memory" _
                                                                             And a.CounterName = kvp.Key).ToList

                                If exists.count > 0 Then

                                    Counters.IsChecked = True

                                End If
                            End If
                        Catch ex As Exception
                            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMMemoryPerformanceCOunter-Checked")
                        End Try
                        AddHandler Counters.Checked, AddressOf Me.Counter_Checked
                        AddHandler Counters.Unchecked, AddressOf Me.Counter_Unchecked

                        Counters.Margin = New Thickness(4)
                        Counters.Content = kvp.Key
                        ' The Tag holds category, host, label and help text but no VM name.
                        Counters.Tag = strCategoryName & "|" & strHostName & "|VM Memory|" & kvp.Value
                        StackP.Children.Add(Counters)

                        Real = New TreeViewItem
                        Real.Header = StackP

                        Real.Margin = New Thickness(4)
                        child.Items.Add(Real)

                    Next

                Else

                    ' The placeholder uses the nodomain image with a short text line and has no
                    ' checkbox, so it cannot raise the counter handlers.
                    StackP = New StackPanel
                    StackP.Orientation = Orientation.Horizontal
                    Dim TB As New TextBlock
                    Dim Img As New Image
                    Img.Source = New BitmapImage(New System.Uri("/Images/nodomain.png", UriKind.Relative))
                    Img.Height = 15
                    StackP.Children.Add(Img)
                    TB.Text = "No Counters Exist"
                    StackP.Children.Add(TB)

                    Real = New TreeViewItem
                    Real.Header = StackP
                    ' The "NoCounters" Tag marks this row as a placeholder rather than a counter
                    ' row.
                    Real.Tag = "NoCounters"

                    Real.Margin = New Thickness(4)
                    child.Items.Add(Real)
                    ' Expanding the parent makes the empty result visible right away.
                    child.IsExpanded = True
                End If
            End If

        Catch ex As Exception

            WriteToLog(Err.Number, ex.Message, "Data Collector", "GetVMMemoryPerformanceCounters")

        End Try

    End Sub

    ''' <summary>
    ''' Same flow as the memory builder, applied to the Hyper-V Hypervisor Virtual Processor
    ''' category with the "VM Processor" label.
    ''' </summary>
    Private Sub GetVMProcessorPerformanceCOunters(ByVal strHostName As String, ByVal strVMName As String, ByVal child As TreeViewItem)

        Dim strCategoryName As String
        strCategoryName = "Hyper-V Hypervisor Virtual Processor"


        Dim valueExist As Boolean

        Dim MemoryCategory As PerformanceCounterCategory
        Dim Counters As CheckBox
        Dim StackP As StackPanel
        Dim instanceNames As String()
        Dim MemoryPerformanceCounter As New Dictionary(Of String, String)
        Dim instanceList As New List(Of String)
        Dim Real As TreeViewItem
        Dim lstcounters As ArrayList

        Try

            child.Items.Clear()

            lstcounters = New ArrayList
            If String.Equals(strHostName, Environment.MachineName, StringComparison.InvariantCultureIgnoreCase) Then
                MemoryCategory = New PerformanceCounterCategory(strCategoryName)
                valueExist = PerformanceCounterCategory.Exists(strCategoryName)
            Else
                MemoryCategory = New PerformanceCounterCategory(strCategoryName, strHostName)
                valueExist = PerformanceCounterCategory.Exists(strCategoryName, strHostName)
            End If

            If valueExist Then
                ' The dictionary is recreated here, so it is always empty when enumeration starts.
                MemoryPerformanceCounter = New Dictionary(Of String, String)
                ' This inner Try lets a failure while listing instances or counters fall through
                ' with a partial or empty dictionary, which then shows either the rows gathered so
                ' far or the placeholder instead of aborting.
                Try
                    instanceNames = MemoryCategory.GetInstanceNames()

                    If instanceNames.Length <> 0 Then
                        Dim inst As Integer

                        ' As in the memory builder, only the first instance's counters are read
                        ' because of the Exit For.
                        For inst = 0 To instanceNames.Length - 1
                            lstcounters.AddRange(MemoryCategory.GetCounters(instanceNames(inst)))
                            Exit For
                        Next
                        For Each counter As PerformanceCounter In lstcounters
                            If MemoryPerformanceCounter.ContainsKey(counter.CounterName) = False Then
                                MemoryPerformanceCounter.Add(counter.CounterName, counter.CounterHelp.ToString())
                            End If
                        Next

                    Else
                        lstcounters.AddRange(MemoryCategory.GetCounters())
                        For Each counter As PerformanceCounter In lstcounters
                            If MemoryPerformanceCounter.ContainsKey(counter.CounterName) = False Then
                                MemoryPerformanceCounter.Add(counter.CounterName, counter.CounterHelp.ToString())
                            End If
                        Next

                    End If

                Catch ex As Exception
                    WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMProcessorPerformanceCounters")
                End Try

                If MemoryPerformanceCounter.Count > 0 Then

                    For Each kvp As KeyValuePair(Of String, String) In MemoryPerformanceCounter

                        StackP = New StackPanel
                        StackP.Orientation = Orientation.Horizontal

                        Dim exists As Object

                        Counters = New CheckBox

                        Try
                            ' The query runs only when selections exist; otherwise every box
                            ' starts unchecked.
                            If lstCounterCategory.Count > 0 Then
                                exists = (From a In lstCounterCategory Where a.HostName = strHostName _
                                                                             And a.VMName = strVMName _
                                                                             And a.CounterCategory = strCategoryName _
                                                                             And a.Attributes = "VM Processor" _
                                                                             And a.CounterName = kvp.Key).ToList

                                If exists.Count > 0 Then

                                    Counters.IsChecked = True

                                End If
                            End If
                        Catch ex As Exception
                            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMProcessorPerformanceCOunters-Checked")
                        End Try
                        AddHandler Counters.Checked, AddressOf Me.Counter_Checked
                        AddHandler Counters.Unchecked, AddressOf Me.Counter_Unchecked

                        Counters.Margin = New Thickness(4)
                        Counters.Content = kvp.Key
                        ' Changing the "VM Processor" label here also requires changing the
                        ' pre-check query above, or stored selections stop being recognized.
                        Counters.Tag = strCategoryName & "|" & strHostName & "|VM Processor|" & kvp.Value
                        StackP.Children.Add(Counters)

                        Real = New TreeViewItem
                        Real.Header = StackP

                        Real.Margin = New Thickness(4)
                        child.Items.Add(Real)

                    Next

                Else

                    StackP = New StackPanel
                    StackP.Orientation = Orientation.Horizontal
                    Dim TB As New TextBlock
                    Dim Img As New Image
                    Img.Source = New BitmapImage(New System.Uri("/Images/nodomain.png", UriKind.Relative))
                    Img.Height = 15
                    StackP.Children.Add(Img)
                    TB.Text = "No Counters Exist"
                    StackP.Children.Add(TB)

                    Real = New TreeViewItem
                    Real.Header = StackP
                    Real.Tag = "NoCounters"

                    Real.Margin = New Thickness(4)
                    child.Items.Add(Real)
                    ' Expands the parent so the "No Counters Exist" row is shown without a click.
                    child.IsExpanded = True

                End If

            End If

        Catch ex As Exception

            ' Errors outside the inner handlers, such as the category constructors or the
            ' existence check, end here, leaving child cleared.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMProcessorPerformanceCounters")

        End Try

    End Sub

#End Region

End Class
