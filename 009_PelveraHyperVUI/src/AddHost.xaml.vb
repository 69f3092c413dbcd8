' Adds hosts to the connection store, either one typed host name with credentials on the first tab
' or hosts ticked in a domain tree on the second. Domains come from the computer browser service
' when ADConnectionManager.EnumerationMode is 0 and from Active Directory when it is 1. Expanding
' a domain node either opens a credential popup or starts a background task that reads the
' domain's hosts from a database table and adds checkbox nodes through the Dispatcher. Ticked
' hosts collect in htChecked and go through AddHostIntoConnectionTable. Click handlers must copy
' the form into the strNew* fields before the validators read them, and parentNode carries the
' last expanded node to the connect and cancel buttons.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Controls
Imports Pelvera.Hyper_V.Cluster

Partial Public Class AddHost

    ''' <summary>
    ''' Hosts added while this window is open, keyed by host name, with the guest OS version string
    ''' as the value. AddHostIntoConnectionTable adds a name only if no existing key matches it
    ''' ignoring case, so "HV01" and "hv01" never both appear.
    ''' </summary>
    Public lstConfiguredHost As New Dictionary(Of String, String)

    ''' <summary>
    ''' Tree nodes whose expansion has already been handled. HostEnumerationCallForHostInit returns
    ''' early for these, so collapsing and re-expanding a domain does not enumerate it again or
    ''' reopen the credential popup. RefreshDomain empties the list after rebuilding the tree.
    ''' </summary>
    Public AlreadyExpandedList As New List(Of TreeViewItem)

    ''' <summary>
    ''' Credentials cached per domain name as {user name, password, local flag as "True"/"False"}.
    ''' Only the first enumeration of a domain stores an entry. Writes happen on worker tasks, which
    ''' is why both enumeration methods lock this dictionary before touching it.
    ''' </summary>
    Private htCredentials As New Dictionary(Of String, String())

    ''' <summary>
    ''' Hosts currently ticked in the domain tree, keyed by the checkbox's host name, with the
    ''' checkbox Tag array as the value. btnAddHost_Click reads indexes 1 to 3 of each array as user
    ''' name, password and local flag. Because the key is the bare host name, ticking the same name
    ''' under two domains keeps only the first tag.
    ''' </summary>
    Private htChecked As New Dictionary(Of String, String())

    ''' <summary>
    ''' Backing fields for the Username and Password properties. AddNodesForAD copies these into the
    ''' Tag of every Active Directory host checkbox, so their values at the time the nodes are built
    ''' are what btnAddHost_Click later uses.
    ''' </summary>
    Private strHostUserName As String = String.Empty
    Private strHostPassword As String = String.Empty

    ''' <summary>
    ''' Domain names filled by RefreshDomain when the browser service mode is active;
    ''' FillTreeViewNodes ignores it in Active Directory mode.
    ''' </summary>
    Private lstDomain As New List(Of String)

    ''' <summary>
    ''' Source name passed to WriteToLog by most handlers here, so log entries from this window can
    ''' be told apart.
    ''' </summary>
    Private AddHostError As String = "AddHost"

    ''' <summary>
    ''' Snapshot of the entered host or domain credentials. btnSav_Click, btnConnectDomain_Click and
    ''' btnAddDomainOk_Click fill these from the controls before any validator runs. Both
    ''' ValidateContextDetails overloads call Trim on the user name and password, so if these are
    ''' Nothing the call throws and the catch logs it and returns False.
    ''' </summary>
    Private strNewHostName As String
    Private strNewUserName As String
    Private strNewPassword As String

    ''' <summary>
    ''' When True, the validators accept the input without checking user name or password, and
    ''' ConnectToServerWithUpdater connects as the current user instead of strNewUserName.
    ''' </summary>
    Private blnIsConnectAsProviderCredentialForNewHost As Boolean
    Private blnIsStoreCredentialInProfileForNewHost As Boolean

    Private WithEvents objStatusUpdater As New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)

    ''' <summary>
    ''' True while the add-domain popup has been opened and not cancelled. When the user switches to
    ''' the domain tab, TabConfiguredHost_SelectionChanged uses it to choose the Active Directory
    ''' option instead of the browser service option.
    ''' </summary>
    Private blnSelectHostFromDomain As Boolean = False

    'Added to solve the issue - When domains are available,domains are loaded automatically when host browsing is dropped down
    Private dlg02 As New GetDomainsData

    ''' <summary>
    ''' Domain typed in the add-domain popup. An empty value makes ValidateConnectionDetails fail,
    ''' and ConnectToServerWithUpdater binds to this name.
    ''' </summary>
    Private strNewDomainName As String = ""

    ''' <summary>
    ''' Last tree node whose expansion reached HostEnumerationCallForHostInit.
    ''' btnConnectDomain_Click enumerates hosts into it and the parameterless
    ''' MessageShowInEmptyDomain writes its "No Host Found" row under it, so both depend on the
    ''' expand handler having run first.
    ''' </summary>
    Private parentNode As TreeViewItem

    ''' <summary>
    ''' Backing field for IsLocalCredential. Both enumeration methods copy the property into
    ''' ADConnectionManager.IsLocalBinding before listing hosts.
    ''' </summary>
    Private blnLocalCredential As Boolean

    ''' <summary>
    ''' Set True only when the message-box ValidateContextDetails rejects an empty password. The
    ''' Finally block of btnSav_Click then keeps the host name, user name and password boxes instead
    ''' of resetting them. Nothing in this class sets it back to False, so later saves keep the
    ''' fields as well.
    ''' </summary>
    Private blnInsecure As Boolean = False

    Public Property Username() As String
        Get
            Return strHostUserName
        End Get
        Set(ByVal value As String)
            strHostUserName = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return strHostPassword
        End Get
        Set(ByVal value As String)
            strHostPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Declared As String but backed by a Boolean, so VB converts on each access. Reading returns
    ''' "True" or "False", and setting accepts strings such as "True" or "false". A string that is
    ''' not a Boolean literal raises InvalidCastException in the setter.
    ''' </summary>
    Public Property IsLocalCredential() As String
        Get
            Return blnLocalCredential
        End Get
        Set(ByVal value As String)
            blnLocalCredential = value
        End Set
    End Property

    ''' <summary>
    ''' Updates the header text for the selected tab. Index 0 is manual entry and index 1 is domain
    ''' browsing.
    ''' </summary>
    Private Sub TabConfiguredHost_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        Try
            If TabConfiguredHost.SelectedIndex = 0 Then
                lblHeader.Content = "Add Host"
                lblDescription.Content = "Specify the host details manually."
            ElseIf TabConfiguredHost.SelectedIndex = 1 Then
                lblHeader.Content = "Add Hosts from domain"
                lblDescription.Content = "Select the host from the list of domains."

                ' Setting IsChecked raises Checked, which runs optNetBrowser_Checked and loads the
                ' domain tree. If that option is already checked, WPF raises no event, so
                ' returning to this tab does not reload the domains.
                If blnSelectHostFromDomain = True Then
                    optAD.IsChecked = True
                Else
                    optNetBrowser.IsChecked = True
                End If

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "TabConfiguredHost_SelectionChanged")
        End Try

    End Sub

    'On select of combobox profile name the password automatically gets filled 
    Private Sub cboUserName_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Fills the password box for the chosen profile name. A saved profile's password is used
        ' first. Otherwise the name is looked up by primary key in
        ' ADConnectionManager.TempProfileTable, and column 2 of the matching row is used.
        ' DataRowCollection.Find needs the table to have a primary key.
        Dim drFind As DataRow
        Try
            If cboUserName.Items.Count > 0 Then
                ' The password box is cleared first, so a name with no stored password leaves it
                ' empty rather than showing the previous profile's password.
                txtPassword.Clear()

                If Not String.IsNullOrEmpty(cboUserName.SelectedItem.ToString()) Then
                    If ProfileManagment.IsProfileExists(cboUserName.SelectedItem.ToString()) Then
                        txtPassword.Password = ProfileManagment.GetPasswordForProfile(cboUserName.SelectedItem.ToString())
                    Else
                        If ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                            drFind = Nothing
                            drFind = ADConnectionManager.TempProfileTable.Rows.Find(cboUserName.SelectedItem.Trim())
                            If drFind IsNot Nothing Then
                                txtPassword.Password = drFind(2).ToString()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, AddHostError, "cboUserName_SelectedIndexChanged")
        End Try
    End Sub

    'If user perform Operation like ADD or EDIT Validate the host details and update or Newly insert into the connection dettabase
    Private Sub btnSav_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' An empty host name stops here with a message. The Finally block still runs after Exit
        ' Sub, so unless blnInsecure is set, the form is reset even in this case.
        Try
            If String.IsNullOrEmpty(txtHostName.Text) Then
                MsgBox("Enter a Host Name", MsgBoxStyle.Information, "SELLETO")
                Exit Sub
            End If

            ' The form is copied into the shared fields before ValidateHostDetails runs, because
            ' the validators and connect methods read the fields, not the controls.
            strNewHostName = txtHostName.Text.Trim()
            strNewUserName = cboUserName.Text.ToString().Trim()
            strNewPassword = txtPassword.Password
            ' IsChecked is a nullable Boolean. An indeterminate state converts to False when
            ' assigned to these Boolean fields.
            blnIsConnectAsProviderCredentialForNewHost = chkConnectas.IsChecked
            blnIsStoreCredentialInProfileForNewHost = chkStoreApplet.IsChecked

            ValidateHostDetails()

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "btnSav_Click")
        Finally

            If Not blnInsecure Then
                txtHostName.Clear()
                cboUserName.Text = Environment.UserDomainName & "\" & Environment.UserName
                txtPassword.Clear()
                chkConnectas.IsChecked = True
            End If
            chkStoreApplet.IsChecked = True
        End Try
    End Sub


    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try
            Me.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "btnClose_Click")
        End Try

    End Sub

    ''' <summary>
    ''' Validates the shared credential fields and reports problems in a message box. Connecting as
    ''' the current credential is always accepted. Otherwise the user name must be non-empty and
    ''' pass IsValidAccountName, and the password must be non-empty after trimming. For example,
    ''' "CORP\admin" with a password of three spaces shows "Password field cannot be empty.", sets
    ''' blnInsecure and returns False.
    ''' </summary>
    Public Function ValidateContextDetails() As Boolean

        Dim blnValidate As Boolean = False

        Try

            ' Exit Try jumps past the remaining checks to the Return, leaving blnValidate as set
            ' just before it.
            If Not blnIsConnectAsProviderCredentialForNewHost Then
                If String.IsNullOrEmpty(strNewUserName.Trim().ToString()) Then
                    MessageBox.Show("Enter a valid user name in domain\username format.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Error)
                    blnValidate = False
                    Exit Try
                Else
                    If IsValidAccountName(strNewUserName.Trim().ToString()) Then
                        blnValidate = True
                        If Not blnIsConnectAsProviderCredentialForNewHost Then
                            ' The inner flag test always passes here, because the outer branch
                            ' already requires the flag to be False. The password is trimmed only
                            ' for this test and is stored untrimmed.
                            If String.IsNullOrEmpty(strNewPassword.Trim().ToString()) Then
                                MessageBox.Show("Password field cannot be empty.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Error)
                                blnInsecure = True
                                blnValidate = False
                                Exit Try
                            Else
                                blnValidate = True
                            End If
                        End If
                    Else
                        blnValidate = False
                        MessageBox.Show("Enter a valid user name in domain\username format.", "SELLETO", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Try
                    End If

                End If
            Else
                blnValidate = True
            End If


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, AddHostError, "ValidateContextDetails")
        End Try

        Return blnValidate

    End Function

    'Adds host detail into the config database. First time add host this happens
    Private Sub AddHostIntoConnectionTable(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal blnLocalCredential As Boolean, ByVal blnISCredProfile As Boolean)

        ' Saves one host as a connection. The entered password may update a profile, then the host
        ' is recorded in the settings file, the connection table and the database, and finally
        ' added to lstConfiguredHost. btnAddHost_Click always passes blnISCredProfile as True.
        Dim strGuestOSVersion As String = ""
        Dim strHostNativeName As String = ""
        Dim strConnectionState As String
        Dim blnIsAllowed As Boolean

        Try

            strConnectionState = "Connected"
            strHostNativeName = strPassword

            ' With store-in-profile set and a non-empty password, the profile is added or
            ' overwritten. Without it, the password only refreshes a profile that already exists.
            ' In both cases the host's temporary profile entry is then removed. An empty password
            ' leaves profiles and the temp table untouched.
            If (blnISCredProfile And Not String.IsNullOrEmpty(strPassword)) Then
                ProfileManagment.AddProfile(strUserName, strPassword)
                ADConnectionManager.RemoveEntryFromTempTable(strHostName)

            ElseIf Not String.IsNullOrEmpty(strPassword) Then
                If ProfileManagment.IsProfileExists(strUserName) Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                    ADConnectionManager.RemoveEntryFromTempTable(strHostName)
                End If
            End If

            ' strGuestOSVersion starts empty, and whatever it holds after this call is saved with
            ' the connection and stored as the lstConfiguredHost value.
            Utilities.GetHostMachineInfo(strHostName, strUserName, strHostNativeName, strGuestOSVersion)

            ' The connection is saved with version 0 and state "Connected". Only if
            ' SaveInConnectionTable returns True is the table written to the database and the host
            ' listed.
            If CheckandCreateConnectionSettings(System.IO.Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"), strHostName, 0, blnLocalCredential, strUserName, blnISCredProfile, strConnectionState) Then
                If ADConnectionManager.SaveInConnectionTable(Nothing, strHostName, strGuestOSVersion, 0, blnLocalCredential, strUserName, blnISCredProfile, strConnectionState, strPassword, True, True) Then
                    Dim dtConnectionTable As DataTable
                    dtConnectionTable = ADConnectionManager.ConnectionTable
                    ' The updated ConnectionTable is read, written to the database, and then
                    ' assigned back to ADConnectionManager.
                    SaveConnectionIntoDB(dtConnectionTable)
                    ADConnectionManager.ConnectionTable = dtConnectionTable
                    ' The Dictionary uses its default case-sensitive comparer, so ContainsKey
                    ' alone would let "hv01" in beside "HV01". The loop compares ignoring case and
                    ' blocks that. For example, an existing key "HV01" sets blnIsAllowed True, and
                    ' the new entry is skipped.
                    blnIsAllowed = False
                    For Each item As String In lstConfiguredHost.Keys
                        If String.Equals(item, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                            blnIsAllowed = True
                            Exit For
                        End If
                    Next

                    If Not lstConfiguredHost.ContainsKey(strHostName) Then
                        If blnIsAllowed = False Then
                            lstConfiguredHost.Add(strHostName, strGuestOSVersion)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "AddHostIntoConnectionTable")
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure the settings XML file exists and reports True when it does. A missing file is
    ''' created by writing an empty DataSet named CONNECTIONPROFILE. Only strFilePath is used. If
    ''' writing throws, the error is logged and False is returned, which stops the caller from
    ''' saving the connection.
    ''' </summary>
    Private Function CheckandCreateConnectionSettings(ByVal strFilePath As String, ByVal strGuestName As String, ByVal IntVersion As Integer, ByVal IsLocal As Boolean, ByVal strUsername As String, ByVal IsChecked As Boolean, ByVal CurrentState As String) As Boolean

        Dim ds As New DataSet("CONNECTIONPROFILE")
        Dim blnFileExists As Boolean = False

        Try
            If Not System.IO.File.Exists(strFilePath) Then
                ds.WriteXml(strFilePath)
                blnFileExists = True
                Exit Try
            Else
                blnFileExists = True
                Exit Try
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, AddHostError, "CheckandCreateConnectionSettings")
        Finally
            ds = Nothing
        End Try

        Return blnFileExists

    End Function

    ''' <summary>
    ''' Rebuilds the domain tree for the current enumeration mode on the UI thread.
    ''' </summary>
    Private Sub btnDomainRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        RefreshDomain()
    End Sub

    'This function collect the domain info for Browse service and AD 
    Public Sub RefreshDomain()

        ' Collects domains for the active mode. Mode 0 fills the lstDomain field through the
        ' browser service, and mode 1 fills a dictionary through Active Directory.
        ' FillTreeViewNodes reads only the collection that matches the mode. If EnumerationMode is
        ' neither 0 nor 1, both stay empty and the tree is left as it was.
        Dim strDomainName As String = Nothing
        'For Active Directory and also for Logon credentials 
        Dim dictDomain As Dictionary(Of String, Boolean)
        Dim methodParam As String
        Dim boolParam As Boolean

        lstDomain.Clear()

        dictDomain = New Dictionary(Of String, Boolean)()
        If ADConnectionManager.EnumerationMode = 0 Then
            methodParam = "computers"
            boolParam = False
            GetDomainsForBrowserService(lstDomain, methodParam, boolParam)
        ElseIf ADConnectionManager.EnumerationMode = 1 Then
            methodParam = "computers"
            boolParam = False
            GetDomainsAD(dictDomain, methodParam, boolParam)
        End If

        FillTreeViewNodes(lstDomain, dictDomain)
        ' The tree now holds new node objects, so the expanded-node list is emptied to drop the
        ' old ones.
        AlreadyExpandedList.Clear()

    End Sub

    ''' <summary>
    ''' Closes the local-domain popup when the pointer leaves it. The toggle's click and mouse-enter
    ''' handlers open it.
    ''' </summary>
    Private Sub popLocal_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        backPopUp.IsOpen = False
    End Sub

    ''' <summary>
    ''' The Active Directory browse popup opens on click or hover and closes when the pointer leaves
    ''' the toggle.
    ''' </summary>
    Private Sub ToggleButtonADBrowse_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ADPopUp.IsOpen = True
    End Sub

    Private Sub ToggleButtonADBrowse_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ADPopUp.IsOpen = True
    End Sub

    Private Sub ToggleButtonADBrowse_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ADPopUp.IsOpen = False
    End Sub

    'When user want to add the host from leased domain and for adding the host in leased domain need to make provider binding for enumarate hosts
    Private Sub btnAddDoamin_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Opens the add-domain popup with empty fields and connect-as checked. The tab control is
        ' disabled while it is open, so the user cannot switch tabs mid-entry. StaysOpen keeps the
        ' popup open when the user clicks elsewhere. The profile list is loaded into the popup's
        ' user name box, and setting blnSelectHostFromDomain makes the domain tab prefer Active
        ' Directory.
        Try
            blnSelectHostFromDomain = True
            txtAddDomainName.Clear()
            panelLoadin.Visibility = Visibility.Hidden
            chkDomainConnectas.IsChecked = True
            txtdomainPassword.Clear()
            txtAddDomainName.Focus()
            TabConfiguredHost.IsEnabled = False

            LoadExistingProfiles(cbodomainUserName)

            PopUpAddDomain.IsOpen = True
            PopUpAddDomain.StaysOpen = True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "btnAddDomain_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Cancel for the add-domain popup. It undoes each step taken when the popup was opened.
    ''' </summary>
    Private Sub btnAddDomainC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        TabConfiguredHost.IsEnabled = True
        PopUpAddDomain.IsOpen = False
        PopUpAddDomain.StaysOpen = False
        blnSelectHostFromDomain = False
    End Sub

    'If user select the list of hosts then need to add in connectiontable and populate the host in host browser in main form
    Private Sub btnAddHost_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Adds every ticked host. Each htChecked value is the checkbox Tag array {domain, user
        ' name, password, local flag}. Index 0 is not used here, and index 3 must be the text
        ' "True" or "False" for Boolean.Parse. The settings file is rewritten after each host.
        ' With nothing ticked, a message is shown and the window stays open.
        Dim strChildHostName As String = ""
        Dim strValue As String()

        Try

            If htChecked.Count = 0 Then
                MessageBox.Show("Select atleast one host to add", mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Try
            End If

            For Each newpair As KeyValuePair(Of String, String()) In htChecked
                strChildHostName = newpair.Key
                strValue = newpair.Value
                AddHostIntoConnectionTable(strChildHostName, strValue(1).ToString(), strValue(2).ToString(), Boolean.Parse(strValue(3).ToString()), True)
                WriteExistingConnection(System.IO.Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"))
            Next

            ' WPF lets DialogResult be set only on a window opened with ShowDialog. In any other
            ' case it throws, and the catch logs the error, so the window stays open.
            Me.DialogResult = True
            Me.Close()

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "btnAddHost_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Handles the credential popup's connect button.
    ''' </summary>
    Private Sub btnConnectDomain_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim objThread As Task
        Dim strMachineName As String
        Dim nodeParent As TreeViewItem

        Try
            ' The Name of the original source is compared, so only a click that originates on the
            ' button named btnConnectDomain is processed.
            If String.Equals(e.OriginalSource.Name.ToString(), "btnConnectDomain", StringComparison.InvariantCultureIgnoreCase) Then
                Me.lblError.Visibility = Visibility.Hidden
                strNewUserName = txtUserName.Text.Trim()
                strNewPassword = txtConnectAsPassword.Password
                strMachineName = txtDomainName.Text
                Dim strErrMsg As String = ""

                ' The ByRef overload is chosen here because an argument is passed, so errors
                ' appear in lblError instead of a message box, and blnInsecure is not touched. The
                ' domain used is SelectedDomain, and txtDomainName was filled from it when the
                ' popup opened.
                If ValidateContextDetails(strErrMsg) Then
                    If ConnectToDomainWithUpdater(SelectedDomain, strNewUserName, strNewPassword, strErrMsg) Then
                        ' parentNode is copied into a local before the task starts, so a later
                        ' expand that changes parentNode cannot redirect where these hosts are
                        ' added.
                        nodeParent = parentNode
                        TabConfiguredHost.IsEnabled = True
                        ConnectPopup.IsOpen = False
                        ConnectPopup.StaysOpen = False

                        ' As in HostEnumerationCallForHostInit, mode 0 enumerates through the
                        ' browser service and mode 1 through Active Directory, on a worker task so
                        ' the window stays responsive. Any other mode starts nothing.
                        If ADConnectionManager.EnumerationMode = 0 Then
                            objThread = Task.Factory.StartNew(Sub() HostEnumerationInBrowserService(nodeParent, strMachineName))
                        ElseIf ADConnectionManager.EnumerationMode = 1 Then
                            objThread = Task.Factory.StartNew(Sub() HostEnumerationInActiveDirectory(nodeParent, strMachineName))
                        End If
                    Else

                        ' On a failed connect the popup stays open with the error shown, so the
                        ' user can correct the credentials.
                        Me.lblError.Visibility = Visibility.Visible
                        Me.lblError.Content = strErrMsg
                        Exit Sub
                    End If
                Else
                    Me.lblError.Visibility = Visibility.Visible
                    Me.lblError.Content = strErrMsg
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "btnConnectDomain_Click")
        End Try

    End Sub

    ''' <summary>
    ''' Closes the credential popup without connecting. The expand handler has already cleared the
    ''' domain's placeholder child, so MessageShowInEmptyDomain adds a "No Host Found" row under
    ''' parentNode. The node stays in AlreadyExpandedList, so expanding it again does not reopen the
    ''' popup.
    ''' </summary>
    Private Sub btnDomainCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If String.Equals(e.OriginalSource.Name.ToString(), "btnDomainCancel", StringComparison.InvariantCultureIgnoreCase) Then
            TabConfiguredHost.IsEnabled = True
            ConnectPopup.StaysOpen = False
            ConnectPopup.IsOpen = False
            MessageShowInEmptyDomain()
        End If

    End Sub


    ''' <summary>
    ''' Version of the empty-domain marker that targets parentNode. It adds one
    ''' non-selectable-looking row tagged "NoHost" with an icon and text, but only when the node has
    ''' no children, and then expands the node so the row is visible. Any exception, for example
    ''' when parentNode is Nothing, is caught and ignored.
    ''' </summary>
    Private Sub MessageShowInEmptyDomain()

        Dim lbl As TextBlock
        Dim fsp As StackPanel
        Dim nodDomainName As TreeViewItem
        Dim imgNoDomain As Image

        Try

            If parentNode.Items.Count = 0 Then

                fsp = New StackPanel()
                fsp.Orientation = Orientation.Horizontal
                lbl = New TextBlock()
                nodDomainName = New TreeViewItem()

                imgNoDomain = New Image()
                imgNoDomain.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                imgNoDomain.Height = 15
                fsp.Children.Add(imgNoDomain)
                lbl.Text = "No Host Found"
                fsp.Children.Add(lbl)
                nodDomainName.Header = fsp
                nodDomainName.Tag = "NoHost"
                nodDomainName.Margin = New Thickness(4)
                parentNode.Items.Add(nodDomainName)
                parentNode.IsExpanded = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Hides the configuration grid before closing the window.
    ''' </summary>
    Private Sub btnCloseServer_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        grdConfigureHost.Visibility = Visibility.Hidden
        Me.Close()
    End Sub

    ''' <summary>
    ''' Starts validating the domain typed in the add-domain popup. The inputs are copied into the
    ''' shared fields on the UI thread, because ValidateDomain runs on a worker task and must not
    ''' read controls directly. The OK button is disabled so a second click cannot start a parallel
    ''' validation. ValidateDomain re-enables it through the Dispatcher when it finishes normally.
    ''' </summary>
    Private Sub btnAddDomainOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim objThreadValidate As Task

        Try

            lblDomainError.Visibility = Visibility.Hidden
            strNewDomainName = txtAddDomainName.Text.Trim()
            strNewUserName = cbodomainUserName.Text.ToString().Trim()
            strNewPassword = txtdomainPassword.Password
            blnIsConnectAsProviderCredentialForNewHost = chkDomainConnectas.IsChecked
            blnIsStoreCredentialInProfileForNewHost = chkdomainStoreApplet.IsChecked
            panelLoadin.Visibility = Visibility.Visible
            progresstext.Text = "Validating Domain '" & strNewDomainName & "'"
            btnDomainOk.IsEnabled = False

            objThreadValidate = Task.Factory.StartNew(Sub() ValidateDomain())

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs on a worker task. It validates the fields, binds to the domain and, on success,
    ''' switches to Active Directory mode and loads its domains. Every control update goes through
    ''' Dispatcher.Invoke, which blocks this task until the UI thread has applied the change.
    ''' </summary>
    Private Sub ValidateDomain()

        Dim strErrMessage As String = ""
        Dim dict As New Dictionary(Of String, Boolean)
        Dim lstDomain As List(Of String) = New List(Of String)

        Try

            If ValidateConnectionDetails(strErrMessage) Then
                If ConnectToServerWithUpdater(strErrMessage) Then
                    ' The mode is set before GetDomainsAD and FillTreeViewNodes run, so
                    ' FillTreeViewNodes takes the Active Directory branch and reads dict. The
                    ' local lstDomain hides the field of the same name and stays empty.
                    ADConnectionManager.EnumerationMode = 1
                    Dim boolParam As Boolean
                    Dim methodParam = "computers"
                    boolParam = False
                    GetDomainsAD(dict, methodParam, boolParam)
                    Dispatcher.Invoke(Sub()
                                          FillTreeViewNodes(lstDomain, dict)
                                          btnDomainOk.IsEnabled = True
                                          TabConfiguredHost.IsEnabled = True
                                          ' If Active Directory was not already selected, checking
                                          ' it raises Checked, and optNetBrowser_Checked loads the
                                          ' domain list a second time in the background.
                                          optAD.IsChecked = True
                                          txtAddDomainName.Clear()
                                          ' The popup is reset to its defaults before it closes,
                                          ' so the next time it opens it starts clean.
                                          ' btnAddDoamin_Click clears most of these fields again
                                          ' anyway.
                                          cbodomainUserName.Text = Environment.UserDomainName & "\" & Environment.UserName
                                          txtdomainPassword.Clear()
                                          chkdomainStoreApplet.IsChecked = True
                                          chkDomainConnectas.IsChecked = True
                                          PopUpAddDomain.IsOpen = False
                                          PopUpAddDomain.StaysOpen = False
                                          panelLoadin.Visibility = Visibility.Hidden
                                      End Sub)

                Else

                    Dispatcher.Invoke(Sub()
                                          panelLoadin.Visibility = Visibility.Hidden
                                          lblDomainError.Visibility = Visibility.Visible
                                          lblDomainError.Content = strErrMessage
                                          btnDomainOk.IsEnabled = True
                                      End Sub)

                    Exit Sub

                End If

            Else

                Dispatcher.Invoke(Sub()
                                      panelLoadin.Visibility = Visibility.Hidden
                                      lblDomainError.Visibility = Visibility.Visible
                                      lblDomainError.Content = strErrMessage
                                      btnDomainOk.IsEnabled = True
                                  End Sub)
                Exit Sub

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Checks the add-domain popup input. An empty domain gives "Enter a domain name." and False.
    ''' Otherwise the result is whatever the ByRef ValidateContextDetails returns, including its
    ''' error text. For example, domain "corp" with connect-as unchecked and user "admin" fails only
    ''' if IsValidAccountName rejects "admin".
    ''' </summary>
    Private Function ValidateConnectionDetails(ByRef strErrMessage As String) As Boolean

        Dim blnIsValid As Boolean = False

        Try

            If String.IsNullOrEmpty(strNewDomainName) Then
                strErrMessage = "Enter a domain name."
                blnIsValid = False
                Exit Try
            Else
                blnIsValid = True
            End If

            If ValidateContextDetails(strErrMessage) Then
                blnIsValid = True
            Else
                blnIsValid = False
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, AddHostError, "ValidateConnectionDetails")
        End Try

        Return blnIsValid

    End Function

    ''' <summary>
    ''' Same rules as the message-box overload, but the message is returned through strErrorMessage
    ''' for the caller to show in a label, and blnInsecure is not set. strErrorMessage is left
    ''' unchanged when the input is valid.
    ''' </summary>
    Public Function ValidateContextDetails(ByRef strErrorMessage As String) As Boolean
        Dim blnValidate As Boolean = False

        Try

            If Not blnIsConnectAsProviderCredentialForNewHost Then
                If String.IsNullOrEmpty(strNewUserName.Trim().ToString()) Then
                    strErrorMessage = "Enter a valid user name in domain\username format."
                    blnValidate = False
                    Exit Try
                Else
                    If IsValidAccountName(strNewUserName.Trim().ToString()) Then
                        blnValidate = True
                        If Not blnIsConnectAsProviderCredentialForNewHost Then
                            If String.IsNullOrEmpty(strNewPassword.Trim().ToString()) Then
                                strErrorMessage = "Password field cannot be empty."
                                blnValidate = False
                                Exit Try
                            Else
                                blnValidate = True
                            End If
                        End If
                    Else
                        blnValidate = False
                        strErrorMessage = "Enter a valid user name in domain\username format."
                        Exit Try
                    End If

                End If
            Else
                blnValidate = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, AddHostError, "ValidateContextDetails")
        End Try

        Return blnValidate

    End Function

    ''' <summary>
    ''' Binds to strNewDomainName with either the current user or the entered credentials, and
    ''' reports whether the binding succeeded. On success it may store a profile, makes sure the
    ''' settings file exists, and saves the domain as a connection with state "Connected". The
    ''' result reflects only the binding. A failure while saving afterwards does not change it.
    ''' </summary>
    Public Function ConnectToServerWithUpdater(ByRef strErrorMessage As String) As Boolean

        Dim strServerName As String = String.Empty
        Dim intServerVersion As Integer = 0
        Dim blnCurrentIsLocalUser As Boolean = False
        Dim blnCurrentIsStoreProfile As Boolean = False
        Dim strCurrentUserName As String = String.Empty
        Dim strCurrentPassword As String = String.Empty
        Dim strGuestOSVersion As String = String.Empty
        Dim strCurrentStatus As String = String.Empty
        Dim blnResult As Boolean = False
        Dim strHostPwd As String = String.Empty
        Dim blnCurrentIsDomainAD As Boolean = False
        Dim blnIsConnected As Boolean = False


        Try

            strServerName = strNewDomainName

            If blnIsConnectAsProviderCredentialForNewHost Then
                blnCurrentIsLocalUser = True
                If ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    strCurrentUserName = Environment.UserDomainName & "\" & Environment.UserName
                Else
                    strCurrentUserName = My.Settings.CC_CurrentUser.Name
                End If
            Else
                blnCurrentIsLocalUser = False
                strCurrentUserName = strNewUserName
            End If

            If blnIsStoreCredentialInProfileForNewHost Then
                blnCurrentIsStoreProfile = True
            Else
                blnCurrentIsStoreProfile = False
            End If

            strCurrentStatus = "Not Connected"

            ' For the current user, the password comes from
            ' CredentialCache.DefaultNetworkCredentials. When that is empty, the profile steps
            ' below are skipped, because both branches need a non-empty password.
            If blnCurrentIsLocalUser Then
                strCurrentPassword = System.Net.CredentialCache.DefaultNetworkCredentials.Password
            Else
                strCurrentPassword = strNewPassword
            End If

            ' strErrorMessage and strHostPwd are passed by reference. Whatever this call leaves in
            ' strHostPwd is saved in the argument position where AddHostIntoConnectionTable passes
            ' the guest OS version.
            If ADConnectionManager.MakeDomainBindingForPopupWindow(strServerName, strCurrentUserName, strCurrentPassword, strErrorMessage, blnCurrentIsLocalUser, strHostPwd, False) Then
                blnIsConnected = True
                strCurrentStatus = "Connected"

                ' Same profile rules as AddHostIntoConnectionTable. The temporary profile entry
                ' removed is the one keyed by the domain name.
                If blnCurrentIsStoreProfile And Not String.IsNullOrEmpty(strCurrentPassword) Then
                    ProfileManagment.AddProfile(strCurrentUserName, strCurrentPassword)
                    ADConnectionManager.RemoveEntryFromTempTable(strServerName)
                ElseIf Not String.IsNullOrEmpty(strCurrentPassword) Then
                    If ProfileManagment.IsProfileExists(strCurrentUserName) Then
                        ProfileManagment.AddProfile(strCurrentUserName, strCurrentPassword)
                        ADConnectionManager.RemoveEntryFromTempTable(strServerName)
                    End If
                End If

                If CheckandCreateConnectionSettings(System.IO.Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"), strServerName, intServerVersion, blnCurrentIsLocalUser, strCurrentUserName, blnCurrentIsStoreProfile, strCurrentStatus) Then
                    ' Saved with version 0 and both trailing flags False, whereas
                    ' AddHostIntoConnectionTable passes True for both. Its return value is not
                    ' checked.
                    ADConnectionManager.SaveInConnectionTable(Nothing, strServerName, strHostPwd, intServerVersion, blnCurrentIsLocalUser, strCurrentUserName, blnCurrentIsStoreProfile, strCurrentStatus, strCurrentPassword, False, blnCurrentIsDomainAD)
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, AddHostError, "ConnectToServerWithUpdater")
        End Try

        Return blnIsConnected

    End Function


    ''' <summary>
    ''' Rebuilds the domain tree under the first item of tvwEnterprise, which must already exist.
    ''' Each domain node gets one empty child item, so WPF shows an expander, and
    ''' HostEnumerationCallForHostInit replaces that dummy on first expand. If the collection for
    ''' the current mode is empty, the tree keeps its old nodes and no handler is added.
    ''' </summary>
    Private Sub FillTreeViewNodes(ByVal lstDomain As List(Of String), ByVal dicDomain As Dictionary(Of String, Boolean))

        Dim blnblnLocalCredential As Boolean
        'Browser service
        Dim sp As System.Windows.Controls.StackPanel = Nothing
        Dim imgd As Image = Nothing
        Dim bpimg As BitmapImage = Nothing
        Dim nodDomainName As TreeViewItem = Nothing
        Dim NewNode As TreeViewItem = Nothing
        Dim parentNod As TreeViewItem

        parentNod = DirectCast(tvwEnterprise.Items(0), TreeViewItem)

        'Add Host pop up treeview with AD
        Dim txtDname As TextBlock
        Dim chk As CheckBox

        Try
            'Enumeration mode 0- computer browser service,1-Active directory
            If ADConnectionManager.EnumerationMode = 0 Then
                If lstDomain.Count <> 0 Then
                    ' TreeViewItem.Expanded bubbles, so one handler on the TreeView catches the
                    ' expansion of any node. The handler is added again on every call that has
                    ' data. The AlreadyExpandedList check in HostEnumerationCallForHostInit keeps
                    ' repeated invocations from enumerating a domain twice.
                    tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf HostEnumerationCallForHostInit))
                    parentNod.Items.Clear()
                    For Each s As String In lstDomain
                        sp = New System.Windows.Controls.StackPanel()
                        sp.Orientation = System.Windows.Controls.Orientation.Horizontal
                        sp.Height = 15
                        sp.Width = 150
                        txtDname = New TextBlock()
                        bpimg = New BitmapImage()
                        bpimg.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                        imgd = New Image()
                        imgd.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                        imgd.Height = 15
                        sp.Children.Add(imgd)
                        txtDname.Text = s
                        sp.Children.Add(txtDname)
                        NewNode = New TreeViewItem()
                        nodDomainName = New TreeViewItem()
                        NewNode.Header = sp
                        NewNode.Visibility = Visibility.Visible
                        NewNode.Tag = "Domain"
                        NewNode.Items.Add(nodDomainName)
                        NewNode.Margin = New Thickness(4)
                        parentNod.Items.Add(NewNode)
                        sp = Nothing
                    Next
                End If
            ElseIf ADConnectionManager.EnumerationMode = 1 Then
                If dicDomain.Count <> 0 Then
                    tvwEnterprise.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf HostEnumerationCallForHostInit))
                    parentNod.Items.Clear()
                    ' In Active Directory mode, the dictionary value decides the node type. True
                    ' puts a host checkbox straight under the root, with the name as both content
                    ' and tag. False creates an expandable domain node like in browser service
                    ' mode. For example, {"corp": False, "hv01": True} gives one domain node and
                    ' one host checkbox.
                    For Each s As KeyValuePair(Of String, Boolean) In dicDomain
                        blnblnLocalCredential = s.Value
                        sp = New System.Windows.Controls.StackPanel()
                        If blnblnLocalCredential Then
                            chk = New CheckBox()
                            AddHandler chk.Checked, AddressOf Host_Checked
                            AddHandler chk.Unchecked, AddressOf Host_Unchecked 'added to solve the bug - without checked status if the user de-select the host - the host remains in the selected host
                            chk.Height = 15
                            chk.Content = s.Key
                            chk.Margin = New Thickness(5, 0, 0, 0)
                            chk.Tag = s.Key
                            sp.Children.Add(chk)
                            NewNode = New TreeViewItem()
                            nodDomainName = New TreeViewItem()
                            NewNode.Header = sp
                            NewNode.Tag = "HOST"
                            NewNode.Margin = New Thickness(4)
                            parentNod.Items.Add(NewNode)
                        Else
                            sp.Orientation = System.Windows.Controls.Orientation.Horizontal
                            sp.Height = 15
                            sp.Width = 150
                            txtDname = New TextBlock()
                            bpimg = New BitmapImage()
                            bpimg.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                            imgd = New Image()
                            imgd.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                            imgd.Height = 15
                            sp.Children.Add(imgd)
                            txtDname.Text = s.Key
                            sp.Children.Add(txtDname)
                            NewNode = New TreeViewItem()
                            nodDomainName = New TreeViewItem()
                            NewNode.Header = sp
                            NewNode.Visibility = Visibility.Visible
                            NewNode.Tag = "Domain" 'added to solve the bug AD - if the two different domains with same child names-when the user check the host mark the already checked host will move to another domain
                            NewNode.Items.Add(nodDomainName)
                            NewNode.Margin = New Thickness(4)
                            parentNod.Items.Add(NewNode)
                        End If
                        sp = Nothing
                    Next

                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "WDomainSelection", "FillTreeViewNodes")
        End Try

    End Sub

    'Collect the hosts available in a domain when its node is expanded
    Private Sub HostEnumerationCallForHostInit(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Runs when any tree node expands. For a domain node not handled before, it reads the
        ' domain name from the header's TextBlock into SelectedDomain and clears the dummy child.
        ' If GetBindingOptions returns True, it opens the credential popup. Otherwise it lists the
        ' domain's hosts on a worker task. The wait cursor is reset in Finally on every path,
        ' including the early exit.
        Dim lbl As New TextBlock
        Dim fsp As New StackPanel

        Dim strHostUserName As String = ""
        Dim strHostPwd As String = ""

        Dim objThreadCollectComputers As Task

        Try

            System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait
            parentNode = DirectCast(e.OriginalSource, TreeViewItem)

            'If ser double clicks on already bind domain, then return and dont process his request
            If (AlreadyExpandedList.Contains(parentNode)) Then
                Exit Sub
            End If

            ' The node is recorded before its tag is checked, so the root and any other expandable
            ' node are also handled only once.
            AlreadyExpandedList.Add(parentNode)

            If parentNode.Tag = "Domain" Then
                fsp = DirectCast(parentNode.Header, StackPanel)
                parentNode.Items.Clear()
                For Each ap As Object In fsp.Children
                    ' The header is the StackPanel built by FillTreeViewNodes, holding an Image
                    ' and a TextBlock. The TextBlock carries the domain name.
                    If ap.GetType().ToString() = "System.Windows.Controls.TextBlock" Then
                        lbl = DirectCast(ap, TextBlock)
                        SelectedDomain = lbl.Text
                    End If
                Next

                If ADConnectionManager.EnumerationMode = 0 Then

                    System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait

                    ' In this branch the popup takes over. btnConnectDomain_Click later starts the
                    ' enumeration into parentNode, and btnDomainCancel_Click marks the node empty.
                    If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                        System.Windows.Input.Mouse.OverrideCursor = Nothing
                        'load credential window using popup
                        txtDomainName.Text = SelectedDomain
                        TabConfiguredHost.IsEnabled = False
                        ConnectPopup.IsOpen = True
                        ConnectPopup.StaysOpen = True

                    Else

                        System.Windows.Input.Mouse.OverrideCursor = Nothing
                        ' The node and domain are copied into locals for the task, so a later
                        ' expand that reassigns parentNode or SelectedDomain cannot change what
                        ' this task fills.
                        Dim nodeTarget As TreeViewItem = parentNode
                        Dim strTargetDomain As String = SelectedDomain
                        objThreadCollectComputers = Task.Factory.StartNew(Sub() HostEnumerationInBrowserService(nodeTarget, strTargetDomain))

                    End If


                ElseIf ADConnectionManager.EnumerationMode = 1 Then

                    If ADConnectionManager.GetBindingOptions(SelectedDomain, False, Nothing) Then
                        System.Windows.Input.Mouse.OverrideCursor = Nothing
                        'load credential window using popup
                        txtDomainName.Text = SelectedDomain
                        TabConfiguredHost.IsEnabled = False
                        ConnectPopup.IsOpen = True
                        ConnectPopup.StaysOpen = True

                    Else

                        System.Windows.Input.Mouse.OverrideCursor = Nothing
                        Dim nodeTarget As TreeViewItem = parentNode
                        Dim strTargetDomain As String = SelectedDomain
                        objThreadCollectComputers = Task.Factory.StartNew(Sub() HostEnumerationInActiveDirectory(nodeTarget, strTargetDomain))

                    End If

                End If

            End If

        Catch ex As Exception
            System.Windows.Input.Mouse.OverrideCursor = Nothing
        Finally
            System.Windows.Input.Mouse.OverrideCursor = Nothing
        End Try

    End Sub

    'Collecting the host in treeview for comp browse service 
    Private Sub HostEnumerationInBrowserService(ByVal NodeParent As TreeViewItem, ByVal DomainName As String)
        ' Runs on a worker task for browser service mode. It queues a "Collecting Host list"
        ' placeholder row, caches the domain's credentials and then lists the hosts. The
        ' placeholder is queued with BeginInvoke before any host row, and the Dispatcher runs
        ' same-priority items in order, so it is always child 0 when AddNodesForEnterpriseBrowser
        ' removes index 0 at the end.
        Dim lbl As TextBlock
        Dim ndNode As System.Windows.Controls.TreeViewItem
        Dim plide As SmallLoading
        Dim sb As StackPanel
        Dim bLoc As Boolean
        Dim cusername As String = ""
        Dim cpassword As String = ""

        Try
            Dispatcher.BeginInvoke(New Action(Sub()

                                                  lbl = New TextBlock()
                                                  plide = New SmallLoading()
                                                  sb = New StackPanel()
                                                  ndNode = New TreeViewItem()
                                                  sb.Orientation = Orientation.Horizontal
                                                  lbl.Text = "Collecting Host list for " & DomainName
                                                  sb.Children.Add(plide)
                                                  sb.Children.Add(lbl)
                                                  ndNode.Header = sb
                                                  NodeParent.Items.Add(ndNode)

                                              End Sub))

            'Collect credential and store in Slot : up
            ADConnectionManager.GetBindingCredentials(DomainName, cusername, cpassword, bLoc)

            'Set Default Credential for the BUILD process.
            'This might Get Overrided by Vm Specific Credential within the BUILD Process for ACL
            ADConnectionManager.IsLocalBinding = IsLocalCredential

            SyncLock htCredentials
                If Not htCredentials.ContainsKey(DomainName) Then
                    'Store slot : up - for this item.
                    htCredentials.Add(DomainName, New String() {cusername, cpassword, CStr(bLoc)})
                End If
            End SyncLock

            AddNodesForEnterpriseBrowser(DomainName, NodeParent, cusername, cpassword, bLoc)

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "HostEnumerationInBrowserService")
        End Try

    End Sub

    'Lists the hosts of a domain collected through the computer browser service
    Private Function AddNodesForEnterpriseBrowser(ByRef strDomainName As String, ByRef objNode As TreeViewItem, ByVal strUserName As String, ByVal strPassword As String, ByVal blnLocal As Boolean) As Boolean

        ' Lists a domain's hosts from the tblServers table as checkbox nodes, using an ADODB file
        ' database when BackEndDatabase is 0 and prefixed SQL tables when it is 1. If the query
        ' finds no rows, Utilities.GetComputersInDomain is called first, with the given
        ' credentials. Node creation is queued to the UI thread. The Finally block removes the
        ' placeholder and adds "No Host Found" when nothing else remains. It always returns True.
        Dim blnResult As Boolean
        Dim blnState As Boolean
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim strSQL As String = String.Empty
        blnState = False
        Dim nodeParent As TreeViewItem = objNode
        Dim strDomain As String

        Try
            strDomain = strDomainName
            blnResult = True

            If ADConnectionManager.BackEndDatabase = 0 Then
                ' Single quotes are doubled so the domain stays inside the SQL literal. For
                ' example, O'Hara becomes 'O''Hara'.
                strSQL = "Select * from [tblServers] where [Domain Name]='" & Replace(strDomain, "'", "''") & "'"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & Replace(strDomain, "'", "''") & "'"
            End If

            ' IIf evaluates both of its arguments. Here both only build a path or database name,
            ' so the unused one has no side effect.
            If Not HasData(strSQL, CStr(IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName()))) Then
                Utilities.GetComputersInDomain(strDomain, CurrentPath("HyperVMain.lst", True), strUserName, strPassword, blnLocal)
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                objConnection = CreateObject("ADODB.Connection")
                objRecordset = CreateObject("ADODB.Recordset")
                OpenConnection(objConnection, CurrentPath("HyperVMain.lst", True))
                OpenRecordSet(objRecordset, "Select * from tblServers where [Domain Name]='" & Replace(strDomain, "'", "''") & "'", objConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                If OpenDBConnectionEx(objConnection, ADConnectionManager.GetSQLDBName()) Then
                    OpenRecordsetEx(objConnection, objRecordset, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & Replace(strDomain, "'", "''") & "'")
                End If
            End If

            While Not objRecordset.EOF
                ' Declared inside the loop so each queued lambda captures its own row's host name
                ' rather than the last one read.
                Dim strHostName As String
                strHostName = CStr(objRecordset("Host Name").Value)
                Dispatcher.BeginInvoke(New Action(Sub()
                                                      Dim chkHost As New CheckBox()
                                                      Dim spHost As New StackPanel()
                                                      Dim tviHost As New TreeViewItem()
                                                      spHost.Orientation = Orientation.Horizontal
                                                      chkHost.Height = 15
                                                      AddHandler chkHost.Checked, AddressOf Host_Checked
                                                      AddHandler chkHost.Unchecked, AddressOf Host_Unchecked
                                                      chkHost.Content = strHostName
                                                      chkHost.Margin = New Thickness(5, 0, 0, 0)
                                                      ' This array becomes the htChecked value when the
                                                      ' box is ticked. btnAddHost_Click reads index 1 as
                                                      ' user, index 2 as password and index 3 as the
                                                      ' "True"/"False" local flag.
                                                      chkHost.Tag = New String() {strDomain, strUserName, strPassword, CStr(blnLocal)}
                                                      spHost.Children.Add(chkHost)
                                                      tviHost.Header = spHost
                                                      tviHost.Tag = "HOST"
                                                      tviHost.Margin = New Thickness(4)
                                                      nodeParent.Items.Add(tviHost)
                                                  End Sub))
                objRecordset.MoveNext()
            End While

            ' On success, the recordset and connection are closed here. The catch closes them only
            ' if they were created.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(objRecordset, True)
            Else
                CloseRecordsetEx(objRecordset)
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "WDomainSelection", "GetHostsinDomainForBrowserService")
            If objRecordset IsNot Nothing Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(objRecordset, True)
                Else
                    CloseRecordsetEx(objRecordset)
                End If
            End If
            If objConnection IsNot Nothing Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(objConnection)
                Else
                    CloseDBConnectionEx(objConnection)
                End If
            End If
        Finally
            ' Queued after every host row, so removing index 0 removes the placeholder, not a
            ' host. If the domain had no hosts, the empty-domain row is added.
            Dispatcher.BeginInvoke(New Action(Sub()
                                                  nodeParent.Items.RemoveAt(0)
                                                  If nodeParent.Items.Count = 0 Then
                                                      MessageShowInEmptyDomain(nodeParent)
                                                  End If
                                              End Sub))
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Adds a ticked host to htChecked under its checkbox text, using the checkbox Tag as the
    ''' value. A name that is already present keeps its first entry. DirectCast throws if the Tag is
    ''' not a String array, and the catch logs that.
    ''' </summary>
    Private Sub Host_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim tchk As New CheckBox
        Dim strHostChild As String = String.Empty
        Dim strHostTagAry As String()

        Try
            tchk = DirectCast(e.OriginalSource, CheckBox)
            strHostChild = tchk.Content
            strHostTagAry = DirectCast(tchk.Tag, String())

            If tchk.IsChecked = True Then
                If Not htChecked.ContainsKey(strHostChild) Then
                    htChecked.Add(strHostChild, strHostTagAry)
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "WDomainSelection", "Host_Checked")
        End Try
    End Sub

    ''' <summary>
    ''' Removes the unticked host's name from htChecked. Because the key is only the host name, any
    ''' unticked box with that name removes the entry.
    ''' </summary>
    Private Sub Host_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim tchk As New CheckBox
        Dim strHostChild As String = String.Empty
        Dim strHostTagAry As String()

        tchk = DirectCast(e.OriginalSource, CheckBox)
        strHostChild = tchk.Content
        strHostTagAry = TryCast(tchk.Tag, String())

        If tchk.IsChecked = False Then
            If htChecked.ContainsKey(strHostChild) Then
                htChecked.Remove(strHostChild)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a "NoHost" row to the given node only when it has no children, and expands the node so
    ''' the row shows. It is used by the enumeration finalizers, which run on the UI thread after
    ''' the placeholder has been removed.
    ''' </summary>
    Private Sub MessageShowInEmptyDomain(ByVal node As TreeViewItem)

        Dim lbl As TextBlock
        Dim fsp As StackPanel
        Dim nodDomainName As TreeViewItem
        Dim imgNoDomain As Image

        Try
            If node.Items.Count = 0 Then

                fsp = New StackPanel()
                fsp.Orientation = Orientation.Horizontal
                lbl = New TextBlock()
                nodDomainName = New TreeViewItem()

                imgNoDomain = New Image()
                imgNoDomain.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                imgNoDomain.Height = 15
                fsp.Children.Add(imgNoDomain)
                lbl.Text = "No Host Found"
                fsp.Children.Add(lbl)
                nodDomainName.Header = fsp
                nodDomainName.Tag = "NoHost"
                nodDomainName.Margin = New Thickness(4)
                node.Items.Add(nodDomainName)
                node.IsExpanded = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    'Collects the hosts within the domain. Used for AD option
    Private Sub HostEnumerationInActiveDirectory(ByVal objNode As TreeViewItem, ByVal strDomainName As String)

        ' Active Directory counterpart of HostEnumerationInBrowserService. It shows the same
        ' placeholder row, caches credentials the same way, then hands off to LoadServersInAD. It
        ' runs on a worker task.
        Dim ndNode As TreeViewItem
        Dim lbl As TextBlock
        Dim plide As SmallLoading
        Dim sb As StackPanel
        Dim bLoc As Boolean
        Dim cusername As String = ""
        Dim cpassword As String = ""

        Try
            Dispatcher.BeginInvoke(New Action(Sub()
                                                  lbl = New TextBlock()
                                                  plide = New SmallLoading()
                                                  sb = New StackPanel()
                                                  ndNode = New TreeViewItem()
                                                  sb.Orientation = Orientation.Horizontal
                                                  lbl.Text = "Collecting Host list for " & strDomainName
                                                  sb.Children.Add(plide)
                                                  sb.Children.Add(lbl)
                                                  ndNode.Header = sb
                                                  objNode.Items.Add(ndNode)

                                              End Sub))

            'Collect credential and store in Slot : up
            ADConnectionManager.GetBindingCredentials(strDomainName, cusername, cpassword, bLoc)

            'Set Default Credential for the BUILD process.
            'This might Get Overrided by Vm Specific Credential within the BUILD Process for ACL
            ADConnectionManager.IsLocalBinding = IsLocalCredential

            SyncLock htCredentials
                If Not htCredentials.ContainsKey(strDomainName) Then
                    'Store slot : up - for this item.
                    htCredentials.Add(strDomainName, New String() {cusername, cpassword, CStr(bLoc)})
                End If
            End SyncLock

            LoadServersInAD(objNode, strDomainName, cusername, cpassword, bLoc)

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "HostEnumerationInActiveDirectory")
        End Try


    End Sub

    ''' <summary>
    ''' Runs on the enumeration task. GetADComputersInDomain is called on the shared dlg02 with the
    ''' domain's credentials, then AddNodesForAD is queued on the UI thread because it creates
    ''' controls and changes the tree. CStr(False) passes the text "False".
    ''' </summary>
    Public Sub LoadServersInAD(ByVal objNode As TreeViewItem, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal IsLocal As Boolean)

        Try
            Dim methodParam As String = strUserName
            Dim methodParam1 As String = strPassword
            Dim boolParam As Boolean = IsLocal

            dlg02.GetADComputersInDomain(methodParam, methodParam1, boolParam, Nothing, Nothing, False, CStr(False), strDomainName, True)

            Dispatcher.BeginInvoke(New Action(Sub() AddNodesForAD(objNode, strDomainName, IsLocal)))

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the domain's distinct rows from tblADServers and adds a checkbox node for each host
    ''' under ATTree, on the UI thread. No return type is declared and no value is returned, so
    ''' callers get Nothing. The Finally block removes the placeholder at index 0, adds the
    ''' empty-domain row if nothing is left, and closes the recordset and connection.
    ''' </summary>
    Public Function AddNodesForAD(ByRef ATTree As TreeViewItem, ByRef strDomainName As String, ByVal blnLocalCred As Boolean)

        Dim Alias1 As Object = Nothing
        Dim Alias2 As Object = Nothing
        Dim strSQL As String = String.Empty
        Dim blnState As Boolean = False
        Dim blnResult As Boolean = False
        Dim p As New TreeViewItem
        Dim chk1 As CheckBox
        Dim sp1 As StackPanel
        Dim tvi1 As TreeViewItem
        Dim txtDname1 As TextBlock

        Try
            Dim strDomainNameAD As String = strDomainName
            If ADConnectionManager.BackEndDatabase = 0 Then
                Alias1 = CreateObject("ADODB.Connection")
                Alias2 = CreateObject("ADODB.Recordset")
                blnState = OpenConnection(Alias1, CurrentPath("HyperVMain.lst", True))
            Else
                blnState = OpenDBConnectionEx(Alias1, ADConnectionManager.GetSQLDBName())
            End If
            If blnState Then

                If ADConnectionManager.BackEndDatabase = 0 Then
                    blnResult = OpenRecordSet(Alias2, "Select distinct * from tblADServers where [Domain Name]='" & Replace(strDomainNameAD, "'", "''") & "'", Alias1, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnResult = OpenRecordsetEx(Alias1, Alias2, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(strDomainNameAD, "'", "''") & "'")
                End If

                If blnResult Then
                    While Not Alias2.EOF
                        chk1 = New CheckBox()
                        sp1 = New StackPanel()
                        sp1.Orientation = Orientation.Horizontal
                        txtDname1 = New TextBlock()

                        sp1 = New StackPanel()
                        sp1.Orientation = Orientation.Horizontal
                        txtDname1 = New TextBlock()

                        chk1 = New CheckBox()
                        chk1.Height = 15
                        AddHandler chk1.Checked, AddressOf Host_Checked
                        AddHandler chk1.Unchecked, AddressOf Host_Unchecked 'added to solve the bug - without checked status if the user de-select the host - the host remains in the selected host
                        chk1.Content = Alias2("Host Name").value
                        chk1.Margin = New Thickness(5, 0, 0, 0)

                        ' The Tag is built from the window's Username and Password properties, not
                        ' from the credentials passed to LoadServersInAD. The Boolean becomes
                        ' "True" or "False" in the String array, which btnAddHost_Click later
                        ' parses.
                        Dim chkvalues As String() = New String() {strDomainNameAD, Username, Password, blnLocalCred}

                        chk1.Tag = chkvalues

                        sp1.Children.Add(chk1)
                        tvi1 = New TreeViewItem()
                        p = New TreeViewItem()


                        tvi1.Header = sp1
                        tvi1.Tag = "HOST"
                        tvi1.Margin = New Thickness(4)
                        ATTree.Items.Add(tvi1)
                        sp1 = Nothing
                        Alias2.MoveNext()

                    End While
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    Dim bForce As Boolean = True
                    CloseRecordset(Alias2, bForce)
                Else
                    CloseRecordsetEx(Alias2)
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(Alias1)
                Else
                    CloseDBConnectionEx(Alias1)
                End If
            End If
            ' Exit Try still passes through the Finally block, so the placeholder is removed
            ' whether or not rows were read.
            Exit Try
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, AddHostError, "AddNodesForAD")
        Finally
            ATTree.Items.RemoveAt(0)
            If ATTree.Items.Count = 0 Then
                MessageShowInEmptyDomain(ATTree)
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                Dim bForce As Boolean = True
                CloseRecordset(Alias2, bForce)
            Else
                CloseRecordsetEx(Alias2)
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(Alias1)
            Else
                CloseDBConnectionEx(Alias1)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as cboUserName_SelectionChanged, for the add-domain popup: a saved profile
    ''' first, then column 2 of the TempProfileTable row found by key. The password box is cleared
    ''' first.
    ''' </summary>
    Private Sub cbodomainUserName_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        Dim drFind As DataRow

        Try

            If cbodomainUserName.Items.Count > 0 Then
                txtdomainPassword.Clear()
                If Not String.IsNullOrEmpty(cbodomainUserName.SelectedItem.ToString()) Then
                    If ProfileManagment.IsProfileExists(cbodomainUserName.SelectedItem.ToString()) Then
                        txtdomainPassword.Password = ProfileManagment.GetPasswordForProfile(cbodomainUserName.SelectedItem.ToString())
                    Else
                        If ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                            drFind = Nothing
                            drFind = ADConnectionManager.TempProfileTable.Rows.Find(cbodomainUserName.SelectedItem.Trim())
                            If drFind IsNot Nothing Then
                                txtdomainPassword.Password = drFind(2).ToString()
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, AddHostError, "cbodomainUserName_SelectionChanged")
        End Try

    End Sub

    ''' <summary>
    ''' Opens the local-domain popup on click or hover. popLocal_MouseLeave closes it.
    ''' </summary>
    Private Sub ToggleButtonLocalDomain_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        backPopUp.IsOpen = True
    End Sub

    Private Sub ToggleButtonLocalDomain_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        backPopUp.IsOpen = True
    End Sub

    ''' <summary>
    ''' Checking connect-as disables the manual credential fields through chkConnectas_Checked.
    ''' Selecting tab 0 shows the manual-entry header, and the profile list is then loaded with the
    ''' current user preselected.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Try
            chkConnectas.IsChecked = True
            TabConfiguredHost.SelectedIndex = 0
            LoadExistingProfiles(cboUserName)
            grdConfigureHost.Visibility = Visibility.Visible
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "Window_Loaded")
        End Try

    End Sub

    Public Sub LoadExistingProfiles(ByRef cboUserName As ComboBox)

        Dim intIndex As Integer
        Dim lstProfiles As New List(Of String)
        intIndex = 0
        Dim intSelectedIndex As Integer

        Try
            cboUserName.Items.Clear()
            lstProfiles = ProfileManagment.GetProfiles()

            For Each strProfile As String In lstProfiles
                cboUserName.Items.Add(strProfile)
            Next

            If cboUserName.Items.Count > 0 Then
                If ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    intIndex = cboUserName.Items.IndexOf(Environment.UserDomainName & "\" & Environment.UserName)
                Else
                    intIndex = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If

                ' IndexOf returns -1 when the current user is not among the profiles, so it is
                ' appended. The later IndexOf therefore always finds a valid index.
                If intIndex = -1 Then
                    If ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                        cboUserName.Items.Add(Environment.UserDomainName & "\" & Environment.UserName)
                    Else
                        cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                    End If
                End If
            ElseIf ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                cboUserName.Items.Add(Environment.UserDomainName & "\" & Environment.UserName)
            Else
                cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
            End If

            If cboUserName.Items.Count > 0 Then
                intSelectedIndex = 0
                If ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    intSelectedIndex = cboUserName.Items.IndexOf(Environment.UserDomainName & "\" & Environment.UserName)
                Else
                    intSelectedIndex = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If
                cboUserName.SelectedIndex = intSelectedIndex
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, AddHostError, "LoadExistingProfiles")
        End Try

    End Sub

    'When the user selects the source of hosts, the available domains are loaded
    Private Sub optNetBrowser_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optNetBrowser.Checked, optAD.Checked
        ' Handles both source options. Domains are collected on a worker task while a loading
        ' panel hides the tree. The continuation sets EnumerationMode only after collection
        ' finishes, then queues the tree rebuild on the UI thread, so FillTreeViewNodes sees the
        ' new mode and the filled collection. The add-domain button is shown only for Active
        ' Directory. ContinueWith also runs when the first task fails, and in that case the tree
        ' is rebuilt from whatever was collected.
        Dim dict As New Dictionary(Of String, Boolean)
        Dim lstDomain As List(Of String) = New List(Of String)
        Dim objTask As Task
        Dim pLoad As Loading

        Try
            pLoad = New Loading()
            LoadingPanel.Children.Clear()
            LoadingPanel.Children.Insert(0, pLoad)
            tvwEnterprise.Visibility = Visibility.Hidden
            LoadingPanel.Visibility = Visibility.Visible

            If optNetBrowser.IsChecked = True Then
                objTask = Task.Factory.StartNew(Sub()
                                                    Dim methodParam As String = "computers"
                                                    Dim boolParam As Boolean = False
                                                    GetDomainsForBrowserService(lstDomain, methodParam, boolParam)
                                                End Sub)
                objTask.ContinueWith(Sub()
                                         ADConnectionManager.EnumerationMode = 0
                                         Dispatcher.BeginInvoke(New Action(Sub()
                                                                               btnAddDoamin.Visibility = Visibility.Hidden
                                                                               FillTreeViewNodes(lstDomain, dict)
                                                                               tvwEnterprise.Visibility = Visibility.Visible
                                                                               LoadingPanel.Visibility = Visibility.Hidden
                                                                           End Sub))
                                     End Sub)
            ElseIf optAD.IsChecked = True Then
                objTask = Task.Factory.StartNew(Sub()
                                                    Dim methodParam As String = "computers"
                                                    Dim boolParam As Boolean = False
                                                    GetDomainsAD(dict, methodParam, boolParam)
                                                End Sub)
                objTask.ContinueWith(Sub()
                                         ADConnectionManager.EnumerationMode = 1
                                         Dispatcher.BeginInvoke(New Action(Sub()
                                                                               btnAddDoamin.Visibility = Visibility.Visible
                                                                               FillTreeViewNodes(lstDomain, dict)
                                                                               tvwEnterprise.Visibility = Visibility.Visible
                                                                               LoadingPanel.Visibility = Visibility.Hidden
                                                                           End Sub))
                                     End Sub)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "optNetBrowser_Checked")
        End Try

    End Sub

    ''' <summary>
    ''' Connect-as checked disables the user name, password and store-in-profile controls, and
    ''' unchecked enables them. IsChecked is nullable: an indeterminate state matches neither test,
    ''' so blnState stays False and the controls are disabled.
    ''' </summary>
    Private Sub chkConnectas_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkConnectas.Checked, chkConnectas.Unchecked
        Dim blnState As Boolean
        Try
            If chkConnectas.IsChecked = True Then
                blnState = False
            Else
                If chkConnectas.IsChecked = False Then
                    blnState = True
                End If
            End If

            cboUserName.IsEnabled = blnState
            txtPassword.IsEnabled = blnState
            chkStoreApplet.IsEnabled = blnState
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "chkConnectas_Checked")
        End Try

    End Sub

    ''' <summary>
    ''' Same enabling rule as chkConnectas_Checked, applied to the add-domain popup's credential
    ''' controls.
    ''' </summary>
    Private Sub chkDomainConnectas_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkDomainConnectas.Unchecked, chkDomainConnectas.Checked

        Dim blnState As Boolean
        Try
            If chkDomainConnectas.IsChecked = True Then
                blnState = False
            Else
                If chkDomainConnectas.IsChecked = False Then
                    blnState = True
                End If
            End If

            cbodomainUserName.IsEnabled = blnState
            txtdomainPassword.IsEnabled = blnState
            chkdomainStoreApplet.IsEnabled = blnState
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, AddHostError, "chkDomainConnectas_Checked")
        End Try
    End Sub

End Class
