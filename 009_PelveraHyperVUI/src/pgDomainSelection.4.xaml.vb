'#Region "Imports"
Imports Hyper_V_Suite_Common
Imports CommonUtilities

Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.IO
Imports System.Management

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.ComponentModel
Imports System.Management.Automation
Imports System.Net.NetworkInformation
Imports System.Management.Automation.Host
Imports System.Management.Automation.Runspaces
Imports System.Threading.Tasks

'#End Region
Partial Public Class pgDomainSelection
    Inherits System.Windows.Controls.Page

#Region "Variables"
    ''' <summary>
    ''' Module label passed to WriteToLog by the host enumeration methods, so their log entries can
    ''' be told apart from other pages.
    ''' </summary>
    Public Const MODULE_NAME As String = "Pg Domain Selection"
#End Region

#Region "Localised Variables"
    ''' <summary>
    ''' Domain names for browser service mode. The declaration creates no list, so it must already
    ''' be non-null when RefreshDomain calls Clear on it.
    ''' </summary>
    Private lstDomainsInBrowseService As List(Of String)
    Dim dictDomainNameUsernamePassword As Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by domain name and filled from the worker tasks with a three-element array built from
    ''' the binding credentials. An entry is added only when the domain is not yet a key, so the
    ''' first expansion of a domain sets its entry.
    ''' </summary>
    Dim dictDomainNameUsernamePrivate As New Dictionary(Of String, String())
    ''' <summary>
    ''' Read by btnadd_Click, which treats each value as an array whose index 1 is the user name,
    ''' index 2 the password and index 3 the text of a Boolean. An empty dictionary means no host
    ''' was chosen.
    ''' </summary>
    Dim dictDomainNameUsernamePasswordSD As Dictionary(Of String, String())
    ''' <summary>
    ''' Last tree item whose Expanded event reached MyExpanded. Because another expansion can
    ''' overwrite it, the worker tasks receive their own copy of the node instead of reading this
    ''' field.
    ''' </summary>
    Private objHostNodeClick As TreeViewItem

#End Region

    ''' <summary>
    ''' Reads the stored host rows for one domain from the Access or SQL Server back end and adds
    ''' one checkbox node per host under ATTree. It creates WPF elements and changes the tree, so it
    ''' must run on the UI thread; LoadServersInAD queues it through Dispatcher.BeginInvoke for that
    ''' reason.
    ''' </summary>
    Public Function AddNodesForAD(ByRef ATTree As TreeViewItem, ByRef strDomainName As String, ByVal blnLocalCred As Boolean) As Object
        Dim cnDomain As Object = Nothing
        Dim rsDomain As Object = Nothing
        Dim blnFlag As Boolean = False
        Dim strConnection As String = String.Empty
        Dim parentitem As New TreeViewItem
        Dim blnSuccess As Boolean = False
        Try
            Dim strDomain As String = strDomainName
            ' The back-end type picks both how the connection is opened and which recordset helper
            ' is used below. The same test is repeated for every open and close, so both paths
            ' must stay paired.
            If ADConnectionManager.BackEndDatabase = BackEndDBType.Access Then
                cnDomain = CreateObject("ADODB.Connection")
                rsDomain = CreateObject("ADODB.Recordset")
                blnFlag = mGloblive.OpenConnection(cnDomain, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
            Else
                blnFlag = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(cnDomain, ADConnectionManager.GetSQLDBName())
            End If
            If blnFlag = True Then
                If ADConnectionManager.BackEndDatabase = BackEndDBType.Access Then
                    ' Single quotes in the domain name are doubled before it goes into the
                    ' literal, so a name such as a'b is sent as 'a''b' and cannot end the string
                    ' early.
                    blnSuccess = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsDomain, "Select distinct * from tblADServers where DomainName='" & Replace(strDomain, "'", "''") & "'", cnDomain, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                Else
                    ' On SQL Server the table name is built from the prefix returned by
                    ' GetSQLTablesName followed by MainDBtblADServers, and is wrapped in brackets.
                    blnSuccess = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(cnDomain, rsDomain, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]" & _
                                    " where DomainName='" & Replace(strDomain, "'", "''") & "'")
                End If
                If blnSuccess Then
                    ' One node per row until EOF. If the query returns no rows, nothing is added
                    ' here and the Finally block decides whether the No Host Found marker is
                    ' shown.
                    While Not rsDomain.EOF
                        Dim chk As New CheckBox
                        Dim childPanel As New StackPanel
                        childPanel.Orientation = Orientation.Horizontal
                        Dim child02 As New TextBlock
                        Dim childitem As TreeViewItem
                        childPanel = New StackPanel
                        childPanel.Orientation = Orientation.Horizontal
                        child02 = New TextBlock

                        chk = New CheckBox
                        chk.Height = 15
                        ' Checking or unchecking the host checkbox goes to Host_Checked and
                        ' Host_Unchecked, which receive this checkbox as sender and can read its
                        ' Tag.
                        AddHandler chk.Checked, AddressOf Host_Checked
                        AddHandler chk.Unchecked, AddressOf Host_Unchecked
                        chk.Content = rsDomain("Host Name").value
                        chk.Margin = New System.Windows.Thickness(5, 0, 0, 0)
                        ' Four slots, indices 0 to 3: domain, user name, password and the
                        ' local-credential flag. Assigning the Boolean to a String slot stores
                        ' "True" or "False", the form Boolean.Parse accepts in btnadd_Click.
                        Dim arr(3) As String
                        arr(0) = strDomain
                        arr(1) = Username
                        arr(2) = Password
                        arr(3) = blnLocalCred
                        chk.Tag = arr
                        childPanel.Children.Add(chk)
                        parentitem = New TreeViewItem
                        childitem = New TreeViewItem
                        parentitem.Header = childPanel

                        ' The tag "HOST" marks a leaf host row. MyExpanded acts only on items
                        ' tagged "Domain", so expanding these items does nothing.
                        parentitem.Tag = "HOST"
                        parentitem.Margin = New System.Windows.Thickness(4)

                        ATTree.Items.Add(parentitem)
                        childPanel = Nothing
                        rsDomain.MoveNext()
                    End While
                End If

                If ADConnectionManager.BackEndDatabase = BackEndDBType.Access Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(rsDomain, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsDomain)
                End If
                If ADConnectionManager.BackEndDatabase = BackEndDBType.Access Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(cnDomain)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(cnDomain)
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodesForAD")
        Finally
            ' Runs whether the load succeeded or threw. It drops the node's first child and then
            ' shows the No Host Found marker if nothing is left. RemoveAt(0) needs at least one
            ' child to be present.
            ATTree.Items.RemoveAt(0)
            If ATTree.Items.Count = 0 Then
                HostNotAvailable(ATTree)
            End If
            ' The recordset and connection are closed again here, so this also happens when an
            ' exception skips the closes inside the Try block.
            If ADConnectionManager.BackEndDatabase = BackEndDBType.Access Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(rsDomain, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsDomain)
            End If
            If ADConnectionManager.BackEndDatabase = BackEndDBType.Access Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(cnDomain)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(cnDomain)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the virtual machine names for one host. It returns an empty list when
    ''' GetBindingOptionsForHost returns False, and in that case ConnAreaStatus is left unchanged.
    ''' </summary>
    Public Function LoadVMs(ByVal strHost As String) As List(Of String)
        ' Invoke waits until the UI dispatcher has run this empty delegate, so LoadVMs does not
        ' continue until the dispatcher is ready to accept it.
        Dispatcher.Invoke(Sub()
                          End Sub)
        Dim strHostName As String = String.Empty
        Dim strVM As String = String.Empty
        Dim vmlist As New List(Of String)
        If ADConnectionManager.GetBindingOptionsForHost(strHost, False, Nothing) Then
            ' strHostName and strVM start empty and are passed by reference here. Whatever they
            ' hold afterwards is handed to GetVMList as the two credential arguments.
            ADConnectionManager.GetUserNamePasswordForDomain(strHost, strHostName, strVM)
            vmlist = Hyper_V_Suite_Common.mGlob.GetVMList(strHost, strHostName, strVM, False)
            ' ConnAreaStatus is set through BeginInvoke so the UI thread makes the change. The
            ' list is returned without waiting for it.
            Dispatcher.BeginInvoke(Sub()
                                       ConnAreaStatus = True
                                   End Sub)
        End If
        Return vmlist
    End Function

    Private Sub myDel(ByVal sender As Object, ByVal e As RoutedEventArgs)
    End Sub
    ''' <summary>
    ''' Rebuilds the domain tree from scratch. Only the collection that matches the enumeration mode
    ''' gets filled; the other stays empty when it is passed to FillTreeViewNodes.
    ''' </summary>
    Public Sub RefreshDomain()
        tvHosts.Items.Clear()
        lstDomainsInBrowseService.Clear()
        Dim chkListad As New Dictionary(Of String, Boolean)
        If ADConnectionManager.EnumerationMode = EnumerationModeType.BrowserService Then
            Call mGlob.GetDomainsForBrowserService(lstDomainsInBrowseService, "computers", False)
        ElseIf ADConnectionManager.EnumerationMode = EnumerationModeType.ActiveDirectory Then
            Call mGlob.GetDomainsAD(chkListad, "computers", False)
        End If
        FillTreeViewNodes(lstDomainsInBrowseService, chkListad)
        ' Clearing the list of expanded items lets every newly built node run the expansion logic
        ' in MyExpanded again.
        AlreadyExpandedList.Clear()
    End Sub
    ''' <summary>
    ''' Replaces the contents of the first root item with a Scan Profiles node that holds one node
    ''' per domain. An empty list returns at once and leaves the existing tree untouched.
    ''' </summary>
    Private Sub FillTreeViewNodes(ByVal lstDomains As List(Of String))
        Dim parentitem As TreeViewItem = Nothing
        Dim parentitem01 As TreeViewItem = Nothing
        Dim parentitem20 As TreeViewItem = Nothing
        Dim firstItem As TreeViewItem = CType(tvDomains.Items.Item(0), TreeViewItem)
        Dim childitem As TreeViewItem = Nothing
        Dim childitem01 As TreeViewItem = Nothing
        If lstDomains.Count = 0 Then
            Exit Sub
        Else
            ' Expanded is a bubbling routed event, so one handler on tvDomains sees expansions at
            ' every level. Each call registers the handler again; the AlreadyExpandedList check in
            ' MyExpanded makes every handler call after the first return early for the same item.
            tvDomains.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf MyExpanded))
            firstItem.Items.Clear()
            Dim sstackpanel As New StackPanel
            sstackpanel.Orientation = Orientation.Horizontal
            sstackpanel.Height = 15
            sstackpanel.Width = 150
            Dim stext As New TextBlock()
            Dim scheckimage As New BitmapImage()
            scheckimage.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
            Dim sdomainimage As New Image
            sdomainimage.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
            sdomainimage.Height = 15
            sstackpanel.Children.Add(sdomainimage)
            ' The header text includes the current ScanProfileName. For example, a profile named
            ' Default shows as "Scan Profiles (Default)".
            stext.Text = "Scan Profiles (" & ScanProfileName & ")"
            sstackpanel.Children.Add(stext)
            parentitem20 = New TreeViewItem()
            parentitem20.Header = sstackpanel
            parentitem20.Visibility = System.Windows.Visibility.Visible
            parentitem20.Tag = "ScanProfiles"
            parentitem20.Margin = New System.Windows.Thickness(4)
            ' Expanded from the start so the domain nodes under it are visible straight away.
            parentitem20.IsExpanded = True
            sstackpanel = Nothing
            firstItem.Items.Add(parentitem20)
            For Each sDomainName As String In lstDomains
                Dim headerstackpanel As New StackPanel
                headerstackpanel.Orientation = Orientation.Horizontal
                headerstackpanel.Height = 15
                headerstackpanel.Width = 150
                Dim domaintext As New TextBlock
                Dim checkimage As New BitmapImage()
                checkimage.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                Dim imgDomain As New Image()
                imgDomain.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                imgDomain.Height = 15
                Dim imgprogressbar As New ProgressBar
                imgprogressbar.Visibility = System.Windows.Visibility.Hidden
                imgprogressbar.Orientation = Orientation.Vertical
                imgprogressbar.Width = 50
                headerstackpanel.Children.Add(imgDomain)
                domaintext.Text = sDomainName
                headerstackpanel.Children.Add(domaintext)
                parentitem = New TreeViewItem()
                childitem = New TreeViewItem
                childitem01 = New TreeViewItem
                parentitem.Header = headerstackpanel
                parentitem.Visibility = System.Windows.Visibility.Visible
                parentitem.Tag = "Domain"
                parentitem.Margin = New System.Windows.Thickness(4)
                ' The empty child makes WPF draw an expander on the domain node, so the user can
                ' expand it and raise the event MyExpanded handles. MyExpanded clears this child
                ' before loading hosts.
                parentitem.Items.Add(childitem)
                parentitem20.Items.Add(parentitem)
                headerstackpanel = Nothing
            Next
        End If

    End Sub
    ''' <summary>
    ''' Saves every chosen host and then refreshes the tree. Any exception during the save is
    ''' swallowed without a message or a log entry.
    ''' </summary>
    Private Sub btnadd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim strDomainName As String = ""
        Try
            If dictDomainNameUsernamePasswordSD.Count = 0 Then
                MessageBox.Show("Select atleast one host to add", Hyper_V_Suite_Common.mVariables.gstrMsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            Else
                For Each sDomainName As KeyValuePair(Of String, String()) In dictDomainNameUsernamePasswordSD
                    strDomainName = sDomainName.Key
                    Dim arrRetVal() As String = sDomainName.Value
                    ' arrRetVal(3) must be "True" or "False", or Boolean.Parse throws and the rest
                    ' of the loop is skipped.
                    AddHostIntoConnectionTable(strDomainName, arrRetVal(1), arrRetVal(2), Boolean.Parse(arrRetVal(3).ToString), True)
                    ' The connection file is written again after each host is added, so the file
                    ' on disk is current after every entry of the loop.
                    mGlob.WriteExistingConnection(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
                Next
            End If
            FillTreeViewNodes(dictDomainNameUsernamePassword)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loads a domain's hosts the first time its node is expanded. Items that are not domains are
    ''' recorded but not otherwise handled. Enumeration runs on a background task, so the UI stays
    ''' responsive.
    ''' </summary>
    Private Sub MyExpanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim text As TextBlock = New TextBlock()
        Dim sp As StackPanel = New StackPanel()
        Dim password As String = ""
        Dim domainHostName As String = ""
        Dim taskEnumeration As Task
        Try
            Mouse.OverrideCursor = Cursors.Wait
            objHostNodeClick = CType(e.OriginalSource, TreeViewItem)
            ' A node is handled only once until RefreshDomain clears the list. This also applies
            ' when the method exits early to show the credentials popup, so expanding that node
            ' again does not retry.
            If AlreadyExpandedList.Contains(objHostNodeClick) Then
                Exit Sub
            Else
                AlreadyExpandedList.Add(objHostNodeClick)
            End If
            If objHostNodeClick.Tag = "Domain" Then
                sp = CType(objHostNodeClick.Header, StackPanel)
                objHostNodeClick.Items.Clear()
                ' The domain name is taken from the TextBlock in the header panel. Domain headers
                ' built here contain an Image and one TextBlock, so SelectedDomain ends up as that
                ' text.
                For Each HostOrServer As Object In sp.Children
                    If HostOrServer.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        text = CType(HostOrServer, TextBlock)
                        SelectedDomain = text.Text
                    End If
                Next
                ' The worker tasks below take this node and domain, not the shared fields, which a
                ' later expansion may change before a task starts.
                Dim objDomainNode As TreeViewItem = objHostNodeClick, strDomain As String = SelectedDomain
                If ADConnectionManager.EnumerationMode = EnumerationModeType.BrowserService Then
                    Mouse.OverrideCursor = Cursors.Wait
                    Dim ivalue As Boolean = False
                    ' When GetBindingOptions returns True, the credentials popup opens for this
                    ' domain and no enumeration starts. When it returns False, the hosts are
                    ' enumerated with the stored binding credentials.
                    If ADConnectionManager.GetBindingOptions(SelectedDomain, ivalue, Nothing) Then
                        Mouse.OverrideCursor = Nothing
                        txtDomainOrCredentialName.Text = SelectedDomain
                        btnaddsd.IsEnabled = False
                        Popup.IsOpen = True
                        Popup.StaysOpen = True
                        Exit Sub
                    Else
                        Mouse.OverrideCursor = Nothing
                        ' The task is not awaited. Failures are logged inside
                        ' HostEnumerationInBrowserService, and the Finally block below resets the
                        ' cursor as soon as the task is started.
                        taskEnumeration = Task.Factory.StartNew(Sub() Call HostEnumerationInBrowserService(objDomainNode, strDomain))
                    End If
                ElseIf ADConnectionManager.EnumerationMode = EnumerationModeType.ActiveDirectory Then
                    Dim ivalue As Boolean = False
                    If ADConnectionManager.GetBindingOptions(SelectedDomain, ivalue, Nothing) Then
                        Mouse.OverrideCursor = Nothing
                        txtDomainOrCredentialName.Text = SelectedDomain
                        btnaddsd.IsEnabled = False
                        Popup.IsOpen = True
                        Popup.StaysOpen = True
                        Exit Sub
                    Else
                        Mouse.OverrideCursor = Nothing
                        ' Same flow as the browser service branch, but hosts come from Active
                        ' Directory through LoadServersInAD.
                        taskEnumeration = Task.Factory.StartNew(Sub() Call HostEnumerationInActiveDirectory(objDomainNode, strDomain))
                    End If
                End If
            End If
        Catch ex As Exception
            Mouse.OverrideCursor = Nothing
        Finally
            ' Runs on every exit, including the early returns, so the wait cursor set at the start
            ' never stays on.
            Mouse.OverrideCursor = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Runs on a worker thread. It gets the binding credentials for the domain, records them once
    ''' in dictDomainNameUsernamePrivate and passes the node and credentials to
    ''' dlg02.GetHostsinDomainForBrowserService.
    ''' </summary>
    Private Sub HostEnumerationInBrowserService(ByVal objNode As TreeViewItem, ByVal strDomainName As String)
        Dim IsLocal As Boolean
        Dim password As String = ""
        Dim domainHostName As String = ""
        Try
            ' BeginInvoke queues this empty delegate on the UI dispatcher and returns at once,
            ' without waiting for it to run.
            Dispatcher.BeginInvoke(Sub()
                                   End Sub)
            ' password, domainHostName and IsLocal start empty or False and are passed by
            ' reference. Their values after this call are what gets recorded and passed on.
            ADConnectionManager.GetBindingCredentials(strDomainName, password, domainHostName, IsLocal)
            ADConnectionManager.IsLocalBinding = IsLocalCredential
            If Not dictDomainNameUsernamePrivate.ContainsKey(strDomainName) Then
                dictDomainNameUsernamePrivate.Add(strDomainName, New String() {password, password, IsLocal})
            End If
            dlg02.GetHostsinDomainForBrowserService(strDomainName, objNode, password, domainHostName, IsLocal)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, pgDomainSelection.MODULE_NAME, "HostEnumerationInBrowserService")
        End Try
    End Sub
    ''' <summary>
    ''' The Active Directory counterpart of HostEnumerationInBrowserService. It follows the same
    ''' credential steps and then calls LoadServersInAD with the node and credentials.
    ''' </summary>
    Private Sub HostEnumerationInActiveDirectory(ByVal objNode As TreeViewItem, ByVal strDomainName As String)
        Dim IsLocal As Boolean
        Dim password As String = ""
        Dim domainHostName As String = ""
        Try
            Dispatcher.BeginInvoke(Sub()
                                   End Sub)
            ADConnectionManager.GetBindingCredentials(strDomainName, password, domainHostName, IsLocal)
            ADConnectionManager.IsLocalBinding = IsLocalCredential
            If Not dictDomainNameUsernamePrivate.ContainsKey(strDomainName) Then
                dictDomainNameUsernamePrivate.Add(strDomainName, New String() {password, password, IsLocal})
            End If
            LoadServersInAD(objNode, strDomainName, password, domainHostName, IsLocal)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, pgDomainSelection.MODULE_NAME, "HostEnumerationInActiveDirectory")
        End Try

    End Sub
    ''' <summary>
    ''' Shows a single "No Host Found" item, tagged "NoHost", under a node that has no children, and
    ''' expands the node so the item is visible. A node that already has children is left as it is.
    ''' </summary>
    Private Sub HostNotAvailable(ByVal objNode As TreeViewItem)
        Try
            If objNode.Items.Count = 0 Then
                Dim spimg As StackPanel
                Dim tb As TextBlock
                Dim item As TreeViewItem
                Dim img As Image
                spimg = New StackPanel
                spimg.Orientation = Orientation.Horizontal
                tb = New TextBlock
                item = New TreeViewItem
                img = New Image
                img.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                img.Height = 15
                spimg.Children.Add(img)
                tb.Text = "No Host Found"
                spimg.Children.Add(tb)
                item.Header = spimg
                item.Tag = "NoHost"
                item.Margin = New System.Windows.Thickness(4)
                objNode.Items.Add(item)
                objNode.IsExpanded = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Called from a worker thread. It runs dlg02.GetADComputersInDomain for the domain, then
    ''' queues AddNodesForAD on the UI thread to build the host nodes.
    ''' </summary>
    Public Sub LoadServersInAD(ByVal objNode As TreeViewItem, ByVal strDomainName As String, ByVal strUserName As String, _
                               ByVal strPassword As String, ByVal IsLocal As Boolean)
        Try
            dlg02.GetADComputersInDomain(strUserName, strPassword, IsLocal, Nothing, Nothing, False, False, strDomainName, True)
            ' AddNodesForAD changes WPF elements, so it is queued through BeginInvoke to run on
            ' the thread that owns them. This method returns without waiting for it.
            Dispatcher.BeginInvoke(Sub()
                                       AddNodesForAD(objNode, strDomainName, IsLocal)
                                   End Sub)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the domain level straight under the first root item, with no Scan Profiles node. In
    ''' each mode an empty input returns early and leaves the tree untouched.
    ''' </summary>
    Private Sub fillTreeviewAD(ByVal lstDomains As List(Of String), ByVal ChkList As Dictionary(Of String, Boolean))
        Dim blnIsLocalBinding As Boolean
        Dim parentitem As TreeViewItem = Nothing
        Dim childitem As TreeViewItem = Nothing
        Dim firstItem As TreeViewItem = CType(tvDomains.Items.Item(0), TreeViewItem)
        Try
            If ADConnectionManager.EnumerationMode = EnumerationModeType.BrowserService Then
                If lstDomains.Count = 0 Then
                    Exit Sub
                Else
                    tvDomains.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf MyExpanded))
                    firstItem.Items.Clear()
                    For Each sDomainName As String In lstDomains
                        Dim headerstackpanel As New StackPanel
                        headerstackpanel.Orientation = Orientation.Horizontal
                        headerstackpanel.Height = 15
                        headerstackpanel.Width = 150
                        Dim domaintext As New TextBlock
                        Dim checkimage As New BitmapImage()
                        checkimage.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                        Dim imgDomain As New Image()
                        imgDomain.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                        imgDomain.Height = 15
                        headerstackpanel.Children.Add(imgDomain)
                        domaintext.Text = sDomainName
                        headerstackpanel.Children.Add(domaintext)
                        parentitem = New TreeViewItem()
                        childitem = New TreeViewItem

                        parentitem.Header = headerstackpanel
                        parentitem.Visibility = System.Windows.Visibility.Visible
                        parentitem.Tag = "Domain"
                        parentitem.Items.Add(childitem)
                        parentitem.Margin = New System.Windows.Thickness(4)
                        firstItem.Items.Add(parentitem)
                        headerstackpanel = Nothing
                    Next
                End If
            ElseIf ADConnectionManager.EnumerationMode = EnumerationModeType.ActiveDirectory Then
                ' In Active Directory mode the dictionary value decides the node type: True gives
                ' a checkbox row tagged "HOST", and False gives an expandable row tagged "Domain"
                ' with an empty placeholder child.
                If ChkList.Count = 0 Then
                    Exit Sub
                Else
                    tvDomains.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf MyExpanded))
                    firstItem.Items.Clear()
                    For Each sDomainName As KeyValuePair(Of String, Boolean) In ChkList
                        blnIsLocalBinding = sDomainName.Value
                        Dim headerstackpanel As New StackPanel
                        If blnIsLocalBinding Then
                            Dim chkdomain As New CheckBox
                            AddHandler chkdomain.Checked, AddressOf Host_Checked
                            AddHandler chkdomain.Unchecked, AddressOf Host_Unchecked
                            chkdomain.Height = 15
                            chkdomain.Content = sDomainName.Key
                            chkdomain.Margin = New System.Windows.Thickness(5, 0, 0, 0)
                            ' Unlike the host checkboxes built in AddNodesForAD, this Tag holds
                            ' only the domain name string, not the four-element array.
                            ' Host_Checked and Host_Unchecked can therefore receive either form.
                            chkdomain.Tag = sDomainName.Key
                            headerstackpanel.Children.Add(chkdomain)
                            parentitem = New TreeViewItem()
                            childitem = New TreeViewItem
                            parentitem.Header = headerstackpanel
                            parentitem.Tag = "HOST"
                            parentitem.Margin = New System.Windows.Thickness(4)
                            firstItem.Items.Add(parentitem)
                        Else
                            headerstackpanel.Orientation = Orientation.Horizontal
                            headerstackpanel.Height = 15
                            headerstackpanel.Width = 150
                            Dim domaintext As New TextBlock
                            Dim checkimage As New BitmapImage()
                            checkimage.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                            Dim imgDomain As New Image()
                            imgDomain.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                            imgDomain.Height = 15
                            headerstackpanel.Children.Add(imgDomain)
                            domaintext.Text = sDomainName.Key
                            headerstackpanel.Children.Add(domaintext)
                            parentitem = New TreeViewItem()
                            childitem = New TreeViewItem
                            parentitem.Header = headerstackpanel
                            parentitem.Visibility = System.Windows.Visibility.Visible
                            parentitem.Tag = "Domain"
                            ' The placeholder child gives the node an expander, so expanding it
                            ' reaches MyExpanded, which clears the placeholder and starts host
                            ' enumeration.
                            parentitem.Items.Add(childitem)
                            parentitem.Margin = New System.Windows.Thickness(4)
                            firstItem.Items.Add(parentitem)
                        End If
                        headerstackpanel = Nothing
                    Next
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "FillTreeViewNodes")
        End Try
    End Sub
End Class
