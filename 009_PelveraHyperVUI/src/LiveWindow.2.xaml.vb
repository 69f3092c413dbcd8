' Builds the checkbox rows of performance counters that appear under a tree item in the live
' window. One method handles a virtual machine and the other a host, and each picks its row set by
' the counter category name it is given. Each method holds fixed tables of counter names per
' category. It pre-checks a box when lstCounterCategory already holds that counter and category
' pair, and it wires every box to the shared Counter_Checked and Counter_Unchecked handlers. Each
' box's Tag packs the category, machine name, group label and description, separated by '|';
' besides its Content, this is the only data the box carries. Errors are written to the shared log
' rather than raised, so a failure can leave a node partly filled.
Imports System.Data.SqlClient
Imports System.Management
Imports System.IO
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Controls.DataVisualization
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Media.Animation
Imports System.Data.Common
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports Pelvera.Hyper_V
Imports Pelvera.Common.Win32.ServiceUtilities
Imports Pelvera.Common.PowerShellUtilities
Imports Pelvera.Hyper_V.ReporterAnalyzer
Imports Pelvera.Common.Win32
Imports Pelvera.Hyper_V.Controls
Imports Hyper_V_Suite_Common
Imports Pelvera.Hyper_V.DomainScanner

Partial Public Class LiveWindow
    Inherits Window

    ''' <summary>
    ''' Appends one TreeViewItem per counter under tvItem for the category named by host. Despite
    ''' its name, host carries a counter category such as "Hyper-V Virtual Storage Device", while vm
    ''' is the machine name written into each Tag. A category that matches none of the four
    ''' constants adds nothing and raises no error. Rows are only appended and never cleared, so
    ''' calling this twice for the same node lists every counter twice.
    ''' </summary>
    Private Sub GetFavouritePerformanceCounterForVM(ByVal vm As String, ByVal tvItem As TreeViewItem, ByVal host As String)
        Const ctrHyperVHyperVisorPartition As String = "Hyper-V Hypervisor Partition"
        Const ctrHyperVHyperVVirtualProcessor As String = "Hyper-V Hypervisor Virtual Processor"
        Const ctrHyperVVirutalNetwork As String = "Hyper-V Virtual Network Adapter"
        Const ctrHyperVVirtualStorage As String = "Hyper-V Virtual Storage Device"
        Dim instvm As String = host
        Try
            Dim chkCounter As CheckBox
            Dim alCounters As New ArrayList
            ' The partition category yields the "VM Memory" group, and most of its counters belong
            ' to the Dynamic Memory VM category rather than to the partition category itself.
            If instvm = ctrHyperVHyperVisorPartition Then

                ' Unlike the other branches, this table maps each counter name to the category it
                ' belongs to, not to a description, so the description has to come from the If
                ' chain below.
                Dim dcLPACounters As New Dictionary(Of String, String)

                ' Dictionary.Add throws on a repeated key. That would happen before the loop, so
                ' the outer Catch would log it and this branch would add no rows at all.
                dcLPACounters.Add("Deposited Pages", "Hyper-V Hypervisor Partition")
                dcLPACounters.Add("Physical Memory", "Hyper-V Dynamic Memory VM")
                dcLPACounters.Add("Guest Visible Physical Memory", "Hyper-V Dynamic Memory VM")
                dcLPACounters.Add("Current Pressure", "Hyper-V Dynamic Memory VM")
                dcLPACounters.Add("Average Pressure", "Hyper-V Dynamic Memory VM")

                ' Iterates the keys and fetches the category with TryGetValue, which always finds
                ' it because each key comes from the same dictionary.
                For Each cntr As String In dcLPACounters.Keys
                    ' Starts empty, so a counter name missing from the If chain gets an empty
                    ' fourth Tag field instead of a stale description.
                    Dim tooltip As String = ""

                    Dim ctrHyperVDynamicMem As String = ""
                    dcLPACounters.TryGetValue(cntr, ctrHyperVDynamicMem)

                    If cntr = "Deposited Pages" Then

                        tooltip = "The number of pages deposited into the partition."
                    ElseIf cntr = "Physical Memory" Then

                        tooltip = "This counter represents the current amount of memory in the VM."
                    ElseIf cntr = "Guest Visible Physical Memory" Then
                        tooltip = "This counter represents the amount of memory visible in the VM."
                    ElseIf cntr = "Current Pressure" Then
                        tooltip = "This counter represents the current pressure in the VM"
                    ElseIf cntr = "Average Pressure" Then
                        tooltip = "This counter represents the average pressure in the VM."
                    End If

                    ' Each row is a horizontal StackPanel holding only the checkbox, and that
                    ' panel becomes the header of the child TreeViewItem.
                    Dim spLevel As New StackPanel()
                    spLevel.Orientation = Orientation.Horizontal
                    chkCounter = New CheckBox
                    ' This inner Try covers only the lookup. A failure there is logged and leaves
                    ' the box unchecked, but the row is still built and the loop moves on to the
                    ' next counter.
                    Try
                        ' Restores the saved selection: a match needs both the counter name and
                        ' its mapped category. For example, a saved "Current Pressure" entry
                        ' pre-checks this box only if its CounterCategory is "Hyper-V Dynamic
                        ' Memory VM", not "Hyper-V Hypervisor Partition".
                        Dim checked = (From cname In lstCounterCategory Where cname.countername = cntr And cname.CounterCategory = ctrHyperVDynamicMem).ToList()
                        If checked.count > 0 Then
                            chkCounter.IsChecked = True
                        End If
                    Catch ex As Exception
                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCounterForVM -Checked")
                    End Try

                    ' The handlers are attached after IsChecked is set, so restoring the saved
                    ' state does not raise Counter_Checked. Attaching them earlier would fire the
                    ' handler for every restored box while the tree is being built.
                    AddHandler chkCounter.Checked, AddressOf Counter_Checked
                    AddHandler chkCounter.Unchecked, AddressOf Counter_Unchecked
                    chkCounter.Content = cntr
                    ' The Tag holds four '|'-separated fields: category, VM name, group label,
                    ' description. For vm "VM01" and "Current Pressure" it becomes "Hyper-V
                    ' Dynamic Memory VM|VM01|VM Memory|This counter represents the current
                    ' pressure in the VM". None of the descriptions contain '|', so the four
                    ' fields stay distinct.
                    chkCounter.Tag = ctrHyperVDynamicMem & "|" & vm & "|" & "VM Memory" & "|" & tooltip
                    chkCounter.Margin = New Thickness(4)
                    spLevel.Children.Add(chkCounter)

                    ' The row is added as a child of tvItem, after any rows already there.
                    Dim lvitem3 As New TreeViewItem()
                    lvitem3.Header = spLevel
                    lvitem3.Margin = New Thickness(4)
                    tvItem.Items.Add(lvitem3)

                Next

            ElseIf instvm = ctrHyperVHyperVVirtualProcessor Then

                ' From here on, each table maps a counter name to its description, and the
                ' category written into the Tag is the branch's own constant.
                Dim dcLVPCounterClass As New Dictionary(Of String, String)

                dcLVPCounterClass.Add("% Guest Run Time", "The percentage of time spent by the virtual processor in guest code.")
                dcLVPCounterClass.Add("% Hypervisor Run Time", "The percentage of time spent by the virtual processor in hypervisor code.")
                dcLVPCounterClass.Add("% Total Run Time", "The percentage of time spent by the virtual processor in guest and hypervisor code.")

                For Each cntr As KeyValuePair(Of String, String) In dcLVPCounterClass
                    Dim spLevel As New StackPanel()
                    spLevel.Orientation = Orientation.Horizontal
                    chkCounter = New CheckBox


                    Try
                        ' Here instvm equals the branch constant, so a saved counter matches only
                        ' under "Hyper-V Hypervisor Virtual Processor".
                        Dim checked = (From cname In lstCounterCategory Where cname.countername = cntr.Key And cname.CounterCategory = instvm).ToList()
                        If checked.count > 0 Then
                            chkCounter.IsChecked = True
                        End If
                    Catch ex As Exception
                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerfomanceCounterforVM -checked")
                    End Try

                    AddHandler chkCounter.Checked, AddressOf Counter_Checked
                    AddHandler chkCounter.Unchecked, AddressOf Counter_Unchecked
                    chkCounter.Margin = New Thickness(4)
                    chkCounter.Content = cntr.Key
                    ' For example, "% Guest Run Time" on vm "VM01" gives "Hyper-V Hypervisor
                    ' Virtual Processor|VM01|VM Processor|The percentage of time spent by the
                    ' virtual processor in guest code."
                    chkCounter.Tag = ctrHyperVHyperVVirtualProcessor & "|" & vm & "|" & "VM Processor" & "|" & cntr.Value
                    spLevel.Children.Add(chkCounter)

                    Dim lvitem3 As New TreeViewItem()
                    lvitem3.Header = spLevel
                    lvitem3.Margin = New Thickness(4)
                    tvItem.Items.Add(lvitem3)
                Next

            ElseIf instvm = ctrHyperVVirutalNetwork Then

                ' Three network adapter counters; each description becomes the fourth Tag field
                ' exactly as written.
                Dim dcNetworkCounterClass As New Dictionary(Of String, String)

                dcNetworkCounterClass.Add("Bytes Sent/sec", "This counter represents the total number of bytes recevied by the network adapter.")
                dcNetworkCounterClass.Add("Bytes/sec", "This counter represents the total number of bytes that have traversed the network adapter.")
                dcNetworkCounterClass.Add("Bytes Received/sec", "This counter represents the total number of bytes per second traversing the network adapter.")

                For Each cntr As KeyValuePair(Of String, String) In dcNetworkCounterClass
                    Dim spLevel As New StackPanel()
                    spLevel.Orientation = Orientation.Horizontal
                    chkCounter = New CheckBox

                    Try
                        ' Pre-checks the box only for entries saved under "Hyper-V Virtual Network
                        ' Adapter".
                        Dim checked = (From cname In lstCounterCategory Where cname.countername = cntr.Key And cname.CounterCategory = instvm).ToList()
                        If checked.count > 0 Then
                            chkCounter.IsChecked = True
                        End If

                    Catch ex As Exception
                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCOunterForVM-Checked")
                    End Try

                    AddHandler chkCounter.Checked, AddressOf Counter_Checked
                    AddHandler chkCounter.Unchecked, AddressOf Counter_Unchecked
                    chkCounter.Margin = New Thickness(4)
                    chkCounter.Content = cntr.Key
                    ' The group label "VM Network" is the third Tag field for every row in this
                    ' branch.
                    chkCounter.Tag = ctrHyperVVirutalNetwork & "|" & vm & "|" & "VM Network" & "|" & cntr.Value
                    spLevel.Children.Add(chkCounter)

                    Dim lvitem3 As New TreeViewItem()
                    lvitem3.Header = spLevel
                    lvitem3.Margin = New Thickness(4)
                    tvItem.Items.Add(lvitem3)
                Next

            ElseIf instvm = ctrHyperVVirtualStorage Then
                ' The storage category offers only read and write throughput.
                Dim dcHyperVStorageDevice As New Dictionary(Of String, String)
                dcHyperVStorageDevice.Add("Read Bytes/Sec", "This counter represents the total number of bytes that have been read per second on this virtual device.")
                dcHyperVStorageDevice.Add("Write Bytes/Sec", "This counter represents the total number of bytes that have been written per second on this virtual device.")

                For Each cntr As KeyValuePair(Of String, String) In dcHyperVStorageDevice
                    Dim spLevel As New StackPanel()
                    spLevel.Orientation = Orientation.Horizontal
                    chkCounter = New CheckBox

                    Try
                        Dim checked = (From cname In lstCounterCategory Where cname.countername = cntr.Key And cname.CounterCategory = instvm).ToList()
                        If checked.count > 0 Then
                            chkCounter.IsChecked = True
                        End If

                    Catch ex As Exception
                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCOunterForVM-Checked")
                    End Try

                    AddHandler chkCounter.Checked, AddressOf Counter_Checked
                    AddHandler chkCounter.Unchecked, AddressOf Counter_Unchecked
                    chkCounter.Margin = New Thickness(4)
                    chkCounter.Content = cntr.Key
                    ' For example, "Read Bytes/Sec" on vm "VM01" gives "Hyper-V Virtual Storage
                    ' Device|VM01|VM Storage|" followed by its description.
                    chkCounter.Tag = ctrHyperVVirtualStorage & "|" & vm & "|" & "VM Storage" & "|" & cntr.Value
                    spLevel.Children.Add(chkCounter)

                    Dim lvitem3 As New TreeViewItem()
                    lvitem3.Header = spLevel
                    lvitem3.Margin = New Thickness(4)
                    tvItem.Items.Add(lvitem3)
                Next
            End If
        Catch ex As Exception
            ' Any error outside the per-row lookup ends the method after logging it. Rows already
            ' appended to tvItem stay in the tree.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCounterForHost")
        End Try
    End Sub

    ''' <summary>
    ''' Works like the VM method but for host-level categories. Here hnamelive carries the category
    ''' name (Memory, Hyper-V Hypervisor Logical Processor, Network Interface or LogicalDisk), and
    ''' host is the machine name written into the Tag. Any other category adds nothing. Rows are
    ''' appended, so repeated calls on the same node duplicate them.
    ''' </summary>
    Private Sub GetFavouritePerformanceCounterForHost(ByVal host As String, ByVal tvItem As TreeViewItem, ByVal hnamelive As String)
        Const memory As String = "Memory"
        Const processor As String = "Hyper-V Hypervisor Logical Processor"
        Const nic As String = "Network Interface"
        Const ldisk As String = "LogicalDisk"
        Dim inst As String = hnamelive
        Try
            Dim chkCounter As CheckBox
            Dim alCounters As New ArrayList

            ' The comparison is exact and case-sensitive under the default VB Option Compare
            ' Binary, so "memory" would match no branch.
            If inst = memory Then

                ' Maps each memory counter name to its description text, which is carried as the
                ' fourth Tag field.
                Dim dcMemCounters As New Dictionary(Of String, String)
                dcMemCounters.Add("Available MBytes", "Available MBytes is the amount of physical memory, in Megabytes, immediately available for allocation to a process or for system use. It is equal to the sum of memory assigned to the standby (cached), free and zero page lists. For a full explanation of the memory manager, refer to MSDN and/or the System Performance and Troubleshooting Guide chapter in the Windows Server 2003 Resource Kit.")
                dcMemCounters.Add("% Committed Bytes In Use", "% Committed Bytes In Use is the ratio of Memory\\Committed Bytes to the Memory\\Commit Limit. Committed memory is the physical memory in use for which space has been reserved in the paging file should it need to be written to disk. The commit limit is determined by the size of the paging file.  If the paging file is enlarged, the commit limit increases, and the ratio is reduced). This counter displays the current percentage value only; it is not an average.")
                dcMemCounters.Add("Free System Page Table Entries", "Free System Page Table Entries is the number of page table entries not currently in used by the system.  This counter displays the last observed value only; it is not an average.")
                dcMemCounters.Add("Pool NonPaged Bytes", "Pool Nonpaged Bytes is the size, in bytes, of the nonpaged pool, an area of system memory (physical memory used by the operating system) for objects that cannot be written to disk, but must remain in physical memory as long as they are allocated.  Memory\\Pool Nonpaged Bytes is calculated differently than Process\\Pool Nonpaged Bytes, so it might not equal Process\\Pool Nonpaged Bytes\\_Total.  This counter displays the last observed value only; it is not an average.")
                dcMemCounters.Add("Pool Paged Bytes", "Pool Paged Bytes is the size, in bytes, of the paged pool, an area of system memory (physical memory used by the operating system) for objects that can be written to disk when they are not being used.  Memory\\Pool Paged Bytes is calculated differently than Process\\Pool Paged Bytes, so it might not equal Process\\Pool Paged Bytes\\_Total. This counter displays the last observed value only; it is not an average.")
                dcMemCounters.Add("Pages/sec", "Pages/sec is the rate at which pages are read from or written to disk to resolve hard page faults. This counter is a primary indicator of the kinds of faults that cause system-wide delays.  It is the sum of Memory\\Pages Input/sec and Memory\\Pages Output/sec.  It is counted in numbers of pages, so it can be compared to other counts of pages, such as Memory\\Page Faults/sec, without conversion. It includes pages retrieved to satisfy faults in the file system cache (usually requested by applications) non-cached mapped memory files.")

                For Each cntr As KeyValuePair(Of String, String) In dcMemCounters
                    Dim spLevel As New StackPanel()
                    spLevel.Orientation = Orientation.Horizontal
                    chkCounter = New CheckBox


                    Try
                        ' inst equals the branch constant, so only entries saved under category
                        ' "Memory" pre-check these boxes.
                        Dim checked = (From cname In lstCounterCategory Where cname.countername = cntr.Key And cname.CounterCategory = inst).ToList()
                        If checked.count > 0 Then
                            chkCounter.IsChecked = True
                        End If
                    Catch ex As Exception
                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCOunterForHost-Checked")

                    End Try

                    ' As in the VM method, the handlers are attached only after the saved state
                    ' has been applied, so pre-checking raises no Checked event.
                    AddHandler chkCounter.Checked, AddressOf Counter_Checked

                    AddHandler chkCounter.Unchecked, AddressOf Counter_Unchecked
                    chkCounter.Content = cntr.Key
                    ' For host "HOST1" and "Available MBytes" this gives "Memory|HOST1|Host
                    ' Memory|Available MBytes is the amount of physical memory…", where the group
                    ' label is "Host Memory".
                    chkCounter.Tag = memory & "|" & host & "|" & "Host Memory" & "|" & cntr.Value
                    chkCounter.Margin = New Thickness(4)

                    spLevel.Children.Add(chkCounter)

                    Dim lvitem3 As New TreeViewItem()
                    lvitem3.Header = spLevel
                    lvitem3.Margin = New Thickness(4)
                    tvItem.Items.Add(lvitem3)
                Next

            ElseIf inst = processor Then

                ' These are the logical processor counters. "% Idle Time" appears only here and
                ' not in the VM processor table.
                Dim dcLPCounterClass As New Dictionary(Of String, String)

                dcLPCounterClass.Add("% Guest Run Time", "The percentage of time spent by the processor in guest code.")
                dcLPCounterClass.Add("% Hypervisor Run Time", "The percentage of time spent by the processor in hypervisor code.")
                dcLPCounterClass.Add("% Total Run Time", "The percentage of time spent by the processor in guest and hypervisor code.")
                dcLPCounterClass.Add("% Idle Time", "The percentage of time spent by the processor in an idle state.")

                For Each cntr As KeyValuePair(Of String, String) In dcLPCounterClass
                    Dim spLevel As New StackPanel()
                    spLevel.Orientation = Orientation.Horizontal
                    chkCounter = New CheckBox

                    Try
                        ' A saved "% Guest Run Time" pre-checks this box only under "Hyper-V
                        ' Hypervisor Logical Processor". The same name under the VM's virtual
                        ' processor category does not match.
                        Dim checked = (From cname In lstCounterCategory Where cname.countername = cntr.Key And cname.CounterCategory = inst).ToList()
                        If checked.count > 0 Then
                            chkCounter.IsChecked = True
                        End If

                    Catch ex As Exception
                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCOunterForHost-Checked")

                    End Try

                    AddHandler chkCounter.Checked, AddressOf Counter_Checked

                    AddHandler chkCounter.Unchecked, AddressOf Counter_Unchecked
                    chkCounter.Margin = New Thickness(4)
                    chkCounter.Content = cntr.Key
                    ' The third field "Host Processor" separates these rows from the VM's "VM
                    ' Processor" rows, which reuse three of the same counter names.
                    chkCounter.Tag = processor & "|" & host & "|" & "Host Processor" & "|" & cntr.Value
                    spLevel.Children.Add(chkCounter)

                    Dim lvitem3 As New TreeViewItem()
                    lvitem3.Header = spLevel
                    lvitem3.Margin = New Thickness(4)
                    tvItem.Items.Add(lvitem3)
                Next
            ElseIf inst = nic Then

                ' Three Network Interface counters, each of which goes into the Tag with group
                ' label "Host Network".
                Dim dcNetCounters As New Dictionary(Of String, String)
                dcNetCounters.Add("Bytes Total/sec", "Bytes Total/sec is the rate at which bytes are sent and received over each network adapter, including framing characters. Network Interface\Bytes Total/sec is a sum of Network Interface\Bytes Received/sec and Network Interface\Bytes Sent/sec.")
                dcNetCounters.Add("Output Queue Length", "Output Queue Length is the length of the output packet queue (in packets). If this is longer than two, there are delays and the bottleneck should be found and eliminated, if possible. Since the requests are queued by the Network Driver Interface Specification (NDIS) in this implementation, this will always be 0.")
                dcNetCounters.Add("Current Bandwidth", "Current Bandwidth is an estimate of the current bandwidth of the network interface in bits per second (BPS).  For interfaces that do not vary in bandwidth or for those where no accurate estimation can be made, this value is the nominal bandwidth.")

                For Each cntr As KeyValuePair(Of String, String) In dcNetCounters
                    Dim spLevel As New StackPanel()
                    spLevel.Orientation = Orientation.Horizontal
                    chkCounter = New CheckBox

                    Try
                        ' The match uses the category "Network Interface", which differs from the
                        ' VM branch's "Hyper-V Virtual Network Adapter", so the two sets of saved
                        ' selections stay separate.
                        Dim checked = (From cname In lstCounterCategory Where cname.countername = cntr.Key And cname.CounterCategory = inst).ToList()
                        If checked.count > 0 Then
                            chkCounter.IsChecked = True
                        End If
                    Catch ex As Exception
                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCOunterForHost-Checked")

                    End Try

                    AddHandler chkCounter.Checked, AddressOf Counter_Checked

                    AddHandler chkCounter.Unchecked, AddressOf Counter_Unchecked
                    chkCounter.Margin = New Thickness(4)
                    chkCounter.Content = cntr.Key
                    chkCounter.Tag = nic & "|" & host & "|" & "Host Network" & "|" & cntr.Value
                    spLevel.Children.Add(chkCounter)

                    Dim lvitem3 As New TreeViewItem()
                    lvitem3.Header = spLevel
                    lvitem3.Margin = New Thickness(4)
                    tvItem.Items.Add(lvitem3)
                Next

            ElseIf inst = ldisk Then
                ' "% Idle Time" appears here as well as in the processor table. The category in
                ' both the lookup and the Tag keeps the two rows apart.
                Dim dcLogicalDisk As New Dictionary(Of String, String)
                dcLogicalDisk.Add("% Free Space", "% Free Space is the percentage of total usable space on the selected logical disk drive that was free.")
                dcLogicalDisk.Add("% Idle Time", "% Idle Time reports the percentage of time during the sample interval that the disk was idle.")
                dcLogicalDisk.Add("Avg. Disk sec/Read", "Avg. Disk sec/Read is the average time, in seconds, of a read of data from the disk.")
                dcLogicalDisk.Add("Avg. Disk sec/Write", "Avg. Disk sec/Write is the average time, in seconds, of a write of data to the disk.")
                dcLogicalDisk.Add("Avg. Disk Queue Length", "Avg. Disk Queue Length is the average number of both read and write requests that were queued for the selected disk during the sample interval.")

                For Each cntr As KeyValuePair(Of String, String) In dcLogicalDisk
                    Dim spLevel As New StackPanel()
                    spLevel.Orientation = Orientation.Horizontal
                    chkCounter = New CheckBox

                    Try
                        ' For example, an entry saved as "% Idle Time" under "LogicalDisk" checks
                        ' this box but leaves the processor's "% Idle Time" box unchecked.
                        Dim checked = (From cname In lstCounterCategory Where cname.countername = cntr.Key And cname.CounterCategory = inst).ToList()

                        If checked.count > 0 Then
                            chkCounter.IsChecked = True
                        End If

                    Catch ex As Exception
                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCOunterForHost-Checked")

                    End Try

                    AddHandler chkCounter.Checked, AddressOf Counter_Checked

                    AddHandler chkCounter.Unchecked, AddressOf Counter_Unchecked
                    chkCounter.Margin = New Thickness(4)
                    chkCounter.Content = cntr.Key
                    ' Storage rows carry "LogicalDisk" as the first field and "Host Storage" as
                    ' the group label.
                    chkCounter.Tag = ldisk & "|" & host & "|" & "Host Storage" & "|" & cntr.Value
                    spLevel.Children.Add(chkCounter)

                    Dim lvitem3 As New TreeViewItem()
                    lvitem3.Header = spLevel
                    lvitem3.Margin = New Thickness(4)
                    tvItem.Items.Add(lvitem3)
                Next

            End If
        Catch ex As Exception
            ' A throw anywhere outside the per-row lookup stops the remaining rows of this
            ' category from being added; the error is logged instead of being passed to the
            ' caller.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCounterForHost")
        End Try
    End Sub

End Class
