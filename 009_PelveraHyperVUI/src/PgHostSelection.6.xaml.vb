' Builds the checkbox rows that let a user pick performance counters for one VM or one host under
' a tree node. Each method takes a counter category and holds a fixed table of counter names. The
' table values are descriptions, except in the partition branch, where they are each counter's
' real category. For every counter the method adds a TreeViewItem whose header is a horizontal
' StackPanel holding one CheckBox. A box starts ticked when the page-level lstCounterCategory
' collection already has an entry with the same category and counter name. Every box is wired to
' chkAutoAdded_OnChecked and chkAutoAdded_OnUnchecked and carries the Tag string
' "category|target|group|description".
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls
Imports Hyper_V_Suite_Common
Imports Pelvera.Hyper_V.PerformanceDatacollector
Imports Pelvera.Hyper_V.Reporter
Imports Pelvera.Hyper_V.WMIClasses
Imports Pelvera.Hyper_V.WMIFunctions

Partial Public Class PgHostSelection
    Inherits Page

    ''' <summary>
    ''' Appends one checkbox row per known counter of strCounterCategory to o, for the VM named
    ''' strVM. Four category strings are recognised; any other value adds nothing and raises
    ''' nothing. Rows are added to whatever o already holds, so calling this twice for the same node
    ''' gives duplicate rows.
    ''' </summary>
    Private Sub GetFavouritePerformanceCounterForVM(ByVal strVM As String, ByVal o As TreeViewItem, ByVal strCounterCategory As String)
        Dim lstPerfCounterStaticInstances As New ArrayList
        Try
            ' VM memory counters come from two categories, so this branch keys the table by
            ' counter name and stores each counter's real category as the value instead of a
            ' description.
            If strCounterCategory = "Hyper-V Hypervisor Partition" Then
                Dim dictPerfCounter As New Dictionary(Of String, String)
                dictPerfCounter.Add("Deposited Pages", "Hyper-V Hypervisor Partition")
                dictPerfCounter.Add("Physical Memory", "Hyper-V Dynamic Memory VM")
                dictPerfCounter.Add("Guest Visible Physical Memory", "Hyper-V Dynamic Memory VM")
                dictPerfCounter.Add("Current Pressure", "Hyper-V Dynamic Memory VM")
                dictPerfCounter.Add("Average Pressure", "Hyper-V Dynamic Memory VM")
                ' Each value is fetched with TryGetValue. Every key comes from the dictionary
                ' itself, so strCounter is always found and never left empty.
                For Each perfCounterKey As String In dictPerfCounter.Keys
                    Dim strCounter As String = ""
                    Dim strCounterDescription As String = ""
                    dictPerfCounter.TryGetValue(perfCounterKey, strCounter)
                    ' The dictionary value holds the category here, so the descriptions live in
                    ' this chain instead. A key added above without a matching branch here gets an
                    ' empty description in its Tag.
                    If perfCounterKey = "Deposited Pages" Then
                        strCounterDescription = "The number of pages deposited into the partition."
                    ElseIf perfCounterKey = "Physical Memory" Then
                        strCounterDescription = "This counter represents the current amount of memory in the VM."
                    ElseIf perfCounterKey = "Guest Visible Physical Memory" Then
                        strCounterDescription = "This counter represents the amount of memory visible in the VM."
                    ElseIf perfCounterKey = "Current Pressure" Then
                        strCounterDescription = "This counter represents the current pressure in the VM"
                    ElseIf perfCounterKey = "Average Pressure" Then
                        strCounterDescription = "This counter represents the average pressure in the VM."
                    End If
                    Dim sp As New StackPanel
                    sp.Orientation = Orientation.Horizontal
                    Dim cb As New CheckBox
                    Try
                        ' Pre-ticks the box when a saved selection exists. The match uses
                        ' strCounter, the counter's real category, not strCounterCategory, so
                        ' "Physical Memory" is looked up under "Hyper-V Dynamic Memory VM". Only
                        ' the category and the counter name take part; strVM does not, so a saved
                        ' entry with the same category and name ticks the box whatever its VM.
                        Dim lstCounter As Object = (From counterobjects In lstCounterCategory Where counterobjects.CounterCategory = strCounter AndAlso counterobjects.counterName = perfCounterKey).ToList
                        ' If the query throws, the empty Catch swallows the error and the box
                        ' stays unticked; the row is still added below.
                        If lstCounter.count > 0 Then
                            cb.IsChecked = True
                        End If
                    Catch ex As Exception

                    End Try
                    ' Handlers are attached only after IsChecked is set, so pre-ticking a saved
                    ' counter does not call chkAutoAdded_OnChecked. Moving these lines above the
                    ' query would fire the handler for every saved counter while the tree is
                    ' built.
                    AddHandler cb.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler cb.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    cb.Content = perfCounterKey
                    ' The Tag layout is category|VM|group|description. For example, strVM "VM1"
                    ' and key "Current Pressure" give "Hyper-V Dynamic Memory VM|VM1|VM
                    ' Memory|This counter represents the current pressure in the VM". The group is
                    ' "VM Memory" for all five keys, while "Deposited Pages" keeps the partition
                    ' category. The fields are separated only by "|", so a part containing that
                    ' character would make the string ambiguous.
                    cb.Tag = strCounter + "|" + strVM + "|VM Memory|" + strCounterDescription
                    cb.Margin = New Thickness(4)
                    sp.Children.Add(cb)
                    Dim tvi As New TreeViewItem()
                    tvi.Header = sp
                    tvi.Margin = New Thickness(4)
                    ' The row is added straight to o, so it appears under the node the caller
                    ' passed in.
                    o.Items.Add(tvi)
                Next
            ElseIf strCounterCategory = "Hyper-V Hypervisor Virtual Processor" Then
                ' From here on, each table maps counter name to description. The category field of
                ' the Tag is the requested category itself.
                Dim dictPerfCounter As New Dictionary(Of String, String)
                dictPerfCounter.Add("% Guest Run Time", "The percentage of time spent by the virtual processor in guest code.")
                dictPerfCounter.Add("% Hypervisor Run Time", "The percentage of time spent by the virtual processor in hypervisor code.")
                dictPerfCounter.Add("% Total Run Time", "The percentage of time spent by the virtual processor in guest and hypervisor code.")
                For Each perfCounter As KeyValuePair(Of String, String) In dictPerfCounter
                    Dim sp As New StackPanel
                    sp.Orientation = Orientation.Horizontal
                    Dim cb As New CheckBox
                    Try
                        ' Matching on the category as well as the name keeps this branch apart
                        ' from the host "Hyper-V Hypervisor Logical Processor" table, which uses
                        ' the same three counter names.
                        Dim lstCounter As Object = (From counterobjects In lstCounterCategory Where counterobjects.CounterCategory = strCounterCategory AndAlso counterobjects.counterName = perfCounter.Key).ToList
                        If lstCounter.count > 0 Then
                            cb.IsChecked = True
                        End If
                    Catch ex As Exception

                    End Try
                    AddHandler cb.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler cb.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    cb.Margin = New Thickness(4)
                    cb.Content = perfCounter.Key
                    ' With strVM "VM1", "% Guest Run Time" gets the Tag "Hyper-V Hypervisor
                    ' Virtual Processor|VM1|VM Processor|The percentage of time spent by the
                    ' virtual processor in guest code."
                    cb.Tag = "Hyper-V Hypervisor Virtual Processor|" + strVM + "|VM Processor|" + perfCounter.Value
                    sp.Children.Add(cb)
                    Dim tvi As New TreeViewItem()
                    tvi.Header = sp
                    tvi.Margin = New Thickness(4)
                    o.Items.Add(tvi)
                Next

            ElseIf strCounterCategory = "Hyper-V Virtual Network Adapter" Then
                ' The description text of each entry goes unchanged into the fourth field of the
                ' Tag.
                Dim dictPerfCounter As New Dictionary(Of String, String)
                dictPerfCounter.Add("Bytes Sent/sec", "This counter represents the total number of bytes recevied by the network adapter.")
                dictPerfCounter.Add("Bytes/sec", "This counter represents the total number of bytes that have traversed the network adapter.")
                dictPerfCounter.Add("Bytes Received/sec", "This counter represents the total number of bytes per second traversing the network adapter.")
                For Each perfCounter As KeyValuePair(Of String, String) In dictPerfCounter
                    Dim sp As New StackPanel
                    sp.Orientation = Orientation.Horizontal
                    Dim cb As New CheckBox
                    Try
                        Dim lstCounter As Object = (From counterobjects In lstCounterCategory Where counterobjects.CounterCategory = strCounterCategory AndAlso counterobjects.counterName = perfCounter.Key).ToList
                        If lstCounter.count > 0 Then
                            cb.IsChecked = True
                        End If
                    Catch ex As Exception

                    End Try
                    AddHandler cb.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler cb.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    cb.Margin = New Thickness(4)
                    cb.Content = perfCounter.Key
                    ' The category is written as a literal that equals strCounterCategory in this
                    ' branch, so the lookup and the Tag agree.
                    cb.Tag = "Hyper-V Virtual Network Adapter|" + strVM + "|VM Network|" + perfCounter.Value
                    sp.Children.Add(cb)
                    Dim tvi As New TreeViewItem()
                    tvi.Header = sp
                    tvi.Margin = New Thickness(4)
                    o.Items.Add(tvi)
                Next
            ElseIf strCounterCategory = "Hyper-V Virtual Storage Device" Then
                ' Only two storage counters are offered per VM.
                Dim dictPerfCounter As New Dictionary(Of String, String)
                dictPerfCounter.Add("Read Bytes/Sec", "This counter represents the total number of bytes that have been read per second on this virtual device.")
                dictPerfCounter.Add("Write Bytes/Sec", "This counter represents the total number of bytes that have been written per second on this virtual device.")
                For Each perfCounter As KeyValuePair(Of String, String) In dictPerfCounter
                    Dim sp As New StackPanel
                    sp.Orientation = Orientation.Horizontal
                    Dim cb As New CheckBox
                    Try
                        Dim lstCounter As Object = (From counterobjects In lstCounterCategory Where counterobjects.CounterCategory = strCounterCategory AndAlso counterobjects.counterName = perfCounter.Key).ToList
                        If lstCounter.count > 0 Then
                            cb.IsChecked = True
                        End If
                    Catch ex As Exception

                    End Try
                    AddHandler cb.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler cb.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    cb.Margin = New Thickness(4)
                    cb.Content = perfCounter.Key
                    ' For "VM1" and "Read Bytes/Sec" this gives "Hyper-V Virtual Storage
                    ' Device|VM1|VM Storage|This counter represents the total number of bytes that
                    ' have been read per second on this virtual device."
                    cb.Tag = "Hyper-V Virtual Storage Device|" + strVM + "|VM Storage|" + perfCounter.Value
                    sp.Children.Add(cb)
                    Dim tvi As New TreeViewItem()
                    tvi.Header = sp
                    tvi.Margin = New Thickness(4)
                    o.Items.Add(tvi)
                Next
            End If
        Catch ex As Exception
            ' Catches failures while building rows outside the inner lookup Try. Rows added before
            ' the failure stay under o. The Err number and the message go to the log under this
            ' method's name.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCounterForVM")
        End Try
    End Sub

    ''' <summary>
    ''' The host counterpart of GetFavouritePerformanceCounterForVM, with the same row layout,
    ''' handlers and Tag format. It puts strHost in the second Tag field and a "Host ..." group in
    ''' the third. It recognises "Memory", "Hyper-V Hypervisor Logical Processor", "Network
    ''' Interface" and "LogicalDisk"; any other category adds nothing.
    ''' </summary>
    Private Sub GetFavouritePerformanceCounterForHost(ByVal strHost As String, ByVal o As TreeViewItem, ByVal strCounterCategory As String)
        Dim lstPerfCounterStaticInstances As New ArrayList
        Try
            If strCounterCategory = "Memory" Then
                Dim dictPerfCounter As New Dictionary(Of String, String)

                ' These multi-sentence descriptions are carried whole in the last Tag field. VB
                ' strings have no escapes, so "Memory\\Committed Bytes" keeps both backslashes.
                dictPerfCounter.Add("Available MBytes", "Available MBytes is the amount of physical memory, in Megabytes, immediately available for allocation to a process or for system use. It is equal to the sum of memory assigned to the standby (cached), free and zero page lists. For a full explanation of the memory manager, refer to MSDN and/or the System Performance and Troubleshooting Guide chapter in the Windows Server 2003 Resource Kit.")
                dictPerfCounter.Add("% Committed Bytes In Use", "% Committed Bytes In Use is the ratio of Memory\\Committed Bytes to the Memory\\Commit Limit. Committed memory is the physical memory in use for which space has been reserved in the paging file should it need to be written to disk. The commit limit is determined by the size of the paging file.  If the paging file is enlarged, the commit limit increases, and the ratio is reduced). This counter displays the current percentage value only; it is not an average.")
                dictPerfCounter.Add("Free System Page Table Entries", "Free System Page Table Entries is the number of page table entries not currently in used by the system.  This counter displays the last observed value only; it is not an average.")
                dictPerfCounter.Add("Pool NonPaged Bytes", "Pool Nonpaged Bytes is the size, in bytes, of the nonpaged pool, an area of system memory (physical memory used by the operating system) for objects that cannot be written to disk, but must remain in physical memory as long as they are allocated.  Memory\\Pool Nonpaged Bytes is calculated differently than Process\\Pool Nonpaged Bytes, so it might not equal Process\\Pool Nonpaged Bytes\\_Total.  This counter displays the last observed value only; it is not an average.")
                dictPerfCounter.Add("Pool Paged Bytes", "Pool Paged Bytes is the size, in bytes, of the paged pool, an area of system memory (physical memory used by the operating system) for objects that can be written to disk when they are not being used.  Memory\\Pool Paged Bytes is calculated differently than Process\\Pool Paged Bytes, so it might not equal Process\\Pool Paged Bytes\\_Total. This counter displays the last observed value only; it is not an average.")
                dictPerfCounter.Add("Pages/sec", "Pages/sec is the rate at which pages are read from or written to disk to resolve hard page faults. This counter is a primary indicator of the kinds of faults that cause system-wide delays.  It is the sum of Memory\\Pages Input/sec and Memory\\Pages Output/sec.  It is counted in numbers of pages, so it can be compared to other counts of pages, such as Memory\\Page Faults/sec, without conversion. It includes pages retrieved to satisfy faults in the file system cache (usually requested by applications) non-cached mapped memory files.")
                For Each perfCounter As KeyValuePair(Of String, String) In dictPerfCounter
                    Dim sp As New StackPanel
                    sp.Orientation = Orientation.Horizontal
                    Dim cb As New CheckBox
                    Try
                        ' The lookup works as on the VM side: only the category and counter name
                        ' are compared, and strHost does not take part.
                        Dim lstCounter As Object = (From counterobjects In lstCounterCategory Where counterobjects.CounterCategory = strCounterCategory AndAlso counterobjects.counterName = perfCounter.Key).ToList
                        If lstCounter.count > 0 Then
                            cb.IsChecked = True
                        End If
                    Catch ex As Exception

                    End Try
                    ' As in the VM method, handlers are attached after the initial tick, so
                    ' building the tree makes no calls into chkAutoAdded_OnChecked.
                    AddHandler cb.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler cb.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    cb.Content = perfCounter.Key
                    ' For example, strHost "HOST1" and "Available MBytes" give "Memory|HOST1|Host
                    ' Memory|Available MBytes is the amount of physical memory…", with the full
                    ' description appended.
                    cb.Tag = "Memory|" + strHost + "|Host Memory|" + perfCounter.Value
                    cb.Margin = New Thickness(4)
                    sp.Children.Add(cb)
                    Dim tvi As New TreeViewItem()
                    tvi.Header = sp
                    tvi.Margin = New Thickness(4)
                    o.Items.Add(tvi)
                Next
            ElseIf strCounterCategory = "Hyper-V Hypervisor Logical Processor" Then
                Dim dictPerfCounter As New Dictionary(Of String, String)
                dictPerfCounter.Add("% Guest Run Time", "The percentage of time spent by the processor in guest code.")
                dictPerfCounter.Add("% Hypervisor Run Time", "The percentage of time spent by the processor in hypervisor code.")
                dictPerfCounter.Add("% Total Run Time", "The percentage of time spent by the processor in guest and hypervisor code.")
                dictPerfCounter.Add("% Idle Time", "The percentage of time spent by the processor in an idle state.")
                For Each perfCounter As KeyValuePair(Of String, String) In dictPerfCounter
                    Dim sp As New StackPanel
                    sp.Orientation = Orientation.Horizontal
                    Dim cb As New CheckBox
                    Try
                        ' "% Idle Time" appears both here and in the LogicalDisk table. The
                        ' category part of the match keeps a saved disk counter from ticking this
                        ' box, and the reverse.
                        Dim lstCounter As Object = (From counterobjects In lstCounterCategory Where counterobjects.CounterCategory = strCounterCategory AndAlso counterobjects.counterName = perfCounter.Key).ToList
                        If lstCounter.count > 0 Then
                            cb.IsChecked = True
                        End If
                    Catch ex As Exception

                    End Try
                    AddHandler cb.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler cb.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    cb.Margin = New Thickness(4)
                    cb.Content = perfCounter.Key
                    ' strCounterCategory equals "Hyper-V Hypervisor Logical Processor" in this
                    ' branch, so the Tag has the same form as the branches that use a literal.
                    cb.Tag = strCounterCategory + "|" + strHost + "|Host Processor|" + perfCounter.Value
                    sp.Children.Add(cb)
                    Dim tvi As New TreeViewItem()
                    tvi.Header = sp
                    tvi.Margin = New Thickness(4)
                    o.Items.Add(tvi)
                Next
            ElseIf strCounterCategory = "Network Interface" Then
                ' Unlike the memory table, these descriptions use single backslashes, and both
                ' forms are stored as written.
                Dim dictPerfCounter As New Dictionary(Of String, String)
                dictPerfCounter.Add("Bytes Total/sec", "Bytes Total/sec is the rate at which bytes are sent and received over each network adapter, including framing characters. Network Interface\Bytes Total/sec is a sum of Network Interface\Bytes Received/sec and Network Interface\Bytes Sent/sec.")
                dictPerfCounter.Add("Output Queue Length", "Output Queue Length is the length of the output packet queue (in packets). If this is longer than two, there are delays and the bottleneck should be found and eliminated, if possible. Since the requests are queued by the Network Driver Interface Specification (NDIS) in this implementation, this will always be 0.")
                dictPerfCounter.Add("Current Bandwidth", "Current Bandwidth is an estimate of the current bandwidth of the network interface in bits per second (BPS).  For interfaces that do not vary in bandwidth or for those where no accurate estimation can be made, this value is the nominal bandwidth.")
                For Each perfCounter As KeyValuePair(Of String, String) In dictPerfCounter
                    Dim sp As New StackPanel
                    sp.Orientation = Orientation.Horizontal
                    Dim cb As New CheckBox
                    Try
                        Dim lstCounter As Object = (From counterobjects In lstCounterCategory Where counterobjects.CounterCategory = strCounterCategory AndAlso counterobjects.counterName = perfCounter.Key).ToList
                        If lstCounter.count > 0 Then
                            cb.IsChecked = True
                        End If
                    Catch ex As Exception

                    End Try
                    AddHandler cb.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler cb.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    cb.Margin = New Thickness(4)
                    cb.Content = perfCounter.Key
                    ' The Tag group for this category is "Host Network".
                    cb.Tag = "Network Interface|" + strHost + "|Host Network|" + perfCounter.Value
                    sp.Children.Add(cb)
                    Dim tvi As New TreeViewItem()
                    tvi.Header = sp
                    tvi.Margin = New Thickness(4)
                    o.Items.Add(tvi)
                Next
            ElseIf strCounterCategory = "LogicalDisk" Then
                Dim dictPerfCounter As New Dictionary(Of String, String)
                dictPerfCounter.Add("% Free Space", "% Free Space is the percentage of total usable space on the selected logical disk drive that was free.")
                dictPerfCounter.Add("% Idle Time", "% Idle Time reports the percentage of time during the sample interval that the disk was idle.")
                dictPerfCounter.Add("Avg. Disk sec/Read", "Avg. Disk sec/Read is the average time, in seconds, of a read of data from the disk.")
                dictPerfCounter.Add("Avg. Disk sec/Write", "Avg. Disk sec/Write is the average time, in seconds, of a write of data to the disk.")
                dictPerfCounter.Add("Avg. Disk Queue Length", "Avg. Disk Queue Length is the average number of both read and write requests that were queued for the selected disk during the sample interval.")
                For Each perfCounter As KeyValuePair(Of String, String) In dictPerfCounter
                    Dim sp As New StackPanel
                    sp.Orientation = Orientation.Horizontal
                    Dim cb As New CheckBox
                    Try
                        ' The same category-and-name match; a failing query leaves the box
                        ' unticked without logging.
                        Dim lstCounter As Object = (From counterobjects In lstCounterCategory Where counterobjects.CounterCategory = strCounterCategory AndAlso counterobjects.counterName = perfCounter.Key).ToList
                        If lstCounter.count > 0 Then
                            cb.IsChecked = True
                        End If
                    Catch ex As Exception

                    End Try
                    AddHandler cb.Checked, AddressOf chkAutoAdded_OnChecked
                    AddHandler cb.Unchecked, AddressOf chkAutoAdded_OnUnchecked
                    cb.Margin = New Thickness(4)
                    cb.Content = perfCounter.Key
                    ' For example, "HOST1" and "Avg. Disk sec/Read" give "LogicalDisk|HOST1|Host
                    ' Storage|Avg. Disk sec/Read is the average time, in seconds, of a read of
                    ' data from the disk."
                    cb.Tag = "LogicalDisk|" + strHost + "|Host Storage|" + perfCounter.Value
                    sp.Children.Add(cb)
                    Dim tvi As New TreeViewItem()
                    tvi.Header = sp
                    tvi.Margin = New Thickness(4)
                    o.Items.Add(tvi)
                Next
            End If
        Catch ex As Exception
            ' As on the VM side, rows added before a failure remain under o, and the error is
            ' logged under this method's name.
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCounterForHost")
        End Try
    End Sub
End Class
