' Lets the user pick performance counters for a Hyper-V host, or for the virtual machines on it,
' from a tree, and keeps the picks in HostCounters. On load the window builds the top-level
' branches, and each branch node gets one empty placeholder item so that it can expand. A single
' Expanded handler on the tree fills each node the first time it opens, choosing what to build
' from the node's Tag string. Counter lists come either from fixed favourite tables or from
' PerformanceCounterCategory queries against SelectedHost, and every counter is shown as a check
' box whose Tag carries "category|server|group|description". The Checked and Unchecked handlers
' add and remove "category|counter name" keys, so SelectedHost has to be set before the window
' loads. HostCounters is both the source that pre-ticks newly built boxes and the result left
' behind after OK.
#Region " frmPerformanceCounter  "


#Region " Imports "
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Hyper_V_Suite_Common
#End Region

#Region " Class frmPerformanceCounter  "
''' <summary>
'''     Represents the form for Add Performance Counter Node
''' </summary>
''' <remarks>
''' </remarks>
Partial Public Class WCounterSelection
    Inherits Window

#Region " Constants "
    ''' <summary>Constant, for module name.</summary>
    Public Const MODULE_NAME As String = "DataCollector-WCounterSelection"

#End Region

#Region " Private Properties "

#Region " Propery Selected Host "

    ' Private variable storing the value of Selected Host.
    Private _SelectedHost As String

    ''' <summary>
    ''' Get / Set the SelectedHost variable
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property SelectedHost() As String
        Get
            Return _SelectedHost
        End Get
        Set(ByVal Value As String)
            _SelectedHost = Value
        End Set
    End Property

#End Region

#Region " SelectedVM "

    ' Private variable storing the value of Selected VM
    Private _SelectedVM As String

    ''' <summary>
    ''' Get / Set  the SelectedVM variable
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property SelectedVM() As String
        Get
            Return _SelectedVM
        End Get
        Set(ByVal Value As String)
            _SelectedVM = Value
        End Set
    End Property

#End Region

#End Region

#Region " Public Variables "

    ''' <summary>List to store already expanded tree nodes</summary>
    Public AlreadyExpandedList As New List(Of TreeViewItem)

    ''' <summary>Dictionary to store the Host Counters, keyed "category|counter name", with the box's tag as value</summary>
    Public HostCounters As New Dictionary(Of String, String)

    ''' <summary>Dictionary of hosts passed to the Apply To form</summary>
    Public HostList As New Dictionary(Of String, String)

    ''' <summary>List to store already selected VM</summary>
    Public lstAppliedVM As New List(Of String)

#End Region

#Region " Win Form Control Events "

    ''' <summary>
    ''' Closes without touching HostCounters, so any boxes ticked before Cancel are still in the
    ''' public dictionary after the window is gone.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub

#Region " Ok Button Click Event "

    ''' <summary>
    ''' Ok Button Click Event  of Add Performance Counter Form.
    ''' Closes the Form.
    ''' </summary>
    ''' <param name="sender">Implicit Argument</param>
    ''' <param name="e">Implicit Argument</param>
    ''' <remarks></remarks>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' OK closes the window only when at least one counter key is present. With an empty
        ' dictionary it shows a prompt and leaves the window open, so the user can keep choosing.
        ' The chosen counters stay in the public HostCounters field, keyed "category|counter name"
        ' with the full check box tag as the value.
        If HostCounters.Count = 0 Then
            MessageBox.Show("Select Counters", mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Me.Close()
    End Sub

#End Region

#Region " Add Performance Counter Form Load Event "

    ''' <summary>
    ''' Builds the tree for one of two modes chosen by the shared flags in mVariables. The four
    ''' resource names are the values that FillCountersForHost and FillCountersForVM switch on.
    ''' Apply To starts hidden and is shown again only in VM mode, because only VM picks can be
    ''' spread to other machines through frmApplyTo.
    ''' </summary>
    Private Sub frmPerformanceCounter_Load(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim lstResourceList As New List(Of String)
        btnApplyTo.Visibility = System.Windows.Visibility.Hidden
        lstResourceList.Add("Memory")
        lstResourceList.Add("Processor")
        lstResourceList.Add("Network")
        lstResourceList.Add("Storage")

        ' The host flag is tested first, so when both flags are set only the host tree is built.
        ' When neither flag is set, the tree stays as the markup declares it and no Expanded
        ' handler is attached.
        If mVariables.IS_RESOURCE_HOST = True Then
            ' The host branch and the favourites node are both built for SelectedHost. Each of
            ' these calls registers the tree's Expanded handler again, and ParentNode_Expanded
            ' absorbs the repeat through its AlreadyExpandedList check.
            FillCountersForHost(Me.SelectedHost, lstResourceList)
            GetHostFavouritePerformanceCounter(Me.SelectedHost)
        ElseIf mVariables.IS_RESOURCE_VM = True Then
            btnApplyTo.Visibility = System.Windows.Visibility.Visible
            ' In VM mode the Hyper-V counter categories are still queried on SelectedHost, because
            ' every VM builder receives SelectedHost as the server name when a node is expanded.
            FillCountersForVM(Me.SelectedHost, lstResourceList)
            GetVMFavouritePerformanceCounter(Me.SelectedHost)
        End If
    End Sub

#End Region

#Region " Win Form Buttons Click Event "

    ''' <summary>
    ''' Hands the current VM selection and the host dictionary to frmApplyTo, waits on the modal
    ''' dialog, and then takes back whatever list the dialog's lstSelectedVM holds afterward.
    ''' lstAppliedVM is reassigned only after ShowDialog returns. If anything throws before that
    ''' point, the exception is logged under this window's module name and the previous lstAppliedVM
    ''' stays in place.
    ''' </summary>
    Private Sub btnApplyTo_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim frmAssignPerfCounter As New frmApplyTo
            frmAssignPerfCounter.lstSelectedVM = lstAppliedVM
            frmAssignPerfCounter.Hostlist = HostList
            frmAssignPerfCounter.ShowDialog()
            lstAppliedVM = frmAssignPerfCounter.lstSelectedVM
            frmAssignPerfCounter = Nothing
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnApplyTo_Click")
        End Try
    End Sub

#End Region

#Region " ParentNode Expanded Event "

    ''' <summary>
    ''' Rebuilds the first top-level node as the host branch, with one child per resource name. Each
    ''' child gets an empty placeholder so WPF draws an expander without loading any counters yet.
    ''' The child's header text is the exact category name that GetPerformanceCounterForHost
    ''' switches on, which is why Network and Storage are renamed. For example, "Storage" becomes a
    ''' node titled "LogicalDisk", and expanding it lists the live LogicalDisk counters of the host.
    ''' An empty resource list returns early and leaves the branch untouched.
    ''' </summary>
    Private Sub FillCountersForHost(ByVal strServer As String, ByVal lstResource As List(Of String))
        Dim tmpNode, tmpNodeChildChild As TreeViewItem
        Dim tmpNodeChild As TreeViewItem = Nothing
        tmpNodeChildChild = Nothing
        ' The host branch is the tree's first item, declared in markup. The VM branch is item 1
        ' and the favourites node is item 2, and the other builders rely on these same positions.
        tmpNode = CType(tvwPerformanceCounters.Items(0), TreeViewItem)
        Try
            If lstResource.Count = 0 Then
                Exit Sub
            End If

            HostNode.Visibility = System.Windows.Visibility.Visible
            ' Expanded is a routed event that bubbles from any TreeViewItem up to the tree. One
            ' handler on the tree therefore covers every node built here and every node added
            ' later, and the expanded node arrives as e.OriginalSource.
            tvwPerformanceCounters.AddHandler(TreeViewItem.ExpandedEvent, New System.Windows.RoutedEventHandler(AddressOf ParentNode_Expanded))

            ' Clearing first makes a repeated call replace the branch instead of appending a
            ' second copy of each resource node.
            tmpNode.Items.Clear()

            For Each strCollectionType As String In lstResource
                ' The comparison ignores case, so "network" or "STORAGE" are renamed as well. Any
                ' other name is used verbatim as the header. Only headers that
                ' GetPerformanceCounterForHost knows (Memory, Processor, Network Interface,
                ' LogicalDisk) get counters when expanded; any other header just loses its
                ' placeholder.
                If String.Equals(strCollectionType, "Network", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim lblDirectory As New TextBlock
                    lblDirectory.Text = "Network Interface"
                    tmpNodeChild = New TreeViewItem
                    tmpNodeChildChild = New TreeViewItem
                    tmpNodeChild.Header = lblDirectory
                    tmpNodeChild.Visibility = System.Windows.Visibility.Visible
                    ' This Tag routes the node's first expansion to GetPerformanceCounterForHost
                    ' in ParentNode_Expanded. There, the header TextBlock's text is read back as
                    ' the category name.
                    tmpNodeChild.Tag = "Host Counters"
                    ' The empty placeholder child exists only to give the node an expander arrow.
                    ' GetPerformanceCounterForHost clears it before adding the counter boxes.
                    tmpNodeChild.Items.Add(tmpNodeChildChild)
                    tmpNodeChild.Margin = New System.Windows.Thickness(4)
                    tmpNode.Items.Add(tmpNodeChild)
                ElseIf String.Equals(strCollectionType, "Storage", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim lblDirectory As New TextBlock
                    lblDirectory.Text = "LogicalDisk"
                    tmpNodeChild = New TreeViewItem
                    tmpNodeChildChild = New TreeViewItem
                    tmpNodeChild.Header = lblDirectory
                    tmpNodeChild.Visibility = System.Windows.Visibility.Visible
                    tmpNodeChild.Tag = "Host Counters"
                    tmpNodeChild.Items.Add(tmpNodeChildChild)
                    tmpNodeChild.Margin = New System.Windows.Thickness(4)
                    tmpNode.Items.Add(tmpNodeChild)
                Else
                    Dim lblDirectory As New TextBlock
                    lblDirectory.Text = strCollectionType
                    tmpNodeChild = New TreeViewItem
                    tmpNodeChildChild = New TreeViewItem
                    tmpNodeChild.Header = lblDirectory
                    tmpNodeChild.Visibility = System.Windows.Visibility.Visible
                    tmpNodeChild.Tag = "Host Counters"
                    tmpNodeChild.Items.Add(tmpNodeChildChild)
                    tmpNodeChild.Margin = New System.Windows.Thickness(4)
                    tmpNode.Items.Add(tmpNodeChild)
                End If
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Data Collector", "FillCountersForHost")
        End Try
    End Sub

    ''' <summary>
    ''' Turns the third top-level node into the host favourites branch. Its Tag is what
    ''' ParentNode_Expanded matches on, and a single placeholder child lets it expand. The fixed
    ''' favourite check boxes are built only when that node first opens, and they are built for
    ''' SelectedHost as read by the expansion handler.
    ''' </summary>
    Private Sub GetHostFavouritePerformanceCounter(ByVal strHostName As String)
        Dim lstParent, lstChild As TreeViewItem
        Dim tmp As TreeViewItem = Nothing
        lstChild = Nothing
        lstParent = CType(tvwPerformanceCounters.Items(2), TreeViewItem)
        tmp = New TreeViewItem
        lstParent.Tag = "Host Favourite Counters"
        tvwPerformanceCounters.AddHandler(TreeViewItem.ExpandedEvent, New System.Windows.RoutedEventHandler(AddressOf ParentNode_Expanded))
        lstParent.Items.Clear()
        ' The placeholder carries the same Tag as its parent but never expands, since it has no
        ' children. It is removed when the parent is cleared, before the favourites are appended.
        tmp.Tag = "Host Favourite Counters"
        lstParent.Items.Add(tmp)
    End Sub

    ''' <summary>
    ''' Mirrors the host favourites setup, but tags item 2 as "VM Favourite Counters", so expanding
    ''' it builds the Hyper-V favourite categories instead. Both methods write to the same node, so
    ''' whichever ran last decides which favourite set the node offers; Load calls only one of them.
    ''' </summary>
    Private Sub GetVMFavouritePerformanceCounter(ByVal strHostName As String)
        Dim lstParent, lstChild As TreeViewItem
        Dim tmp As TreeViewItem = Nothing
        lstChild = Nothing
        lstParent = CType(tvwPerformanceCounters.Items(2), TreeViewItem)
        tmp = New TreeViewItem
        lstParent.Tag = "VM Favourite Counters"
        tvwPerformanceCounters.AddHandler(TreeViewItem.ExpandedEvent, New System.Windows.RoutedEventHandler(AddressOf ParentNode_Expanded))
        lstParent.Items.Clear()
        tmp.Tag = "VM Favourite Counters"
        lstParent.Items.Add(tmp)
    End Sub

    ''' <summary>
    ''' Builds the VM branch two levels deep at once. Under item 1 it adds a node per resource name,
    ''' and under each known resource it adds the Hyper-V counter categories that belong to it. Only
    ''' the category nodes are filled later: on expansion, ParentNode_Expanded reads the node's
    ''' header as the category and its parent's header as the resource type. For example, Memory
    ''' gets three categories, and expanding "Hyper-V Dynamic Memory VM" queries that category on
    ''' SelectedHost through GetVMMemoryPerformanceCounters. An empty resource list returns early.
    ''' </summary>
    Private Sub FillCountersForVM(ByVal strServer As String, ByVal lstResource As List(Of String))
        Dim lstResourceCounters As List(Of String)
        Dim iCount As Integer
        Dim tmpNode, tmpNodeChildChild As TreeViewItem
        Dim tmpNodeChild As TreeViewItem = Nothing
        tmpNodeChildChild = Nothing
        ' Item 1 is the VM root node from markup. Its existing children are discarded below, so
        ' calling this again rebuilds the branch rather than duplicating it.
        tmpNode = CType(tvwPerformanceCounters.Items(1), TreeViewItem)
        iCount = 0

        Try
            If lstResource.Count = 0 Then
                Exit Sub
            End If
            tvwPerformanceCounters.AddHandler(TreeViewItem.ExpandedEvent, New System.Windows.RoutedEventHandler(AddressOf ParentNode_Expanded))
            VirtualMachine.Visibility = System.Windows.Visibility.Visible
            tmpNode.Items.Clear()
            ' The VM root and, further down, each resource node are opened straight away, so the
            ' category level is visible without extra clicks.
            tmpNode.IsExpanded = True

            For Each strResourceType As String In lstResource
                Dim lblDirectory As New TextBlock
                lblDirectory.Text = strResourceType
                tmpNodeChild = New TreeViewItem
                tmpNodeChildChild = New TreeViewItem
                tmpNodeChild.Header = lblDirectory
                tmpNodeChild.Visibility = System.Windows.Visibility.Visible
                tmpNodeChild.IsExpanded = True
                ' Resource nodes share the "VM Counters" Tag with the category nodes under them.
                ' ParentNode_Expanded tells the two apart only by what the parent's header says.
                tmpNodeChild.Tag = "VM Counters"
                ' For the four known resource names, the Select Case below removes this
                ' placeholder again and adds real category nodes. An unrecognised name keeps the
                ' placeholder and shows one empty child.
                tmpNodeChild.Items.Add(tmpNodeChildChild)
                tmpNode.Items.Add(tmpNodeChild)

                Select Case strResourceType
                    Case "Memory"
                        ' iCount is the position of the resource node just added. The branch was
                        ' cleared above and exactly one node is added per loop pass, so on the
                        ' third pass ("Network") iCount is 2 and Items(2) is the Network node.
                        Dim tmpChildNode As TreeViewItem = CType(tmpNode.Items(iCount), TreeViewItem)
                        tmpChildNode.Items.Clear()
                        lstResourceCounters = New List(Of String)
                        ' These strings are Hyper-V counter category names. They are read back
                        ' from the node header on expansion and passed to
                        ' PerformanceCounterCategory, so each has to match a category that exists
                        ' on the host.
                        lstResourceCounters.Add("Hyper-V Hypervisor Partition")
                        lstResourceCounters.Add("Hyper-V VM Vid Partition")
                        lstResourceCounters.Add("Hyper-V Dynamic Memory VM")
                        For Each counter As String In lstResourceCounters
                            Dim lblCounter As New TextBlock
                            lblCounter.Text = counter
                            tmpNodeChild = New TreeViewItem
                            tmpNodeChildChild = New TreeViewItem
                            tmpNodeChild.Header = lblCounter
                            tmpNodeChild.Visibility = System.Windows.Visibility.Visible
                            tmpNodeChild.Tag = "VM Counters"
                            tmpNodeChild.Items.Add(tmpNodeChildChild)
                            tmpNodeChild.Margin = New System.Windows.Thickness(0)
                            tmpChildNode.Items.Add(tmpNodeChild)
                        Next
                    Case "Processor"
                        Dim tmpChildNode As TreeViewItem = CType(tmpNode.Items(iCount), TreeViewItem)
                        tmpChildNode.Items.Clear()
                        lstResourceCounters = New List(Of String)
                        lstResourceCounters.Add("Hyper-V Hypervisor Virtual Processor")
                        For Each counter As String In lstResourceCounters
                            Dim lblCounter As New TextBlock
                            lblCounter.Text = counter
                            tmpNodeChild = New TreeViewItem
                            tmpNodeChildChild = New TreeViewItem
                            tmpNodeChild.Header = lblCounter
                            tmpNodeChild.Visibility = System.Windows.Visibility.Visible
                            tmpNodeChild.Tag = "VM Counters"
                            tmpNodeChild.Items.Add(tmpNodeChildChild)
                            tmpNodeChild.Margin = New System.Windows.Thickness(0)
                            tmpChildNode.Items.Add(tmpNodeChild)
                        Next
                    Case "Network"
                        Dim tmpChildNode As TreeViewItem = CType(tmpNode.Items(iCount), TreeViewItem)
                        tmpChildNode.Items.Clear()
                        lstResourceCounters = New List(Of String)
                        lstResourceCounters.Add("Hyper-V Legacy Network Adapter")
                        lstResourceCounters.Add("Hyper-V Virtual Network Adapter")
                        For Each counter As String In lstResourceCounters
                            Dim lblCounter As New TextBlock
                            lblCounter.Text = counter
                            tmpNodeChild = New TreeViewItem
                            tmpNodeChildChild = New TreeViewItem
                            tmpNodeChild.Header = lblCounter
                            tmpNodeChild.Visibility = System.Windows.Visibility.Visible
                            tmpNodeChild.Tag = "VM Counters"
                            tmpNodeChild.Items.Add(tmpNodeChildChild)
                            tmpNodeChild.Margin = New System.Windows.Thickness(0)
                            tmpChildNode.Items.Add(tmpNodeChild)
                        Next
                    Case "Storage"
                        Dim tmpChildNode As TreeViewItem = CType(tmpNode.Items(iCount), TreeViewItem)
                        tmpChildNode.Items.Clear()

                        lstResourceCounters = New List(Of String)
                        lstResourceCounters.Add("Hyper-V Virtual Storage Device")
                        lstResourceCounters.Add("Hyper-V Virtual IDE Controller (Emulated)")
                        For Each counter As String In lstResourceCounters
                            Dim lblCounter As New TextBlock
                            lblCounter.Text = counter
                            tmpNodeChild = New TreeViewItem
                            tmpNodeChildChild = New TreeViewItem
                            tmpNodeChild.Header = lblCounter
                            tmpNodeChild.Visibility = System.Windows.Visibility.Visible
                            tmpNodeChild.Tag = "VM Counters"
                            tmpNodeChild.Items.Add(tmpNodeChildChild)
                            tmpNodeChild.Margin = New System.Windows.Thickness(0)
                            tmpChildNode.Items.Add(tmpNodeChild)
                        Next
                End Select
                ' iCount advances on every pass, including passes for names that match no Case.
                ' This keeps it equal to the index of the next resource node to be added.
                iCount = iCount + 1
            Next
        Catch ex As Exception
            ' A failure part-way through is logged, and the branch keeps whatever resource and
            ' category nodes were added before it.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Data Collector", "FillCountersForVM")
        End Try
    End Sub

    ''' <summary>
    ''' Fills a node the first time it opens, choosing the builder from the node's Tag: host
    ''' counters, VM counters, or one of the two favourite sets. The node is recorded in
    ''' AlreadyExpandedList before filling. Because of that, collapsing and reopening it, or a
    ''' second registration of this handler, keeps the children and tick states already built. It
    ''' also means that a fill which failed and was logged is not tried again on the next expansion.
    ''' </summary>
    Private Sub ParentNode_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim customNode As New TreeViewItem
        Dim strResource, strVmName As String
        strResource = ""
        strVmName = ""
        Try
            customNode = CType(e.OriginalSource, TreeViewItem)
            ' Later reopenings return here at once. Nodes built earlier therefore do not refresh
            ' their ticks when the same counter is picked or cleared elsewhere in the tree
            ' afterward.
            If AlreadyExpandedList.Contains(customNode) Then
                Exit Sub
            End If
            ' Counter queries can go to a remote machine and take a while, so a wait cursor is
            ' shown. The Finally clause resets the cursor even when something below throws.
            Mouse.OverrideCursor = Cursors.Wait
            AlreadyExpandedList.Add(customNode)
            Dim lblHeader As TextBlock
            ' Tag is compared as a string. A node whose Tag matches none of the four strings is
            ' only recorded in the list and is otherwise left as it is.
            If customNode.Tag = "Host Counters" Then
                lblHeader = New TextBlock
                lblHeader = CType(customNode.Header, TextBlock)
                ' For a host node the header text is the category name itself, for example
                ' "LogicalDisk" or "Network Interface".
                strResource = lblHeader.Text
                GetPerformanceCounterForHost(Me.SelectedHost, strResource, customNode)
            ElseIf customNode.Tag = "VM Counters" Then
                lblHeader = New TextBlock
                lblHeader = CType(customNode.Header, TextBlock)
                strResource = lblHeader.Text
                ' A VM category node's parent is its resource node. For a node titled "Hyper-V
                ' Virtual Storage Device" under "Storage", strResource is the category and
                ' strVmName ends up as "Storage", which is the resource type that
                ' GetPerformanceCounterForVM dispatches on. When a resource node itself expands,
                ' the parent is the VM root, and the dispatch fills something only if that root's
                ' header is one of the four resource names.
                Dim objproperty As TreeViewItem = CType(customNode.Parent, TreeViewItem)
                lblHeader = New TextBlock
                lblHeader = CType(objproperty.Header, TextBlock)
                strVmName = lblHeader.Text
                GetPerformanceCounterForVM(Me.SelectedHost, strResource, strVmName, customNode)
            ElseIf customNode.Tag = "Host Favourite Counters" Then
                ' Clearing removes the placeholder. The four names are the categories for which
                ' GetHostFavouritesPerformanceCounters has fixed tables, and each call appends its
                ' boxes directly under the favourites node, one category after another.
                customNode.Items.Clear()
                Dim lstHostFavouritesCounter As New List(Of String)
                lstHostFavouritesCounter.Add("Memory")
                lstHostFavouritesCounter.Add("Processor")
                lstHostFavouritesCounter.Add("Network Interface")
                lstHostFavouritesCounter.Add("LogicalDisk")
                For Each strresourceTypeName As String In lstHostFavouritesCounter
                    GetHostFavouritesPerformanceCounters(Me.SelectedHost, customNode, strresourceTypeName)
                Next
            ElseIf customNode.Tag = "VM Favourite Counters" Then
                customNode.Items.Clear()
                Dim lstVMFavouritesCounter As New List(Of String)
                ' The four VM favourite categories each have a fixed table in
                ' GetVMFavouritesPerfromanceCounters. The Dynamic Memory counters come in through
                ' the Hypervisor Partition table, not through a category of their own.
                lstVMFavouritesCounter.Add("Hyper-V Hypervisor Partition")
                lstVMFavouritesCounter.Add("Hyper-V Hypervisor Virtual Processor")
                lstVMFavouritesCounter.Add("Hyper-V Virtual Network Adapter")
                lstVMFavouritesCounter.Add("Hyper-V Virtual Storage Device")
                For Each strresourceTypeName As String In lstVMFavouritesCounter
                    GetVMFavouritesPerfromanceCounters(Me.SelectedHost, customNode, strresourceTypeName)
                Next
            End If
            Mouse.OverrideCursor = Nothing
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Data Collector", "ParentNode_Expanded")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends a fixed set of check boxes for one Hyper-V category to the given node, with stored
    ''' descriptions and no query to the host; an unknown category adds nothing. Boxes whose key is
    ''' already in HostCounters start ticked. Because the full VM tree uses the same
    ''' "category|counter name" keys, a pick made in one place shows as ticked in the other when
    ''' that part is built after the pick.
    ''' </summary>
    Private Sub GetVMFavouritesPerfromanceCounters(ByVal strServerName As String, ByVal lstParentTreeview As TreeViewItem, ByVal strCounterCategory As String)
        Dim lstChildCounter As New ArrayList
        Dim chkItem As CheckBox
        Dim tmp As TreeViewItem
        Dim tmp11 As StackPanel
        Try
            If strCounterCategory = "Hyper-V Hypervisor Partition" Then
                ' In this table the value is the counter's category, not a description. "Deposited
                ' Pages" belongs to Hyper-V Hypervisor Partition, while the four memory figures
                ' belong to Hyper-V Dynamic Memory VM. The key and Tag therefore use each
                ' counter's own category, and the descriptions come from the If chain below.
                Dim FirstDictionary As New Dictionary(Of String, String)
                FirstDictionary.Add("Deposited Pages", "Hyper-V Hypervisor Partition")
                FirstDictionary.Add("Physical Memory", "Hyper-V Dynamic Memory VM")
                FirstDictionary.Add("Guest Visible Physical Memory", "Hyper-V Dynamic Memory VM")
                FirstDictionary.Add("Current Pressure", "Hyper-V Dynamic Memory VM")
                FirstDictionary.Add("Average Pressure", "Hyper-V Dynamic Memory VM")

                For Each key As String In FirstDictionary.Keys
                    Dim tmpCounterDescription As String = ""
                    Dim strCounterType As String = ""
                    FirstDictionary.TryGetValue(key, strCounterType)
                    If key = "Deposited Pages" Then
                        tmpCounterDescription = "The number of pages deposited into the partition."
                    ElseIf key = "Physical Memory" Then
                        tmpCounterDescription = "This counter represents the current amount of memory in the VM."
                    ElseIf key = "Guest Visible Physical Memory" Then
                        tmpCounterDescription = "This counter represents the amount of memory visible in the VM."
                    ElseIf key = "Current Pressure" Then
                        tmpCounterDescription = "This counter represents the current pressure in the VM"
                    ElseIf key = "Average Pressure" Then
                        tmpCounterDescription = "This counter represents the average pressure in the VM."
                    End If

                    tmp11 = New StackPanel
                    tmp11.Orientation = Orientation.Horizontal
                    chkItem = New CheckBox

                    ' The pre-check builds the same key as chkHostCounter_Checked. For example,
                    ' "Current Pressure" is looked up as "Hyper-V Dynamic Memory VM|Current
                    ' Pressure".
                    If HostCounters.ContainsKey(strCounterType & "|" & key) Then
                        chkItem.IsChecked = True
                    End If

                    ' The handlers are attached only after IsChecked is set. Pre-ticking a box for
                    ' a counter that is already chosen therefore raises no handling: it neither
                    ' re-adds the key nor overwrites the text in the description box.
                    AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                    AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                    chkItem.Content = key
                    ' The Tag layout is category|server|group|description. The handlers read field
                    ' 0 as the category and field 3 as the description, so a bar inside the server
                    ' name or the description would shift or cut the fields.
                    chkItem.Tag = strCounterType & "|" & strServerName & "|VM Memory|" & tmpCounterDescription
                    chkItem.Margin = New System.Windows.Thickness(4)
                    tmp11.Children.Add(chkItem)

                    tmp = New TreeViewItem
                    tmp.Header = tmp11
                    tmp.Margin = New System.Windows.Thickness(4)
                    lstParentTreeview.Items.Add(tmp)
                Next
            ElseIf strCounterCategory = "Hyper-V Hypervisor Virtual Processor" Then
                Dim tempCounter As New Dictionary(Of String, String)
                ' Here the dictionary maps counter name to description and the category is fixed.
                ' For example, the key for "% Guest Run Time" is "Hyper-V Hypervisor Virtual
                ' Processor|% Guest Run Time", the same key the full VM processor list builds.
                tempCounter.Add("% Guest Run Time", "The percentage of time spent by the virtual processor in guest code.")
                tempCounter.Add("% Hypervisor Run Time", "The percentage of time spent by the virtual processor in hypervisor code.")
                tempCounter.Add("% Total Run Time", "The percentage of time spent by the virtual processor in guest and hypervisor code.")
                For Each key As KeyValuePair(Of String, String) In tempCounter
                    tmp11 = New StackPanel
                    tmp11.Orientation = Orientation.Horizontal
                    chkItem = New CheckBox
                    If HostCounters.ContainsKey("Hyper-V Hypervisor Virtual Processor|" & key.Key) Then
                        chkItem.IsChecked = True
                    End If

                    AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                    AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                    chkItem.Margin = New System.Windows.Thickness(4)
                    chkItem.Content = key.Key
                    chkItem.Tag = "Hyper-V Hypervisor Virtual Processor" & "|" & strServerName & "|VM Processor|" & key.Value
                    tmp11.Children.Add(chkItem)

                    tmp = New TreeViewItem
                    tmp.Header = tmp11
                    tmp.Margin = New System.Windows.Thickness(4)
                    lstParentTreeview.Items.Add(tmp)
                Next
            ElseIf strCounterCategory = "Hyper-V Virtual Network Adapter" Then
                Dim tempCounter As New Dictionary(Of String, String)
                tempCounter.Add("Bytes Sent/sec", "This counter represents the total number of bytes recevied by the network adapter.")
                tempCounter.Add("Bytes/sec", "This counter represents the total number of bytes that have traversed the network adapter.")
                tempCounter.Add("Bytes Received/sec", "This counter represents the total number of bytes per second traversing the network adapter.")
                For Each key As KeyValuePair(Of String, String) In tempCounter
                    tmp11 = New StackPanel
                    tmp11.Orientation = Orientation.Horizontal
                    chkItem = New CheckBox
                    If HostCounters.ContainsKey("Hyper-V Virtual Network Adapter|" & key.Key) Then
                        chkItem.IsChecked = True
                    End If

                    AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                    AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                    chkItem.Margin = New System.Windows.Thickness(4)
                    chkItem.Content = key.Key
                    chkItem.Tag = "Hyper-V Virtual Network Adapter" & "|" & strServerName & "|VM Network|" & key.Value
                    tmp11.Children.Add(chkItem)

                    tmp = New TreeViewItem
                    tmp.Header = tmp11
                    tmp.Margin = New System.Windows.Thickness(4)
                    lstParentTreeview.Items.Add(tmp)
                Next
            ElseIf strCounterCategory = "Hyper-V Virtual Storage Device" Then
                Dim tempCounter As New Dictionary(Of String, String)
                tempCounter.Add("Read Bytes/Sec", "This counter represents the total number of bytes that have been read per second on this virtual device.")
                tempCounter.Add("Write Bytes/Sec", "This counter represents the total number of bytes that have been written per second on this virtual device.")
                For Each key As KeyValuePair(Of String, String) In tempCounter
                    tmp11 = New StackPanel
                    tmp11.Orientation = Orientation.Horizontal
                    chkItem = New CheckBox
                    If HostCounters.ContainsKey("Hyper-V Virtual Storage Device|" & key.Key) Then
                        chkItem.IsChecked = True
                    End If

                    AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                    AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                    chkItem.Margin = New System.Windows.Thickness(4)
                    chkItem.Content = key.Key
                    chkItem.Tag = "Hyper-V Virtual Storage Device" & "|" & strServerName & "|VM Storage|" & key.Value
                    tmp11.Children.Add(chkItem)

                    tmp = New TreeViewItem
                    tmp.Header = tmp11
                    tmp.Margin = New System.Windows.Thickness(4)
                    lstParentTreeview.Items.Add(tmp)
                Next
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCounterForHost")
        End Try
    End Sub

    ''' <summary>
    ''' Host counterpart of the VM favourites. For Memory, Processor, Network Interface or
    ''' LogicalDisk it appends a fixed list of counters with stored help text, without contacting
    ''' the host; any other category adds nothing. Its keys, such as "Memory|Pages/sec", match the
    ''' keys GetPerformanceCounterForHost builds from live counters. The same counter chosen in
    ''' either branch is therefore one HostCounters entry.
    ''' </summary>
    Private Sub GetHostFavouritesPerformanceCounters(ByVal strServerName As String, ByVal lstParentTreeview As TreeViewItem, ByVal strCounterCategory As String)
        Dim lstChildCounter As New ArrayList
        Dim chkItem As CheckBox
        Dim tmp As TreeViewItem
        Dim tmp11 As StackPanel
        Try
            If strCounterCategory = "Memory" Then
                Dim FirstDictionary As New Dictionary(Of String, String)
                FirstDictionary.Add("Available MBytes", "Available MBytes is the amount of physical memory, in Megabytes, immediately available for allocation to a process or for system use. It is equal to the sum of memory assigned to the standby (cached), free and zero page lists. For a full explanation of the memory manager, refer to MSDN and/or the System Performance and Troubleshooting Guide chapter in the Windows Server 2003 Resource Kit.")
                FirstDictionary.Add("% Committed Bytes In Use", "% Committed Bytes In Use is the ratio of Memory\\Committed Bytes to the Memory\\Commit Limit. Committed memory is the physical memory in use for which space has been reserved in the paging file should it need to be written to disk. The commit limit is determined by the size of the paging file.  If the paging file is enlarged, the commit limit increases, and the ratio is reduced). This counter displays the current percentage value only; it is not an average.")
                FirstDictionary.Add("Free System Page Table Entries", "Free System Page Table Entries is the number of page table entries not currently in used by the system.  This counter displays the last observed value only; it is not an average.")
                FirstDictionary.Add("Pool NonPaged Bytes", "Pool Nonpaged Bytes is the size, in bytes, of the nonpaged pool, an area of system memory (physical memory used by the operating system) for objects that cannot be written to disk, but must remain in physical memory as long as they are allocated.  Memory\\Pool Nonpaged Bytes is calculated differently than Process\\Pool Nonpaged Bytes, so it might not equal Process\\Pool Nonpaged Bytes\\_Total.  This counter displays the last observed value only; it is not an average.")
                FirstDictionary.Add("Pool Paged Bytes", "Pool Paged Bytes is the size, in bytes, of the paged pool, an area of system memory (physical memory used by the operating system) for objects that can be written to disk when they are not being used.  Memory\\Pool Paged Bytes is calculated differently than Process\\Pool Paged Bytes, so it might not equal Process\\Pool Paged Bytes\\_Total. This counter displays the last observed value only; it is not an average.")
                FirstDictionary.Add("Pages/sec", "Pages/sec is the rate at which pages are read from or written to disk to resolve hard page faults. This counter is a primary indicator of the kinds of faults that cause system-wide delays.  It is the sum of Memory\\Pages Input/sec and Memory\\Pages Output/sec.  It is counted in numbers of pages, so it can be compared to other counts of pages, such as Memory\\Page Faults/sec, without conversion. It includes pages retrieved to satisfy faults in the file system cache (usually requested by applications) non-cached mapped memory files.")

                For Each key As KeyValuePair(Of String, String) In FirstDictionary
                    tmp11 = New StackPanel
                    tmp11.Orientation = Orientation.Horizontal
                    chkItem = New CheckBox
                    ' Pre-ticking uses the category literal plus the counter name. A counter
                    ' picked earlier in the live Memory list shows here as ticked, provided this
                    ' node is first expanded after the pick.
                    If HostCounters.ContainsKey("Memory|" & key.Key) Then
                        chkItem.IsChecked = True
                    End If

                    AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                    AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                    chkItem.Content = key.Key
                    ' The group field ("Host Memory" here) is the third Tag field. It travels in
                    ' the stored tag value, but neither handler in this window reads it.
                    chkItem.Tag = "Memory" & "|" & strServerName & "|Host Memory|" & key.Value
                    chkItem.Margin = New System.Windows.Thickness(4)
                    tmp11.Children.Add(chkItem)

                    tmp = New TreeViewItem
                    tmp.Header = tmp11
                    tmp.Margin = New System.Windows.Thickness(4)
                    lstParentTreeview.Items.Add(tmp)
                Next
            ElseIf strCounterCategory = "Processor" Then
                Dim FirstDictionary As New Dictionary(Of String, String)
                FirstDictionary.Add("% Processor Time", "% Processor Time is the percentage of elapsed time that the processor spends to execute a non-Idle thread. It is calculated by measuring the percentage of time that the processor spends executing the idle thread and then subtracting that value from 100%. (Each processor has an idle thread that consumes cycles when no other threads are ready to run). This counter is the primary indicator of processor activity, and displays the average percentage of busy time observed during the sample interval. It should be noted that the accounting calculation of whether the processor is idle is performed at an internal sampling interval of the system clock (10ms). On todays fast processors, % Processor Time can therefore underestimate the processor utilization as the processor may be spending a lot of time servicing threads between the system clock sampling interval. Workload based timer applications are one example  of applications  which are more likely to be measured inaccurately as timers are signaled just after the sample is taken.")
                FirstDictionary.Add("% User Time", "% User Time is the percentage of elapsed time the processor spends in the user mode. User mode is a restricted processing mode designed for applications, environment subsystems, and integral subsystems.  The alternative, privileged mode, is designed for operating system components and allows direct access to hardware and all memory.  The operating system switches application threads to privileged mode to access operating system services. This counter displays the average busy time as a percentage of the sample time.")
                FirstDictionary.Add("% Interrupt Time", "% Interrupt Time is the time the processor spends receiving and servicing hardware interrupts during sample intervals. This value is an indirect indicator of the activity of devices that generate interrupts, such as the system clock, the mouse, disk drivers, data communication lines, network interface cards and other peripheral devices. These devices normally interrupt the processor when they have completed a task or require attention. Normal thread execution is suspended during interrupts. Most system clocks interrupt the processor every 10 milliseconds, creating a background of interrupt activity. suspends normal thread execution during interrupts. This counter displays the average busy time as a percentage of the sample time.")
                FirstDictionary.Add("% Idle Time", "% Idle Time is the percentage of time the processor is idle during the sample interval.")

                For Each key As KeyValuePair(Of String, String) In FirstDictionary
                    tmp11 = New StackPanel
                    tmp11.Orientation = Orientation.Horizontal
                    chkItem = New CheckBox
                    If HostCounters.ContainsKey("Processor|" & key.Key) Then
                        chkItem.IsChecked = True
                    End If

                    AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                    AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                    chkItem.Margin = New System.Windows.Thickness(4)
                    chkItem.Content = key.Key
                    chkItem.Tag = "Processor" & "|" & strServerName & "|Host Processor|" & key.Value
                    tmp11.Children.Add(chkItem)

                    tmp = New TreeViewItem
                    tmp.Header = tmp11
                    tmp.Margin = New System.Windows.Thickness(4)
                    lstParentTreeview.Items.Add(tmp)
                Next
            ElseIf strCounterCategory = "Network Interface" Then
                Dim FirstDictionary As New Dictionary(Of String, String)
                FirstDictionary.Add("Bytes Total/sec", "Bytes Total/sec is the rate at which bytes are sent and received over each network adapter, including framing characters. Network Interface\Bytes Total/sec is a sum of Network Interface\Bytes Received/sec and Network Interface\Bytes Sent/sec.")
                FirstDictionary.Add("Output Queue Length", "Output Queue Length is the length of the output packet queue (in packets). If this is longer than two, there are delays and the bottleneck should be found and eliminated, if possible. Since the requests are queued by the Network Driver Interface Specification (NDIS) in this implementation, this will always be 0.")
                FirstDictionary.Add("Current Bandwidth", "Current Bandwidth is an estimate of the current bandwidth of the network interface in bits per second (BPS).  For interfaces that do not vary in bandwidth or for those where no accurate estimation can be made, this value is the nominal bandwidth.")

                For Each key As KeyValuePair(Of String, String) In FirstDictionary
                    tmp11 = New StackPanel
                    tmp11.Orientation = Orientation.Horizontal
                    chkItem = New CheckBox
                    If HostCounters.ContainsKey("Network Interface|" & key.Key) Then
                        chkItem.IsChecked = True
                    End If

                    AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                    AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                    chkItem.Margin = New System.Windows.Thickness(4)
                    chkItem.Content = key.Key
                    chkItem.Tag = "Network Interface" & "|" & strServerName & "|Host Network|" & key.Value
                    tmp11.Children.Add(chkItem)

                    tmp = New TreeViewItem
                    tmp.Header = tmp11
                    tmp.Margin = New System.Windows.Thickness(4)
                    lstParentTreeview.Items.Add(tmp)
                Next
            ElseIf strCounterCategory = "LogicalDisk" Then
                Dim FirstDictionary As New Dictionary(Of String, String)
                FirstDictionary.Add("% Free Space", "% Free Space is the percentage of total usable space on the selected logical disk drive that was free.")
                ' "% Idle Time" is also in the Processor list. HostCounters is keyed by
                ' category and name, so each box keeps its own entry.
                FirstDictionary.Add("% Idle Time", "% Idle Time reports the percentage of time during the sample interval that the disk was idle.")
                FirstDictionary.Add("Avg. Disk sec/Read", "Avg. Disk sec/Read is the average time, in seconds, of a read of data from the disk.")
                FirstDictionary.Add("Avg. Disk sec/Write", "Avg. Disk sec/Write is the average time, in seconds, of a write of data to the disk.")
                FirstDictionary.Add("Avg. Disk Queue Length", "Avg. Disk Queue Length is the average number of both read and write requests that were queued for the selected disk during the sample interval.")
                For Each key As KeyValuePair(Of String, String) In FirstDictionary
                    tmp11 = New StackPanel
                    tmp11.Orientation = Orientation.Horizontal
                    chkItem = New CheckBox
                    If HostCounters.ContainsKey("LogicalDisk|" & key.Key) Then
                        chkItem.IsChecked = True
                    End If
                    AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                    AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                    chkItem.Margin = New System.Windows.Thickness(4)
                    chkItem.Content = key.Key
                    chkItem.Tag = "LogicalDisk" & "|" & strServerName & "|Host Storage|" & key.Value
                    tmp11.Children.Add(chkItem)

                    tmp = New TreeViewItem
                    tmp.Header = tmp11
                    tmp.Margin = New System.Windows.Thickness(4)
                    lstParentTreeview.Items.Add(tmp)
                Next
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCounterForHost")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the node's children with one check box per counter that the named category reports
    ''' on strServerName, using each counter's own help text as its description. Memory is read as a
    ''' category without instances, Processor takes only the counters of its _Total instance, and
    ''' Network Interface and LogicalDisk merge the counters of every instance. A failed remote
    ''' query is logged and leaves the node holding whatever was added after the clear.
    ''' </summary>
    Private Sub GetPerformanceCounterForHost(ByVal strServerName As String, ByVal strCounterCategory As String, ByVal lstParentTreeview As TreeViewItem)
        Dim objCounterCategory As PerformanceCounterCategory
        Dim chkItem As CheckBox
        Dim objCounterInstances() As String
        Dim lstCounters As New ArrayList
        Dim tmp11 As StackPanel
        Dim tmp As TreeViewItem
        Try
            ' Clearing removes the placeholder first, so an unknown category or a failed query
            ' leaves the node empty, not showing the placeholder.
            lstParentTreeview.Items.Clear()
            If strCounterCategory = "Memory" Then
                objCounterCategory = New PerformanceCounterCategory("Memory", strServerName)
                ' GetCounters with no instance name reads the counters of a category that has no
                ' instances, which is how Memory is treated here.
                lstCounters.AddRange(objCounterCategory.GetCounters())
                For Each objHostCounter As PerformanceCounter In lstCounters
                    tmp11 = New StackPanel
                    tmp11.Orientation = Orientation.Horizontal
                    chkItem = New CheckBox
                    If HostCounters.ContainsKey("Memory|" & objHostCounter.CounterName) Then
                        chkItem.IsChecked = True
                    End If
                    AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                    AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                    chkItem.Content = objHostCounter.CounterName
                    chkItem.Tag = "Memory" & "|" & strServerName & "|Host Memory|" & objHostCounter.CounterHelp.ToString()
                    chkItem.Margin = New System.Windows.Thickness(4)
                    tmp11.Children.Add(chkItem)

                    tmp = New TreeViewItem
                    tmp.Header = tmp11
                    tmp.Margin = New System.Windows.Thickness(4)
                    lstParentTreeview.Items.Add(tmp)
                Next
            ElseIf strCounterCategory = "Processor" Then
                objCounterCategory = New PerformanceCounterCategory("Processor", strServerName)
                objCounterInstances = objCounterCategory.GetInstanceNames()
                If objCounterInstances.Length <> 0 Then
                    For i As Integer = 0 To objCounterInstances.Length - 1
                        ' String.Equals here is ordinal and case-sensitive. Only an instance named
                        ' exactly "_Total" contributes, so a host whose Processor category lacks
                        ' it yields an empty list.
                        If String.Equals(objCounterInstances(i), "_Total") Then
                            lstCounters.AddRange(objCounterCategory.GetCounters(objCounterInstances(i)))
                        End If
                    Next
                End If
                For Each objHostCounter As PerformanceCounter In lstCounters
                    tmp11 = New StackPanel
                    tmp11.Orientation = Orientation.Horizontal
                    chkItem = New CheckBox
                    If HostCounters.ContainsKey("Processor|" & objHostCounter.CounterName) Then
                        chkItem.IsChecked = True
                    End If
                    AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                    AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                    chkItem.Margin = New System.Windows.Thickness(4)
                    chkItem.Content = objHostCounter.CounterName
                    chkItem.Tag = "Processor" & "|" & strServerName & "|Host Processor|" & objHostCounter.CounterHelp.ToString()
                    tmp11.Children.Add(chkItem)

                    tmp = New TreeViewItem
                    tmp.Header = tmp11
                    tmp.Margin = New System.Windows.Thickness(4)
                    lstParentTreeview.Items.Add(tmp)
                Next
            ElseIf strCounterCategory = "Network Interface" Then
                Dim lstInstanceCounter As New ArrayList
                objCounterCategory = New PerformanceCounterCategory("Network Interface", strServerName)
                objCounterInstances = objCounterCategory.GetInstanceNames()
                ' Keyed by counter name, so two adapters that both report Bytes Total/sec produce
                ' a single box. The help text of the first instance met is the one kept.
                Dim htINCounter As New Dictionary(Of String, String)

                ' With no instances the dictionary stays empty and the node shows no boxes.
                If objCounterInstances.Length <> 0 Then
                    For i As Integer = 0 To objCounterInstances.Length - 1
                        lstInstanceCounter.AddRange(objCounterCategory.GetCounters(objCounterInstances(i)))
                    Next
                    For Each objHostCounter As PerformanceCounter In lstInstanceCounter
                        If Not htINCounter.ContainsKey(objHostCounter.CounterName) Then
                            htINCounter.Add(objHostCounter.CounterName, objHostCounter.CounterHelp.ToString())
                        End If
                    Next
                End If

                For Each key As KeyValuePair(Of String, String) In htINCounter
                    tmp11 = New StackPanel
                    tmp11.Orientation = Orientation.Horizontal
                    chkItem = New CheckBox
                    If HostCounters.ContainsKey("Network Interface|" & key.Key) Then
                        chkItem.IsChecked = True
                    End If
                    AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                    AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                    chkItem.Margin = New System.Windows.Thickness(4)
                    chkItem.Content = key.Key
                    chkItem.Tag = "Network Interface" & "|" & strServerName & "|Host Network|" & key.Value.ToString
                    tmp11.Children.Add(chkItem)

                    tmp = New TreeViewItem
                    tmp.Header = tmp11
                    tmp.Margin = New System.Windows.Thickness(4)
                    lstParentTreeview.Items.Add(tmp)
                Next

            ElseIf strCounterCategory = "LogicalDisk" Then
                Dim lstInstanceCounter As New ArrayList
                Dim htINCounter As New Dictionary(Of String, String)
                objCounterCategory = New PerformanceCounterCategory("LogicalDisk", strServerName)
                objCounterInstances = objCounterCategory.GetInstanceNames()

                ' Same instance merge as for Network Interface: the counters of every disk
                ' instance are gathered, with one entry per counter name.
                If objCounterInstances.Length <> 0 Then
                    For i As Integer = 0 To objCounterInstances.Length - 1
                        lstInstanceCounter.AddRange(objCounterCategory.GetCounters(objCounterInstances(i)))
                    Next
                    For Each objHostCounter As PerformanceCounter In lstInstanceCounter
                        If Not htINCounter.ContainsKey(objHostCounter.CounterName) Then
                            htINCounter.Add(objHostCounter.CounterName, objHostCounter.CounterHelp.ToString())
                        End If
                    Next
                End If

                For Each key As KeyValuePair(Of String, String) In htINCounter
                    tmp11 = New StackPanel
                    tmp11.Orientation = Orientation.Horizontal
                    chkItem = New CheckBox
                    If HostCounters.ContainsKey("LogicalDisk|" & key.Key) Then
                        chkItem.IsChecked = True
                    End If
                    AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                    AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                    chkItem.Margin = New System.Windows.Thickness(4)
                    chkItem.Content = key.Key
                    chkItem.Tag = "LogicalDisk" & "|" & strServerName & "|Host Storage|" & key.Value.ToString
                    tmp11.Children.Add(chkItem)

                    tmp = New TreeViewItem
                    tmp.Header = tmp11
                    tmp.Margin = New System.Windows.Thickness(4)
                    lstParentTreeview.Items.Add(tmp)
                Next
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Data Collector", "GetPerformanceCounterForHost")
        End Try
    End Sub


    ''' <summary>
    ''' Routes a VM category node to the builder for its resource type and passes the category name
    ''' on. For example, ("Hyper-V Legacy Network Adapter", "Network") goes to
    ''' GetVMNetworkPerformanceCounters. A resource type that matches none of the four cases does
    ''' nothing, so the expanded node keeps its placeholder.
    ''' </summary>
    Private Sub GetPerformanceCounterForVM(ByVal strServerName As String, ByVal strCounterCategory As String, ByVal strResourceType As String, ByVal lstParentTreeview As TreeViewItem)
        Try
            Select Case strResourceType
                Case "Memory"
                    GetVMMemoryPerformanceCounters(strServerName, strCounterCategory, lstParentTreeview)
                Case "Processor"
                    GetVMProcessorPerformanceCounters(strServerName, strCounterCategory, lstParentTreeview)
                Case "Network"
                    GetVMNetworkPerformanceCounters(strServerName, strCounterCategory, lstParentTreeview)
                Case "Storage"
                    GetVMStoragePerformanceCounters(strServerName, strCounterCategory, lstParentTreeview)
            End Select
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Data Collector", "GetPerformanceCounterForVM")
        End Try
    End Sub

    ''' <summary>
    ''' Lists the counters of one Hyper-V memory category on strServerName. Every instance of a
    ''' performance counter category carries the same counter set, so reading the first instance is
    ''' enough to name them all. Keys use the category that was passed in, so the same counter name
    ''' under two memory categories stays as two separate entries.
    ''' </summary>
    Private Sub GetVMMemoryPerformanceCounters(ByVal strServerName As String, ByVal strCounterCategory As String, ByVal lstParentTreeview As TreeViewItem)
        Dim lstCounters As New List(Of String)
        Dim objCounterCategory As PerformanceCounterCategory
        Dim chkItem As CheckBox
        Dim tmp As TreeViewItem
        Dim tmp11 As StackPanel
        Try
            lstParentTreeview.Items.Clear()
            Dim lstPerfCounters As New ArrayList
            ' Reading the instance names contacts strServerName. An unreachable host or a missing
            ' category throws into the Catch below and leaves the node empty after the clear.
            objCounterCategory = New PerformanceCounterCategory(strCounterCategory, strServerName)
            Dim objInstances() As String
            objInstances = objCounterCategory.GetInstanceNames()
            Dim htPerformanceCountersList As New Dictionary(Of String, String)

            If objInstances.Length <> 0 Then
                For j As Integer = 0 To objInstances.Length - 1
                    lstPerfCounters.AddRange(objCounterCategory.GetCounters(objInstances(j)))
                    ' Exit For ends the loop after its first pass. With three running VMs, only
                    ' the first instance's counters are read, and the resulting names are the same
                    ' either way.
                    Exit For
                Next
                For Each objPerformanceCounter As PerformanceCounter In lstPerfCounters
                    If Not htPerformanceCountersList.ContainsKey(objPerformanceCounter.CounterName) Then
                        htPerformanceCountersList.Add(objPerformanceCounter.CounterName, objPerformanceCounter.CounterHelp.ToString())
                    End If
                Next
            End If
            For Each key As KeyValuePair(Of String, String) In htPerformanceCountersList
                tmp11 = New StackPanel
                tmp11.Orientation = Orientation.Horizontal
                chkItem = New CheckBox

                If HostCounters.ContainsKey(strCounterCategory & "|" & key.Key) Then
                    chkItem.IsChecked = True
                End If
                AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                chkItem.Margin = New System.Windows.Thickness(4)
                chkItem.Content = key.Key
                chkItem.Tag = strCounterCategory & "|" & strServerName & "|VM Memory|" & key.Value
                tmp11.Children.Add(chkItem)

                tmp = New TreeViewItem
                tmp.Header = tmp11
                tmp.Margin = New System.Windows.Thickness(4)
                lstParentTreeview.Items.Add(tmp)
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Data Collector", "GetVMMemoryPerformanceCounters")
        End Try
    End Sub

    ''' <summary>
    ''' Works like the memory builder, reading the counters of the first instance only. When the
    ''' category reports no instances, it falls back to GetCounters with no instance name, so the
    ''' list is built from the category itself.
    ''' </summary>
    Private Sub GetVMProcessorPerformanceCounters(ByVal strServerName As String, ByVal strCounterCategory As String, ByVal lstParentTreeview As TreeViewItem)
        Dim htProcessorCounters As Dictionary(Of String, String)
        Dim lstCounters As New List(Of String)
        Dim objCounterCategory As PerformanceCounterCategory
        Dim objInstances() As String
        Dim lstPerformanceCounters As ArrayList
        Dim chkItem As CheckBox
        Dim tmp As TreeViewItem
        Dim tmp11 As StackPanel
        Try
            lstParentTreeview.Items.Clear()
            lstPerformanceCounters = New ArrayList
            objCounterCategory = New PerformanceCounterCategory(strCounterCategory, strServerName)
            objInstances = objCounterCategory.GetInstanceNames()
            If objInstances.Length <> 0 Then
                htProcessorCounters = New Dictionary(Of String, String)

                For i As Integer = 0 To objInstances.Length - 1
                    lstPerformanceCounters.AddRange(objCounterCategory.GetCounters(objInstances(i)))
                    Exit For
                Next

                For Each objPerformanceCounter As PerformanceCounter In lstPerformanceCounters
                    If Not htProcessorCounters.ContainsKey(objPerformanceCounter.CounterName) Then
                        htProcessorCounters.Add(objPerformanceCounter.CounterName, objPerformanceCounter.CounterHelp.ToString())
                    End If
                Next
            Else
                ' The fallback branch fills the same dictionary as the instance branch, so the
                ' loop below treats both cases alike.
                htProcessorCounters = New Dictionary(Of String, String)
                lstPerformanceCounters.AddRange(objCounterCategory.GetCounters())

                For Each objPerformanceCounter As PerformanceCounter In lstPerformanceCounters
                    If Not htProcessorCounters.ContainsKey(objPerformanceCounter.CounterName) Then
                        htProcessorCounters.Add(objPerformanceCounter.CounterName, objPerformanceCounter.CounterHelp.ToString())
                    End If
                Next
            End If

            For Each key As KeyValuePair(Of String, String) In htProcessorCounters
                tmp11 = New StackPanel
                tmp11.Orientation = Orientation.Horizontal
                chkItem = New CheckBox
                ' The key joins the category passed in with the counter name, for example "Hyper-V
                ' Hypervisor Virtual Processor|% Total Run Time", which matches the VM favourites
                ' key.
                If HostCounters.ContainsKey(strCounterCategory & "|" & key.Key) Then
                    chkItem.IsChecked = True
                End If
                AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                chkItem.Margin = New System.Windows.Thickness(4)
                chkItem.Content = key.Key
                chkItem.Tag = strCounterCategory & "|" & strServerName & "|VM Processor|" & key.Value
                tmp11.Children.Add(chkItem)

                tmp = New TreeViewItem
                tmp.Header = tmp11
                tmp.Margin = New System.Windows.Thickness(4)
                lstParentTreeview.Items.Add(tmp)
            Next

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMProcessorPerformanceCounters")
        End Try

    End Sub

    ''' <summary>
    ''' Gathers counters from every instance of the category, for example from each virtual adapter,
    ''' and keeps one box per counter name with the first help text seen. A category without
    ''' instances yields an empty node.
    ''' </summary>
    Private Sub GetVMNetworkPerformanceCounters(ByVal strServerName As String, ByVal strCounterCategory As String, ByVal lstParentTreeview As TreeViewItem)
        Dim lstCounters As New List(Of String)
        Dim htNetworkCounters As New Dictionary(Of String, String)
        Dim objCounterCategory As PerformanceCounterCategory
        Dim chkItem As CheckBox
        Dim tmp As TreeViewItem
        Dim tmp11 As StackPanel
        Try
            lstParentTreeview.Items.Clear()
            Dim lstPerformanceCounters As New ArrayList
            Dim objInstances() As String
            objCounterCategory = New PerformanceCounterCategory(strCounterCategory, strServerName)
            objInstances = objCounterCategory.GetInstanceNames()

            If objInstances.Length <> 0 Then
                For i As Integer = 0 To objInstances.Length - 1
                    lstPerformanceCounters.AddRange(objCounterCategory.GetCounters(objInstances(i)))
                Next

                For Each objPerformanceCounter As PerformanceCounter In lstPerformanceCounters
                    If Not htNetworkCounters.ContainsKey(objPerformanceCounter.CounterName) Then
                        htNetworkCounters.Add(objPerformanceCounter.CounterName, objPerformanceCounter.CounterHelp.ToString())
                    End If
                Next
            End If


            For Each key As KeyValuePair(Of String, String) In htNetworkCounters
                tmp11 = New StackPanel
                tmp11.Orientation = Orientation.Horizontal
                chkItem = New CheckBox

                If HostCounters.ContainsKey(strCounterCategory & "|" & key.Key) Then
                    chkItem.IsChecked = True
                End If
                AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                chkItem.Margin = New System.Windows.Thickness(4)
                chkItem.Content = key.Key
                chkItem.Tag = strCounterCategory & "|" & strServerName & "|VM Network|" & key.Value
                tmp11.Children.Add(chkItem)

                tmp = New TreeViewItem
                tmp.Header = tmp11
                tmp.Margin = New System.Windows.Thickness(4)
                lstParentTreeview.Items.Add(tmp)
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMNetworkPerformanceCounters")
        End Try

    End Sub


    ''' <summary>
    ''' Same all-instance merge as the network builder, applied to the Hyper-V storage categories.
    ''' The group field here is "VM Storage".
    ''' </summary>
    Private Sub GetVMStoragePerformanceCounters(ByVal strServerName As String, ByVal strCounterCategory As String, ByVal lstParentTreeview As TreeViewItem)
        Dim lstCounters As New List(Of String)
        Dim htStorageCounters As New Dictionary(Of String, String)
        Dim objCounterCategory As PerformanceCounterCategory
        Dim chkItem As CheckBox
        Dim tmp As TreeViewItem
        Dim tmp11 As StackPanel
        Try
            lstParentTreeview.Items.Clear()
            Dim lstPerformanceCounters As New ArrayList
            Dim objInstances() As String
            objCounterCategory = New PerformanceCounterCategory(strCounterCategory, strServerName)
            objInstances = objCounterCategory.GetInstanceNames()
            If objInstances.Length <> 0 Then
                For i As Integer = 0 To objInstances.Length - 1
                    lstPerformanceCounters.AddRange(objCounterCategory.GetCounters(objInstances(i)))
                Next
                For Each objPerformanceCounter As PerformanceCounter In lstPerformanceCounters
                    If Not htStorageCounters.ContainsKey(objPerformanceCounter.CounterName) Then
                        htStorageCounters.Add(objPerformanceCounter.CounterName, objPerformanceCounter.CounterHelp.ToString())
                    End If
                Next
            End If

            For Each key As KeyValuePair(Of String, String) In htStorageCounters
                tmp11 = New StackPanel
                tmp11.Orientation = Orientation.Horizontal
                chkItem = New CheckBox

                If HostCounters.ContainsKey(strCounterCategory & "|" & key.Key) Then
                    chkItem.IsChecked = True
                End If
                AddHandler chkItem.Checked, AddressOf chkHostCounter_Checked
                AddHandler chkItem.Unchecked, AddressOf chkHostCounter_UnChecked
                chkItem.Margin = New System.Windows.Thickness(4)
                chkItem.Content = key.Key
                chkItem.Tag = strCounterCategory & "|" & strServerName & "|VM Storage|" & key.Value
                tmp11.Children.Add(chkItem)

                tmp = New TreeViewItem
                tmp.Header = tmp11
                tmp.Margin = New System.Windows.Thickness(4)
                lstParentTreeview.Items.Add(tmp)
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMStoragePerformanceCounters")
        End Try
    End Sub


#End Region

#Region " Performance Count Checked and Unchecked Events "

    Private Sub lstCounters_ItemsChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwPerformanceCounters.SelectedItemChanged

    End Sub

    ''' <summary>
    ''' Records a ticked box. It splits the box's Tag on bars, keys HostCounters by field 0 joined
    ''' with the box caption, and shows field 3 in the description box. For example, ticking
    ''' "Pages/sec" under Memory stores the key "Memory|Pages/sec" with the whole tag as its value.
    ''' </summary>
    Private Sub chkHostCounter_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim chkClickedCheckbox As New CheckBox
        Dim strSelectedTag As String = String.Empty
        Dim lstCounter() As String
        Dim strCounterValue As String = String.Empty

        ' OriginalSource is the CheckBox that raised Checked, since the box is a leaf inside its
        ' StackPanel header.
        chkClickedCheckbox = CType(e.OriginalSource, CheckBox)
        strSelectedTag = CStr(chkClickedCheckbox.Tag)
        lstCounter = strSelectedTag.Split("|"c)
        strCounterValue = CStr(chkClickedCheckbox.Content)

        ' IsChecked is a nullable Boolean, and GetValueOrDefault treats an indeterminate state as
        ' unticked, so nothing is recorded for it.
        If chkClickedCheckbox.IsChecked.GetValueOrDefault() = True Then
            ' The key is "category|counter name", and the value is the whole tag, so the same
            ' name under two categories is kept as two entries.
            If Not HostCounters.ContainsKey(lstCounter(0) & "|" & strCounterValue) Then
                HostCounters.Add(lstCounter(0) & "|" & strCounterValue, strSelectedTag)
            End If
            ' If the key was already present, its first stored tag is kept, but the description
            ' still switches to this box's text.
            txtDescription.Text = lstCounter(3).ToString()
        End If
    End Sub

    ''' <summary>
    ''' Removes the counter by category and name and clears the description.
    ''' </summary>
    Private Sub chkHostCounter_UnChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim chkClickedCheckbox As New CheckBox
        Dim strSelectedTag As String = String.Empty
        Dim strCounterValue As String = String.Empty

        chkClickedCheckbox = CType(e.OriginalSource, CheckBox)
        strSelectedTag = CStr(chkClickedCheckbox.Tag)
        strCounterValue = CStr(chkClickedCheckbox.Content)

        ' Comparing the nullable IsChecked with False is true only for an actual unticked state.
        ' An indeterminate value gives Nothing, which If treats as not true, so the key stays.
        If chkClickedCheckbox.IsChecked = False Then
            ' The key is rebuilt from the Tag's first field and the caption, exactly as the
            ' Checked handler built it, so unticking removes only this box's own category entry.
            ' The description box is then cleared even if it was showing another box's text.
            If HostCounters.ContainsKey(strSelectedTag.Split("|"c)(0) & "|" & strCounterValue) Then
                HostCounters.Remove(strSelectedTag.Split("|"c)(0) & "|" & strCounterValue)
            End If
            txtDescription.Text = ""
        End If
    End Sub
#End Region

#End Region

End Class
#End Region

#End Region
