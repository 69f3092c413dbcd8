' Shows a VM settings report next to a tree of domains, hosts and VMs, and runs the background
' jobs that fill that tree or add and edit host connections. FillTreeviewNodes builds the top
' level under the first tree item from either a domain list or a host dictionary. FillHosts and
' GetHostsinDomainForBrowserService add children under a chosen node. NodeClicked copies the
' selection into GObj_DataHandler, makes sure the backend tables exist, runs one report generator
' and loads the grid. objStatusUpdater_ProcessStart picks a job by name and sends UI changes
' through the Dispatcher. ParentNodeHostBrowsing and the host fields must be set before the jobs
' that read them run.
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Hyper_V_Suite_Common
Imports Microsoft.Win32

Partial Public Class VMSettingsReport
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' UList is filled by RefreshDomain in BrowserAPI mode and then passed to FillTreeviewNodes.
    ''' RList keeps the VM names that LoadVMs returns during the "LoadVMs" job.
    ''' </summary>
    Dim UList As New List(Of String), RList As List(Of String)
    ''' <summary>
    ''' Returned unchanged by LoadServers after the AD computer lookup.
    ''' </summary>
    Private mConnectionDetails As Dictionary(Of String, String)
    ''' <summary>
    ''' A new table is created on every NodeClicked and handed to the host or VM report generator.
    ''' </summary>
    Private ReportViewerTbl As DataTable
    ''' <summary>
    ''' Set by the "ConnectDomain" job: True when binding options exist for SelectedDomain, False
    ''' otherwise.
    ''' </summary>
    Dim IsSuccess As Boolean

    ''' <summary>
    ''' The tree node that host lists are added under. LoadServers and the browser-service job read
    ''' it, and FillHosts expands it when there are no VMs, so it must be assigned before those run.
    ''' </summary>
    Private ParentNodeHostBrowsing As TreeViewItem
    ''' <summary>
    ''' strName, strAdder, strPassword and blnLocalUse are the host details used by the AddHost and
    ''' EdiHost jobs, in calls to IsHostingComputerSystem and QueryForHostDetails.
    ''' </summary>
    Dim strName As String
    Dim strAdder As String
    Dim strPassword As String
    Dim blnLocalUse As Boolean

    Dim BoolExpandHostBrowsingNode As Boolean

    ''' <summary>
    ''' Rebuilds the children of the root node. BrowserAPI mode reads lstDomain, AD mode reads
    ''' lstHost, and any other mode changes nothing. Each new node gets one empty child item so WPF
    ''' draws an expander before its real children are loaded.
    ''' </summary>
    Private Sub FillTreeviewNodes(ByVal lstDomain As List(Of String), ByVal lstHost As Dictionary(Of String, Boolean))
        Try
            Dim ParentNode As New TreeViewItem, ChildNode As New TreeViewItem
            ' The root is the first item of tvDomains, ParentHost.
            ParentNode = tvDomains.Items.Item(0)
            ' Nothing changes this in the BrowserAPI branch, so every node there gets the domain
            ' icon and the "Domain" tag.
            Dim ShowSubNode As Boolean = False
            If ADConnectionManager.EnumerationMode = ADConnectionManager.enuEnumerationMode.BrowserAPI Then
                If lstDomain.Count <> 0 Then
                    Dim itm As New TreeViewItem
                    ' ExpandedEvent is a routed event that bubbles, so one handler on tvDomains
                    ' catches the expansion of any item below it.
                    tvDomains.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                    Dim datagriditem As New TreeViewItem
                    datagriditem = Nothing
                    ' The clear happens only after the list is known to be non-empty, so an empty
                    ' enumeration leaves the existing nodes in place.
                    ParentNode.Items.Clear()

                    For Each val As String In lstDomain
                        Dim valStackPanel As New StackPanel
                        valStackPanel.Orientation = System.Windows.Controls.Orientation.Horizontal
                        valStackPanel.Height = 15
                        valStackPanel.Width = 150
                        Dim textBlock As New TextBlock
                        Dim myBitmapImage As New BitmapImage()
                        myBitmapImage.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                        Dim imageLogo As New System.Windows.Controls.Image
                        If ShowSubNode = True Then
                            imageLogo.Source = New BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                        Else
                            imageLogo.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                        End If
                        imageLogo.Height = 15
                        valStackPanel.Children.Add(imageLogo)
                        textBlock.Text = val
                        valStackPanel.Children.Add(textBlock)
                        itm = New TreeViewItem
                        ' This empty item is the placeholder child that makes the node show an
                        ' expander.
                        datagriditem = New TreeViewItem
                        itm.Header = valStackPanel
                        itm.Visibility = System.Windows.Visibility.Visible
                        If ShowSubNode = True Then
                            ' Other code tells host nodes from domain nodes by this tag.
                            itm.Tag = "HOST"
                        Else
                            itm.Tag = "Domain"
                        End If
                        itm.Items.Add(datagriditem)
                        itm.Margin = New Thickness(4)
                        ParentNode.Items.Add(itm)
                        valStackPanel = Nothing
                    Next
                End If
            ElseIf ADConnectionManager.EnumerationMode = ADConnectionManager.enuEnumerationMode.AD Then
                If lstHost.Count <> 0 Then
                    Dim itm As New TreeViewItem
                    tvDomains.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))
                    Dim datagriditem As New TreeViewItem
                    datagriditem = Nothing
                    ParentNode.Items.Clear()
                    For Each val As KeyValuePair(Of String, Boolean) In lstHost
                        ' A True value marks a host. For example, ("hostA", True) gets the
                        ' computers icon and Tag "HOST", while ("corp", False) gets the domain
                        ' icon and Tag "Domain".
                        ShowSubNode = val.Value
                        Dim valStackPanel As New StackPanel
                        valStackPanel.Orientation = System.Windows.Controls.Orientation.Horizontal
                        valStackPanel.Height = 15
                        valStackPanel.Width = 150
                        Dim textBlock As New TextBlock
                        Dim myBitmapImage As New BitmapImage()
                        myBitmapImage.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                        Dim imageLogo As New System.Windows.Controls.Image
                        If ShowSubNode = True Then
                            imageLogo.Source = New BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                        Else
                            imageLogo.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                        End If
                        imageLogo.Height = 15
                        valStackPanel.Children.Add(imageLogo)
                        textBlock.Text = val.Key
                        valStackPanel.Children.Add(textBlock)
                        itm = New TreeViewItem
                        datagriditem = New TreeViewItem
                        itm.Header = valStackPanel
                        itm.Visibility = System.Windows.Visibility.Visible
                        If ShowSubNode = True Then
                            itm.Tag = "HOST"
                        Else
                            itm.Tag = "Domain"
                        End If
                        itm.Items.Add(datagriditem)
                        itm.Margin = New Thickness(4)
                        ParentNode.Items.Add(itm)
                        valStackPanel = Nothing
                    Next
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the tree can be left partly filled.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, Me.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one "VM"-tagged child per name in pVmList. An empty list adds a single "No VM found"
    ''' item tagged "NoVM" instead. pTreeviewItem is not cleared first, so repeated calls append
    ''' more items.
    ''' </summary>
    Private Sub FillHosts(ByVal pTreeviewItem As TreeViewItem, ByVal pVmList As List(Of String))
        Dim HostentryItem As New TreeViewItem
        Dim HostentryTextBlock As New TextBlock
        Dim HostentryStack As New StackPanel
        Try
            ' A Nothing list throws at Count; the Catch below logs it.
            If pVmList.Count > 0 Then
                For Each vm As String In pVmList
                    HostentryStack = New StackPanel
                    HostentryStack.Orientation = System.Windows.Controls.Orientation.Horizontal
                    HostentryTextBlock = New TextBlock
                    Dim imageHostLogo As New System.Windows.Controls.Image
                    imageHostLogo.Source = New BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                    imageHostLogo.Height = 15
                    HostentryStack.Children.Add(imageHostLogo)
                    HostentryTextBlock.Text = vm
                    HostentryStack.Children.Add(HostentryTextBlock)
                    HostentryItem = New TreeViewItem
                    HostentryItem.Header = HostentryStack
                    HostentryItem.Tag = "VM"
                    HostentryItem.Margin = New Thickness(4)
                    pTreeviewItem.Items.Add(HostentryItem)
                Next
            Else
                HostentryStack = New StackPanel
                HostentryStack.Orientation = System.Windows.Controls.Orientation.Horizontal
                HostentryTextBlock = New TextBlock
                Dim imageHostLogo As New System.Windows.Controls.Image
                imageHostLogo.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                imageHostLogo.Height = 15
                HostentryStack.Children.Add(imageHostLogo)
                HostentryTextBlock.Text = "No VM found"
                HostentryStack.Children.Add(HostentryTextBlock)

                HostentryItem = New TreeViewItem
                HostentryItem.Header = HostentryStack
                HostentryItem.Tag = "NoVM"
                HostentryItem.Margin = New Thickness(4)
                pTreeviewItem.Items.Add(HostentryItem)
                ' This expands ParentNodeHostBrowsing, not pTreeviewItem, so the field must
                ' already point at a node or the call throws and is logged.
                ParentNodeHostBrowsing.IsExpanded = True
            End If

        Catch ex As Exception
            ' Setting these locals to Nothing only drops references; items already added stay in
            ' the tree.
            HostentryItem = Nothing
            HostentryTextBlock = Nothing
            HostentryStack = Nothing
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, Me.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    Private Sub tvDomains_SelectedItemChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Object))

    End Sub

    ''' <summary>
    ''' Regenerates the report for the selected resource and loads it into DGHyperVMain. ABForced
    ''' goes to the generator, which fills ReportGenerated and ReportStatus by reference for the
    ''' caller. A wait cursor is shown for the whole run.
    ''' </summary>
    Public Sub NodeClicked(ByVal ABForced As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String)
        Try
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
            ' Domain and host are copied only when a domain is selected; otherwise the values
            ' already in GObj_DataHandler stay in use.
            If Not String.IsNullOrEmpty(SelectedDomain) Then
                GObj_DataHandler.GstrCustomDomainName = SelectedDomain
                GObj_DataHandler.GStr_Host = SelectedHost
            End If
            ' Makes sure the report tables exist in whichever backend is configured before any
            ' query runs.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                GObj_DataHandler.CheckDb(".")
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.SQLServer Then
                GObj_DataHandler.CheckSQLDBTables(".")
            End If
            GObj_DataHandler.GStr_Tab = ResourceCategoryName
            GObj_DataHandler.GStr_Resource = ResourceCategoryName
            ' ItemsSource is cleared first because WPF throws InvalidOperationException if
            ' Items.Clear is called while ItemsSource is set.
            Me.DGHyperVMain.ItemsSource = Nothing
            Me.DGHyperVMain.Items.Clear()
            Me.GVHyperVMain.Columns.Clear()
            ReportViewerTbl = New DataTable
            ' The flags are checked in the order host, domain, VM, and only the first one that is
            ' True runs a generator. If none is set, no report is generated, but the grid is still
            ' filled from the current query.
            If mVariables.IS_RESOURCE_HOST = True Then
                GenerateReportForHost(ABForced, True, ReportGenerated, ReportStatus, "", ReportViewerTbl)
            ElseIf mVariables.IS_RESOURCE_DOMAIN = True Then
                ShowReport(ABForced, True, ReportGenerated, ReportStatus)
            ElseIf mVariables.IS_RESOURCE_VM = True Then
                GenerateReportForVM(ABForced, True, ReportGenerated, ReportStatus, "", ReportViewerTbl)

            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                ' Logs the query with the report database name, then fills the grid from the
                ' Access file. The Else branch uses the SQL Server fill instead.
                Hyper_V_Suite_Common.mGlob.WriteToLog(0, "Query -" & ReportViewerSQLQuery, ReportDBName, "NodeClicked")
                FillDGridEx(Me.DGHyperVMain, Me.GVHyperVMain, GObj_DataHandler.GFrm.ReportViewerSQLQuery, GObj_DataHandler.GFrm.ReportDBName, "", False, True, False)
            Else
                Hyper_V_Suite_Common.mGlob.WriteToLog(0, "Query -" & ReportViewerSQLQuery, ReportDBName, "NodeClicked")
                FillDGridSQLEX(Me.DGHyperVMain, Me.GVHyperVMain, GObj_DataHandler.GFrm.ReportViewerSQLQuery, GObj_DataHandler.GFrm.ReportDBName, "", False, True, False)
            End If
            ReportName = "VM Settings"

            ' Export, print and CSV are enabled when the grid has rows; an empty grid disables
            ' export and print.
            If DGHyperVMain.Items.Count > 0 Then
                BtnExport.IsEnabled = True
                BtnPrintList.IsEnabled = True
                btnCsv.IsEnabled = True
            Else
                BtnPrintList.IsEnabled = False
                BtnExport.IsEnabled = False
            End If
        Catch ex As Exception
            ' The Finally block resets the cursor, so the wait cursor does not stay after an
            ' error.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "NodeClicked")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Re-enumerates domains or hosts for the current mode and rebuilds the tree. Only one of UList
    ''' and lstDomainsNew is filled, which matches the branch FillTreeviewNodes reads. Clearing
    ''' AlreadyExpandedList afterwards lets nodes load their children again when next expanded.
    ''' </summary>
    Public Sub RefreshDomain()
        UList.Clear()
        Dim lstDomainsNew As New Dictionary(Of String, Boolean)
        If ADConnectionManager.EnumerationMode = ADConnectionManager.enuEnumerationMode.BrowserAPI Then
            dlg02.GetDomainsForBrowserService(UList, "computers", False)
        ElseIf ADConnectionManager.EnumerationMode = ADConnectionManager.enuEnumerationMode.AD Then
            dlg02.GetDomainsAD(lstDomainsNew, "computers", False)
        End If
        FillTreeviewNodes(UList, lstDomainsNew)
        AlreadyExpandedList.Clear()
    End Sub

    ''' <summary>
    ''' Forces a rebuild (ABForced True) and updates ReportDate only when the generator returned a
    ''' non-empty date.
    ''' </summary>
    Public Sub RefreshData()
        Dim TempReportDate As String = String.Empty
        Dim ReportStatus As String = True
        NodeClicked(True, TempReportDate, ReportStatus)
        If Not String.IsNullOrEmpty(TempReportDate) Then
            ReportDate = TempReportDate
        End If
    End Sub

    ''' <summary>
    ''' Runs the job named in e.ProcessName. Dispatcher.Invoke waits until the start UI has been
    ''' applied before the long work begins, while BeginInvoke only queues a UI call without
    ''' waiting. The job cannot be cancelled and shows a marquee progress bar.
    ''' </summary>
    Private Sub objStatusUpdater_ProcessStart(ByVal sender As System.Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True
        Try
            Select Case e.ProcessName
                ' Validates the entered details and checks that the machine is a hosting system.
                ' It then queries the host and writes the connection list to ConnectionDetails.xml
                ' under the Settings path before calling StopAddHost. When the machine is not a
                ' hosting system, NotHyperVHost is shown instead.
                Case "AddHost"
                    DirectCast(Me, ContentControl).Dispatcher.Invoke(New Action(AddressOf StartAddHost))
                    If ValidateContextDetails() = True Then
                        If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(strName, strAdder, strPassword, "", blnLocalUse) Then
                            If QueryForHostDetails(strName, strAdder, strPassword, blnLocalUse, True) Then
                                mGlob.WriteExistingConnection(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
                                DirectCast(Me, ContentControl).Dispatcher.Invoke(New Action(AddressOf StopAddHost))
                            End If
                        Else
                            DirectCast(Me, ContentControl).Dispatcher.Invoke(New Action(AddressOf NotHyperVHost))

                        End If
                    End If
                ' Same sequence as AddHost, but success calls HideProgress and a failed
                ' hosting-system check calls StopEdiHost.
                Case "EdiHost"
                    DirectCast(Me, ContentControl).Dispatcher.Invoke(New Action(AddressOf StartEdiHost))
                    If Me.ValidateContextDetails() = True Then
                        If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(strName, strAdder, strPassword, "", blnLocalUse) Then
                            If QueryForHostDetails(strName, strAdder, strPassword, blnLocalUse, True) Then
                                mGlob.WriteExistingConnection(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
                                DirectCast(Me, ContentControl).Dispatcher.Invoke(New Action(AddressOf HideProgress))
                            End If
                        Else
                            DirectCast(Me, ContentControl).Dispatcher.Invoke(New Action(AddressOf StopEdiHost))

                        End If
                    End If
                Case "LoadServers"
                    Me.LoadServers()
                Case "LoadVMs"
                    ' The returned names are kept in RList for use after the job ends.
                    RList = Me.LoadVMs(SelectedHost)
                Case "ConnectDomain"
                    DirectCast(Me, ContentControl).Dispatcher.Invoke(New Action(AddressOf StartDomainConnect))
                    ' On success, the domain's stored credentials are copied into Username,
                    ' Password and IsLocalCredential, and the local-binding flag is set on
                    ' ADConnectionManager.
                    If Hyper_V_Suite_Common.ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                        Hyper_V_Suite_Common.ADConnectionManager.GetBindingCredentials(SelectedDomain, Username, Password, IsLocalCredential)
                        Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding = IsLocalCredential
                        IsSuccess = True
                    Else
                        IsSuccess = False
                    End If
                Case "GetHostsinDomainForBrowserService"
                    DirectCast(Me, ContentControl).Dispatcher.Invoke(New Action(AddressOf HostbrowsingStartBind))
                    ' Uses the credentials held in ARKWECommon.Utilities and passes False for
                    ' local use.
                    Me.GetHostsInDomainForBrowserService(SelectedDomain, ParentNodeHostBrowsing, ARKWECommon.Utilities.strUserName, ARKWECommon.Utilities.strPassword, False)

            End Select
        Catch ex As Exception
            ' Any failure in a job is logged with Err.Description, and the handler returns
            ' normally.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, Me.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the bind UI synchronously, fills ParentNodeHostBrowsing from AD computers of
    ''' SelectedDomain, then queues the stop UI. Returns mConnectionDetails, or Nothing if an
    ''' exception was logged.
    ''' </summary>
    Public Function LoadServers() As Dictionary(Of String, String)
        Try
            DirectCast(Me, ContentControl).Dispatcher.Invoke(New Action(AddressOf StartDomainBind))
            GetComputerinDomainAD(ParentNodeHostBrowsing, SelectedDomain, "Computers", False)
            DirectCast(Me, ContentControl).Dispatcher.BeginInvoke(New Action(AddressOf StopDomainBind))
            Return mConnectionDetails
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Binding options and credentials are looked up for SelectedHost, while the VM list is fetched
    ''' for strHost. If no binding options exist, the empty list is returned.
    ''' </summary>
    Public Function LoadVMs(ByVal strHost As String) As List(Of String)
        DirectCast(Me, ContentControl).Dispatcher.Invoke(New Action(AddressOf HostbrowsingStartBind))
        Dim Vms As List(Of String)
        Dim strUser As String = String.Empty
        Dim strPass As String = String.Empty
        Vms = New List(Of String)
        If ADConnectionManager.GetBindingOptionsForHost(SelectedHost, False, Nothing) Then
            ADConnectionManager.GetUserNamePasswordForDomain(SelectedHost, strUser, strPass)
            Vms = Hyper_V_Suite_Common.mGlob.GetVMList(strHost, strUser, strPass, False)
            DirectCast(Me, ContentControl).Dispatcher.BeginInvoke(New Action(AddressOf HostbrowsingStopBind))
        End If
        Return Vms
    End Function
    ''' <summary>
    ''' Lists the hosts of a domain under the given tree node. Cached rows for the domain are read
    ''' from the servers table, and when none exist the domain is enumerated into HyperVMain.lst
    ''' first. Each host row then queues a "HOST" item onto the node through the Dispatcher. The
    ''' result is set to True before any work, so it stays True even when an exception is logged.
    ''' </summary>
    Private Function GetHostsinDomainForBrowserService(ByRef Domain As String, ByRef ParentNodeHostBrowsing As TreeViewItem, strUsername As String, strPassword As String, ByVal blnIsLocalUse As Boolean) As Boolean
        Dim oCn, oRs As Object, pDomain As String
        oCn = Nothing
        oRs = Nothing
        Dim SQLstr = String.Empty
        Dim value As Boolean = False
        ' The lambda below uses this local copy; the ByRef parameter shares its name with the
        ' field it shadows.
        Dim HostBrowsingNode As TreeViewItem = ParentNodeHostBrowsing
        Try
            pDomain = Domain
            GetHostsinDomainForBrowserService = True
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                SQLstr = "Select * from [tblServers]"
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.SQLServer Then
                SQLstr = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
            End If
            ' Single quotes are doubled so the name can sit inside a SQL literal: a domain named
            ' a'b becomes a''b.
            Dim SQLDomain As String = Replace(pDomain, "'", "''")
            ' IIf picks the data source: the Access file path or the SQL database name. IIf
            ' evaluates both arguments before choosing one.
            If Hyper_V_Suite_Common.mGlob.HasData(SQLstr & " where DomainName='" & SQLDomain & "'", IIf(ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName)) = False Then
                ARKWECommon.Utilities.GetComputersInDomain(pDomain, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), strUsername, strPassword, blnIsLocalUse)
            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                ' ADO connection and recordset are late-bound COM objects created by ProgID, so
                ' their members are resolved at run time.
                oCn = CreateObject("ADODB.Connection")
                oRs = CreateObject("ADODB.Recordset")
                mGloblive.OpenConnection(oCn, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
                Hyper_V_Suite_Common.mGlob.OpenRecordSet(oRs, "Select * from tblServers where DomainName='" & SQLDomain & "'", oCn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.SQLServer Then
                If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(oCn, ADConnectionManager.GetSQLDBName) Then
                    Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(oCn, oRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & SQLDomain & "'")
                End If

            End If
            Do While Not oRs.EOF
                ' Text is declared inside the loop, so each queued lambda captures its own host
                ' name and not the last one read.
                Dim Text As String = oRs("Host Name").Value
                ' BeginInvoke queues the item creation onto the UI thread without waiting, so the
                ' recordset can keep being read here while the items are added later.
                DirectCast(Me, ContentControl).Dispatcher.BeginInvoke(New Action(Sub()
                                                                                     Dim NewEtryItem As New TreeViewItem
                                                                                     Dim NewEntryStack As New StackPanel
                                                                                     NewEntryStack.Orientation = System.Windows.Controls.Orientation.Horizontal
                                                                                     Dim NewEtryTextBlock As New TextBlock
                                                                                     Dim imageHostLogo As New System.Windows.Controls.Image

                                                                                     NewEtryTextBlock.Text = Text
                                                                                     imageHostLogo.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                                                                                     imageHostLogo.Height = 15
                                                                                     NewEntryStack.Children.Add(imageHostLogo)
                                                                                     NewEntryStack.Children.Add(NewEtryTextBlock)
                                                                                     NewEtryTextBlock = Nothing
                                                                                     imageHostLogo = Nothing
                                                                                     NewEtryItem.Header = NewEntryStack
                                                                                     NewEtryItem.Tag = "HOST"
                                                                                     NewEtryItem.Margin = New Thickness(4)
                                                                                     HostBrowsingNode.Items.Add(NewEtryItem)
                                                                                     NewEtryItem = Nothing
                                                                                     NewEntryStack = Nothing
                                                                                 End Sub))

                ' Moves to the next row; EOF ends the loop once every row for the domain has been
                ' read.
                oRs.MoveNext()
            Loop

            ' The recordset is closed before its connection, using the close routines that match
            ' the backend.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(oRs, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(oRs)
            End If

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.DBType.MSAccess Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(oCn)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(oCn)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, Me.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Finally
            ' Queued even after a failure. With the same dispatcher priority it runs after the
            ' item-adding lambdas already queued, so the stop UI comes after the last host
            ' appears.
            DirectCast(Me, ContentControl).Dispatcher.BeginInvoke(New Action(AddressOf HostbrowsingStopBind))
        End Try
    End Function
End Class
