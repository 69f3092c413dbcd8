' A WPF user control for a report view. On its first load it shapes the report tabs from the
' global report name, has the data handler check the tables for the resource category, and lists
' the hosts stored in the database in the configured-host tree. A configure panel lets the user
' add a host in two ways: type a host name with credentials, or check hosts in a domain tree whose
' domain nodes load their children when expanded. Slow domain loads run through objStatusUpdater,
' whose ProcessStart handler picks the routine by process name and sends tree and status changes
' back through the Dispatcher. Expansion fills DomainCredentials, check boxes fill
' SelectedHostList, and adding a host writes the connection table and file before the host tree is
' rebuilt from HostCredentails.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Hyper_V_Suite_Common

Partial Public Class ReportsNewWindow : Inherits UserControl
    ''' <summary>
    ''' Window_Loaded tests and sets this flag, so tab changes, table checks and host loading run
    ''' once per instance. WPF can raise Loaded again when the control is re-attached to the visual
    ''' tree.
    ''' </summary>
    Dim AlreadyOpened As Boolean = False
    ''' <summary>
    ''' Its GetADComputersInDomain is the call GetComputerinDomainAD makes on the LoadServers path.
    ''' That path passes it the shared enumeration credentials, the parent tree item and the domain
    ''' name.
    ''' </summary>
    Dim dlg02 As New mGlob.GetDomainsData

    ''' <summary>
    ''' Set only by the constructor, and only for a non-empty name. Window_Loaded passes it to
    ''' CheckDb or CheckSQLDBTables. ToolbarAcitivity does not use it; it reads mGlob.ReportName.
    ''' </summary>
    Public ResourceCategoryName As String

#Region "Private Variables"
    Dim strReportname_Selected As String
    ''' <summary>
    ''' Source name passed to WriteToLog by several handlers. Other methods log under the literals
    ''' "WDomainSelection" or "Reportswindow", so log entries from this control appear under three
    ''' names.
    ''' </summary>
    Private Const strFormName As String = "Reportswindow"

    ''' <summary>
    ''' Maps a host name to the string stored with it. Window_Loaded fills it from LoadHostFromDB,
    ''' and AddHostIntoConnectionTable adds the version text that GetHostMachineInfo returns. Its
    ''' keys drive the duplicate checks when a host is added, and FillTreeviewNodes draws one node
    ''' per entry.
    ''' </summary>
    Private HostCredentails As New Dictionary(Of String, String)

    ''' <summary>
    ''' WithEvents lets objStatusUpdater_ProcessStart handle ProcessStart. Each StartProcess call in
    ''' this class passes a process name that the handler uses to choose the load routine. The
    ''' handler marshals tree and status changes through the Dispatcher.
    ''' </summary>
    Private WithEvents objStatusUpdater As New Global.Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)

#End Region

#Region "Treeview navigation code"

#Region "Variables"
    ''' <summary>
    ''' The domain node most recently passed to TreeViewItem_Expanded. LoadServers and
    ''' GetComputerinDomainBrowserService read this field when they run, not a value captured at
    ''' StartProcess time. The node they fill is therefore whatever was expanded last.
    ''' </summary>
    Private CurrentTreeItem As TreeViewItem
    Private _SelectedHost As String
    ''' <summary>
    ''' Taken from the header text of the expanded domain node. The status messages, the credential
    ''' lookup and the database queries that follow the expansion all use it.
    ''' </summary>
    Private _SelectedDomain As String
    ''' <summary>
    ''' Together with _Password and _IsLocalCredential, filled through the ByRef properties by
    ''' GetBindingCredentials in browser-service mode. TreeViewItem_Expanded stores them in
    ''' DomainCredentials, and the browser-service worker receives them.
    ''' </summary>
    Private _UserName As String
    Private _Password As String
    Private _IsLocalCredential As Boolean
    ''' <summary>
    ''' TreeViewItem_Expanded loads hosts for a domain only while this is Nothing. Any non-Nothing
    ''' value skips loading, and the node then receives the "No Host Found" child.
    ''' </summary>
    Private _ScanProfileName As String
#End Region

#End Region

#Region "Report Variables"
    ''' <summary>
    ''' TreeViewItem_Expanded returns early for any item in this list. Inside this class the list is
    ''' only read, so entries come from code that holds the public field.
    ''' </summary>
    Public AlreadyExpandedList As New List(Of TreeViewItem)
    ''' <summary>
    ''' Maps a domain name to {user, password, local flag}. The Boolean flag is stored as its string
    ''' form, "True" or "False". Only the first expansion of a domain adds an entry, and later
    ''' expansions keep the first credentials. GetHostCredentials reads this map to build the arrays
    ''' that btnAddHost_Click consumes.
    ''' </summary>
    Public DomainCredentials As New Dictionary(Of String, String())
    ''' <summary>
    ''' Keyed by the Content of each checked box, which is a host name or a domain name. The value
    ''' comes from GetHostCredentials and is Nothing when no credentials are known for the box's
    ''' domain. Host_Checked adds entries, Host_Unchecked removes them, and btnAddHost_Click reads
    ''' them all.
    ''' </summary>
    Dim SelectedHostList As New Dictionary(Of String, String())
#End Region

#Region "Public Variables"
    Public Property Username() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property
    Public Property IsLocalCredential() As Boolean
        Get
            Return _IsLocalCredential
        End Get
        Set(ByVal value As Boolean)
            _IsLocalCredential = value
        End Set
    End Property

    Public Property SelectedDomain() As String
        Get
            Return _SelectedDomain
        End Get
        Set(ByVal value As String)
            _SelectedDomain = value
        End Set
    End Property
    Public Property SelectedHost() As String
        Get
            Return _SelectedHost
        End Get
        Set(ByVal value As String)
            _SelectedHost = value
        End Set
    End Property
#End Region

    Public Property ScanProfileName() As String
        Get
            Return _ScanProfileName
        End Get
        Set(ByVal value As String)
            _ScanProfileName = value
        End Set
    End Property

#Region "Constructor"
    ''' <summary>
    ''' A null or empty report name leaves ResourceCategoryName and strReportname_Selected at
    ''' Nothing. Window_Loaded then passes Nothing to the table check.
    ''' </summary>
    Public Sub New(ByVal strReportName As String)
        InitializeComponent()
        If Not String.IsNullOrEmpty(strReportName) Then
            strReportname_Selected = strReportName
            ResourceCategoryName = strReportName
        End If
    End Sub
#End Region

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            ' This resets to the first tab on every load, including later ones. It runs before
            ' ToolbarAcitivity removes index 1, so the selected tab is never the one being
            ' removed.
            ReportTabControl.SelectedIndex = 0
            If AlreadyOpened = False Then
                Call ToolbarAcitivity()
                AlreadyOpened = True

                ' The table check is chosen by the back-end type, the same switch every database
                ' step in this class uses.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase Then
                    mGlob.GObj_DataHandler.CheckDb(ResourceCategoryName)
                Else
                    mGlob.GObj_DataHandler.CheckSQLDBTables(ResourceCategoryName)
                End If
                ' Clearing first makes the dictionary hold only what LoadHostFromDB returns, with
                ' no entries left from earlier adds. LoadHostFromDB fills the dictionary passed by
                ' reference.
                HostCredentails.Clear()
                Call mGlob.LoadHostFromDB(HostCredentails, "VM Reports", False)
                FillTreeviewNodes(HostCredentails)

            End If

        Catch ex As Exception
            ' In VB, Err is set for exceptions caught by Try/Catch, so Err.Number here belongs to
            ' ex.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, strFormName, "Window_Loaded")
        End Try
    End Sub

    Private Sub btnGenerate_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

    Private Sub ReportTabControl_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles ReportTabControl.SelectionChanged

    End Sub

    Private Sub tvwEnterprise_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwEnterprise.SelectedItemChanged

    End Sub

    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Setting IsChecked to True raises Checked only when the box was unchecked. That runs
    ''' chkConnectas_Checked, which disables the user, password and store fields before the profile
    ''' list is filled and the panel is shown.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        chkConnectas.IsChecked = True
        LoadExistingProfiles(cboUserName)
        grdConfigureHost.Visibility = System.Windows.Visibility.Visible

    End Sub

#Region "Report commands"

    Private Sub btnCmdRefresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

    Private Sub btnCmdExport_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

    Private Sub btnCmdCustomize_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

    Private Sub btnCmdFilter_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

    Private Sub btnCmdEmail_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

#End Region

    ''' <summary>
    ''' FillTreeviewNodes attaches this handler to every expansion in the configured-host tree.
    ''' Expanding a host therefore shows only the empty child item added there.
    ''' </summary>
    Private Sub HostTreeViewItem_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Handles expansion of any node in the enterprise tree. Only nodes tagged "Domain" are
    ''' processed; host items and "NoHost" items pass through. For a domain, the empty child is
    ''' replaced by loaded hosts, or by a "No Host Found" item when nothing gets added.
    ''' </summary>
    Private Sub TreeViewItem_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim NoHostItem As New TreeViewItem
        Dim tb_Host As New TextBlock
        Dim Cstack As New StackPanel
        Try
            ' The Finally block resets the cursor on every path, including the early Exit Sub and
            ' exceptions.
            Mouse.OverrideCursor = Cursors.Wait
            ' ExpandedEvent bubbles up to the tree, so OriginalSource, not sender, is the item
            ' that was expanded. If the source is not a TreeViewItem, the cast throws and the
            ' empty Catch ignores the expansion.
            CurrentTreeItem = DirectCast(e.OriginalSource, System.Windows.Controls.TreeViewItem)
            If AlreadyExpandedList.Contains(CurrentTreeItem) Then
                Exit Sub
            End If
            ' Tag is compared late-bound against a string. A Tag of Nothing compares False, so
            ' only items built with the "Domain" tag pass.
            If CurrentTreeItem.Tag = "Domain" Then
                Cstack = DirectCast(CurrentTreeItem.Header, StackPanel)
                ' Removes the empty child that FillDomainTreeViewNodes adds to create the expander
                ' arrow. Each expansion that gets past the early exit rebuilds the children from
                ' scratch.
                CurrentTreeItem.Items.Clear()

                ' Domain headers hold an Image followed by a TextBlock. The loop takes the text of
                ' the last TextBlock as the domain name.
                For Each item As Object In Cstack.Children
                    If item.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        tb_Host = DirectCast(item, TextBlock)
                        SelectedDomain = tb_Host.Text
                    End If
                Next

                If IsNothing(ScanProfileName) Then
                    If Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumerationType.BrowserService Then
                        Mouse.OverrideCursor = Cursors.Wait
                        Dim UserAssignedNetbios As Boolean = False

                        ' When GetBindingOptions returns False, nothing is loaded in
                        ' browser-service mode. The node is then left empty and receives "No Host
                        ' Found" below.
                        If Hyper_V_Suite_Common.ADConnectionManager.GetBindingOptions(SelectedDomain, UserAssignedNetbios, Nothing) Then
                            ' Properties passed to ByRef parameters are copied back through their
                            ' setters after the call. This is how Username, Password and
                            ' IsLocalCredential receive the binding credentials.
                            Hyper_V_Suite_Common.ADConnectionManager.GetBindingCredentials(SelectedDomain, Username, Password, IsLocalCredential)
                            Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding = IsLocalCredential
                            If DomainCredentials.ContainsKey(SelectedDomain) = False Then
                                ' The Boolean becomes "True" or "False" in the string array.
                                ' GetHostCredentials later relays it, and Boolean.Parse in
                                ' btnAddHost_Click accepts those texts.
                                DomainCredentials.Add(SelectedDomain, New String() {Username, Password, IsLocalCredential})
                            End If
                            Mouse.OverrideCursor = Nothing
                            ' The host nodes are added later. The worker queues each one on the
                            ' Dispatcher with BeginInvoke.
                            objStatusUpdater.StartProcess(Nothing, "GetHostsinDomainForBrowserService", Nothing)
                        Else
                            Mouse.OverrideCursor = Nothing
                        End If
                    ElseIf Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumerationType.ServerPendingNames Then
                        Dim UserAssignedNetbios As Boolean = False

                        If Hyper_V_Suite_Common.ADConnectionManager.GetBindingOptions(SelectedDomain, UserAssignedNetbios, Nothing) Then
                            ' The shared enumeration credentials are cleared and then refilled
                            ' ByRef for this domain. GetComputerinDomainAD reads these shared
                            ' values, not the Username and Password properties.
                            Hyper_V_Suite_Common.ADConnectionManager.ServerEnumUserName = String.Empty
                            Hyper_V_Suite_Common.ADConnectionManager.ServerEnumPassword = String.Empty

                            Dim Credential As Boolean = False

                            Hyper_V_Suite_Common.ADConnectionManager.GetBindingCredentials(SelectedDomain, Hyper_V_Suite_Common.ADConnectionManager.ServerEnumUserName, Hyper_V_Suite_Common.ADConnectionManager.ServerEnumPassword, _
                                                                                           Credential)

                            ' Credential is the local-binding flag from GetBindingCredentials. It
                            ' is stored on ADConnectionManager, which GetComputerinDomainAD reads,
                            ' and in DomainCredentials for this domain.
                            Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding = Credential

                            If DomainCredentials.ContainsKey(SelectedDomain) = False Then
                                DomainCredentials.Add(SelectedDomain, New String() {Hyper_V_Suite_Common.ADConnectionManager.ServerEnumUserName, Hyper_V_Suite_Common.ADConnectionManager.ServerEnumPassword, Credential})
                            End If
                            ' Runs LoadServers through the status updater. LoadServers first
                            ' gathers the computers, then queues AddNodesForAD to rebuild this
                            ' node from the stored rows.
                            objStatusUpdater.StartProcess(Nothing, "LoadServers", Nothing)
                        Else
                            ' The binding options failed here. The AD server rows stored for this
                            ' domain go through Zap or ZapSQLTable with a DomainName filter, then
                            ' AddNodesForAD rebuilds the node from that same table. No
                            ' DomainCredentials entry is added on this path.
                            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase Then
                                Hyper_V_Suite_Common.mGlob.Zap("tblADServers", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "DomainName=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedDomain))
                            Else
                                Call Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), "DomainName=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedDomain))
                            End If
                            AddNodesForAD(CurrentTreeItem, SelectedDomain, "Computers", False)
                        End If
                    End If
                End If
                ' Every path that adds no children ends here: skipped loading, failed binding and
                ' empty results alike. The "NoHost" tag keeps a later expansion of this item from
                ' being processed.
                If CurrentTreeItem.Items.Count = 0 Then
                    Cstack = New StackPanel
                    Cstack.Orientation = Orientation.Horizontal
                    tb_Host = New TextBlock
                    Dim Host_Image As New System.Windows.Controls.Image
                    Host_Image.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                    Host_Image.Height = 15
                    Cstack.Children.Add(Host_Image)
                    tb_Host.Text = "No Host Found"
                    Cstack.Children.Add(tb_Host)
                    NoHostItem.Header = Cstack
                    NoHostItem.Tag = "NoHost"
                    NoHostItem.Margin = New Thickness(4)
                    CurrentTreeItem.Items.Add(NoHostItem)
                    CurrentTreeItem.IsExpanded = True
                End If
            End If

        Catch ex As Exception

        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    Private Sub cboChartStyle_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cboChartStyle.SelectionChanged

    End Sub

    ''' <summary>
    ''' Marks the process as not cancellable and shows a marquee, then runs the routine named by
    ''' e.ProcessName. In this class, StartProcess is only called with "LoadServers" and
    ''' "GetHostsinDomainForBrowserService".
    ''' </summary>
    Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As Global.Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True
        Try

            Select Case e.ProcessName
                Case "LoadServers"
                    LoadServers()
                    Exit Sub
                Case "LoadVMs"


                    Exit Sub
                Case "GetHostsinDomainForBrowserService"
                    ' Invoke is synchronous, so the status text is set on the UI thread before the
                    ' host lookup starts.
                    Me.Dispatcher.Invoke(Sub()
                                             objStatusUpdater.OnProcessStatusUpdate("Collecting host list for '" & SelectedDomain & "' Domain...")
                                         End Sub)


                    ' Passes the shared field values as they stand when this line runs:
                    ' SelectedDomain, CurrentTreeItem and the credential properties.
                    GetComputerinDomainBrowserService(SelectedDomain, CurrentTreeItem, Username, Password, IsLocalCredential)


                    Exit Sub
                Case "AddNodesForAD"


                    Exit Sub
                Case "FillVMNode"

            End Select
        Catch ex As Exception
            ' Logs under "WDomainSelection", so failures here do not appear under strFormName.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "WDomainSelection", "objStatusUpdater_ProcessStart")
        End Try

    End Sub

#Region " Public Function LoadServers "

    ''' <summary>
    ''' Gathers the domain's computers through GetComputerinDomainAD, then queues AddNodesForAD to
    ''' rebuild CurrentTreeItem from the stored AD server rows. The function has no Return
    ''' statement, so it returns Nothing. BeginInvoke only queues the work, so this returns before
    ''' the nodes exist.
    ''' </summary>
    Public Function LoadServers() As Dictionary(Of String, String)
        Try

            Me.Dispatcher.Invoke(Sub()
                                     objStatusUpdater.OnProcessStatusUpdate("Collecting host list for '" & SelectedDomain & "' Domain...")
                                 End Sub)
            GetComputerinDomainAD(CurrentTreeItem, SelectedDomain, "Computers", False)
            ' Dispatcher.BeginInvoke takes a Delegate, so the lambda is cast to System.Action to
            ' give it a concrete delegate type.
            Me.Dispatcher.BeginInvoke(DirectCast(Sub()
                                                     AddNodesForAD(CurrentTreeItem, SelectedDomain, "Computers", False)
                                                 End Sub, System.Action))
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "WDomainSelection", "LoadServers")
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Forwards the shared enumeration user, password and local-binding flag, the parent item, a
    ''' new WinForms TreeNode, PassStatus and the domain name to dlg02.GetADComputersInDomain.
    ''' Errors are logged, and the result is always Nothing.
    ''' </summary>
    Private Function GetComputerinDomainAD(ByRef ParentItem As TreeViewItem, ByRef _DomainName As String, Optional ByRef PassStatus As String = "computers", Optional ByRef blnDomainCollection As Boolean = False) As Object
        Try
            Dim hostnode As New System.Windows.Forms.TreeNode
            Dim DomainName As String = String.Empty
            DomainName = _DomainName
            Dim strRootName As String = String.Empty
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.SQLDatabase Then
                strRootName = "MainDB"
            End If
            dlg02.GetADComputersInDomain(Hyper_V_Suite_Common.ADConnectionManager.ServerEnumUserName, Hyper_V_Suite_Common.ADConnectionManager.ServerEnumPassword, Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding, ParentItem, hostnode, False, PassStatus, _DomainName, True)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "GetComputerinDomainAD")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces the children of ParentItem with one check-box node per row stored for the domain in
    ''' the AD server table. The table is the Access tblADServers or the prefixed SQL
    ''' MainDBtblADServers. The node ends up empty if the connection fails, the query finds nothing,
    ''' or an exception is logged. The result is always Nothing.
    ''' </summary>
    Private Function AddNodesForAD(ByRef ParentItem As TreeViewItem, ByRef _DomainName As String, Optional ByRef PassStatus As String = "computers", Optional ByRef blnDomainCollection As Boolean = False) As Object
        Dim cbxHostchk As New CheckBox
        Dim Credentials As Boolean = False
        Dim objConn As Object = Nothing
        Dim objRSListView As Object = Nothing
        Dim objHostnode As New TreeViewItem
        Dim ResultFound As Boolean = False
        Dim DomainName As String
        Dim vStack As StackPanel
        Dim objTreeviewnode As TreeViewItem
        Try
            DomainName = _DomainName
            ' Clearing before the query means a failed connection or an empty result leaves the
            ' node with no children. TreeViewItem_Expanded then adds "No Host Found".
            ParentItem.Items.Clear()

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase Then
                objConn = CreateObject("ADODB.Connection")
                objRSListView = CreateObject("ADODB.Recordset")
                ' Despite its name, Credentials holds the result of opening the connection. False
                ' skips the query entirely.
                Credentials = mGloblive.OpenConnection(objConn, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
            Else
                Credentials = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConn, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())
            End If

            If Credentials Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase Then
                    ' Single quotes in the domain are doubled for the SQL literal. For example,
                    ' O'Brien becomes 'O''Brien'.
                    ResultFound = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objRSListView, "Select distinct * from tblADServers where DomainName='" & Replace(DomainName, "'", "''") & "'", objConn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClientBatch)
                Else
                    ResultFound = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConn, objRSListView, "Select distinct * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(DomainName, "'", "''") & "'")
                End If
                If ResultFound Then
                    Do While Not objRSListView.EOF
                        vStack = New StackPanel
                        vStack.Orientation = Orientation.Horizontal
                        If Not ParentItem.Items.Contains(objRSListView("Host Name").value) Then
                            vStack = New StackPanel
                            vStack.Orientation = Orientation.Horizontal
                            cbxHostchk = New CheckBox
                            cbxHostchk.Height = 15
                            ' Checking or unchecking a host adds it to or removes it from
                            ' SelectedHostList. The Tag carries the domain name, which
                            ' GetHostCredentials uses to look up the credentials saved for the
                            ' domain in DomainCredentials.
                            AddHandler cbxHostchk.Checked, New RoutedEventHandler(AddressOf Host_Checked)
                            AddHandler cbxHostchk.Unchecked, New RoutedEventHandler(AddressOf Host_Unchecked)
                            cbxHostchk.Content = objRSListView("Host Name").value
                            cbxHostchk.Margin = New Thickness(5, 0, 0, 0)
                            cbxHostchk.Tag = DomainName
                            vStack.Children.Add(cbxHostchk)
                            objHostnode = New TreeViewItem
                            objTreeviewnode = New TreeViewItem
                            objHostnode.Header = vStack
                            ' The "HOST" tag makes TreeViewItem_Expanded ignore these nodes.
                            ' Because no child is added, they show no expander.
                            objHostnode.Tag = "HOST"
                            objHostnode.Margin = New Thickness(4)
                            ParentItem.Items.Add(objHostnode)
                        End If
                        vStack = Nothing
                        objRSListView.MoveNext()
                    Loop
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase Then
                    Call Hyper_V_Suite_Common.mGlob.CloseRecordset(objRSListView, True)
                Else
                    Call Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRSListView)
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase Then
                    Call Hyper_V_Suite_Common.mGlob.CloseConnection(objConn)
                Else
                    Call Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConn)
                End If
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "WDomainSelection", "AddNodesForAD")
        Finally
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase Then
                Call Hyper_V_Suite_Common.mGlob.CloseRecordset(objRSListView, True)
            Else
                Call Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRSListView)
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase Then
                Call Hyper_V_Suite_Common.mGlob.CloseConnection(objConn)
            Else
                Call Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConn)
            End If
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Makes sure the server table has rows for the domain: if HasData finds none,
    ''' GetComputersInDomain is asked to collect them. It then reads the rows and queues one
    ''' AddHostNode call per host on the Dispatcher. The result is set to True before any database
    ''' work, and a later exception is logged without changing it.
    ''' </summary>
    Private Function GetComputerinDomainBrowserService(ByRef strDomainName As String, ByRef ParentItem As TreeViewItem, ByVal strUserName As String, ByVal strPassword As String, ByVal blnIsLocal As Boolean) As Boolean
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim strQuery As String = String.Empty
        Dim objTreeItem As TreeViewItem = ParentItem
        Dim strDomain As String
        Try
            ' A local copy of the domain name is captured by the queued lambdas, so they show the
            ' value this call started with.
            strDomain = strDomainName
            Me.Dispatcher.BeginInvoke(DirectCast(Sub()
                                                     objStatusUpdater.OnProcessStatusUpdate("Loading host list for '" & strDomain & "' domain...")
                                                 End Sub, System.Action))
            Me.Dispatcher.BeginInvoke(DirectCast(Sub()
                                                     objStatusUpdater.MarqueeStyle = True
                                                 End Sub, System.Action))
            GetComputerinDomainBrowserService = True

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase Then
                strQuery = "Select * from [tblServers]"
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.SQLDatabase Then
                strQuery = "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
            End If

            Dim strCheckQuery As String = strQuery & " where DomainName='" & Replace(strDomain, "'", "''") & "'"
            ' IIf evaluates both branches, so CurrentPath and GetSQLDBName are both called
            ' whichever back end is active.
            Dim strDataSource As String = CStr(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()))
            If Not Hyper_V_Suite_Common.mGlob.HasData(strCheckQuery, strDataSource) Then
                ARKWECommon.Utilities.GetComputersInDomain(strDomain, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), strUserName, strPassword, blnIsLocal)
            End If

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase Then
                objConn = CreateObject("ADODB.Connection")
                objRS = CreateObject("ADODB.Recordset")
                mGloblive.OpenConnection(objConn, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
                ' The row query is built again with the same doubled-quote escaping as
                ' strCheckQuery. It reads the table that GetComputersInDomain may just have
                ' filled.
                Hyper_V_Suite_Common.mGlob.OpenRecordSet(objRS, "Select * from tblServers where DomainName='" & Replace(strDomain, "'", "''") & "'", objConn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClientBatch)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.SQLDatabase Then
                If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConn, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()) Then
                    Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConn, objRS, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & Replace(strDomain, "'", "''") & "'")
                End If
            End If

            ' If no recordset was opened, because the back end matched neither type or the SQL
            ' connection failed, objRS is Nothing. Reading EOF then throws and goes to the Catch
            ' below.
            Do While Not objRS.EOF
                Dim strHostName As String
                strHostName = CStr(objRS("Host Name").Value)
                ' strHostName is declared inside the loop, so each queued lambda captures its own
                ' host name, not the last row's.
                Me.Dispatcher.BeginInvoke(DirectCast(Sub()
                                                         AddHostNode(objTreeItem, strDomain, strHostName, strUserName, strPassword, blnIsLocal)
                                                     End Sub, System.Action))
                objRS.MoveNext()
            Loop

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase Then
                Call Hyper_V_Suite_Common.mGlob.CloseRecordset(objRS, True)
            Else
                Call Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRS)
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseType.AccessDatabase Then
                Call Hyper_V_Suite_Common.mGlob.CloseConnection(objConn)
            Else
                Call Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConn)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "GetHostsinDomainForBrowserService")
        End Try
    End Function

    ''' <summary>
    ''' Switches to the host-selection panel and loads domains for the current enumeration mode.
    ''' Browser-service mode fills domainList; AD mode fills the name-to-credential-flag dictionary.
    ''' The other collection stays empty, and FillDomainTreeViewNodes chooses which one to read by
    ''' the same mode. Errors are ignored.
    ''' </summary>
    Private Sub btnSelect_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        grdAddHost.Visibility = System.Windows.Visibility.Collapsed
        grdSelectHost.Visibility = System.Windows.Visibility.Visible
        Dim domainsCredentials As New Dictionary(Of String, Boolean)
        Dim domainList As New List(Of String)
        Try
            If Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumerationType.BrowserService Then
                mGlob.GetDomainsForBrowserService(domainList, "computers", False)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumerationType.ServerPendingNames Then
                mGlob.GetDomainsAD(domainsCredentials, "computers", False)
            End If
            FillDomainTreeViewNodes(domainList, domainsCredentials)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub closechart_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

    Private Sub lstDisplay_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

    Private Sub btnHide_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        grdConfigureHost.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    Private Sub ToolbarAcitivity()
        ' Branches on Hyper_V_Suite_Common.mGlob.ReportName, not on the name passed to the constructor. Memory,
        ' CurrentStatus and unlisted names leave both declared tabs in place.
        Select Case Hyper_V_Suite_Common.mGlob.ReportName
            Case "Summary"
                ' RemoveAt(1) assumes at least two declared tabs. Summary swaps the second tab for
                ' a "Management" tab at the end.
                ReportTabControl.Items.RemoveAt(1)
                AddReportTab("Management", False)
            Case "Memory"

            Case "Networking"
                ReportTabControl.Items.RemoveAt(1)
                AddReportTab("Advanced Features", False)
            Case "Processor"
                ReportTabControl.Items.RemoveAt(1)
                AddReportTab("NUMA Topology", False)
                ' Processor example: the declared first tab stays, then "NUMA Topology" and
                ' "Configuration" are appended, giving three tabs.
                AddReportTab("Configuration", False)
            Case "Replication"
                ReportTabControl.Items.RemoveAt(1)
            Case "CurrentStatus"

            Case "Snapshots"
                ReportTabControl.Items.RemoveAt(1)
                AddReportTab("Memory", False)
                AddReportTab("Processor", False)
                AddReportTab("Integration Services", False)
                AddReportTab("Management Actions", False)
                AddReportTab("Permissions", False)
                AddReportTab("Show All", False)
            Case "HardDisk"
                ' HardDisk keeps both declared tabs and inserts "Permissions" before the last one,
                ' giving first, Permissions, second.
                AddReportTab("Permissions", True)
            Case "IntegrationServices"
                ReportTabControl.Items.RemoveAt(1)
            Case "DVDDrive"
                ReportTabControl.Items.RemoveAt(1)
        End Select
    End Sub

    ''' <summary>
    ''' Builds a stretched TabItem whose content is a new JobPanel, then appends it or inserts it
    ''' just before the current last tab. Any error, including an invalid Name, is reported with
    ''' MsgBox rather than logged.
    ''' </summary>
    Private Sub AddReportTab(ByVal strTabName As String, Optional ByVal blnInsertBeforeLast As Boolean = False)
        Dim objTab As TabItem = Nothing
        Dim objPanel As JobPanel
        Dim objParent As Object
        Try
            objTab = New TabItem
            objPanel = New JobPanel
            Try
                ' Parent is read late-bound. If it is Nothing or has no Name member, the inner
                ' Catch leaves the panel's Tag unset and the tab is still built.
                objParent = Me.Parent
                objPanel.Tag = objParent.Name
            Catch ex As Exception
            End Try
            With objTab
                ' Spaces are removed so the header can serve as an element Name. For example,
                ' "Management Actions" becomes "ManagementActions". A header with other characters
                ' that WPF names reject would throw here.
                .Name = strTabName.Replace(" ", "")
                .Visibility = System.Windows.Visibility.Visible
                .Header = strTabName
                .Content = objPanel
                .VerticalAlignment = VerticalAlignment.Stretch
                .HorizontalAlignment = HorizontalAlignment.Stretch
                .VerticalContentAlignment = VerticalAlignment.Stretch
                .HorizontalContentAlignment = HorizontalAlignment.Stretch
            End With
            If blnInsertBeforeLast Then
                ' With two tabs, Count - 1 is 1, so the new tab lands between the existing two.
                ReportTabControl.Items.Insert(ReportTabControl.Items.Count - 1, objTab)
                Exit Sub
            End If
            ReportTabControl.Items.Add(objTab)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the children of the first item in tvwConfiguredHost: one expandable node per entry
    ''' in HostCredentails, or a single "Click here to Add Host..." link when the dictionary is
    ''' empty. The root lookup happens before the Try, so a tree without items throws to the caller.
    ''' </summary>
    Private Sub FillTreeviewNodes(ByVal HostCredentails As Dictionary(Of String, String))
        Dim mnode As TreeViewItem
        mnode = DirectCast(tvwConfiguredHost.Items(0), TreeViewItem)

        Dim Cstack As New StackPanel
        Dim Isadded As Boolean = False

        Try
            ' Add the host to treeview
            mnode.Items.Clear()
            If HostCredentails.Count > 0 Then
                ' The handler is attached on every call that finds hosts. It is never removed.
                tvwConfiguredHost.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf HostTreeViewItem_Expanded))
                For Each part As KeyValuePair(Of String, String) In HostCredentails
                    Cstack = New StackPanel
                    Cstack.Orientation = Orientation.Horizontal
                    Cstack.Height = 15
                    Cstack.Width = 150
                    Dim tb_Host As New TextBlock
                    Dim uriSource_Host As New Uri("/Images/computers.png", UriKind.Relative)
                    Dim Host_Image As New System.Windows.Controls.Image
                    Host_Image.Source = New BitmapImage(uriSource_Host)
                    Host_Image.Height = 15
                    Cstack.Children.Add(Host_Image)
                    tb_Host.Text = part.Key
                    ' Tag holds the dictionary value, the version text for hosts added here,
                    ' beside the host name shown.
                    tb_Host.Tag = part.Value
                    Cstack.Children.Add(tb_Host)
                    Dim Treeitem_Host As New TreeViewItem
                    Dim TreeitemChild_Host As New TreeViewItem
                    Treeitem_Host.Header = Cstack
                    Treeitem_Host.Visibility = System.Windows.Visibility.Visible
                    Treeitem_Host.Tag = "HOST"
                    ' The empty child gives each host node an expander arrow.
                    Treeitem_Host.Items.Add(TreeitemChild_Host)
                    Treeitem_Host.Margin = New Thickness(4)
                    mnode.Items.Add(Treeitem_Host)
                    Cstack = Nothing
                Next
                Exit Sub
            End If

            Cstack = New StackPanel
            Cstack.Orientation = Orientation.Horizontal
            Dim btn_Host As New Button
            ' If the "PlainButtonStyle" resource is not found, FindResource throws. The error is
            ' logged and the root is left cleared.
            btn_Host.Style = DirectCast(Me.FindResource("PlainButtonStyle"), Style)
            btn_Host.Background = Brushes.Transparent
            btn_Host.Cursor = Cursors.Hand
            btn_Host.BorderBrush = Brushes.Transparent
            Dim tb_Host1 As New TextBlock
            tb_Host1.Text = "Click here to Add Host..."
            tb_Host1.TextDecorations = TextDecorations.Underline
            tb_Host1.Foreground = Brushes.Blue
            btn_Host.Content = tb_Host1
            ' The link opens the configure panel, the same as btnHostSelection_Click.
            AddHandler btn_Host.Click, New RoutedEventHandler(AddressOf btnHostSelection_Click)
            Cstack.Children.Add(btn_Host)

            Dim Treeitem_Host1 As New TreeViewItem
            Treeitem_Host1.Header = Cstack
            Treeitem_Host1.Tag = "NoHost"
            Treeitem_Host1.Margin = New Thickness(4)
            mnode.Items.Add(Treeitem_Host1)
            mnode.IsExpanded = True
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, strFormName, "FillTreeviewNodes")
        End Try

    End Sub

    Private Sub btnHostSelection_Click(sender As Object, e As RoutedEventArgs)
        grdConfigureHost.Visibility = System.Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Adds every entry of SelectedHostList through AddHostIntoConnectionTable with store set to
    ''' True. The connection file is written after each successful host, then the tree is redrawn. A
    ''' failing entry is logged and the loop continues. The list is not cleared afterwards.
    ''' </summary>
    Private Sub btnAddHost_Click(sender As Object, e As RoutedEventArgs)
        Dim domainToAdd As String = ""

        Try
            If SelectedHostList.Count = 0 Then
                MessageBox.Show("Select atleast one host to add", Hyper_V_Suite_Common.mVariables.gstrMsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            For Each keyvalue As KeyValuePair(Of String, String()) In SelectedHostList
                ' The key is the check box Content, so a checked domain item from AD mode is added
                ' under the domain name as if it were a host.
                domainToAdd = keyvalue.Key
                Try
                    Dim credentailsArray As String() = keyvalue.Value
                    ' Each value must hold at least four entries: index 1 is the user, 2 the
                    ' password, and 3 a Boolean text that Boolean.Parse accepts, such as "True" or
                    ' "false". Anything else throws, and that host's error is logged before the
                    ' loop moves on to the remaining hosts.
                    AddHostIntoConnectionTable(domainToAdd, credentailsArray(1).ToString(), credentailsArray(2).ToString(), Boolean.Parse(credentailsArray(3).ToString()), True)
                    ' Runs only when AddHostIntoConnectionTable returned without throwing, so the
                    ' file is written once for each host that got that far.
                    mGlob.WriteExistingConnection(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
                Catch ex As Exception
                    Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, strFormName, "btnAddHost_Click")
                End Try
            Next
            FillTreeviewNodes(HostCredentails)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Despite the parameter names, HostNames holds the domain names used in browser-service mode,
    ''' and domainList maps each AD-mode domain to a credential flag. The first item in
    ''' tvwEnterprise is rebuilt from whichever collection matches the enumeration mode. An empty
    ''' collection leaves the existing children untouched.
    ''' </summary>
    Private Sub FillDomainTreeViewNodes(ByVal HostNames As List(Of String), ByVal domainList As Dictionary(Of String, Boolean))
        Dim Treeitem As TreeViewItem = Nothing
        Dim TreeitemChild As TreeViewItem = Nothing
        Dim mnode As TreeViewItem
        mnode = DirectCast(tvwEnterprise.Items(0), TreeViewItem)

        Dim Cstack As StackPanel

        Try
            If Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumerationType.BrowserService Then
                If HostNames.Count <> 0 Then
                    ' Removing before adding keeps one subscription. Delegates built from the same
                    ' method and target compare equal, so RemoveHandler finds the earlier one.
                    tvwEnterprise.RemoveHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf TreeViewItem_Expanded))
                    tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf TreeViewItem_Expanded))
                    mnode.Items.Clear()
                    For Each part As String In HostNames
                        Cstack = New StackPanel
                        Cstack.Orientation = Orientation.Horizontal
                        Cstack.Height = 15
                        Cstack.Width = 150
                        Dim tb_domain As New TextBlock
                        Dim uriSource_domain As New BitmapImage
                        uriSource_domain.UriSource = New Uri("/Images/domain.png", UriKind.Relative)

                        Dim domain_Image As New System.Windows.Controls.Image
                        domain_Image.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))


                        domain_Image.Height = 15

                        Cstack.Children.Add(domain_Image)
                        tb_domain.Text = part
                        Cstack.Children.Add(tb_domain)

                        Treeitem = New TreeViewItem
                        TreeitemChild = New TreeViewItem
                        Treeitem.Header = Cstack
                        Treeitem.Visibility = System.Windows.Visibility.Visible
                        ' The "Domain" tag and the empty child together make this node load its
                        ' hosts in TreeViewItem_Expanded on first expansion.
                        Treeitem.Tag = "Domain"
                        Treeitem.Items.Add(TreeitemChild)
                        Treeitem.Margin = New Thickness(4)
                        mnode.Items.Add(Treeitem)
                        Cstack = Nothing

                    Next
                    Exit Sub
                End If
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumerationType.ServerPendingNames Then
                If domainList.Count <> 0 Then
                    tvwEnterprise.RemoveHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf TreeViewItem_Expanded))
                    tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf TreeViewItem_Expanded))
                    mnode.Items.Clear()
                    Dim bCredential As Boolean
                    For Each Domain As KeyValuePair(Of String, Boolean) In domainList
                        bCredential = Domain.Value

                        Cstack = New StackPanel

                        ' A domain with its flag set appears as a "HOST"-tagged check box without
                        ' an expander. Checking it puts the domain name itself into
                        ' SelectedHostList, with credentials looked up by that name.
                        If bCredential Then
                            Dim cbxDomainchk As New CheckBox
                            AddHandler cbxDomainchk.Checked, New RoutedEventHandler(AddressOf Host_Checked)
                            AddHandler cbxDomainchk.Unchecked, New RoutedEventHandler(AddressOf Host_Unchecked)
                            cbxDomainchk.Height = 15
                            cbxDomainchk.Content = Domain.Key
                            cbxDomainchk.Margin = New Thickness(5, 0, 0, 0)
                            cbxDomainchk.Tag = Domain.Key
                            Cstack.Children.Add(cbxDomainchk)
                            Treeitem = New TreeViewItem
                            TreeitemChild = New TreeViewItem
                            Treeitem.Header = Cstack
                            Treeitem.Tag = "HOST"
                            Treeitem.Margin = New Thickness(4)
                            mnode.Items.Add(Treeitem)
                        Else
                            Cstack.Orientation = Orientation.Horizontal
                            Cstack.Height = 15
                            Cstack.Width = 150
                            Dim tb_domain As New TextBlock
                            Dim uriSource_domain As New BitmapImage
                            uriSource_domain.UriSource = New Uri("/Images/domain.png", UriKind.Relative)

                            Dim domain_Image As New System.Windows.Controls.Image
                            domain_Image.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))

                            domain_Image.Height = 15

                            Cstack.Children.Add(domain_Image)
                            tb_domain.Text = Domain.Key
                            Cstack.Children.Add(tb_domain)

                            Treeitem = New TreeViewItem
                            TreeitemChild = New TreeViewItem
                            Treeitem.Header = Cstack
                            Treeitem.Visibility = System.Windows.Visibility.Visible
                            Treeitem.Tag = "Domain"
                            Treeitem.Items.Add(TreeitemChild)
                            Treeitem.Margin = New Thickness(4)
                            mnode.Items.Add(Treeitem)

                        End If
                        Cstack = Nothing

                    Next
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "FillTreeViewNodes")
        End Try
    End Sub

    ''' <summary>
    ''' Adds the box's Content to SelectedHostList with the credentials found from its Tag. An entry
    ''' that already exists keeps its original value. The credentials are looked up before the Try,
    ''' so a failure there is not logged here.
    ''' </summary>
    Private Sub Host_Checked(sender As Object, e As RoutedEventArgs)
        Dim HostCheckBox As New CheckBox
        Dim hostname As String = String.Empty
        Dim hostCredentials As String()
        HostCheckBox = DirectCast(e.OriginalSource, System.Windows.Controls.CheckBox)
        hostname = HostCheckBox.Content
        hostCredentials = GetHostCredentials(HostCheckBox.Tag)
        Try
            If HostCheckBox.IsChecked AndAlso Not SelectedHostList.ContainsKey(hostname) Then
                SelectedHostList.Add(hostname, hostCredentials)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "Host_Checked")
        End Try
    End Sub
    ''' <summary>
    ''' Removes the entry keyed by the box's Content. A name that is not in the list is ignored.
    ''' </summary>
    Private Sub Host_Unchecked(sender As Object, e As RoutedEventArgs)
        Dim HostCheckBox As New CheckBox
        Dim hostname As String = String.Empty
        Dim hostCredentials As String()
        HostCheckBox = DirectCast(e.OriginalSource, System.Windows.Controls.CheckBox)
        hostname = HostCheckBox.Content
        hostCredentials = GetHostCredentials(HostCheckBox.Tag)
        If HostCheckBox.IsChecked = False AndAlso SelectedHostList.ContainsKey(hostname) Then
            SelectedHostList.Remove(hostname)
        End If
    End Sub
    ''' <summary>
    ''' Builds {domain, user, password, flag} from a check box Tag holding the domain name, using
    ''' DomainCredentials. Returns Nothing when no credentials are known for the domain.
    ''' </summary>
    Private Function GetHostCredentials(ByVal tag As Object) As String()
        Dim credentials As String() = TryCast(tag, String())
        ' A Tag that already holds a string array is returned unchanged.
        If credentials IsNot Nothing Then Return credentials
        Dim domainName As String = TryCast(tag, String)
        Dim domainCredentialArray As String() = Nothing
        If domainName IsNot Nothing AndAlso DomainCredentials.TryGetValue(domainName, domainCredentialArray) Then
            ' Example: DomainCredentials("CORP") = {"CORP\admin", "pw", "False"} gives {"CORP",
            ' "CORP\admin", "pw", "False"}, so btnAddHost_Click finds the user at index 1, the
            ' password at 2 and the flag at 3.
            Return New String() {domainName, domainCredentialArray(0), domainCredentialArray(1), domainCredentialArray(2)}
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Stores the profile when asked to, or updates an existing one; a non-empty password is needed
    ''' in both cases. It then reads the host's version and saves the connection. The connection
    ''' table goes to the database, and the host joins HostCredentails only when both the
    ''' settings-file check and SaveInConnectionTable return True. Errors are logged, not raised.
    ''' </summary>
    Private Sub AddHostIntoConnectionTable(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal isLocalBinding As Boolean, ByVal strresult As Boolean)
        Dim strVersion As String = ""
        Dim strConnectionStatus As String
        Try
            strConnectionStatus = "Connected"
            ' And evaluates both sides, but it only combines two Booleans, so nothing is called
            ' out of turn. With store True and a password, AddProfile always runs. Without store,
            ' it runs only for a profile that already exists.
            If strresult = True And Not String.IsNullOrEmpty(strPassword) Then
                ARKWECommon.ProfileManagment.AddProfile(strUserName, strPassword)
                Hyper_V_Suite_Common.ADConnectionManager.RemoveEntryFromTempTable(strHostName)
            ElseIf Not String.IsNullOrEmpty(strPassword) AndAlso ARKWECommon.ProfileManagment.IsProfileExists(strUserName) Then
                ARKWECommon.ProfileManagment.AddProfile(strUserName, strPassword)
                Hyper_V_Suite_Common.ADConnectionManager.RemoveEntryFromTempTable(strHostName)
            End If

            ' strVersion is filled ByRef here. It is then saved in the connection table and
            ' becomes the HostCredentails value.
            ARKWECommon.Utilities.GetHostMachineInfo(strHostName, strUserName, strPassword, strVersion)
            ' AndAlso short-circuits: SaveInConnectionTable runs only after the settings file
            ' exists or was created. The status is always "Connected", and the port is 0.
            If CheckandCreateConnectionSettings(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"), strHostName, 0, isLocalBinding, strUserName, strresult, strConnectionStatus) AndAlso _
                Hyper_V_Suite_Common.ADConnectionManager.SaveInConnectionTable(Nothing, strHostName, strVersion, 0, isLocalBinding, strUserName, strresult, strConnectionStatus, strPassword, True, True) Then
                mGlob.SaveConnectionIntoDB(Hyper_V_Suite_Common.ADConnectionManager.ConnectionTable)
                ' This check stops a duplicate key. For example, " hv01" passes the untrimmed
                ' check in btnCmdAdd_Click, arrives here trimmed as "hv01", and is skipped if that
                ' key is already present.
                If Not HostCredentails.ContainsKey(strHostName) Then
                    HostCredentails.Add(strHostName, strVersion)
                End If
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "AddHostIntoConnectionTable")
        End Try
    End Sub

    ''' <summary>
    ''' Only ConfigFilename affects the result. A missing file is created from an empty DataSet
    ''' named CONNECTIONPROFILE. The result is True when the file existed or was written, and False
    ''' when writing throws.
    ''' </summary>
    Private Function CheckandCreateConnectionSettings(ByVal ConfigFilename As String, ByVal hostname As String, ByVal Port As Integer, ByVal blnIsLocalCredential As Boolean, ByVal domainName As String, ByVal ByOptioncheck As Boolean, ByVal status As String) As Boolean
        Dim ds As New DataSet("CONNECTIONPROFILE")
        CheckandCreateConnectionSettings = False
        Try
            If Not File.Exists(ConfigFilename) Then
                ds.WriteXml(ConfigFilename)
                CheckandCreateConnectionSettings = True
            Else
                CheckandCreateConnectionSettings = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Reportswindow", "CheckandCreateConnectionSettings")
        Finally
            ds = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks run in order: the host text is non-empty, the untrimmed name is not already listed,
    ''' the credentials pass ValidateContextDetails, and IsHostingComputerSystem accepts the host.
    ''' Only then is the trimmed name added, the connection file written and the host tree redrawn.
    ''' </summary>
    Private Sub btnCmdAdd_Click(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrEmpty(txtHostName.Text) Then
            MsgBox("Enter a Host Name", MsgBoxStyle.Information, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
            Exit Sub
        End If

        If HostCredentails.ContainsKey(txtHostName.Text) Then
            MessageBox.Show("The Specified Host already exist in the list", Hyper_V_Suite_Common.mVariables.gstrMsgCap, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If Not ValidateContextDetails() Then Exit Sub

        If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(txtHostName.Text.Trim, cboUserName.Text.Trim.ToString, txtPassword.Password, "", CType(IIf(chkConnectas.IsChecked, True, False), Boolean)) Then
            ' chkConnectas.IsChecked is passed as the local-binding flag and
            ' chkStoreApplet.IsChecked as the store flag.
            AddHostIntoConnectionTable(txtHostName.Text.Trim, cboUserName.Text.Trim.ToString, txtPassword.Password, chkConnectas.IsChecked, chkStoreApplet.IsChecked)
            mGlob.WriteExistingConnection(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
            FillTreeviewNodes(HostCredentails)
        Else
            MessageBox.Show("The specified host does not exist. Specify a valid host name.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Information)
        End If

    End Sub
    ''' <summary>
    ''' Returns True at once when Connect-as is checked. Otherwise it requires a non-empty user name
    ''' that IsValidAccountName accepts and a password that is not blank after trimming. Each
    ''' failure shows a message and returns False, and an exception is logged and also yields False.
    ''' </summary>
    Public Function ValidateContextDetails() As Boolean
        ValidateContextDetails = False
        Try

            ' A null IsChecked compares to Nothing, not False, so it takes the Else branch and is
            ' treated like the checked state.
            If chkConnectas.IsChecked = False Then
                If String.IsNullOrEmpty(cboUserName.Text.Trim.ToString) Then
                    MessageBox.Show("Enter a valid user name in domain\username format.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If

                If Hyper_V_Suite_Common.mGlob.IsValidAccountName(cboUserName.Text.Trim.ToString) = True Then
                    ValidateContextDetails = True
                Else
                    ValidateContextDetails = False
                    MessageBox.Show("Enter a valid user name in domain\username format.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Function
                End If

                If chkConnectas.IsChecked = False Then
                    If String.IsNullOrEmpty(txtPassword.Password.Trim.ToString) Then
                        MessageBox.Show("Password field cannot be empty.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End If
                    ValidateContextDetails = True
                End If
            Else
                Return True
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Reportswindow", "ValidateContextDetails")
        End Try
    End Function

    ''' <summary>
    ''' Hides the configure panel. The entered host, user and password stay in their fields.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs)
        grdConfigureHost.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked. A checked box disables the user, password and store
    ''' fields, and an unchecked box enables them. A null state leaves Enable False, so the fields
    ''' are disabled.
    ''' </summary>
    Private Sub chkConnectas_Checked(sender As Object, e As RoutedEventArgs) Handles chkConnectas.Unchecked, chkConnectas.Checked
        Dim Enable As Boolean
        Try
            If chkConnectas.IsChecked = True Then
                Enable = False
            Else
                If chkConnectas.IsChecked = False Then
                    Enable = True
                End If
            End If
            cboUserName.IsEnabled = Enable
            txtPassword.IsEnabled = Enable
            chkStoreApplet.IsEnabled = Enable

        Catch ex As Exception

        End Try
    End Sub
#Region "Connect-As"

    ''' <summary>
    ''' The ByRef parameter has the same name as the combo box field, so inside this method
    ''' cboUserName means the argument. The list is refilled with the saved profiles plus the
    ''' current user name, which is then selected.
    ''' </summary>
    Public Sub LoadExistingProfiles(ByRef cboUserName As ComboBox)
        Dim ProfileList As New List(Of String)
        Dim iIndex As Integer = 0
        Try

            cboUserName.Items.Clear()

            ProfileList = ARKWECommon.ProfileManagment.GetProfiles()

            For Each Profile As String In ProfileList
                cboUserName.Items.Add(Profile)
            Next

            'add the current user name
            If cboUserName.Items.Count > 0 Then
                If Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    iIndex = cboUserName.Items.IndexOf(System.Environment.UserDomainName + "\" + System.Environment.UserName)
                Else
                    iIndex = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If
                ' Example: profiles {"CORP\a"} with an empty settings name and environment user
                ' CORP\b. The name is not found, so it is appended, giving {"CORP\a", "CORP\b"}.
                If iIndex = -1 Then
                    If Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                        cboUserName.Items.Add(System.Environment.UserDomainName + "\" + System.Environment.UserName)
                    Else
                        cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                    End If

                End If
            Else
                If Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    cboUserName.Items.Add(System.Environment.UserDomainName + "\" + System.Environment.UserName)
                Else
                    cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                End If
            End If

            If cboUserName.Items.Count > 0 Then
                Dim curnt As Integer = 0
                If Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    curnt = cboUserName.Items.IndexOf(System.Environment.UserDomainName + "\" + System.Environment.UserName)
                Else
                    curnt = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If
                ' The current user was added above if it was missing, so IndexOf finds it. In the
                ' example above it selects index 1.
                cboUserName.SelectedIndex = curnt
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, strFormName, "LoadExistingProfiles")
        End Try
    End Sub
#End Region
    Private Sub cboUserName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Tab 0 shows the manual add panel. Tab 1 shows the selection panel and reloads the domain
    ''' tree on every switch, using the same steps as btnSelect_Click. Errors at either level are
    ''' ignored.
    ''' </summary>
    Private Sub TabAddHost_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            If TabAddHost.SelectedIndex = 0 Then
                grdAddHost.Visibility = System.Windows.Visibility.Visible
                grdSelectHost.Visibility = System.Windows.Visibility.Collapsed
            ElseIf TabAddHost.SelectedIndex = 1 Then
                grdSelectHost.Visibility = System.Windows.Visibility.Visible
                grdAddHost.Visibility = System.Windows.Visibility.Collapsed
                Dim domainsCredentials As New Dictionary(Of String, Boolean)
                Dim domainList As New List(Of String)
                Try
                    If Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumerationType.BrowserService Then
                        mGlob.GetDomainsForBrowserService(domainList, "computers", False)
                    ElseIf Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumerationType.ServerPendingNames Then
                        mGlob.GetDomainsAD(domainsCredentials, "computers", False)
                    End If
                    FillDomainTreeViewNodes(domainList, domainsCredentials)

                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
