Imports System.Windows
Imports System.Windows.Controls
Imports System.Threading.Tasks

''' <summary>
''' The members of the live monitor window that its other pieces call and that stand nowhere else:
''' the add-host and browse-host steps the worker tasks hand back to the window, and the domain
''' load steps of the server enumeration.
''' </summary>
Partial Public Class LiveWindow
    Inherits System.Windows.Window

    ' The tree item and the server list that LoadServers fills for the selected domain.
    Private m_TreeNode As New TreeViewItem
    Private mConnectionDetails As New Dictionary(Of String, String)
    ' What the browse-host task collected, for GetTreeViewNodes to show.
    Private lstBrowseDomains As New List(Of String)
    Private dicBrowseNodes As New Dictionary(Of String, Boolean)

    ' The window's one host/VM combo, under the other name the code reads it by.
    Private ReadOnly Property cboHost As ComboBox
        Get
            Return cboHostVM
        End Get
    End Property

    ' The Add Domain popup's one popup, domain field and password field, under the other names
    ' the code reads them by.
    Private ReadOnly Property popADDomain As System.Windows.Controls.Primitives.Popup
        Get
            Return PopUpAddDomain
        End Get
    End Property
    Private ReadOnly Property txtADDomain As TextBox
        Get
            Return txtAddDomainName
        End Get
    End Property
    Private ReadOnly Property pwdDomainPassword As PasswordBox
        Get
            Return txtdomainPassword
        End Get
    End Property
    ' The Add Domain button that opens the popup: off while the popup is open, on again when it closes.
    Private ReadOnly Property btnADDomainOK As Button
        Get
            Return btnAddDoamin
        End Get
    End Property

#Region "Add host"
    ''' <summary>
    ''' Runs on the UI thread before the worker validates a host: copies the add-host fields into
    ''' the values the validation and the connection entry read.
    ''' </summary>
    Private Sub HostValidationBeforeAddingInTree()
        hostName = txtHostName.Text.Trim()
        domainName = cboUserName.Text.Trim()
        ADUserName = txtPassword.Password
        IsDomainHost = CBool(chkConnectas.IsChecked)
        IsUseSavedCredentials = CBool(chkStoreApplet.IsChecked)
        UserName = domainName
        strHostPassword = ADUserName
        bIsSaveCredencial = IsDomainHost
        lblAddHostError.Visibility = Visibility.Collapsed
        ProgressHostText.Text = "Validating Host '" & hostName & "'"
        panelLoading.Visibility = Visibility.Visible
    End Sub

    Private Sub HostAddedInTree()
        panelLoading.Visibility = Visibility.Collapsed
        txtHostName.Clear()
        txtPassword.Clear()
        LoadHost(ConfiguredHostlist)
    End Sub

    Private Sub HostAdditionfailedInTree()
        panelLoading.Visibility = Visibility.Collapsed
        lblAddHostError.Content = "'" & hostName & "' is not a Hyper-V host or cannot be reached."
        lblAddHostError.Visibility = Visibility.Visible
    End Sub

    Private Sub LoadingVMs()
        objStatusUpdater.OnProcessStatusUpdate("Collecting VMs of '" & SelectedHost & "'...")
    End Sub

    Private Sub ConnectingDomian()
        objStatusUpdater.OnProcessStatusUpdate("Contacting '" & SelectedDomain & "' Domain...")
    End Sub

    ''' <summary>The host was saved: the configuration panel closes and the host list is rebuilt.</summary>
    Private Sub CloseHostCOnfigPanel()
        pnlProgress.Visibility = Visibility.Hidden
        btnConfigSave.IsEnabled = True
        popConfig.IsOpen = False
        popConfig.StaysOpen = False
        LoadHost(ConfiguredHostlist)
    End Sub

    ''' <summary>The host failed the Hyper-V check: the panel stays open with the message.</summary>
    Private Sub DisplayErrorLayer()
        pnlOKCancel.Visibility = Visibility.Visible
        txtError.Text = "'" & hostname & "' is not a Hyper-V host or cannot be reached."
        pnlProgress.Visibility = Visibility.Hidden
        btnConfigSave.IsEnabled = True
    End Sub
#End Region

#Region "Browse hosts"
    ''' <summary>
    ''' The browser-service option (the third of the browse options, beside the directory and the
    ''' host-name ones that OptAD_Checked handles): the domains the network browser lists.
    ''' </summary>
    Private Sub optNetBrowser_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles optNetBrowser.Checked
        Try
            treepnl_ClearHosts.Visibility = Visibility.Hidden
            pnltreeNodes.Children.Clear()
            pnltreeNodes.Children.Insert(0, New Hyper_V_Suite_Controls.Loading())
            tvwEnterprise.Visibility = Visibility.Hidden
            pnltreeNodes.Visibility = Visibility.Visible
            Dim objtask As Task = Task.Factory.StartNew(AddressOf GetHostMachinefromBrowser)
            objtask.ContinueWith(AddressOf GetTreeViewNodes)
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "optNetBrowser_Checked")
        End Try
    End Sub

    ''' <summary>Worker step of the browser-service option: the domains of the network browser.</summary>
    Private Sub GetHostMachinefromBrowser()
        lstBrowseDomains = New List(Of String)
        dicBrowseNodes = New Dictionary(Of String, Boolean)
        mGlob.GetDomainsForBrowserService(lstBrowseDomains, "computers", False)
        ADConnectionManager.EnumerationMode = EnumerationType.BrowserService
    End Sub

    ''' <summary>Worker step of the directory option: the domains with their stored hosts.</summary>
    Private Sub GetHostMachinefromAD()
        lstBrowseDomains = New List(Of String)
        dicBrowseNodes = New Dictionary(Of String, Boolean)
        mGlob.GetDomainsAD(dicBrowseNodes, "computers", False)
        ADConnectionManager.EnumerationMode = EnumerationType.ActiveDirectory
    End Sub

    ''' <summary>Worker step of the host-name option: the configured hosts, each as a host node.</summary>
    Private Sub GetHostMachinefromDictionary()
        lstBrowseDomains = New List(Of String)
        dicBrowseNodes = New Dictionary(Of String, Boolean)
        For Each strHost As String In ConfiguredHostlist.Keys
            If Not dicBrowseNodes.ContainsKey(strHost) Then dicBrowseNodes.Add(strHost, True)
        Next
        ADConnectionManager.EnumerationMode = EnumerationType.ActiveDirectory
    End Sub

    ''' <summary>Continuation of the browse task: shows what it collected in the host tree.</summary>
    Private Sub GetTreeViewNodes(ByVal objTask As Task)
        Me.Dispatcher.Invoke(Sub()
                                 FillTreeViewNodes(lstBrowseDomains, dicBrowseNodes)
                                 tvwEnterprise.Visibility = Visibility.Visible
                                 pnltreeNodes.Visibility = Visibility.Collapsed
                             End Sub)
    End Sub
#End Region

#Region "Domain load"
    ''' <summary>
    ''' A step of the server enumeration of a domain node: a discovered server is added as a host
    ''' check box, "Add Servers" adds the hosts the directory listing stored, and "Discovered All
    ''' Servers" drops the loading placeholder and shows "No Host Found" when nothing came.
    ''' </summary>
    Private Sub DomainLoadProcess(ByVal objNode As TreeViewItem, ByVal strDomainName As String, ByVal strStep As String, ByVal objData As Object)
        Const DISCOVERING As String = "Discovering server "
        Try
            If objNode Is Nothing Then Exit Sub
            If strStep.StartsWith(DISCOVERING) Then
                Dim strHost As String = strStep.Substring(DISCOVERING.Length)
                Dim sp As New StackPanel
                sp.Orientation = Orientation.Horizontal
                Dim cb As New CheckBox
                cb.Height = 15
                cb.Content = strHost
                cb.Margin = New Thickness(5, 0, 0, 0)
                cb.Tag = New String() {strDomainName, strUserNameADDomain, strPasswordADDomain, bMainDomain.ToString()}
                AddHandler cb.Checked, AddressOf Host_Checked
                AddHandler cb.Unchecked, AddressOf Host_UnChecked
                sp.Children.Add(cb)
                Dim item As New TreeViewItem
                item.Header = sp
                item.Tag = "HOST"
                item.Margin = New Thickness(4)
                objNode.Items.Add(item)
            ElseIf strStep = "Add Servers" Then
                If objNode.Items.Count = 0 Then objNode.Items.Add(New TreeViewItem)
                AddNodesForAD(objNode, strDomainName, strUserNameADDomain, strPasswordADDomain, bMainDomain)
            Else
                For i As Integer = objNode.Items.Count - 1 To 0 Step -1
                    Dim child As TreeViewItem = TryCast(objNode.Items(i), TreeViewItem)
                    If child IsNot Nothing AndAlso Not String.Equals(CStr(child.Tag), "HOST") Then objNode.Items.RemoveAt(i)
                Next
                AddNoHostItemIntoTreeview(objNode)
                objNode.IsExpanded = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "DomainLoadProcess")
        End Try
    End Sub

    ''' <summary>The domain could not be bound: the message shows under the domain fields.</summary>
    Private Sub WarningProcess(ByVal objNode As TreeViewItem, ByVal strMessage As String)
        panelLoadin.Visibility = Visibility.Collapsed
        btnDomainOk.IsEnabled = True
        lblDomainError.Content = strMessage
        lblDomainError.Visibility = Visibility.Visible
    End Sub

    ''' <summary>Continuation of a host enumeration task (it runs off the UI thread).</summary>
    Private Sub ModuleEnumerationcompleted(ByVal objTask As Task)
        Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                 panelConnectLoading.Visibility = Visibility.Collapsed
                                                 btnADDomainOK.IsEnabled = True
                                                 If objDomainTreeViewItem IsNot Nothing Then objDomainTreeViewItem.IsExpanded = True
                                             End Sub))
    End Sub
#End Region

End Class
