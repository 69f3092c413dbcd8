' Shows a tree of domains and hosts whose child nodes are filled the first time each node is
' expanded, and runs the popups for adding a host or a domain with credentials.
' ParentNode_Expanded reads the node's header, sets the shared selection variables
' (SelectedDomain, SelectedHost) and starts named jobs through objStatusUpdater.StartProcess.
' Those jobs read shared values set beforehand, so assignments must come before the StartProcess
' call. The add-host button copies the form's fields into the AddHost* variables the same way
' before starting "AddHost". LoadExistingProfiles fills a user-name combo from stored profiles and
' makes sure the current user is listed and selected.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Hyper_V_Suite_Common

Partial Public Class Reportswindow
    Inherits UserControl
    Implements IActions

#Region "Declaration"

    ''' <summary>
    ''' False until btnAddDomain_Click runs; while it stays False, choosing index 1 in the
    ''' switch-user combo ticks SwitchUserCredCheckBox instead of SwitchUserUseCheckBox.
    ''' </summary>
    Private AddDomainOpened As Boolean

#End Region


#Region "Browser View"

    ''' <summary>
    ''' Bound to the routed Expanded event, so e.OriginalSource is the node that was actually
    ''' expanded, which can be a child of the sender. Each node is filled only once, because it is
    ''' recorded in AlreadyExpandedList before loading starts.
    ''' </summary>
    Private Sub ParentNode_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim teItem As New TreeViewItem
        Dim lbl As New TextBlock
        Dim sp As New StackPanel
        Dim img As New Image
        Try

            Mouse.OverrideCursor = Cursors.Wait
            ExpandedNode = CType(e.OriginalSource, TreeViewItem)
            ' Exit Sub here still runs the Finally block, so the wait cursor set just above is
            ' cleared.
            If Me.AlreadyExpandedList.Contains(ExpandedNode) = True Then
                Exit Sub
            End If
            Me.AlreadyExpandedList.Add(ExpandedNode)
            ' Tag is compared as a string; nodes tagged "Domain" list their hosts and nodes tagged
            ' "HOST" list their virtual machines, while any other tag does nothing.
            If ExpandedNode.Tag = "Domain" Then
                Try
                    sp = ExpandedNode.Header
                    ' Existing children are removed so the loaded entries replace them instead of
                    ' adding to them.
                    ExpandedNode.Items.Clear()

                    For Each itm In sp.Children
                        Dim cmp As String
                        cmp = itm.GetType.ToString
                        ' The header's TextBlock supplies the domain name, and its Image becomes a
                        ' loading animation until the icon is restored after loading or in the
                        ' Catch below.
                        If itm.GetType.ToString = "System.Windows.Controls.TextBlock" Then lbl = itm : SelectedDomain = lbl.Text
                        If itm.GetType.ToString = "System.Windows.Controls.Image" Then img = itm : itm.Source = New BitmapImage(New Uri("/Images/loadingcirclests16.gif", UriKind.Relative)) : itm.Height = 15
                    Next
                    ' With no scan profile the hosts come from Active Directory, in the way set by
                    ' EnumerationMode; with a scan profile they come from that profile instead.
                    If IsNothing(ScanProfileName) Then
                        If (ADConnectionManager.EnumerationMode = ADServerEnumType.UserDefinedServer) Then
                            Mouse.OverrideCursor = Cursors.Wait
                            ' Credentials are only fetched and the host job started when binding
                            ' options exist for the domain; otherwise HasDomainBinding is cleared
                            ' and nothing is loaded, so the "No Host Found" entry below appears.
                            If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                                ADConnectionManager.GetBindingCredentials(SelectedDomain, Username, Password, IsLocalCredential)
                                ADConnectionManager.IsLocalBinding = IsLocalCredential
                                Mouse.OverrideCursor = Nothing
                                objStatusUpdater.StartProcess(Nothing, "GetHostsinDomainForBrowserService", Nothing)
                            Else
                                HasDomainBinding = False
                                Mouse.OverrideCursor = Nothing
                            End If
                        ElseIf (ADConnectionManager.EnumerationMode = ADServerEnumType.Browser) Then
                            If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                                ' The server-enumeration credentials are reset to empty before
                                ' GetBindingCredentials fills them for this domain.
                                ADConnectionManager.ServerEnumUserName = String.Empty
                                ADConnectionManager.ServerEnumPassword = String.Empty
                                Dim isLocal = False
                                ADConnectionManager.GetBindingCredentials(SelectedDomain, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, isLocal)
                                ADConnectionManager.IsLocalBinding = isLocal
                                objStatusUpdater.StartProcess(Nothing, "LoadServers", Nothing)
                            Else
                                ' With no binding, the domain's rows in tblADServers are deleted
                                ' before the nodes are added. The store is the list file for an
                                ' MDB back end, or otherwise the SQL table whose name is the
                                ' configured prefix followed by MainDBtblADServers.
                                If (ADConnectionManager.BackEndDatabase = DatabaseTypes.MDBDatabase) Then
                                    Call Hyper_V_Suite_Common.mGlob.Zap("tblADServers", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "DomainName=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedDomain))
                                Else
                                    Call Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName(), "DomainName=" & Hyper_V_Suite_Common.mGlob.Quotes(SelectedDomain))
                                End If
                                Call dlg02.AddNodesForAD(ExpandedNode, SelectedDomain, "Computers", False)
                            End If
                        End If
                    Else
                        Call mGlob.LoadHostComputersForScanProfile(ExpandedNode, ScanProfileName, SelectedDomain)
                    End If


                    For Each itm In sp.Children
                        If itm.GetType.ToString = "System.Windows.Controls.Image" Then img = itm : itm.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative)) : itm.Height = 15
                    Next

                    ' After loading, an empty node gets one placeholder child tagged "NoHost" with
                    ' the nodomain icon, and stays expanded so the placeholder is visible.
                    If ExpandedNode.Items.Count = 0 Then
                        sp = New StackPanel
                        sp.Orientation = Orientation.Horizontal
                        lbl = New TextBlock
                        Dim img1 As New Image
                        img1.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                        img1.Height = 15
                        sp.Children.Add(img1)
                        lbl.Text = "No Host Found"
                        sp.Children.Add(lbl)
                        teItem.Header = sp
                        teItem.Tag = "NoHost"
                        teItem.Margin = New Thickness(4)
                        ExpandedNode.Items.Add(teItem)
                        ExpandedNode.IsExpanded = True
                    End If


                Catch ex As Exception
                    ' A failure while loading only puts the domain icon back; the exception stops
                    ' here and is not logged by the outer handler.
                    For Each itm In sp.Children
                        If itm.GetType.ToString = "System.Windows.Controls.Image" Then img = itm : itm.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative)) : itm.Height = 15
                    Next
                End Try
            ElseIf ExpandedNode.Tag = "HOST" Then
                ' For a host node the header TextBlock carries two values: its Tag is read as the
                ' domain and its Text as the host name.
                sp = ExpandedNode.Header
                ExpandedNode.Items.Clear()

                For Each itm In sp.Children
                    If itm.GetType.ToString = "System.Windows.Controls.TextBlock" Then lbl = itm : SelectedDomain = lbl.Tag

                Next

                sp = ExpandedNode.Header
                ExpandedNode.Items.Clear()

                For Each itm In sp.Children
                    If itm.GetType.ToString = "System.Windows.Controls.TextBlock" Then lbl = itm : SelectedHost = lbl.Text
                Next

                ' When the host sits under the "Domain/Host" root or under a parent whose tag
                ' contains "Scan Profiles", the host name is used as the domain. For example, a
                ' tag such as "Scan Profiles - Nightly" makes SelectedDomain equal SelectedHost.
                If String.Equals(SelectedDomain, "Domain/Host", StringComparison.InvariantCultureIgnoreCase) Then
                    SelectedDomain = SelectedHost
                End If
                If SelectedDomain.Contains("Scan Profiles") Then
                    SelectedDomain = SelectedHost
                End If
                ' On success the "LoadVMs" job is started and the node is kept in TreeParentNode
                ' before InsertLanguageAttributes runs with HostVMs; on failure
                ' HandleHostBindingFailure receives the same node and collection.
                If ADConnectionManager.GetBindingOptionsForHost(SelectedHost, False, Nothing) Then
                    objStatusUpdater.StartProcess(Nothing, "LoadVMs", Nothing)
                    TreeParentNode = ExpandedNode
                    InsertLanguageAttributes(ExpandedNode, HostVMs)
                Else
                    HandleHostBindingFailure(ExpandedNode, HostVMs)
                End If

            End If

        Catch ex As Exception

            ' Logged under the "VMSettingsReport" module name together with Err.Number.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message(), "VMSettingsReport", "ParentNode_Expanded")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    Private Sub btnAddHost_Click(ByVal a As Object, ByVal b As RoutedEventArgs)
        Try
            ' The emptiness check runs before Trim, so a name made only of spaces passes it and is
            ' stored as an empty string.
            If String.IsNullOrEmpty(addHostTextBox.Text) Then
                MsgBox("Enter a Host Name", MsgBoxStyle.Information, mVariables.GStr_MsgCap)
                Exit Sub
            End If
            AddHostName = addHostTextBox.Text.Trim()
            AddHostUserName = addAuthenticateComboBox.Text.ToString().Trim()
            AddHostPassword = addAuthenticatePasswordBox.Password
            AddHostLocalCredential = addNameUseCheckBox.IsChecked

            AddHostStoreProfile = AuthUseCheckBox.IsChecked
            ' The five AddHost* values are assigned first because the "AddHost" job reads them
            ' rather than taking arguments.
            objStatusUpdater.StartProcess(Nothing, "AddHost", Nothing)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "btnSav_Click")
        Finally
            addHostTextBox.Clear()
            addAuthenticateComboBox.Text = System.Environment.UserDomainName + "\" + System.Environment.UserName
            addAuthenticatePasswordBox.Clear()
            AuthUseCheckBox.IsChecked = True
            addNameUseCheckBox.IsChecked = True
        End Try


    End Sub


    ''' <summary>
    ''' Runs on both Checked and Unchecked. A ticked box disables the user, password and
    ''' store-profile inputs, and an unticked box enables them. A null IsChecked matches neither
    ''' branch, so bCheck stays False and the inputs are disabled.
    ''' </summary>
    Private Sub AuthUseCheckBox_Checked(ByVal a As Object, ByVal b As RoutedEventArgs) Handles addNameUseCheckBox.Unchecked, addNameUseCheckBox.Checked

        Try
            Dim bCheck As Boolean
            If addNameUseCheckBox.IsChecked Then
                bCheck = False
            ElseIf addNameUseCheckBox.IsChecked = False Then
                bCheck = True
            End If
            addAuthenticateComboBox.IsEnabled = bCheck
            addAuthenticatePasswordBox.IsEnabled = bCheck
            AuthUseCheckBox.IsEnabled = bCheck

        Catch ex As Exception

        End Try
    End Sub

    Public Sub LoadExistingProfiles(ByRef cboUserName As ComboBox)
        Dim itmIndex As Integer = 0
        Dim lstProfiles As New List(Of String)
        itmIndex = 0

        Try
            cboUserName.Items.Clear()
            lstProfiles = ProfileManagment.GetProfiles()


            For Each itm As String In lstProfiles
                cboUserName.Items.Add(itm)
            Next

            If cboUserName.Items.Count > 0 Then
                If Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name) Then

                    itmIndex = cboUserName.Items.IndexOf(Environment.UserDomainName + "\" + Environment.UserName)

                Else

                    itmIndex = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If
                If (itmIndex = -1) Then
                    If Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                        cboUserName.Items.Add(Environment.UserDomainName & "\" & Environment.UserName)
                    Else
                        cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                    End If
                End If
            Else
                If Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    cboUserName.Items.Add(Environment.UserDomainName & "\" & Environment.UserName)
                Else
                    cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                End If
            End If


            ' Both branches above add the current user when it is missing, so the IndexOf below
            ' finds it whenever no exception has occurred.
            If cboUserName.Items.Count > 0 Then
                Dim index As Integer = 0
                If Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name) Then

                    index = (cboUserName.Items.IndexOf(Environment.UserDomainName & "\" & Environment.UserName))

                Else

                    index = (cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name))
                End If
                cboUserName.SelectedIndex = index
            End If


        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Reportswindow", "LoadExistingProfiles")
        End Try
    End Sub

    Private Sub btnClosePopup_Click(ByVal a As Object, ByVal b As RoutedEventArgs)
        popup.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Each entry of iFyOIZ is keyed by the host title. Elements 1 and 2 of its value are passed as
    ''' strings and element 3 as a Boolean, while element 0 is not read here. The connection file is
    ''' rewritten after every host, and the tree is rebuilt from ConfiguredHosts once the loop
    ''' finishes. An exception ends the loop quietly, and hosts added before it stay in the table.
    ''' </summary>
    Private Sub btnHostExport_Click(ByVal a As Object, ByVal b As RoutedEventArgs)
        Dim title As String = ""
        Try
            If (iFyOIZ.Count = 0) Then
                MessageBox.Show("Select atleast one host to add", mVariables.gstrMsgCap, MessageBoxButton.OK, MessageBoxImage.Hand)
                Exit Sub
            End If

            For Each kvp As KeyValuePair(Of String, String()) In iFyOIZ
                title = kvp.Key
                Dim items As String() = kvp.Value
                ' Boolean.Parse accepts only "True" or "False" in any letter case, so a value such
                ' as "1" throws and ends the export.
                AddHostIntoConnectionTable(title, items(1).ToString(), items(2).ToString(), Boolean.Parse(items(3).ToString()), True)
                mGlob.WriteExistingConnection(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
            Next
            FillTreeViewNodes(ConfiguredHosts)

        Catch ex As Exception
        End Try
    End Sub


    Private Sub AuthComboBox_SelectionChanged(ByVal a As Object, ByVal b As SelectionChangedEventArgs)

    End Sub


    Private Sub LogInwindow_btnSubmit_Click(ByVal a As Object, ByVal b As RoutedEventArgs)
        popup.Visibility = System.Windows.Visibility.Collapsed
    End Sub


    Private Sub SwitchUserAuthCombo_SelectionChanged(ByVal a As Object, ByVal b As SelectionChangedEventArgs)
        Try
            ' Index 0 does nothing. Index 1 ticks a checkbox, which raises
            ' SwitchUserCheckBox_Checked. AddDomainOpened, set by btnAddDomain_Click, decides which
            ' checkbox is ticked.
            If SwitchUserAuthCombo.SelectedIndex = 0 Then Exit Sub
            If SwitchUserAuthCombo.SelectedIndex = 1 Then
                If AddDomainOpened Then
                    SwitchUserUseCheckBox.IsChecked = True
                Else
                    SwitchUserCredCheckBox.IsChecked = True
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Ignores selection changes while the tree is empty or when the selected item is
    ''' _dragStartAdditionNode. Otherwise it closes the open popups and runs NodeClicked on a
    ''' thread-pool task, so this handler returns at once.
    ''' </summary>
    Private Sub addTabNode_Selected(ByVal a As Object, ByVal b As RoutedPropertyChangedEventArgs(Of Object)) Handles trvModuleBrowser.SelectedItemChanged
        Try
            If trvModuleBrowser.Items.Count >= 1 And trvModuleBrowser.SelectedItem IsNot _dragStartAdditionNode Then

                b.Handled = True
                Dim tvSource As TreeView = New TreeView()
                ' SelectedItemChanged is raised by the TreeView itself, so the original source is
                ' the tree rather than an item.
                tvSource = CType(b.OriginalSource, TreeView)
                If popup.Visibility = Visibility.Visible Then
                    popup.Visibility = Visibility.Collapsed
                End If

                If HostswindowPopup.IsOpen = True Then
                    HostswindowPopup.IsOpen = False
                    ' StaysOpen is cleared so a popup that btnAddDomain_Click pinned open can
                    ' close normally again.
                    HostswindowPopup.StaysOpen = False
                End If
                If RWPopup.IsOpen = True Then
                    RWPopup.IsOpen = False
                    RWPopup.StaysOpen = False
                End If

                Dim t = New Task(Sub()
                                     NodeClicked(False, ReportDate, ReportStatus, True, tvSource)
                                 End Sub)
                t.Start()

            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

    Private Sub NewTab_Click(ByVal a As Object, ByVal b As RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Shared by both switch-user checkboxes, and runs only on Checked. The loading grid is cleared
    ''' before one new Loading control is inserted, so repeated ticks do not stack spinners, and the
    ''' content grid is hidden in its place.
    ''' </summary>
    Private Sub SwitchUserCheckBox_Checked(ByVal a As Object, ByVal b As RoutedEventArgs) Handles SwitchUserCredCheckBox.Checked, SwitchUserUseCheckBox.Checked
        Dim hostStates As New Dictionary(Of String, Boolean)
        Dim hostNames As New List(Of String)
        Dim t As Task
        Dim loadingControl As Hyper_V_Suite_Controls.Loading
        Try
            loadingControl = New Hyper_V_Suite_Controls.Loading()
            SwitchUserLoadingGrid.Children.Clear()
            SwitchUserLoadingGrid.Children.Insert(0, loadingControl)
            SwitchUserContentGrid.Visibility = Visibility.Collapsed
            SwitchUserLoadingGrid.Visibility = Visibility.Visible

            If SwitchUserCredCheckBox.IsChecked = True Then
                t = Task.Factory.StartNew(Sub()
                                          End Sub)
                t.ContinueWith(Sub(previousTask)
                               End Sub)
            ElseIf SwitchUserUseCheckBox.IsChecked = True Then
                t = Task.Factory.StartNew(Sub()
                                          End Sub)
                t.ContinueWith(Sub(previousTask)
                               End Sub)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub OpenOptionsPopup_Click(ByVal a As Object, ByVal b As RoutedEventArgs)
        OptionsPopup.IsOpen = True
    End Sub

    Private Sub OpenInfoPopup_Click(ByVal a As Object, ByVal b As RoutedEventArgs)
        InfoPopup.IsOpen = True
    End Sub


    ''' <summary>
    ''' Prepares the add-domain form: it records AddDomainOpened, hides the browser stack and
    ''' disables the switch-user combo. Profiles are loaded into addNameComboBox, and RWPopup is
    ''' opened with StaysOpen set so clicks outside it do not dismiss it.
    ''' </summary>
    Private Sub btnAddDomain_Click(ByVal a As Object, ByVal b As RoutedEventArgs)

        Try
            AddDomainOpened = True
            scanProfileNameTextBox.Clear()
            TvBrowserStack.Visibility = System.Windows.Visibility.Collapsed
            addNameCheckBox.IsChecked = True
            addAuthenticateTextBox.Clear()
            scanProfileNameTextBox.Focus()
            SwitchUserAuthCombo.IsEnabled = False

            LoadExistingProfiles(addNameComboBox)
            RWPopup.IsOpen = True
            RWPopup.StaysOpen = True
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Reportswindow", "btnAddDomain_Click")
        End Try

    End Sub

    ''' <summary>
    ''' Toggles the add-host panel. When opening, ticking addNameUseCheckBox runs the handler above
    ''' and disables the credential inputs. Index 0 in the switch-user combo is a value its
    ''' SelectionChanged handler ignores, and the profile list is reloaded each time.
    ''' </summary>
    Private Sub btnAddhostPropertyTab1_Click(ByVal a As Object, ByVal b As RoutedEventArgs)
        If popup.Visibility = Visibility.Collapsed Then
            popup.Visibility = System.Windows.Visibility.Visible
            addHostTextBox.Focus()
            addNameUseCheckBox.IsChecked = True
            SwitchUserAuthCombo.SelectedIndex = 0
            LoadExistingProfiles(addAuthenticateComboBox)

            popup.Visibility = System.Windows.Visibility.Visible
        ElseIf popup.Visibility = Visibility.Visible Then
            popup.Visibility = System.Windows.Visibility.Collapsed

        End If


    End Sub

End Class
