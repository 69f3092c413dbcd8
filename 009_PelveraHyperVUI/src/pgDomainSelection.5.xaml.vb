' Builds and manages a tree of hosts under one root item and keeps the host, credential and VM
' dictionaries in step with the check boxes in that tree. FillTreeviewNodes rebuilds the host rows
' from a name-to-domain dictionary, or shows an "add host" link when the dictionary is empty. Each
' host row's check box and delete button then drive Host_Checked, Host_Unchecked and
' btnDeleteHost_Click, which add or drop entries keyed by host name in Hostlist, HostsDomain and
' HostsCredentials. The add-host form copies its values into module-level variables before
' starting the "AddHost" step through objStatusUpdater. Two flags, blnIsHostCheckSetByVMs and
' DisableParentCheckEvent, stop a host check box and its VM check boxes from setting each other in
' an endless loop.
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.mConstants
Imports Hyper_V_Suite_Common.mVariables

Imports System.Management.Automation
Imports System.Windows.Interop
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Windows.Input


Imports Hyper_V_Suite_Common

Partial Public Class pgDomainSelection
    Inherits Page

    ''' <summary>
    ''' Private dictionary to store added and deleted Hosts
    ''' </summary>
    ''' <remarks></remarks>
    Private dic_HostList As Dictionary(Of String, String)

    ''' <summary>
    ''' Dictionary containing shared information regarding Hosts and the Virtual Machines selected in each Host
    ''' </summary>
    ''' <remarks></remarks>
    Private HostsVMs As Dictionary(Of String, String())

    ''' <summary>
    ''' Variable to ensure whether Edit mode is OFF to Reset Username and Password.
    ''' </summary>
    ''' <remarks></remarks>
    Private blnIsInEdit As Boolean

    ''' <summary>
    ''' Variable to store the System Name currently selected for Add/Modify
    ''' </summary>
    ''' <remarks></remarks>
    Private SystemName As String

    ''' <summary>
    ''' Variable to store the Password currently selected for Add/Modify
    ''' </summary>
    ''' <remarks></remarks>
    Private Passwords As String

    ''' <summary>
    ''' Variable to store the Use system credentials selected for Add/Modify
    ''' </summary>
    ''' <remarks></remarks>
    Private UseCredential As Boolean

    ''' <summary>
    ''' Variable to verify whether to Validate Credentials check box while Add/Modify
    ''' </summary>
    ''' <remarks></remarks>
    Private blnValidateCredentials As Boolean

    ''' <summary>
    ''' Variable to know whether the Host check box was set from the check boxes of its VMs
    ''' </summary>
    ''' <remarks></remarks>
    Private blnIsHostCheckSetByVMs As Boolean

    ''' <summary>
    ''' Variable to ensure the Checked event is called/disabled when clicking on top node while checking/unchecking all Host Nodes..
    ''' </summary>
    ''' <remarks></remarks>
    Private DisableParentCheckEvent As Boolean

    ''' <summary>
    ''' Variable to store the New Domain State
    ''' </summary>
    ''' <remarks></remarks>
    Private blnIsNewDomain As Boolean

    ''' <summary>
    ''' Variable to know whether a Domain is being edited
    ''' </summary>
    ''' <remarks></remarks>
    Private blnIsDomainInEdit As Boolean






#Region "Treeview Methods"

    '''' <summary>
    '''' Used for deleting Host entries from the Domain
    '''' </summary>
    '''' <param name="sender"></param>
    '''' <param name="e"></param>
    '''' <remarks></remarks>
    Private Sub btnDeleteHost_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Finds the host row whose check box text matches the button's Tag, ignoring case, and
        ' after a Yes answer removes the row and every record kept under that host name.
        Try
            Dim nodeName As String
            Dim boolIsfound As Boolean = False
            Dim nodeToDelete As TreeViewItem = Nothing

            Dim btn As Button = CType(sender, Button)

            ' FillTreeviewNodes puts the host key in both the button Tag and the check box
            ' Content, so this name matches exactly one row.
            nodeName = CStr(btn.Tag)

            ' Get the parent treeconde i.e., Domain name and iterate throuch the tree items for the match found
            Dim node As TreeViewItem = CType(tvwConfiguredHost.Items(0), TreeViewItem)

            ' Only rows directly under the root item are searched, because host rows are always
            ' inserted there.
            For Each item As Object In node.Items

                Dim stkpnl As StackPanel = DirectCast(item.Header, StackPanel)


                ' Index 1 is the check box because FillTreeviewNodes adds the computer image
                ' first, at index 0.
                Dim chk As CheckBox = DirectCast(stkpnl.Children(1), CheckBox)


                ' With AndAlso, the confirmation box appears only for the matching row. If the
                ' user answers No, boolIsfound stays False and nothing is removed.
                If String.Equals(nodeName, chk.Content, StringComparison.InvariantCultureIgnoreCase) AndAlso MessageBox.Show("Do you want to delete '" & nodeName & "' from the list?", GStr_MsgCap, MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                    boolIsfound = True
                    nodeToDelete = CType(item, TreeViewItem)
                End If
            Next

            If boolIsfound Then

                ' The tree row goes first, then the stored entry, then the dictionaries.
                ' Dictionary.Remove returns False for a missing key instead of throwing, so a host
                ' that was never checked can still be deleted.
                node.Items.Remove(nodeToDelete)
                DeleteHostEntry(nodeName)

                ' Entries made by Host_Checked for this host are dropped as well.
                Hostlist.Remove(nodeName)
                HostsDomain.Remove(nodeName)
                HostsCredentials.Remove(nodeName)
                dic_HostList.Remove(nodeName)
                ' Once the last host row is gone, the tree is rebuilt from dic_HostList, which no
                ' longer holds this name. If dic_HostList is empty, that rebuild shows the "Click
                ' here to Add Host..." link.
                If node.Items.Count = 0 Then
                    FillTreeviewNodes(dic_HostList)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "CollectorTask", "btnDeleteHost_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Used to generate Domain and Host nodes manually
    ''' </summary>
    ''' <param name="v_Hostitems"></param>
    ''' <remarks></remarks>
    Private Sub FillTreeviewNodes(ByVal v_Hostitems As Dictionary(Of String, String))

        ' Create the domain node
        Dim TVIDomain As TreeViewItem = Nothing
        Dim TVIHosts As TreeViewItem = Nothing

        ' The tree must already contain its root item at index 0; all host rows and the
        ' placeholder hang under it.
        Dim node As TreeViewItem = CType(tvwConfiguredHost.Items(0), TreeViewItem)

        Dim stkpnlHosts As New StackPanel
        Dim blnNewDomain As Boolean = False

        Try

            ' Clearing first makes each call a full rebuild, so calling it again never leaves
            ' duplicate rows.
            node.Items.Clear()

            If v_Hostitems.Count > 0 Then
                ' The handler is attached at tree level, so it receives Expanded events that
                ' bubble up from any host item.
                tvwConfiguredHost.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentNode_Expanded))

                ' Each pair becomes one row: the key is the host name shown and the value is kept
                ' as that host's domain name.
                For Each hostname As KeyValuePair(Of String, String) In v_Hostitems

                    stkpnlHosts = New StackPanel

                    stkpnlHosts.Orientation = Orientation.Horizontal
                    ' The fixed 15-pixel height matches the image and check box heights set below,
                    ' so rows line up.
                    stkpnlHosts.Height = 15
                    stkpnlHosts.Width = 150

                    '' Create the Host node
                    Dim btnDeleteHost As New Button
                    Dim pathDeleteHost As New Path
                    ' Vector glyph for the delete button, scaled uniformly to 10 pixels wide and
                    ' filled red.
                    pathDeleteHost.Data = Geometry.Parse("F1M54.0573,47.8776L38.1771,31.9974 54.0547,16.1198C55.7604,14.4141 55.7604,11.6511 54.0573,9.94531 52.3516,8.23962 49.5859,8.23962 47.8802,9.94531L32.0026,25.8229 16.1224,9.94531C14.4167,8.23962 11.6511,8.23962 9.94794,9.94531 8.24219,11.6511 8.24219,14.4141 9.94794,16.1198L25.8255,32 9.94794,47.8776C8.24219,49.5834 8.24219,52.3477 9.94794,54.0534 11.6511,55.7572 14.4167,55.7585 16.1224,54.0534L32.0026,38.1745 47.8802,54.0534C49.5859,55.7585 52.3516,55.7572 54.0573,54.0534 55.7604,52.3477 55.763,49.5834 54.0573,47.8776z")
                    pathDeleteHost.Stretch = Stretch.Uniform
                    pathDeleteHost.Fill = Brushes.Red
                    pathDeleteHost.Width = 10
                    btnDeleteHost.Cursor = Cursors.Hand
                    btnDeleteHost.Background = Brushes.Transparent
                    btnDeleteHost.BorderBrush = Brushes.Transparent
                    ' Hidden rather than Collapsed keeps the button's space reserved, so the row
                    ' width does not shift when the button is shown.
                    btnDeleteHost.Visibility = System.Windows.Visibility.Hidden

                    Dim chkHostName As New CheckBox
                    ' Both handlers go on the same box. Each one checks IsChecked itself, so only
                    ' the matching branch does any work.
                    AddHandler chkHostName.Checked, AddressOf Host_Checked
                    AddHandler chkHostName.Unchecked, AddressOf Host_Unchecked
                    chkHostName.Height = 15
                    chkHostName.Width = 110
                    ' Host_Checked, Host_Unchecked and btnDeleteHost_Click all read the host name
                    ' back from this Content.
                    chkHostName.Content = hostname.Key

                    ' Assign Delete button content and delegates
                    btnDeleteHost.Content = pathDeleteHost
                    btnDeleteHost.Tag = hostname.Key
                    AddHandler btnDeleteHost.Click, AddressOf btnDeleteHost_Click

                    ' Add Checkbox and Delete button to the stackPanel
                    chkHostName.Margin = New Thickness(5, 0, 0, 0)
                    ' Host_Checked records this Tag in HostsDomain as the host's domain name.
                    chkHostName.Tag = hostname.Value

                    Dim imgComputer As New Image()
                    imgComputer.Source = New BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                    imgComputer.Height = 15
                    ' The order of adding children is a contract: image at 0, check box at 1,
                    ' delete button at 2. btnDeleteHost_Click and CheckOrUncheckVMs read
                    ' Children(1) as the check box.
                    stkpnlHosts.Children.Add(imgComputer)

                    stkpnlHosts.Children.Add(chkHostName)
                    stkpnlHosts.Children.Add(btnDeleteHost)

                    ' Add Mouse hover events
                    AddHandler stkpnlHosts.MouseEnter, AddressOf MouseEnterTreeView
                    AddHandler stkpnlHosts.MouseLeave, AddressOf MouseLeaveTreeView

                    ' Create nodes and add to the parent node

                    TVIDomain = New TreeViewItem
                    ' TVIDomain is the host row despite its name. The empty TVIHosts child gives
                    ' the row an expand arrow before any VMs are loaded.
                    TVIHosts = New TreeViewItem
                    TVIDomain.Header = stkpnlHosts
                    TVIDomain.Visibility = System.Windows.Visibility.Visible
                    ' "HOST" marks a real host row, in contrast to the "NoHost" tag on the
                    ' placeholder.
                    TVIDomain.Tag = "HOST"
                    TVIDomain.Items.Add(TVIHosts)
                    TVIDomain.Margin = New Thickness(4)

                    ' Inserting at index 0 reverses the dictionary order on screen: hosts A, B, C
                    ' are listed as C, B, A.
                    node.Items.Insert(0, TVIDomain)
                    stkpnlHosts = Nothing
                Next
            Else

                ' Empty input shows a single link row instead of host rows, inviting the user to
                ' add the first host.
                stkpnlHosts = New StackPanel

                stkpnlHosts.Orientation = Orientation.Horizontal


                Dim btnAddHostButton As New Button

                ' FindResource throws if "PlainButtonStyle" cannot be found. The Catch below then
                ' logs the error and the placeholder is not added.
                btnAddHostButton.Style = DirectCast(FindResource("PlainButtonStyle"), Style)
                btnAddHostButton.Background = Brushes.Transparent
                btnAddHostButton.Cursor = Cursors.Hand
                btnAddHostButton.BorderBrush = Brushes.Transparent

                Dim txtblkhost As New TextBlock
                txtblkhost.Text = "Click here to Add Host..."
                txtblkhost.TextDecorations = TextDecorations.Underline
                txtblkhost.Foreground = Brushes.Blue

                btnAddHostButton.Content = txtblkhost

                ' The link opens the same add-host form as btnAddHost_Click.
                AddHandler btnAddHostButton.Click, AddressOf btnAddHost_Click

                stkpnlHosts.Children.Add(btnAddHostButton)

                TVIHosts = New TreeViewItem
                TVIHosts.Header = stkpnlHosts
                TVIHosts.Tag = "NoHost"
                TVIHosts.Margin = New Thickness(4)
                node.Items.Add(TVIHosts)

                ' The root is expanded so the link is visible without a click.
                node.IsExpanded = True

            End If

            ' The tree is published after every rebuild, including the placeholder case.
            mGlob.ReportTreeView = tvwConfiguredHost
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "FillTreeviewNodes")
        End Try
    End Sub


    '''' <summary>
    '''' Shows the Add host controls
    '''' </summary>
    '''' <param name="sender"></param>
    '''' <param name="e"></param>
    '''' <remarks></remarks>
    Private Sub btnAddHost_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            ' Setting Hidden before Visible forces a real property change even when the expander
            ' is already showing, since setting a dependency property to its current value raises
            ' no change.
            expAdv.Visibility = System.Windows.Visibility.Hidden
            expAdv.Visibility = System.Windows.Visibility.Visible

            ' Checking the box raises its Checked handlers only if it was unchecked before. Those
            ' handlers disable the credential fields and reload the profiles.
            chkMaincred.IsChecked = True
            LoadExistingProfiles(cmbHostsCred)

            ctrlServerName.Focus()

        Catch ex As Exception

        End Try
    End Sub

    '''' <summary>
    '''' Shows the Add domain popup
    '''' </summary>
    '''' <param name="sender"></param>
    '''' <param name="e"></param>
    '''' <remarks></remarks>
    Private Sub btnAddDomain_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The two flags mark a new domain rather than an edit; cboProfiles_SelectionChanged reads
        ' blnIsNewDomain to choose which radio button to set.
        Try

            blnIsDomainInEdit = False
            blnIsNewDomain = True
            txtDomain.Clear()
            expAdvanced.Visibility = System.Windows.Visibility.Hidden
            chkMainDomaincred.IsChecked = True
            txtDomainName.Text = ""
            txtDomain.Focus()
            cmbProfiles.IsEnabled = False
            LoadExistingProfiles(cboDomains)

            'Open the Popup
            popAddDomain.IsOpen = True
            ' StaysOpen keeps the popup open when the user clicks elsewhere. Host_Checked and
            ' Host_Unchecked close it when a host check box changes.
            popAddDomain.StaysOpen = True

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnAddDomain_Click")
        End Try
    End Sub

    '''' <summary>
    '''' Clicking Ok button of AddServer Popup
    '''' </summary>
    '''' <param name="sender"></param>
    '''' <param name="e"></param>
    '''' <remarks></remarks>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            Try


                ' Exit Sub still runs the Finally block, so the form is reset even when no name
                ' was entered.
                If String.IsNullOrEmpty(ctrlServerName.Text) Then
                    MsgBox("Enter a Host Name", MsgBoxStyle.Information, GStr_MsgCap)
                    Exit Sub
                End If

                ' Trimming means " hv01 " is stored as "hv01", which is the name the "AddHost"
                ' step receives.
                SystemName = ctrlServerName.Text.Trim()

                HostUserName = cmbHostsCred.Text.ToString().Trim()
                ' The password is kept exactly as typed.
                Passwords = ctrlHostPassword.Password
                UseCredential = CBool(chkMaincred.IsChecked)
                blnValidateCredentials = CBool(chkValidateAddHostCred.IsChecked)
                ' The "AddHost" step reads these values under its own names, and checks the
                ' credentials as the context (ValidateContextDetails).
                HostName = SystemName
                HostPassword = Passwords
                IsLocalCredentials = UseCredential
                IsUseHostCred = blnValidateCredentials
                UseCurrentContext = UseCredential
                strContextUser = HostUserName
                strContextPassword = Passwords

                Me.objStatusUpdater.StartProcess(Nothing, "AddHost", Nothing)

            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnSav_Click")
            End Try
        Finally
            If Not blnIsInEdit Then
                ctrlServerName.Clear()
                cmbHostsCred.Text = Environment.UserDomainName + "\" + Environment.UserName
                ctrlHostPassword.Clear()
                chkMaincred.IsChecked = True
            End If

            ' Credential validation is turned back on after every OK, whether or not the form is
            ' in edit mode.
            chkValidateAddHostCred.IsChecked = True

        End Try

    End Sub

    '''' <summary>
    '''' Clicking Cancel in AddServer popup
    '''' </summary>
    '''' <param name="sender"></param>
    '''' <param name="e"></param>
    '''' <remarks></remarks>
    Private Sub btncancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Only hides the form; the values typed stay in the fields until the next OK or reset.
        expAdv.Visibility = System.Windows.Visibility.Hidden
    End Sub

    '''' <summary>
    '''' Clicking Cancel button of Add Domain/Host controls on the popup
    '''' </summary>
    '''' <param name="sender"></param>
    '''' <param name="e"></param>
    '''' <remarks></remarks>
    Private Sub btnCloseHost_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        expAdv.Visibility = System.Windows.Visibility.Hidden
    End Sub

    Private Sub btnCollapse_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub

    '''' <summary>
    '''' Check/Uncheck the Credentials Controls in the popup
    '''' </summary>
    '''' <param name="sender"></param>
    '''' <param name="e"></param>
    '''' <remarks></remarks>
    Private Sub chkMaincred_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkMaincred.Checked
        ' The box is already checked here, so setting it again raises no second Checked event.
        chkMaincred.IsChecked = True

        ' Resets the profile list to its first entry whenever system credentials are chosen.
        cmbProfiles.SelectedIndex = 0
        'Load Credentials 
        LoadExistingProfiles(cmbHostsCred)

        expAdv.Visibility = System.Windows.Visibility.Visible

    End Sub


    ''' <summary>
    ''' Index 0 changes nothing. Index 1 selects the domain-user option for a new domain and the
    ''' current-user option otherwise.
    ''' </summary>
    Private Sub cboProfiles_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            If cmbProfiles.SelectedIndex = 0 Then

            ElseIf cmbProfiles.SelectedIndex = 1 Then

                If blnIsNewDomain Then
                    rbToDomainUser.IsChecked = True
                Else
                    rbToCurrentUser.IsChecked = True
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub
    '''' <summary>
    '''' Load existing credentials.
    '''' </summary>
    '''' <remarks></remarks>
    Public Sub LoadExistingProfiles(ByRef cboUserName As System.Windows.Controls.ComboBox)

        Dim dropDownList As New List(Of String)
        Dim defaultValue As Integer = 0

        Try


            ' Clearing first lets the form call this repeatedly without duplicating entries.
            cboUserName.Items.Clear()

            'Retrieves all the user profiles existing in the Config file.
            dropDownList = ProfileManagment.GetProfiles()

            'item added with help of a generic list
            For Each profile As String In dropDownList
                cboUserName.Items.Add(profile)
            Next
            ' IndexOf uses exact, case-sensitive string equality. For example, with profiles
            ' ["CORP\admin"], an empty setting and current user CORP\bob, IndexOf gives -1,
            ' CORP\bob is appended and index 1 is selected.
            If cboUserName.Items.Count > 0 Then
                If ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    defaultValue = cboUserName.Items.IndexOf(Environment.UserDomainName + "\" + Environment.UserName)
                Else
                    defaultValue = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If
                If defaultValue = -1 Then
                    If ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                        cboUserName.Items.Add(Environment.UserDomainName + "\" + Environment.UserName)
                    Else
                        cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                    End If
                End If
            Else
                If ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    cboUserName.Items.Add(Environment.UserDomainName + "\" + Environment.UserName)
                Else
                    cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                End If
            End If
            ' By this point the list always holds at least the default user, because both branches
            ' above add it when it is missing.
            If cboUserName.Items.Count > 0 Then
                Dim selecteditemIndex As Integer = 0
                If ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    selecteditemIndex = cboUserName.Items.IndexOf(Environment.UserDomainName + "\" + Environment.UserName)
                Else
                    selecteditemIndex = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If
                cboUserName.SelectedIndex = selecteditemIndex
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadExistingProfiles")
        End Try
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked. The user, password and validate fields are enabled only
    ''' while system credentials are not in use.
    ''' </summary>
    Private Sub chkMaincred_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkMaincred.Unchecked, chkMaincred.Checked

        Try

            Dim unchEnabled As Boolean

            ' IsChecked is nullable. An indeterminate value (Nothing) fails both tests, so
            ' unchEnabled stays False and the fields stay disabled.
            If chkMaincred.IsChecked Then
                unchEnabled = False
            ElseIf chkMaincred.IsChecked = False Then
                unchEnabled = True
            End If

            cmbHostsCred.IsEnabled = unchEnabled
            ctrlHostPassword.IsEnabled = unchEnabled
            chkValidateAddHostCred.IsEnabled = unchEnabled

        Catch ex As Exception

        End Try

    End Sub

    '''' <summary>
    '''' Managing VMs upon checking / unchecking Hosts
    '''' </summary>
    '''' <param name="sender"></param>
    '''' <param name="e"></param>
    '''' <remarks></remarks>
    Private Sub Host_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Records a checked host and loads its binding credentials once, then applies the host's
        ' state to its VM check boxes.
        Dim chkBox As New CheckBox

        Dim hostIp As String = String.Empty
        Dim domainName As String = String.Empty

        chkBox = CType(e.OriginalSource, CheckBox)
        hostIp = chkBox.Content

        ' The Tag holds the domain name that FillTreeviewNodes set from the dictionary value.
        domainName = chkBox.Tag


        Try

            ' Only the True case is handled, because this handler is attached to Checked events.
            Select Case chkBox.IsChecked

                Case True

                    ' The ContainsKey guards stop Add from throwing ArgumentException when a host
                    ' is checked again.
                    If Not (Hostlist.ContainsKey(CStr(chkBox.Content))) Then
                        Hostlist.Add(hostIp, "")

                    End If

                    If Not (HostsDomain.ContainsKey(hostIp)) Then

                        HostsDomain.Add(hostIp, domainName)

                    End If

                    ' Any change to a host selection closes the add-host form and both popups, so
                    ' no half-finished edit stays open over a new selection.
                    If expAdv.Visibility = Visibility.Visible Then
                        expAdv.Visibility = System.Windows.Visibility.Hidden
                        btnOk.Text = ">"
                        btnCancel.Text = ">"
                    End If

                    If popEditHost.IsOpen Then
                        popEditHost.IsOpen = False
                        popEditHost.StaysOpen = False
                    End If

                    If popAddDomain.IsOpen Then
                        popAddDomain.IsOpen = False
                        popAddDomain.StaysOpen = False
                    End If

                    ' Credentials are fetched only while the host has no cached entry;
                    ' Host_Unchecked removes the entry so the next check fetches them again.
                    If Not HostsCredentials.ContainsKey(hostIp) Then

                        ' The wait cursor covers the directory lookup and is cleared on both the
                        ' normal path and in Catch.
                        Mouse.OverrideCursor = Cursors.Wait

                        Dim hostName As String = hostIp
                        Dim isAdcredAlreadyvalidated As Boolean = False

                        ' If no binding options are found, no entry is cached, so the lookup is
                        ' tried again the next time the host is checked.
                        If ADConnectionManager.GetBindingOptionsForHost(hostName, isAdcredAlreadyvalidated, Nothing) Then

                            ADConnectionManager.GetBindingCredentials(hostIp, Username, Password, IsLocalCredential)

                            ADConnectionManager.IsLocalBinding = CBool(IsLocalCredential)

                            ' Stored as user, password and local flag joined by "|". For example,
                            ' user CORP\svc with local flag False gives "CORP\svc|…|False".
                            HostsCredentials.Add(hostIp, Username + "|" + Password + "|" + IsLocalCredential.ToString())

                        End If

                        Mouse.OverrideCursor = Nothing

                    End If


                    ' Going up two Parents leads from the check box to its StackPanel and then to
                    ' the host TreeViewItem, which owns the VM rows.
                    CheckOrUncheckVMs(e.OriginalSource.Parent.Parent, CBool(chkBox.IsChecked))
            End Select


        Catch ex As Exception
            Mouse.OverrideCursor = Nothing
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "Host_Checked")

        End Try

    End Sub

    Private Sub Host_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim chkBox As New CheckBox
        Dim hostIp As String = String.Empty
        Dim domainName As String = String.Empty

        chkBox = CType(e.OriginalSource, CheckBox)
        hostIp = chkBox.Content
        domainName = chkBox.Tag

        ' HostsDomain keeps its entry on uncheck, so a later check leaves the domain recorded
        ' first in place.
        If chkBox.IsChecked = False Then
            If Hostlist.ContainsKey(CStr(chkBox.Content)) Then
                Hostlist.Remove(hostIp)
            End If

            If expAdv.Visibility = Visibility.Visible Then
                expAdv.Visibility = System.Windows.Visibility.Hidden
                btnOk.Text = ">"
                btnCancel.Text = ">"
            End If

            If popEditHost.IsOpen Then
                popEditHost.IsOpen = False
                popEditHost.StaysOpen = False
            End If

            If popAddDomain.IsOpen Then
                popAddDomain.IsOpen = False
                popAddDomain.StaysOpen = False
            End If

            ' Removing the cached credentials makes the next check fetch fresh ones.
            If HostsCredentials.ContainsKey(hostIp) Then
                HostsCredentials.Remove(hostIp)
            End If

            CheckOrUncheckVMs(e.OriginalSource.Parent.Parent, CBool(chkBox.IsChecked))
        End If

    End Sub


    '''' <summary>
    '''' Method to Check/Uncheck the VMs within the selected TreeView Node
    '''' </summary>
    '''' <param name="node"></param>
    '''' <param name="Check"></param>
    '''' <param name="IsParentNode"></param>
    '''' <remarks></remarks>
    Private Sub CheckOrUncheckVMs(ByVal node As TreeViewItem, ByVal Check As Boolean, Optional ByVal IsParentNode As Boolean = False)

        ' Despite its name, the flag ends True only when every VM is checked; the first unchecked
        ' VM sets it False.
        Dim boolIsAllVMSAreNotSelected As Boolean = True

        Try

            ' This path recomputes the host box from its VMs. For example, with 3 VMs of which 2
            ' are checked, the result is False and the host box is unchecked.
            If IsParentNode Then
                ' While the host is pushing its state down to the VMs, the VM change events return
                ' here and do not recompute the host mid-loop.
                If DisableParentCheckEvent Then Return

                For Each VM As Object In node.Items

                    Dim stkPanel As StackPanel = DirectCast(VM.Header, StackPanel)
                    ' VM rows keep their check box at index 0, while host rows keep it at index 1.
                    Dim chkbox As CheckBox = DirectCast(stkPanel.Children(0), CheckBox)

                    If chkbox.IsChecked Then
                        Continue For
                    Else
                        boolIsAllVMSAreNotSelected = False
                    End If
                Next

                Dim stkPanelTitle As StackPanel = DirectCast(node.Header, StackPanel)
                Dim chkboxTitle As CheckBox = DirectCast(stkPanelTitle.Children(1), CheckBox)
                ' Set before changing the host box, so the host handler that fires next can tell
                ' the change came from the VMs.
                blnIsHostCheckSetByVMs = True
                chkboxTitle.IsChecked = boolIsAllVMSAreNotSelected
            Else
                ' When the VMs unchecked the host, the push is skipped, so the VMs that are still
                ' checked keep their state. The flag is cleared so the next user click on the host
                ' behaves normally.
                If blnIsHostCheckSetByVMs Then
                    blnIsHostCheckSetByVMs = False
                    Dim stkPanelHostTitle As StackPanel = DirectCast(node.Header, StackPanel)
                    Dim chkboxHostTitle As CheckBox = DirectCast(stkPanelHostTitle.Children(1), CheckBox)

                    If chkboxHostTitle.IsChecked Then
                        For Each VM As Object In node.Items
                            DisableParentCheckEvent = True

                            Dim stkPanel As StackPanel = DirectCast(VM.Header, StackPanel)
                            Dim chkbox As CheckBox = DirectCast(stkPanel.Children(0), CheckBox)
                            chkbox.IsChecked = Check
                        Next

                        DisableParentCheckEvent = False
                    End If
                Else
                    ' A direct user click on the host sets every VM to the host's new state, with
                    ' parent recomputation held off until the loop ends.
                    For Each VM As Object In node.Items
                        DisableParentCheckEvent = True

                        Dim stkPanel As StackPanel = DirectCast(VM.Header, StackPanel)
                        Dim chkbox As CheckBox = DirectCast(stkPanel.Children(0), CheckBox)
                        chkbox.IsChecked = Check
                    Next

                    DisableParentCheckEvent = False
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CheckOrUncheckVMs")
        End Try
    End Sub


    ''' <summary>
    ''' Adds an entry to HostsVMs, keyed by the check box text and holding the string array from its
    ''' Tag, once and only while the box is checked.
    ''' </summary>
    Private Sub VMCheckedevent(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim chkBox As New CheckBox

        Dim hostCheckedName As String = String.Empty
        Dim vmsList() As String

        chkBox = CType(e.OriginalSource, CheckBox)
        hostCheckedName = chkBox.Content

        vmsList = CType(chkBox.Tag, String())

        Try

            If (chkBox.IsChecked) Then
                If Not (HostsVMs.ContainsKey(hostCheckedName)) Then
                    HostsVMs.Add(hostCheckedName, vmsList)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "WDomainSelection", "Host_Checked")
        End Try
    End Sub

    Private Sub VMUnCheckedevent(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim chkBox As New CheckBox

        Dim hostUncheckedName As String = String.Empty
        Dim vmList() As String
        chkBox = CType(e.OriginalSource, CheckBox)
        hostUncheckedName = chkBox.Content

        vmList = CType(chkBox.Tag, String())

        Try

            ' Removes the entry on uncheck; exceptions are swallowed, so a failure leaves HostsVMs
            ' unchanged without a log entry.
            If (chkBox.IsChecked = False) Then
                If HostsVMs.ContainsKey(hostUncheckedName) Then
                    HostsVMs.Remove(hostUncheckedName)
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub


#End Region

End Class
