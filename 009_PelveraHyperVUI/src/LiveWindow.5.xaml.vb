' Lets the user add Hyper-V hosts to the saved connection list for the live window, either by
' typing a host with credentials in a popup or by picking hosts from a tree of domains. Typed
' hosts go from btnSav_Click to ValidateHostConnection on a worker thread, and from there to
' AddHostIntoConnectionTable, which updates profiles, the connection table, the database and
' ConfiguredHostlist. Browsed hosts are recorded by the checkbox handlers in objSelectedHosts, and
' btnAddHost_Click sends each one through the same AddHostIntoConnectionTable path. Expanding a
' domain node in the tree starts a background enumeration chosen by
' ADConnectionManager.EnumerationMode. Background code touches controls only through the
' Dispatcher.
Imports System.Windows
Imports System.IO
Imports System.Xml
Imports System.Windows.Controls
Imports System.Security
Imports Hyper_V_Suite_Controls
Imports Hyper_V_Suite_Common
Imports System.DirectoryServices
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows.Input

Partial Public Class LiveWindow
    Inherits Window


#Region "Declaration"

    ''' <summary>
    ''' Copied from the password box in btnSav_Click so that the worker thread can read it without
    ''' touching the control.
    ''' </summary>
    Private strHostPassword As String
    ''' <summary>
    ''' Values of the "connect as" and local-credential checkboxes, captured on the UI thread before
    ''' validation starts.
    ''' </summary>
    Private bIsSaveCredencial, bIsLocalCredential As Boolean
    ''' <summary>
    ''' _ADloginCredencial maps a domain name to {login, login, allow-all-domain flag} and is filled
    ''' under SyncLock from worker threads. objSelectedHosts maps a host name to its detail array
    ''' and is filled by the host checkboxes and read by btnAddHost_Click.
    ''' </summary>
    Private _ADloginCredencial, objSelectedHosts As New Dictionary(Of String, String())
    ''' <summary>
    ''' The tree item most recently expanded, set in ParentHost_Expanded.
    ''' </summary>
    Private objSelectedNode As TreeViewItem
    ''' <summary>
    ''' Cleared when the Active Directory option is chosen.
    ''' </summary>
    Private bReadOnly As Boolean
#End Region

#Region "Live Monitor Configuration"

    ''' <summary>
    ''' Reads the popup fields into the shared fields and then validates on a background task, so
    ''' that the window stays responsive while the host is contacted. The fields must be assigned
    ''' before the task starts, because ValidateHostConnection reads them rather than the controls.
    ''' </summary>
    Private Sub btnSav_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Hides any error left from an earlier attempt. It is shown again only if the host
            ' name is empty.
            pnlOKCancel.Visibility = Visibility.Hidden
            If String.IsNullOrEmpty(txthostName.Text) Then
                pnlOKCancel.Visibility = Visibility.Visible
                txtError.Text = "Enter a Host Name."
                Exit Sub
            End If

            ' An all-space host name passes the empty check above and becomes an empty string
            ' here.
            hostname = txthostName.Text.Trim()
            UserName = cmbUserName.Text.ToString().Trim()
            strHostPassword = txtpassword.Password
            bIsSaveCredencial = CBool(chkConnectas.IsChecked)
            bIsLocalCredential = CBool(chkLocalCredential.IsChecked)

            lblProgMsg.Text = String.Concat("Validating Host '", hostname, "'")
            pnlProgress.Visibility = Visibility.Visible
            btnConfigSave.IsEnabled = False
            ' The task is not awaited. btnConfigSave stays disabled until ValidateHostConnection
            ' either re-enables it or closes the panel.
            Dim objtask As Task = Task.Factory.StartNew(AddressOf ValidateHostConnection)

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnSav_Click")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. Validation failure, an unreachable host and an exception each
    ''' lead to a different UI update, and each update is marshalled back with Dispatcher.Invoke
    ''' because WPF controls belong to the UI thread.
    ''' </summary>
    Private Sub ValidateHostConnection()
        Dim strErrorMessage As String
        strErrorMessage = String.Empty
        Try
            ' When ValidateContextDetails returns False, strErrorMessage holds the text shown in
            ' the popup. It can still be String.Empty if that method caught an exception.
            If ValidateContextDetails(strErrorMessage) Then
                If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(hostname, UserName, strHostPassword, "", bIsSaveCredencial) Then
                    'Add the mode and Host details into XML 
                    AddHostIntoConnectionTable(hostname, UserName, strHostPassword, bIsSaveCredencial, bIsLocalCredential)
                    mGlob.WriteExistingConnection(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
                    ' Invoke blocks this worker until the UI thread has run the call, so the panel
                    ' is closed only after the XML file has been written.
                    Dispatcher.Invoke(AddressOf CloseHostCOnfigPanel)
                Else
                    Dispatcher.Invoke(AddressOf DisplayErrorLayer)
                End If
            Else
                ' Restores the popup for another try: the error is shown, the progress panel is
                ' hidden and saving is allowed again.
                Dispatcher.Invoke(Sub()
                                      pnlOKCancel.Visibility = Visibility.Visible
                                      txtError.Text = strErrorMessage
                                      pnlProgress.Visibility = Visibility.Hidden
                                      btnConfigSave.IsEnabled = True
                                  End Sub)
            End If
        Catch ex As Exception
            ' An exception here is logged, the progress panel is hidden and the save button is
            ' enabled again.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "ValidateHostConnection")
            Dispatcher.Invoke(Sub()
                                  pnlOKCancel.Visibility = Visibility.Visible
                                  txtError.Text = ex.Message
                                  pnlProgress.Visibility = Visibility.Hidden
                                  btnConfigSave.IsEnabled = True
                              End Sub)
        End Try
    End Sub



#Region "View AD"

    ''' <summary>
    ''' Handles both radio buttons, so it runs on each switch between Active Directory and host-name
    ''' browsing. Each switch rebuilds the tree pane from scratch.
    ''' </summary>
    Private Sub OptAD_Checked(sender As Object, e As RoutedEventArgs) Handles optAD.Checked, optHostName.Checked
        Try
            treepnl_ClearHosts.Visibility = Visibility.Hidden


            Dim objLoading As New Loading()
            pnltreeNodes.Children.Clear()
            ' A Loading control occupies the pane while tvwEnterprise is hidden. GetTreeViewNodes
            ' is expected to replace it once data arrives.
            pnltreeNodes.Children.Insert(0, objLoading)
            tvwEnterprise.Visibility = Visibility.Hidden
            pnltreeNodes.Visibility = Visibility.Visible
            If optAD.IsChecked = True Then
                bReadOnly = False
                ' ContinueWith with no options runs GetTreeViewNodes whether the fetch task
                ' finishes normally or faults.
                Dim objtask As Task = Task.Factory.StartNew(AddressOf GetHostMachinefromAD)
                objtask.ContinueWith(AddressOf GetTreeViewNodes)
            ElseIf optHostName.IsChecked = True Then
                ' bReadOnly is left at its current value on this path.
                Dim objtask As Task = Task.Factory.StartNew(AddressOf GetHostMachinefromDictionary)
                objtask.ContinueWith(AddressOf GetTreeViewNodes)

            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "OptAD_Checked")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the root item of tvwEnterprise according to EnumerationMode. In mode 0 every entry of
    ''' List becomes an expandable domain node. In mode 1 each NonList entry becomes a checkable
    ''' host when its value is True, and a domain node when it is False. An empty collection for the
    ''' active mode leaves the existing items untouched, and any other mode does nothing.
    ''' </summary>
    Private Sub FillTreeViewNodes(ByVal List As List(Of String), ByVal NonList As Dictionary(Of String, Boolean))
        Dim objtvitem As TreeViewItem = Nothing
        Dim objChildTreeViewItem As TreeViewItem = Nothing
        ' The tree must already hold a root item. This read sits outside the Try, so an empty tree
        ' raises to the caller instead of being logged.
        Dim objParentItem As TreeViewItem = CType(tvwEnterprise.Items(0), TreeViewItem)

        Try
            ' Worked example: in mode 1 with NonList {"corp":False, "hv01":True}, the root gets a
            ' "corp" domain node with an expander and an "hv01" checkbox row.
            If ADConnectionManager.EnumerationMode = 0 Then
                If List.Count <> 0 Then

                    ' Expanded bubbles up from nested items, so this single handler on the tree
                    ' sees every domain node that opens. The AlreadyExpandedList check in
                    ' ParentHost_Expanded keeps a node from being enumerated twice.
                    tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentHost_Expanded))

                    objParentItem.Items.Clear()
                    For Each strNode As String In List
                        Dim stPaneView As StackPanel = New StackPanel()
                        stPaneView.Orientation = Orientation.Horizontal
                        stPaneView.Height = 15
                        stPaneView.Width = 150
                        Dim txtblock As New TextBlock()
                        Dim folderImage = New BitmapImage()
                        folderImage.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                        Dim objImage = New Image
                        objImage.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                        objImage.Height = 15
                        stPaneView.Children.Add(objImage)
                        txtblock.Text = strNode
                        stPaneView.Children.Add(txtblock)

                        objtvitem = New TreeViewItem
                        objChildTreeViewItem = New TreeViewItem
                        objtvitem.Header = stPaneView
                        objtvitem.Visibility = Visibility.Visible
                        objtvitem.Tag = "Domain"
                        ' The empty child is only a placeholder. It makes WPF draw the expander
                        ' arrow, and ParentHost_Expanded clears it before loading real hosts.
                        objtvitem.Items.Add(objChildTreeViewItem)
                        objtvitem.Margin = New Thickness(4)
                        objParentItem.Items.Add(objtvitem)
                        stPaneView = Nothing
                    Next
                    ' Returns right after building the domain nodes.
                    Exit Sub

                End If

            ElseIf ADConnectionManager.EnumerationMode = 1 Then
                ' In mode 1 the dictionary value decides between a host row and a domain row.
                If NonList.Count <> 0 Then
                    tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf ParentHost_Expanded))
                    objParentItem.Items.Clear()
                    For Each objNode As KeyValuePair(Of String, Boolean) In NonList
                        Dim _isHost As Boolean = objNode.Value
                        Dim stPaneView As StackPanel = New StackPanel()
                        ' Host rows get a checkbox and no child item, so they cannot be expanded.
                        ' Their Tag is "HOST", which ParentHost_Expanded does not act on.
                        If _isHost Then
                            Dim objCheckBox As CheckBox = New CheckBox()
                            AddHandler objCheckBox.Checked, AddressOf Host_Checked
                            AddHandler objCheckBox.Unchecked, AddressOf Host_UnChecked
                            objCheckBox.Height = 15
                            objCheckBox.Content = objNode.Key
                            objCheckBox.Margin = New Thickness(5, 0, 0, 0)
                            objCheckBox.Tag = objNode.Key
                            stPaneView.Children.Add(objCheckBox)

                            objtvitem = New TreeViewItem
                            objChildTreeViewItem = New TreeViewItem
                            objtvitem.Header = stPaneView
                            objtvitem.Tag = "HOST"
                            objtvitem.Margin = New Thickness(4)
                            objParentItem.Items.Add(objtvitem)

                        Else
                            ' Built the same way as a mode-0 domain node, so expanding it goes
                            ' through the same ParentHost_Expanded path.
                            stPaneView.Orientation = Orientation.Horizontal
                            stPaneView.Height = 15
                            stPaneView.Width = 150
                            Dim txtblock As New TextBlock()
                            Dim folderImage = New BitmapImage()
                            folderImage.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                            Dim objImage = New Image
                            objImage.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                            objImage.Height = 15
                            stPaneView.Children.Add(objImage)
                            txtblock.Text = objNode.Key
                            stPaneView.Children.Add(txtblock)

                            objtvitem = New TreeViewItem
                            objChildTreeViewItem = New TreeViewItem
                            objtvitem.Header = stPaneView

                            objtvitem.Visibility = Visibility.Visible
                            objtvitem.Tag = "Domain"
                            objtvitem.Items.Add(objChildTreeViewItem)
                            objtvitem.Margin = New Thickness(4)
                            objParentItem.Items.Add(objtvitem)
                        End If
                        stPaneView = Nothing
                    Next


                End If


            End If



        Catch ex As Exception

            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "FillTreeViewNodes")
        End Try
    End Sub

    ''' <summary>
    ''' Records the checked host in objSelectedHosts, keyed by the checkbox Content, for
    ''' btnAddHost_Click to add later. Any exception while reading the Tag or adding the entry is
    ''' logged, and the host is not recorded.
    ''' </summary>
    Private Sub Host_Checked(sender As Object, e As RoutedEventArgs)
        Dim objCheckBox As New CheckBox()
        Dim strHostName As String = String.Empty
        objCheckBox = e.OriginalSource
        strHostName = objCheckBox.Content
        Try
            Dim HostDetails() As String = objCheckBox.Tag
            If objCheckBox.IsChecked Then
                ' Checking the same host name twice keeps the first entry and does not throw.
                If Not objSelectedHosts.ContainsKey(strHostName) Then
                    objSelectedHosts.Add(strHostName, HostDetails)
                End If
            End If
        Catch ex As Exception

            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "WDomainSelection", "Host_Checked")
        End Try

    End Sub

    ''' <summary>
    ''' Removes the host from objSelectedHosts when its box is cleared. An unknown name is ignored.
    ''' </summary>
    Private Sub Host_UnChecked(sender As Object, e As RoutedEventArgs)
        Dim objCheckBox As New CheckBox()
        Dim strHostName As String = String.Empty
        objCheckBox = e.OriginalSource
        strHostName = objCheckBox.Content
        Dim HostDetails As String() = TryCast(objCheckBox.Tag, String())
        If objCheckBox.IsChecked = False Then
            If objSelectedHosts.ContainsKey(strHostName) Then
                objSelectedHosts.Remove(strHostName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores one host connection. It updates the credential profile when a password is given,
    ''' saves the row into ADConnectionManager.ConnectionTable and the database, and adds the host
    ''' to ConfiguredHostlist. Exceptions are logged and rethrown, so ValidateHostConnection shows
    ''' the message while btnAddHost_Click moves on to the next host.
    ''' </summary>
    Private Sub AddHostIntoConnectionTable(ByVal HostName As String, ByVal Username As String, ByVal Password As String, ByVal SaveCredencial As Boolean, ByVal LocalCredential As Boolean)

        Dim strHost As String = ""
        Dim strUserNameReg As String = ""
        Dim strModeReg As String = "Connected"
        ' strHost starts as the password and is passed to Utilities.GetHostMachineInfo together
        ' with strUserNameReg. Whatever strUserNameReg holds afterwards is the user name saved for
        ' the host.
        strHost = Password
        Try
            ' For local credentials a non-empty password always creates or updates the profile.
            ' For other credentials a profile is updated only if one already exists for that user.
            ' An empty password leaves profiles untouched.
            If LocalCredential And Not String.IsNullOrEmpty(Password) Then
                ProfileManagment.AddProfile(Username, Password)
                ADConnectionManager.RemoveEntryFromTempTable(HostName)
            ElseIf Not String.IsNullOrEmpty(Password) Then
                If ProfileManagment.IsProfileExists(Username) Then
                    ProfileManagment.AddProfile(Username, Password)
                    ADConnectionManager.RemoveEntryFromTempTable(HostName)
                End If
            End If

            Utilities.GetHostMachineInfo(HostName, Username, strHost, strUserNameReg)
            ' CheckandCreateConnectionSettings returns False only when it fails to write a missing
            ' file, and in that case nothing is saved.
            If Me.CheckandCreateConnectionSettings(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"), HostName, 0, SaveCredencial, Username, LocalCredential, strModeReg) Then
                If ADConnectionManager.SaveInConnectionTable(Nothing, HostName, strUserNameReg, 0, SaveCredencial, Username, LocalCredential, strModeReg, Password, True, True) Then
                    ' The table is saved to the database and then assigned back to
                    ' ADConnectionManager.ConnectionTable.
                    Dim dtTemp As DataTable = ADConnectionManager.ConnectionTable
                    mGlob.SaveConnectionIntoDB(dtTemp)
                    ADConnectionManager.ConnectionTable = dtTemp

                    ' The list is scanned case-insensitively because ContainsKey may compare
                    ' exactly. For example, with "HV01" already listed, adding "hv01" is skipped.
                    Dim hostalreadyexists As Boolean = False
                    For Each key As String In ConfiguredHostlist.Keys
                        If String.Equals(key, HostName, StringComparison.InvariantCultureIgnoreCase) Then
                            hostalreadyexists = True
                            Exit For
                        End If
                    Next

                    If Not ConfiguredHostlist.ContainsKey(HostName) AndAlso Not hostalreadyexists Then
                        ConfiguredHostlist.Add(HostName, strUserNameReg)
                    End If
                End If
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddHostIntoConnectionTable")
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Makes sure the connection XML file exists by writing an empty DataSet named
    ''' CONNECTIONPROFILE when it is missing. It returns True when the file exists or was created,
    ''' and False when writing throws.
    ''' </summary>
    Private Function CheckandCreateConnectionSettings(ByVal pathstr As String, ByVal Host As String, ByVal Type As Integer, ByVal IsSavedCredentail As Boolean, ByVal UserName As String, ByVal IsLocalCredentail As Boolean, ByVal Mode As String) As Boolean
        Dim dtHost As New DataSet("CONNECTIONPROFILE")
        Dim blnStatus As Boolean = False
        Try
            If Not File.Exists(pathstr) Then
                dtHost.WriteXml(pathstr)
                blnStatus = True
            Else
                blnStatus = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckandCreateConnectionSettings")
        Finally
            dtHost = Nothing
        End Try
        Return blnStatus
    End Function

    ''' <summary>
    ''' Checks the credentials entered in the popup. When the saved-credential option is set, no
    ''' check is made and the result is True. Otherwise the user name must be non-empty and pass
    ''' IsValidAccountName, and the password must not be blank. For example, "corp\admin" with a
    ''' password of "  " returns False with the password message.
    ''' </summary>
    Public Function ValidateContextDetails(ByRef strErrorMessage As String) As Boolean
        Dim blnValid As Boolean = False
        Try
            ' UserName and strHostPassword must not be Nothing. A Nothing value throws on Trim,
            ' the exception is caught and logged, and the result is False with the message
            ' unchanged.
            If Not bIsSaveCredencial Then
                If String.IsNullOrEmpty(UserName.Trim().ToString()) Then
                    strErrorMessage = "Enter a valid user name in domain\username format."
                    blnValid = False
                ElseIf Hyper_V_Suite_Common.mGlob.IsValidAccountName(UserName.Trim().ToString()) Then
                    blnValid = True
                    If Not bIsSaveCredencial Then
                        ' Trimming means a password made only of spaces counts as empty.
                        If String.IsNullOrEmpty(strHostPassword.Trim().ToString()) Then
                            strErrorMessage = "Password field cannot be empty."
                            blnValid = False
                        Else
                            blnValid = True
                        End If
                    End If
                Else
                    blnValid = False
                    strErrorMessage = "Enter a valid user name in domain\username format."
                End If
            Else
                blnValid = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateContextDetails")
        End Try
        Return blnValid
    End Function

    ''' <summary>
    ''' Adds every host checked in the browse tree. After each host the connection XML is rewritten,
    ''' and at the end the host list is reloaded.
    ''' </summary>
    Private Sub btnAddHost_Click(sender As Object, e As RoutedEventArgs)
        Dim strHostName As String = ""
        Dim strConnectionSettings() As String
        Try
            treepnl_ClearHosts.Visibility = Visibility.Hidden

            If objSelectedHosts.Count = 0 Then
                treepnl_ClearHosts.Visibility = Visibility.Visible
                lblNetworkErr.Text = "Select atleast one host to add"
                Exit Sub
            End If

            For Each Host As KeyValuePair(Of String, String()) In objSelectedHosts
                strHostName = Host.Key
                strConnectionSettings = Host.Value
                ' Index 0 is not read. Indexes 1, 2 and 3 must hold the user name, the password,
                ' and "True" or "False". Boolean.Parse throws on any other text, which ends the
                ' loop, and hosts already added stay added. Hosts picked from the browse are
                ' always saved as local credentials. A host that fails to be added is logged there
                ' and the other hosts are still added.
                Dim blnSaveCredencial As Boolean = Boolean.Parse(strConnectionSettings(3).ToString())
                Try
                    AddHostIntoConnectionTable(strHostName, strConnectionSettings(1).ToString(), strConnectionSettings(2).ToString(), blnSaveCredencial, True)
                Catch exHost As Exception
                End Try
                ' Runs even when adding this host failed, so the file reflects whatever state the
                ' connection table has reached.
                mGlob.WriteExistingConnection(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"))
            Next
            ' Refreshes the displayed hosts from ConfiguredHostlist, which includes hosts added
            ' before this click.
            LoadHost(ConfiguredHostlist)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnAddHost_Click")
        End Try
    End Sub

    Private Sub cmbHostNames_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked. While "connect as" is ticked the user, password and
    ''' local-credential inputs are disabled. When it is cleared they are enabled.
    ''' </summary>
    Private Sub chkConnectas_Checked(sender As Object, e As RoutedEventArgs) Handles chkConnectas.Unchecked, chkConnectas.Checked
        Dim booleanstatus As Boolean
        Try
            If chkConnectas.IsChecked Then
                booleanstatus = False
            Else
                ' An indeterminate (Nothing) state matches neither branch, so booleanstatus stays
                ' False and the inputs remain disabled.
                If chkConnectas.IsChecked = False Then
                    booleanstatus = True
                End If
            End If
            cmbUserName.IsEnabled = booleanstatus
            txtpassword.IsEnabled = booleanstatus
            chkLocalCredential.IsEnabled = booleanstatus

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "chkConnectas_Checked")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the add-host popup with empty host and password fields and the saved-credential option
    ''' preselected.
    ''' </summary>
    Private Sub btnHyperlink_Click(sender As Object, e As RoutedEventArgs)
        Try
            popConfig.IsOpen = True
            txthostName.Clear()
            txtpassword.Clear()
            ' Clearing the expanded list lets domain nodes be enumerated again the next time they
            ' are opened.
            If Not IsNothing(AlreadyExpandedList) And AlreadyExpandedList.Count > 0 Then
                AlreadyExpandedList.Clear()
            End If
            pnlOKCancel.Visibility = Visibility.Hidden

            LoadExistingProfiles(cmbUserName)
            popConfig.StaysOpen = True
            ' Setting this raises chkConnectas_Checked, which disables the credential inputs.
            chkConnectas.IsChecked = True

            txthostName.Focus()

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnHyperlink_Click")
        End Try
    End Sub
#End Region

#Region "Configure AD Host Machine"

    ''' <summary>
    ''' Reacts to any tree item being expanded, and acts only the first time for each item. For a
    ''' "Domain" node it reads the domain name from the header's TextBlock. If
    ''' ADConnectionManager.GetBindingOptions returns True, it opens the domain popup instead of
    ''' enumerating. Otherwise it starts a browser-service or Active Directory enumeration on a
    ''' worker task, depending on EnumerationMode.
    ''' </summary>
    Private Sub ParentHost_Expanded(sender As Object, e As RoutedEventArgs)
        Dim sender1 As TextBlock = New TextBlock
        Dim objStackPnl As StackPanel = New StackPanel
        Dim _currentDomain As String = ""
        Dim hostName As String = ""
        Try

            Mouse.OverrideCursor = Cursors.Wait
            ' OriginalSource is the item that actually expanded, which may be deep below the
            ' control that owns the handler.
            objSelectedNode = CType(e.OriginalSource, TreeViewItem)

            ' The node is recorded before any work starts. A node that opened the popup instead of
            ' enumerating is therefore not handled again until btnHyperlink_Click clears the list.
            If AlreadyExpandedList.Contains(objSelectedNode) Then
                Exit Sub
            Else
                AlreadyExpandedList.Add(objSelectedNode)
            End If

            ' Only domain nodes are enumerated. Host rows and "NoHost" items are just recorded.
            If objSelectedNode.Tag = "Domain" Then
                objStackPnl = objSelectedNode.Header
                objSelectedNode.Items.Clear()
                ' If the header held more than one TextBlock, the last one would decide the
                ' selected domain.
                For Each objtxtblck In objStackPnl.Children
                    If objtxtblck.GetType().ToString = "System.Windows.Controls.TextBlock" Then
                        sender1 = CType(objtxtblck, TextBlock)
                        mGlob.SelectedDomain = sender1.Text
                    End If
                Next
                If ADConnectionManager.EnumerationMode = 0 Then
                    Mouse.OverrideCursor = Cursors.Wait
                    Dim bIsDNSReachable As Boolean = False

                    ' A True result leads to the popup. The Finally block resets the cursor on
                    ' this Exit Sub as well.
                    If ADConnectionManager.GetBindingOptions(mGlob.SelectedDomain, bIsDNSReachable, Nothing) Then
                        Mouse.OverrideCursor = Nothing
                        CB_DomainforHostName.Text = mGlob.SelectedDomain
                        btnADOK.IsEnabled = False
                        popADConfig.IsOpen = True
                        popADConfig.StaysOpen = True
                        Exit Sub
                    End If
                    Mouse.OverrideCursor = Nothing
                    ' The node and domain are copied into locals because objSelectedNode and
                    ' mGlob.SelectedDomain are shared and can be overwritten by another expansion
                    ' before the task runs.
                    Dim objNode As TreeViewItem = objSelectedNode
                    Dim strDomain As String = mGlob.SelectedDomain
                    Dim objtask As Task = Task.Factory.StartNew(Sub() HostEnumerationInBrowserService(objNode, strDomain))
                ElseIf ADConnectionManager.EnumerationMode = 1 Then
                    Dim bIsDNSReachable As Boolean = False
                    If ADConnectionManager.GetBindingOptions(mGlob.SelectedDomain, bIsDNSReachable, Nothing) Then
                        Mouse.OverrideCursor = Nothing
                        CB_DomainforHostName.Text = mGlob.SelectedDomain
                        btnADOK.IsEnabled = False
                        popADConfig.IsOpen = True
                        popADConfig.StaysOpen = True
                        Exit Sub
                    End If
                    Mouse.OverrideCursor = Nothing
                    Dim objNode As TreeViewItem = objSelectedNode
                    Dim strDomain As String = mGlob.SelectedDomain
                    Dim objtask As Task = Task.Factory.StartNew(Sub() HostEnumerationInActiveDirectory(objNode, strDomain))
                End If


            End If

            Exit Sub
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "ParentHost_Expanded")
            Mouse.OverrideCursor = Nothing
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker task for one domain node: it shows a loading header, gets the domain's
    ''' binding credentials, stores them once per domain, and lists the domain's hosts through the
    ''' browser service.
    ''' </summary>
    Private Sub HostEnumerationInBrowserService(ByVal objTreeNode As TreeViewItem, ByVal DomainName As String)
        Dim _LoginName As String = ""
        Dim _Password As String = ""
        Dim _AllowAllDomain As Boolean
        Try
            ' BeginInvoke queues the header change without waiting, so the header may change after
            ' the credential lookup below has already started.
            Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                     objTreeNode.Header = (New Loading)
                                                 End Sub))
            'Check the credential  
            'Either its validated or it alerady have the credentails

            ADConnectionManager.GetBindingCredentials(DomainName, _LoginName, _Password, _AllowAllDomain)

            ADConnectionManager.IsLocalBinding = ISLocalCredential

            ' Several domain expansions can run on pool threads at once, and Dictionary is not
            ' safe for concurrent writes, hence the lock.
            SyncLock _ADloginCredencial
                If Not _ADloginCredencial.ContainsKey(DomainName) Then
                    ' The first credentials stored for a domain win. Later enumerations of the
                    ' same domain do not replace them. The Boolean is stored in the String array
                    ' as its text form.
                    _ADloginCredencial.Add(DomainName, New String() {_LoginName, _LoginName, _AllowAllDomain})
                End If
            End SyncLock

            GetHostsinDomainForBrowserService(DomainName, objTreeNode, _LoginName, _Password, _AllowAllDomain)

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "HostEnumerationInBrowserService")
        End Try
    End Sub


    ''' <summary>
    ''' Same steps as HostEnumerationInBrowserService, except that hosts are loaded from Active
    ''' Directory through LoadServersInAD.
    ''' </summary>
    Private Sub HostEnumerationInActiveDirectory(ByVal objTreeNode As TreeViewItem, ByVal DomainName As String)
        Dim _LoginName As String = ""
        Dim _Password As String = ""
        Dim _AllowAllDomain As Boolean
        Try
            Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                     objTreeNode.Header = (New Loading)
                                                 End Sub))
            'Check the credential  
            'Either its validated or it alerady have the credentails

            ADConnectionManager.GetBindingCredentials(DomainName, _LoginName, _Password, _AllowAllDomain)

            ADConnectionManager.IsLocalBinding = ISLocalCredential

            SyncLock _ADloginCredencial
                If Not _ADloginCredencial.ContainsKey(DomainName) Then
                    _ADloginCredencial.Add(DomainName, New String() {_LoginName, _LoginName, _AllowAllDomain})
                End If
            End SyncLock
            ' The login, password and flag passed here are the values held after
            ' GetBindingCredentials ran.
            LoadServersInAD(objTreeNode, DomainName, _LoginName, _Password, _AllowAllDomain)

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "HostEnumerationInActiveDirectory")
        End Try
    End Sub


    ''' <summary>
    ''' Gives a domain node that ended up with no children a single "No Host Found" item and opens
    ''' it, so the user sees the empty result. It touches tree items and so must run on the UI
    ''' thread.
    ''' </summary>
    Private Sub AddNoHostItemIntoTreeview(ByVal parentnode As TreeViewItem)
        Dim stPaneView As StackPanel

        Dim childNodeItem As TreeViewItem

        Dim txtblock As TextBlock
        Dim objImage As Image
        Try
            ' A node that already has children, including the expander placeholder, is left
            ' unchanged.
            If parentnode.Items.Count = 0 Then
                stPaneView = New StackPanel()
                stPaneView.Orientation = Orientation.Horizontal
                txtblock = New TextBlock()
                childNodeItem = New TreeViewItem()

                objImage = New Image
                objImage.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                objImage.Height = 15
                stPaneView.Children.Add(objImage)
                txtblock.Text = "No Host Found"
                stPaneView.Children.Add(txtblock)

                childNodeItem.Header = stPaneView
                childNodeItem.Tag = "NoHost"
                childNodeItem.Margin = New Thickness(4)
                parentnode.Items.Add(childNodeItem)
                ' Setting IsExpanded raises Expanded again. The AlreadyExpandedList check in
                ' ParentHost_Expanded stops a node that was already enumerated from being
                ' enumerated a second time.
                parentnode.IsExpanded = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddNoHostItemIntoTreeview")
        End Try
    End Sub

#End Region

#End Region

End Class
