' Builds the counter-selection side of a live monitoring window for a Hyper-V host, where a tree
' of counter groups is filled lazily as nodes expand and chosen counters are kept in a DataTable
' shown in a list view. A single routed Expanded handler on the tree reads each expanded node's
' Tag to decide which loader fills it, and each node is loaded only once. Host and VM counter
' lists are merged into CounterTable by deleting the previous rows for the same host or VM and
' adding the new set. After each merge the whole table is rebuilt into list items, and the save
' button is enabled only while the list has items. SelectedHost must be set before any node
' expands, because every loader and the VM row filter read it.
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Management
Imports System.Data
Imports Hyper_V_Suite_Common
Imports Pelvera.Hyper_V.Helper
Imports Pelvera.Hyper_V.DataLayer
Imports Pelvera.Hyper_V.TaskScheduler
Imports Pelvera.Hyper_V.Controls.Remoting
Imports System.Net.Mail
Imports System.Threading.Thread
Imports System.Security.Permissions


Partial Public Class LiveWindow
    Inherits Window

    ''' <summary>
    ''' Host that every expansion loads counters for; the VM merge also uses it, instead of its own
    ''' argument, to find the rows it replaces.
    ''' </summary>
    Public SelectedHost As String

    Private Sub AddVMSummaryNode(ByVal HostName As String)
        Dim vmNode, dummyNode As TreeViewItem
        Dim summaryNode As TreeViewItem = Nothing
        dummyNode = Nothing
        ' Indexing the third top-level item throws if the tree holds fewer than three items, and
        ' that exception is not caught here.
        vmNode = CType(tvCounterNew.Items(2), TreeViewItem)
        summaryNode = New TreeViewItem()
        ' Removing the handler before adding it keeps one subscription on the tree, so calling
        ' this method again does not make ParentNode_Expanded run twice per expansion.
        tvCounterNew.RemoveHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
        tvCounterNew.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
        Dim header As New TextBlock()
        header.Text = "VM Summary"
        summaryNode = New TreeViewItem()
        ' The placeholder child makes the node show an expander even though it has no real items
        ' yet; the summary loader clears it before adding the real items.
        dummyNode = New TreeViewItem()
        summaryNode.Header = header
        summaryNode.Visibility = Visibility.Visible
        ' ParentNode_Expanded matches this exact Tag string to send the node to
        ' GetSummaryInformationForVM.
        summaryNode.Tag = "VM Summary Counter"
        summaryNode.Items.Add(dummyNode)
        summaryNode.Margin = New Thickness(4)
        tvCounterNew.Items.Add(summaryNode)
    End Sub

    Private Sub ParentNode_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim CounterCategory, VMName As String
        Dim ExpandedNode As New TreeViewItem
        CounterCategory = ""
        VMName = ""
        Try
            ' Expanded is a bubbling routed event handled on the tree, so OriginalSource
            ' identifies the item that actually expanded rather than an ancestor the event passed
            ' through.
            ExpandedNode = CType(e.OriginalSource, TreeViewItem)
            ' A node is loaded only on its first expansion; collapsing and expanding it again
            ' reuses the items already built.
            If AlreadyExpandedList.Contains(ExpandedNode) Then
                Exit Sub
            End If
            Mouse.OverrideCursor = Cursors.Wait
            AlreadyExpandedList.Add(ExpandedNode)
            Dim header As TextBlock
            ' The Tag comparisons on Object values are late-bound string comparisons, and a Tag
            ' that matches no branch leaves the node unchanged.
            If ExpandedNode.Tag = "Host Counters" Then
                header = New TextBlock
                header = CType(ExpandedNode.Header, TextBlock)
                CounterCategory = header.Text
                ' A node whose header text is "Processor" but whose header Tag is not "Processor"
                ' loads nothing, while any other category loads with an empty fourth argument.
                If CounterCategory = "Processor" Or header.Tag = "Processor" Then
                    If header.Tag = "Processor" Then
                        GetPerformanceCounterForHost(SelectedHost, CounterCategory, ExpandedNode, CStr(header.Tag))
                    End If
                Else
                    GetPerformanceCounterForHost(SelectedHost, CounterCategory, ExpandedNode, "")
                End If
            ElseIf ExpandedNode.Tag = "VM Counters" Then
                header = New TextBlock
                header = CType(ExpandedNode.Header, TextBlock)
                CounterCategory = header.Text
                ' The VM name comes from the parent node's header, so a VM counter node must sit
                ' directly under a node whose header is a TextBlock holding the VM name, or the
                ' cast throws and the error is logged.
                Dim parentNode As TreeViewItem = CType(ExpandedNode.Parent, TreeViewItem)
                header = New TextBlock
                header = CType(parentNode.Header, TextBlock)
                VMName = header.Text
                GetPerformanceCounterForVM(SelectedHost, CounterCategory, VMName, ExpandedNode)
            ElseIf ExpandedNode.Tag = "Host Favourite Counters" Then
                ' Clearing the items first removes the placeholder child before each fixed
                ' favourite category adds its counters to the same node.
                ExpandedNode.Items.Clear()
                Dim HostFavourites As New List(Of String)
                HostFavourites.Add("Memory")
                HostFavourites.Add("Hyper-V Hypervisor Logical Processor")
                HostFavourites.Add("Network Interface")
                HostFavourites.Add("LogicalDisk")
                For Each favouriteCategory As String In HostFavourites
                    GetFavouritePerformanceCounterForHost(SelectedHost, ExpandedNode, favouriteCategory)
                Next
            ElseIf ExpandedNode.Tag = "VM Favourite Counters" Then
                ExpandedNode.Items.Clear()
                Dim VMFavourites As New List(Of String)
                VMFavourites.Add("Hyper-V Hypervisor Partition")
                VMFavourites.Add("Hyper-V Hypervisor Virtual Processor")
                VMFavourites.Add("Hyper-V Virtual Network Adapter")
                VMFavourites.Add("Hyper-V Virtual Storage Device")
                For Each favouriteCategory As String In VMFavourites
                    GetFavouritePerformanceCounterForVM(SelectedHost, ExpandedNode, favouriteCategory)
                Next
            ElseIf ExpandedNode.Tag = "VM Summary Counter" Then
                ExpandedNode.Items.Clear()
                GetSummaryInformationForVM(SelectedHost, ExpandedNode)
            End If
            Mouse.OverrideCursor = Nothing
        Catch ex As Exception
            ' Any failure is logged with the module label "Data Collector", and the Finally block
            ' still restores the cursor.
            WriteToLog(Err.Number, ex.Message, "Data Collector", "ParentNode_Expanded")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds one checkbox row per fixed summary metric under the given node. Each checkbox starts
    ''' checked when a counter with the same name as its label is already selected.
    ''' </summary>
    Private Sub GetSummaryInformationForVM(ByVal HostName As String, ByVal ParentNode As TreeViewItem)
        Dim chkCounter As CheckBox
        Dim counterPanel As StackPanel
        Dim counterNode As TreeViewItem
        Dim SummaryCounters As New Dictionary(Of String, String)
        Dim SelectedCounters As Object
        Try
            ' The keys are the labels shown and matched against selected counters, and the values
            ' name the group written into each checkbox Tag; Add throws on a duplicate key, so
            ' each label appears once.
            SummaryCounters.Add("CPU Usage %", "Processor")
            SummaryCounters.Add("Start Up Memory (MB)", "Memory")
            SummaryCounters.Add("Minimum Memory (MB)", "Memory")
            SummaryCounters.Add("Maximum Memory (MB)", "Memory")
            SummaryCounters.Add("Assigned Memory (MB)", "Memory")
            SummaryCounters.Add("Memory Demand (MB)", "Memory")
            SummaryCounters.Add("Maximum Disk Size (GB)", "Hard Disk")
            SummaryCounters.Add("Current Disk Size (GB)", "Hard Disk")
            For Each SummaryItem As KeyValuePair(Of String, String) In SummaryCounters
                counterPanel = New StackPanel
                counterPanel.Orientation = Orientation.Horizontal
                chkCounter = New CheckBox
                Try
                    ' SelectedCounters is typed Object, so the Count call that follows is resolved
                    ' late-bound at run time.
                    SelectedCounters = lstCounterCategory.Where(Function(counter) counter.CounterName = SummaryItem.Key).ToList()
                    If SelectedCounters.count > 0 Then
                        chkCounter.IsChecked = True
                    End If
                Catch ex As Exception
                    WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetSummaryInformationForVM")
                End Try
                ' Handlers are attached after IsChecked is set, so pre-checking a box does not
                ' raise Counter_Checked.
                AddHandler chkCounter.Checked, AddressOf Counter_Checked
                AddHandler chkCounter.Unchecked, AddressOf Counter_Unchecked
                chkCounter.Content = SummaryItem.Key
                ' For example, host HV01 and group Memory give the Tag "VM Summary |HV01|Memory|
                ' ", with pipe-separated fields and a last field holding only a space.
                chkCounter.Tag = "VM Summary |" & HostName & "|" & SummaryItem.Value & "| "
                chkCounter.Margin = New Thickness(4)
                counterPanel.Children.Add(chkCounter)
                counterNode = New TreeViewItem
                counterNode.Header = counterPanel
                counterNode.Margin = New Thickness(4)
                ParentNode.Items.Add(counterNode)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetSummaryInformationForVM")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces this host's host-level rows in CounterTable with the given list and refreshes the
    ''' list view. An empty list changes nothing, so the existing rows and the view stay as they
    ''' are.
    ''' </summary>
    Private Sub AddCounterIntoListview(ByVal lstCounterCategory As List(Of CounterCategoryClass), ByVal HostName As String)
        Dim lstCounter As New List(Of CounterClass)
        Dim rowsToDelete As DataRow() = Nothing
        Dim FilterExpression As String = ""
        Dim RowsToRemove As DataRow() = Nothing
        Try
            If lstCounterCategory.Count <> 0 Then
                ' The table is created on first use and the five string columns are added only
                ' when missing, so on a new table the column order is the order of these checks.
                If IsNothing(Me.CounterTable) Then
                    Me.CounterTable = New DataTable()
                End If

                If Not Me.CounterTable.Columns.Contains("HostName") Then
                    Dim dc As New DataColumn
                    dc.ColumnName = "HostName"
                    dc.DataType = Type.GetType("System.String")
                    Me.CounterTable.Columns.Add(dc)
                End If

                If Not Me.CounterTable.Columns.Contains("VMName") Then
                    Dim dc As New DataColumn
                    dc.ColumnName = "VMName"
                    dc.DataType = Type.GetType("System.String")
                    Me.CounterTable.Columns.Add(dc)
                End If

                If Not Me.CounterTable.Columns.Contains("CounterName") Then
                    Dim dc As New DataColumn
                    dc.ColumnName = "CounterName"
                    dc.DataType = Type.GetType("System.String")
                    Me.CounterTable.Columns.Add(dc)
                End If

                If Not Me.CounterTable.Columns.Contains("CounterVariable") Then
                    Dim dc As New DataColumn
                    dc.ColumnName = "CounterVariable"
                    dc.DataType = Type.GetType("System.String")
                    Me.CounterTable.Columns.Add(dc)
                End If

                If Not Me.CounterTable.Columns.Contains("Attributes") Then
                    Dim dc As New DataColumn
                    dc.ColumnName = "Attributes"
                    dc.DataType = Type.GetType("System.String")
                    Me.CounterTable.Columns.Add(dc)
                End If

                ' Doubling single quotes escapes them for the DataTable.Select expression, so a
                ' host named O'Hara becomes 'O''Hara'. Host-level rows are the ones stored with an
                ' empty VMName.
                FilterExpression = "HostName ='" + Replace(HostName, "'", "''") + "' AND VMName ='" + String.Empty + "'"
                rowsToDelete = Me.CounterTable.Select(FilterExpression)   ' selecting rows matching filter

                If rowsToDelete.Length > 0 Then  ' check there is rows for remove
                    For Each rowToRemove As DataRow In rowsToDelete
                        Me.CounterTable.Rows.Remove(rowToRemove)   ' removing rows
                    Next
                End If


                For Each counterCategory As CounterCategoryClass In lstCounterCategory
                    ' Rows.Add fills columns by position: the category goes into the CounterName
                    ' column and the counter's name into CounterVariable, while the host comes
                    ' from each item and not from the HostName argument.
                    Me.CounterTable.Rows.Add(counterCategory.HostName, "", counterCategory.CounterCategory, counterCategory.CounterName, counterCategory.Attributes)
                Next
                AddCounterToListViewFromDataTable(Me.CounterTable)
            End If
          
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddCounterIntoListview")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces one VM's rows in CounterTable with the given list and refreshes the list view; an
    ''' empty list changes nothing.
    ''' </summary>
    Private Sub AddVMCounterIntoListView(ByVal lstCounterCategory As List(Of CounterCategoryClass), ByVal HostName As String, VMName As String)
        Dim lstCounter As New List(Of CounterClass)
        Dim rowsToDelete As DataRow() = Nothing
        Dim FilterExpression As String = ""
        Dim RowsToRemove As DataRow() = Nothing
        Try
            If lstCounterCategory.Count <> 0 Then
                If IsNothing(Me.CounterTable) Then
                    Me.CounterTable = New DataTable()
                End If

                If Not Me.CounterTable.Columns.Contains("HostName") Then
                    Dim dc As New DataColumn
                    dc.ColumnName = "HostName"
                    dc.DataType = Type.GetType("System.String")
                    Me.CounterTable.Columns.Add(dc)
                End If
                If Not Me.CounterTable.Columns.Contains("VMName") Then
                    Dim dc As New DataColumn
                    dc.ColumnName = "VMName"
                    dc.DataType = Type.GetType("System.String")
                    Me.CounterTable.Columns.Add(dc)
                End If

                If Not Me.CounterTable.Columns.Contains("CounterName") Then
                    Dim dc As New DataColumn
                    dc.ColumnName = "CounterName"
                    dc.DataType = Type.GetType("System.String")
                    Me.CounterTable.Columns.Add(dc)
                End If

                If Not Me.CounterTable.Columns.Contains("CounterVariable") Then
                    Dim dc As New DataColumn
                    dc.ColumnName = "CounterVariable"
                    dc.DataType = Type.GetType("System.String")
                    Me.CounterTable.Columns.Add(dc)
                End If

                If Not Me.CounterTable.Columns.Contains("Attributes") Then
                    Dim dc As New DataColumn
                    dc.ColumnName = "Attributes"
                    dc.DataType = Type.GetType("System.String")
                    Me.CounterTable.Columns.Add(dc)
                End If
                ' The rows that are removed are found by SelectedHost and the VM name, with quotes
                ' doubled for the Select expression, while the new rows take their host from each
                ' list item.
                FilterExpression = "HostName ='" + Replace(Me.SelectedHost, "'", "''") + "' AND VMName ='" + Replace(VMName, "'", "''") + "'"
                rowsToDelete = Me.CounterTable.Select(FilterExpression)   ' selecting rows matching filter

                If rowsToDelete.Length > 0 Then  ' check there is rows for remove
                    For Each rowToRemove As DataRow In rowsToDelete
                        Me.CounterTable.Rows.Remove(rowToRemove)   ' removing rows
                    Next
                End If
              

                For Each counterCategory As CounterCategoryClass In lstCounterCategory
                    Me.CounterTable.Rows.Add(counterCategory.HostName, VMName, counterCategory.CounterCategory, counterCategory.CounterName, counterCategory.Attributes)
                Next
                AddCounterToListViewFromDataTable(Me.CounterTable)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddVMCounterIntoListView")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the list view from a set of rows, with IsLocal choosing the column that supplies the
    ''' displayed host name. An empty array leaves the current ItemsSource in place.
    ''' </summary>
    Private Sub AddCounterToListViewFromDataRow(ByVal rows() As DataRow, ByVal IsLocal As Boolean)

        Dim lstCounter As New List(Of CounterClass)
        Try
            If rows.Length > 0 Then

                For i As Integer = 0 To rows.Length - 1 Step 1
                    Dim counterClass As New CounterClass
                    ' When IsLocal is true the name shown comes from column 1, the VMName column
                    ' on a table built by the merge methods, and otherwise from column 0,
                    ' HostName.
                    If IsLocal Then
                        counterClass.HostName = rows(i)(1).ToString
                        counterClass.CounterName = rows(i)(2).ToString
                        counterClass.CounterVariable = rows(i)(3).ToString
                        counterClass.Attributes = rows(i)(4).ToString
                        lstCounter.Add(counterClass)
                    Else
                        counterClass.HostName = rows(i)(0).ToString
                        counterClass.CounterName = rows(i)(2).ToString
                        counterClass.CounterVariable = rows(i)(3).ToString
                        counterClass.Attributes = rows(i)(4).ToString
                        lstCounter.Add(counterClass)
                    End If

                    counterClass = Nothing

                Next

                ' Unlike the DataTable version, this does not change whether the save button is
                ' enabled.
                lstView.ItemsSource = lstCounter
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddCounterToListViewFromDataRow")
        Finally
            ' rows is passed ByVal, so setting it to Nothing clears only the local reference and
            ' leaves the caller's array as it was.
            rows = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole list view from every row in the table, so counters for all hosts and VMs
    ''' stay visible after each merge.
    ''' </summary>
    Private Sub AddCounterToListViewFromDataTable(ByVal dtCounter As DataTable)

        Dim lstCounter As New List(Of CounterClass)
        'add into counter into listview
        Try
            For Each row As DataRow In dtCounter.Rows
                Dim counterClass As New CounterClass

                ' The displayed host name is the VM name when one is present and the host name
                ' otherwise; for example, a row ("HV01", "Web01", ...) is shown as Web01, and
                ' ("HV01", "", ...) as HV01.
                If String.IsNullOrEmpty(row(1).ToString) Then
                    counterClass.HostName = row(0).ToString
                    counterClass.CounterName = row(2).ToString
                    counterClass.CounterVariable = row(3).ToString
                    counterClass.Attributes = row(4).ToString
                    lstCounter.Add(counterClass)
                Else
                    counterClass.HostName = row(1).ToString
                    counterClass.CounterName = row(2).ToString
                    counterClass.CounterVariable = row(3).ToString
                    counterClass.Attributes = row(4).ToString
                    lstCounter.Add(counterClass)
                End If
            Next
            ' A new list replaces ItemsSource on every call, so the view never keeps items left
            ' over from an earlier call.
            lstView.ItemsSource = lstCounter

            ' Saving is possible only while at least one counter is listed; an empty table
            ' disables the button, and an exception before this point leaves its state unchanged.
            If lstView.Items.Count > 0 Then
                SaveCounterToDBtn.IsEnabled = True
            Else
                SaveCounterToDBtn.IsEnabled = False
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddCounterToListViewFromDataTable")
        End Try
    End Sub

End Class
