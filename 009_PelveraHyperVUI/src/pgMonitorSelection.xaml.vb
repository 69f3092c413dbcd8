' Lets the user pick a host or virtual machine from a tree and edit which performance counters are
' collected for it, keeping the choices in one shared DataTable. On load, hosts from HostDomains
' become top-level tree items and the VMs that HostList maps to each host become their children.
' Selecting an item parses its header text back into SelectedHost or SelectedVM, sets the
' mVariables resource flags and lists the matching rows. The counters button turns the current
' rows into a keyed dictionary and passes it to the WCounterSelection dialog. When the dialog
' closes, the rows for that host or VM are replaced with its result and the list is refreshed;
' host-level rows are told apart from VM rows by an empty VMName.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports System.Data
Imports Hyper_V_Suite_Common

Public Class pgMonitorSelection
#Region " Variables "
    ''' <summary>
    ''' Used as the log source by every logging method here except btnCounters_Click, which logs
    ''' under "Data Collector".
    ''' </summary>
    Public Const MODULE_NAME As String = "DataCollector-CounterSelection"

    ''' <summary>
    ''' Keyed by host name. Each value is split on "|" and its first two parts are passed to
    ''' WriteCredential, so a value without a "|" makes that write throw.
    ''' </summary>
    Public HostCredentials As New Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by VM name, with the owning host name as the value. LoadHost finds a host's VMs by
    ''' matching values and skips entries whose key is blank.
    ''' </summary>
    Public HostList As New Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by host name. The value is shown in parentheses after the host in its tree header, and
    ''' these keys decide which hosts appear in the tree.
    ''' </summary>
    Public HostDomains As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds the dictionary last returned by the counter dialog, mapping
    ''' "CounterName|CounterVariable" keys to "CounterName|HostName|Attributes" values.
    ''' </summary>
    Public HostCounter As New Dictionary(Of String, String)

    ''' <summary>
    ''' Shared store of chosen counters, with the columns HostName, VMName, CounterName,
    ''' CounterVariable and Attributes; host-level rows have an empty VMName. It may start as
    ''' Nothing, and the first save then creates it.
    ''' </summary>
    Private _CounterTable As DataTable
    Private _PerfCounterTable As DataTable
    Public DomainLst As New Dictionary(Of String, String)

    Private _SelectedHost As String
    Private _SelectedVM As String

    ''' <summary>
    ''' IS_HOST and IS_VM are only stored here. The mode that drives the handlers is the pair of
    ''' flags mVariables.IS_RESOURCE_HOST and mVariables.IS_RESOURCE_VM.
    ''' </summary>
    Private _IS_HOST As Boolean
    Private _IS_VM As Boolean

    ''' <summary>
    ''' VM names returned by the dialog; each of them receives the same counter set as the selected
    ''' VM.
    ''' </summary>
    Dim lstAppliedVM As New List(Of String)
#End Region

#Region " Properties "
    Public Property CounterTable() As DataTable
        Get
            Return _CounterTable
        End Get
        Set(value As DataTable)
            _CounterTable = value
        End Set
    End Property

    Public Property PerfCounterTable() As DataTable
        Get
            Return _PerfCounterTable
        End Get
        Set(value As DataTable)
            _PerfCounterTable = value
        End Set
    End Property

    Public Property IS_HOST() As Boolean
        Get
            Return _IS_HOST
        End Get
        Set(value As Boolean)
            _IS_HOST = value
        End Set
    End Property

    Public Property IS_VM() As Boolean
        Get
            Return _IS_VM
        End Get
        Set(value As Boolean)
            _IS_VM = value
        End Set
    End Property

    Public Property SelectedHost() As String
        Get
            Return _SelectedHost
        End Get
        Set(value As String)
            _SelectedHost = value
        End Set
    End Property

    Public Property SelectedVM() As String
        Get
            Return _SelectedVM
        End Get
        Set(value As String)
            _SelectedVM = value
        End Set
    End Property

#End Region

#Region " Procedures "

    ''' <summary>
    ''' Runs one edit cycle. It seeds a dictionary from CounterTable for the current host or VM and
    ''' shows WCounterSelection modally with it. It then writes the returned dictionary back to
    ''' CounterTable and the list view. An exception is logged and ends the click at that step.
    ''' </summary>
    Private Sub btnCounters_Click(sender As Object, e As RoutedEventArgs)
        Dim item As New Controls.TreeViewItem
        Dim win = Nothing
        Dim lblHostCounters As New TextBlock
        Dim objWin As WCounterSelection
        Try
            ' And evaluates both sides, and the message appears only when both names are empty, so
            ' a SelectedVM kept from an earlier VM selection lets the click through.
            If String.IsNullOrEmpty(Me.SelectedHost) And String.IsNullOrEmpty(Me.SelectedVM) Then
                MessageBox.Show("Please select the Host/VM", "Data Collector", MessageBoxButton.OK, MessageBoxImage.Information)
                Exit Sub

            End If
            ' Every HostCredentials entry is written on each click, whichever host is selected,
            ' before the dialog opens.
            AddHostIntoWindowsCredentials(Me.SelectedHost)
            Dim HstCounters As New Dictionary(Of String, String)
            ' The flags set by the last tree selection decide which rows seed the dialog. With
            ' neither flag set, the dialog gets an empty dictionary.
            If mVariables.IS_RESOURCE_HOST Then
                GetHostCounterFromDataTable(HstCounters, Me.SelectedHost)

            ElseIf mVariables.IS_RESOURCE_VM Then
                GetVMCounterFromDataTable(HstCounters, Me.SelectedHost, Me.SelectedVM)
            End If

            lstAppliedVM = New List(Of String)
            objWin = New WCounterSelection
            win = Window.GetWindow(Me)
            objWin.Owner = win
            objWin.HostList = HostList
            objWin.HostCounters = HstCounters
            objWin.SelectedHost = Me.SelectedHost
            objWin.SelectedVM = Me.SelectedVM

            ' ShowDialog blocks until the dialog closes. Its return value is not checked, so
            ' whatever the dialog's HostCounters holds then becomes the new selection.
            objWin.ShowDialog()
            Me.HostCounter = objWin.HostCounters
            lstAppliedVM = objWin.lstAppliedVM
            objWin = Nothing

            ' An empty result dictionary makes both save methods return at once, and the existing
            ' rows stay in place.
            If mVariables.IS_RESOURCE_HOST Then
                AddCounterIntoListview(Me.HostCounter, Me.SelectedHost)
            ElseIf mVariables.IS_RESOURCE_VM Then
                ' Each applied VM is saved with the same counters under SelectedHost. The selected
                ' VM is saved last, so its rows are the ones left showing in the list view.
                If lstAppliedVM.Count > 0 Then
                    For Each counter As String In lstAppliedVM
                        AddVMCounterIntoListView(Me.HostCounter, Me.SelectedHost, counter)
                    Next
                End If
                AddVMCounterIntoListView(Me.HostCounter, Me.SelectedHost, Me.SelectedVM)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "btnCounters_Click")
        Finally
            objWin = Nothing
            win = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fills lstCounter with Host's host-level rows, those with an empty VMName. Nothing is added
    ''' when CounterTable is Nothing or has no rows.
    ''' </summary>
    Private Sub GetHostCounterFromDataTable(ByRef lstCounter As Dictionary(Of String, String), ByVal Host As String)
        Dim dtrCounter() As DataRow = Nothing
        Dim strfilter As String = ""
        Try
            If Not IsNothing(CounterTable) AndAlso CounterTable.Rows.Count > 0 Then
                strfilter = "HostName =" & Quotes(Host) & "AND  VMName ='" & String.Empty & "'"
                dtrCounter = CounterTable.Select(strfilter)
                If dtrCounter.Length > 0 Then
                    For Each drrCounter As DataRow In dtrCounter
                        ' Each key is "CounterName|CounterVariable", as WCounterSelection keys its
                        ' boxes, and each value is "CounterName|HostName|Attributes", which the
                        ' listview methods split back apart. A duplicate key makes Add throw. The
                        ' catch logs it, and the counters added before it stay in the dictionary.
                        lstCounter.Add(drrCounter("CounterName").ToString & "|" & drrCounter("CounterVariable").ToString, drrCounter("CounterName").ToString & "|" & drrCounter("HostName").ToString & "|" & drrCounter("Attributes").ToString)
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetHostCounterFromDataTable")
        End Try
    End Sub

    ''' <summary>
    ''' Works like GetHostCounterFromDataTable but for one VM's rows. Single quotes in the VM name
    ''' are doubled so the filter literal stays valid; for example, a'b becomes 'a''b'.
    ''' </summary>
    Private Sub GetVMCounterFromDataTable(ByRef lstCounter As Dictionary(Of String, String), ByVal Host As String, ByVal VM As String)
        Dim dtrCounter() As DataRow = Nothing
        Dim strfilter As String = ""
        Try
            If Not IsNothing(CounterTable) AndAlso CounterTable.Rows.Count > 0 Then
                strfilter = "HostName =" & Quotes(Host) & "AND  VMName ='" & VM.Replace("'", "''") & "'"
                dtrCounter = CounterTable.Select(strfilter)
                If dtrCounter.Length > 0 Then
                    For Each drrCounter As DataRow In dtrCounter
                        lstCounter.Add(drrCounter("CounterName").ToString & "|" & drrCounter("CounterVariable").ToString, drrCounter("CounterName").ToString & "|" & drrCounter("HostName").ToString & "|" & drrCounter("Attributes").ToString)
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetVMCounterFromDataTable")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree from lsthost, which maps each host name to its header text. A host
    ''' with VMs gets a placeholder child, is added, and is fetched back by its index count for
    ''' LoadVM, which replaces the placeholder. count matches that index only because the tree is
    ''' cleared first and each host adds exactly one item. An empty dictionary leaves the tree as it
    ''' was.
    ''' </summary>
    Private Sub LoadHost(ByVal lsthost As Dictionary(Of String, String))
        Dim item As New Controls.TreeViewItem
        Dim parent = Nothing
        Dim tempItem As New Controls.TreeViewItem
        Dim count As Integer = 0
        Dim hostLst As New List(Of String)
        Dim vmLst As IEnumerable(Of KeyValuePair(Of String, String))
        Dim strhstAttr As String = ""
        Try
            If Not lsthost.Count = 0 Then
                Me.tvwReports.Items.Clear()
                For Each hstName In lsthost.Keys
                    strhstAttr = ""
                    lsthost.TryGetValue(hstName, strhstAttr)
                    Dim txtHostName As New TextBlock
                    hostLst = New List(Of String)

                    vmLst = From x In Me.HostList Where x.Value = hstName Select x
                    For Each vmItem As KeyValuePair(Of String, String) In vmLst
                        If Not String.IsNullOrWhiteSpace(vmItem.Key) Then hostLst.Add(vmItem.Key)
                    Next
                    ' The selection handler recovers the host by cutting at the first "(", so
                    ' "HV01(x)" gives back "HV01". A host name that contains "(" is cut short.
                    txtHostName.Text = hstName & "(" & strhstAttr & ")"
                    item = New Controls.TreeViewItem
                    tempItem = New Controls.TreeViewItem
                    item.Header = txtHostName
                    ' 0 is Visibility.Visible.
                    item.Visibility = 0
                    ' The selection handler branches on this Tag string.
                    item.Tag = "Host"
                    item.Margin = New Thickness(4)
                    If hostLst.Count = 0 Then
                        Me.tvwReports.Items.Add(item)
                    Else
                        item.Items.Add(tempItem)
                        Me.tvwReports.Items.Add(item)
                        parent = New Controls.TreeViewItem
                        parent = Me.tvwReports.Items(count)
                        LoadVM(parent, hostLst, hstName)
                    End If

                    count += 1
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadHost")
        End Try

    End Sub

    ''' <summary>
    ''' Replaces Pitem's children, including LoadHost's placeholder, with one "VM"-tagged item per
    ''' name, and expands Pitem so the VMs show at once.
    ''' </summary>
    Private Sub LoadVM(ByRef Pitem As Controls.TreeViewItem, ByVal vmList As List(Of String), ByVal hostName As String)
        Dim item As Controls.TreeViewItem = Nothing
        Dim tempItem As Controls.TreeViewItem = Nothing
        Try
            Pitem.Items.Clear()
            For Each vmItem As String In vmList
                Dim txtVm As New TextBlock
                ' The "vm(host)" form, such as "VM1(HV01)", is what the selection handler cuts at
                ' "(" to get "VM1".
                txtVm.Text = vmItem & "(" & hostName & ")"
                item = New Controls.TreeViewItem
                tempItem = New Controls.TreeViewItem
                item.Header = txtVm
                item.Visibility = 0
                item.Tag = "VM"
                item.Margin = New Thickness(4)
                Pitem.Items.Add(item)
            Next
            Pitem.IsExpanded = True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVM")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the first tree item's children and adds one "VM"-tagged item per key, with the header
    ''' "key(value)". The Items(0) lookup runs before the Try, so the tree needs at least one item;
    ''' with none, the exception reaches the caller instead of the log.
    ''' </summary>
    Private Sub LoadVMs(ByVal lsthost As Dictionary(Of String, String))
        Dim item As Controls.TreeViewItem = Nothing
        Dim tempItem As Controls.TreeViewItem = Nothing
        Dim parent As Controls.TreeViewItem = Me.tvwReports.Items(0)
        Dim count As Integer = 0
        Dim strhstAttr As String = ""
        Try
            If Not lsthost.Count = 0 Then
                parent.Items.Clear()
                For Each hstName In lsthost.Keys
                    strhstAttr = ""
                    lsthost.TryGetValue(hstName, strhstAttr)
                    Dim txtHostName As New TextBlock
                    txtHostName.Text = hstName & "(" & strhstAttr & ")"
                    item = New Controls.TreeViewItem
                    tempItem = New Controls.TreeViewItem
                    item.Header = txtHostName
                    item.Visibility = 0
                    item.Tag = "VM"
                    item.Margin = New Thickness(4)
                    parent.Items.Add(item)
                Next

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadVMs")
        End Try
    End Sub

    ''' <summary>
    ''' Writes each HostCredentials entry under its host key through mGlob.StoreCredentials. An
    ''' entry that fails stops the loop, and the entries before it are already written.
    ''' </summary>
    Private Sub AddHostIntoWindowsCredentials(ByVal HostName As String)
        Dim objStoreCredentials As Object
        Dim DomainName As String = String.Empty
        Try
            Me.HostDomains.TryGetValue(HostName, DomainName)
            Dim CredentialValue As String = String.Empty
            For Each vHost As String In Me.HostCredentials.Keys
                CredentialValue = String.Empty
                Me.HostCredentials.TryGetValue(vHost, CredentialValue)
                ' Only the first two "|" parts are used. A value with fewer than two parts throws
                ' on arrCredentials(1), and the catch logs it.
                Dim arrCredentials() As String = CredentialValue.Split("|"c)
                objStoreCredentials = New mGlob.StoreCredentials
                ' Each stored credential entry is written under its own host key.
                objStoreCredentials.WriteCredential(vHost, arrCredentials(0), arrCredentials(1), "")
            Next

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddHostIntoWindowsCredentials")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces Host's host-level rows in CounterTable with the dictionary's entries and shows
    ''' them. CounterTable is created if it is Nothing, and any missing column of the five is
    ''' appended, so a table built here gets them in the order Rows.Add expects.
    ''' </summary>
    Private Sub AddCounterIntoListview(ByVal lstCounter As Dictionary(Of String, String), ByVal Host As String)
        Dim lstCounterClass As New List(Of CounterClass)
        Dim dtrCounter() As DataRow = Nothing
        Dim strfilter As String = ""
        Dim dtrPerfCounter() As DataRow = Nothing
        Try
            If Not lstCounter.Count = 0 Then
                If IsNothing(CounterTable) Then
                    CounterTable = New DataTable
                End If
                If Not CounterTable.Columns.Contains("HostName") Then
                    Dim col As New DataColumn
                    col.ColumnName = "HostName"
                    col.DataType = Type.GetType("System.String")
                    CounterTable.Columns.Add(col)
                End If
                If Not CounterTable.Columns.Contains("VMName") Then
                    Dim col As New DataColumn
                    col.ColumnName = "VMName"
                    col.DataType = Type.GetType("System.String")
                    CounterTable.Columns.Add(col)
                End If
                If Not CounterTable.Columns.Contains("CounterName") Then
                    Dim col As New DataColumn
                    col.ColumnName = "CounterName"
                    col.DataType = Type.GetType("System.String")
                    CounterTable.Columns.Add(col)
                End If
                If Not CounterTable.Columns.Contains("CounterVariable") Then
                    Dim col As New DataColumn
                    col.ColumnName = "CounterVariable"
                    col.DataType = Type.GetType("System.String")
                    CounterTable.Columns.Add(col)
                End If
                If Not CounterTable.Columns.Contains("Attributes") Then
                    Dim col As New DataColumn
                    col.ColumnName = "Attributes"
                    col.DataType = Type.GetType("System.String")
                    CounterTable.Columns.Add(col)
                End If
                ' The old rows are removed before the new ones are added, so a counter dropped in
                ' the dialog disappears. Host enters the filter without quote doubling, so it must
                ' not contain a single quote.
                strfilter = "HostName ='" & Host & "' AND VMName ='" & String.Empty & "'"
                dtrCounter = CounterTable.Select(strfilter)
                If dtrCounter.Length > 0 Then
                    For Each drrCounter As DataRow In dtrCounter
                        CounterTable.Rows.Remove(drrCounter)
                    Next
                End If

                Dim strCounter As String = ""
                Dim strCounterCaption() As String
                For Each CounterID As String In lstCounter.Keys
                    strCounter = ""
                    lstCounter.TryGetValue(CounterID, strCounter)
                    ' A value with fewer than three parts throws on one of the indexes below. The
                    ' catch logs it; the old rows are already gone, and the new rows added before
                    ' it stay.
                    strCounterCaption = strCounter.Split("|"c)
                    ' Rows.Add is positional, so CounterTable's columns must be in the order
                    ' HostName, VMName, CounterName, CounterVariable, Attributes. The value
                    ' "CPU|HV01|x" under key "CPU|k1" becomes the row ("HV01", "", "CPU", "k1", "x").
                    CounterTable.Rows.Add(strCounterCaption(1), "", strCounterCaption(0), CounterID.Substring(strCounterCaption(0).Length + 1), strCounterCaption(2))
                Next
                ' Selecting again gives exactly the rows now stored for the host, which are then
                ' shown in the list.
                strfilter = "HostName ='" & Host & "' AND VMName ='" & String.Empty & "'"
                dtrPerfCounter = CounterTable.Select(strfilter)
                If dtrPerfCounter.Length > 0 Then
                    AddCounterToListViewFromDataRow(dtrPerfCounter, False)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddCounterIntoListview")
        End Try

    End Sub

    ''' <summary>
    ''' Works like AddCounterIntoListview for one VM's rows. The filters use SelectedHost, not Host,
    ''' while each new row takes its HostName from the value's second part. The two must agree for
    ''' the rows to be shown now and replaced later.
    ''' </summary>
    Private Sub AddVMCounterIntoListView(ByVal lstCounter As Dictionary(Of String, String), ByVal Host As String, ByVal VM As String)
        Dim lstCounterClass As New List(Of CounterClass)
        Dim dtrCounter() As DataRow = Nothing
        Dim strfilter As String = ""
        Dim dtrPerfCounter() As DataRow = Nothing
        Try
            If Not lstCounter.Count = 0 Then

                If IsNothing(CounterTable) Then
                    CounterTable = New DataTable
                End If

                If Not CounterTable.Columns.Contains("HostName") Then
                    Dim col As New DataColumn
                    col.ColumnName = "HostName"
                    col.DataType = Type.GetType("System.String")
                    CounterTable.Columns.Add(col)
                End If
                If Not CounterTable.Columns.Contains("VMName") Then
                    Dim col As New DataColumn
                    col.ColumnName = "VMName"
                    col.DataType = Type.GetType("System.String")
                    CounterTable.Columns.Add(col)
                End If
                If Not CounterTable.Columns.Contains("CounterName") Then
                    Dim col As New DataColumn
                    col.ColumnName = "CounterName"
                    col.DataType = Type.GetType("System.String")
                    CounterTable.Columns.Add(col)
                End If
                If Not CounterTable.Columns.Contains("CounterVariable") Then
                    Dim col As New DataColumn
                    col.ColumnName = "CounterVariable"
                    col.DataType = Type.GetType("System.String")
                    CounterTable.Columns.Add(col)
                End If
                If Not CounterTable.Columns.Contains("Attributes") Then
                    Dim col As New DataColumn
                    col.ColumnName = "Attributes"
                    col.DataType = Type.GetType("System.String")
                    CounterTable.Columns.Add(col)
                End If
                ' Apostrophes are doubled only for the filter literal; the stored VMName keeps VM
                ' exactly as given.
                strfilter = "HostName ='" & Me.SelectedHost & "' AND VMName ='" & VM.Replace("'", "''") & "'"
                dtrCounter = CounterTable.Select(strfilter)
                If dtrCounter.Length > 0 Then
                    For Each drrCounter As DataRow In dtrCounter
                        CounterTable.Rows.Remove(drrCounter)
                    Next
                End If

                Dim strCounter As String = ""
                Dim strCounterCaption() As String
                For Each CounterID As String In lstCounter.Keys
                    strCounter = ""
                    lstCounter.TryGetValue(CounterID, strCounter)
                    strCounterCaption = strCounter.Split("|"c)
                    CounterTable.Rows.Add(strCounterCaption(1), VM, strCounterCaption(0), CounterID.Substring(strCounterCaption(0).Length + 1), strCounterCaption(2))
                Next
                strfilter = "HostName ='" & Me.SelectedHost & "' AND VMName ='" & VM.Replace("'", "''") & "'"
                dtrPerfCounter = CounterTable.Select(strfilter)
                If dtrPerfCounter.Length > 0 Then
                    ' True makes the list show the row's VMName in the HostName field.
                    AddCounterToListViewFromDataRow(dtrPerfCounter, True)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddVMCounterIntoListView")
        End Try

    End Sub

    ''' <summary>
    ''' Turns the selected tree item back into names by cutting its header text at the first "(",
    ''' sets the mVariables mode flags, and lists that host's or VM's stored counters. A null
    ''' selection, as when the tree is cleared, throws on parent.Tag, and the catch logs it and
    ''' resets the cursor.
    ''' </summary>
    Private Sub tvwReports_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles tvwReports.SelectedItemChanged
        Dim lblHostName As New TextBlock
        Dim parent As New Controls.TreeViewItem
        Dim strHostName As String = ""
        Dim HostVMs As New TreeView
        Try
            Mouse.OverrideCursor = Input.Cursors.Wait
            parent = Me.tvwReports.SelectedItem
            ' The list is cleared first, so it stays empty for a host with no rows. SelectedVM
            ' keeps its earlier value.
            If parent.Tag = "Host" Then
                Me.lstCounters.ItemsSource = Nothing
                parent = Me.tvwReports.SelectedItem
                lblHostName = parent.Header
                strHostName = lblHostName.Text
                Me.SelectedHost = strHostName.Remove(strHostName.IndexOf("("))
                mVariables.IS_RESOURCE_HOST = True
                mVariables.IS_RESOURCE_VM = False
                If Not IsNothing(CounterTable) Then
                    If CounterTable.Rows.Count > 0 Then
                        Dim drrCounter() As DataRow = Nothing
                        Dim strfilter As String = "HostName ='" & Me.SelectedHost & "' AND VMName ='" & String.Empty & "'"
                        drrCounter = CounterTable.Select(strfilter)
                        If drrCounter.Length > 0 Then
                            AddCounterToListViewFromDataRow(drrCounter, False)
                        End If
                    End If
                End If
            ElseIf parent.Tag = "VM" Then
                ' The VM item's parent decides how the host is found: from the parent's header
                ' when the parent is a host item, otherwise from the VM's own header.
                parent = Me.tvwReports.SelectedItem.Parent
                Me.lstCounters.ItemsSource = Nothing
                lblHostName = New TextBlock()
                If parent.Tag = "Host" Then
                    lblHostName = parent.Header
                    strHostName = lblHostName.Text
                    Me.SelectedHost = strHostName.Remove(strHostName.IndexOf("("))
                    parent = Me.tvwReports.SelectedItem
                    lblHostName = parent.Header
                    strHostName = lblHostName.Text
                    Me.SelectedVM = strHostName.Remove(strHostName.IndexOf("("))

                Else
                    parent = Me.tvwReports.SelectedItem
                    lblHostName = parent.Header
                    strHostName = lblHostName.Text
                    Me.SelectedVM = strHostName.Remove(strHostName.IndexOf("("))
                    ' Splitting "VM1(HV01)" on both parentheses gives "VM1", "HV01" and "", so
                    ' index 1 is the host.
                    Dim VMAttributes As String() = strHostName.Split("("c, ")"c)
                    Me.SelectedHost = VMAttributes(1).ToString
                End If

                mVariables.IS_RESOURCE_HOST = False
                mVariables.IS_RESOURCE_VM = True
                If Not IsNothing(CounterTable) Then
                    If CounterTable.Rows.Count > 0 Then
                        Dim drrCounter() As DataRow = Nothing
                        Dim strfilter As String = "HostName ='" & Me.SelectedHost & "' AND VMName = '" & Me.SelectedVM.Replace("'", "''") & "'"
                        drrCounter = CounterTable.Select(strfilter)
                        If drrCounter.Length > 0 Then
                            AddCounterToListViewFromDataRow(drrCounter, True)
                        End If
                    End If
                End If
            Else
                ' An item with any other Tag clears both names, so the counters button then asks
                ' for a selection.
                Me.SelectedHost = String.Empty
                Me.SelectedVM = String.Empty

            End If
            ' Also reset in the catch, so a failed selection does not leave the wait cursor in
            ' place.
            Mouse.OverrideCursor = Nothing
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "tvwReports_SelectedItemChanged")
            Mouse.OverrideCursor = Nothing
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Maps rows to CounterClass items by column position (0 HostName, 1 VMName, 2 CounterName, 3
    ''' CounterVariable) and makes them the list's source. For VM rows the VMName fills HostName, so
    ''' the list shows the VM. An empty array leaves the list as it was.
    ''' </summary>
    Private Sub AddCounterToListViewFromDataRow(ByVal dtrRow() As DataRow, ByVal IsVM As Boolean)
        Dim lstCounterClass As New List(Of CounterClass)
        Try
            If dtrRow.Length > 0 Then
                Dim count As Integer = 0
                For count = 0 To dtrRow.Length - 1
                    Dim hCounter As New CounterClass()
                    If IsVM Then
                        hCounter.HostName = dtrRow(count)(1).ToString
                        hCounter.CounterName = dtrRow(count)(2).ToString
                        hCounter.CounterVariable = dtrRow(count)(3).ToString
                        lstCounterClass.Add(hCounter)
                    Else
                        hCounter.HostName = dtrRow(count)(0).ToString
                        hCounter.CounterName = dtrRow(count)(2).ToString
                        hCounter.CounterVariable = dtrRow(count)(3).ToString
                        lstCounterClass.Add(hCounter)
                    End If
                    hCounter = Nothing
                Next
                Me.lstCounters.ItemsSource = lstCounterClass
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddCounterToListViewFromDataRow")
        Finally
            dtrRow = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Only builds the XAML-defined controls; neither argument is stored. The creator must fill
    ''' HostDomains and HostList before Loaded, and CounterTable too if saved counters should show.
    ''' </summary>
    Public Sub New(ByVal IsEdit As Boolean, Optional ByVal TaskName As String = "")
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Selecting the first host raises SelectedItemChanged, which sets SelectedHost and the mode
    ''' flags, so the page opens with that host's counters listed. If Loaded fires again, the tree
    ''' is rebuilt from HostDomains.
    ''' </summary>
    Private Sub Ctrl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LoadHost(HostDomains)
        If tvwReports.Items.Count > 0 Then
            tvwReports.Items(0).IsSelected = True
            tvwReports.Items(0).Focus()
        End If

    End Sub

#End Region

End Class
