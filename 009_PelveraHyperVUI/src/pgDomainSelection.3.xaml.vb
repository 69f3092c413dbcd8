' Fills a lazily loaded tree of domains, hosts and virtual machines as the user expands nodes, and
' runs named background steps that add, edit or connect hosts. ParentNode_Expanded reads each
' node's Tag ("Domain" or "HOST") and either fills the node directly or sets shared fields such as
' ParentNode, SelectedDomain and SelectedHost before calling objStatusUpdater.StartProcess with a
' process name. objStatusUpdater_ProcessStart dispatches on that name and reads those same fields,
' so they must be set before StartProcess is called. Credentials found for a domain are cached
' once per domain in HostsCredentials as user, password and local flag joined by "|".
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_DomainScanner
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Pelvera.Windows.Application.UI

Partial Public Class pgDomainSelection
    Inherits System.Windows.Controls.Page


#Region "Public Variables"

#End Region


#Region "Private Variables"
    ''' <summary>
    ''' VM names for the host being expanded. The "LoadVMs" step sets it, and both
    ''' ParentNode_Expanded and the "FillVMNode" step read it, so it always holds the list for
    ''' whichever host was loaded last.
    ''' </summary>
    Private htmlvms As List(Of String)
    ''' <summary>
    ''' Host details read by the "AddHost" and "EdiHost" steps, which pass them to
    ''' IsHostingComputerSystem and AddHostIntoConnectionTable; they must be filled before either
    ''' step starts.
    ''' </summary>
    Private HostName As String
    Private HostUserName As String
    Private HostPassword As String
    ''' <summary>
    ''' Both flags go unchanged to AddHostIntoConnectionTable, and IsLocalCredentials also goes to
    ''' IsHostingComputerSystem.
    ''' </summary>
    Private IsLocalCredentials As Boolean
    Private IsUseHostCred As Boolean


#End Region


#Region "Public Properties"

#End Region

    ''' <summary>
    ''' Expanded is a bubbling routed event, so this handler can run for a nested node;
    ''' e.OriginalSource is the item that actually expanded, not the sender.
    ''' </summary>
    Private Sub ParentNode_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim chkBx As New CheckBox
        Dim stkPanel As New StackPanel

        Dim objTempTree As New TreeViewItem
        Try

            Mouse.OverrideCursor = Cursors.Wait
            ParentNode = e.OriginalSource
            ' A node is filled only on its first expansion. Later expansions leave here, and the
            ' Finally block still resets the cursor.
            If AlreadyExpandedList.Contains(ParentNode) Then
                Exit Sub
            End If
            ' Expanding the tree hides the search results, resets both toggle glyphs to ">", and
            ' closes any open popups so they do not stay over the tree.
            If tvwSearchResutls.Visibility = System.Windows.Visibility.Visible Then
                tvwSearchResutls.Visibility = System.Windows.Visibility.Collapsed
                imgCollapse.Text = ">"
                imgCollapse2.Text = ">"
            End If
            If popSearchConfirm.IsOpen Then
                popSearchConfirm.IsOpen = False
                popSearchConfirm.StaysOpen = False
            End If
            If PopupLoadLatest.IsOpen Then
                PopupLoadLatest.IsOpen = False
                PopupLoadLatest.StaysOpen = False
            End If
            ' The node is marked before loading starts. A node whose load fails or finds no
            ' binding therefore stays as it is and is not retried on later expansions.
            AlreadyExpandedList.Add(ParentNode)
            If ParentNode.Tag = "Domain" Then
                stkPanel = CType(ParentNode.Header, StackPanel)
                ' Existing children, such as a placeholder item, are removed before real children
                ' are added.
                ParentNode.Items.Clear()
                ' The domain comes from the Tag of the header's CheckBox, not from its visible
                ' text. If the header held several CheckBoxes, the last one would win.
                For Each obj As Object In stkPanel.Children
                    If obj.GetType().ToString = "System.Windows.Controls.CheckBox" Then
                        chkBx = DirectCast(obj, CheckBox)
                        SelectedDomain = chkBx.Tag
                    End If
                Next
                Dim IsBind As Boolean
                ' With no scan profile, the enumeration mode picks the source: Active Directory or
                ' the browser service. Any other mode adds no children.
                If IsNothing(ScanProfileName) Then
                    If Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumerationModeKind.ActiveDirectory Then 'AD Enumeration
                        Mouse.OverrideCursor = Cursors.Wait
                        ' If no binding is available the node stays empty. Because it is already
                        ' in AlreadyExpandedList, it is not reloaded on the next expansion.
                        IsBind = Hyper_V_Suite_Common.ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing)
                        If IsBind Then
                            Hyper_V_Suite_Common.ADConnectionManager.GetBindingCredentials(SelectedDomain, Username, Password, IsLocalCredential)
                            Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding = IsLocalCredential
                            If HostsCredentials.ContainsKey(SelectedDomain) = False Then
                                ' Only the first credentials seen for a domain are cached; later
                                ' bindings for the same domain do not overwrite the entry.
                                ' Example: user "u", password "p" and a local binding give
                                ' "u|p|True".
                                HostsCredentials.Add(SelectedDomain, Username & "|" & Password & "|" & IsLocalCredential.ToString)
                            End If
                            Mouse.OverrideCursor = Nothing
                            objStatusUpdater.StartProcess(Nothing, "GetHostsinDomainForBrowserService", Nothing)
                        Else
                            Mouse.OverrideCursor = Nothing
                            Exit Sub

                        End If
                    ElseIf Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = EnumerationModeKind.BrowserService Then 'Server Enumeration
                        IsBind = Hyper_V_Suite_Common.ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing)
                        If IsBind Then
                            ' The shared server-enumeration credentials are reset here and then
                            ' filled ByRef by GetBindingCredentials. AddNodesForServers reads them
                            ' during the "LoadServers" step.
                            Hyper_V_Suite_Common.ADConnectionManager.ServerEnumUserName = String.Empty
                            Hyper_V_Suite_Common.ADConnectionManager.ServerEnumPassword = String.Empty
                            Dim IsLocal As Boolean = False
                            Hyper_V_Suite_Common.ADConnectionManager.GetBindingCredentials(SelectedDomain, Hyper_V_Suite_Common.ADConnectionManager.ServerEnumUserName, Hyper_V_Suite_Common.ADConnectionManager.ServerEnumPassword, IsLocal)
                            Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding = IsLocal
                            If HostsCredentials.ContainsKey(SelectedDomain) = False Then
                                HostsCredentials.Add(SelectedDomain, Hyper_V_Suite_Common.ADConnectionManager.ServerEnumUserName & "|" & Hyper_V_Suite_Common.ADConnectionManager.ServerEnumPassword & "|" & IsLocal.ToString)
                            End If
                            objStatusUpdater.StartProcess(Nothing, "LoadServers", Nothing)
                        Else
                            ' Without a binding, the tblADServers table goes to mGlob.Zap (Access)
                            ' or ZapSQLTable (SQL), filtered on DomainName equal to the quoted
                            ' domain, and the node is then filled by AddNodesForAD.
                            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                                Hyper_V_Suite_Common.mGlob.Zap("tblADServers", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "DomainName=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedDomain))
                            Else

                                ' The SQL table name is the tables prefix plus
                                ' "MainDBtblADServers", wrapped in brackets. A prefix "abc" gives
                                ' "[abcMainDBtblADServers]".
                                Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers" & "]", ADConnectionManager.GetSQLDBName, "DomainName" & "=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedDomain))
                            End If
                            AddNodesForAD(ParentNode, SelectedDomain, "Computers")
                        End If
                    End If
                Else
                    ' If ScanProfile name is not empty 
                    Mouse.OverrideCursor = Cursors.Wait
                    ' With a scan profile selected, the hosts come from that profile's computer
                    ' list for the domain rather than from enumeration.
                    LoadHostForScanProfile(ParentNode, ScanProfileName, SelectedDomain)
                End If

            ElseIf ParentNode.Tag = "HOST" Then
                objTempTree = ParentNode

                stkPanel = CType(objTempTree.Header, StackPanel)
                ' The host CheckBox carries the domain it was listed under in its Tag; the second
                ' loop reads the host name from its Content and the checked state from IsChecked.
                For Each obj As Object In stkPanel.Children
                    If obj.GetType().ToString = "System.Windows.Controls.CheckBox" Then
                        chkBx = DirectCast(obj, CheckBox)
                        SelectedDomain = chkBx.Tag
                    End If
                Next

                stkPanel = CType(ParentNode.Header, StackPanel)
                ParentNode.Items.Clear()

                For Each obj As Object In stkPanel.Children
                    If obj.GetType().ToString = "System.Windows.Controls.CheckBox" Then
                        SelectedHost = obj.Content
                        IsHostChecked = obj.IsChecked
                    End If
                Next

                ' Hosts under the "Domain/Host" group or a scan profile entry have no real domain,
                ' so the host name is used as the domain instead. Example: Tag "Scan Profile A"
                ' with host "hv01" sets SelectedDomain to "hv01". The first test ignores case;
                ' Contains is case-sensitive.
                If String.Equals(SelectedDomain, "Domain/Host", StringComparison.InvariantCultureIgnoreCase) Then
                    SelectedDomain = SelectedHost
                End If

                If SelectedDomain.Contains("Scan Profile") Then
                    SelectedDomain = SelectedHost
                End If
                Dim IsBindHost As Boolean = False
                ' With a host binding, VMs load through the status updater into htmlvms
                ' (StartProcess returns when the load has ended) and go under the node. Otherwise
                ' the node gets an empty list, which FillVMTree shows as "No VM found".
                IsBindHost = Hyper_V_Suite_Common.ADConnectionManager.GetBindingOptionsForHost(SelectedHost, False, Nothing)
                If IsBindHost Then
                    objStatusUpdater.StartProcess(Nothing, "LoadVMs", Nothing)
                    FillVMTree(ParentNode, htmlvms, IsHostChecked)
                Else
                    htmlvms = New List(Of String)

                    Mouse.OverrideCursor = Cursors.Wait
                    FillVMTree(ParentNode, htmlvms, IsHostChecked)
                End If
            End If
        Catch ex As Exception
            ' Any exception is logged and swallowed, and the Finally block clears the wait cursor
            ' in every case.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "pgDomainSelection", "ParentNode_Expanded")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Handles every named step started through objStatusUpdater.StartProcess. It disables
    ''' cancelling and uses the marquee style, and it sends UI calls through Me.Dispatcher.Invoke.
    ''' </summary>
    Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True

        Try

            Select Case e.ProcessName
                Case "AddHost"

                    Me.Dispatcher.Invoke(New Action(AddressOf AddHostEnableStatusBar))
                    ' The host is saved only if the details validate and IsHostingComputerSystem
                    ' accepts it with the given credentials. The connection list is then rewritten
                    ' to Settings\ConnectionDetails.xml.
                    If ValidateContextDetails() Then
                        If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(HostName, HostUserName, HostPassword, "", IsLocalCredentials) Then
                            AddHostIntoConnectionTable(HostName, HostUserName, HostPassword, IsLocalCredentials, IsUseHostCred)

                            mGlob.WriteExistingConnection(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
                            Me.Dispatcher.Invoke(New Action(AddressOf AddHostDisableStatusBar))

                        Else
                            Me.Dispatcher.Invoke(New Action(AddressOf AddHostShowErrMsg))
                        End If

                    End If
                ' Follows the same flow as "AddHost". Only the status bar start and the error
                ' message differ; on success it also uses AddHostDisableStatusBar.
                Case "EdiHost"
                    Me.Dispatcher.Invoke(New Action(AddressOf EditHostEnableStatusBar))
                    If ValidateContextDetails() Then
                        If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(HostName, HostUserName, HostPassword, "", IsLocalCredentials) Then
                            AddHostIntoConnectionTable(HostName, HostUserName, HostPassword, IsLocalCredentials, IsUseHostCred)

                            mGlob.WriteExistingConnection(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
                            Me.Dispatcher.Invoke(New Action(AddressOf AddHostDisableStatusBar))
                        Else
                            Me.Dispatcher.Invoke(New Action(AddressOf EditHostShowErrMsg))
                        End If

                    End If
                ' Relies on ParentNode and SelectedDomain having been set by ParentNode_Expanded
                ' before StartProcess was called.
                Case "LoadServers"
                    LoadServers()

                Case "LoadVMs"
                    ' This only stores the list; ParentNode_Expanded fills the node once
                    ' StartProcess has returned.
                    htmlvms = LoadVMs(SelectedHost)

                ' Repeats the credential lookup and caching from the Active Directory branch of
                ' ParentNode_Expanded for SelectedDomain, but adds no tree nodes.
                Case "ConnectDomain"
                    Me.Dispatcher.Invoke(New Action(AddressOf ConnectDomainEnableStatusBar))

                    Dim IsBind As Boolean = False
                    IsBind = Hyper_V_Suite_Common.ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing)
                    If IsBind Then
                        Hyper_V_Suite_Common.ADConnectionManager.GetBindingCredentials(SelectedDomain, Username, Password, IsLocalCredential)
                        Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding = IsLocalCredential
                        If HostsCredentials.ContainsKey(SelectedDomain) = False Then
                            HostsCredentials.Add(SelectedDomain, Username & "|" & Password & "|" & IsLocalCredential.ToString)
                        End If
                    End If
                ' Passes the Username, Password and IsLocalCredential fields that
                ' ParentNode_Expanded filled just before starting this step.
                Case "GetHostsinDomainForBrowserService"
                    dlg02.GetHostsinDomainForBrowserService(SelectedDomain, ParentNode, Username, Password, IsLocalCredential)


                Case "AddNodesForAD"
                    AddNodesForAD(ParentNode, SelectedDomain, "Computers")
                Case "FillVMNode"
                    FillVMTree(ParentNode, htmlvms, False)

            End Select
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "objStatusUpdater_ProcessStart")
        End Try

    End Sub

    ''' <summary>
    ''' Adds one host node under ATRee for each computer in the scan profile's list for strDomain.
    ''' It also caches the domain's binding credentials the same way ParentNode_Expanded does.
    ''' </summary>
    Public Function LoadHostForScanProfile(ByRef ATRee As TreeViewItem, ByVal strScanProfileName As String, ByVal strDomain As String) As Object
        Dim IsLoaded As Boolean
        Dim chkHost As CheckBox
        Dim nLoop As Integer
        Dim tvi As TreeViewItem
        Dim objScanProfile As ScanProfile
        Dim HostList As Object = Nothing
        Dim HostDetails As Object = Nothing
        IsLoaded = False
        tvi = New TreeViewItem
        HostList = New List(Of String)
        objScanProfile = New ScanProfile
        Dim stkPanel As StackPanel
        Dim tviChild As TreeViewItem

        ' Nothing is added unless the ScanProfile initializes with the application path and the
        ' error log file.
        If objScanProfile.Initialize(Hyper_V_Suite_Common.mGlob.CurrentPath("", True), Hyper_V_Suite_Common.mGlob.CurrentPath("SELLETOHyperVErrorLog.Log", True), "2.0") Then
            ' HostList and HostDetails are filled ByRef. HostList is then indexed as an array, and
            ' with zero elements the loop body does not run.
            mGlob.GetComputerListForScanProfile(strScanProfileName, strDomain, HostList, HostDetails)
            If Hyper_V_Suite_Common.ADConnectionManager.GetBindingOptions(strDomain, False, Nothing) Then
                Hyper_V_Suite_Common.ADConnectionManager.GetBindingCredentials(strDomain, Username, Password, IsLocalCredential)
                Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding = IsLocalCredential
                If HostsCredentials.ContainsKey(strDomain) = False Then
                    HostsCredentials.Add(strDomain, Username & "|" & Password & "|" & IsLocalCredential.ToString)
                End If
            End If
            If Not IsNothing(HostList) Then
                For nLoop = 0 To UBound(HostList)
                    stkPanel = New StackPanel
                    stkPanel.Orientation = Orientation.Horizontal
                    chkHost = New CheckBox
                    AddHandler chkHost.Checked, AddressOf Host_Checked
                    AddHandler chkHost.Unchecked, AddressOf Host_Unchecked
                    chkHost.Height = 15
                    chkHost.Content = HostList(nLoop)
                    chkHost.Margin = New Thickness(5, 0, 0, 0)
                    ' The domain is stored in the CheckBox Tag. ParentNode_Expanded reads it back
                    ' as SelectedDomain when this host node expands.
                    chkHost.Tag = strDomain
                    stkPanel.Children.Add(chkHost)
                    tvi = New TreeViewItem
                    tviChild = New TreeViewItem
                    tvi.Header = stkPanel
                    ' Tag "HOST" sends expansion of this node to the VM branch of
                    ' ParentNode_Expanded.
                    tvi.Tag = "HOST"
                    tvi.Margin = New Thickness(4)
                    ATRee.Items.Add(tvi)
                    ' The empty child gives the node an expander arrow; ParentNode_Expanded clears
                    ' it when the host first expands.
                    tvi.Items.Add(tviChild)
                Next
            End If
        End If
        If Not IsNothing(HostList) Then
            HostList = Nothing
        End If
        Return IsLoaded
    End Function

    ''' <summary>
    ''' Fills ParentNode from server enumeration for SelectedDomain, then queues
    ''' LoadServersCompleted on the Dispatcher without waiting for it. Exceptions are logged rather
    ''' than thrown.
    ''' </summary>
    Public Function LoadServers() As Dictionary(Of String, String)
        Try
            AddNodesForServers(ParentNode, SelectedDomain, "Computers", False)
            Me.Dispatcher.BeginInvoke(New Action(AddressOf LoadServersCompleted))
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
        End Try
    End Function

    ''' <summary>
    ''' Hands the shared server-enumeration credentials and IsLocalBinding to
    ''' dlg02.GetADComputersInDomain, together with the WPF node and a new Windows Forms TreeNode.
    ''' Any exception is discarded without logging.
    ''' </summary>
    Private Function AddNodesForServers(ByRef ATRee As TreeViewItem, ByRef strDomain As String, Optional ByRef strObjectClass As String = "computers", Optional ByRef IsRefresh As Boolean = False) As Object
        Dim objNode As System.Windows.Forms.TreeNode
        Dim strDomainName As String
        Dim strDBPrefix As String
        Try
            objNode = New System.Windows.Forms.TreeNode
            strDomainName = String.Empty
            strDomainName = strDomain
            strDBPrefix = String.Empty
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQL Then
                strDBPrefix = "MainDB"
            End If
            dlg02.GetADComputersInDomain(Hyper_V_Suite_Common.ADConnectionManager.ServerEnumUserName, Hyper_V_Suite_Common.ADConnectionManager.ServerEnumPassword, Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding, ATRee, objNode, False, strObjectClass, strDomain, True)
        Catch ex As Exception
        End Try
    End Function

End Class
