' Lets the user choose which performance counters to collect for each host and for the VMs listed
' under it, and keeps the choice in CounterTable. When the page loads, the combo box is filled
' from HostDomains and HostList. Picking a host or VM sets flagHost or flagVM, reloads
' lstCounterCategory from that owner's saved rows, and rebuilds a tree whose checkboxes are made
' only when a node is first expanded, either from counters read on the remote machine or from
' fixed lists. Checking a box adds a counter-and-category entry to lstCounterCategory and
' unchecking removes it, but CounterTable changes only when the add button replaces that owner's
' rows with these entries. The list view always shows the whole table, and its remove button
' deletes rows, dropping them from the working list too when they belong to the owner now shown.
Imports Hyper_V_Suite_Common.mGlob
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Class PgCounterSelection
    ''' <summary>
    ''' Most handlers pass this to WriteToLog as the module name, but several tree-building methods
    ''' log under "Data Collector", so a search of the log needs both names.
    ''' </summary>
    Public Const MODULE_NAME As String = "DataCollector-CounterSelection"
    ''' <summary>
    ''' Maps a host name to a stored credential string. AddHostIntoWindowsCredentials splits each
    ''' value on '|' and passes the first two parts to WriteCredential for the selected host, so
    ''' that host's value must hold at least two parts for the write to happen.
    ''' </summary>
    Public HostCredentials As New Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by VM name, with the VM's host as the value. LoadHost finds a host's VMs by matching
    ''' on the value. Selecting a VM looks its host up by key, which is how SelectedHost becomes the
    ''' VM's host for all VM counter work.
    ''' </summary>
    Public HostList As New Dictionary(Of String, String)
    ''' <summary>
    ''' Its keys are the hosts offered in the combo box. LoadHost is called with this dictionary
    ''' only from the Loaded event, so it must be filled before the page loads.
    ''' </summary>
    Public HostDomains As New Dictionary(Of String, String)
    Public HostCounter As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds the saved selection: one row per counter and owner, with columns HostName, VMName,
    ''' CounterName, CounterVariable and Attributes. CounterName holds the counter category and
    ''' CounterVariable the counter itself. An empty VMName marks a host row.
    ''' </summary>
    Private _CounterTable As DataTable
    Private _PerfCounterTable As DataTable
    Public DomainLst As New Dictionary(Of String, String)

    Private _SelectedHost As String
    Private _SelectedVM As String
    Private lstHost As New List(Of String)
    Private flagHost As Boolean
    Private flagVM As Boolean

    Public Property CounterTable As DataTable
        Get
            Return _CounterTable
        End Get
        Set(value As DataTable)
            _CounterTable = value
        End Set
    End Property

    Public Property PerfCounterTable As DataTable
        Get
            Return _PerfCounterTable
        End Get
        Set(value As DataTable)
            _PerfCounterTable = value
        End Set
    End Property

    ''' <summary>
    ''' For a VM selection this holds the VM's host, not the VM, because every VM counter is read
    ''' from and saved under that host.
    ''' </summary>
    Public Property SelectedHost As String
        Get
            Return _SelectedHost
        End Get
        Set(value As String)
            _SelectedHost = value
        End Set
    End Property

    ''' <summary>
    ''' Set only when a VM is picked, so it keeps its last value after the user switches to a host.
    ''' </summary>
    Public Property SelectedVM As String
        Get
            Return _SelectedVM
        End Get
        Set(value As String)
            _SelectedVM = value
        End Set
    End Property

    ''' <summary>
    ''' The working selection for the host or VM now shown in the tree. LoadCounters replaces it
    ''' with that owner's saved rows, the checkbox handlers add and remove entries, and the add
    ''' button writes it back to CounterTable. In each entry CounterName is the counter, and
    ''' CounterCategory is its category or the literal "VM Summary ".
    ''' </summary>
    Public lstCounterCategory As New List(Of CounterCategoryClass)
    ''' <summary>
    ''' Tree items whose children have already been built. ParentNode_Expanded returns early for any
    ''' item listed here, so collapsing and reopening a node keeps its checkboxes and their state
    ''' instead of querying the host again.
    ''' </summary>
    Public AlreadyExpandedList As New List(Of TreeViewItem)

#Region "Form Level Events"

    ''' <summary>
    ''' Fills the combo box, opens the page on the first host and shows any saved rows. A failure
    ''' anywhere is logged under this method's name, and the page stays as far as it got.
    ''' </summary>
    Private Sub PgCounterSelection_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            LoadHost(HostDomains)
            ' Index 2 is the first host's own entry: LoadHost puts that host's disabled "Host"
            ' header at 0 and a separator at 1.
            cboHost.SelectedIndex = 2
            ' The list view is filled from the whole table, so it covers every host and VM in it,
            ' not only the one selected.
            If Not IsNothing(CounterTable) AndAlso CounterTable.Rows.Count > 0 Then
                AddCounterToListViewFromDataTable(CounterTable)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "PgCounterSelection_Loaded")
        End Try
    End Sub
    ''' <summary>
    ''' VM names picked in the Apply To dialog. The list survives changes of selection and is
    ''' replaced only when that dialog closes. btnAddCounter_Click copies the current VM's counters
    ''' to each name in it.
    ''' </summary>
    Dim lstSelectedVM As New List(Of String)


    ''' <summary>
    ''' Loads the host and respective domain 
    ''' </summary>
    ''' <param name="Dict"></param>
    ''' <remarks></remarks>
    Private Sub LoadHost(ByVal Dict As Dictionary(Of String, String))
        Dim cbItem As ComboBoxItem
        Dim cntrHost As Integer = 0

        Try
            ' An empty dictionary leaves the combo box as it was. Otherwise its items are cleared
            ' and rebuilt host by host.
            If Dict.Count <> 0 Then
                cboHost.Items.Clear()
                ' Each host adds a block: a disabled "Host" header, a separator and the host
                ' entry. If the host has VMs, a disabled "List of VMs" header, a separator and one
                ' entry per VM follow. With HV01 (holding VM01) first and HV02 (no VMs) second,
                ' the indexes are: 0 header, 1 separator, 2 HV01, 3 VM header, 4 separator, 5
                ' VM01, 6 header, 7 separator, 8 HV02.
                For Each item As String In Dict.Keys
                    Dim lstVM As New List(Of String)
                    Dim Domain As String = ""
                    Dict.TryGetValue(item, Domain)
                    ' A VM belongs to this host when its HostList value equals the host name. The
                    ' VM name itself is the key.
                    Dim vms = From hostEntry In HostList Where hostEntry.Value = item Select hostEntry
                    For Each s As KeyValuePair(Of String, String) In vms
                        ' Blank VM names are skipped, so a host whose only entries are blank gets
                        ' no VM section.
                        If Not String.IsNullOrWhiteSpace(s.Key) Then
                            lstVM.Add(s.Key)
                        End If
                    Next

                    'add host header
                    cbItem = New ComboBoxItem
                    cbItem.Content = "Host"
                    ' Headers are disabled so they cannot be picked. Only entries carrying a
                    ' "Host" or "VM" Tag lead to counters being loaded.
                    cbItem.IsEnabled = False
                    cbItem.Foreground = Brushes.Black
                    cbItem.FontWeight = FontWeights.Bold
                    cboHost.Items.Add(cbItem)

                    'add host seperator
                    Dim SeparatorControl As Separator
                    SeparatorControl = New Separator
                    SeparatorControl.Background = Brushes.Black
                    cboHost.Items.Add(SeparatorControl)

                    'add host 
                    With cboHost.Items
                        cbItem = New ComboBoxItem
                        ' cboHost_SelectionChanged reads the Tag, not the text, to tell a host
                        ' from a VM. The content is the name it then uses.
                        cbItem.Tag = "Host"
                        cbItem.Content = item
                        .Add(cbItem)
                    End With
                    If lstVM.Count <> 0 Then
                        'add vm header
                        cbItem = New ComboBoxItem
                        cbItem.IsEnabled = False
                        cbItem.Content = "List of VMs"
                        cbItem.Foreground = Brushes.Black
                        cbItem.FontWeight = FontWeights.Bold
                        cboHost.Items.Add(cbItem)

                        'add vm seperator
                        SeparatorControl = New Separator
                        SeparatorControl.Background = Brushes.Black
                        cboHost.Items.Add(SeparatorControl)
                        ' Each VM entry's content is its HostList key, which
                        ' cboHost_SelectionChanged uses to look up the VM's host.
                        For Each host As String In lstVM
                            cbItem = New ComboBoxItem
                            cbItem.Tag = "VM"
                            cbItem.Content = host
                            cboHost.Items.Add(cbItem)
                        Next
                    End If
                    cntrHost = cntrHost + 1
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHost")
        End Try
    End Sub

#End Region

#Region "cboHost Events"
    ''' <summary>
    ''' Rebuilds everything for the picked entry. It empties the tree and its expansion record, sets
    ''' the owner and the flags, and then calls LoadCounters. If the selected item cannot be read as
    ''' a ComboBoxItem, the error is only logged.
    ''' </summary>
    Private Sub cboHost_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim cbSelectedValue As ComboBoxItem
        Dim lstVM As New List(Of String)
        Try
            ' The Apply To button is hidden first and shown again only on the VM branch, so it is
            ' visible only while a VM is selected.
            btnApplyTo.Visibility = System.Windows.Visibility.Collapsed
            cbSelectedValue = cboHost.SelectedItem
            tvwPerformanceCounters.Items.Clear()
            ' The items in this list belong to the tree just cleared, so they are dropped with it,
            ' and the new nodes start out unexpanded.
            AlreadyExpandedList.Clear()
            If cbSelectedValue.Tag = "Host" Then
                SelectedHost = cbSelectedValue.Content
                grpCounter.Header = "Host Counters"
                ' The host's stored credential is written before the tree is rebuilt, so it is in
                ' place before any node queries this host's counters.
                AddHostIntoWindowsCredentials(SelectedHost)
                ' flagVM is left unchanged here. LoadCounters, btnAddCounter_Click and
                ' RemoveFromSelection all test flagHost first, so a host selection wins even after
                ' a VM was picked earlier.
                flagHost = True
                LoadCounters()
            ElseIf cbSelectedValue.Tag = "VM" Then
                btnApplyTo.Visibility = System.Windows.Visibility.Visible
                grpCounter.Header = "VM Counters"

                ' SelectedHost is set to the VM's own host from HostList, so VM counters are read
                ' from the host the VM runs on.
                SelectedVM = cbSelectedValue.Content
                Dim vmHost As String = Nothing
                ' If the VM is missing from HostList, SelectedHost keeps whichever host was
                ' selected before.
                If HostList.TryGetValue(SelectedVM, vmHost) Then
                    SelectedHost = vmHost
                End If
                flagVM = True
                ' Clearing flagHost is what sends LoadCounters, btnAddCounter_Click and
                ' RemoveFromSelection down their VM branch.
                flagHost = False
                LoadCounters()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "cboHost_SelectionChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Looks through HostCredentials for the entry whose key equals the selected name, ignoring
    ''' case, and stores that entry's first two '|' parts under the name with WriteCredential. Every
    ''' entry is split, including those for other hosts. If a value is Nothing, or the matching
    ''' value has fewer than two parts, the method throws, the error is logged, and the remaining
    ''' entries are not visited.
    ''' </summary>
    Private Sub AddHostIntoWindowsCredentials(ByVal sSelectedItem As String)
        Dim tStrSeparator As String 'Store Seperator
        Dim tStrCredentials As String
        Dim tStrPassword As String
        Dim tStrUserNames() As String
        Dim objStoreCred As Object
        Dim sDomainName As String = String.Empty

        Try


            HostDomains.TryGetValue(sSelectedItem, sDomainName)

            For Each item As String In HostCredentials.Keys
                tStrCredentials = String.Empty
                HostCredentials.TryGetValue(item, tStrCredentials)
                tStrUserNames = tStrCredentials.Split("|")

                objStoreCred = New StoreCredentials
                ' Only the credential stored for the selected host is written under its name.
                If String.Equals(item, sSelectedItem, StringComparison.InvariantCultureIgnoreCase) Then
                    objStoreCred.WriteCredential(sSelectedItem, tStrUserNames(0), tStrUserNames(1), "")
                End If

            Next



        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddHostIntoWindowsCredentials")
        End Try
    End Sub
#End Region

#Region "Counter Loading"

    ''' <summary>
    ''' Appends one entry to Counters for each saved host row of HostName, meaning rows whose VMName
    ''' is empty. Nothing is added when CounterTable is Nothing or has no rows. A filter error is
    ''' logged and leaves the list as it was.
    ''' </summary>
    Private Sub GetHostCounterFromDataTable(ByRef Counters As List(Of CounterCategoryClass), ByVal HostName As String)
        'Check Counter Table
        Dim Rows() As DataRow = Nothing
        Dim SearchString As String = ""
        Try

            'Check that Counter Table
            If Not IsNothing(CounterTable) Then
                If CounterTable.Rows.Count > 0 Then
                    ' The host name passes through Quotes before it enters the filter expression.
                    ' The empty VMName literal limits the match to host rows.
                    SearchString = "HostName =" & Quotes(HostName) & "AND  VMName ='" & String.Empty & "'"
                    Rows = CounterTable.Select(SearchString)
                    If Rows.Length > 0 Then
                        For Each Row As DataRow In Rows
                            ' Column and property names cross over here: the entry's CounterName
                            ' comes from the CounterVariable column, and its CounterCategory from
                            ' the CounterName column. This matches how AddCounterIntoListview
                            ' writes rows.
                            Counters.Add(New CounterCategoryClass() With {.HostName = Row("HostName").ToString, .CounterName = Row("CounterVariable").ToString, .CounterCategory = Row("CounterName").ToString, .Attributes = Row("Attributes").ToString})
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetHostCounterFromDataTable")
        End Try
    End Sub


    ''' <summary>
    ''' Works like the host version but takes the rows saved for one VM of HostName, and it also
    ''' copies VMName into each entry.
    ''' </summary>
    Private Sub GetVMCounterFromDataTable(ByRef Counters As List(Of CounterCategoryClass), ByVal HostName As String, ByVal VMName As String)
        'Check Counter Table
        Dim Rows() As DataRow = Nothing
        Dim SearchString As String = ""
        Try
            'Check that Counter Table
            If Not IsNothing(CounterTable) Then
                If CounterTable.Rows.Count > 0 Then

                    ' Single quotes in the VM name are doubled so the filter literal stays whole.
                    ' A VM named Test'VM is written as 'Test''VM'.
                    SearchString = "HostName =" & Quotes(HostName) & "AND  VMName ='" & VMName.Replace("'", "''") & "'"
                    Rows = CounterTable.Select(SearchString)
                    If Rows.Length > 0 Then
                        For Each Row As DataRow In Rows
                            Counters.Add(New CounterCategoryClass() With {.HostName = Row("HostName").ToString, .VMName = Row("VMName").ToString, .Attributes = Row("Attributes").ToString, .CounterName = Row("CounterVariable").ToString, .CounterCategory = Row("CounterName").ToString})
                        Next
                    End If


                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMCounterFromDataTable")
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the working selection for the current owner and rebuilds the tree for it. The four
    ''' names here are the top-level groups for both hosts and VMs; the host tree renames two of
    ''' them when it builds node headers.
    ''' </summary>
    Private Sub LoadCounters()
        Dim lstCategory As New List(Of String)
        Try
            lstCategory.Add("Memory")
            lstCategory.Add("Processor")
            lstCategory.Add("Network")
            lstCategory.Add("Storage")
            ' A new list replaces the old one. Checks made but never added with the add button are
            ' therefore lost when another host or VM is picked. The checkboxes built later are
            ' pre-checked from this list.
            lstCounterCategory = New List(Of CounterCategoryClass)
            If flagHost = True Then
                GetHostCounterFromDataTable(lstCounterCategory, SelectedHost)
            ElseIf flagVM = True Then
                GetVMCounterFromDataTable(lstCounterCategory, SelectedHost, SelectedVM)
            End If
            ' Host tree: the four category nodes, then Favorites at index 4. VM tree: the four
            ' category nodes, then VM Summary at index 4 and Favorites at index 5.
            If flagHost = True Then
                FillCountersForHost(SelectedHost, lstCategory)
                GetFavouritePerformanceCounterForHost(SelectedHost)


            ElseIf flagVM = True Then
                btnApplyTo.Visibility = System.Windows.Visibility.Visible
                ' FillCountersForVM must run first. It clears the tree and adds the four category
                ' nodes that GetVMSummaryList and GetFavouritePerformanceCounterForVM read by
                ' index and then append after.
                FillCountersForVM(SelectedHost, lstCategory)

                GetVMSummaryList(SelectedHost)
                GetFavouritePerformanceCounterForVM(SelectedHost)

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "Load Counters")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the saved host rows of HostName with lstCounters and refreshes the list view.
    ''' Before deleting and adding rows it creates CounterTable if needed, plus any of the five
    ''' columns that are missing, in a fixed order.
    ''' </summary>
    Private Sub AddCounterIntoListview(ByVal lstCounters As List(Of CounterCategoryClass), ByVal HostName As String)
        Dim lstCounter As New List(Of CounterClass)
        Dim CounterRow() As DataRow = Nothing
        Dim Rows() As DataRow = Nothing
        Dim SearchString As String = ""
        Try

            ' An empty selection still clears the stored rows for this host when a table exists,
            ' so unchecking every counter removes them.
            If lstCounters.Count <> 0 OrElse Not IsNothing(CounterTable) Then

                If IsNothing(CounterTable) Then
                    CounterTable = New DataTable()
                End If

                ' Columns are added in the order HostName, VMName, CounterName, CounterVariable,
                ' Attributes. Rows.Add below and AddCounterToListViewFromDataTable both work by
                ' position and depend on this order.
                If Not CounterTable.Columns.Contains("HostName") Then
                    Dim Column As New DataColumn()
                    Column.ColumnName = "HostName"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If

                If Not CounterTable.Columns.Contains("VMName") Then
                    Dim Column As New DataColumn()
                    Column.ColumnName = "VMName"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If

                If Not CounterTable.Columns.Contains("CounterName") Then
                    Dim Column As New DataColumn()
                    Column.ColumnName = "CounterName"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If

                If Not CounterTable.Columns.Contains("CounterVariable") Then
                    Dim Column As New DataColumn()
                    Column.ColumnName = "CounterVariable"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If

                If Not CounterTable.Columns.Contains("Attributes") Then
                    Dim Column As New DataColumn()
                    Column.ColumnName = "Attributes"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If

                ' The empty VMName limits the match to host rows, so rows saved for VMs of the
                ' same host are left alone.
                SearchString = "HostName ='" & HostName & "' AND VMName ='" & String.Empty & "'"
                CounterRow = CounterTable.Select(SearchString)

                ' Select returns an array separate from the Rows collection, so rows can be
                ' removed while this loop walks it.
                If CounterRow.Length > 0 Then
                    For Each row As DataRow In CounterRow
                        CounterTable.Rows.Remove(row)

                    Next
                End If

                For Each Counter In lstCounters
                    ' Values go in by position: host name, empty VMName, category, counter, group
                    ' label. Checking "Available MBytes" under Memory for HV01 gives the row
                    ' ("HV01", "", "Memory", "Available MBytes", "Host Memory").
                    CounterTable.Rows.Add(Counter.HostName, "", Counter.CounterCategory, Counter.CounterName, Counter.Attributes)
                Next
                AddCounterToListViewFromDataTable(CounterTable)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddCounterIntoListview")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the saved rows of one VM with lstCounters. It is called for the selected VM and
    ''' again for each VM chosen in Apply To, always with the same list, so all those VMs end up
    ''' with the same counters.
    ''' </summary>
    Private Sub AddVMCounterIntoListView(ByVal lstCounters As List(Of CounterCategoryClass), ByVal HostName As String, ByVal VMName As String)
        Dim lstCounter As New List(Of CounterClass)
        Dim CounterRow() As DataRow = Nothing
        Dim Rows() As DataRow = Nothing
        Dim SearchString As String = ""
        Try

            ' As for a host, an empty selection still clears the VM's stored rows.
            If lstCounters.Count <> 0 OrElse Not IsNothing(CounterTable) Then

                If IsNothing(CounterTable) Then
                    CounterTable = New DataTable()
                End If

                If Not CounterTable.Columns.Contains("HostName") Then
                    Dim Column As New DataColumn()
                    Column.ColumnName = "HostName"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If

                If Not CounterTable.Columns.Contains("VMName") Then
                    Dim Column As New DataColumn()
                    Column.ColumnName = "VMName"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If

                If Not CounterTable.Columns.Contains("CounterName") Then
                    Dim Column As New DataColumn()
                    Column.ColumnName = "CounterName"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If

                If Not CounterTable.Columns.Contains("CounterVariable") Then
                    Dim Column As New DataColumn()
                    Column.ColumnName = "CounterVariable"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If

                If Not CounterTable.Columns.Contains("Attributes") Then
                    Dim Column As New DataColumn()
                    Column.ColumnName = "Attributes"
                    Column.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(Column)
                End If

                ' The host part of the filter uses SelectedHost, not HostName. Every caller on
                ' this page passes SelectedHost as HostName, so the two are the same.
                SearchString = "HostName ='" & SelectedHost & "' AND VMName ='" & VMName.Replace("'", "''") & "'"
                CounterRow = CounterTable.Select(SearchString)

                If CounterRow.Length > 0 Then
                    For Each row As DataRow In CounterRow
                        CounterTable.Rows.Remove(row)

                    Next
                End If

                For Each Counter In lstCounters
                    ' HostName comes from each entry, which holds the selected VM's host, while
                    ' VMName is the parameter. The rows of an applied VM therefore carry the
                    ' current host's name.
                    CounterTable.Rows.Add(Counter.HostName, VMName, Counter.CounterCategory, Counter.CounterName, Counter.Attributes)
                Next

                AddCounterToListViewFromDataTable(CounterTable)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddVMCounterIntoListView")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the list view from an array of rows, reading columns by position rather than by name.
    ''' An empty array leaves the list view untouched.
    ''' </summary>
    Private Sub AddCounterToListViewFromDataRow(ByVal CounterRow() As DataRow, ByVal isHost As Boolean)
        Dim lstCounter As New List(Of CounterClass)
        Try
            If CounterRow.Length > 0 Then
                For i As Integer = 0 To CounterRow.Length - 1
                    Dim c As New CounterClass

                    If isHost = True Then
                        c.HostName = CounterRow(i)(1).ToString
                        c.CounterName = CounterRow(i)(2).ToString
                        c.CounterVariable = CounterRow(i)(3).ToString
                        lstCounter.Add(c)

                    Else
                        c.HostName = CounterRow(i)(0).ToString
                        c.CounterName = CounterRow(i)(2).ToString
                        c.CounterVariable = CounterRow(i)(3).ToString
                        lstCounter.Add(c)
                    End If
                    c = Nothing
                Next

                lstCounters.ItemsSource = lstCounter
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddCounterToListViewFromDataRow")
        Finally
            CounterRow = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Replaces the list view's items with one CounterClass per table row, and enables the remove
    ''' button only when there is something to remove. The parameter has the same name as the
    ''' property, so inside this method CounterTable means the table passed in.
    ''' </summary>
    Private Sub AddCounterToListViewFromDataTable(ByVal CounterTable As DataTable)
        Dim lstCounter As New List(Of CounterClass)
        Try
            For Each Row As DataRow In CounterTable.Rows
                Dim c As New CounterClass
                ' Column 1 is VMName. Host rows show the host from column 0, while VM rows show
                ' the VM name in the same HostName field. The row ("HV01", "VM01", "Hyper-V
                ' Virtual Network Adapter", "Bytes/sec", "VM Network") is listed as VM01.
                If String.IsNullOrEmpty(Row(1).ToString) = True Then
                    c.HostName = Row(0).ToString
                    c.CounterName = Row(2).ToString
                    c.CounterVariable = Row(3).ToString
                    lstCounter.Add(c)
                Else
                    c.HostName = Row(1).ToString
                    c.CounterName = Row(2).ToString
                    c.CounterVariable = Row(3).ToString
                    lstCounter.Add(c)
                End If


            Next
            ' ItemsSource gets a new list on every call, so the view shows the table as it was at
            ' that moment.
            lstCounters.ItemsSource = lstCounter

            If lstCounters.Items.Count > 0 Then
                btnRemoveCounter.IsEnabled = True
            Else
                btnRemoveCounter.IsEnabled = False
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddCounterToListViewFromDataTable")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the tree and adds one expandable node per category for a host. Each header is a
    ''' TextBlock whose text is later used as the category to read from the host. That is why
    ''' Network becomes Network Interface and Storage becomes LogicalDisk.
    ''' </summary>
    Private Sub FillCountersForHost(ByVal HostName As String, ByVal lstCategory As List(Of String))
        Dim ExpanderHost As TreeViewItem = Nothing
        Dim tvCounterHost As TreeViewItem = Nothing
        Dim lstNetwork As New List(Of String)
        Dim counterCategoryExpander As Integer = 0


        Try
            ' The top-level Processor node loads nothing itself. Each of these three categories,
            ' one of them named Processor, gets its own sub-node instead.
            lstNetwork.Add("Hyper-V Hypervisor Logical Processor")
            lstNetwork.Add("Hyper-V Hypervisor Root Virtual Processor")
            lstNetwork.Add("Processor")

            If lstCategory.Count <> 0 Then

                ' Any earlier registration of ParentNode_Expanded is removed first, so the tree
                ' view keeps a single handler across rebuilds.
                tvwPerformanceCounters.RemoveHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                tvwPerformanceCounters.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                tvwPerformanceCounters.Items.Clear()

                For Each lstCategoryItem As String In lstCategory
                    If String.Equals(lstCategoryItem, "Network", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim txtblk As TextBlock
                        txtblk = New TextBlock()
                        txtblk.Text = "Network Interface"
                        ExpanderHost = New TreeViewItem()
                        tvCounterHost = New TreeViewItem()
                        ExpanderHost.Header = txtblk
                        ExpanderHost.Visibility = System.Windows.Visibility.Visible
                        ' The "Host Counters" Tag sends expansion to GetPerformanceCounterForHost,
                        ' with the header text as the category name.
                        ExpanderHost.Tag = "Host Counters"
                        ' Each group gets an empty placeholder child so its expander arrow shows.
                        ' The real checkboxes replace it when the node is first expanded.
                        ExpanderHost.Items.Add(tvCounterHost)
                        ExpanderHost.Margin = New Thickness(4)
                        tvwPerformanceCounters.Items.Add(ExpanderHost)
                    ElseIf String.Equals(lstCategoryItem, "Storage", StringComparison.InvariantCultureIgnoreCase) Then
                        Dim txtblk As TextBlock
                        txtblk = New TextBlock()
                        txtblk.Text = "LogicalDisk"
                        ExpanderHost = New TreeViewItem()
                        tvCounterHost = New TreeViewItem()
                        ExpanderHost.Header = txtblk
                        ExpanderHost.Visibility = System.Windows.Visibility.Visible
                        ExpanderHost.Tag = "Host Counters"
                        ExpanderHost.Items.Add(tvCounterHost)
                        ExpanderHost.Margin = New Thickness(4)
                        tvwPerformanceCounters.Items.Add(ExpanderHost)
                    Else
                        If (String.Equals(lstCategoryItem, "Processor", StringComparison.InvariantCultureIgnoreCase)) Then
                            Dim txtblk As TextBlock
                            txtblk = New TextBlock()
                            txtblk.Text = "Processor"
                            ExpanderHost = New TreeViewItem()
                            tvCounterHost = New TreeViewItem()
                            ExpanderHost.Header = txtblk
                            ExpanderHost.Visibility = System.Windows.Visibility.Visible
                            ExpanderHost.Tag = "Host Counters"
                            ExpanderHost.Items.Add(tvCounterHost)
                            ExpanderHost.Margin = New Thickness(4)
                            tvwPerformanceCounters.Items.Add(ExpanderHost)
                            ' counterCategoryExpander equals the index of the node just added,
                            ' because the tree was cleared and gets exactly one top-level node per
                            ' category. Here it fetches the Processor node.
                            Dim timeExpander As TreeViewItem = tvwPerformanceCounters.Items(counterCategoryExpander)
                            ' The placeholder is removed at once, so the Processor node holds only
                            ' its sub-nodes and never needs loading itself.
                            timeExpander.Items.Clear()
                            For Each LstItem In lstNetwork
                                Dim txtblk2 = New TextBlock()
                                txtblk2.Text = LstItem
                                ' The "Processor" Tag on the header TextBlock marks a sub-node.
                                ' ParentNode_Expanded loads counters only for headers tagged this
                                ' way and passes the tag on, which selects the _Total branch of
                                ' GetPerformanceCounterForHost.
                                txtblk2.Tag = "Processor"
                                ExpanderHost = New TreeViewItem()
                                tvCounterHost = New TreeViewItem()
                                ExpanderHost.Header = txtblk2
                                ExpanderHost.Visibility = System.Windows.Visibility.Visible
                                ExpanderHost.Tag = "Host Counters"
                                ExpanderHost.Items.Add(tvCounterHost)
                                ExpanderHost.Margin = New Thickness(0)
                                timeExpander.Items.Add(ExpanderHost)
                            Next

                        Else
                            Dim txtblk As TextBlock
                            txtblk = New TextBlock()
                            txtblk.Text = lstCategoryItem
                            ExpanderHost = New TreeViewItem()
                            tvCounterHost = New TreeViewItem()
                            ExpanderHost.Header = txtblk
                            ExpanderHost.Visibility = System.Windows.Visibility.Visible
                            ExpanderHost.Tag = "Host Counters"
                            ExpanderHost.Items.Add(tvCounterHost)
                            ExpanderHost.Margin = New Thickness(4)
                            tvwPerformanceCounters.Items.Add(ExpanderHost)
                        End If
                    End If
                    counterCategoryExpander = counterCategoryExpander + 1
                Next


            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "FillCountersForHost")
        Finally
            lstNetwork.Clear()
            lstNetwork = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends the host Favorites node after the category nodes. Its "Host Favourite Counters" Tag
    ''' makes ParentNode_Expanded fill it from fixed counter lists instead of querying the host.
    ''' </summary>
    Private Sub GetFavouritePerformanceCounterForHost(ByVal HostName As String)
        Dim ExpanderHost As TreeViewItem = Nothing
        Dim tvCounterHost As TreeViewItem = Nothing

        ExpanderHost = New TreeViewItem()
        tvwPerformanceCounters.RemoveHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
        tvwPerformanceCounters.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
        Dim txtblk = New TextBlock()
        txtblk.Text = "Favorites"
        ExpanderHost = New TreeViewItem()
        tvCounterHost = New TreeViewItem()

        ExpanderHost.Header = txtblk
        ExpanderHost.Visibility = System.Windows.Visibility.Visible
        ExpanderHost.Tag = "Host Favourite Counters"
        ExpanderHost.Items.Add(tvCounterHost)
        ExpanderHost.Margin = New Thickness(4)
        tvwPerformanceCounters.Items.Add(ExpanderHost)
    End Sub

    ''' <summary>
    ''' Appends the VM Favorites node, tagged so that ParentNode_Expanded fills it from fixed lists
    ''' of Hyper-V counters.
    ''' </summary>
    Private Sub GetFavouritePerformanceCounterForVM(ByVal HostName As String)
        Dim ExpanderVM As TreeViewItem = Nothing
        Dim tvCounterVM As TreeViewItem = Nothing
        Dim cbItem As TreeViewItem

        ' Reading index 3 throws when the tree holds fewer than four items, so this method must
        ' run after FillCountersForVM has added its category nodes.
        cbItem = tvwPerformanceCounters.Items(3)
        ExpanderVM = New TreeViewItem()
        tvwPerformanceCounters.RemoveHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
        tvwPerformanceCounters.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
        Dim txtblk = New TextBlock()
        txtblk.Text = "Favorites"
        ExpanderVM = New TreeViewItem()
        tvCounterVM = New TreeViewItem()

        ExpanderVM.Header = txtblk
        ExpanderVM.Visibility = System.Windows.Visibility.Visible
        ExpanderVM.Tag = "VM Favourite Counters"
        ExpanderVM.Items.Add(tvCounterVM)
        ExpanderVM.Margin = New Thickness(4)
        tvwPerformanceCounters.Items.Add(ExpanderVM)
    End Sub

    ''' <summary>
    ''' Appends the VM Summary node. On first expansion it lists the fixed summary checkboxes from
    ''' GetVMSummaryPerformanceCounters.
    ''' </summary>
    Private Sub GetVMSummaryList(ByVal HostName As String)
        Dim ExpanderVM As TreeViewItem = Nothing
        Dim tvCounterVM As TreeViewItem = Nothing
        Dim cbItem As TreeViewItem

        ' Index 2 must exist, which holds once FillCountersForVM has added its four nodes. The
        ' summary node then lands at index 4.
        cbItem = tvwPerformanceCounters.Items(2)
        ExpanderVM = New TreeViewItem()
        tvwPerformanceCounters.RemoveHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
        tvwPerformanceCounters.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
        Dim txtVMSummary = New TextBlock()
        txtVMSummary.Text = "VM Summary"
        ExpanderVM = New TreeViewItem()
        tvCounterVM = New TreeViewItem()

        ExpanderVM.Header = txtVMSummary
        ExpanderVM.Visibility = System.Windows.Visibility.Visible
        ExpanderVM.Tag = "VM Summary Counter"
        ExpanderVM.Items.Add(tvCounterVM)
        ExpanderVM.Margin = New Thickness(4)
        tvwPerformanceCounters.Items.Add(ExpanderVM)
    End Sub

    ''' <summary>
    ''' Clears the tree and adds the four category nodes for a VM, each with its Hyper-V counter
    ''' categories as sub-nodes. Unlike in the host tree, every top node keeps its category name as
    ''' its header and gets its children straight away.
    ''' </summary>
    Private Sub FillCountersForVM(ByVal HostName As String, ByVal lstCategory As List(Of String))
        Dim ExpanderVM As TreeViewItem = Nothing
        Dim tvCounterVM As TreeViewItem = Nothing
        Dim lstNetwork As List(Of String)
        Dim counterCategoryExpander As Integer = 0


        Try
            If lstCategory.Count <> 0 Then
                tvwPerformanceCounters.RemoveHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                tvwPerformanceCounters.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                tvwPerformanceCounters.Items.Clear()
                For Each lstCategoryItem As String In lstCategory
                    Dim txtblk As TextBlock
                    txtblk = New TextBlock()
                    txtblk.Text = lstCategoryItem
                    ExpanderVM = New TreeViewItem()
                    tvCounterVM = New TreeViewItem()
                    ExpanderVM.Header = txtblk
                    ExpanderVM.Visibility = System.Windows.Visibility.Visible
                    ' Top nodes open expanded. Their placeholder is replaced just below by
                    ' sub-nodes, so there is nothing to load for them.
                    ExpanderVM.IsExpanded = True
                    ' Top nodes and sub-nodes both carry "VM Counters". ParentNode_Expanded takes
                    ' the expanded node's header as the counter category and its parent's header
                    ' as the group.
                    ExpanderVM.Tag = "VM Counters"
                    ExpanderVM.Items.Add(tvCounterVM)

                    tvwPerformanceCounters.Items.Add(ExpanderVM)

                    If lstCategoryItem = "Memory" Then

                        ' As in the host tree, counterCategoryExpander is the index of the node
                        ' just added.
                        Dim startVMsubitem As TreeViewItem = tvwPerformanceCounters.Items(counterCategoryExpander)
                        startVMsubitem.Items.Clear()

                        lstNetwork = New List(Of String)
                        ' Memory groups three counter categories. Processor below has one, and
                        ' Network and Storage have two each.
                        lstNetwork.Add("Hyper-V Hypervisor Partition")
                        lstNetwork.Add("Hyper-V VM Vid Partition")
                        lstNetwork.Add("Hyper-V Dynamic Memory VM")
                        For Each LstItem In lstNetwork
                            txtblk = New TextBlock()
                            txtblk.Text = LstItem

                            ExpanderVM = New TreeViewItem()
                            tvCounterVM = New TreeViewItem()

                            ExpanderVM.Header = txtblk
                            ExpanderVM.Visibility = System.Windows.Visibility.Visible
                            ExpanderVM.Tag = "VM Counters"
                            ExpanderVM.Items.Add(tvCounterVM)
                            ExpanderVM.Margin = New Thickness(0)
                            startVMsubitem.Items.Add(ExpanderVM)
                        Next
                    ElseIf lstCategoryItem = "Processor" Then

                        Dim startVMsubitem As TreeViewItem = tvwPerformanceCounters.Items(counterCategoryExpander)
                        startVMsubitem.Items.Clear()

                        lstNetwork = New List(Of String)
                        lstNetwork.Add("Hyper-V Hypervisor Virtual Processor")
                        For Each LstItem In lstNetwork
                            txtblk = New TextBlock()
                            txtblk.Text = LstItem

                            ExpanderVM = New TreeViewItem()
                            tvCounterVM = New TreeViewItem()

                            ExpanderVM.Header = txtblk
                            ExpanderVM.Visibility = System.Windows.Visibility.Visible
                            ExpanderVM.Tag = "VM Counters"
                            ExpanderVM.Items.Add(tvCounterVM)
                            ExpanderVM.Margin = New Thickness(0)
                            startVMsubitem.Items.Add(ExpanderVM)
                        Next
                    ElseIf lstCategoryItem = "Network" Then

                        Dim startVMsubitem As TreeViewItem = tvwPerformanceCounters.Items(counterCategoryExpander)
                        startVMsubitem.Items.Clear()
                        lstNetwork = New List(Of String)
                        lstNetwork.Add("Hyper-V Legacy Network Adapter")
                        lstNetwork.Add("Hyper-V Virtual Network Adapter")
                        For Each LstItem In lstNetwork
                            txtblk = New TextBlock()
                            txtblk.Text = LstItem

                            ExpanderVM = New TreeViewItem()
                            tvCounterVM = New TreeViewItem()

                            ExpanderVM.Header = txtblk
                            ExpanderVM.Visibility = System.Windows.Visibility.Visible
                            ExpanderVM.Tag = "VM Counters"
                            ExpanderVM.Items.Add(tvCounterVM)
                            ExpanderVM.Margin = New Thickness(0)
                            startVMsubitem.Items.Add(ExpanderVM)
                        Next
                    ElseIf lstCategoryItem = "Storage" Then

                        Dim startVMsubitem As TreeViewItem = tvwPerformanceCounters.Items(counterCategoryExpander)
                        startVMsubitem.Items.Clear()
                        lstNetwork = New List(Of String)
                        lstNetwork.Add("Hyper-V Virtual Storage Device")
                        lstNetwork.Add("Hyper-V Virtual IDE Controller (Emulated)")
                        For Each LstItem In lstNetwork
                            txtblk = New TextBlock()
                            txtblk.Text = LstItem

                            ExpanderVM = New TreeViewItem()
                            tvCounterVM = New TreeViewItem()

                            ExpanderVM.Header = txtblk
                            ExpanderVM.Visibility = System.Windows.Visibility.Visible
                            ExpanderVM.Tag = "VM Counters"
                            ExpanderVM.Items.Add(tvCounterVM)
                            ExpanderVM.Margin = New Thickness(0)
                            startVMsubitem.Items.Add(ExpanderVM)
                        Next
                    End If
                    counterCategoryExpander = counterCategoryExpander + 1
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "FillCountersForVM")
        End Try

    End Sub

    ''' <summary>
    ''' The single handler for every expansion in the tree, routed by the expanded item's Tag. Each
    ''' item is built at most once until the tree is rebuilt, and the wait cursor covers the remote
    ''' counter queries.
    ''' </summary>
    Private Sub ParentNode_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim tvSelectedItem As New TreeViewItem
        Dim strName As String = ""
        Dim strCategory As String = ""
        Try
            ' Expanded bubbles up to the TreeView, so OriginalSource is the item actually opened,
            ' possibly deep in the tree. The sender is the tree, where the handler is attached.
            tvSelectedItem = e.OriginalSource
            If AlreadyExpandedList.Contains(tvSelectedItem) Then
                Return
            End If
            Mouse.OverrideCursor = Cursors.Wait
            ' The item is recorded before loading, so a load that fails is not retried on the next
            ' expansion. Only a rebuild of the tree, through a new combo selection, allows another
            ' try.
            AlreadyExpandedList.Add(tvSelectedItem)
            Dim txtHeader As TextBlock
            If tvSelectedItem.Tag = "Host Counters" Then
                txtHeader = New TextBlock()
                txtHeader = tvSelectedItem.Header
                strName = txtHeader.Text
                ' The top-level Processor node's header has no Tag, so it loads nothing; its
                ' sub-nodes already exist. A sub-node's header is tagged "Processor" and loads
                ' with that tag as trueCategory. The sub-node whose text is also "Processor"
                ' passes both tests and still loads.
                If strName = "Processor" Or txtHeader.Tag = "Processor" Then
                    If txtHeader.Tag = "Processor" Then
                        GetPerformanceCounterForHost(SelectedHost, strName, tvSelectedItem, txtHeader.Tag)
                    End If
                Else
                    ' Memory, Network Interface and LogicalDisk load with their header text as the
                    ' category and no trueCategory.
                    GetPerformanceCounterForHost(SelectedHost, strName, tvSelectedItem, "")
                End If
            ElseIf tvSelectedItem.Tag = "VM Counters" Then
                txtHeader = New TextBlock()
                txtHeader = tvSelectedItem.Header
                strName = txtHeader.Text
                ' The parent of a VM sub-node is its group node. That parent's header text, such
                ' as Memory, picks the loader in GetPerformanceCounterForVM.
                Dim tvParent As TreeViewItem = tvSelectedItem.Parent
                txtHeader = New TextBlock()
                txtHeader = tvParent.Header
                strCategory = txtHeader.Text
                ' Arguments cross names here: the sub-node text, a counter category such as
                ' "Hyper-V VM Vid Partition", goes in as vmName, and the group text goes in as
                ' strName.
                GetPerformanceCounterForVM(SelectedHost, strName, strCategory, tvSelectedItem)
            ElseIf tvSelectedItem.Tag = "Host Favourite Counters" Then
                ' Favorites are rebuilt by clearing the placeholder and adding the fixed counters
                ' of four categories as one flat list, with no per-category sub-nodes.
                tvSelectedItem.Items.Clear()
                Dim lstFavourite As New List(Of String)
                lstFavourite.Add("Memory")
                lstFavourite.Add("Hyper-V Hypervisor Logical Processor")
                lstFavourite.Add("Network Interface")
                lstFavourite.Add("LogicalDisk")
                For Each strFavourite As String In lstFavourite
                    ' Each call appends that category's fixed checkboxes to the same Favorites
                    ' node: 6 for Memory, 4 for the logical processor, 3 for Network Interface and
                    ' 5 for LogicalDisk, 18 in all.
                    GetFavouritePerformanceCounterForHost(SelectedHost, tvSelectedItem, strFavourite)
                Next
            ElseIf tvSelectedItem.Tag = "VM Favourite Counters" Then
                tvSelectedItem.Items.Clear()
                Dim lstFavourite As New List(Of String)
                lstFavourite.Add("Hyper-V Hypervisor Partition")
                lstFavourite.Add("Hyper-V Hypervisor Virtual Processor")
                lstFavourite.Add("Hyper-V Virtual Network Adapter")
                lstFavourite.Add("Hyper-V Virtual Storage Device")
                For Each strFavourite As String In lstFavourite
                    ' VM favourites: 5 memory-related counters, 3 for the virtual processor, 3 for
                    ' the network adapter and 2 for the storage device, giving 13 checkboxes under
                    ' one node.
                    GetFavouritePerformanceCounterForVM(SelectedHost, tvSelectedItem, strFavourite)
                Next
            ElseIf tvSelectedItem.Tag = "VM Summary Counter" Then
                tvSelectedItem.Items.Clear()
                ' The summary node lists eight fixed items, none of them read from the host.
                GetVMSummaryPerformanceCounters(SelectedHost, tvSelectedItem)
            End If
            Mouse.OverrideCursor = Nothing
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "ParentNode_Expanded")
        Finally
            ' Finally restores the normal cursor even when loading throws. The early return above
            ' happens before the wait cursor is set.
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds the fixed VM favourite checkboxes for one named category to tv. A box is pre-checked
    ''' when lstCounterCategory already holds the same counter and category, so a favourite and the
    ''' same counter under its category node share one entry.
    ''' </summary>
    Private Sub GetFavouritePerformanceCounterForVM(ByVal HostName As String, ByVal tv As TreeViewItem, ByVal strName As String)
        Dim el As CheckBox
        Dim lstCounter As New ArrayList()
        Dim tvCountersVAC As StackPanel
        Dim tvCounterItem As TreeViewItem
        Try
            If strName = "Hyper-V Hypervisor Partition" Then
                Dim DictionaryList As New Dictionary(Of String, String)
                ' Under this heading the key is the counter and the value its real category.
                ' Deposited Pages is read from the partition category, and the other four from
                ' Hyper-V Dynamic Memory VM.
                DictionaryList.Add("Deposited Pages", "Hyper-V Hypervisor Partition")
                DictionaryList.Add("Physical Memory", "Hyper-V Dynamic Memory VM")
                DictionaryList.Add("Guest Visible Physical Memory", "Hyper-V Dynamic Memory VM")
                DictionaryList.Add("Current Pressure", "Hyper-V Dynamic Memory VM")
                DictionaryList.Add("Average Pressure", "Hyper-V Dynamic Memory VM")

                For Each Key In DictionaryList.Keys
                    Dim counterHelp As String = ""
                    Dim strCategory As String = ""
                    DictionaryList.TryGetValue(Key, strCategory)
                    If Key = "Deposited Pages" Then
                        counterHelp = "The number of pages deposited into the partition."
                    ElseIf Key = "Physical Memory" Then
                        counterHelp = "This counter represents the current amount of memory in the VM."
                    ElseIf Key = "Guest Visible Physical Memory" Then
                        counterHelp = "This counter represents the amount of memory visible in the VM."
                    ElseIf Key = "Current Pressure" Then
                        counterHelp = "This counter represents the current pressure in the VM"
                    ElseIf Key = "Average Pressure" Then
                        counterHelp = "This counter represents the average pressure in the VM."
                    End If


                    'Add the Counter to the Tree View
                    tvCountersVAC = New StackPanel
                    tvCountersVAC.Orientation = Orientation.Horizontal
                    el = New CheckBox
                    Try
                        ' The comparison uses the real category, matching what the Tag below
                        ' stores. A saved "Physical Memory" row under Hyper-V Dynamic Memory VM
                        ' therefore checks this box.
                        Dim cntr = lstCounterCategory.Where(Function(varCounter) varCounter.CounterName = Key And varCounter.CounterCategory = strCategory).ToList
                        If cntr.count > 0 Then
                            el.IsChecked = True
                        End If
                    Catch ex As Exception
                    End Try
                    ' Handlers are attached after IsChecked is set. Pre-checking therefore raises
                    ' no CounterChecked call, so it neither duplicates an entry nor changes the
                    ' description.
                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked
                    el.Content = Key
                    ' Tag layout read by CounterChecked is category|host|group label|help text.
                    ' Here that is, for example, "Hyper-V Dynamic Memory VM|HV01|VM Memory|This
                    ' counter represents the current amount of memory in the VM."
                    el.Tag = strCategory & "|" & HostName & "|VM Memory|" & counterHelp
                    el.Margin = New Thickness(4)

                    tvCountersVAC.Children.Add(el)
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersVAC
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)


                Next
            ElseIf strName = "Hyper-V Hypervisor Virtual Processor" Then
                Dim DictionaryList As New Dictionary(Of String, String)
                ' Here the value is the help text, and the category is the fixed name written into
                ' the Tag.
                DictionaryList.Add("% Guest Run Time", "The percentage of time spent by the virtual processor in guest code.")
                DictionaryList.Add("% Hypervisor Run Time", "The percentage of time spent by the virtual processor in hypervisor code.")
                DictionaryList.Add("% Total Run Time", "The percentage of time spent by the virtual processor in guest and hypervisor code.")

                For Each c As KeyValuePair(Of String, String) In DictionaryList
                    tvCountersVAC = New StackPanel()
                    tvCountersVAC.Orientation = Orientation.Horizontal
                    el = New CheckBox()

                    Try
                        Dim counts = lstCounterCategory.Where(Function(varCounter) varCounter.CounterName = c.Key And varCounter.CounterCategory = strName).ToList
                        If counts.count > 0 Then
                            el.IsChecked = True
                        End If
                    Catch ex As Exception

                    End Try

                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked

                    el.Margin = New Thickness(4)
                    el.Content = c.Key
                    el.Tag = "Hyper-V Hypervisor Virtual Processor" & "|" & HostName & "|" & "VM Processor" & "|" & c.Value
                    tvCountersVAC.Children.Add(el)

                    'Add the Counter to the Tree View
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersVAC
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)
                Next

            ElseIf strName = "Hyper-V Virtual Network Adapter" Then

                Dim DictionaryList As New Dictionary(Of String, String)
                DictionaryList.Add("Bytes Sent/sec", "This counter represents the total number of bytes recevied by the network adapter.")
                DictionaryList.Add("Bytes/sec", "This counter represents the total number of bytes that have traversed the network adapter.")
                DictionaryList.Add("Bytes Received/sec", "This counter represents the total number of bytes per second traversing the network adapter.")

                For Each c As KeyValuePair(Of String, String) In DictionaryList
                    tvCountersVAC = New StackPanel()
                    tvCountersVAC.Orientation = Orientation.Horizontal
                    el = New CheckBox()

                    Try
                        Dim counts = lstCounterCategory.Where(Function(varCounter) varCounter.CounterName = c.Key And varCounter.CounterCategory = strName).ToList
                        If counts.count > 0 Then
                            el.IsChecked = True
                        End If
                    Catch ex As Exception

                    End Try

                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked

                    el.Margin = New Thickness(4)
                    el.Content = c.Key
                    el.Tag = "Hyper-V Virtual Network Adapter" & "|" & HostName & "|" & "VM Network" & "|" & c.Value
                    tvCountersVAC.Children.Add(el)

                    'Add the Counter to the Tree View
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersVAC
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)
                Next


            ElseIf strName = "Hyper-V Virtual Storage Device" Then
                Dim DictionaryList As New Dictionary(Of String, String)
                DictionaryList.Add("Read Bytes/Sec", "This counter represents the total number of bytes that have been read per second on this virtual device.")
                DictionaryList.Add("Write Bytes/Sec", "This counter represents the total number of bytes that have been written per second on this virtual device.")

                For Each c As KeyValuePair(Of String, String) In DictionaryList

                    'Add the Counter to the Tree View
                    tvCountersVAC = New StackPanel()
                    tvCountersVAC.Orientation = Orientation.Horizontal
                    el = New CheckBox()

                    Try
                        Dim counts = lstCounterCategory.Where(Function(varCounter) varCounter.CounterName = c.Key And varCounter.CounterCategory = strName).ToList
                        If counts.count > 0 Then
                            el.IsChecked = True
                        End If
                    Catch ex As Exception

                    End Try

                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked
                    el.Margin = New Thickness(4)

                    el.Content = c.Key
                    el.Tag = "Hyper-V Virtual Storage Device" & "|" & HostName & "|" & "VM Storage" & "|" & c.Value
                    tvCountersVAC.Children.Add(el)

                    'Add the Counter to the Tree View
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersVAC
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)
                Next
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCounterForHost")
        End Try
    End Sub

    ''' <summary>
    ''' Host counterpart of the VM favourites. It adds fixed checkboxes with built-in help text for
    ''' Memory, Hyper-V Hypervisor Logical Processor, Network Interface or LogicalDisk, and nothing
    ''' for any other name.
    ''' </summary>
    Private Sub GetFavouritePerformanceCounterForHost(ByVal HostName As String, ByVal tv As TreeViewItem, ByVal strName As String)

        Dim el As CheckBox
        Dim lstCounter As New ArrayList()
        Dim tvCountersFP As StackPanel
        Dim tvCounterItem As TreeViewItem


        Try
            If strName = "Memory" Then
                Dim DictionaryList As New Dictionary(Of String, String)
                DictionaryList.Add("Available MBytes", "Available MBytes is the amount of physical memory, in Megabytes, immediately available for allocation to a process or for system use. It is equal to the sum of memory assigned to the standby (cached), free and zero page lists. For a full explanation of the memory manager, refer to MSDN and/or the System Performance and Troubleshooting Guide chapter in the Windows Server 2003 Resource Kit.")
                DictionaryList.Add("% Committed Bytes In Use", "% Committed Bytes In Use is the ratio of Memory\\Committed Bytes to the Memory\\Commit Limit. Committed memory is the physical memory in use for which space has been reserved in the paging file should it need to be written to disk. The commit limit is determined by the size of the paging file.  If the paging file is enlarged, the commit limit increases, and the ratio is reduced). This counter displays the current percentage value only; it is not an average.")
                DictionaryList.Add("Free System Page Table Entries", "Free System Page Table Entries is the number of page table entries not currently in used by the system.  This counter displays the last observed value only; it is not an average.")
                DictionaryList.Add("Pool NonPaged Bytes", "Pool Nonpaged Bytes is the size, in bytes, of the nonpaged pool, an area of system memory (physical memory used by the operating system) for objects that cannot be written to disk, but must remain in physical memory as long as they are allocated.  Memory\\Pool Nonpaged Bytes is calculated differently than Process\\Pool Nonpaged Bytes, so it might not equal Process\\Pool Nonpaged Bytes\\_Total.  This counter displays the last observed value only; it is not an average.")
                DictionaryList.Add("Pool Paged Bytes", "Pool Paged Bytes is the size, in bytes, of the paged pool, an area of system memory (physical memory used by the operating system) for objects that can be written to disk when they are not being used.  Memory\\Pool Paged Bytes is calculated differently than Process\\Pool Paged Bytes, so it might not equal Process\\Pool Paged Bytes\\_Total. This counter displays the last observed value only; it is not an average.")
                DictionaryList.Add("Pages/sec", "Pages/sec is the rate at which pages are read from or written to disk to resolve hard page faults. This counter is a primary indicator of the kinds of faults that cause system-wide delays.  It is the sum of Memory\\Pages Input/sec and Memory\\Pages Output/sec.  It is counted in numbers of pages, so it can be compared to other counts of pages, such as Memory\\Page Faults/sec, without conversion. It includes pages retrieved to satisfy faults in the file system cache (usually requested by applications) non-cached mapped memory files.")
                For Each c As KeyValuePair(Of String, String) In DictionaryList

                    tvCountersFP = New StackPanel()
                    tvCountersFP.Orientation = Orientation.Horizontal
                    el = New CheckBox()
                    Try
                        ' strName is the category both here and in the Tag. A counter already
                        ' checked under the Memory node therefore shows as checked here when
                        ' Favorites is first expanded.
                        Dim counts = lstCounterCategory.Where(Function(varCounter) varCounter.CounterName = c.Key And varCounter.CounterCategory = strName).ToList
                        If counts.count > 0 Then
                            el.IsChecked = True
                        End If
                    Catch ex As Exception
                    End Try

                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked
                    el.Content = c.Key
                    el.Tag = "Memory" & "|" & HostName & "|" & "Host Memory" & "|" & c.Value
                    el.Margin = New Thickness(4)
                    tvCountersFP.Children.Add(el)
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersFP
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)


                Next
            ElseIf strName = "Hyper-V Hypervisor Logical Processor" Then
                Dim DictionaryList As New Dictionary(Of String, String)
                DictionaryList.Add("% Guest Run Time", "The percentage of time spent by the processor in guest code.")
                DictionaryList.Add("% Hypervisor Run Time", "The percentage of time spent by the processor in hypervisor code.")
                DictionaryList.Add("% Total Run Time", "The percentage of time spent by the processor in guest and hypervisor code.")
                DictionaryList.Add("% Idle Time", "The percentage of time spent by the processor in an idle state.")

                For Each c As KeyValuePair(Of String, String) In DictionaryList
                    tvCountersFP = New StackPanel()
                    tvCountersFP.Orientation = Orientation.Horizontal
                    el = New CheckBox()
                    Try
                        Dim counts = lstCounterCategory.Where(Function(varCounter) varCounter.CounterName = c.Key And varCounter.CounterCategory = strName).ToList
                        If counts.count > 0 Then
                            el.IsChecked = True
                        End If
                    Catch ex As Exception
                    End Try

                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked

                    el.Margin = New Thickness(4)
                    el.Content = c.Key
                    ' The logical processor tag uses the group label "Host Processor", the same
                    ' label the processor sub-nodes use, so both paths store identical entries.
                    el.Tag = strName & "|" & HostName & "|" & "Host Processor|" & c.Value
                    tvCountersFP.Children.Add(el)

                    'Add the Counter to the Tree View
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersFP
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)

                Next

            ElseIf strName = "Network Interface" Then
                Dim DictionaryList As New Dictionary(Of String, String)
                DictionaryList.Add("Bytes Total/sec", "Bytes Total/sec is the rate at which bytes are sent and received over each network adapter, including framing characters. Network Interface\Bytes Total/sec is a sum of Network Interface\Bytes Received/sec and Network Interface\Bytes Sent/sec.")
                DictionaryList.Add("Output Queue Length", "Output Queue Length is the length of the output packet queue (in packets). If this is longer than two, there are delays and the bottleneck should be found and eliminated, if possible. Since the requests are queued by the Network Driver Interface Specification (NDIS) in this implementation, this will always be 0.")
                DictionaryList.Add("Current Bandwidth", "Current Bandwidth is an estimate of the current bandwidth of the network interface in bits per second (BPS).  For interfaces that do not vary in bandwidth or for those where no accurate estimation can be made, this value is the nominal bandwidth.")

                For Each c As KeyValuePair(Of String, String) In DictionaryList
                    tvCountersFP = New StackPanel()
                    tvCountersFP.Orientation = Orientation.Horizontal

                    el = New CheckBox
                    Try
                        Dim counts = lstCounterCategory.Where(Function(varCounter) varCounter.CounterName = c.Key And varCounter.CounterCategory = strName).ToList
                        If counts.count > 0 Then
                            el.IsChecked = True
                        End If
                    Catch ex As Exception

                    End Try

                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked

                    el.Margin = New Thickness(4)
                    el.Content = c.Key
                    el.Tag = "Network Interface|" & HostName & "|" & "Host Network" & "|" & c.Value


                    tvCountersFP.Children.Add(el)

                    'Add the Counter to the Tree View
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersFP
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)

                Next


            ElseIf strName = "LogicalDisk" Then
                Dim DictionaryList As New Dictionary(Of String, String)
                DictionaryList.Add("% Free Space", "% Free Space is the percentage of total usable space on the selected logical disk drive that was free.")
                DictionaryList.Add("% Idle Time", "% Idle Time reports the percentage of time during the sample interval that the disk was idle.")
                DictionaryList.Add("Avg. Disk sec/Read", "Avg. Disk sec/Read is the average time, in seconds, of a read of data from the disk.")
                DictionaryList.Add("Avg. Disk sec/Write", "Avg. Disk sec/Write is the average time, in seconds, of a write of data to the disk.")
                DictionaryList.Add("Avg. Disk Queue Length", "Avg. Disk Queue Length is the average number of both read and write requests that were queued for the selected disk during the sample interval.")

                For Each c As KeyValuePair(Of String, String) In DictionaryList
                    tvCountersFP = New StackPanel()
                    tvCountersFP.Orientation = Orientation.Horizontal
                    el = New CheckBox
                    Try
                        Dim counts = lstCounterCategory.Where(Function(varCounter) varCounter.CounterName = c.Key And varCounter.CounterCategory = strName).ToList
                        If counts.count > 0 Then
                            el.IsChecked = True
                        End If
                    Catch ex As Exception
                    End Try

                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked
                    el.Margin = New Thickness(4)
                    el.Content = c.Key
                    el.Tag = "LogicalDisk|" & HostName & "|" & "Host Storage|" & c.Value
                    tvCountersFP.Children.Add(el)
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersFP
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)

                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCounterForHost")
        End Try

    End Sub

    ''' <summary>
    ''' Lists the counters of one category on the host as checkboxes under tv, pre-checked from
    ''' lstCounterCategory. Each branch reads live counter names and help text from HostName. If the
    ''' host cannot be reached, the call throws, the error is logged, and whatever was added so far
    ''' stays.
    ''' </summary>
    Private Sub GetPerformanceCounterForHost(ByVal HostName As String, ByVal strName As String, ByVal tv As TreeViewItem, Optional ByVal trueCategory As String = "")
        Dim el As CheckBox
        Dim lstCounter As New ArrayList()
        Dim tvCountersC As StackPanel
        Dim tvCounterItem As TreeViewItem

        Try
            ' The placeholder child is cleared first. A name that matches no branch leaves the
            ' node empty.
            tv.Items.Clear()
            If strName = "Memory" Then
                Dim PerfCatC As PerformanceCounterCategory = New PerformanceCounterCategory("Memory", HostName)
                ' Memory counters are read without an instance name.
                lstCounter.AddRange(PerfCatC.GetCounters)
                For Each c As PerformanceCounter In lstCounter
                    tvCountersC = New StackPanel()
                    tvCountersC.Orientation = Orientation.Horizontal
                    el = New CheckBox()
                    Try
                        Dim counts = lstCounterCategory.Where(Function(varCounter) varCounter.CounterName = c.CounterName And varCounter.CounterCategory = "Memory").ToList
                        If counts.count > 0 Then
                            el.IsChecked = True
                        End If
                    Catch ex As Exception
                    End Try
                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked
                    el.Content = c.CounterName
                    el.Tag = "Memory" & "|" & HostName & "|" & "Host Memory" & "|" & c.CounterHelp.ToString
                    el.Margin = New Thickness(4)
                    tvCountersC.Children.Add(el)

                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersC
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)
                Next
            ElseIf (strName = "Processor" Or trueCategory = "Processor") Then
                ' The category here is strName, the sub-node text such as "Hyper-V Hypervisor
                ' Logical Processor". trueCategory only chose this branch.
                Dim PerfCatC As PerformanceCounterCategory = New PerformanceCounterCategory(strName, HostName)
                Dim vrInstances As String() = PerfCatC.GetInstanceNames

                If vrInstances.Length <> 0 Then
                    For i As Integer = 0 To vrInstances.Length - 1
                        ' Only the "_Total" instance supplies counters, matched exactly and
                        ' case-sensitively, so each counter appears once. A category without that
                        ' instance shows no checkboxes.
                        If String.Equals(vrInstances(i), "_Total") Then
                            lstCounter.AddRange(PerfCatC.GetCounters(vrInstances(i)))
                        End If
                    Next
                End If


                For Each c As PerformanceCounter In lstCounter
                    tvCountersC = New StackPanel()
                    tvCountersC.Orientation = Orientation.Horizontal
                    el = New CheckBox()
                    If lstCounterCategory.Count > 0 Then
                        Dim Category = c.CounterName
                        ' The pre-check compares with strName, which is also the first Tag part
                        ' below. The stored category is therefore the sub-node's category rather
                        ' than Processor.
                        Dim CounterCategories = lstCounterCategory.Where(Function(Count) Count.CounterName = c.CounterName And Count.CounterCategory = strName).ToList
                        If CounterCategories.Count > 0 Then
                            el.IsChecked = True
                        End If
                    End If

                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked
                    el.Margin = New Thickness(4)
                    el.Content = c.CounterName
                    el.Tag = strName & "|" & HostName & "|" & "Host Processor|" & c.CounterHelp.ToString

                    tvCountersC.Children.Add(el)
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersC
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)
                Next
            ElseIf strName = "Network Interface" Then
                Dim lstInstances As New ArrayList()
                Dim PerfCatC As PerformanceCounterCategory = New PerformanceCounterCategory("Network Interface", HostName)
                Dim vrInstances As String() = PerfCatC.GetInstanceNames
                Dim tmpDict As New Dictionary(Of String, String)

                If vrInstances.Length <> 0 Then
                    For i As Integer = 0 To vrInstances.Length - 1
                        ' Counters from every instance are gathered, then reduced to one per name,
                        ' keeping the help text of the first instance seen. Two adapters that both
                        ' report Bytes Total/sec yield a single checkbox.
                        lstInstances.AddRange(PerfCatC.GetCounters(vrInstances(i)))
                    Next

                    For Each GetCounter As PerformanceCounter In lstInstances
                        If tmpDict.ContainsKey(GetCounter.CounterName) = False Then
                            tmpDict.Add(GetCounter.CounterName, GetCounter.CounterHelp.ToString)
                        End If
                    Next
                End If

                For Each c As KeyValuePair(Of String, String) In tmpDict
                    tvCountersC = New StackPanel()
                    tvCountersC.Orientation = Orientation.Horizontal

                    el = New CheckBox()
                    Try
                        Dim categories = lstCounterCategory.Where(Function(varCounter) varCounter.CounterName = c.Key And varCounter.CounterCategory = "Network Interface").ToList
                        If categories.count > 0 Then
                            el.IsChecked = True
                        End If
                    Catch ex As Exception
                    End Try
                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked
                    el.Margin = New Thickness(4)
                    el.Content = c.Key
                    el.Tag = "Network Interface|" & HostName & "|" & "Host Network|" & c.Value.ToString
                    tvCountersC.Children.Add(el)

                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersC
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)
                Next

            ElseIf strName = "LogicalDisk" Then
                Dim lstLogicalDisk As New ArrayList()
                Dim tmpDict As New Dictionary(Of String, String)
                Dim PerfCatC As PerformanceCounterCategory = New PerformanceCounterCategory("LogicalDisk", HostName)
                Dim vrInstances As String() = PerfCatC.GetInstanceNames

                If vrInstances.Length <> 0 Then
                    For i As Integer = 0 To vrInstances.Length - 1
                        ' Disks are reduced to one entry per counter name in the same way as
                        ' network interfaces.
                        lstLogicalDisk.AddRange(PerfCatC.GetCounters(vrInstances(i)))
                    Next

                    For Each GetCounter As PerformanceCounter In lstLogicalDisk
                        If tmpDict.ContainsKey(GetCounter.CounterName) = False Then
                            tmpDict.Add(GetCounter.CounterName, GetCounter.CounterHelp.ToString)
                        End If
                    Next
                End If


                For Each c As KeyValuePair(Of String, String) In tmpDict
                    tvCountersC = New StackPanel()
                    tvCountersC.Orientation = Orientation.Horizontal
                    el = New CheckBox()

                    Try
                        Dim categories = lstCounterCategory.Where(Function(varCounter) varCounter.CounterName = c.Key And varCounter.CounterCategory = "LogicalDisk").ToList
                        If categories.count > 0 Then
                            el.IsChecked = True
                        End If

                    Catch ex As Exception

                    End Try
                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked
                    el.Margin = New Thickness(4)
                    el.Content = c.Key
                    el.Tag = "LogicalDisk" & "|" & HostName & "|" & "Host Storage|" & c.Value.ToString
                    tvCountersC.Children.Add(el)
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersC
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)
                Next

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "GetPerformanceCounterForHost")
        End Try
    End Sub


    ''' <summary>
    ''' Chooses the loader from the group name. vmName carries the counter category of the expanded
    ''' sub-node, and a group outside the four names adds nothing.
    ''' </summary>
    Private Sub GetPerformanceCounterForVM(ByVal HostName As String, ByVal vmName As String, ByVal strName As String, ByVal tv As TreeViewItem)
        Try

            If strName = "Memory" Then
                GetVMMemoryPerformanceCounters(HostName, vmName, tv)
            ElseIf strName = "Processor" Then
                GetVMProcessorPerformanceCounters(HostName, vmName, tv)
            ElseIf strName = "Network" Then
                GetVMNetworkPerformanceCounters(HostName, vmName, tv)
            ElseIf strName = "Storage" Then
                GetVMStoragePerformanceCounters(HostName, vmName, tv)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "GetPerformanceCounterForVM")
        End Try
    End Sub

    ''' <summary>
    ''' Lists the counters of one Hyper-V category on the host for the VM memory group. With no
    ''' instances the list stays empty. If the category does not exist on the host, a single "No
    ''' Counters Exist" item is shown instead.
    ''' </summary>
    Private Sub GetVMMemoryPerformanceCounters(ByVal HostName As String, ByVal vmName As String, ByVal tv As TreeViewItem)
        Dim el As CheckBox
        Dim lstCounter As New List(Of String)
        Dim tvCountersVM As StackPanel
        Dim tvCounterItem As TreeViewItem
        Try
            tv.Items.Clear()
            Dim lstInstances As New ArrayList()
            Dim PerfCatVM As PerformanceCounterCategory = New PerformanceCounterCategory(vmName, HostName)

            If PerformanceCounterCategory.Exists(vmName, HostName) = True Then
                Dim vmInstances As String() = PerfCatVM.GetInstanceNames

                Dim tmpDict As New Dictionary(Of String, String)

                If vmInstances.Length <> 0 Then

                    For i As Integer = 0 To vmInstances.Length - 1
                        lstInstances.AddRange(PerfCatVM.GetCounters(vmInstances(i)))
                        ' Exit For stops after the first instance, so counters are taken from that
                        ' one instance only.
                        Exit For
                    Next

                    For Each GetCounter As PerformanceCounter In lstInstances
                        If tmpDict.ContainsKey(GetCounter.CounterName) = False Then
                            tmpDict.Add(GetCounter.CounterName, GetCounter.CounterHelp.ToString)
                        End If
                    Next
                End If

                For Each c As KeyValuePair(Of String, String) In tmpDict
                    tvCountersVM = New StackPanel()
                    tvCountersVM.Orientation = Orientation.Horizontal
                    el = New CheckBox()

                    Try

                        If lstCounterCategory.Count > 0 Then
                            ' Pre-checks by counter name, using vmName (the category) as
                            ' CounterCategory. vmName is also the first Tag part, so saved rows
                            ' for this category check their boxes.
                            Dim counts = lstCounterCategory.Where(Function(Count) Count.CounterName = c.Key And Count.CounterCategory = vmName).ToList
                            If counts.Count > 0 Then
                                el.IsChecked = True
                            End If
                        End If

                    Catch ex As Exception

                    End Try
                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked
                    el.Margin = New Thickness(4)
                    el.Content = c.Key
                    ' Tag example: "Hyper-V VM Vid Partition|HV01|VM Memory|" followed by the help
                    ' text, where HV01 is the VM's host.
                    el.Tag = vmName & "|" & HostName & "|" & "VM Memory|" & c.Value

                    tvCountersVM.Children.Add(el)
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersVM
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)
                Next
            Else
                ' Shown when the category is absent on the host: an icon and text in one item
                ' tagged "NoCounters". The node is expanded so the message is visible at once.
                tvCountersVM = New StackPanel()
                tvCountersVM.Orientation = Orientation.Horizontal
                Dim txt As New TextBlock
                Dim Imgrule = New Image()
                Imgrule.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                Imgrule.Height = 15
                tvCountersVM.Children.Add(Imgrule)
                txt.Text = "No Counters Exist"
                tvCountersVM.Children.Add(txt)
                tvCounterItem = New TreeViewItem()
                tvCounterItem.Header = tvCountersVM
                tvCounterItem.Tag = "NoCounters"
                tvCounterItem.Margin = New Thickness(4)
                tv.Items.Add(tvCounterItem)
                tv.IsExpanded = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "GetVMMemoryPerformanceCounters")
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as the memory loader, with one addition: a category that reports no instances
    ''' still lists its counters, read without an instance name.
    ''' </summary>
    Private Sub GetVMProcessorPerformanceCounters(ByVal HostName As String, ByVal vmName As String, ByVal tv As TreeViewItem)

        Dim tmpDict As Dictionary(Of String, String)
        Dim el As CheckBox
        Dim lstCounter As New List(Of String)
        Dim tvCountersVM As StackPanel
        Dim tvCounterItem As TreeViewItem

        Try
            tv.Items.Clear()
            Dim lstInstances As New ArrayList()
            Dim PerfCatVM As PerformanceCounterCategory = New PerformanceCounterCategory(vmName, HostName)

            If PerformanceCounterCategory.Exists(vmName, HostName) = True Then
                Dim vmInstances As String() = PerfCatVM.GetInstanceNames

                If vmInstances.Length <> 0 Then
                    tmpDict = New Dictionary(Of String, String)
                    For i As Integer = 0 To vmInstances.Length - 1
                        lstInstances.AddRange(PerfCatVM.GetCounters(vmInstances(i)))
                        ' Only the first instance is read, as in the memory loader.
                        Exit For
                    Next

                    For Each GetCounter As PerformanceCounter In lstInstances
                        If tmpDict.ContainsKey(GetCounter.CounterName) = False Then
                            tmpDict.Add(GetCounter.CounterName, GetCounter.CounterHelp.ToString)
                        End If
                    Next
                Else
                    tmpDict = New Dictionary(Of String, String)
                    lstInstances.AddRange(PerfCatVM.GetCounters())

                    For Each GetCounter As PerformanceCounter In lstInstances
                        If tmpDict.ContainsKey(GetCounter.CounterName) = False Then
                            tmpDict.Add(GetCounter.CounterName, GetCounter.CounterHelp.ToString)
                        End If
                    Next
                End If

                For Each c As KeyValuePair(Of String, String) In tmpDict
                    tvCountersVM = New StackPanel()
                    tvCountersVM.Orientation = Orientation.Horizontal
                    el = New CheckBox()
                    Try
                        If lstCounterCategory.Count > 0 Then
                            Dim counts = lstCounterCategory.Where(Function(Count) Count.CounterName = c.Key And Count.CounterCategory = vmName).ToList
                            If counts.Count > 0 Then
                                el.IsChecked = True
                            End If
                        End If
                    Catch ex As Exception

                    End Try

                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked
                    el.Margin = New Thickness(4)
                    el.Content = c.Key

                    el.Tag = vmName & "|" & HostName & "|" & "VM Processor|" & c.Value

                    tvCountersVM.Children.Add(el)
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersVM
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)
                Next
            Else
                tvCountersVM = New StackPanel()
                tvCountersVM.Orientation = Orientation.Horizontal
                Dim txt As New TextBlock
                Dim Imgrule = New Image()
                Imgrule.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                Imgrule.Height = 15
                tvCountersVM.Children.Add(Imgrule)
                txt.Text = "No Counters Exist"
                tvCountersVM.Children.Add(txt)
                tvCounterItem = New TreeViewItem()
                tvCounterItem.Header = tvCountersVM
                tvCounterItem.Tag = "NoCounters"
                tvCounterItem.Margin = New Thickness(4)
                tv.Items.Add(tvCounterItem)
                tv.IsExpanded = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMProcessorPerformanceCounters")
        End Try
    End Sub

    ''' <summary>
    ''' Network loader. Counters from every instance of the category are merged by name, so several
    ''' instances still yield one checkbox per counter name.
    ''' </summary>
    Private Sub GetVMNetworkPerformanceCounters(ByVal HostName As String, ByVal vmName As String, ByVal tv As TreeViewItem)
        Dim el As CheckBox
        Dim lstCounter As New List(Of String)
        Dim tmpDict As New Dictionary(Of String, String)
        Dim tvCountersVM As StackPanel
        Dim tvCounterItem As TreeViewItem
        Try
            tv.Items.Clear()
            Dim lstInstances As New ArrayList()
            Dim PerfCatVM As PerformanceCounterCategory = New PerformanceCounterCategory(vmName, HostName)
            If PerformanceCounterCategory.Exists(vmName, HostName) = True Then
                Dim vmInstances As String() = PerfCatVM.GetInstanceNames

                If vmInstances.Length <> 0 Then
                    For i As Integer = 0 To vmInstances.Length - 1
                        lstInstances.AddRange(PerfCatVM.GetCounters(vmInstances(i)))
                    Next

                    For Each GetCounter As PerformanceCounter In lstInstances
                        If tmpDict.ContainsKey(GetCounter.CounterName) = False Then
                            tmpDict.Add(GetCounter.CounterName, GetCounter.CounterHelp.ToString)
                        End If
                    Next
                End If

                For Each c As KeyValuePair(Of String, String) In tmpDict
                    tvCountersVM = New StackPanel()
                    tvCountersVM.Orientation = Orientation.Horizontal
                    el = New CheckBox()

                    Try

                        If lstCounterCategory.Count > 0 Then
                            Dim counts = lstCounterCategory.Where(Function(Count) Count.CounterName = c.Key And Count.CounterCategory = vmName).ToList
                            If counts.Count > 0 Then
                                el.IsChecked = True
                            End If
                        End If
                    Catch ex As Exception

                    End Try

                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked
                    el.Margin = New Thickness(4)
                    el.Content = c.Key

                    el.Tag = vmName & "|" & HostName & "|" & "VM Network|" & c.Value

                    tvCountersVM.Children.Add(el)
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersVM
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)
                Next
            Else
                tvCountersVM = New StackPanel()
                tvCountersVM.Orientation = Orientation.Horizontal
                Dim txt As New TextBlock
                Dim Imgrule = New Image()
                Imgrule.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                Imgrule.Height = 15
                tvCountersVM.Children.Add(Imgrule)
                txt.Text = "No Counters Exist"
                tvCountersVM.Children.Add(txt)
                tvCounterItem = New TreeViewItem()
                tvCounterItem.Header = tvCountersVM
                tvCounterItem.Tag = "NoCounters"
                tvCounterItem.Margin = New Thickness(4)
                tv.Items.Add(tvCounterItem)
                tv.IsExpanded = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMNetworkPerformanceCounters")
        End Try
    End Sub
    ''' <summary>
    ''' Storage loader. It matches the network loader except for the "VM Storage" group label in the
    ''' Tag.
    ''' </summary>
    Private Sub GetVMStoragePerformanceCounters(ByVal HostName As String, ByVal vmName As String, ByVal tv As TreeViewItem)
        Dim el As CheckBox
        Dim lstCounter As New List(Of String)
        Dim tmpDict As New Dictionary(Of String, String)
        Dim tvCountersVM As StackPanel
        Dim tvCounterItem As TreeViewItem

        Try
            tv.Items.Clear()
            Dim lstInstances As New ArrayList()
            Dim PerfCatVM As PerformanceCounterCategory = New PerformanceCounterCategory(vmName, HostName)
            If PerformanceCounterCategory.Exists(vmName, HostName) = True Then
                Dim vmInstances As String() = PerfCatVM.GetInstanceNames

                If vmInstances.Length <> 0 Then
                    For i As Integer = 0 To vmInstances.Length - 1
                        lstInstances.AddRange(PerfCatVM.GetCounters(vmInstances(i)))
                    Next

                    For Each GetCounter As PerformanceCounter In lstInstances
                        If tmpDict.ContainsKey(GetCounter.CounterName) = False Then
                            tmpDict.Add(GetCounter.CounterName, GetCounter.CounterHelp.ToString)
                        End If
                    Next
                End If

                For Each c As KeyValuePair(Of String, String) In tmpDict
                    tvCountersVM = New StackPanel()
                    tvCountersVM.Orientation = Orientation.Horizontal
                    el = New CheckBox()
                    Try
                        If lstCounterCategory.Count > 0 Then
                            Dim counts = lstCounterCategory.Where(Function(Count) Count.CounterName = c.Key And Count.CounterCategory = vmName).ToList
                            If counts.Count > 0 Then
                                el.IsChecked = True
                            End If
                        End If

                    Catch ex As Exception


                    End Try

                    AddHandler el.Checked, AddressOf CounterChecked
                    AddHandler el.Unchecked, AddressOf CounterUnchecked
                    el.Margin = New Thickness(4)
                    el.Content = c.Key
                    el.Tag = vmName & "|" & HostName & "|" & "VM Storage|" & c.Value

                    tvCountersVM.Children.Add(el)
                    tvCounterItem = New TreeViewItem()
                    tvCounterItem.Header = tvCountersVM
                    tvCounterItem.Margin = New Thickness(4)
                    tv.Items.Add(tvCounterItem)
                Next
            Else
                tvCountersVM = New StackPanel()
                tvCountersVM.Orientation = Orientation.Horizontal
                Dim txt As New TextBlock
                Dim Imgrule = New Image()
                Imgrule.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                Imgrule.Height = 15
                tvCountersVM.Children.Add(Imgrule)
                txt.Text = "No Counters Exist"
                tvCountersVM.Children.Add(txt)
                tvCounterItem = New TreeViewItem()
                tvCounterItem.Header = tvCountersVM
                tvCounterItem.Tag = "NoCounters"
                tvCounterItem.Margin = New Thickness(4)
                tv.Items.Add(tvCounterItem)
                tv.IsExpanded = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMStoragePerformanceCounters")
        End Try
    End Sub

    ''' <summary>
    ''' Adds eight fixed summary checkboxes under the VM Summary node. They are not host performance
    ''' counters. Their category is the literal "VM Summary " with a trailing space, and the third
    ''' Tag part names the area: Processor, Memory or Hard Disk.
    ''' </summary>
    Private Sub GetVMSummaryPerformanceCounters(ByVal HostName As String, ByVal tvCounterItem As TreeViewItem)
        Dim varDictionaryList As New Dictionary(Of String, String)
        Dim tvCounter As StackPanel
        Dim checkedCounter As CheckBox
        Dim tvCounterItem2 As TreeViewItem
        Try
            varDictionaryList.Add("CPU Usage %", "Processor")
            varDictionaryList.Add("Start Up Memory (MB)", "Memory")
            varDictionaryList.Add("Minimum Memory (MB)", "Memory")
            varDictionaryList.Add("Maximum Memory (MB)", "Memory")
            varDictionaryList.Add("Assigned Memory (MB)", "Memory")
            varDictionaryList.Add("Memory Demand (MB)", "Memory")
            varDictionaryList.Add("Maximum Disk Size (GB)", "Hard Disk")
            varDictionaryList.Add("Current Disk Size (GB)", "Hard Disk")

            For Each c As KeyValuePair(Of String, String) In varDictionaryList
                tvCounter = New StackPanel
                tvCounter.Orientation = Orientation.Horizontal
                checkedCounter = New CheckBox()
                Try
                    ' The pre-check compares against the "VM Summary " category that CounterChecked stores.
                    Dim counts = lstCounterCategory.Where(Function(varCounter) varCounter.CounterName = c.Key And varCounter.CounterCategory = "VM Summary ").ToList
                    If counts.count > 0 Then
                        checkedCounter.IsChecked = True
                    End If
                Catch ex As Exception
                End Try

                AddHandler checkedCounter.Checked, AddressOf CounterChecked
                AddHandler checkedCounter.Unchecked, AddressOf CounterUnchecked
                checkedCounter.Content = c.Key
                ' The tag ends in "| " so that a fourth part exists; it is a single space.
                ' CounterChecked reads parts 0 to 3 and would fail on a shorter tag.
                checkedCounter.Tag = "VM Summary |" & HostName & "|" & c.Value & "| "
                checkedCounter.Margin = New Thickness(4)
                tvCounter.Children.Add(checkedCounter)
                tvCounterItem2 = New TreeViewItem()
                tvCounterItem2.Header = tvCounter
                tvCounterItem2.Margin = New Thickness(4)
                tvCounterItem.Items.Add(tvCounterItem2)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFavouritePerformanceCounterForHost")
        End Try
    End Sub
#Region "Checkbox Events"

    ''' <summary>
    ''' Adds the checked counter to lstCounterCategory unless the same counter name and category are
    ''' already there, then shows its help text. It reads the checkbox from OriginalSource and
    ''' depends on the four-part Tag. Any exception here is swallowed without being logged.
    ''' </summary>
    Private Sub CounterChecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim cbCounter As New CheckBox()
            Dim tempAttributes() As String

            Dim CheckAttributes As String = String.Empty
            Dim CheckProperty As String = String.Empty

            cbCounter = e.OriginalSource

            CheckAttributes = cbCounter.Tag
            ' For example, "LogicalDisk|HV01|Host Storage|% Free Space is the percentage..."
            ' splits into category, host, group label and help text. Help text containing '|'
            ' would be cut at its first '|'.
            tempAttributes = CheckAttributes.Split("|")
            CheckProperty = cbCounter.Content
            If cbCounter.IsChecked = True Then
                ' Matching on name and category means that checking a counter in two places, such
                ' as under its category and in Favorites, still keeps a single entry.
                Dim Counts = lstCounterCategory.Where(Function(Counter) Counter.CounterName = cbCounter.Content And Counter.CounterCategory = tempAttributes(0).ToString).ToList

                If Counts.Count > 0 Then
                ElseIf String.Equals(tempAttributes(0).ToString(), "VM Summary ", StringComparison.InvariantCultureIgnoreCase) Then
                    pnlDescription.Visibility = System.Windows.Visibility.Collapsed
                    lstCounterCategory.Add(New CounterCategoryClass() With {.HostName = tempAttributes(1).ToString, .CounterCategory = tempAttributes(0).ToString, .CounterName = CheckProperty, .Attributes = tempAttributes(0).ToString, .CounterDescription = tempAttributes(3).ToString})
                Else
                    pnlDescription.Visibility = System.Windows.Visibility.Visible
                    ' Regular counters keep the group label, such as Host Storage, as Attributes.
                    ' AddCounterIntoListview later writes it to the Attributes column.
                    lstCounterCategory.Add(New CounterCategoryClass() With {.HostName = tempAttributes(1).ToString, .CounterCategory = tempAttributes(0).ToString, .CounterName = CheckProperty, .Attributes = tempAttributes(2).ToString, .CounterDescription = tempAttributes(3).ToString})
                End If
                ' The description is updated even when the entry already existed.
                txtDescription.Text = tempAttributes(3).ToString
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes every entry with the unchecked counter's name and category, then clears the
    ''' description. ToList copies the matches first, so removing from lstCounterCategory inside the
    ''' loop is allowed. Exceptions are swallowed.
    ''' </summary>
    Private Sub CounterUnchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim UnCheckAttributes As String
        Dim UnCheckProperty As String
        Dim Counts
        Try
            Dim cbCounter As New CheckBox()
            Dim tempAttributes() As String

            UnCheckAttributes = String.Empty
            UnCheckProperty = String.Empty

            cbCounter = e.OriginalSource

            UnCheckAttributes = cbCounter.Tag
            UnCheckProperty = cbCounter.Content

            tempAttributes = UnCheckAttributes.Split("|")

            If cbCounter.IsChecked = False Then
                If lstCounterCategory.Count > 0 Then
                    Counts = lstCounterCategory.Where(Function(Counter) Counter.CounterName = cbCounter.Content And Counter.CounterCategory = tempAttributes(0).ToString).ToList
                    For Each removeCounter As CounterCategoryClass In Counts
                        lstCounterCategory.Remove(removeCounter)
                    Next
                End If
                txtDescription.Text = ""
            End If
        Catch ex As Exception


        End Try
    End Sub
#End Region

#End Region

#Region "Button Events"

    ''' <summary>
    ''' Writes the working selection to CounterTable: host rows when a host is selected, otherwise
    ''' rows for the selected VM plus each VM chosen in Apply To. The same list goes to every VM, so
    ''' they all receive the current VM's counters.
    ''' </summary>
    Private Sub btnAddCounter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If flagHost = True Then
                AddCounterIntoListview(lstCounterCategory, SelectedHost)
            ElseIf flagVM = True Then
                AddVMCounterIntoListView(lstCounterCategory, SelectedHost, SelectedVM)
                ' If the selected VM is also in lstSelectedVM, its rows are deleted and then
                ' written a second time with the same values.
                If lstSelectedVM.Count > 0 Then
                    For Each item As String In lstSelectedVM
                        AddVMCounterIntoListView(lstCounterCategory, SelectedHost, item)
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnAddCounter_Click")
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the selected list view rows from CounterTable and, where they belong to the current
    ''' owner, from lstCounterCategory, then rebuilds the list view. A multi-selection and a single
    ''' selection run the same search for each item.
    ''' </summary>
    Private Sub btnRemoveCounter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim objCounter As New CounterClass
        Dim CounterRow() As DataRow
        Dim SearchString As String
        Dim oRemoveCounter As CounterClass
        Try
            ' The loop walks SelectedItems while rows are removed from the table. This works
            ' because the list view's source is a separate list that is rebuilt only after the
            ' loop.
            If lstCounters.SelectedItems.Count > 1 Then
                For Each oRemoveCounter In lstCounters.SelectedItems
                    objCounter = oRemoveCounter
                    RemoveFromSelection(objCounter)
                    ' CounterName holds the category and CounterVariable the counter, as in the
                    ' columns. For the host row HV01/Memory/Available MBytes the filter is
                    ' HostName ='HV01' AND CounterName ='Memory' AND CounterVariable = 'Available
                    ' MBytes'.
                    SearchString = "HostName ='" & objCounter.HostName & "' AND CounterName ='" & objCounter.CounterName & "' AND CounterVariable = '" & objCounter.CounterVariable & "'"
                    CounterRow = CounterTable.Select(SearchString)
                    If CounterRow.Length > 0 Then
                        For Each row As DataRow In CounterRow
                            CounterTable.Rows.Remove(row)
                        Next
                    Else
                        ' When nothing matches on HostName, the item's name is tried as VMName.
                        ' This is how VM rows are found, since their list item shows the VM name
                        ' where host rows show the host.
                        SearchString = "VMName ='" & objCounter.HostName & "' AND CounterName ='" & objCounter.CounterName & "' AND CounterVariable = '" & objCounter.CounterVariable & "'"
                        CounterRow = CounterTable.Select(SearchString)
                        For Each row As DataRow In CounterRow
                            CounterTable.Rows.Remove(row)
                        Next
                    End If

                Next
                AddCounterToListViewFromDataTable(CounterTable)
                Return
            End If

            ' With one item or none selected, SelectedItem is used. Nothing means there is nothing
            ' to remove.
            objCounter = DirectCast(lstCounters.SelectedItem, CounterClass)

            If Not IsNothing(objCounter) Then
                RemoveFromSelection(objCounter)
                SearchString = "HostName ='" & objCounter.HostName & "' AND CounterName ='" & objCounter.CounterName & "' AND CounterVariable = '" & objCounter.CounterVariable & "'"
                CounterRow = CounterTable.Select(SearchString)
                If CounterRow.Length > 0 Then
                    For Each row As DataRow In CounterRow
                        CounterTable.Rows.Remove(row)
                    Next
                Else
                    SearchString = "VMName ='" & objCounter.HostName & "' AND CounterName ='" & objCounter.CounterName & "' AND CounterVariable = '" & objCounter.CounterVariable & "'"
                    CounterRow = CounterTable.Select(SearchString)
                    For Each row As DataRow In CounterRow
                        CounterTable.Rows.Remove(row)
                    Next
                End If
                AddCounterToListViewFromDataTable(CounterTable)
            Else
                Return
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnRemoveCounter_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Drops a removed counter from the working selection only when it belongs to the owner now
    ''' shown, because lstCounterCategory holds only that owner's counters.
    ''' </summary>
    Private Sub RemoveFromSelection(ByVal objCounter As CounterClass)
        ' For VM rows the list item's HostName is the VM name, so it is compared with SelectedVM
        ' when a VM is selected and with SelectedHost otherwise. Removing a VM01 row while HV01 is
        ' shown leaves the working list alone.
        If objCounter.HostName <> If(flagHost, SelectedHost, SelectedVM) Then Return
        ' Fields cross over here as well: the item's CounterVariable is the counter name and its
        ' CounterName is the category.
        lstCounterCategory.RemoveAll(Function(cc) cc.CounterName = objCounter.CounterVariable And cc.CounterCategory = objCounter.CounterName)
    End Sub

    ''' <summary>
    ''' Opens the Apply To dialog modally with the current VM list and HostList, and takes back its
    ''' VM list once it closes. btnAddCounter_Click then writes the current VM's counters for those
    ''' VMs too.
    ''' </summary>
    Private Sub btnApplyTo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim frmAppplyTo = New frmApplyTo
            frmAppplyTo.lstSelectedVM = lstSelectedVM
            frmAppplyTo.Hostlist = HostList
            frmAppplyTo.ShowDialog()
            lstSelectedVM = frmAppplyTo.lstSelectedVM
            frmAppplyTo = Nothing
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnApplyTo_Click")
        End Try
    End Sub
#End Region


End Class
