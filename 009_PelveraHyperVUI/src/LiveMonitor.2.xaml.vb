' Lets the user pick a Hyper-V host through a dialog, lists that host and its VMs in a grouped
' combo box, and builds the counter-category tree for whichever host or VM entry is selected. The
' browse handler fills cboHost through LoadHost and then selects the host entry. That raises
' cboHost_SelectionChanged, which sets SelectedHost or SelectedVM and the IS_HOST/IS_VM flags,
' then calls LoadCounterCategory. LoadCounterCategory first reads already chosen counters from
' CounterTable into lstCounterCategory. It then rebuilds tvCounterNew with a Favorites node at
' index 0, followed by one node per category. Removing counters deletes their rows from
' CounterTable and redraws lstView from that table, so CounterTable is the shared record of chosen
' counters.
#Region "Imports"
Imports System.Windows.Forms.Integration
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports CommonUtilities
Imports Hyper_V_Suite_Common
Imports System.Data.SqlClient
Imports PelveRa.Reporting.Services
Imports PelveRa.Reporting.Common
Imports System.Windows
Imports CommonProject
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Pelvera.Windows.Application
Imports Pelvera.Windows.Application.UI
Imports System.ComponentModel.BackgroundWorker

#End Region

Partial Public Class LiveWindow
    Inherits System.Windows.Window
#Region "Variables"


#End Region

#Region "Event Handler"
    ''' <summary>
    ''' Shows the host picker modally and, if it was confirmed, copies its host and credential
    ''' values into this window's fields before rebuilding the host/VM combo box.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            Dim objHostWin As New HostWindow()
            objHostWin.configuredHostlist = ConfiguredHostlist
            ' Preset to True, so unless the dialog itself sets it to False, the code below treats
            ' the dialog as cancelled and changes nothing.
            objHostWin.blnDialogCancelled = True
            objHostWin.Owner = Me
            objHostWin.ShowDialog()

            If Not objHostWin.blnDialogCancelled Then
                SelectedHost = objHostWin.strHostName
                UserName = objHostWin.strUserName
                Password = objHostWin.strPassword
                ISLocalCredential = CBool(objHostWin.IsLocalCredential)

                objStatusUpdater.StartProcess(Nothing, "LoadVMs", Nothing)

                LoadHost(SelectedHost, "", hostVMlist)
                ' Index 2 is the host entry, because LoadHost puts the disabled "Host" header at 0
                ' and a separator at 1. Selecting it raises cboHost_SelectionChanged, which loads
                ' the host's counter tree.
                cboHost.SelectedIndex = 2

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnBrowse_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds cboHost as a header, a separator, the host entry, then an optional "List of VMs"
    ''' section. For example, host HV1 with VMs A and B gives: 0 "Host" header, 1 separator, 2 HV1,
    ''' 3 "List of VMs" header, 4 separator, 5 A, 6 B.
    ''' </summary>
    Private Sub LoadHost(ByVal HostName As String, ByVal VMName As String, ByVal vmList As List(Of String))
        Dim workListItem As System.Windows.Controls.ComboBoxItem
        Dim iCnt As Int32 = 0
        Dim vmListItem As List(Of String)
        Dim objSeperator As System.Windows.Controls.Separator
        Try

            ' Cleared first so repeated browses replace the previous host's entries instead of
            ' appending to them.
            cboHost.Items.Clear()
            vmListItem = New List(Of String)

            workListItem = New System.Windows.Controls.ComboBoxItem()
            workListItem.Content = "Host"
            ' Headers are disabled so they cannot be picked, and they carry no Tag, so
            ' cboHost_SelectionChanged would build no counters for them anyway.
            workListItem.IsEnabled = False
            workListItem.Foreground = Brushes.Black
            workListItem.FontWeight = FontWeights.Bold
            cboHost.Items.Add(workListItem)

            objSeperator = New Separator
            objSeperator.Background = Brushes.Black
            cboHost.Items.Add(objSeperator)

            With cboHost.Items
                workListItem = New System.Windows.Controls.ComboBoxItem()
                ' The "Host"/"VM" Tag is what cboHost_SelectionChanged tests to decide which
                ' counter tree to build.
                workListItem.Tag = "Host"
                workListItem.Content = HostName
                .Add(workListItem)
            End With

            ' With an empty VM list the VM section is skipped entirely, so the host entry at index
            ' 2 is the last item.
            If vmList.Count <> 0 Then

                workListItem = New System.Windows.Controls.ComboBoxItem
                workListItem.IsEnabled = False
                workListItem.Content = "List of VMs"
                workListItem.Foreground = Brushes.Black
                workListItem.FontWeight = FontWeights.Bold

                cboHost.Items.Add(workListItem)

                objSeperator = New Separator
                objSeperator.Background = Brushes.Black
                cboHost.Items.Add(objSeperator)

                For Each item In vmList
                    workListItem = New System.Windows.Controls.ComboBoxItem()
                    workListItem.Tag = "VM"
                    workListItem.Content = item
                    cboHost.Items.Add(workListItem)
                Next
            End If

            ' Mirrors the chosen host name in the text box, regardless of whether any VMs were
            ' listed.
            Me.txthost.Text = HostName

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHost")
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the CounterTable rows behind the selected list entries, then rebuilds lstView from
    ''' the table, so the list always reflects the table.
    ''' </summary>
    Private Sub btnRemoveCounter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim objCounterClass As New CounterClass()
        Dim iCnt As Int32 = 0
        Dim strCounterFilter As String
        Dim _Rows() As DataRow
        Dim row As DataRow
        Try
            ' More than one selection takes the loop path; zero or one selection takes the
            ' single-item path below.
            If lstView.SelectedItems.Count > 1 Then
                For Each item As CounterClass In lstView.SelectedItems
                    objCounterClass = item

                    ' Rows are matched on HostName first. If none match, the same value is tried
                    ' against VMName, so an entry whose HostName property carries a VM name is
                    ' still removed.
                    strCounterFilter = "HostName ='" & objCounterClass.HostName & "' AND CounterName ='" & objCounterClass.CounterName & "' AND CounterVariable = '" & objCounterClass.CounterVariable & "'"
                    ' DataTable.Select returns a separate array of rows, so removing those rows
                    ' from the table inside the loop does not disturb the iteration.
                    _Rows = CounterTable.Select(strCounterFilter)
                    If _Rows.Length > 0 Then
                        For Each row In _Rows
                            CounterTable.Rows.Remove(row)
                        Next
                    Else
                        strCounterFilter = "VMName ='" & objCounterClass.HostName & "' AND CounterName ='" & objCounterClass.CounterName & "' AND CounterVariable = '" & objCounterClass.CounterVariable & "'"
                        _Rows = CounterTable.Select(strCounterFilter)
                        For Each row In _Rows
                            CounterTable.Rows.Remove(row)
                        Next
                    End If
                Next
                ' Redrawn once after all removals rather than per item, because rebuilding lstView
                ' inside the loop would change the SelectedItems collection being iterated.
                AddCounterToListViewFromDataTable(CounterTable)
            Else
                ' With nothing selected, the first row is picked so the button still removes
                ' something. On an empty list, SelectedItem stays Nothing and the block below is
                ' skipped.
                If IsNothing(lstView.SelectedItem) Then
                    lstView.SelectedIndex = 0
                End If
                objCounterClass = lstView.SelectedItem
                If Not IsNothing(objCounterClass) Then
                    strCounterFilter = "HostName ='" & objCounterClass.HostName & "' AND CounterName ='" & objCounterClass.CounterName & "' AND CounterVariable = '" & objCounterClass.CounterVariable & "'"
                    _Rows = CounterTable.Select(strCounterFilter)
                    If _Rows.Length > 0 Then
                        For Each row In _Rows
                            CounterTable.Rows.Remove(row)
                        Next
                    Else
                        strCounterFilter = "VMName ='" & objCounterClass.HostName & "' AND CounterName ='" & objCounterClass.CounterName & "' AND CounterVariable = '" & objCounterClass.CounterVariable & "'"
                        _Rows = CounterTable.Select(strCounterFilter)
                        For Each row In _Rows
                            CounterTable.Rows.Remove(row)
                        Next
                    End If
                    AddCounterToListViewFromDataTable(CounterTable)
                End If
            End If
            ' Re-selects the first remaining row so a following click has a target; on an empty
            ' list the selection is left alone.
            If lstView.Items.Count > 0 Then
                lstView.SelectedIndex = 0
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnRemoveCounter_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Switches the counter tree between host mode and VM mode according to the Tag of the chosen
    ''' combo entry.
    ''' </summary>
    Private Sub cboHost_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim workListItem As System.Windows.Controls.ComboBoxItem
        Dim lstItems As New List(Of String)

        Try

            workListItem = CType(cboHost.SelectedItem, System.Windows.Controls.ComboBoxItem)
            ' The tree is cleared before the Tag test, so choosing an untagged header entry leaves
            ' it empty.
            Me.tvCounterNew.Items.Clear()

            If workListItem.Tag = "Host" Then

                Me.grbCounter.Header = "Available Host Counter(s)"
                Me.SelectedHost = workListItem.Content
                ' Stores the host together with the UserName and Password taken from the browse
                ' dialog before its counters are loaded.
                Me.AddHostIntoWindowsCredentials(SelectedHost)

                ' IS_VM is not reset here. LoadCounterCategory tests IS_HOST first, so host mode
                ' still wins after a VM was chosen earlier.
                Me.IS_HOST = True
                Me.LoadCounterCategory()

            ElseIf workListItem.Tag = "VM" Then

                Me.grbCounter.Header = "Available VM Counter(s)"
                Me.SelectedVM = workListItem.Content
                Me.IS_VM = True
                Me.IS_HOST = False
                Me.LoadCounterCategory()
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "cboHost_SelectionChanged")
        End Try
    End Sub
#End Region

#Region "Load Counter"

    ''' <summary>
    ''' Hands the host name and current credentials to mGlob.StoreCredentials.WriteCredential. The
    ''' object is typed as Object, so the call is late-bound, and any error is logged rather than
    ''' thrown.
    ''' </summary>
    Private Sub AddHostIntoWindowsCredentials(ByVal hostname As String)
        Dim strErrMessage As String = String.Empty
        Dim objStoreCredentials As Object
        Try
            objStoreCredentials = New mGlob.StoreCredentials()

            objStoreCredentials.WriteCredential(hostname, UserName, Password, "")
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddHostIntoWindowsCredentials")
        End Try
    End Sub
    ''' <summary>
    ''' Appends to lstCounter one CounterCategoryClass per host-level CounterTable row for the given
    ''' host. Nothing is added when the table is Nothing or empty.
    ''' </summary>
    Private Sub GetHostCounterFromDataTable(ByRef lstCounter As List(Of CounterCategoryClass), ByVal hostname As String)
        Dim rowfound() As DataRow = Nothing
        Dim strFilter As String = ""
        Try
            If Not IsNothing(CounterTable) AndAlso CounterTable.Rows.Count > 0 Then
                ' VMName = '' restricts the match to host-level rows, because VM rows carry the
                ' same HostName plus a VM name.
                strFilter = "HostName =" & Hyper_V_Suite_Common.mGlob.Quotes(hostname) & "AND  VMName ='" & String.Empty & "'"
                rowfound = CounterTable.Select(strFilter)
                If rowfound.Length > 0 Then
                    For Each row As DataRow In rowfound
                        ' The column names are crossed: the table's CounterVariable becomes
                        ' CounterName, and the table's CounterName becomes CounterCategory.
                        lstCounter.Add(New CounterCategoryClass() With {.HostName = row("HostName").ToString(), .CounterName = row("CounterVariable").ToString(), .CounterCategory = row("CounterName").ToString(), .Attributes = row("Attributes").ToString()})
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetHostCounterFromDataTable")
        End Try
    End Sub
    ''' <summary>
    ''' Same as GetHostCounterFromDataTable, but for rows of one VM on the host, and it also copies
    ''' VMName.
    ''' </summary>
    Private Sub GetVMCounterFromDataTable(ByRef lstCounter As List(Of CounterCategoryClass), ByVal hostname As String, ByVal vmname As String)
        Dim rowfound() As DataRow = Nothing
        Dim strFilter As String = ""
        Try
            If Not IsNothing(CounterTable) AndAlso CounterTable.Rows.Count > 0 Then
                ' Single quotes are doubled to escape them in the filter literal, so a VM named
                ' Bob's VM becomes 'Bob''s VM'.
                strFilter = "HostName =" & Hyper_V_Suite_Common.mGlob.Quotes(hostname) & "AND  VMName ='" & vmname.Replace("'", "''") & "'"
                rowfound = CounterTable.Select(strFilter)
                If rowfound.Length > 0 Then
                    For Each row As DataRow In rowfound
                        lstCounter.Add(New CounterCategoryClass() With {.HostName = row("HostName").ToString(), .VMName = row("VMName").ToString(), .Attributes = row("Attributes").ToString(), .CounterName = row("CounterVariable").ToString(), .CounterCategory = row("CounterName").ToString()})
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMCounterFromDataTable")
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds lstCounterCategory and the whole tvCounterNew tree for the current mode, using
    ''' IS_HOST if set and otherwise IS_VM.
    ''' </summary>
    Private Sub LoadCounterCategory()
        Dim lstCounterItems As New List(Of String)
        Try
            ' These four names and their order become the category nodes, so their positions
            ' determine the tree indexes the Fill methods compute with indexList.
            lstCounterItems.Add("Memory")
            lstCounterItems.Add("Processor")
            lstCounterItems.Add("Network")
            lstCounterItems.Add("Storage")
            ' ISSUE : Loading list of counter from datatable if present
            lstCounterCategory = New List(Of CounterCategoryClass)
            If IS_HOST Then
                GetHostCounterFromDataTable(lstCounterCategory, SelectedHost)
            ElseIf IS_VM Then
                GetVMCounterFromDataTable(lstCounterCategory, SelectedHost, SelectedVM)
            End If
            ' The Favorites builder must run first: it clears the tree and puts Favorites at index
            ' 0, which is why the category builders start indexList at 1.
            If IS_HOST Then
                FillFavouriteCounter(SelectedHost)
                FillCountersForHost(SelectedHost, lstCounterItems)
            ElseIf IS_VM Then
                ' Both VM builders receive SelectedHost rather than SelectedVM.
                FillFavouriteCounterForVM(SelectedHost)
                FillCountersForVM(SelectedHost, lstCounterItems)
                AddVMSummaryNode(SelectedHost)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadCounters")
        End Try
    End Sub

    ''' <summary>
    ''' Adds one node per category after Favorites. Each node gets an empty child so it shows as
    ''' expandable, and expansion is routed to ParentNode_Expanded.
    ''' </summary>
    Private Sub FillCountersForHost(ByVal HostName As String, ByVal counters As List(Of String))
        Dim parentItem As System.Windows.Controls.TreeViewItem = Nothing
        Dim childItem As System.Windows.Controls.TreeViewItem = Nothing
        Dim objCounter As List(Of String)
        Dim i As Int32
        Dim indexList As Int32 = 1
        objCounter = New List(Of String)
        Try
            ' These three categories become the children of the Processor node built below.
            objCounter.Add("Hyper-V Hypervisor Logical Processor")
            objCounter.Add("Hyper-V Hypervisor Root Virtual Processor")
            objCounter.Add("Processor")


            If counters.Count <> 0 Then
                ' Removing before adding keeps exactly one subscription across repeated calls;
                ' RemoveHandler does nothing when the handler is not yet attached.
                tvCounterNew.RemoveHandler(System.Windows.Controls.TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                tvCounterNew.AddHandler(System.Windows.Controls.TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                For Each item In counters
                    ' Network and Storage are shown under the category names "Network Interface"
                    ' and "LogicalDisk"; any other name is shown as it stands.
                    If String.Equals(item, "Network", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim workTextBlock As New System.Windows.Controls.TextBlock
                        workTextBlock.Text = "Network Interface"
                        parentItem = New System.Windows.Controls.TreeViewItem()
                        childItem = New System.Windows.Controls.TreeViewItem()
                        parentItem.Header = workTextBlock
                        parentItem.Visibility = System.Windows.Visibility.Visible
                        parentItem.Tag = "Host Counters"
                        ' The empty child acts as a placeholder that gives the node an expander
                        ' arrow.
                        parentItem.Items.Add(childItem)
                        parentItem.Margin = New Thickness(4)
                        tvCounterNew.Items.Add(parentItem)
                    ElseIf String.Equals(item, "Storage", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim workTextBlock As New System.Windows.Controls.TextBlock
                        workTextBlock.Text = "LogicalDisk"
                        parentItem = New System.Windows.Controls.TreeViewItem()
                        childItem = New System.Windows.Controls.TreeViewItem()
                        parentItem.Header = workTextBlock
                        parentItem.Visibility = System.Windows.Visibility.Visible
                        parentItem.Tag = "Host Counters"
                        parentItem.Items.Add(childItem)
                        parentItem.Margin = New Thickness(4)
                        tvCounterNew.Items.Add(parentItem)
                    ElseIf String.Equals(item, "Processor", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim workTextBlock As New System.Windows.Controls.TextBlock
                        workTextBlock.Text = "Processor"
                        parentItem = New System.Windows.Controls.TreeViewItem()
                        childItem = New System.Windows.Controls.TreeViewItem()
                        parentItem.Header = workTextBlock
                        parentItem.Visibility = System.Windows.Visibility.Visible
                        parentItem.Tag = "Host Counters"
                        parentItem.Items.Add(childItem)
                        parentItem.Margin = New Thickness(4)
                        tvCounterNew.Items.Add(parentItem)
                        Dim worktvi As System.Windows.Controls.TreeViewItem
                        ' indexList equals the index of the node just added. With Memory,
                        ' Processor, Network, Storage after Favorites, Processor sits at index 2
                        ' when indexList is 2.
                        worktvi = CType(tvCounterNew.Items(indexList), System.Windows.Controls.TreeViewItem)
                        ' The placeholder is removed so that only the real subcategory nodes
                        ' remain under Processor.
                        worktvi.Items.Clear()
                        For Each subcounter In objCounter
                            Dim workTextBlock1 As New System.Windows.Controls.TextBlock
                            workTextBlock1.Text = subcounter
                            ' The TextBlock Tag marks these subcategory headers as belonging to
                            ' the Processor category.
                            workTextBlock1.Tag = "Processor"
                            parentItem = New System.Windows.Controls.TreeViewItem()
                            childItem = New System.Windows.Controls.TreeViewItem()
                            parentItem.Header = workTextBlock1
                            parentItem.Visibility = System.Windows.Visibility.Visible
                            parentItem.Tag = "Host Counters"
                            parentItem.Items.Add(childItem)
                            parentItem.Margin = New Thickness(0)


                            worktvi.Items.Add(parentItem)


                        Next
                    Else
                        Dim workTextBlock As New System.Windows.Controls.TextBlock
                        workTextBlock.Text = item
                        parentItem = New System.Windows.Controls.TreeViewItem()
                        childItem = New System.Windows.Controls.TreeViewItem()
                        parentItem.Header = workTextBlock
                        parentItem.Visibility = System.Windows.Visibility.Visible
                        parentItem.Tag = "Host Counters"
                        parentItem.Items.Add(childItem)
                        parentItem.Margin = New Thickness(4)
                        tvCounterNew.Items.Add(parentItem)
                    End If
                    ' Incremented for every category, whichever branch ran, so it keeps matching
                    ' the next node's index.
                    indexList = indexList + 1
                Next

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "FillCountersForHost")
        End Try
    End Sub
    ''' <summary>
    ''' Clears tvCounterNew and adds the expanded Favorites node tagged "Host Favourite Counters".
    ''' Because it clears, it must run before FillCountersForHost.
    ''' </summary>
    Private Sub FillFavouriteCounter(ByVal hostName As String)
        Dim parentItem As System.Windows.Controls.TreeViewItem = Nothing
        Dim childItem As System.Windows.Controls.TreeViewItem = Nothing
        Dim objParentItem As New System.Windows.Controls.TreeViewItem()

        tvCounterNew.RemoveHandler(System.Windows.Controls.TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
        tvCounterNew.AddHandler(System.Windows.Controls.TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
        tvCounterNew.Items.Clear()
        Dim workTextBlock As New System.Windows.Controls.TextBlock
        workTextBlock.Text = "Favorites"


        parentItem = New System.Windows.Controls.TreeViewItem()
        childItem = New System.Windows.Controls.TreeViewItem()
        objParentItem.Header = workTextBlock
        objParentItem.Visibility = System.Windows.Visibility.Visible
        objParentItem.Tag = "Host Favourite Counters"
        ' The empty child makes Favorites expandable before any real entries exist.
        objParentItem.Items.Add(childItem)
        objParentItem.Margin = New Thickness(4)
        tvCounterNew.Items.Add(objParentItem)

        ' Items(0) is Favorites, since the tree was just cleared. Setting IsExpanded raises the
        ' Expanded routed event, which the handler attached above receives.
        tvCounterNew.Items(0).IsExpanded = True
    End Sub
    ''' <summary>
    ''' VM counterpart of FillFavouriteCounter. It differs only in the Tag, which
    ''' ParentNode_Expanded can use to tell the two apart.
    ''' </summary>
    Private Sub FillFavouriteCounterForVM(ByVal vmname As String)
        Dim parentItem As System.Windows.Controls.TreeViewItem = Nothing
        Dim childItem As System.Windows.Controls.TreeViewItem = Nothing
        Dim objParentItem As New System.Windows.Controls.TreeViewItem()

        tvCounterNew.RemoveHandler(System.Windows.Controls.TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
        tvCounterNew.AddHandler(System.Windows.Controls.TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
        tvCounterNew.Items.Clear()
        Dim workTextBlock As New System.Windows.Controls.TextBlock
        workTextBlock.Text = "Favorites"


        parentItem = New System.Windows.Controls.TreeViewItem()
        childItem = New System.Windows.Controls.TreeViewItem()
        objParentItem.Header = workTextBlock
        objParentItem.Visibility = System.Windows.Visibility.Visible
        objParentItem.Tag = "VM Favourite Counters"

        objParentItem.Items.Add(childItem)
        objParentItem.Margin = New Thickness(4)
        tvCounterNew.Items.Add(objParentItem)

        tvCounterNew.Items(0).IsExpanded = True
    End Sub
    ''' <summary>
    ''' Adds one node per category, each tagged "VM Counters". It replaces the placeholder child of
    ''' Memory, Processor, Network and Storage with their Hyper-V VM subcategories, each given its
    ''' own placeholder child.
    ''' </summary>
    Private Sub FillCountersForVM(ByVal VMName As String, ByVal counters As List(Of String))
        Dim parentItem As System.Windows.Controls.TreeViewItem = Nothing
        Dim childItem As System.Windows.Controls.TreeViewItem = Nothing
        Dim objCounter As List(Of String)
        Dim i As Int32
        Dim indexList As Int32 = 1
        objCounter = New List(Of String)
        Try
            If counters.Count <> 0 Then

                tvCounterNew.RemoveHandler(System.Windows.Controls.TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                tvCounterNew.AddHandler(System.Windows.Controls.TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                For Each item In counters
                    Dim workTextBlock As New System.Windows.Controls.TextBlock
                    workTextBlock.Text = item
                    parentItem = New System.Windows.Controls.TreeViewItem()
                    childItem = New System.Windows.Controls.TreeViewItem()
                    parentItem.Header = workTextBlock
                    parentItem.Visibility = System.Windows.Visibility.Visible
                    ' The node is marked expanded before it is added to the tree.
                    parentItem.IsExpanded = True
                    parentItem.Tag = "VM Counters"
                    parentItem.Items.Add(childItem)
                    tvCounterNew.Items.Add(parentItem)
                    ' Matching uses the exact names supplied by LoadCounterCategory; any other
                    ' name keeps only its placeholder child.
                    If item = "Memory" Then
                        Dim worktvi As System.Windows.Controls.TreeViewItem
                        ' With the default order, Memory is the first category after Favorites, so
                        ' indexList is 1 here and points at the node just added.
                        worktvi = CType(tvCounterNew.Items(indexList), System.Windows.Controls.TreeViewItem)
                        worktvi.Items.Clear()
                        objCounter = New List(Of String)
                        objCounter.Add("Hyper-V Hypervisor Partition")
                        objCounter.Add("Hyper-V VM Vid Partition")
                        objCounter.Add("Hyper-V Dynamic Memory VM")
                        For Each subcounter In objCounter
                            Dim workTextBlock1 As New System.Windows.Controls.TextBlock
                            workTextBlock1.Text = subcounter
                            parentItem = New System.Windows.Controls.TreeViewItem()
                            childItem = New System.Windows.Controls.TreeViewItem()
                            parentItem.Header = workTextBlock1
                            parentItem.Visibility = System.Windows.Visibility.Visible
                            parentItem.Tag = "VM Counters"
                            parentItem.Items.Add(childItem)
                            parentItem.Margin = New Thickness(0)
                            worktvi.Items.Add(parentItem)


                        Next
                    ElseIf item = "Processor" Then
                        Dim worktvi As System.Windows.Controls.TreeViewItem
                        worktvi = CType(tvCounterNew.Items(indexList), System.Windows.Controls.TreeViewItem)
                        worktvi.Items.Clear()
                        objCounter = New List(Of String)
                        objCounter.Add("Hyper-V Hypervisor Virtual Processor")
                        For Each subcounter In objCounter
                            Dim workTextBlock1 As New System.Windows.Controls.TextBlock
                            workTextBlock1.Text = subcounter
                            parentItem = New System.Windows.Controls.TreeViewItem()
                            childItem = New System.Windows.Controls.TreeViewItem()
                            parentItem.Header = workTextBlock1
                            parentItem.Visibility = System.Windows.Visibility.Visible
                            parentItem.Tag = "VM Counters"
                            parentItem.Items.Add(childItem)
                            parentItem.Margin = New Thickness(0)
                            worktvi.Items.Add(parentItem)
                        Next

                    ElseIf item = "Network" Then
                        Dim worktvi As System.Windows.Controls.TreeViewItem
                        worktvi = CType(tvCounterNew.Items(indexList), System.Windows.Controls.TreeViewItem)
                        worktvi.Items.Clear()
                        objCounter = New List(Of String)
                        objCounter.Add("Hyper-V Legacy Network Adapter")
                        objCounter.Add("Hyper-V Virtual Network Adapter")

                        For Each subcounter In objCounter
                            Dim workTextBlock1 As New System.Windows.Controls.TextBlock
                            workTextBlock1.Text = subcounter
                            parentItem = New System.Windows.Controls.TreeViewItem()
                            childItem = New System.Windows.Controls.TreeViewItem()
                            parentItem.Header = workTextBlock1
                            parentItem.Visibility = System.Windows.Visibility.Visible
                            parentItem.Tag = "VM Counters"
                            parentItem.Items.Add(childItem)
                            parentItem.Margin = New Thickness(0)
                            worktvi.Items.Add(parentItem)
                        Next

                    ElseIf item = "Storage" Then
                        Dim worktvi As System.Windows.Controls.TreeViewItem
                        worktvi = CType(tvCounterNew.Items(indexList), System.Windows.Controls.TreeViewItem)
                        worktvi.Items.Clear()
                        objCounter = New List(Of String)
                        objCounter.Add("Hyper-V Virtual Storage Device")
                        objCounter.Add("Hyper-V Virtual IDE Controller (Emulated)")

                        For Each subcounter In objCounter
                            Dim workTextBlock1 As New System.Windows.Controls.TextBlock
                            workTextBlock1.Text = subcounter
                            parentItem = New System.Windows.Controls.TreeViewItem()
                            childItem = New System.Windows.Controls.TreeViewItem()
                            parentItem.Header = workTextBlock1
                            parentItem.Visibility = System.Windows.Visibility.Visible
                            parentItem.Tag = "VM Counters"
                            parentItem.Items.Add(childItem)
                            parentItem.Margin = New Thickness(0)
                            worktvi.Items.Add(parentItem)
                        Next

                    End If


                    ' Advanced for every category so the next lookup hits the node added in the
                    ' next pass.
                    indexList = indexList + 1
                Next

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "FillCountersForVM")
        End Try
    End Sub

#End Region

End Class
