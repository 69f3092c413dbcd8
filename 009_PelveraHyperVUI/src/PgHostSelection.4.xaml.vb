' Drives a WPF page where the user picks Hyper-V hosts from domains shown in a tree and chooses
' performance counters for hosts and VMs. Expanding a domain node starts host enumeration on a
' background task, either through Active Directory or through the server table of a database. If
' ADConnectionManager.GetBindingOptions returns True, a credential popup opens first, and
' btnConnect_Click then starts the same enumeration. Worker threads pass every UI change back
' through the Dispatcher. The handlers share tvwNewNodeToBeAdded, SelectedDomain, the
' IS_HOST/IS_VM flags and CounterTable, and the counter list view is always redrawn from
' CounterTable.
Imports System.Windows
Imports System.Windows.Controls
Imports Pelvera.Windows.Application.UI
Imports Hyper_V_Suite_Common

Partial Public Class PgHostSelection
    Inherits System.Windows.Controls.Page

    'Added for Host Enumeration'
    Dim DomainList As New Dictionary(Of String, String())
    ''' <summary>
    ''' Maps a host name to a details array. btnCloseMessage_Click reads indexes 1 to 3 of each
    ''' array and parses index 3 as a Boolean. It is declared without New, so it must be assigned
    ''' before that handler runs.
    ''' </summary>
    Dim ConnectedDomainList As Dictionary(Of String, String())
    ''' <summary>
    ''' The domain node expanded most recently. The Connect and Cancel handlers of the credential
    ''' popup act on this node, so it must still be the node whose expansion opened the popup.
    ''' </summary>
    Dim tvwNewNodeToBeAdded As TreeViewItem
    ''' <summary>
    ''' Holds the credentials typed into the domain popup, which are passed to
    ''' ConnectToDomainWithUpdater.
    ''' </summary>
    Dim DomainUserName As String
    Dim DomainPassword As String
    ''' <summary>
    ''' VM names chosen in frmApplyTo. btnAddCounter_Click adds the same counters to each of them as
    ''' well as to SelectedVM.
    ''' </summary>
    Dim lstSelectedVM As List(Of String)
    Dim StatusDict As Dictionary(Of String, String)


    ''' <summary>
    ''' Deletes the CounterTable rows behind the selected list items and redraws the list from the
    ''' table. Each item is first matched on HostName. The same name is tried against VMName only
    ''' when no host row matches. For host HV01, counter Processor and variable % Total, the filter
    ''' reads HostName ='HV01' AND CounterName ='Processor' AND CounterVariable = '% Total'.
    ''' </summary>
    Private Sub btnRemoveCounter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim objSelectedVariable As New CounterClass
        Dim dr() As DataRow
        Dim i As Integer = 0
        Dim strRowfilter As String
        Try
            If lstCounters.SelectedItems.Count > 1 Then
                For Each Selecteditem As CounterClass In lstCounters.SelectedItems
                    objSelectedVariable = CType(Selecteditem, CounterClass)
                    strRowfilter = "HostName ='" & objSelectedVariable.HostName & "' AND CounterName ='" & objSelectedVariable.CounterName & "' AND CounterVariable = '" & objSelectedVariable.CounterVariable & "'"
                    ' Select returns an array of rows, so removing rows from the table while
                    ' looping over dr does not disturb the loop.
                    dr = Me.CounterTable.Select(strRowfilter)
                    If dr.Length > 0 Then
                        For Each r As DataRow In dr
                            Me.CounterTable.Rows.Remove(r)
                        Next
                    Else 'VM Data 
                        strRowfilter = "VMName ='" & objSelectedVariable.HostName & "' AND CounterName ='" & objSelectedVariable.CounterName & "' AND CounterVariable = '" & objSelectedVariable.CounterVariable & "'"
                        dr = Me.CounterTable.Select(strRowfilter)
                        For Each r As DataRow In dr
                            Me.CounterTable.Rows.Remove(r)
                        Next
                    End If
                Next
                'Refreshing
                AddCounterToListViewFromDataTable(CounterTable)
            Else
                ' With no selection, the first item is selected and removed. The Nothing check
                ' below covers the case where no item could be selected.
                If IsNothing(lstCounters.SelectedItem) Then
                    lstCounters.SelectedIndex = 0
                End If
                objSelectedVariable = CType(lstCounters.SelectedItem, CounterClass)
                If Not IsNothing(objSelectedVariable) Then
                    strRowfilter = "HostName ='" & objSelectedVariable.HostName & "' AND CounterName ='" & objSelectedVariable.CounterName & "' AND CounterVariable = '" & objSelectedVariable.CounterVariable & "'"
                    dr = CounterTable.Select(strRowfilter)
                    If dr.Length > 0 Then
                        For Each r As DataRow In dr
                            CounterTable.Rows.Remove(r)
                        Next
                    Else 'VM Data 
                        strRowfilter = "VMName ='" & objSelectedVariable.HostName & "' AND CounterName ='" & objSelectedVariable.CounterName & "' AND CounterVariable = '" & objSelectedVariable.CounterVariable & "'"
                        dr = CounterTable.Select(strRowfilter)
                        For Each r As DataRow In dr
                            CounterTable.Rows.Remove(r)
                        Next
                    End If
                    AddCounterToListViewFromDataTable(CounterTable)
                End If
            End If


            ' After the redraw, the first remaining item is selected, so the next click acts on it
            ' even if the user picks nothing.
            If (lstCounters.Items.Count > 0) Then
                lstCounters.SelectedIndex = 0
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnRemoveCounter_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Handles Connect in the credential popup and acts only when the routed source is
    ''' btnConnectDomain. Once the typed details pass ValidateContextDetails, it connects to
    ''' SelectedDomain with them. On success it closes the popup and starts the enumeration that
    ''' tvwNewNodeToBeAdded_Expanded deferred, choosing the method by the same EnumerationMode test.
    ''' A failed validation or connection leaves the popup open and shows MessageText in
    ''' pnlDomainStatus. Exceptions are caught and not logged.
    ''' </summary>
    Private Sub btnConnect_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim strDomainName As String
        Dim SelectedTreeViewItem As TreeViewItem
        'Added for new requirement.
        Dim MessageText As String = ""
        Try

            If String.Equals(e.OriginalSource.Name.ToString(), "btnConnectDomain", StringComparison.InvariantCultureIgnoreCase) Then

                ' The old status is hidden before a new attempt, so a message from an earlier
                ' failure is not left showing after a success.
                pnlDomainStatus.Visibility = System.Windows.Visibility.Collapsed
                DomainUserName = txtUserName.Text.Trim()
                DomainPassword = txtPassword.Password
                strDomainName = txtDomain.Text
                Dim tskHostEnumerationCred As Task


                If ValidateContextDetails(MessageText) Then

                    If mGlobLive.ConnectToDomainWithUpdater(SelectedDomain, DomainUserName, DomainPassword, MessageText) Then
                        ' The node is copied to a local so the task uses this node even if another
                        ' expansion changes the shared field before the task runs.
                        SelectedTreeViewItem = tvwNewNodeToBeAdded
                        btnEnumerateDomain.IsEnabled = True
                        pnlDomainCred.IsOpen = False
                        pnlDomainCred.StaysOpen = False
                        If ADConnectionManager.EnumerationMode = EnumerationMode.ADwise Then
                            tskHostEnumerationCred = Task.Factory.StartNew(Sub() HostEnumerationInActiveDirectory(SelectedTreeViewItem, strDomainName))
                        ElseIf ADConnectionManager.EnumerationMode = EnumerationMode.Browserwise Then
                            tskHostEnumerationCred = Task.Factory.StartNew(Sub() HostEnumerationInBrowser(SelectedTreeViewItem, strDomainName))
                        End If

                    Else
                        pnlDomainStatus.Visibility = System.Windows.Visibility.Visible
                        pnlDomainStatus.Content = MessageText
                        Exit Sub

                    End If

                Else
                    pnlDomainStatus.Visibility = System.Windows.Visibility.Visible
                    pnlDomainStatus.Content = MessageText
                    Exit Sub
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Closes the credential popup without enumerating. The expand handler has already cleared the
    ''' node and recorded it in AlreadyExpandedList. CurrentTreeItemCollapsed therefore fills the
    ''' node with the No Host Found placeholder, and later expansions of the node return early
    ''' instead of asking for credentials again.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If String.Equals(e.OriginalSource.Name.ToString(), "btnDomainCancel", StringComparison.InvariantCultureIgnoreCase) Then
            btnEnumerateDomain.IsEnabled = True
            pnlDomainCred.StaysOpen = False
            pnlDomainCred.IsOpen = False
            CurrentTreeItemCollapsed(tvwNewNodeToBeAdded)
        End If

    End Sub
    ''' <summary>
    ''' Adds every host in ConnectedDomainList to the connection table and writes
    ''' ConnectionDetails.xml under the Settings path after each host. It then reloads the combo
    ''' data. With an empty list, it only shows an error and adds nothing.
    ''' </summary>
    Private Sub btnCloseMessage_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim strHostName As String = ""
        Try
            ' Clears any earlier error before the check, so the error box shows only when this
            ' click finds no hosts.
            BrdError.Visibility = System.Windows.Visibility.Collapsed
            If ConnectedDomainList.Count = 0 Then
                BrdError.Visibility = System.Windows.Visibility.Visible
                txtErrorMessage.Text = "Select atleast one host to add"
                Exit Sub
            End If

            Dim pair As KeyValuePair(Of String, String())
            Dim strHostDetails() As String

            For Each pair In ConnectedDomainList
                strHostName = pair.Key
                strHostDetails = pair.Value
                ' Index 3 must be Boolean text such as True or False. Any other text makes
                ' Boolean.Parse throw, and the Catch ends the loop, leaving the hosts before it
                ' already added.
                AddHostIntoConnectionTable(strHostName, strHostDetails(1).ToString(), strHostDetails(2).ToString(), Boolean.Parse(strHostDetails(3).ToString), True)
                WriteExistingConnection(System.IO.Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"))
            Next
            LoadComboData(StatusDict)

        Catch ex As Exception
        End Try


    End Sub


    Private Sub btnHostClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        pnlStatus.IsOpen = False
        pnlStatus.StaysOpen = False
    End Sub
    ''' <summary>
    ''' Shows frmApplyTo modally with the current VM selection and Hostlist. Once the form closes,
    ''' the handler keeps whatever list the form holds, so choices made there apply to later Add
    ''' Counter clicks.
    ''' </summary>
    Private Sub btnApplyTo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            Dim myFrm As frmApplyTo = New frmApplyTo()
            myFrm.lstSelectedVM = lstSelectedVM
            myFrm.Hostlist = Hostlist
            myFrm.ShowDialog()
            lstSelectedVM = myFrm.lstSelectedVM
            myFrm = Nothing
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnApplyTo_Click")
        End Try

    End Sub
    ''' <summary>
    ''' Adds the counters selected in lstCounterCategory either to the host, or to SelectedVM and
    ''' then to each VM in lstSelectedVM. IS_HOST is tested first, so a host choice wins even while
    ''' IS_VM is still set from an earlier VM choice.
    ''' </summary>
    Private Sub btnAddCounter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            If IS_HOST Then
                AddCounterIntoListview(lstCounterCategory, SelectedHost)
            ElseIf IS_VM Then

                AddVMCounterIntoListView(lstCounterCategory, SelectedHost, SelectedVM)
                ' If lstSelectedVM has not been set, reading Count throws and the Catch logs it.
                ' SelectedVM has already been added by that point, so only the extra VMs are
                ' skipped.
                If lstSelectedVM.Count > 0 Then
                    For Each vms As String In lstSelectedVM
                        AddVMCounterIntoListView(lstCounterCategory, SelectedHost, vms)
                    Next
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnAddCounter_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Switches the counter panel between host and VM mode according to the Tag of the chosen
    ''' cboHostVM item, Host or VM, and then reloads the counters. The host branch sets IS_HOST but
    ''' leaves IS_VM, which does not affect adding counters because btnAddCounter_Click checks
    ''' IS_HOST first. The VM branch clears IS_HOST so that check falls through. VM counters go
    ''' under the host last chosen here, since SelectedHost is not changed for a VM. A cleared
    ''' selection makes the Tag read throw, and the error is logged.
    ''' </summary>
    Private Sub cboHost_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        Dim selectedItem As ComboBoxItem
        Dim lstServerSpecifications As List(Of String) = New List(Of String)
        Try
            WarningData.Visibility = System.Windows.Visibility.Collapsed
            selectedItem = CType(cboHostVM.SelectedItem, ComboBoxItem)
            cboVM.Items.Clear()
            If selectedItem.Tag = "Host" Then
                SelectedHost = selectedItem.Content
                grpCounter.Header = "Host Counters"
                GetHostCounterFromDataTable(lstCounterCategory, SelectedHost)
                IS_HOST = True
                LoadCounters()

            ElseIf selectedItem.Tag = "VM" Then
                WarningData.Visibility = System.Windows.Visibility.Visible
                grpCounter.Header = "VM Counters"

                SelectedVM = selectedItem.Content
                IS_VM = True
                IS_HOST = False
                LoadCounters()

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "cboHost_SelectionChanged")
        End Try

    End Sub

    ''' <summary>
    ''' Runs the named step when objStatusUpdater starts a process. Only LoadVMs is handled, and
    ''' other names do nothing. Dispatcher.Invoke waits until mtdPassValueToPopup has run on the UI
    ''' thread. Only then does LoadVMs load the VMs of SelectedHost into hostVMlist using the stored
    ''' Username and Password.
    ''' </summary>
    Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True
        Dim StatusMessage As String = ""
        Dim ProcessName As String = e.ProcessName
        Select Case ProcessName
            Case "LoadVMs"
                Me.Dispatcher.Invoke(Sub() mtdPassValueToPopup())
                hostVMlist = LoadVMs(SelectedHost, Username, Password)
        End Select
    End Sub

    ''' <summary>
    ''' Starts host enumeration the first time a domain node opens. Expanded bubbles up the tree, so
    ''' e.OriginalSource is the item that actually opened. Each item is recorded in
    ''' AlreadyExpandedList, and later expansions of it exit at once. Only items tagged Domain go
    ''' further. When GetBindingOptions returns True, the credential popup opens and the work waits
    ''' for btnConnect_Click. Otherwise a task enumerates the hosts through Active Directory or
    ''' through the server table, chosen by EnumerationMode.
    ''' </summary>
    Private Sub tvwNewNodeToBeAdded_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim objTextBlock As New TextBlock
        Dim objStackPanel As New StackPanel
        Dim strFriendlyName As String = ""
        Dim strDomainName As String = ""
        Try
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
            tvwNewNodeToBeAdded = e.OriginalSource
            If AlreadyExpandedList.Contains(tvwNewNodeToBeAdded) Then
                Exit Sub
            Else
                AlreadyExpandedList.Add(tvwNewNodeToBeAdded)
            End If

            Dim tskHostEnumeration As Task

            If (tvwNewNodeToBeAdded.Tag = "Domain") Then
                objStackPanel = tvwNewNodeToBeAdded.Header
                ' Old children are removed so that only enumeration results end up under the node.
                tvwNewNodeToBeAdded.Items.Clear()
                ' The domain name comes from the TextBlock in the header panel, and the last one
                ' found wins. The full type name test matches TextBlock exactly, not its
                ' subclasses.
                For Each objObject As Object In objStackPanel.Children
                    If objObject.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        objTextBlock = objObject
                        SelectedDomain = objTextBlock.Text
                    End If
                Next
                ' The worker tasks below take this node and domain, not the shared fields, which a
                ' later expansion may change before a task starts.
                Dim objDomainNode As TreeViewItem = tvwNewNodeToBeAdded, strDomain As String = SelectedDomain

                If ADConnectionManager.EnumerationMode = EnumerationMode.ADwise Then
                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                    If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                        System.Windows.Input.Mouse.OverrideCursor = Nothing
                        txtDomain.Text = SelectedDomain
                        btnEnumerateDomain.IsEnabled = False
                        pnlDomainCred.IsOpen = True
                        pnlDomainCred.StaysOpen = True
                        ' This Return still runs the Finally block, which resets the cursor. The
                        ' popup stays open because StaysOpen is set.
                        Return
                    End If
                    System.Windows.Input.Mouse.OverrideCursor = Nothing
                    tskHostEnumeration = Task.Factory.StartNew(Sub() HostEnumerationInActiveDirectory(objDomainNode, strDomain))
                ElseIf ADConnectionManager.EnumerationMode = EnumerationMode.Browserwise Then
                    If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                        System.Windows.Input.Mouse.OverrideCursor = Nothing
                        txtDomain.Text = SelectedDomain
                        btnEnumerateDomain.IsEnabled = False
                        pnlDomainCred.IsOpen = True
                        pnlDomainCred.StaysOpen = True
                        Return
                    End If
                    System.Windows.Input.Mouse.OverrideCursor = Nothing
                    tskHostEnumeration = Task.Factory.StartNew(Sub() HostEnumerationInBrowser(objDomainNode, strDomain))
                End If
            End If
            Return
        Catch ex As Exception
            System.Windows.Input.Mouse.OverrideCursor = Nothing
        Finally
            ' Runs on every exit, including the early Exit Sub and the Returns, so the wait cursor
            ' never outlives the handler. Any enumeration carries on in its task.
            System.Windows.Input.Mouse.OverrideCursor = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a worker task. It reads the stored binding credentials for the domain, records the
    ''' domain once in DomainList, and then fills objNode from the server table through
    ''' GetHostsinDomainForBrowserService. UI work goes through Dispatcher.BeginInvoke because the
    ''' tree and popup belong to the UI thread.
    ''' </summary>
    Private Sub HostEnumerationInBrowser(ByVal objNode As TreeViewItem, ByVal SelectedDomain As String)

        Dim StrUserName As String = ""
        Dim StrPassword As String = ""
        Dim IsLocal As Boolean
        Try

            Me.Dispatcher.BeginInvoke(New Action(Sub() mtdPassValueToPopup()))
            ADConnectionManager.GetBindingCredentials(SelectedDomain, StrUserName, StrPassword, IsLocal)

            ADConnectionManager.IsLocalBinding = IsLocalCredential
            ' The ContainsKey guard stops a second enumeration of the same domain from throwing on
            ' a duplicate key in Add.
            If Not DomainList.ContainsKey(SelectedDomain) Then
                DomainList.Add(SelectedDomain, New String() {StrUserName, StrUserName, IsLocal})

            End If
            GetHostsinDomainForBrowserService(SelectedDomain, objNode, StrUserName, StrPassword, IsLocal)
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "HostEnumerationInBrowserService")
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same steps as HostEnumerationInBrowser, but the hosts come from LoadServersInAD.
    ''' Errors are logged under this method's name.
    ''' </summary>
    Private Sub HostEnumerationInActiveDirectory(ByVal objNode As TreeViewItem, ByVal SelectedDomain As String)

        Dim StrUserName As String = ""
        Dim StrPassword As String = ""
        Dim IsLocal As Boolean
        Try

            Me.Dispatcher.BeginInvoke(New Action(Sub() mtdPassValueToPopup()))
            ADConnectionManager.GetBindingCredentials(SelectedDomain, StrUserName, StrPassword, IsLocal)
            ADConnectionManager.IsLocalBinding = IsLocalCredential
            If Not DomainList.ContainsKey(SelectedDomain) Then
                DomainList.Add(SelectedDomain, New String() {StrUserName, StrUserName, IsLocal})
            End If

            LoadServersInAD(objNode, SelectedDomain, StrUserName, StrPassword, IsLocal)

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "HostEnumerationInActiveDirectory")
        End Try


    End Sub


    ''' <summary>
    ''' Puts a single No Host Found item under a node that has no children and opens the node so the
    ''' item shows. A node that already has children is left alone. The item's NoHost tag keeps it
    ''' out of the domain branch of the expand handler.
    ''' </summary>
    Private Sub CurrentTreeItemCollapsed(ByVal node As TreeViewItem)

        Try
            If (node.Items.Count = 0) Then 'If No records are loaded, then 'No Host found' is displayed. 
                Dim objTmpNoHostStackPanel = New StackPanel
                objTmpNoHostStackPanel.Orientation = System.Windows.Controls.Orientation.Horizontal

                Dim objTmpNoHostTextBlock = New TextBlock


                Dim objTmpNoHostTreeViewItem = New TreeViewItem
                Dim objTmpNoHostImage = New System.Windows.Controls.Image
                objTmpNoHostImage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                objTmpNoHostImage.Height = 15
                objTmpNoHostStackPanel.Children.Add(objTmpNoHostImage)

                objTmpNoHostTextBlock.Text = "No Host Found"

                objTmpNoHostStackPanel.Children.Add(objTmpNoHostTextBlock)

                objTmpNoHostTreeViewItem.Header = objTmpNoHostStackPanel
                objTmpNoHostTreeViewItem.Tag = "NoHost"
                objTmpNoHostTreeViewItem.Margin = New Thickness(4)
                node.Items.Add(objTmpNoHostTreeViewItem)

                ' Setting IsExpanded raises Expanded again. When this is called from
                ' btnCancel_Click, the node is already in AlreadyExpandedList, so the expand
                ' handler returns without enumerating again.
                node.IsExpanded = True

            End If
        Catch ex As Exception
        End Try

    End Sub
#Region "Host Enumeration"
#Region "Loading Hosts in Domain with Alternate Credential"

    ''' <summary>
    ''' Asks dlg02.GetADComputersInDomain for the computers in the domain, using the given
    ''' credentials, and then queues StatusPropertyClear on the UI thread. If the call throws, the
    ''' error is logged under VMSettingReport and the status clear is not queued.
    ''' </summary>
    Public Sub LoadServersInAD(ByVal objNode As TreeViewItem, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal IsLocal As Boolean)


        Try
            dlg02.GetADComputersInDomain(strUserName, strPassword, IsLocal, Nothing, Nothing, False, "False", strDomainName, True)

            Me.Dispatcher.BeginInvoke(New Action(Sub() StatusPropertyClear()))

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
        End Try
    End Sub


#End Region

#Region "Host Enumeration through Browser Service"

    ''' <summary>
    ''' Lists the hosts recorded for a domain in the server table of the configured back end, either
    ''' HyperVMain.lst or SQL Server, and adds one checkbox node per host under objNode. If the
    ''' first query finds no rows, Utilities.GetComputersInDomain is called before the table is
    ''' read. Rows are read on the worker thread, and each node is built in a queued Dispatcher
    ''' call, so nodes are added in row order.
    ''' </summary>
    Private Function GetHostsinDomainForBrowserService(ByRef strDomain As String, ByRef objNode As TreeViewItem, ByVal strUserName As String, ByVal strPassword As String, ByVal IsLocal As Boolean) As Boolean
        '**** Declared for the fetching the hostnames from the databse to display in the treeview.
        Dim Cnn As Object = Nothing
        Dim Rs_Bro As Object = Nothing
        Dim strSQL As String = String.Empty
        Dim bolValue As Boolean = False
        Dim tmpDomainName As String
        Dim strSafeDomainName As String
        '****
        Try
            tmpDomainName = strDomain
            ' Single quotes are doubled for the SQL string literal. For example, corp'lab becomes
            ' corp''lab, so the condition reads DomainName='corp''lab'.
            strSafeDomainName = Replace(tmpDomainName, "'", "''")
            GetHostsinDomainForBrowserService = True

            If ADConnectionManager.BackEndDatabase = BackEndDatabaseValues.HyperVMain Then
                strSQL = "Select * from [tblServers]"
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseValues.SQLServer Then
                strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
            End If

            strSQL = strSQL & " where DomainName='" & strSafeDomainName & "'"

            ' IIf passes the .lst path for HyperVMain and the SQL database name otherwise. IIf
            ' evaluates both arguments, so CurrentPath and GetSQLDBName both run on every call.
            If Not HasData(strSQL, IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseValues.HyperVMain, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName)) Then

                '***** generating the XML file containing hoststo fetch values from the database.
                Utilities.GetComputersInDomain(tmpDomainName, CurrentPath("HyperVMain.lst", True), strUserName, strPassword, IsLocal)
            End If


            If ADConnectionManager.BackEndDatabase = BackEndDatabaseValues.HyperVMain Then
                Cnn = CreateObject("ADODB.Connection")
                Rs_Bro = CreateObject("ADODB.Recordset")
                OpenConnection(Cnn, CurrentPath("HyperVMain.lst", True))
                OpenRecordSet(Rs_Bro, "Select * from tblServers where DomainName='" & strSafeDomainName & "'", Cnn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseValues.SQLServer Then
                ' If this connection does not open, Rs_Bro stays Nothing. The EOF read below then
                ' throws, and the Catch logs the error.
                If OpenDBConnectionEx(Cnn, ADConnectionManager.GetSQLDBName) Then
                    OpenRecordsetEx(Cnn, Rs_Bro, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & strSafeDomainName & "'")
                End If
            End If

            ' A lambda cannot capture a ByRef parameter, so the node is copied to a local.
            Dim tvDomainNode As TreeViewItem = objNode
            While Not Rs_Bro.EOF
                ' tmpHostName is declared inside the loop, so each queued lambda captures its own
                ' copy. A variable declared outside the loop would be shared, and every queued
                ' node could show the last host.
                Dim tmpHostName As String = Rs_Bro("Host Name").Value
                Me.Dispatcher.BeginInvoke(New Action(Sub() mtdPassValueToPopup()))
                ' Each host is added as AddNodesForAD adds one: a checkbox named by the host.
                Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                         Dim chkImgStack As New StackPanel
                                                         chkImgStack.Orientation = Orientation.Horizontal
                                                         Dim newchildnode As New CheckBox
                                                         newchildnode.Height = 15
                                                         AddHandler newchildnode.Checked, AddressOf Host_Checked
                                                         AddHandler newchildnode.Unchecked, AddressOf Host_UnChecked
                                                         newchildnode.Content = tmpHostName
                                                         newchildnode.Margin = New Thickness(5, 0, 0, 0)
                                                         ' The Tag carries the domain, the user name, the
                                                         ' password and IsLocal. CStr turns IsLocal into True
                                                         ' or False, text that Boolean.Parse reads back.
                                                         newchildnode.Tag = New String() {tmpDomainName, strUserName, strPassword, CStr(IsLocal)}
                                                         chkImgStack.Children.Add(newchildnode)
                                                         Dim ChildFoldernode As New TreeViewItem
                                                         ChildFoldernode.Header = chkImgStack
                                                         ChildFoldernode.Tag = "HOST"
                                                         ChildFoldernode.Margin = New Thickness(4)
                                                         tvDomainNode.Items.Add(ChildFoldernode)
                                                     End Sub))
                ' Advances the forward-only recordset. Without this call, the loop would never
                ' reach EOF.
                Rs_Bro.MoveNext()

            End While
            ' Each back end has its own close helpers, chosen by the same test that picked how to
            ' open.
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseValues.HyperVMain Then
                CloseRecordset(Rs_Bro, True)
            Else
                CloseRecordsetEx(Rs_Bro)
            End If
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseValues.HyperVMain Then
                CloseConnection(Cnn)
            Else
                CloseDBConnectionEx(Cnn)
            End If
            Return GetHostsinDomainForBrowserService
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "GetHostsinDomainForBrowserService")
        Finally
            ' Queued from Finally, so the status display is cleared after a failure as well as
            ' after success.
            Me.Dispatcher.BeginInvoke(New Action(Sub() StatusPropertyClear()))
        End Try

    End Function


#End Region
#End Region
End Class
