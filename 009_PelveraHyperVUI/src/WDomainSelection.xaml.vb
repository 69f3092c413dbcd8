' Lets the user browse domains and tick a Hyper-V host, then hands the choice back through public
' fields such as lstSelectedHost and HostsCredentials. The two radio buttons pick how domains are
' found: network browsing sets ADConnectionManager.EnumerationMode to 0, Active Directory sets it
' to 1, and a background task fetches the list before FillTreeViewNodes builds the tree on the UI
' thread. Expanding a domain item fetches binding credentials, caches them per domain, and starts
' a named process on objStatusUpdater whose ProcessStart handler routes to the host loader for
' that mode. Loaders read host rows from tblServers or tblADServers in an Access file or SQL
' database and add one check box per host, and checking a box records the host with its domain and
' credentials. m_TreeNode and SelectedDomain carry the expanded item and its domain into those
' loaders, so both are set before StartProcess is called.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Pelvera.Windows.Application.UI
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Controls


Partial Public Class WdomainSelection
    Inherits System.Windows.Window

#Region "Variables"

    ''' <summary>
    ''' Passed to FillTreeViewNodes by btnAddDoamin_Click, which sets EnumerationMode to 1 first; in
    ''' that mode FillTreeViewNodes reads only the dictionary argument, so this list's contents do
    ''' not affect the tree there.
    ''' </summary>
    Dim m_DomainList As New List(Of String)
    ''' <summary>
    ''' Declared WithEvents so its ProcessStart event reaches objStatusUpdater_ProcessStart; calling
    ''' StartProcess with a process name is how expansion hands work to the loaders.
    ''' </summary>
    Dim WithEvents objStatusUpdater As New ProcessStatusUpdater(False)
    ''' <summary>
    ''' Supplies GetADComputersInDomain, which GetComputerinDomainAD calls with the node being
    ''' expanded.
    ''' </summary>
    Dim objWork As New mGlob.GetDomainsData
    Dim mstrUsername As String
    Dim mstrPassword As String
    Private mblnIsLocalCredential As Boolean
    Dim mstrDomainName As String
    Dim m_HostNames As New List(Of String)
    ''' <summary>
    ''' Host name to domain name for every currently ticked host; Host_Checked adds and
    ''' Host_Unchecked removes entries.
    ''' </summary>
    Public Hostlist As New Dictionary(Of String, String)
    ''' <summary>
    ''' Same host-to-domain map as Hostlist; a host that is new here is also what triggers an append
    ''' to lstSelectedDomains.
    ''' </summary>
    Public HostsDomain As New Dictionary(Of String, String)
    ''' <summary>
    ''' Domain name to "user|password|isLocal" text. Entries are only added when the key is missing
    ''' and never removed, so the first credentials fetched for a domain stay in use for the
    ''' window's lifetime.
    ''' </summary>
    Public HostsCredentials As New Dictionary(Of String, String)

    ''' <summary>
    ''' Items whose expansion has already been handled; ParentNode_Expanded returns early for these,
    ''' so collapsing and reopening a domain does not reload or duplicate its hosts.
    ''' </summary>
    Public AlreadyExpandedList As New List(Of TreeViewItem)
    ''' <summary>
    ''' Host name to "domain|user|password|isLocal" for each ticked host whose domain has cached
    ''' credentials; btnOk_Click accepts the dialog only when this holds exactly one entry.
    ''' </summary>
    Public lstSelectedHost As New Dictionary(Of String, String)
    ''' <summary>
    ''' The item most recently expanded; LoadServers and the GetHostsinDomainForBrowserService case
    ''' read it when they run, so it must still point at the right item by then.
    ''' </summary>
    Dim m_TreeNode As TreeViewItem
    ''' <summary>
    ''' Gets one entry each time a host not yet in HostsDomain is ticked, so a domain repeats when
    ''' several of its hosts are ticked; unticking never removes an entry.
    ''' </summary>
    Public lstSelectedDomains As New List(Of String)
    Public Cancelled As Boolean
    Public ReportName As String
    ''' <summary>
    ''' Set by the "ConnectDomain" process to the result of GetBindingOptions for SelectedDomain.
    ''' </summary>
    Dim p_bResult As Boolean = False
    Public Property Username As String
        Get
            Return mstrUsername
        End Get
        Set(ByVal value As String)
            mstrUsername = value
        End Set
    End Property
    Public Property Password As String
        Get
            Return mstrPassword
        End Get
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property

    Public Property IsLocalCredential As String
        Get
            Return mblnIsLocalCredential
        End Get
        Set(ByVal value As String)
            mblnIsLocalCredential = value
        End Set
    End Property

    Public Property SelectedDomain As String
        Get
            Return mstrDomainName
        End Get
        Set(ByVal value As String)
            mstrDomainName = value
        End Set
    End Property
    Private mstrSelectedHost As String

    Public Property SelectedHost As String
        Get
            Return mstrSelectedHost
        End Get
        Set(ByVal value As String)
            mstrSelectedHost = value
        End Set
    End Property

    Private mstrSelectedVM As String
    Public Property SelectedVM As String
        Get
            Return mstrSelectedVM
        End Get
        Set(ByVal value As String)
            mstrSelectedVM = value
        End Set
    End Property

    Private m_ScanProfileName As String
    Public Property ScanProfileName() As String
        Get
            Return m_ScanProfileName
        End Get
        Set(ByVal value As String)
            m_ScanProfileName = value
        End Set
    End Property

#End Region

#Region "Events"

    Private Sub WdomainSelection_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Ticking optAD raises its Checked event, which optChange handles, so the window opens in
        ' Active Directory mode and starts loading domains at once.
        optAD.IsChecked = True
    End Sub

    ''' <summary>
    ''' Builds the first-level items under the tree's root item. In mode 0 each string becomes a
    ''' domain item; in mode 1 each dictionary key with value True becomes a host check box with no
    ''' children and each key with False becomes a domain item. Example in mode 1: {"hv01": True,
    ''' "corp": False} yields a check box "hv01" tagged "HOST" and a domain item "corp" with one
    ''' empty child. Empty input returns before anything is cleared, so the previous tree stays as
    ''' it was.
    ''' </summary>
    Private Sub FillTreeViewNodes(ByVal strDomainList As List(Of String), ByVal HostList As Dictionary(Of String, Boolean))
        Dim value As Boolean
        Dim tvParentItem As TreeViewItem = Nothing
        Dim tvForEachItem As TreeViewItem = Nothing
        Dim tvDomainList As TreeViewItem

        ' Read before the Try, so a tree with no root item raises to the caller instead of being
        ' logged.
        tvDomainList = tvwEnterprise.Items(0)

        Try
            If ADConnectionManager.EnumerationMode = 0 Then

                If Not (strDomainList.Count = 0) Then
                    ' Registered on the tree view itself, so the bubbling Expanded event of any
                    ' item inside it, domain or host, reaches ParentNode_Expanded.
                    tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))

                    ' Drops the previous domain list so switching modes replaces rather than
                    ' appends.
                    tvDomainList.Items.Clear()

                    For Each strDomainName In strDomainList
                        Dim SnpDomain As StackPanel
                        Dim txtDomainName As TextBlock
                        Dim imgDomain As Image

                        SnpDomain = New StackPanel
                        SnpDomain.Orientation = Orientation.Horizontal
                        SnpDomain.Height = 15
                        SnpDomain.Width = 150

                        Dim ImgHost As BitmapImage = New BitmapImage
                        ImgHost.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                        txtDomainName = New TextBlock
                        imgDomain = New Image()
                        imgDomain.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                        imgDomain.Height = 15
                        SnpDomain.Children.Add(imgDomain)

                        txtDomainName.Text = strDomainName
                        SnpDomain.Children.Add(txtDomainName)

                        tvParentItem = New TreeViewItem
                        tvForEachItem = New TreeViewItem
                        tvParentItem.Header = SnpDomain
                        tvParentItem.Visibility = Visibility.Visible
                        tvParentItem.Tag = "Domain"
                        ' An empty child makes the expander arrow show; ParentNode_Expanded clears
                        ' it before loading real hosts.
                        tvParentItem.Items.Add(tvForEachItem)

                        tvParentItem.Margin = New Thickness(4)
                        tvDomainList.Items.Add(tvParentItem)
                        SnpDomain = Nothing
                    Next
                    Exit Sub
                End If
            ElseIf ADConnectionManager.EnumerationMode = 1 Then

                If Not (HostList.Count = 0) Then

                    tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))

                    tvDomainList.Items.Clear()

                    For Each keyValuePair As KeyValuePair(Of String, Boolean) In HostList
                        value = keyValuePair.Value
                        Dim SnpDomain As StackPanel
                        Dim txtDomainName As TextBlock
                        Dim imgDomain As Image
                        SnpDomain = New StackPanel

                        ' True marks an entry that is itself a host, so it is shown as a
                        ' selectable check box rather than an expandable domain.
                        If value = True Then
                            Dim chkHost As CheckBox = New CheckBox()
                            ' The same two handlers are attached to every host check box, in both
                            ' loaders too, so selection bookkeeping is shared across all ways a
                            ' host appears.
                            AddHandler chkHost.Checked, AddressOf Host_Checked
                            AddHandler chkHost.Unchecked, AddressOf Host_Unchecked
                            chkHost.Height = 15
                            chkHost.Content = keyValuePair.Key
                            chkHost.Margin = New Thickness(5, 0, 0, 0)
                            chkHost.Tag = keyValuePair.Key
                            SnpDomain.Children.Add(chkHost)

                            tvParentItem = New TreeViewItem
                            tvForEachItem = New TreeViewItem
                            tvParentItem.Header = SnpDomain
                            tvParentItem.Tag = "HOST"

                            tvParentItem.Margin = New Thickness(4)
                            tvDomainList.Items.Add(tvParentItem)
                        Else


                            SnpDomain.Orientation = Orientation.Horizontal
                            SnpDomain.Height = 15
                            SnpDomain.Width = 150

                            Dim ImgHost As BitmapImage = New BitmapImage
                            ImgHost.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                            txtDomainName = New TextBlock
                            imgDomain = New Image()
                            imgDomain.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                            imgDomain.Height = 15
                            SnpDomain.Children.Add(imgDomain)

                            txtDomainName.Text = keyValuePair.Key
                            SnpDomain.Children.Add(txtDomainName)

                            tvParentItem = New TreeViewItem
                            tvForEachItem = New TreeViewItem
                            tvParentItem.Header = SnpDomain
                            tvParentItem.Visibility = Visibility.Visible
                            tvParentItem.Tag = "Domain"
                            tvParentItem.Items.Add(tvForEachItem)

                            tvParentItem.Margin = New Thickness(4)
                            tvDomainList.Items.Add(tvParentItem)
                        End If
                        SnpDomain = Nothing
                    Next
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "FillTreeViewNodes")
        End Try
    End Sub

    ''' <summary>
    ''' Runs for every Expanded event in the tree, but does work only the first time a given
    ''' "Domain" item opens. It reads the domain name from the header's TextBlock, fetches
    ''' credentials, and starts the loader for the current mode; with ScanProfileName set it loads
    ''' nothing. Whatever path is taken, an item still empty afterwards gets a "No Host Found" child
    ''' so the user sees a result.
    ''' </summary>
    Private Sub ParentNode_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim tvForEachItem As TreeViewItem = New TreeViewItem
        Dim txtServer As TextBlock = New TextBlock
        Dim SnpDomain As StackPanel = New StackPanel
        Try
            Mouse.OverrideCursor = Cursors.Wait
            ' OriginalSource is the item that actually expanded, since the event bubbles up to the
            ' tree view that raised it to this handler.
            m_TreeNode = DirectCast(e.OriginalSource, TreeViewItem)
            ' Added before loading starts, so a failed load is not retried on the next expansion.
            If (AlreadyExpandedList.Contains(m_TreeNode)) Then
                Exit Sub
            Else
                AlreadyExpandedList.Add(m_TreeNode)
            End If
            ' Host and placeholder items carry other tags and are ignored here.
            If m_TreeNode.Tag = "Domain" Then
                SnpDomain = DirectCast(m_TreeNode.Header, StackPanel)
                ' Removes the empty child added by FillTreeViewNodes.
                m_TreeNode.Items.Clear()
                ' Headers built by FillTreeViewNodes hold one Image and one TextBlock, so the
                ' TextBlock's text is the domain name.
                For Each itm As Object In SnpDomain.Children
                    If itm.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        txtServer = DirectCast(itm, TextBlock)
                        SelectedDomain = txtServer.Text
                    End If
                Next

                If IsNothing(ScanProfileName) Then
                    If (ADConnectionManager.EnumerationMode = 0) Then
                        Mouse.OverrideCursor = Cursors.Wait
                        ' When this fails in mode 0 nothing is loaded and the item ends with the
                        ' "No Host Found" child.
                        If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then

                            ' Fills Username, Password and IsLocalCredential, which the
                            ' "GetHostsinDomainForBrowserService" process later passes to the
                            ' loader.
                            ADConnectionManager.GetBindingCredentials(SelectedDomain, Username, Password, IsLocalCredential)
                            ADConnectionManager.IsLocalBinding = IsLocalCredential

                            If (HostsCredentials.ContainsKey(SelectedDomain) = False) Then
                                ' Stored as "user|password|True" or "…|False"; Host_Checked splits
                                ' this on '|' and expects three parts.
                                HostsCredentials.Add(SelectedDomain, Username & "|" & Password & "|" & IsLocalCredential.ToString)
                            End If
                            Mouse.OverrideCursor = Nothing
                            ' Relies on m_TreeNode and SelectedDomain set just above; the
                            ' ProcessStart handler reads them rather than receiving them as
                            ' arguments.
                            objStatusUpdater.StartProcess(Nothing, "GetHostsinDomainForBrowserService", Nothing)

                        Else
                            Mouse.OverrideCursor = Nothing
                        End If
                    ElseIf ADConnectionManager.EnumerationMode = 1 Then
                        If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                            ' Cleared and then passed by reference to receive the credentials;
                            ' GetComputerinDomainAD reads these shared values when LoadServers
                            ' runs.
                            ADConnectionManager.ServerEnumUserName = String.Empty
                            ADConnectionManager.ServerEnumPassword = String.Empty
                            Dim bIsLocalCredential As Boolean = False
                            ADConnectionManager.GetBindingCredentials(SelectedDomain, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, bIsLocalCredential)
                            ADConnectionManager.IsLocalBinding = bIsLocalCredential
                            If (HostsCredentials.ContainsKey(SelectedDomain) = False) Then
                                HostsCredentials.Add(SelectedDomain, ADConnectionManager.ServerEnumUserName & "|" & ADConnectionManager.ServerEnumPassword & "|" & bIsLocalCredential.ToString)
                            End If
                            ' LoadServers queries Active Directory and then rebuilds this item
                            ' from tblADServers.
                            objStatusUpdater.StartProcess(Nothing, "LoadServers", Nothing)
                        Else

                            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                                ' Without binding options the item is rebuilt straight from
                                ' tblADServers, after the domain's filter is passed to Zap (Access
                                ' file) or ZapSQLTable (SQL database) for that table.
                                Hyper_V_Suite_Common.mGlob.Zap("tblADServers", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "DomainName=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedDomain))
                            Else
                                Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName, "DomainName=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedDomain))
                            End If

                            ' Runs synchronously here, so the empty-item check below sees its
                            ' result.
                            AddNodesForAD(m_TreeNode, SelectedDomain, "Computers", False)

                        End If
                    End If
                End If
                ' AddNodesForAD clears the node before filling it, which replaces this
                ' placeholder. GetHostsinDomainForBrowserService removes it when it adds a host.
                If (m_TreeNode.Items.Count() = 0) Then
                    SnpDomain = New StackPanel
                    SnpDomain.Orientation = Orientation.Horizontal

                    txtServer = New TextBlock()

                    Dim imgOFF As Image = New Image()
                    imgOFF.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                    imgOFF.Height = 15

                    SnpDomain.Children.Add(imgOFF)
                    txtServer.Text = "No Host Found"
                    SnpDomain.Children.Add(txtServer)
                    tvForEachItem.Header = SnpDomain
                    ' The "NoHost" tag is what the browser-service loader looks for when removing
                    ' this child.
                    tvForEachItem.Tag = "NoHost"

                    tvForEachItem.Margin = New Thickness(4)
                    m_TreeNode.Items.Add(tvForEachItem)
                    ' Keeps the item open so the message is visible.
                    m_TreeNode.IsExpanded = True
                End If

            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "ParentNode_Expanded")
        Finally
            ' Runs on every exit, including the early return for an already expanded item, so the
            ' wait cursor never sticks.
            Mouse.OverrideCursor = Nothing

        End Try
    End Sub
    ''' <summary>
    ''' Started through the "LoadServers" process in Active Directory mode. UI work goes through the
    ''' Dispatcher: the status text is shown synchronously with Invoke, the directory query runs in
    ''' place, and the tree rebuild from tblADServers is queued with BeginInvoke so it happens on
    ''' the UI thread after the query. Errors are logged and nothing is returned.
    ''' </summary>
    Function LoadServers() As Dictionary(Of String, String)
        Try
            Me.Dispatcher.Invoke(Sub() objStatusUpdater.OnProcessStatusUpdate("Collecting host list for '" & SelectedDomain & "' Domain..."))
            GetComputerinDomainAD(m_TreeNode, SelectedDomain, "Computers", False)

            Me.Dispatcher.BeginInvoke(New Action(Sub() AddNodesForAD(m_TreeNode, SelectedDomain, "Computers", False)))

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "WDomainSelection", "LoadServers")
        End Try
    End Function

    ''' <summary>
    ''' Loads hosts for network-browsing mode. If tblServers has no rows for the domain it first
    ''' calls GetComputersInDomain with the given credentials, then reads the rows and adds one
    ''' check box per host name that is not blank and not already under trNode, tagged with the
    ''' domain. Example: rows "HV1", "HV1" and "" produce a single "HV1" item. The return value is
    ''' set True before any work and is not changed by failures, which are logged.
    ''' </summary>
    Private Function GetHostsinDomainForBrowserService(ByRef strDomainName As String, ByRef trNode As TreeViewItem, ByVal strUsername As String, ByVal strPassword As String, ByVal blnIsLocalBinding As Boolean) As Boolean
        Dim sqlConnec As Object

        Dim strSQLQuery As String = String.Empty
        Dim CreatedNewTable As Boolean = False

        Dim TreeChildNode As New TreeViewItem()
        Dim disabledChkBox As New CheckBox

        Try
            Dim FilterDomain As String

            FilterDomain = strDomainName
            ' FilterDomain is a local copy, so these queued lambdas see the value at this point
            ' even if the ByRef argument changes later.
            Me.Dispatcher.BeginInvoke(New Action(Sub() objStatusUpdater.OnProcessStatusUpdate("Loading host list for '" & FilterDomain & "' domain...")))
            Me.Dispatcher.BeginInvoke(New Action(Sub() objStatusUpdater.MarqueeStyle = True))
            GetHostsinDomainForBrowserService = True

            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                strSQLQuery = "Select * from [tblServers]"
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQL Then
                strSQLQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]"
            End If

            ' Single quotes are doubled for the SQL literal, so a domain O'Brien becomes
            ' 'O''Brien'.
            strSQLQuery = strSQLQuery & " where DomainName='" & Replace(FilterDomain, "'", "''") & "'"
            ' IIf evaluates both branches, so both the Access path and the SQL database name are
            ' computed whichever backend is in use.
            If Not Hyper_V_Suite_Common.mGlob.HasData(strSQLQuery, IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName)) Then
                ARKWECommon.Utilities.GetComputersInDomain(FilterDomain, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), strUsername, strPassword, blnIsLocalBinding)
            End If

            ' Late-bound recordset; which helper opens it depends on the backend.
            Dim oRs
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                sqlConnec = CreateObject("ADODB.Connection")
                oRs = CreateObject("ADODB.Recordset")
                mGloblive.OpenConnection(sqlConnec, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
                Hyper_V_Suite_Common.mGlob.OpenRecordSet(oRs, "Select * from tblServers where DomainName='" & Replace(FilterDomain, "'", "''") & "'", sqlConnec, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQL Then
                If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(sqlConnec, ADConnectionManager.GetSQLDBName) Then
                    Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(sqlConnec, oRs, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers] where DomainName='" & Replace(FilterDomain, "'", "''") & "'")
                End If
            End If
            While Not oRs.EOF
                Dim SnpDomain As StackPanel
                Dim txtServer As TextBlock
                SnpDomain = New StackPanel
                SnpDomain.Orientation = Orientation.Horizontal

                txtServer = New TextBlock()

                ' Uses And, so both conditions are evaluated for every row.
                If (Not NodeHasHost(trNode, oRs("Host Name").value) And Not String.IsNullOrWhiteSpace(oRs("Host Name").value)) Then

                    SnpDomain = New StackPanel
                    SnpDomain.Orientation = Orientation.Horizontal

                    txtServer = New TextBlock()

                    disabledChkBox = New CheckBox
                    disabledChkBox.Height = 15

                    AddHandler disabledChkBox.Checked, AddressOf Host_Checked
                    AddHandler disabledChkBox.Unchecked, AddressOf Host_Unchecked
                    disabledChkBox.Content = oRs("Host Name").Value
                    disabledChkBox.Margin = New Thickness(5, 0, 0, 0)
                    ' The tag carries the domain, which Host_Checked reads as the host's domain
                    ' name.
                    disabledChkBox.Tag = FilterDomain
                    SnpDomain.Children.Add(disabledChkBox)

                    ' Walks backwards so RemoveAt does not shift items not yet checked; this
                    ' clears the "No Host Found" child once a real host arrives.
                    For i As Integer = trNode.Items.Count - 1 To 0 Step -1
                        If TypeOf trNode.Items(i) Is TreeViewItem AndAlso "NoHost".Equals(DirectCast(trNode.Items(i), TreeViewItem).Tag) Then
                            trNode.Items.RemoveAt(i)
                        End If
                    Next

                    TreeChildNode = New TreeViewItem
                    Dim dblClickTVI As New TreeViewItem
                    TreeChildNode.Header = SnpDomain
                    TreeChildNode.Tag = "HOST"

                    TreeChildNode.Margin = New Thickness(4)
                    trNode.Items.Add(TreeChildNode)

                End If
                oRs.MoveNext()
            End While
            ' The recordset is closed before its connection, with the helper pair matching the
            ' backend.
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(oRs, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(oRs)
            End If

            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(sqlConnec)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(sqlConnec)
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "GetHostsinDomainForBrowserService")
        End Try
    End Function
    ''' <summary>
    ''' Looks only at direct children of trNode and matches a CheckBox in each header against
    ''' strHost with case-sensitive ordinal comparison, so "HV1" and "hv1" count as different hosts.
    ''' Items whose header is not a StackPanel, such as a fresh empty child, never match.
    ''' </summary>
    Private Function NodeHasHost(ByVal trNode As TreeViewItem, ByVal strHost As String) As Boolean
        For Each itm As Object In trNode.Items
            Dim tvi As TreeViewItem = TryCast(itm, TreeViewItem)
            If tvi IsNot Nothing AndAlso TypeOf tvi.Header Is StackPanel Then
                For Each child As Object In DirectCast(tvi.Header, StackPanel).Children
                    Dim chk As CheckBox = TryCast(child, CheckBox)
                    If chk IsNot Nothing AndAlso String.Equals(CStr(chk.Content), strHost) Then Return True
                Next
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Records a newly ticked host. Content is the host name and Tag the domain; the host goes into
    ''' Hostlist and HostsDomain, credentials for its domain are fetched once and cached, and then
    ''' lstSelectedHost gets "domain|user|password|isLocal". Example: with "admin|pw|False" cached
    ''' for corp, ticking hv01 stores hv01 → "corp|admin|pw|False".
    ''' </summary>
    Private Sub Host_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim chkHost As New CheckBox
        Dim strHostname As String = String.Empty
        Dim strDomainname As String = String.Empty

        ' OriginalSource is the check box that raised Checked.
        chkHost = DirectCast(e.OriginalSource, CheckBox)
        strHostname = CStr(chkHost.Content)
        strDomainname = CStr(chkHost.Tag)

        Try
            If chkHost.IsChecked = True Then
                If (Not Hostlist.ContainsKey(CStr(chkHost.Content))) Then
                    Hostlist.Add(strHostname, strDomainname)
                End If
                If (Not HostsDomain.ContainsKey(strHostname)) Then
                    HostsDomain.Add(strHostname, strDomainname)
                    lstSelectedDomains.Add(strDomainname)
                End If

                ' Domains opened through ParentNode_Expanded usually already have an entry, so
                ' credentials are fetched here mainly for hosts shown directly at the top level.
                If Not (HostsCredentials.ContainsKey(strDomainname)) Then

                    ' If this fails no credentials are cached, the loop below finds no matching
                    ' key, and the host stays out of lstSelectedHost, so OK keeps refusing it.
                    If ADConnectionManager.GetBindingOptions(strDomainname, False, Nothing) Then
                        ADConnectionManager.GetBindingCredentials(strDomainname, Me.Username, Me.Password, Me.IsLocalCredential)
                        ADConnectionManager.IsLocalBinding = Me.IsLocalCredential
                        HostsCredentials.Add(strDomainname, Me.Username & "|" & Me.Password & "|" & Me.IsLocalCredential.ToString)
                    End If

                End If

                If Not (lstSelectedHost.ContainsKey(strHostname)) Then
                    ' Compares without regard to case, while TryGetValue below looks up
                    ' strDomainname with the dictionary's own comparer.
                    For Each DomainName As String In HostsCredentials.Keys
                        If String.Equals(strDomainname, DomainName, StringComparison.InvariantCultureIgnoreCase) Then
                            Dim strCred As String = "", str() As String
                            HostsCredentials.TryGetValue(strDomainname, strCred)
                            str = strCred.Split("|"c)
                            lstSelectedHost.Add(strHostname, strDomainname & "|" & str(0) & "|" & str(1) & "|" & str(2))
                        End If

                    Next
                End If

            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "Host_Checked")
        End Try
    End Sub
    ''' <summary>
    ''' Undoes Host_Checked for the host name in Content, removing it from Hostlist, HostsDomain and
    ''' lstSelectedHost. lstSelectedDomains and HostsCredentials keep their entries.
    ''' </summary>
    Private Sub Host_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim chkHost As New CheckBox
        Dim strHostname As String = String.Empty
        Dim strDomainname As String = String.Empty

        chkHost = DirectCast(e.OriginalSource, CheckBox)
        strHostname = CStr(chkHost.Content)
        strDomainname = CStr(chkHost.Tag)

        If chkHost.IsChecked = False Then
            If (Hostlist.ContainsKey(CStr(chkHost.Content))) Then
                Hostlist.Remove(strHostname)
            End If
            If (HostsDomain.ContainsKey(strHostname)) Then
                HostsDomain.Remove(strHostname)
            End If
            If (lstSelectedHost.ContainsKey(strHostname)) Then
                lstSelectedHost.Remove(strHostname)
            End If
        End If


    End Sub
#End Region


#Region "Div_GlobalFunctions"

    ''' <summary>
    ''' Passes the shared ADConnectionManager credentials and binding mode, the target item and a
    ''' scratch Windows Forms TreeNode to objWork.GetADComputersInDomain. It returns nothing, and
    ''' errors are logged.
    ''' </summary>
    Private Function GetComputerinDomainAD(ByRef trNode As TreeViewItem, ByRef strDomainName As String, Optional ByRef FileTypeToDelete As String = "computers", Optional ByRef IsDeleteAllFile As Boolean = False)
        'Fills the node with the computers of the domain found in Active Directory
        Try
            Dim trTempNode As New System.Windows.Forms.TreeNode
            Dim strDomain As String = String.Empty
            strDomain = strDomainName
            Dim strTablePrefix As String = String.Empty
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQL Then
                strTablePrefix = "MainDB"
            End If

            objWork.GetADComputersInDomain(ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, trNode, trTempNode, False, FileTypeToDelete, strDomainName, True)

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "GetComputerinDomainAD")
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds trNode from tblADServers rows for the domain: it clears the item, opens the backend
    ''' connection, and adds one check box per host name not already present, tagged with the
    ''' domain. "distinct *" removes only fully identical rows, so NodeHasHost is what drops rows
    ''' sharing a host name. If the connection cannot be opened the item is left empty.
    ''' </summary>
    Private Function AddNodesForAD(ByRef trNode As TreeViewItem, ByRef strDomainname As String, Optional ByRef FileTypeToDelete As String = "computers", Optional ByRef IsDeleteAllFile As Boolean = False)
        'Fills the node with the hosts of the domain
        Dim strHostname As String
        Dim sqlConnec, sqlRes As Object


        Dim strSQLQuery As String = String.Empty
        Dim bConnect As Boolean = False
        Dim value As Boolean = False

        Dim TreeChildNode As New TreeViewItem()
        Dim disabledChkBox As New CheckBox

        Try

            ' Despite its name, strHostname holds the domain name and is used for the query filter
            ' and the check box tag.
            strHostname = strDomainname

            ' Clearing first removes the placeholder and any earlier hosts, so repeated rebuilds
            ' do not stack up items.
            trNode.Items.Clear()

            'Browse the Hyper-V Hosts and assign the node tag as Host
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                sqlConnec = CreateObject("ADODB.Connection")
                sqlRes = CreateObject("ADODB.Recordset")
                bConnect = mGloblive.OpenConnection(sqlConnec, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
            Else
                bConnect = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(sqlConnec, ADConnectionManager.GetSQLDBName)
            End If

            If bConnect = True Then
                If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                    value = Hyper_V_Suite_Common.mGlob.OpenRecordSet(sqlRes, "Select distinct * from tblADServers where DomainName='" & Replace(strHostname, "'", "''") & "'", sqlConnec, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                Else
                    value = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(sqlConnec, sqlRes, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers] where DomainName='" & Replace(strHostname, "'", "''") & "'")
                End If
                ' Rows are read only when the recordset opened.
                If value Then

                    While Not sqlRes.EOF

                        Dim SnpDomain As StackPanel

                        SnpDomain = New StackPanel
                        SnpDomain.Orientation = Orientation.Horizontal

                        If (Not NodeHasHost(trNode, sqlRes("Host Name").value)) Then

                            SnpDomain = New StackPanel
                            SnpDomain.Orientation = Orientation.Horizontal

                            disabledChkBox = New CheckBox
                            disabledChkBox.Height = 15

                            AddHandler disabledChkBox.Checked, AddressOf Host_Checked
                            AddHandler disabledChkBox.Unchecked, AddressOf Host_Unchecked
                            disabledChkBox.Content = sqlRes("Host Name").value
                            disabledChkBox.Margin = New Thickness(5, 0, 0, 0)
                            disabledChkBox.Tag = strHostname
                            SnpDomain.Children.Add(disabledChkBox)

                            TreeChildNode = New TreeViewItem
                            Dim dblClickTVI As New TreeViewItem
                            TreeChildNode.Header = SnpDomain
                            TreeChildNode.Tag = "HOST"

                            TreeChildNode.Margin = New Thickness(4)
                            trNode.Items.Add(TreeChildNode)

                        End If
                        SnpDomain = Nothing
                        sqlRes.MoveNext()

                    End While
                End If

                ' Closed only inside the connected branch, matching the helpers used to open them.
                If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(sqlRes, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(sqlRes)
                End If

                If ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(sqlConnec)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(sqlConnec)
                End If
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "WDomainSelection", "AddNodesForAD")
        End Try
    End Function
#End Region

#Region "Threading and ProgressBar"
    'It is used to initialize the Progress Update event and replace the AddHandler definition in the Monitor

    Private Sub objStatusUpdater_ProcessStart(ByVal sender As System.Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        ' Cancelling is turned off and an indeterminate marquee shown before any work, since these
        ' steps report no progress amount.
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True
        Try
            ' Dispatches on the name passed to StartProcess; "LoadVMs", "AddNodesForAD",
            ' "FillVMNode" and any unknown name do nothing.
            Select Case e.ProcessName
                Case "LoadServers"
                    LoadServers()
                Case "LoadVMs"

                Case "ConnectDomain"
                    ' Fetches and caches credentials for SelectedDomain the same way mode 0
                    ' expansion does, reporting the outcome in p_bResult.
                    Me.Dispatcher.Invoke(Sub() objStatusUpdater.OnProcessStatusUpdate("Contacting '" & SelectedDomain & "' Domain..."))
                    If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then

                        ADConnectionManager.GetBindingCredentials(SelectedDomain, Username, Password, IsLocalCredential)
                        ADConnectionManager.IsLocalBinding = IsLocalCredential

                        If (HostsCredentials.ContainsKey(SelectedDomain) = False) Then
                            HostsCredentials.Add(SelectedDomain, Username & "|" & Password & "|" & IsLocalCredential.ToString)
                        End If
                        p_bResult = True
                    Else
                        p_bResult = False
                    End If
                Case "GetHostsinDomainForBrowserService"
                    Me.Dispatcher.Invoke(Sub() objStatusUpdater.OnProcessStatusUpdate("Collecting host list for '" & SelectedDomain & "' Domain..."))
                    ' Queued to the UI thread because the loader creates tree items. The lambda
                    ' reads SelectedDomain, m_TreeNode and the credentials when it runs, not when
                    ' it is queued.
                    Me.Dispatcher.BeginInvoke(New Action(Sub() GetHostsinDomainForBrowserService(SelectedDomain, m_TreeNode, Username, Password, IsLocalCredential)))
                Case "AddNodesForAD"
                Case "FillVMNode"

            End Select

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "WDomainSelection", "objStatusUpdater_ProcessStart")
        End Try
    End Sub

#End Region

#Region "UI_Events"

    ''' <summary>
    ''' Accepts only exactly one selected host; zero and several both show the same message and keep
    ''' the window open.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If lstSelectedHost.Count = 0 Then
            MessageBox.Show("Select one host", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        ElseIf lstSelectedHost.Count > 1 Then
            MessageBox.Show("Select one host", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        Cancelled = True
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Cancelled = False
        Close()
    End Sub

    ''' <summary>
    ''' Handles Checked of both radio buttons. It swaps the tree for a fresh Loading control,
    ''' fetches domains on a background task, and in the continuation sets EnumerationMode and
    ''' queues the tree rebuild on the UI thread. Network browsing fills lstCount and Active
    ''' Directory fills tempDic; each branch passes the other collection empty, which
    ''' FillTreeViewNodes ignores in that mode. Errors raised while starting are caught and dropped.
    ''' </summary>
    Private Sub optChange(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optNetBrowser.Checked, optAD.Checked
        Dim tempDic As New Dictionary(Of String, Boolean)
        Dim lstCount As New List(Of String)
        Dim objLoading As Loading
        Dim TaskBrowser As Task, TaskAD As Task
        Try
            objLoading = New Loading()
            ' A new Loading control replaces any left from an earlier switch.
            LoadingPanel.Children.Clear()
            LoadingPanel.Children.Insert(0, objLoading)
            tvwEnterprise.Visibility = Visibility.Collapsed
            LoadingPanel.Visibility = Visibility.Visible
            If optNetBrowser.IsChecked = True Then
                TaskBrowser = Task.Factory.StartNew(Sub()
                                                        mGlob.GetDomainsForBrowserService(lstCount, "computers", False)
                                                    End Sub)

                TaskBrowser.ContinueWith(
                Sub()
                    ' Set before the rebuild is queued, so FillTreeViewNodes and later expansions
                    ' take the mode 0 branch.
                    ADConnectionManager.EnumerationMode = 0
                    Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                             ' Adding a domain is offered only in Active
                                                             ' Directory mode.
                                                             btnAddDoamin.Visibility = Visibility.Collapsed
                                                             FillTreeViewNodes(lstCount, tempDic)
                                                             tvwEnterprise.Visibility = Visibility.Visible
                                                             LoadingPanel.Visibility = Visibility.Collapsed
                                                         End Sub))
                End Sub)

            ElseIf optAD.IsChecked = True Then
                TaskAD = Task.Factory.StartNew(Sub()
                                                   mGlob.GetDomainsAD(tempDic, "computers", False)
                                               End Sub)
                TaskAD.ContinueWith(
                Sub()
                    ' Set before the rebuild is queued, so FillTreeViewNodes reads tempDic as host
                    ' and domain entries.
                    ADConnectionManager.EnumerationMode = 1
                    Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                             btnAddDoamin.Visibility = Visibility.Visible
                                                             FillTreeViewNodes(lstCount, tempDic)
                                                             tvwEnterprise.Visibility = Visibility.Visible
                                                             LoadingPanel.Visibility = Visibility.Collapsed
                                                         End Sub))
                End Sub)


            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnNetBrowserPopup_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        backPopUp.IsOpen = True
    End Sub

    Private Sub btnADPopup_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ADPopUp.IsOpen = True
    End Sub

    ''' <summary>
    ''' Shows the Windows Forms connect dialog with the domain name field enabled. On OK it switches
    ''' to Active Directory mode, re-reads the domain list synchronously on the UI thread, and
    ''' rebuilds the tree; the Using block disposes the dialog on every exit.
    ''' </summary>
    Private Sub btnAddDoamin_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim tempdic As New Dictionary(Of String, Boolean)
        Try

            Using dlgConnect As New Hyper_V_Suite_Common.frmConnectDomain()
            With dlgConnect

                .Text = "Add Domain"
                .lblDomainName.Enabled = True
                .txtDomainName.Enabled = True
                If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' Set before the rebuild so FillTreeViewNodes uses the dictionary branch.
                    ADConnectionManager.EnumerationMode = 1

                    mGlob.GetDomainsAD(tempdic, "computers", False)
                    FillTreeViewNodes(m_DomainList, tempdic)
                End If

            End With
            End Using


        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "btnAddDomain_Click")
        End Try

    End Sub

#End Region

End Class
