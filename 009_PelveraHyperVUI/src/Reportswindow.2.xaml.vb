' Drives the reports view: it turns resource tree selections into the control's domain, host and
' VM selection state, runs named background processes for the status updater, and starts report
' actions. Selecting a node reads names from the TextBlocks in node headers and hands them to
' mGlob.SetNodeSel. Selecting a domain instead empties the report list and loads the domain's
' hosts. The ProcessStart handler branches on the process name and sends UI work to the
' dispatcher. GetHostsinDomainForBrowserService reads the servers table for a domain and queues
' one host item per row. The AddHost and EdiHost processes read the AddHost fields, and the
' export, e-mail and customization handlers use SelectedHost, ReportName, ReportDate and the
' selected search tab header.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Pelvera.Windows.Application.UI

Partial Public Class Reportswindow
    Inherits System.Windows.Controls.UserControl

#Region "Class Level Declartions"
    ''' <summary>
    ''' Filled by the "LoadVMs" process with the result of LoadVMs for SelectedHost.
    ''' </summary>
    Dim HostVMs As List(Of String)
    ''' <summary>
    ''' Keeps its previous value if GetBindingOptions throws, because the handler's catch only logs.
    ''' </summary>
    Dim HasDomainBinding As Boolean
    ''' <summary>
    ''' Parent tree node that the "GetHostsinDomainForBrowserService" process passes on when adding
    ''' host items.
    ''' </summary>
    Dim ExpandedNode As TreeViewItem
    ''' <summary>
    ''' Host name and credentials read by both the AddHost and EdiHost processes, first to check the
    ''' machine and then to store the connection.
    ''' </summary>
    Dim AddHostName As String
    Dim AddHostUserName As String
    Dim AddHostPassword As String
    ''' <summary>
    ''' Passed as the local-credential flag to both IsHostingComputerSystem and
    ''' AddHostIntoConnectionTable.
    ''' </summary>
    Dim AddHostLocalCredential As Boolean
    ''' <summary>
    ''' Used only as the store-profile flag for AddHostIntoConnectionTable.
    ''' </summary>
    Dim AddHostStoreProfile As Boolean
#End Region

#Region "Private Variables"
#End Region

    ''' <summary>
    ''' Branches on the selected node's Tag: "HOST", "Domain" or "VM". For a VM node, the domain
    ''' (Tag) and host (Text) come from the parent host header and the VM name from the node's own
    ''' header. Any exception is logged and the selection stops at that point.
    ''' </summary>
    Private Sub LoadSelectedResourceNode(ByVal trvResource As TreeView)
        Dim txtBlk As New TextBlock
        Dim stkPnl As New StackPanel
        Try
            Mouse.OverrideCursor = Cursors.Wait

            ' A host selection leaves SelectedVM as it was and passes that value on to SetNodeSel
            ' unchanged.
            If trvResource.SelectedItem.Tag = "HOST" Then
                Dim trvHostItem As TreeViewItem = trvResource.SelectedItem
                stkPnl = trvHostItem.Header
                ' Both loops read the same header and keep the last TextBlock found. The domain
                ' is read from the TextBlock's Tag and the host from its Text. The checks below
                ' then apply to the domain.
                For Each child As Object In stkPnl.Children
                    If child.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        txtBlk = child
                        SelectedDomain = txtBlk.Tag
                    End If
                Next

                trvHostItem = trvResource.SelectedItem
                stkPnl = New StackPanel
                stkPnl = trvHostItem.Header
                For Each child As Object In stkPnl.Children
                    If child.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        txtBlk = child
                        SelectedHost = txtBlk.Text
                    End If
                Next

                ' Nodes whose domain tag is "Domain/Host", compared case-insensitively, or whose
                ' tag contains "Scan Profiles" have no real domain, so the host name is used as
                ' the domain. For example, Tag "domain/host" with Text "HV01" gives domain "HV01".
                If String.Equals(SelectedDomain, "Domain/Host", StringComparison.InvariantCultureIgnoreCase) Then
                    SelectedDomain = SelectedHost
                End If
                If SelectedDomain.Contains("Scan Profiles") Then
                    SelectedDomain = SelectedHost
                End If

                ' Exactly one of the three resource flags is set True before SetNodeSel, recording
                ' which kind of node is selected.
                Hyper_V_Suite_Common.mVariables.IS_RESOURCE_HOST = True
                Hyper_V_Suite_Common.mVariables.IS_RESOURCE_DOMAIN = False
                Hyper_V_Suite_Common.mVariables.IS_RESOURCE_VM = False
                mGlob.SetNodeSel(SelectedDomain, SelectedHost, SelectedVM, Me)
                Exit Sub
            End If

            If trvResource.SelectedItem.Tag = "Domain" Then
                Dim lstView As New ListView
                Dim grdView As New GridView
                stkPnl = trvResource.SelectedItem.Header
                ' Existing child items are removed so the node is filled again by whichever loader
                ' runs below.
                trvResource.SelectedItem.Items.Clear()

                ' The report ListView is found among the children of the selected search tab's
                ' content, or one level deeper when that content is a JobPanel. The last ListView
                ' found wins. If none is found, lstView and grdView stay the new instances created
                ' above, so the clearing below changes nothing on screen.
                If TypeOf cboSearchSelection.SelectedItem.content Is JobPanel Then
                    For Each child As Object In cboSearchSelection.SelectedItem.content.content.children
                        If child.GetType().ToString() = "System.Windows.Controls.ListView" Then
                            lstView = child
                            grdView = TryCast(child.view, GridView)
                        End If
                    Next
                Else
                    For Each child As Object In cboSearchSelection.SelectedItem.content.children
                        If child.GetType().ToString() = "System.Windows.Controls.ListView" Then
                            lstView = child
                            grdView = TryCast(child.view, GridView)
                        End If
                    Next
                End If

                ' The report is emptied before the domain's hosts load, and
                ' ValidateToolBarControls then runs against the empty report.
                lstView.ItemsSource = Nothing
                grdView.Columns.Clear()
                ValidateToolBarControls()

                ' A domain node keeps its name in the TextBlock Text, not in the Tag that the host
                ' and VM branches read.
                For Each child As Object In stkPnl.Children
                    If child.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        txtBlk = child
                        SelectedDomain = txtBlk.Text
                    End If
                Next

                ' Without a scan profile, EnumerationMode picks the loader: 0 connects to the
                ' domain and then reads its hosts through dlg02, and 1 runs LoadServers and then
                ' adds AD nodes under "Computers". Any other mode loads nothing. With a scan
                ' profile, hosts come from LoadHostComputersForScanProfile instead.
                If IsNothing(ScanProfileName) Then
                    If Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = 0 Then
                        ' The ConnectDomain handler sets HasDomainBinding to show whether binding
                        ' options exist for the domain.
                        objStatusUpdater.StartProcess(Nothing, "ConnectDomain", Nothing)
                        Mouse.OverrideCursor = Cursors.Wait
                        dlg02.GetHostsinDomainForBrowserService(SelectedDomain, trvResource.SelectedItem, Username, Password, IsLocalCredential)
                    ElseIf Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = 1 Then
                        objStatusUpdater.StartProcess(Nothing, "LoadServers", Nothing)
                        Mouse.OverrideCursor = Cursors.Wait
                        dlg02.AddNodesForAD(trvResource.SelectedItem, SelectedDomain, "Computers", False)
                    End If
                Else
                    Mouse.OverrideCursor = Cursors.Wait
                    mGlob.LoadHostComputersForScanProfile(trvResource.SelectedItem, ScanProfileName, SelectedDomain)
                End If

                ' The selected node is expanded so the reloaded children show.
                Dim trvDomainItem As New TreeViewItem
                trvDomainItem = trvResource.SelectedItem
                trvDomainItem.IsExpanded = True
                Exit Sub
            End If

            ' A VM's domain and host are read from its parent node, so the parent header must hold
            ' the host TextBlock.
            If trvResource.SelectedItem.Tag = "VM" Then
                Dim trvVMItem As TreeViewItem = trvResource.SelectedItem.Parent
                stkPnl = trvVMItem.Header
                For Each child As Object In stkPnl.Children
                    If child.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        txtBlk = child
                        SelectedDomain = txtBlk.Tag
                    End If
                Next

                trvVMItem = trvResource.SelectedItem.Parent
                stkPnl = New StackPanel
                stkPnl = trvVMItem.Header
                For Each child As Object In stkPnl.Children
                    If child.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        txtBlk = child
                        SelectedHost = txtBlk.Text
                    End If
                Next

                If String.Equals(SelectedDomain, "Domain/Host", StringComparison.InvariantCultureIgnoreCase) Then
                    SelectedDomain = SelectedHost
                End If
                If SelectedDomain.Contains("Scan Profiles") Then
                    SelectedDomain = SelectedHost
                End If

                ' The third read uses the VM node itself, giving the VM name.
                trvVMItem = trvResource.SelectedItem
                stkPnl = New StackPanel
                stkPnl = trvVMItem.Header
                For Each child As Object In stkPnl.Children
                    If child.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        txtBlk = child
                        SelectedVM = txtBlk.Text
                    End If
                Next

                ' Marks a VM selection before SetNodeSel receives all three names.
                Hyper_V_Suite_Common.mVariables.IS_RESOURCE_HOST = False
                Hyper_V_Suite_Common.mVariables.IS_RESOURCE_DOMAIN = False
                Hyper_V_Suite_Common.mVariables.IS_RESOURCE_VM = True
                mGlob.SetNodeSel(SelectedDomain, SelectedHost, SelectedVM, Me)
            End If

        Catch ex As Exception
            ' Err.Number is logged together with the exception message.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "LoadSelectedResourceNode")
        Finally
            ' Runs on every path, including the early Exit Sub calls and any caught
            ' exception, so the wait cursor is always cleared.
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

#Region "Status Updater"

    ''' <summary>
    ''' Dispatcher.Invoke blocks until the UI action finishes, so each progress panel is on screen
    ''' before the slower host or domain work starts. Cancelling is turned off and a marquee style
    ''' is set before every process.
    ''' </summary>
    Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True

        Try
            Select Case e.ProcessName
                ' A host is added only if ValidateContextDetails passes and
                ' IsHostingComputerSystem confirms the machine. It is then put in the connection
                ' table, and the connections are written to ConnectionDetails.xml under the
                ' Settings path. If validation fails, only the progress panel is shown.
                Case "AddHost"

                    Me.Dispatcher.Invoke(New Action(AddressOf ManageProgPnl))

                    If Me.ValidateContextDetails = True Then
                        If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(AddHostName, AddHostUserName, AddHostPassword, "", AddHostLocalCredential) = True Then
                            Me.AddHostIntoConnectionTable(AddHostName, AddHostUserName, AddHostPassword, AddHostLocalCredential, AddHostStoreProfile)
                            mGlob.WriteExistingConnection(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))

                            Me.Dispatcher.Invoke(New Action(AddressOf IconActioned))

                        Else

                            Me.Dispatcher.Invoke(New Action(AddressOf NotHyperVMachine))

                        End If
                    End If

                ' Uses the same AddHost fields and the same check and write as adding a host.
                Case "EdiHost"

                    ' Unlike adding a host, a successful edit does not call IconActioned; it only
                    ' stops the progress panel.
                    Me.Dispatcher.Invoke(New Action(AddressOf EditProgPnl))

                    If Me.ValidateContextDetails = True Then
                        If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(AddHostName, AddHostUserName, AddHostPassword, "", AddHostLocalCredential) = True Then
                            Me.AddHostIntoConnectionTable(AddHostName, AddHostUserName, AddHostPassword, AddHostLocalCredential, AddHostStoreProfile)
                            mGlob.WriteExistingConnection(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
                            Me.Dispatcher.Invoke(New Action(AddressOf StopProgress))

                        Else

                            Me.Dispatcher.Invoke(New Action(AddressOf EditHostNotHyperVMachine))

                        End If
                    End If

                ' LoadServers and LoadVMs run directly on the status-updater side without a
                ' dispatcher call.
                Case "LoadServers"
                    LoadServers()

                Case "LoadVMs"
                    HostVMs = LoadVMs(Me.SelectedHost)

                ' When binding options exist, the stored binding credentials are loaded into
                ' Username, Password and IsLocalCredential, and IsLocalBinding is copied from the
                ' local flag.
                Case "ConnectDomain"

                    Me.Dispatcher.Invoke(New Action(AddressOf ConnectDomainCheck))

                    If Hyper_V_Suite_Common.ADConnectionManager.GetBindingOptions(Me.SelectedDomain, False, Nothing) = True Then
                        Hyper_V_Suite_Common.ADConnectionManager.GetBindingCredentials(Me.SelectedDomain, Me.Username, Me.Password, Me.IsLocalCredential)
                        Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding = Me.IsLocalCredential
                        HasDomainBinding = True
                    Else
                        HasDomainBinding = False
                    End If

                ' Shows its own progress panel, then loads the hosts under ExpandedNode with the
                ' current credentials.
                Case "GetHostsinDomainForBrowserService"
                    Me.Dispatcher.Invoke(New Action(AddressOf GetHostsinDomainForBrowserProgPnl))
                    Me.GetHostsinDomainForBrowserService(Me.SelectedDomain, ExpandedNode, Username, Password, Me.IsLocalCredential)

            End Select
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "objStatusUpdater_ProcessStart")
        End Try

    End Sub
#End Region


    ''' <summary>
    ''' If the servers table has no rows for the domain, the domain's computers are first enumerated
    ''' into the list file. The rows are then read again and each host is queued to the UI thread.
    ''' BackEndDatabase 0 reads the local list file through ADODB, and 1 reads the SQL table named
    ''' with the GetSQLTablesName prefix. The result is set to True at the start and is not changed
    ''' afterwards.
    ''' </summary>
    Private Function GetHostsinDomainForBrowserService(ByRef strDomain As String, ByRef Parentnode As TreeViewItem _
                                       , ByVal strUserName As String, ByVal strPassword As String, ByVal IsLocalCredential As Boolean) As Boolean
        Dim conn As Object = Nothing
        Dim rs As Object = Nothing
        Dim strString As String = String.Empty
        Dim domainName As String
        Dim isHostAvailable As Boolean = False
        ' Copies of the ByRef parameters are kept because Visual Basic lambdas cannot capture
        ' ByRef parameters, and the queued lambda below needs the node and the domain name.
        Dim trvParent As TreeViewItem = Parentnode

        Try
            domainName = strDomain
            GetHostsinDomainForBrowserService = True

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                strString = "Select * from [tblServers]"
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                strString = "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
            End If

            ' Apostrophes are doubled so the domain name fits inside the quoted SQL literal; for
            ' example, ab'c becomes 'ab''c'. GetComputersInDomain is always given the local list
            ' file path, whatever the backend.
            If Hyper_V_Suite_Common.mGlob.HasData(strString & " where DomainName='" & Replace(domainName, "'", "''") & "'", IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())) = False Then
                Call ARKWECommon.Utilities.GetComputersInDomain(domainName, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), strUserName, strPassword, IsLocalCredential)
            End If

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                conn = CreateObject("ADODB.Connection")
                rs = CreateObject("ADODB.Recordset")

                mGloblive.OpenConnection(conn, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
                Hyper_V_Suite_Common.mGlob.OpenRecordSet(rs, "Select * from tblServers where DomainName='" & Replace(domainName, "'", "''") & "'", conn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 1 Then
                If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(conn, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()) = True Then
                    Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(conn, rs, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & Replace(domainName, "'", "''") & "'")
                End If
            End If

            ' Each host name is read into a local before its call is queued, so the queued call
            ' uses this row's name. BeginInvoke does not wait, so the whole loop finishes before
            ' the tree items appear.
            Do While Not rs.EOF
                Dim strHost As String = rs("Host Name").Value
                Me.Dispatcher.BeginInvoke(New Action(Sub() AddTreeViewitemHost(strHost, trvParent, domainName, strUserName, strPassword, IsLocalCredential)))
                rs.MoveNext()
            Loop

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "GetHostsinDomainForBrowserService")
        Finally
            ' StopProgress is queued after every host item at the same priority, so the dispatcher
            ' runs it after those items, and also after an error.
            Me.Dispatcher.BeginInvoke(New Action(AddressOf StopProgress))

            ' Recordset and connection are closed with the helpers that match the backend that
            ' opened them.
            If rs IsNot Nothing Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rs)
                End If
            End If

            If conn IsNot Nothing Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(conn)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(conn)
                End If
            End If
        End Try

    End Function

#Region "Context Menu Operations"
    ''' <summary>
    ''' Opens the sender's own context menu just below the sender on a normal click.
    ''' </summary>
    Private Sub Context_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        sender.ContextMenu.IsEnabled = True
        sender.ContextMenu.PlacementTarget = sender
        sender.ContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
        sender.ContextMenu.IsOpen = True
    End Sub

#End Region

    ''' <summary>
    ''' Resets the date choice to today and to the first specific-date entry, reloads the saved
    ''' profiles, and shows the launch button.
    ''' </summary>
    Private Sub OnDateLaunch(ByVal sender As Object, ByVal e As RoutedEventArgs)
        chkTodayDate.IsChecked = True
        lstSpecificDate.SelectedIndex = 0
        LoadExistingProfiles(cmbExistingProfiles)
        ButnDateLaunch.Visibility = Visibility.Visible
    End Sub


    ''' <summary>
    ''' A right click on a report reloads its data.
    ''' </summary>
    Private Sub ReportRightClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        RefreshData()
    End Sub


    ''' <summary>
    ''' The export name joins ReportName and the trimmed tab header; for example, "Summary" with
    ''' header " Host A " gives "Summary-Host A".
    ''' </summary>
    Private Sub SaveExtractionWizard(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim oInfo As New ARKWECommon.ExportSettingsInfo
        oInfo.HostName = SelectedHost
        oInfo.ReportGenerateDate = ReportDate
        oInfo.ApplicationDirectoryPath = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)

        If ReportName = "Summary" Then
            ReportName = "Summary"
        End If
        oInfo.ReportName = ReportName & "-" & cboSearchSelection.SelectedItem.Header.Trim()

        Call mGlob.ExportReportUsingReportServicesForReports(oInfo, ReportDBName, ReportViewerSQLQuery, False, Nothing)
    End Sub

    Private Sub CreateTaskOnFly(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ofrm As New CustomizeReports
        ofrm.SelectedDom = SelectedDomain
        ' The report reads its columns under its domain and host (GetCustom), as Filter keeps its conditions.
        ofrm.SelectedHos = SelectedHost
        Dim dg As System.Windows.Forms.DialogResult = ofrm.ShowDialog
        ' Only an OK result reloads the current tab so the customized columns appear.
        If dg = System.Windows.Forms.DialogResult.OK Then
            Call TabClicked(False, "", "", False)
        End If
    End Sub

    ''' <summary>
    ''' Per-host customization works the same way and reloads the tab on OK.
    ''' </summary>
    Private Sub CreateTaskPolicy(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim ofrm As New CustomizeReportsbyhost

        ofrm.SelectedDom = SelectedDomain
        ofrm.SelectedHos = SelectedHost
        Dim dg As System.Windows.Forms.DialogResult

        dg = ofrm.ShowDialog
        If dg = System.Windows.Forms.DialogResult.OK Then
            Call TabClicked(False, "", "", False)
        End If
        ofrm = Nothing
    End Sub

    ''' <summary>
    ''' Mails the current report query under the same name format that the export uses, with the
    ''' report date and host.
    ''' </summary>
    Private Sub SendReportThroughMail(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If ReportName = "Summary" Then
            ReportName = "Summary"
        End If
        mGlob.EmailReportViewerDataEXUpdatedForReports(ReportName + "-" & cboSearchSelection.SelectedItem.Header.Trim,
                                      ReportViewerSQLQuery,
                                      ReportDBName,
                                      "", "",
                                      "", False,
                                      False, ReportDate, SelectedHost,
                                      False, Nothing)

    End Sub


    ''' <summary>
    ''' Shows a plain message box when a report has no rows.
    ''' </summary>
    Private Sub NoDataFound(ByVal sender As Object, ByVal e As RoutedEventArgs)
        MsgBox("No Data Found")
    End Sub

End Class
