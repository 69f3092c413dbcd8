' Lets the user browse domains and hosts in a tree, add a host with credentials, and pick a
' configured host or VM to show its report. Expanding a node or saving a host does not load
' anything directly: it writes the shared globals (SelectedDomain, SelectedHost, the credential
' fields and others) and then starts a named background process through objStatusUpdater. It then
' reads the shared results, such as RList, back into the tree. Tree headers are StackPanels whose
' TextBlock carries the item name in Text and its domain in Tag. Every handler finds those values
' by walking the header's children. Selecting a node in tvwConfiguredHost sets exactly one
' IS_RESOURCE flag and passes the names to SetNodeSel and NodeClicked.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Imaging
Imports Pelvera.Windows.Application.UI
Imports System.DirectoryServices
Imports System.Xml
Imports Hyper_V_Suite_Common

Partial Public Class VMSettingsReport
    Inherits System.Windows.Controls.UserControl

    Dim mobjListOfWorkstations As New List(Of String)
    ''' <summary>
    ''' Used only when a domain's binding options are declined in enumeration mode 1, to add the
    ''' Computers container nodes under the domain.
    ''' </summary>
    Dim MachineDetailsClass As New mGlob.GetDomainsData
    Private bStartTaskSchedulerOperationForHost As Boolean
    ''' <summary>
    ''' Passed to FillTreeviewNodes after the popup's hosts are added, so the configured-host tree
    ''' is rebuilt from it.
    ''' </summary>
    Dim dictHost As Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by host address; each value array is read at indexes 1, 2 and 3, the last parsed as a
    ''' Boolean, so every array needs at least four entries.
    ''' </summary>
    Dim dictHostDisplay As Dictionary(Of String, String())
    ''' <summary>
    ''' Kept at class level so the handlers and the background steps all see the node currently
    ''' being expanded.
    ''' </summary>
    Dim chkDomain As TreeViewItem
    Dim strHost As String
    Dim strUser_Name As String
    ''' <summary>
    ''' Despite its name, holds the state of chkRunWithDiffCredentials at save time and feeds both
    ''' blnLocalUse and blnContextLocalCredential.
    ''' </summary>
    Dim chkbtnSendEmail As Boolean
    Dim chkbtnCopyToProfle As Boolean
    ''' <summary>
    ''' Decides which radio button cmbMain_SelectionChanged checks when entry 1 is chosen: True
    ''' checks rdbtnRun, False checks rdbtnSchedule.
    ''' </summary>
    Dim chkbx1 As Boolean

    ''' <summary>
    ''' Uses e.OriginalSource rather than sender, so the node that actually expanded is handled even
    ''' when the event bubbles up from a nested item. Only Tags "Domain" and "HOST" load anything;
    ''' any other tag, such as "NoHost", is just added to AlreadyExpandedList.
    ''' </summary>
    Private Sub ParentNode_Expanded(sender As Object, e As RoutedEventArgs)
        Dim txtDomain As New TextBlock
        Dim imgDomainTC As New Image
        Dim newHost As New TreeViewItem
        Dim imgHOSTTC As Image
        Dim stkpnlDomain As New StackPanel
        Try
            ' The Finally block clears this cursor, so every exit, including the Exit Sub paths
            ' and logged failures, restores it.
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
            chkDomain = CType(e.OriginalSource, TreeViewItem)
            ' The host-browsing steps fill, and FillHosts opens, the node being expanded.
            ParentNodeHostBrowsing = chkDomain
            ' A node loads its children only on its first expansion; later expansions keep
            ' whatever items it already has.
            If AlreadyExpandedList.Contains(chkDomain) Then
                Exit Sub 'ignore the close of menuitem
            End If
            ' The node is recorded before loading starts. A domain node whose load throws is
            ' taken off the list again and the error is logged, so expanding it again reloads it.
            AlreadyExpandedList.Add(chkDomain)
            'Expand Domain Node
            If chkDomain.Tag = "Domain" Then
                Try
                    ' A header that is not a StackPanel makes DirectCast throw. The Catch then
                    ' finds no image in the still-empty panel, drops the node from the list and
                    ' rethrows for logging.
                    stkpnlDomain = DirectCast(chkDomain.Header, StackPanel)
                    chkDomain.Items.Clear()
                    For Each stkpnlItem In stkpnlDomain.Children
                        Dim i As String = stkpnlItem.GetType().ToString
                        ' Matching the full type name string means only exact TextBlock and Image
                        ' children are picked up, not derived types.
                        If stkpnlItem.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            txtDomain = CType(stkpnlItem, TextBlock)
                            SelectedDomain = txtDomain.Text
                        End If
                        If stkpnlItem.GetType().ToString = "System.Windows.Controls.Image" Then
                            imgDomainTC = CType(stkpnlItem, Image)
                            ' Swaps the domain icon for a loading animation while hosts load; it
                            ' is put back after loading or in the Catch.
                            stkpnlItem.Source = New BitmapImage(New Uri("/Images/loadingcirclests16.gif", UriKind.Relative))
                            stkpnlItem.Height = 15
                        End If
                    Next
                    ' With no scan profile the hosts come from the directory; otherwise they come
                    ' from the profile's stored host list.
                    If IsNothing(ScanProfileName) Then
                        ' Only modes 0 and 1 load anything. For any other value the node keeps no
                        ' items, so it falls through to the "No Host Found" placeholder below.
                        If ADConnectionManager.EnumerationMode = 0 Then
                            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                            If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then

                                ' The credentials go into the shared Username, Password and
                                ' IsLocalCredential fields before the background process starts.
                                ADConnectionManager.GetBindingCredentials(SelectedDomain, Username, Password, IsLocalCredential)
                                ADConnectionManager.IsLocalBinding = CBool(IsLocalCredential)
                                Mouse.OverrideCursor = Nothing
                                objStatusUpdater.StartProcess(Nothing, "GetHostsinDomainForBrowserService", Nothing)
                            Else
                                bStartTaskSchedulerOperationForHost = False
                                Mouse.OverrideCursor = Nothing
                            End If
                        ElseIf ADConnectionManager.EnumerationMode = 1 Then
                            If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                                ' Cleared first so a previous domain's credentials are not passed
                                ' into GetBindingCredentials.
                                ADConnectionManager.ServerEnumUserName = String.Empty
                                ADConnectionManager.ServerEnumPassword = String.Empty
                                Dim bUseDefaultCredentialsTemp As Boolean = False
                                ' Visual Basic passes properties ByRef by copy-in/copy-out, so
                                ' values assigned inside the call are written back to these two
                                ' properties when it returns.
                                ADConnectionManager.GetBindingCredentials(SelectedDomain, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, bUseDefaultCredentialsTemp)
                                ADConnectionManager.IsLocalBinding = bUseDefaultCredentialsTemp
                                objStatusUpdater.StartProcess(Nothing, "LoadServers", Nothing)
                            Else
                                ' When the binding options are declined, BackEndDatabase 0
                                ' uses the HyperVMain.lst file and any other value uses
                                ' the SQL table. Both are given the same DomainName condition.
                                ' Nodes are then added from the Computers container.
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    Hyper_V_Suite_Common.mGlob.Zap("tblADServers", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "DomainName=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedDomain))
                                Else
                                    Dim strWhereCondition = "DomainName=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedDomain)
                                    Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName, strWhereCondition)
                                End If
                                MachineDetailsClass.AddNodesForAD(chkDomain, SelectedDomain, "Computers", False)
                            End If

                        End If
                    Else
                        mGlob.LoadHostComputersForScanProfile(chkDomain, ScanProfileName, SelectedDomain)
                    End If

                    ' Restores the domain icon after any successful load path, whether the hosts
                    ' came from the directory or from a scan profile.
                    For Each stkpnlItem In stkpnlDomain.Children
                        If stkpnlItem.GetType().ToString = "System.Windows.Controls.Image" Then
                            imgDomainTC = CType(stkpnlItem, Image)
                            stkpnlItem.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                            stkpnlItem.Height = 15
                        End If
                    Next
                    ' An empty result adds one placeholder child tagged "NoHost". Expanding that
                    ' child later matches neither loading branch.
                    If chkDomain.Items.Count = 0 Then
                        stkpnlDomain = New StackPanel
                        stkpnlDomain.Orientation = Orientation.Horizontal
                        txtDomain = New TextBlock
                        imgHOSTTC = New Image()
                        imgHOSTTC.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                        imgHOSTTC.Height = 15
                        stkpnlDomain.Children.Add(imgHOSTTC)
                        txtDomain.Text = "No Host Found"
                        stkpnlDomain.Children.Add(txtDomain)
                        newHost.Header = stkpnlDomain
                        newHost.Tag = "NoHost"
                        newHost.Margin = New Thickness(4)
                        chkDomain.Items.Add(newHost)
                        chkDomain.IsExpanded = True
                    End If
                    ' Returns here so a domain node never reaches the host branch; the Finally
                    ' still resets the cursor.
                    Exit Sub
                Catch ex As Exception
                    AlreadyExpandedList.Remove(chkDomain)
                    ' Without this, a failed load would leave the loading animation showing on the
                    ' domain node.
                    For Each stkpnlItem In stkpnlDomain.Children
                        If stkpnlItem.GetType().ToString = "System.Windows.Controls.Image" Then
                            imgDomainTC = CType(stkpnlItem, Image)
                            stkpnlItem.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                            stkpnlItem.Height = 15
                        End If
                    Next
                    Throw
                End Try
            End If

            'Expand Host Node
            If chkDomain.Tag = "HOST" Then
                ' The same header TextBlock supplies both values: its Tag gives the domain and its
                ' Text gives the host name.
                stkpnlDomain = DirectCast(chkDomain.Header, StackPanel)
                chkDomain.Items.Clear()
                For Each stkpnlHostItem In stkpnlDomain.Children
                    If stkpnlHostItem.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                        txtDomain = CType(stkpnlHostItem, TextBlock)
                        SelectedDomain = txtDomain.Tag
                    End If
                Next
                stkpnlDomain = DirectCast(chkDomain.Header, StackPanel)
                chkDomain.Items.Clear()
                For Each stkpnlVMItem In stkpnlDomain.Children
                    If stkpnlVMItem.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                        txtDomain = CType(stkpnlVMItem, TextBlock)
                        SelectedHost = txtDomain.Text
                    End If
                Next
                ' Hosts listed under the "Domain/Host" label (compared ignoring case) or under a
                ' scan profile (a case-sensitive Contains) use the host name as their domain. For
                ' example, Tag "Scan Profiles" with host "HV01" gives SelectedDomain "HV01".
                If String.Equals(SelectedDomain, "Domain/Host", StringComparison.InvariantCultureIgnoreCase) Then
                    SelectedDomain = SelectedHost
                End If
                If SelectedDomain.Contains("Scan Profiles") Then
                    SelectedDomain = SelectedHost
                End If
                ' If binding options for the host are accepted, VMs load in the background
                ' LoadVMs process (StartProcess returns when it has ended) and RList goes under
                ' the node. Otherwise the node gets mobjListOfWorkstations, an empty list, which
                ' FillHosts shows as "No VM found".
                If ADConnectionManager.GetBindingOptionsForHost(SelectedHost, False, Nothing) Then
                    objStatusUpdater.StartProcess(Nothing, "LoadVMs", Nothing)
                    FillHosts(chkDomain, RList)
                Else
                    FillHosts(chkDomain, mobjListOfWorkstations)
                End If

                Exit Sub
            End If
        Catch ex As Exception
            ' Inside a Catch, the Visual Basic runtime fills Err from the caught exception, so
            ' Err.Number matches ex.
            WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "ParentNode_Expanded")
            Exit Sub
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Only an empty box is rejected; a host of "   " passes the check and becomes an empty string
    ''' after Trim.
    ''' </summary>
    Private Sub btnSav_Click(sender As Object, e As RoutedEventArgs)
        Try
            If String.IsNullOrEmpty(txtHost.Text) Then
                MsgBox("Enter a Host Name", MsgBoxStyle.Information, "SELLETO")
                Exit Sub
            End If
            strHost = txtHost.Text.Trim
            strUser_Name = cboUserName.Text.ToString.Trim
            strPassword = passPassword.Password


            chkbtnSendEmail = CType(chkRunWithDiffCredentials.IsChecked, Boolean)
            chkbtnCopyToProfle = CType(chkbtnCopyProfile.IsChecked, Boolean)
            ' The AddHost step reads the host, user name, password and use-current-credentials
            ' under its own names.
            strName = strHost
            strAdder = strUser_Name
            strContextUserName = strUser_Name
            strContextPassword = strPassword
            blnLocalUse = chkbtnSendEmail
            blnContextLocalCredential = chkbtnSendEmail
            objStatusUpdater.StartProcess(Nothing, "AddHost", Nothing)

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "btnSav_Click")
        Finally
            txtHost.Clear()
            cboUserName.Text = Environment.UserDomainName & "\" & Environment.UserName
            passPassword.Clear()
            chkbtnCopyProfile.IsChecked = True
            chkRunWithDiffCredentials.IsChecked = True
        End Try
    End Sub

    ''' <summary>
    ''' Checked disables the user name, password and copy-profile fields. Unchecked enables them. An
    ''' indeterminate (Nothing) state fails both tests, so bFlag keeps its default False and the
    ''' fields are disabled.
    ''' </summary>
    Private Sub btnCrdentials_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim bFlag As Boolean
            If chkRunWithDiffCredentials.IsChecked Then
                bFlag = False
            Else
                Dim bFlagCheck As Boolean = False
                If chkRunWithDiffCredentials.IsChecked = bFlagCheck Then
                    bFlag = True
                End If

            End If
            cboUserName.IsEnabled = bFlag
            passPassword.IsEnabled = bFlag
            chkbtnCopyProfile.IsEnabled = bFlag
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The ByRef parameter shadows the field of the same name, so whichever combo is passed in is
    ''' the one filled. If GetProfiles throws or returns Nothing, the For Each fails and the error
    ''' is logged with the combo left empty.
    ''' </summary>
    Public Sub LoadExistingProfiles(ByRef cboUserName As ComboBox)
        Dim objProfileList As List(Of String)

        Dim intIndex As Integer = 0
        objProfileList = New List(Of String)
        Try
            cboUserName.Items.Clear()
            objProfileList = ProfileManagment.GetProfiles()
            For Each objProfileItem In objProfileList
                cboUserName.Items.Add(objProfileItem)
            Next
            If cboUserName.Items.Count > 0 Then
                If ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    intIndex = cboUserName.Items.IndexOf(Environment.UserDomainName & "\" & Environment.UserName)
                Else
                    intIndex = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If
                If intIndex = -1 Then
                    If ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                        cboUserName.Items.Add(Environment.UserDomainName & "\" & Environment.UserName)
                    Else
                        cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                    End If
                End If

            Else
                If ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    cboUserName.Items.Add(Environment.UserDomainName & "\" & Environment.UserName)
                Else
                    cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                End If
            End If


            If cboUserName.Items.Count > 0 Then
                Dim SelectedIndex As Integer = 0
                If ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    SelectedIndex = cboUserName.Items.IndexOf(Environment.UserDomainName & "\" & Environment.UserName)
                Else
                    SelectedIndex = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If
                cboUserName.SelectedIndex = SelectedIndex
            End If

        Catch ex As Exception
            ' Err.Description is filled from the caught exception, the same message as ex.Message.
            WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "LoadExistingProfiles")
        End Try

    End Sub

    Private Sub pop_new_TextBox_Closed(sender As Object, e As RoutedEventArgs)
        pop_new_TextBox.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Empty input is refused with a message. A Nothing dictionary, or an entry whose array is too
    ''' short or holds no Boolean at index 3, throws and is ignored by the empty Catch. Any hosts
    ''' handled before the failure stay added.
    ''' </summary>
    Private Sub pop_btnOkIP_Click(sender As Object, e As RoutedEventArgs)
        Dim strIP As String = ""
        Dim stringArr As String()
        Try
            If dictHostDisplay.Count = 0 Then
                MessageBox.Show("Select atleast one host to add", mVariables.gstrMsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            For Each kvp As KeyValuePair(Of String, String()) In dictHostDisplay
                strIP = kvp.Key
                stringArr = kvp.Value
                AddHostIntoConnectionTable(strIP, stringArr(1).ToString(), stringArr(2).ToString(), Boolean.Parse(stringArr(3).ToString()), True)

                ' The connection file is rewritten after each host, so a failure on a later host
                ' keeps the earlier ones saved.
                mGlob.WriteExistingConnection(IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
            Next
            FillTreeviewNodes(dictHost)

        Catch ex As Exception

        End Try
    End Sub
    Private Sub pop_new_chkboxPassword_Click(sender As Object, e As SelectionChangedEventArgs)

    End Sub
    Private Sub pop_btnCancelIP_Click(sender As Object, e As RoutedEventArgs)
        pop_new_TextBox.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Index 0 and any index above 1 change nothing; only index 1 sets a radio button.
    ''' </summary>
    Private Sub cmbMain_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Try
            If cmbMain.SelectedIndex = 0 Then

                Exit Sub
            End If
            If cmbMain.SelectedIndex = 1 Then
                If chkbx1 = True Then
                    rdbtnRun.IsChecked = True
                Else
                    rdbtnSchedule.IsChecked = True
                End If
                Exit Sub
            End If

        Catch ex As Exception
        End Try
    End Sub


    Private Sub tvwEnterprise_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwEnterprise.SelectedItemChanged, tvwConfiguredHost.SelectedItemChanged
        ' Acts only when the source element is tvwConfiguredHost, the tree of configured hosts
        ' and their VMs; a selection in the domain browser (tvwEnterprise) shows no report.
        If String.Equals(e.OriginalSource.Name.ToString, "tvwConfiguredHost", StringComparison.InvariantCultureIgnoreCase) Then

            Dim tvwConfiguredHost As New TreeView
            tvwConfiguredHost = e.OriginalSource

            Dim nodeDetails As New StackPanel
            Dim txtHostName As New TextBlock
            Dim nodeParent As New StackPanel
            Dim txtParent As New TextBlock
            Dim stkpnlDomain As New StackPanel
            Dim txtDomain As New TextBlock
            Try
                ' Closes the popup and both date lists before a new selection is shown, resetting
                ' the two menu combos to ">".
                If pop_new_TextBox.Visibility = Visibility.Visible Then
                    pop_new_TextBox.Visibility = Visibility.Hidden
                    cmbMainMenu.Text = ">"
                    cmbAdv.Text = ">"
                End If
                If ADReportDateList.IsOpen = True Then
                    ADReportDateList.IsOpen = False
                    ADReportDateList.StaysOpen = False
                End If
                If ComputerReportDates.IsOpen = True Then
                    ComputerReportDates.IsOpen = False
                    ComputerReportDates.StaysOpen = False
                End If
                ' When the selection is cleared, SelectedItem is Nothing, so reading Tag throws
                ' and the Catch logs it. Nodes tagged other than "HOST" or "VM" show nothing.
                If tvwConfiguredHost.SelectedItem.Tag = "HOST" Then
                    nodeDetails = DirectCast(tvwConfiguredHost.SelectedItem.Header, StackPanel)
                    For Each stkpnlHostItem In nodeDetails.Children
                        If stkpnlHostItem.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            txtHostName = CType(stkpnlHostItem, TextBlock)
                            SelectedHost = txtHostName.Text
                        End If
                    Next

                    nodeParent = DirectCast(tvwConfiguredHost.SelectedItem.Header, StackPanel)
                    For Each ParentItem In nodeParent.Children
                        If ParentItem.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                            txtParent = CType(ParentItem, TextBlock)
                            SelectedDomain = txtParent.Tag
                        End If
                    Next
                    ' Exactly one resource flag is set. SetNodeSel gets an empty VM name so the
                    ' selection is treated as the host itself.
                    IS_RESOURCE_HOST = True
                    IS_RESOURCE_DOMAIN = False
                    IS_RESOURCE_VM = False
                    mGlob.SetNodeSel(SelectedDomain, SelectedHost, "", Me)
                    NodeClicked(True, ReportDate, ReportStatus)
                Else

                    ' For a VM, the domain and host come from the parent host node's header: its
                    ' TextBlock Tag and its Text. The VM name comes from the selected node's own
                    ' TextBlock.
                    If tvwConfiguredHost.SelectedItem.Tag = "VM" Then
                        Dim tvwHost As TreeViewItem = tvwConfiguredHost.SelectedItem.Parent
                        nodeParent = tvwHost.Header
                        For Each stkpnlVmItem In nodeParent.Children

                            If stkpnlVmItem.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                                txtParent = CType(stkpnlVmItem, TextBlock)
                                SelectedDomain = txtParent.Tag
                            End If
                        Next
                        tvwHost = tvwConfiguredHost.SelectedItem.Parent
                        nodeDetails = New StackPanel
                        nodeDetails = tvwHost.Header
                        For Each ParentItem In nodeDetails.Children

                            If ParentItem.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                                txtHostName = CType(ParentItem, TextBlock)
                                SelectedHost = txtHostName.Text
                            End If

                        Next

                        If String.Equals(SelectedDomain, "Domain/Host", StringComparison.InvariantCultureIgnoreCase) Then
                            SelectedDomain = SelectedHost
                        End If
                        If SelectedDomain.Contains("Scan Profiles") Then
                            SelectedDomain = SelectedHost
                        End If
                        tvwHost = tvwConfiguredHost.SelectedItem
                        stkpnlDomain = New StackPanel
                        stkpnlDomain = tvwHost.Header
                        For Each stkpnlVM In stkpnlDomain.Children
                            If stkpnlVM.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                                txtDomain = CType(stkpnlVM, TextBlock)
                                SelectedVM = txtDomain.Text
                            End If
                        Next
                        ' Marks the selection as a VM, then passes domain, host and VM to
                        ' SetNodeSel before NodeClicked runs with the current ReportDate and
                        ' ReportStatus.
                        IS_RESOURCE_HOST = False
                        IS_RESOURCE_DOMAIN = False
                        IS_RESOURCE_VM = True

                        mGlob.SetNodeSel(SelectedDomain, SelectedHost, SelectedVM, Me)
                        NodeClicked(True, ReportDate, ReportStatus)
                    End If
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "tvwEnterprise_SelectedItemChanged")
            End Try
        End If
    End Sub

    Private Sub btnAddHost_Click(sender As Object, e As RoutedEventArgs)
    End Sub


End Class
