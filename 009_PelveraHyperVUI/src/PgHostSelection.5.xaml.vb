' Builds the counter-selection part of a WPF page: a tree in celeCounter listing performance
' counter categories for a host or a VM, and a list view of chosen counters backed by a
' class-level DataTable. The Fill methods clear and rebuild the tree with one node per category,
' each holding a placeholder child. The Favorites and Summary methods then append further nodes.
' ParentNode_Expanded loads real counters lazily: it picks a loader by the node's Tag string and
' records each item in AlreadyExpandedList so the item is filled once. AddVMCounterIntoListView
' replaces the CounterTable rows for SelectedHost and a VM, then redraws lstCounters through
' AddCounterToListViewFromDataTable, which also turns btnCollectData on or off. The VM Favorites
' and Summary methods index existing tree items, so the tree must already be built.
#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports Pelvera.Windows.Management
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Serialization
Imports Pelvera.Hyper_V.UI.PerfMain
Imports System.Windows.Input
Imports System.Management
Imports Pelvera.Hyper_V.CommonLib.clsConstants
Imports Pelvera.Hyper_V.Deployment
Imports System.DirectoryServices
Imports System.IO.File
Imports Hyper_V_Suite_Common
Imports System.Data
Imports System.Data.DataColumnCollection
Imports System.Data.DataViewManager
Imports System.Data.Common
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Data.EnumerableDataSource

#End Region

Partial Public Class PgHostSelection
    Inherits Page


    ''' <summary>
    ''' Adding VM -----CounterName ---   and VariableName to the listview 
    ''' </summary>
    ''' <param name="CounterList"></param>
    ''' <param name="ConnectionString"></param>
    ''' <param name="VMName"></param>
    ''' <remarks></remarks>
    Private Sub AddVMCounterIntoListView(CounterList As List(Of CounterCategoryClass), ConnectionString As String, VMName As String)
        '--To collect list of selected Counters.
        Dim SelectedObjectsList As New List(Of CounterClass)

        Dim counterResults As DataRow() = Nothing
        Dim SearchCriteria As String = ""
        Dim StringArray As String()
        Dim Column As DataColumn
        Dim Row As DataRow
        Try

            ' An empty CounterList returns without touching CounterTable or the list view, so the
            ' counters already shown stay as they are. Any exception, including one from a Nothing
            ' list, is only logged.
            If CounterList.Count <> 0 Then

                'On click search criteria is fulfilled ----add the serch result to grid
                If IsNothing(CounterTable) Then
                    ' CounterTable is a class-level table shared with the list-view refresh. It is
                    ' created on first use and kept across calls, so rows for other hosts and VMs
                    ' survive each call.
                    CounterTable = New DataTable
                End If

                'Create table only once and reuse it.
                If Not (CounterTable.Columns.Contains("HostName")) Then
                    ' Each of the five string columns is added only when missing. Their order
                    ' matters: HostName, VMName, CounterName, CounterVariable, Attributes.
                    ' Rows.Add below fills cells by position, and the display methods read cells
                    ' by index 0 to 3.
                    Column = New DataColumn
                    Column.ColumnName = "HostName"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If
                If Not (CounterTable.Columns.Contains("VMName")) Then
                    Column = New DataColumn
                    Column.ColumnName = "VMName"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If
                If Not (CounterTable.Columns.Contains("CounterName")) Then
                    Column = New DataColumn
                    Column.ColumnName = "CounterName"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If
                If Not (CounterTable.Columns.Contains("CounterVariable")) Then
                    Column = New DataColumn
                    Column.ColumnName = "CounterVariable"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If
                If Not (CounterTable.Columns.Contains("Attributes")) Then
                    Column = New DataColumn
                    Column.ColumnName = "Attributes"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If

                ' Single quotes are doubled so a quote inside a name does not end the filter
                ' literal, and Nothing becomes an empty string. For example, SelectedHost HV'01
                ' and VMName VM1 give the filter HostName ='HV''01' AND VMName ='VM1'.
                StringArray = New String() {"HostName ='", If(SelectedHost, String.Empty).Replace("'", "''"), "' AND VMName ='", If(VMName, String.Empty).Replace("'", "''"), "'"}

                '--Build filter string
                SearchCriteria = String.Concat(StringArray)

                '--Filter counter table for existing records for particular host and
                'remove them.
                counterResults = CounterTable.Select(SearchCriteria)

                'Remove all filtered rows
                If counterResults.Length > 0 Then
                    ' Select returns an array separate from the row collection, so removing each
                    ' matched row while looping over that array does not disturb the loop. This
                    ' makes each call replace the rows for this host and VM rather than append to
                    ' them.
                    For Each Row In counterResults
                        CounterTable.Rows.Remove(Row)
                    Next
                End If


                '--Add new records to grid
                For Each sCounte As CounterCategoryClass In CounterList
                    ' Values go in by position: the item's HostName, the VMName argument, the
                    ' item's CounterCategory into CounterName, the item's CounterName into
                    ' CounterVariable, and its Attributes. The display code treats an empty VMName
                    ' cell as a host-level row.
                    CounterTable.Rows.Add(sCounte.HostName, VMName, sCounte.CounterCategory, sCounte.CounterName, sCounte.Attributes)
                Next
                ''--Add counter to listview from datatable.
                AddCounterToListViewFromDataTable(CounterTable)

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddVMCounterIntoListView")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the list-view items from a given set of rows rather than the whole table. IsAdderNull
    ''' picks where the displayed name comes from: column 1 (VMName) when True, column 0 (HostName)
    ''' when False. CounterName and CounterVariable always come from columns 2 and 3.
    ''' </summary>
    Private Sub AddCounterToListViewFromDataRow(ByVal oRowColl() As DataRow, ByVal IsAdderNull As Boolean)
        Dim SelectedCounterList As New List(Of CounterClass)
        Try
            ' An empty array leaves lstCounters and btnCollectData unchanged. A Nothing array
            ' fails on Length, and that failure is only logged.
            If oRowColl.Length > 0 Then
                For iIndex As Integer = 0 To oRowColl.Length - 1
                    Dim oCounter As New CounterClass
                    'Add only if host name is null
                    If IsAdderNull Then

                        oCounter.HostName = oRowColl(iIndex)(1).ToString
                        oCounter.CounterName = oRowColl(iIndex)(2).ToString
                        oCounter.CounterVariable = oRowColl(iIndex)(3).ToString
                        SelectedCounterList.Add(oCounter)

                    Else

                        oCounter.HostName = oRowColl(iIndex)(0).ToString
                        oCounter.CounterName = oRowColl(iIndex)(2).ToString
                        oCounter.CounterVariable = oRowColl(iIndex)(3).ToString
                        SelectedCounterList.Add(oCounter)

                    End If

                    oCounter = Nothing
                Next


                ' Assigning a new list to ItemsSource swaps the whole displayed set at once.
                ' Unlike the table-based variant, this method does not change btnCollectData.
                Me.lstCounters.ItemsSource = SelectedCounterList
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddCounterToListViewFromDataRow")
        Finally
            ' The parameter is ByVal, so this clears only the local reference; the caller's array
            ' is not affected.
            oRowColl = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Add counter to listview from data table.
    ''' </summary>
    ''' <param name="Table">To get the collection of selected Counters.</param>
    ''' <remarks></remarks>
    Private Sub AddCounterToListViewFromDataTable(ByVal Table As DataTable)
        'To collect list of selected Counters.
        Dim SelectedCounterList As New List(Of CounterClass)
        Dim drCurrentRow As DataRow

        Try

            ' Every row produces exactly one item. The branch below only decides which name fills
            ' the displayed HostName.
            For Each drCurrentRow In Table.Rows
                'Add only if host name is null
                Dim oCounter As New CounterClass
                ' An empty VMName cell marks a host-level row, so the host name is shown;
                ' otherwise the VM name is shown in the same property. For example, a row HV01,
                ' empty, Memory, X displays HV01, while HV01, VM1, Memory, X displays VM1. A
                ' DBNull cell also converts to an empty string here.
                If String.IsNullOrEmpty(drCurrentRow(1).ToString) Then
                    oCounter.HostName = drCurrentRow(0).ToString
                    oCounter.CounterName = drCurrentRow(2).ToString
                    oCounter.CounterVariable = drCurrentRow(3).ToString
                    SelectedCounterList.Add(oCounter)

                Else

                    oCounter.HostName = drCurrentRow(1).ToString
                    oCounter.CounterName = drCurrentRow(2).ToString
                    oCounter.CounterVariable = drCurrentRow(3).ToString
                    SelectedCounterList.Add(oCounter)

                End If

            Next
            Me.lstCounters.ItemsSource = SelectedCounterList
            ' Collect is enabled only while at least one counter is listed. An empty table
            ' therefore clears the list and also disables the button.
            If Me.lstCounters.Items.Count > 0 Then
                Me.btnCollectData.IsEnabled = True
            Else
                Me.btnCollectData.IsEnabled = False
            End If


        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddCounterToListViewFromDataTable")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds celeCounter as the host's category tree. Each category becomes a top-level node
    ''' tagged Host Counters with one placeholder child. The placeholder gives the node an expander,
    ''' so ParentNode_Expanded can fill it on first expansion; counters are then fetched for
    ''' SelectedHost.
    ''' </summary>
    Private Sub FillCountersForHost(ByVal HostName As String, ByVal ListofCounterCategory As List(Of String))

        Dim parentTextBlock As TextBlock
        Dim ParentNode As TreeViewItem = Nothing
        Dim TempNode As TreeViewItem = Nothing
        Dim ltPStrings As List(Of String) = New List(Of String)
        Dim Indexing As Integer = 0
        Try

            '----------avoid duplication of namespace name----------
            ltPStrings.Add("Hyper-V Hypervisor Logical Processor")
            ltPStrings.Add("Hyper-V Hypervisor Root Virtual Processor")
            ltPStrings.Add("Processor")

            ' An empty category list exits before the tree is cleared, so the previous tree stays
            ' in place and no handler is added.
            If ListofCounterCategory.Count <> 0 Then

                'To Expand Subnodes under TreeView.
                Me.celeCounter.AddHandler(TreeViewItem.ExpandedEvent, New System.Windows.RoutedEventHandler(AddressOf ParentNode_Expanded))
                ' Clearing first keeps Indexing equal to the position of the node added in the
                ' current iteration. The Processor branch relies on this to find the node it just
                ' added.
                Me.celeCounter.Items.Clear()
                For Each CategoryName As String In ListofCounterCategory
                    ' Network and Storage are shown under the host counter-set names Network
                    ' Interface and LogicalDisk. ParentNode_Expanded later passes the header text
                    ' as the category to load.
                    If CategoryName = "Network" Then

                        parentTextBlock = New TextBlock
                        parentTextBlock.Text = "Network Interface"
                        ParentNode = New TreeViewItem
                        TempNode = New TreeViewItem
                        ParentNode.Header = parentTextBlock
                        ParentNode.Visibility = System.Windows.Visibility.Visible
                        ParentNode.Tag = "Host Counters"
                        ParentNode.Items.Add(TempNode)
                        ParentNode.Margin = New Thickness(4)

                        Me.celeCounter.Items.Add(ParentNode)

                    ElseIf CategoryName = "Storage" Then

                        parentTextBlock = New TextBlock
                        parentTextBlock.Text = "LogicalDisk"
                        ParentNode = New TreeViewItem
                        TempNode = New TreeViewItem
                        ParentNode.Header = parentTextBlock
                        ParentNode.Visibility = System.Windows.Visibility.Visible
                        ParentNode.Tag = "Host Counters"
                        ParentNode.Items.Add(TempNode)
                        ParentNode.Margin = New Thickness(4)
                        Me.celeCounter.Items.Add(ParentNode)
                    ElseIf CategoryName = "Processor" Then
                        '----adding child for processor
                        parentTextBlock = New TextBlock
                        parentTextBlock.Text = "Processor"
                        ParentNode = New TreeViewItem
                        TempNode = New TreeViewItem
                        ParentNode.Header = parentTextBlock
                        ParentNode.Visibility = System.Windows.Visibility.Visible
                        ParentNode.Tag = "Host Counters"
                        ParentNode.Items.Add(TempNode)
                        ParentNode.Margin = New Thickness(4)
                        Me.celeCounter.Items.Add(ParentNode)

                        '----assign the new ParentNode to Add tempnode
                        Dim htttp As TreeViewItem = DirectCast(celeCounter.Items(Indexing), TreeViewItem)
                        ' The Processor node's placeholder is dropped and replaced by three real
                        ' sub-nodes, so expanding the Processor node itself loads nothing. Each
                        ' sub-node keeps its own placeholder so it can be filled lazily.
                        htttp.Items.Clear()

                        For Each ProcessorCategory As String In ltPStrings
                            Dim parentTextBlo As TextBlock = New TextBlock
                            parentTextBlo.Text = ProcessorCategory
                            ' ParentNode_Expanded checks this TextBlock tag to load these
                            ' sub-nodes with the processor flag. The top-level Processor node
                            ' carries no such tag and is skipped there.
                            parentTextBlo.Tag = "Processor"
                            Dim ParentNod As TreeViewItem = New TreeViewItem
                            Dim TempNod As TreeViewItem = New TreeViewItem
                            ParentNod.Header = parentTextBlo
                            ParentNod.Visibility = System.Windows.Visibility.Visible
                            ParentNod.Tag = "Host Counters"
                            ParentNod.Items.Add(TempNod)
                            ParentNod.Margin = New Thickness(0)
                            htttp.Items.Add(ParentNod)

                        Next

                    Else
                        parentTextBlock = New TextBlock
                        parentTextBlock.Text = CategoryName
                        ParentNode = New TreeViewItem
                        TempNode = New TreeViewItem
                        ParentNode.Header = parentTextBlock
                        ParentNode.Visibility = System.Windows.Visibility.Visible
                        ParentNode.Tag = "Host Counters"
                        ParentNode.Items.Add(TempNode)
                        ParentNode.Margin = New Thickness(4)
                        Me.celeCounter.Items.Add(ParentNode)

                    End If
                    ' Incremented once per category, matching the single top-level node added in
                    ' each iteration.
                    Indexing += 1
                Next

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "FillCountersForHost")
        Finally

            ltPStrings.Clear()
            ltPStrings = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends a Favorites node tagged Host Favourite Counters after whatever the tree already
    ''' holds, without clearing it. Expanding the node fills it with fixed host categories. There is
    ''' no Try block here, so failures reach the caller.
    ''' </summary>
    Private Sub AddFavTreeForHost(ByVal HostName As String)

        Dim txtBlockheader As TextBlock
        Dim ParentNodecounter As TreeViewItem = Nothing
        Dim TempNodecounter As TreeViewItem = Nothing

        ParentNodecounter = New TreeViewItem
        ' AddHandler runs again on every call. The AlreadyExpandedList check in the handler stops
        ' an item that is already recorded from loading a second time.
        Me.celeCounter.AddHandler(TreeViewItem.ExpandedEvent, New System.Windows.RoutedEventHandler(AddressOf ParentNode_Expanded))


        txtBlockheader = New TextBlock
        txtBlockheader.Text = "Favorites"
        ParentNodecounter = New TreeViewItem
        TempNodecounter = New TreeViewItem
        ParentNodecounter.Header = txtBlockheader
        ParentNodecounter.Visibility = System.Windows.Visibility.Visible
        ParentNodecounter.Tag = "Host Favourite Counters"
        ParentNodecounter.Items.Add(TempNodecounter)
        ParentNodecounter.Margin = New Thickness(4)
        Me.celeCounter.Items.Add(ParentNodecounter)

    End Sub

    ''' <summary>
    ''' Appends a Favorites node tagged VM Favourite Counters. Expanding it loads four fixed Hyper-V
    ''' VM counter sets.
    ''' </summary>
    Private Sub AddFavTreeForVM(ByVal VMName As String)

        Dim txtBlockheader As TextBlock
        Dim ParentNodecounter As TreeViewItem = Nothing
        Dim TempNodecounter As TreeViewItem = Nothing

        Dim Indexing As Integer = 3

        ' Reading item 3 requires celeCounter to hold at least four items, with a TreeViewItem at
        ' that position. Otherwise the index or the cast throws, and with no Try here the
        ' exception reaches the caller.
        Dim hill As TreeViewItem = DirectCast(celeCounter.Items(Indexing), TreeViewItem)
        ParentNodecounter = New TreeViewItem
        Me.celeCounter.AddHandler(TreeViewItem.ExpandedEvent, New System.Windows.RoutedEventHandler(AddressOf ParentNode_Expanded))


        txtBlockheader = New TextBlock
        txtBlockheader.Text = "Favorites"
        ParentNodecounter = New TreeViewItem
        TempNodecounter = New TreeViewItem
        ParentNodecounter.Header = txtBlockheader
        ParentNodecounter.Visibility = System.Windows.Visibility.Visible
        ParentNodecounter.Tag = "VM Favourite Counters"
        ParentNodecounter.Items.Add(TempNodecounter)
        ParentNodecounter.Margin = New Thickness(4)
        Me.celeCounter.Items.Add(ParentNodecounter)

    End Sub

    ''' <summary>
    ''' Appends a VM Summary node tagged VM Summary Counter. Expanding it fills the node through the
    ''' two-argument favourite loader.
    ''' </summary>
    Private Sub AddSummaryTreeForVM(ByVal VMName As String)

        Dim txtBlockheader As TextBlock
        Dim ParentNodecounter As TreeViewItem = Nothing
        Dim TempNodecounter As TreeViewItem = Nothing

        Dim Indexing As Integer = 2

        ' Same precondition as the VM favourites, but for index 2: the tree needs at least three
        ' items with a TreeViewItem there, or this throws to the caller.
        Dim hill As TreeViewItem = DirectCast(celeCounter.Items(Indexing), TreeViewItem)
        ParentNodecounter = New TreeViewItem
        Me.celeCounter.AddHandler(TreeViewItem.ExpandedEvent, New System.Windows.RoutedEventHandler(AddressOf ParentNode_Expanded))


        txtBlockheader = New TextBlock
        txtBlockheader.Text = "VM Summary"
        ParentNodecounter = New TreeViewItem
        TempNodecounter = New TreeViewItem
        ParentNodecounter.Header = txtBlockheader
        ParentNodecounter.Visibility = System.Windows.Visibility.Visible
        ParentNodecounter.Tag = "VM Summary Counter"
        ParentNodecounter.Items.Add(TempNodecounter)
        ParentNodecounter.Margin = New Thickness(4)
        Me.celeCounter.Items.Add(ParentNodecounter)

    End Sub


    ''' <summary>
    ''' Rebuilds celeCounter as the VM's category tree, with every node tagged VM Counters. Memory,
    ''' Processor, Network and Storage get fixed Hyper-V counter-set sub-nodes immediately. Any
    ''' other category keeps a placeholder and is loaded on expansion.
    ''' </summary>
    Private Sub FillCountersForVM(ByVal VMName As String, ByVal ListofCounterCategory As List(Of String))

        Dim parentTextBlock As TextBlock
        Dim ParentNode As TreeViewItem = Nothing
        Dim TempNode As TreeViewItem = Nothing
        Dim ltPStrings As List(Of String)
        Dim Indexing As Integer = 0
        Try
            If ListofCounterCategory.Count <> 0 Then

                'To Expand Subnodes under TreeView.
                Me.celeCounter.AddHandler(TreeViewItem.ExpandedEvent, New System.Windows.RoutedEventHandler(AddressOf ParentNode_Expanded))
                ' As in the host version, the tree is cleared only for a non-empty list, and
                ' clearing keeps Indexing aligned with the node just added.
                Me.celeCounter.Items.Clear()


                For Each CategoryName As String In ListofCounterCategory


                    '-------adding RememberStrings ---- in normal scenario------
                    parentTextBlock = New TextBlock
                    parentTextBlock.Text = CategoryName
                    ParentNode = New TreeViewItem
                    TempNode = New TreeViewItem
                    ParentNode.Header = parentTextBlock
                    ParentNode.Visibility = System.Windows.Visibility.Visible
                    ' Top-level VM nodes are created already expanded and without the 4-unit
                    ' margin used in the host tree.
                    ParentNode.IsExpanded = True
                    ParentNode.Tag = "VM Counters"
                    ParentNode.Items.Add(TempNode)
                    Me.celeCounter.Items.Add(ParentNode)
                    '--------------------------------------


                    '----adding Namespace for memory and Processor -------
                    If CategoryName = "Memory" Then
                        '----assign the new ParentNode to Add tempnode
                        Dim htttp As TreeViewItem = DirectCast(celeCounter.Items(Indexing), TreeViewItem)
                        ' Removing the placeholder before adding sub-nodes means the category node
                        ' shows only its named counter sets.
                        htttp.Items.Clear()

                        ltPStrings = New List(Of String)

                        ltPStrings.Add("Hyper-V Hypervisor Partition")
                        ltPStrings.Add("Hyper-V VM Vid Partition")
                        ltPStrings.Add("Hyper-V Dynamic Memory VM")

                        ' Each sub-node carries its own placeholder and the VM Counters tag. On
                        ' expansion, the handler takes the sub-node's header as the category and
                        ' the header of its parent category node as the VM name argument.
                        For Each ppStrings As String In ltPStrings

                            Dim parentTextBlo As TextBlock = New TextBlock
                            parentTextBlo.Text = ppStrings
                            Dim ParentNod As TreeViewItem = New TreeViewItem
                            Dim TempNod As TreeViewItem = New TreeViewItem
                            ParentNod.Header = parentTextBlo
                            ParentNod.Visibility = System.Windows.Visibility.Visible
                            ParentNod.Tag = "VM Counters"
                            ParentNod.Items.Add(TempNod)
                            ParentNod.Margin = New Thickness(0)
                            htttp.Items.Add(ParentNod)

                        Next

                    ElseIf CategoryName = "Processor" Then
                        '----assign the new ParentNode to Add tempnode
                        Dim htttp As TreeViewItem = DirectCast(celeCounter.Items(Indexing), TreeViewItem)
                        htttp.Items.Clear()

                        ltPStrings = New List(Of String)

                        ltPStrings.Add("Hyper-V Hypervisor Virtual Processor")

                        For Each ppStrings As String In ltPStrings

                            Dim parentTextBlo As TextBlock = New TextBlock
                            parentTextBlo.Text = ppStrings
                            Dim ParentNod As TreeViewItem = New TreeViewItem
                            Dim TempNod As TreeViewItem = New TreeViewItem
                            ParentNod.Header = parentTextBlo
                            ParentNod.Visibility = System.Windows.Visibility.Visible
                            ParentNod.Tag = "VM Counters"
                            ParentNod.Items.Add(TempNod)
                            ParentNod.Margin = New Thickness(0)
                            htttp.Items.Add(ParentNod)

                        Next

                    ElseIf CategoryName = "Network" Then
                        '----assign the new ParentNode to Add tempnode
                        Dim htttp As TreeViewItem = DirectCast(celeCounter.Items(Indexing), TreeViewItem)
                        htttp.Items.Clear()

                        ltPStrings = New List(Of String)
                        ltPStrings.Add("Hyper-V Legacy Network Adapter")
                        ltPStrings.Add("Hyper-V Virtual Network Adapter")
                        For Each ppStrings As String In ltPStrings
                            Dim parentTextBlo As TextBlock = New TextBlock
                            parentTextBlo.Text = ppStrings
                            Dim ParentNod As TreeViewItem = New TreeViewItem
                            Dim TempNod As TreeViewItem = New TreeViewItem
                            ParentNod.Header = parentTextBlo
                            ParentNod.Visibility = System.Windows.Visibility.Visible
                            ParentNod.Tag = "VM Counters"
                            ParentNod.Items.Add(TempNod)
                            ParentNod.Margin = New Thickness(0)
                            htttp.Items.Add(ParentNod)
                        Next

                    ElseIf CategoryName = "Storage" Then

                        '----assign the new ParentNode to Add tempnode
                        Dim htttp As TreeViewItem = DirectCast(celeCounter.Items(Indexing), TreeViewItem)
                        htttp.Items.Clear()
                        ltPStrings = New List(Of String)
                        ltPStrings.Add("Hyper-V Virtual Storage Device")
                        ltPStrings.Add("Hyper-V Virtual IDE Controller (Emulated)")
                        For Each ppStrings As String In ltPStrings
                            Dim parentTextBlo As TextBlock = New TextBlock
                            parentTextBlo.Text = ppStrings
                            Dim ParentNod As TreeViewItem = New TreeViewItem
                            Dim TempNod As TreeViewItem = New TreeViewItem
                            ParentNod.Header = parentTextBlo
                            ParentNod.Visibility = System.Windows.Visibility.Visible
                            ParentNod.Tag = "VM Counters"
                            ParentNod.Items.Add(TempNod)
                            ParentNod.Margin = New Thickness(0)
                            htttp.Items.Add(ParentNod)
                        Next
                    End If
                    ' Incremented for every category, including those without sub-nodes, so
                    ' Indexing always points at the node added in this iteration.
                    Indexing += 1
                Next

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "FillCountersForVM")
        End Try
    End Sub
    ''' <summary>
    ''' Handles the bubbling TreeViewItem.Expanded event for every node in celeCounter and
    ''' dispatches on the expanded item's Tag string. The node-building methods and this handler
    ''' must therefore use exactly the same Tag texts.
    ''' </summary>
    Private Sub ParentNode_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)


        ''--To fill child nodes when Parent Node is Expanded,
        ''Collecting Current selected node and Build child node using it.
        Dim DocumentModselectedItem As New TreeViewItem
        Dim CounetrCategoryName As String = ""
        Dim VMName As String = ""

        Try

            ' OriginalSource is the item that was actually expanded, not celeCounter. A source
            ' that is not a TreeViewItem throws, and the exception is only logged.
            DocumentModselectedItem = e.OriginalSource
            ' Each item loads at most once. It is recorded before loading, so collapsing and
            ' re-expanding does nothing, and a load that throws is not retried. Exit Sub still
            ' runs the Finally block.
            If AlreadyExpandedList.Contains(DocumentModselectedItem) Then
                Exit Sub
            Else

                ' The wait cursor is set only for a new load. It is reset both at the end and in
                ' Finally, so an exception cannot leave it in place.
                System.Windows.Input.Mouse.OverrideCursor = Input.Cursors.Wait
                AlreadyExpandedList.Add(DocumentModselectedItem)

                Dim txtBlock As TextBlock
                If DocumentModselectedItem.Tag = "Host Counters" Then
                    txtBlock = New TextBlock
                    txtBlock = DirectCast(DocumentModselectedItem.Header, TextBlock)
                    CounetrCategoryName = txtBlock.Text
                    'Fills host counter into tree
                    If CounetrCategoryName = "Processor" Or txtBlock.Tag = "Processor" Then
                        ' Only the three processor sub-nodes pass this check; they send their
                        ' header as the category and Processor as the extra argument. The
                        ' top-level Processor node was filled when it was built, so expanding it
                        ' loads nothing.
                        If txtBlock.Tag = "Processor" Then
                            GetPerformanceCounterForHost(SelectedHost, CounetrCategoryName, DocumentModselectedItem, txtBlock.Tag)
                        End If

                    Else
                        ' Other host nodes pass their header text, such as Network Interface or
                        ' LogicalDisk, with an empty extra argument.
                        GetPerformanceCounterForHost(SelectedHost, CounetrCategoryName, DocumentModselectedItem, "")
                    End If

                ElseIf DocumentModselectedItem.Tag = "VM Counters" Then
                    txtBlock = New TextBlock
                    txtBlock = DirectCast(DocumentModselectedItem.Header, TextBlock)
                    CounetrCategoryName = txtBlock.Text

                    Dim touy As TreeViewItem
                    ' The VM name argument is the header of the expanded item's logical parent.
                    ' The item must sit under a TreeViewItem with a TextBlock header, or the cast
                    ' fails and is logged.
                    touy = DirectCast(DocumentModselectedItem.Parent, TreeViewItem)
                    txtBlock = New TextBlock
                    txtBlock = DirectCast(touy.Header, TextBlock)
                    VMName = txtBlock.Text

                    GetPerformanceCounterForVM(SelectedHost, CounetrCategoryName, VMName, DocumentModselectedItem)

                ElseIf DocumentModselectedItem.Tag = "Host Favourite Counters" Then
                    'Fills host counter into tree
                    DocumentModselectedItem.Items.Clear()
                    ' Unlike the category branches, the favourites branches clear the placeholder
                    ' here before loading. The loader then runs once per fixed host category,
                    ' adding into the same node.
                    Dim ListOFHostFAv As New List(Of String)
                    ListOFHostFAv.Add("Memory")
                    ListOFHostFAv.Add("Hyper-V Hypervisor Logical Processor")
                    ListOFHostFAv.Add("Network Interface")
                    ListOFHostFAv.Add("LogicalDisk")

                    For Each HostFavCategory As String In ListOFHostFAv

                        GetFavouritePerformanceCounterForHost(SelectedHost, DocumentModselectedItem, HostFavCategory)

                    Next
                ElseIf DocumentModselectedItem.Tag = "VM Favourite Counters" Then
                    'Fills VM counter into tree
                    DocumentModselectedItem.Items.Clear()
                    ' Four fixed VM counter sets are loaded into the Favorites node, each one for
                    ' SelectedHost.
                    Dim ListOFVmFAv As New List(Of String)
                    ListOFVmFAv.Add("Hyper-V Hypervisor Partition")
                    ListOFVmFAv.Add("Hyper-V Hypervisor Virtual Processor")
                    ListOFVmFAv.Add("Hyper-V Virtual Network Adapter")
                    ListOFVmFAv.Add("Hyper-V Virtual Storage Device")

                    For Each VMFavCategory As String In ListOFVmFAv

                        GetFavouritePerformanceCounterForVM(SelectedHost, DocumentModselectedItem, VMFavCategory)

                    Next
                ElseIf DocumentModselectedItem.Tag = "VM Summary Counter" Then

                    DocumentModselectedItem.Items.Clear()
                    ' Uses the two-argument host favourite loader, after the placeholder has been
                    ' cleared.
                    GetFavouritePerformanceCounterForHost(SelectedHost, DocumentModselectedItem)
                End If
            End If
            System.Windows.Input.Mouse.OverrideCursor = Nothing
        Catch Excep As Exception
            WriteToLog(Err.Number, Excep.Message, "Data Collector", "ParentNode_Expanded")
        Finally
            System.Windows.Input.Mouse.OverrideCursor = Nothing
        End Try
    End Sub

End Class
