' Builds a page where the user picks hosts for a scan task, shown as a checkable tree under one
' root node. A new task gets its hosts from LoadHostFromDB. Editing a task reads that task's rows
' from the schedule table through GetHsotDomain, into a host-to-{domain, flag} map and a
' VM-to-host map. FillTreeviewNodes turns the host map into tree rows, one per host, whose
' checkbox state follows the flag, and then publishes the tree through ReportTreeView.
' NetBrowserHost is the host-to-domain list the constructor hands to dictConnectedDomain and
' dic_HostList. In edit mode it also receives every host of the task, so the tree must be filled
' only after GetHsotDomain has run.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Pelvera.Windows.Application.UI
Imports Hyper_V_Suite_Common

Partial Public Class pgDomainSelection
    Inherits Page


    Private DomainConnectionList As New List(Of String)

    Private WithEvents objStatusUpdater As New ProcessStatusUpdater(False)
    Dim dlg02 As New mGlob.GetDomainsData()
    Private _Username, _Password As String
    Private _IsLocalCredential As Boolean
    Private _Selectedomain As String
    Private VMList As New List(Of String)
    Private _Selectedhost, _SelectedVM As String
    Public Hostlist As New Dictionary(Of String, String)
    Public HostsDomain As New Dictionary(Of String, String)
    Public HostsCredentials As New Dictionary(Of String, String)
    Public AlreadyExpandedList As New List(Of TreeViewItem)
    Private _ProfileName As String
    ''' <summary>
    ''' Host name to domain name; a new task fills it through LoadHostFromDB, and in edit mode the
    ''' constructor copies each of the task's hosts into it.
    ''' </summary>
    Private NetBrowserHost As New Dictionary(Of String, String)
    Private NetBrowseDomain As New Dictionary(Of String, String())
    Private HostFromTreeView As New Dictionary(Of String, String())
    Private _FromNetBrowse As Boolean = False
    Public Property hostorVMSelected As New Dictionary(Of String, Boolean)
    Private Treeitem As TreeViewItem
    Private _IsHostChecked As Boolean
    ''' <summary>
    ''' Edit mode only: host name to {DomainName, IsHostResource} from the first schedule row read
    ''' for that host.
    ''' </summary>
    Private EditHostDomainList As New Dictionary(Of String, String())
    ''' <summary>
    ''' Edit mode only: VM name to host name, taken from the rows whose IsHostResource is "N".
    ''' </summary>
    Private EditHostList As New Dictionary(Of String, String)
    Private expandingPath As String
    Private isExpandingside As String
    Private OnDemandscanPath As String
    Private shiftKey As Boolean
    Private ControlKey As Boolean
    Dim IsformLoad As Boolean
    Dim IsSaveClick As Boolean
    Dim _errorString As String = ""
    Private blnGotGrouped As Boolean
    Private blnDomainLoaded As Boolean

    ' The elements the page's code reads (tvwConfiguredHost, the add-host, add-domain, domain refresh and connect fields) stand in pgDomainSelection.xaml.
    Friend WithEvents btnShowHost As Button
    Friend WithEvents txtLeadingG As TextBlock
    Friend WithEvents txtListReports As TextBlock
    Friend WithEvents txtTrailingG As TextBlock
    Friend WithEvents btnEdithost As Button
    Friend WithEvents txtEditLeadingG As TextBlock
    Friend WithEvents txtEdit As TextBlock
    Friend WithEvents txtEditTrailingG As TextBlock
    Friend WithEvents ParentNode As TreeViewItem
    Friend WithEvents grdConfigureHost As Grid
    Friend WithEvents TabConfiguredHost As TabControl
    Friend WithEvents tabAddHost As TabItem
    Friend WithEvents grdAddHost As Grid
    Friend WithEvents lblHost As Label
    Friend WithEvents chkConnectas As CheckBox
    Friend WithEvents lblUserName As Label
    Friend WithEvents lblPwd As Label
    Friend WithEvents chkStoreApplet As CheckBox
    Friend WithEvents btnClose As Button
    Friend WithEvents tabSelectHosts As TabItem
    Friend WithEvents grdSelectHost As Grid
    Friend WithEvents optNetBrowser As RadioButton
    Friend WithEvents ComputerBrowser As ToggleButton
    Friend WithEvents backPopUp As Popup
    Friend WithEvents lblNetBrowserDesc As Label
    Friend WithEvents optAD As RadioButton
    Friend WithEvents ADButton As ToggleButton
    Friend WithEvents ADPopUp As Popup
    Friend WithEvents lblADDesc As Label
    Friend WithEvents PopUpAddDomain As Popup
    Friend WithEvents grdAddDomain As Grid
    Friend WithEvents lblDomainName As Label
    Friend WithEvents txtAddDomainName As TextBox
    Friend WithEvents chkDomainConnectas As CheckBox
    Friend WithEvents lbldomainUserName As Label
    Friend WithEvents lbldomainPwd As Label
    Friend WithEvents chkdomainStoreApplet As CheckBox
    Friend WithEvents lblDomainError As Label
    Friend WithEvents panelLoadin As StackPanel
    Friend WithEvents progresstext As TextBlock
    Friend WithEvents progress As ProgressBar
    Friend WithEvents btnDomainOk As Button
    Friend WithEvents btnAddDomainC As Button
    Friend WithEvents tvwEnterprise As TreeView
    Friend WithEvents ParentHost As TreeViewItem
    Friend WithEvents Image1 As Image
    Friend WithEvents ConnectPopup As Popup
    Friend WithEvents txtUserName As TextBox
    Friend WithEvents txtConnectAsPassword As PasswordBox
    Friend WithEvents btnDomainCancel As Button
    Friend WithEvents ProgressConnectDomain As ProgressBar
    Friend WithEvents btndomainClose As Button

    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal Value As String)
            _Username = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal Value As String)
            _Password = Value
        End Set
    End Property

    ''' <summary>
    ''' The value is stored as a Boolean, so Get returns its text ("True" or "False"), and Set
    ''' accepts only text VB can convert to Boolean; any other text raises InvalidCastException.
    ''' </summary>
    Public Property IsLocalCredential() As String
        Get
            Return _IsLocalCredential
        End Get
        Set(ByVal Value As String)
            _IsLocalCredential = Value
        End Set
    End Property

    Public Property SelectedDomain() As String
        Get
            Return _Selectedomain
        End Get
        Set(ByVal Value As String)
            _Selectedomain = Value
        End Set
    End Property

    Public Property SelectedHost() As String
        Get
            Return _Selectedhost
        End Get
        Set(ByVal Value As String)
            _Selectedhost = Value
        End Set
    End Property

    Public Property SelectedVM() As String
        Get
            Return _SelectedVM
        End Get
        Set(ByVal Value As String)
            _SelectedVM = Value
        End Set
    End Property
    Public Property ScanProfileName() As String
        Get
            Return _ProfileName
        End Get
        Set(ByVal Value As String)
            _ProfileName = Value
        End Set
    End Property

    Public Property IsHostChecked() As Boolean
        Get
            Return _IsHostChecked
        End Get
        Set(ByVal Value As Boolean)
            _IsHostChecked = Value
        End Set
    End Property

    Private Sub pgDomainSelection_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
    End Sub

    ''' <summary>
    ''' Constructor 
    ''' </summary>
    ''' <param name="IsEdit">True if editing an existing profile</param>
    ''' <param name="TaskName">Name of the task if editing an existing profile</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal IsEdit As Boolean, Optional ByVal TaskName As String = "")
        InitializeComponent()
        ' Both names are set to NetBrowserHost before either branch loads or copies hosts into it.
        dictConnectedDomain = NetBrowserHost
        dic_HostList = NetBrowserHost
        ' IsEdit picks the source of the hosts: the general host store for a new task, or the
        ' named task's saved rows when editing.
        If ((IsEdit = False)) Then
            'Load the required elements to the treeview 
            NetBrowserHost.Clear()
            Call LoadHostFromDB(NetBrowserHost, "VM Reports", False)
            FillTreeviewNodes(NetBrowserHost)
        Else
            txtSelect.Items.Clear()
            EditHostDomainList = New Dictionary(Of String, String())()
            EditHostList = New Dictionary(Of String, String)()
            ' IIf evaluates both of its arguments, so both the Access file path lookup and the SQL
            ' database name lookup run, whichever back end is active; only the one matching
            ' BackEndDatabase is passed on.
            Me.GetHsotDomain(IIf(ADConnectionManager.BackEndDatabase = BackEndDatabase_Enum.eAccess, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVInfo.src", True), mGlob.GObj_DataHandler.SingleSQLDbName("Schedule")), TaskName, EditHostDomainList, EditHostList)
            ' Hosts whose IsHostResource is "Y" come up checked, and hosts saved only through
            ' their VMs ("N") come up unchecked.
            Me.FillTreeviewNodes(EditHostDomainList)
            ' The task's hosts are the page's host list, which an added host joins.
            For Each kvp As KeyValuePair(Of String, String()) In EditHostDomainList
                ' Value(0) is the domain. The indexer overwrites an existing key instead of
                ' throwing, so a host already in the list just gets its domain replaced.
                NetBrowserHost(kvp.Key) = kvp.Value(0)
            Next
        End If
    End Sub

#Region "Function to fill data in treeview"
    ''' <summary>
    ''' Function to Populate the treeview
    ''' </summary>
    ''' <param name="DomainHostList"></param>
    ''' <remarks></remarks>
    Private Sub FillTreeviewNodes(ByVal DomainHostList As Dictionary(Of String, String()))
        Dim Value1 As KeyValuePair(Of String, String())
        Dim ParentHost As TreeViewItem = Nothing
        Dim parentVM As TreeViewItem = Nothing
        ' The root must already exist as the first item of tvwConfiguredHost. Its children are
        ' cleared on every call, so a refill replaces the rows instead of adding to them.
        Dim ParentNode As TreeViewItem = CType(tvwConfiguredHost.Items(0), TreeViewItem)
        Dim ParentStack As StackPanel = New StackPanel()
        Dim Add As Boolean = False
        Try
            ParentNode.Items.Clear()

            If DomainHostList.Count > 0 Then
                ' A handler is added on every call that has hosts. Expanded is a routed event, so
                ' this single registration on the tree receives expansion from every host item,
                ' including the IsExpanded = True set below.
                tvwConfiguredHost.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                For Each Value1 In DomainHostList
                    ParentStack = New StackPanel()
                    ParentStack.Orientation = Orientation.Horizontal
                    ParentStack.Height = 15
                    ParentStack.Width = 150

                    Dim DownButtonremove As Button = New Button()

                    Dim pathcollapse As Path = New Path()
                    pathcollapse.Data = Geometry.Parse("F1M54.0573,47.8776L38.1771,31.9974 54.0547,16.1198C55.7604,14.4141 55.7604,11.6511 54.0573,9.94531 52.3516,8.23962 49.5859,8.23962 47.8802,9.94531L32.0026,25.8229 16.1224,9.94531C14.4167,8.23962 11.6511,8.23962 9.94794,9.94531 8.24219,11.6511 8.24219,14.4141 9.94794,16.1198L25.8255,32 9.94794,47.8776C8.24219,49.5834 8.24219,52.3477 9.94794,54.0534 11.6511,55.7572 14.4167,55.7585 16.1224,54.0534L32.0026,38.1745 47.8802,54.0534C49.5859,55.7585 52.3516,55.7572 54.0573,54.0534 55.7604,52.3477 55.763,49.5834 54.0573,47.8776z")
                    pathcollapse.Stretch = Stretch.Uniform
                    pathcollapse.Fill = System.Windows.Media.Brushes.Red
                    pathcollapse.Width = 10

                    DownButtonremove.Cursor = Cursors.Hand
                    DownButtonremove.Background = Brushes.Transparent
                    DownButtonremove.BorderBrush = Brushes.Transparent
                    ' The button starts collapsed, so a freshly built row shows only the image and
                    ' the checkbox.
                    DownButtonremove.Visibility = Visibility.Collapsed

                    Dim chkHost As CheckBox = New CheckBox()
                    AddHandler chkHost.Checked, AddressOf Host_Checked
                    AddHandler chkHost.Unchecked, AddressOf Host_Unchecked
                    chkHost.Height = 15
                    chkHost.Width = 110
                    chkHost.Content = Value1.Key

                    DownButtonremove.Content = pathcollapse
                    ' The host name (the dictionary key) rides on the button so the shared click
                    ' handler receives the row it belongs to.
                    DownButtonremove.Tag = Value1.Key
                    AddHandler DownButtonremove.Click, AddressOf btnDeleteHost_Click

                    chkHost.Margin = New Thickness(5, 0, 0, 0)
                    ' The checkbox shows the host name and carries the domain. Each entry's array
                    ' needs at least two items, domain then flag, or the index throws and the
                    ' Catch below ends the fill.
                    chkHost.Tag = Value1.Value(0)
                    Dim Hostimage As Image = New Image()
                    Hostimage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                    Hostimage.Height = 15
                    ParentStack.Children.Add(Hostimage)

                    ParentStack.Children.Add(chkHost)
                    ParentStack.Children.Add(DownButtonremove)
                    AddHandler ParentStack.MouseEnter, AddressOf MouseEnterTreeView
                    AddHandler ParentStack.MouseLeave, AddressOf MouseLeaveTreeView


                    ParentHost = New TreeViewItem()
                    parentVM = New TreeViewItem()
                    ParentHost.Header = ParentStack
                    ParentHost.Visibility = Visibility.Visible
                    ParentHost.Tag = "HOST"
                    ' An empty child item gives the host row an expander arrow before any VMs are
                    ' loaded under it.
                    ParentHost.Items.Add(parentVM)
                    ParentHost.Margin = New Thickness(4)
                    ' Each host is inserted at the top, so rows appear in reverse of the
                    ' dictionary's order. For example, hosts A, B, C enumerated in that order
                    ' display as C, B, A.
                    ParentNode.Items.Insert(0, ParentHost)
                    ' The check handlers are attached above, so setting True raises Checked and
                    ' runs Host_Checked during the fill. Setting False on a checkbox that is
                    ' already unchecked raises no event.
                    If (Value1.Value(1) = "Y") Then
                        chkHost.IsChecked = True
                    Else
                        chkHost.IsChecked = False
                    End If
                    ParentStack = Nothing
                    ' Expanding each host raises the Expanded event caught by the tree-level
                    ' handler registered above, so ParentNode_Expanded runs once per host as the
                    ' tree is built.
                    ParentHost.IsExpanded = True
                Next
            Else
                ' With no hosts, the root gets a single link-styled button that runs
                ' btnAddHost_click instead of any host rows.
                ParentStack = New StackPanel()
                ParentStack.Orientation = Orientation.Horizontal
                Dim btnAddHost As Button = New Button()
                btnAddHost.Style = Me.FindResource("PlainButtonStyle")
                btnAddHost.Background = Brushes.Transparent
                btnAddHost.Cursor = Cursors.Hand
                btnAddHost.BorderBrush = Brushes.Transparent
                Dim txtAddHost As New TextBlock()
                txtAddHost.Text = "Click here to Add Host..."

                txtAddHost.TextDecorations = TextDecorations.Underline
                txtAddHost.Foreground = Brushes.Blue
                btnAddHost.Content = txtAddHost

                AddHandler btnAddHost.Click, AddressOf btnAddHost_click
                ParentStack.Children.Add(btnAddHost)
                ParentHost = New TreeViewItem()
                ParentHost.Header = ParentStack
                ' "NoHost" sets this placeholder apart from real host items, which carry "HOST".
                ParentHost.Tag = "NoHost"
                ParentHost.Margin = New Thickness(4)
                ParentNode.Items.Add(ParentHost)
                ParentNode.IsExpanded = True
            End If

            ' The tree is published on every successful pass, whether it holds hosts or only the
            ' add-host link.
            ReportTreeView = tvwConfiguredHost
        Catch exp As Exception
            ' An exception ends the loop early. Rows inserted before the failure stay in the tree,
            ' and ReportTreeView is not updated on that pass.
            WriteToLog(Err.Number, exp.Message, MODULE_NAME, "FillTreeviewNodes")
        End Try
    End Sub
#End Region

#Region "Import selected hosts "
    ''' <summary>
    ''' This function is used to get all the hosts from the database at the start of scan.
    ''' </summary>
    ''' <param name="strDatabaseName">Name of the database from which to fetch the hosts.</param>
    ''' <param name="strTaskName">Name of the task for which the hosts are being fetched.</param>
    ''' <remarks></remarks>
    Public Sub GetHsotDomain(ByVal strDatabaseName As String, ByVal strTaskName As String, ByRef DomainHost As Dictionary(Of String, String()),
                             ByRef EditVMlst As Dictionary(Of String, String))
        Dim blnRetVal As Boolean
        Dim objConn As Object = Nothing
        Dim objRecSet As Object = Nothing
        Dim strWhere As String
        Dim Prefix As String = String.Empty
        Dim strTable As String
        On Error GoTo Err_Handler
        blnRetVal = False
        Dim IsDBOpenedEx As Boolean = False

        If (ADConnectionManager.BackEndDatabase = BackEndDatabase_Enum.eMSSqlServer) Then
            Prefix = "Info"
        End If
        ' For example, if GetSQLTablesName returns X, SQL Server reads
        ' [XInfotblScheduleTaskDetails] and Access reads [XtblScheduleTaskDetails].
        strTable = "[" & ADConnectionManager.GetSQLTablesName() & Prefix & "tblScheduleTaskDetails]"
        ' Quotes wraps the task name before it is joined into the SQL text, and only rows of that
        ' one task are read.
        strWhere = " WHERE [TaskName] = " & Quotes(strTaskName)
        'Open a connection and ActiveRecordSet
        If (ADConnectionManager.BackEndDatabase = BackEndDatabase_Enum.eAccess) Then
            objConn = CreateObject("ADODB.Connection")
            blnRetVal = OpenConnection(objConn, strDatabaseName)
        Else
            blnRetVal = OpenDBConnectionEx(objConn, strDatabaseName)
        End If
        ' If the connection fails, no rows are read and both dictionaries stay as the caller
        ' passed them, but the connection is still closed below.
        If blnRetVal Then
            If (ADConnectionManager.BackEndDatabase = BackEndDatabase_Enum.eAccess) Then
                objRecSet = CreateObject("ADODB.Recordset")

                IsDBOpenedEx = OpenRecordSet(objRecSet, "SELECT [DomainName], [Host Name] , [IsHostResource] , [VM Name] FROM " & strTable & strWhere, _
                                        objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                IsDBOpenedEx = OpenRecordsetEx(objConn, objRecSet, "SELECT DomainName, [Host Name] , [IsHostResource] , [VM Name]  FROM " & strTable & strWhere)
            End If

            If IsDBOpenedEx Then 'Open the RecordSet
                Do While Not objRecSet.EOF
                    'For each hostresource adds the corresponding vm's to that host(bind host and vm's)
                    If Not DomainHost.Keys.Contains(objRecSet("Host Name").Value) Then
                        ' Only the first row seen for a host sets its domain and IsHostResource
                        ' flag; later rows for the same host can only add VMs. For example, rows
                        ' (H1, D1, "N", VM1), (H1, D1, "N", VM2) and (H2, D1, "Y", "") give
                        ' DomainHost {H1: [D1, "N"], H2: [D1, "Y"]}.
                        DomainHost.Add(objRecSet("Host Name").Value, New String() {objRecSet("DomainName").Value, objRecSet("IsHostResource").Value})
                    End If
                    If objRecSet("IsHostResource").Value = "N" Then
                        ' Dictionary.Add throws on a VM name already present, which jumps to
                        ' Err_Handler. Rows read before it stay in both dictionaries. With the
                        ' rows above, EditVMlst becomes {VM1: H1, VM2: H1}.
                        EditVMlst.Add(objRecSet("VM Name").Value, objRecSet("Host Name").Value)
                    End If
                    objRecSet.MoveNext()
                Loop
            End If
            'Close the Connection and the RecordSet Object
            If (ADConnectionManager.BackEndDatabase = BackEndDatabase_Enum.eAccess) Then
                CloseRecordset(objRecSet, True)
            Else
                CloseRecordsetEx(objRecSet)
            End If
        End If
        If (ADConnectionManager.BackEndDatabase = BackEndDatabase_Enum.eAccess) Then
            CloseConnection(objConn)
        Else
            CloseDBConnectionEx(objConn)
        End If
' This label is reached both by falling through after the normal close above and by Resume from
' the handler, so the recordset and connection close calls here run on either path.
Err_Exit:
        If (ADConnectionManager.BackEndDatabase = BackEndDatabase_Enum.eAccess) Then
            CloseRecordset(objRecSet, True)
        Else
            CloseRecordsetEx(objRecSet)
        End If
        If (ADConnectionManager.BackEndDatabase = BackEndDatabase_Enum.eAccess) Then
            CloseConnection(objConn)
        Else
            CloseDBConnectionEx(objConn)
        End If
        Exit Sub

' Every error is logged here, then Resume clears it and runs the cleanup.
Err_Handler:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetHsotDomain")
        Resume Err_Exit

    End Sub
#End Region

End Class
