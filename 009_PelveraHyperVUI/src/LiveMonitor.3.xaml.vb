' Manages the configured-host combo box and adds Active Directory domains to the window's tree
' view. To add a domain, btnDomainOk_Click copies the popup input into the class fields.
' AddDomainToTreeview then runs on a worker task, validates the input, binds through
' ConnectToServerWithUpdater and marshals the result back to the UI thread with Dispatcher.Invoke.
' Host discovery under a domain node depends on ADConnectionManager.EnumerationMode: mode 0 reads
' the server table, filling it first when it has no rows for the domain, and mode 1 enumerates AD
' computers through LoadServersInAD. Both discovery paths report progress to the node through
' DomainLoadProcess on the dispatcher. The domain, user, password and radio-choice fields are
' shared state, written by the button handlers before a task starts and read by the background
' methods.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob

Partial Public Class LiveWindow
    Inherits Window

    ''' <summary>
    ''' Domain name, user name and password captured from the popups by btnDomainOk_Click or
    ''' btnConnectDomain_Click, then read on worker threads by ConnectToServerWithUpdater and
    ''' GetHostFromDomains.
    ''' </summary>
    Private strDomainToConnect As String
    Private strUserNameADDomain As String
    Private strPasswordADDomain As String
    ''' <summary>
    ''' Mirrors rbtnLocalUser: when True, the current Windows identity and default network
    ''' credentials are used instead of the typed user name and password.
    ''' </summary>
    Private bMainDomain As Boolean
    ''' <summary>
    ''' Mirrors rbtnAllUser; ConnectToServerWithUpdater carries it as bRemoveSubDomain into the
    ''' profile decision and the saved connection settings.
    ''' </summary>
    Private bAllDomain As Boolean
    ''' <summary>
    ''' Domain node that discovered hosts or the "No Host Found" placeholder are added under; it is
    ''' not assigned in this file.
    ''' </summary>
    Private objDomainTreeViewItem As TreeViewItem
    ''' <summary>
    ''' Set True when the add-domain popup opens and False when it is cancelled.
    ''' </summary>
    Private IsDomainExist As Boolean


    ''' <summary>
    ''' Runs on a worker task started by btnConnectDomain_Click or GetHostFromDomains. It asks dlg02
    ''' to enumerate the domain's AD computers, then posts one "Add Servers" update for the node.
    ''' BeginInvoke is used because tree nodes may only be changed on the dispatcher thread. Errors
    ''' are logged and not rethrown, so a ContinueWith attached by the caller still runs.
    ''' </summary>
    Public Sub LoadServersInAD(objNode As TreeViewItem, strDomainName As String, strUserName As String, strPassword As String, IsLocal As Boolean)
        Try
            dlg02.GetADComputersInDomain(strUserName, strPassword, IsLocal, Nothing, Nothing, False, False, strDomainName, True)
            Me.Dispatcher.BeginInvoke(New Action(Sub() DomainLoadProcess(objNode, strDomainName, "Add Servers", Nothing)))
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
        End Try
    End Sub

    ''' <summary>
    ''' Each close button's Tag holds the host name it belongs to. The loop finds the combo item
    ''' whose first StackPanel child has the same content, using a case-sensitive match. It asks for
    ''' confirmation and exits at the first match, whether or not the user agreed.
    ''' </summary>
    Private Sub btnClose_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim r As Button
            Dim r1 As ComboBoxItem = Nothing
            Dim bFlag As Boolean = False
            Dim strHost As String = sender.Tag
            For Each item As ComboBoxItem In cboConfiguredHost.Items
                Dim st = DirectCast(item.Content, StackPanel)
                r = st.Children(0)
                If String.Equals(strHost, r.Content, StringComparison.InvariantCulture) Then
                    If MessageBox.Show("Do you want to delete '" & strHost & "' from the list?", mVariables.GStr_MsgCap, MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                        r1 = item
                        bFlag = True
                    End If
                    Exit For
                End If
            Next

            ' Removal happens after the loop so the Items collection is not changed while it is
            ' being enumerated. The host is dropped from the combo box, the stored host entries
            ' and ConfiguredHostlist.
            If bFlag Then
                If Not IsNothing(r1) Then
                    cboConfiguredHost.Items.Remove(r1)
                    cboConfiguredHost.Text = "      Select a Host       "
                    mGlob.DeleteHostEntry(strHost)
                    ConfiguredHostlist.Remove(strHost)
                    ' Item 2 of cboHost is the entry btnHost_Click_1 selects after loading a host.
                    ' If it names the deleted host, both host lists are cleared. This comparison
                    ' ignores case, unlike the match in the loop.
                    If cboHost.Items.Count > 0 Then
                        Dim strHostname As ComboBoxItem = cboHost.Items(2)
                        If String.Equals(strHost, strHostname.Content, StringComparison.InvariantCultureIgnoreCase) Then
                            cboHost.Items.Clear()
                            cboHostList.Items.Clear()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnClose_Click_1")
        End Try
    End Sub

    ''' <summary>
    ''' Runs when a configured host is chosen. It closes the credential popup and resets the stored
    ''' credentials. It then loads binding options and credentials for the host; UserName, Password
    ''' and ISLocalCredential are filled by reference. Finally it starts the "LoadVMs" status and
    ''' loads the host's VMs.
    ''' </summary>
    Private Sub btnHost_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim hostName As String

            If Me.popHostCredential.IsOpen Then
                Me.popHostCredential.IsOpen = False
                Me.popHostCredential.StaysOpen = False
            End If
            UserName = ""
            Password = ""

            Mouse.OverrideCursor = Cursors.Wait
            cboHost.Items.Clear()
            hostName = sender.Content
            ' The condition holds for any SelectedHost that is not Nothing, including an empty
            ' string. Only a host different from the current one clears the VM list and the
            ' counter rows, so data from the previous host does not stay on screen. Both branches
            ' end with the new host stored.
            If Not IsNothing(SelectedHost) Or Not String.IsNullOrEmpty(SelectedHost) Then
                If String.Equals(SelectedHost, hostName) Then
                Else
                    lstvwVM.ItemsSource = Nothing
                    If Not IsNothing(CounterTable) Then
                        If CounterTable.Rows.Count > 0 Then
                            CounterTable.Rows.Clear()
                        End If
                    End If

                End If
                SelectedHost = hostName
            Else
                SelectedHost = hostName
            End If
            ADConnectionManager.GetBindingOptionsForHost(SelectedHost, False, Nothing)
            ADConnectionManager.GetBindingCredentials(SelectedHost, UserName, Password, ISLocalCredential)
            Mouse.OverrideCursor = Nothing
            objStatusUpdater.StartProcess(Nothing, "LoadVMs", Nothing)
            LoadHost(SelectedHost, "", hostVMlist)
            cboHost.SelectedIndex = 2
            cboConfiguredHost.Text = hostName

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnHost_Click_1")
        Finally
            ' The cursor is also reset in Finally, so a failure in the binding or loading calls
            ' does not leave the wait cursor on.
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Resets the add-domain popup to its defaults: current-user option checked, domain and
    ''' password empty, OK disabled. It fills the user combo with saved profiles before opening.
    ''' StaysOpen keeps the popup open while the user clicks elsewhere in the window.
    ''' </summary>
    Private Sub btnAddDomain_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            imgDomainconnect.Visibility = Visibility.Collapsed
            IsDomainExist = True
            txtADDomain.Clear()
            prgbrdomain.Visibility = Visibility.Collapsed
            rbtnLocalUser.IsChecked = True

            pwdDomainPassword.Clear()
            txtADDomain.Focus()
            btnADDomainOK.IsEnabled = False
            LoadExistingProfiles(cboDomainUserName)
            popADDomain.IsOpen = True
            popADDomain.StaysOpen = True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnAddDomain_Click")
        End Try
    End Sub

    Private Sub btnADDomainCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        btnADDomainOK.IsEnabled = True
        popADDomain.IsOpen = False
        popADDomain.StaysOpen = False
        IsDomainExist = False

    End Sub

    ''' <summary>
    ''' Copies the popup values into the class fields before the worker starts, because the
    ''' background methods read only those fields and must not touch controls. The domain and user
    ''' name are trimmed; the password is taken as typed. OK is disabled so a second validation
    ''' cannot start while one runs.
    ''' </summary>
    Private Sub btnDomainOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Try
            imgDomainconnect.Visibility = Visibility.Collapsed
            strDomainToConnect = txtADDomain.Text.Trim()
            strUserNameADDomain = cboDomainUserName.Text.ToString().Trim()
            strPasswordADDomain = pwdDomainPassword.Password
            bMainDomain = rbtnLocalUser.IsChecked
            bAllDomain = rbtnAllUser.IsChecked
            prgbrdomain.Visibility = Visibility.Visible
            txtprogdomain.Text = "Validating Domain '" & strDomainToConnect & "'"
            btnDomainOk.IsEnabled = False
            ' The task is not awaited; AddDomainToTreeview logs its own failures and reports the
            ' outcome through the dispatcher.
            Task.Factory.StartNew(AddressOf AddDomainToTreeview)

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnDomainOk_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Worker-thread step that validates first, then binds. Only when both succeed does it switch
    ''' enumeration to mode 1, read the domains into hashTable and fill the tree on the UI thread.
    ''' The message from a failed step goes to WarningProcess. Dispatcher.Invoke blocks the worker
    ''' until the UI update has finished.
    ''' </summary>
    Private Sub AddDomainToTreeview()
        Dim strValidateConnectionDetails As String = ""
        Dim hashTable As New Dictionary(Of String, Boolean)
        ' hashOU is passed to FillTreeViewNodes empty.
        Dim hashOU As New List(Of String)

        Try
            If ValidateConnectionDetails(strValidateConnectionDetails) Then
                If ConnectToServerWithUpdater(strValidateConnectionDetails) Then
                    ADConnectionManager.EnumerationMode = 1
                    mGlob.GetDomainsAD(hashTable, "computers", False)

                    Me.Dispatcher.Invoke(Sub() FillTreeViewNodes(hashOU, hashTable))
                Else
                    Me.Dispatcher.Invoke(Sub() WarningProcess(objDomainTreeViewItem, strValidateConnectionDetails))
                End If
            Else
                Me.Dispatcher.Invoke(Sub() WarningProcess(objDomainTreeViewItem, strValidateConnectionDetails))
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddDomainToTreeview")
        End Try
    End Sub

    Public Function ConnectToServerWithUpdater(ByRef strErrorMessage As String) As Boolean
        Dim strDomainName As String = String.Empty
        Dim intPortNumber As Integer = 0
        Dim bUseSSL As Boolean = False
        Dim strUserName As String = String.Empty
        Dim bUseSameWindowsCredentials As Boolean = False
        Dim strConnectionState As String = String.Empty
        Dim blnIsConnected As Boolean = False
        Dim strPassword As String = String.Empty
        Dim strComputerName As String = String.Empty
        Dim bRemoveSubDomain As Boolean = False
        Dim strOUpath As String = String.Empty
        Dim blnFirstTime As Boolean = False
        Try
            strDomainName = strDomainToConnect
            If bMainDomain Then
                bUseSameWindowsCredentials = True
                If ISEmpty(My.User.Name) Then
                    strUserName = System.Environment.UserDomainName & "\" & System.Environment.UserName
                Else
                    strUserName = My.User.Name
                End If
            Else
                bUseSameWindowsCredentials = False
                strUserName = strUserNameADDomain
            End If
            If bAllDomain Then bRemoveSubDomain = True Else bRemoveSubDomain = False
            strConnectionState = "Not Connected"

            If bUseSameWindowsCredentials Then
                strPassword = System.Net.CredentialCache.DefaultNetworkCredentials.Password
            Else
                strPassword = strPasswordADDomain
            End If

            If ADConnectionManager.MakeDomainBindingForPopupWindow(strDomainName, strUserName, strPassword, strErrorMessage, bUseSameWindowsCredentials, strOUpath, False) Then
                blnIsConnected = True
                strConnectionState = "Connected"

                ' A profile is saved only when the password is not empty. With bRemoveSubDomain
                ' set it is always saved; otherwise only a profile that already exists is updated.
                ' In both cases the domain's temporary entry is removed.
                If bRemoveSubDomain And Not String.IsNullOrEmpty(strPassword) Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                    ADConnectionManager.RemoveEntryFromTempTable(strDomainName)
                Else
                    If Not String.IsNullOrEmpty(strPassword) Then
                        If ProfileManagment.IsProfileExists(strUserName) Then
                            ProfileManagment.AddProfile(strUserName, strPassword)
                            ADConnectionManager.RemoveEntryFromTempTable(strDomainName)
                        End If
                    End If
                End If
                ' ConnectionDetails.xml under the Settings path is checked or created first, and
                ' the connection is stored in the connection table only when that check returns
                ' True. The port passed is always 0.
                If CheckandCreateConnectionSettings(IO.Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"), strDomainName, intPortNumber, bUseSameWindowsCredentials, strUserName, bRemoveSubDomain, strConnectionState) Then
                    ADConnectionManager.SaveInConnectionTable(Nothing, strDomainName, strOUpath, intPortNumber, bUseSameWindowsCredentials, strUserName, bRemoveSubDomain, strConnectionState, strPassword, False, blnFirstTime)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToServerWithUpdater")
        End Try
        Return blnIsConnected
    End Function

    ''' <summary>
    ''' Fills the password box for the chosen user, first from a saved profile and otherwise from
    ''' the temporary profile table. The lookup uses the trimmed name and takes the password from
    ''' the row's third column. The box is cleared first, so a user with no stored entry leaves it
    ''' empty.
    ''' </summary>
    Private Sub cboDomainUserName_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)

        Try
            Dim row As DataRow
            If cboDomainUserName.Items.Count > 0 Then
                pwdDomainPassword.Clear()
                If Not String.IsNullOrEmpty(cboDomainUserName.SelectedItem.ToString) Then
                    If ProfileManagment.IsProfileExists(cboDomainUserName.SelectedItem.ToString()) Then
                        pwdDomainPassword.Password = ProfileManagment.GetPasswordForProfile(cboDomainUserName.SelectedItem.ToString())
                    Else
                        If ADConnectionManager.TempProfileTable.Rows.Count > 0 Then

                            row = Nothing
                            ' Rows.Find searches by primary key, so TempProfileTable must have a
                            ' primary key set on the user-name column.
                            row = ADConnectionManager.TempProfileTable.Rows.Find(cboDomainUserName.SelectedItem.Trim())
                            If row IsNot Nothing Then
                                pwdDomainPassword.Password = row(2).ToString()
                            End If
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cbodomainUserName_SelectionChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Fails with "Enter a domain name." when the domain is empty; otherwise the result is whatever
    ''' ValidateContextDetails returns, and that call also sets the message. r is returned only
    ''' after an exception, and it is True then if the domain check had passed.
    ''' </summary>
    Private Function ValidateConnectionDetails(ByRef strErrorMessage As String) As Boolean
        Dim r As Boolean = False
        Try
            If String.IsNullOrEmpty(strDomainToConnect) Then
                strErrorMessage = "Enter a domain name."
                Return False
            Else
                r = True
            End If
            If ValidateContextDetails(strErrorMessage) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateConnectionDetails")
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Connect button of the credential popup. The name check ignores routed Click events that
    ''' bubble up from other buttons inside the popup. After valid details and a successful
    ''' connection, it closes the popup and starts host discovery on a task chosen by
    ''' EnumerationMode. Any other mode value starts nothing. On failure the message is shown in the
    ''' error label.
    ''' </summary>
    Private Sub btnConnectDomain_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnConnectDomain.Click
        Dim strDomain As String
        Dim objNode As TreeViewItem
        Try
            If String.Equals(e.OriginalSource.Name.ToString(), "btnConnectDomain", StringComparison.InvariantCultureIgnoreCase) Then
                lblADConnectorError.Visibility = Visibility.Collapsed
                strUserNameADDomain = cboADConnector.Text.Trim()
                strPasswordADDomain = pwdADConnector.Password
                strDomain = txtADConnectorDomain.Text
                Dim objTask As Task
                Dim strErrorMessage As String = ""
                If ValidateContextDetails(strErrorMessage) Then
                    If mGloblive.ConnectToDomainWithUpdater(mGlob.SelectedDomain, strUserNameADDomain, strPasswordADDomain, strErrorMessage) Then
                        ' The node and domain are held in locals, so the task's lambda uses the
                        ' values from the time of the click.
                        objNode = objDomainTreeViewItem
                        btnADDomainOK.IsEnabled = True
                        popADConnector.IsOpen = False
                        popADConnector.StaysOpen = False
                        If ADConnectionManager.EnumerationMode = 0 Then
                            objTask = Task.Factory.StartNew(Sub() GetHostsinDomainForBrowserService(strDomain, objNode, strUserNameADDomain, strPasswordADDomain, False))
                        ElseIf ADConnectionManager.EnumerationMode = 1 Then
                            objTask = Task.Factory.StartNew(Sub() LoadServersInAD(objNode, strDomain, strUserNameADDomain, strPasswordADDomain, False))
                        End If
                    Else
                        lblADConnectorError.Visibility = Visibility.Visible
                        lblADConnectorError.Content = strErrorMessage
                    End If
                Else
                    lblADConnectorError.Visibility = Visibility.Visible
                    lblADConnectorError.Content = strErrorMessage
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnConnectDomain_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a single "No Host Found" child with an icon to the domain node, only when the node has
    ''' no children, and expands it. Tag "NoHost" marks the item as a placeholder.
    ''' </summary>
    Private Sub AddNoHostIteminToTreeview()
        Dim lbl As TextBlock
        Dim stk As StackPanel
        Dim _TreeViewItem As TreeViewItem
        Dim img As Image
        Try
            If objDomainTreeViewItem.Items.Count = 0 Then
                stk = New StackPanel
                stk.Orientation = Orientation.Horizontal
                lbl = New TextBlock
                _TreeViewItem = New TreeViewItem
                img = New Image
                img.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                img.Height = 15
                stk.Children.Add(img)
                lbl.Text = "No Host Found"
                stk.Children.Add(lbl)
                _TreeViewItem.Header = stk
                _TreeViewItem.Tag = "NoHost"
                _TreeViewItem.Margin = New Thickness(4)
                objDomainTreeViewItem.Items.Add(_TreeViewItem)
                objDomainTreeViewItem.IsExpanded = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddNoHostIteminToTreeview")
        End Try
    End Sub

    ''' <summary>
    ''' Starts host discovery for objDomainTreeViewItem on a task chosen by EnumerationMode and
    ''' chains ModuleEnumerationcompleted to run after it finishes. Mode 0 uses the given computer
    ''' name and credentials. Mode 1 ignores the parameters and uses the class fields instead.
    ''' </summary>
    Private Sub GetHostFromDomains(strComputerName As String, strUserName As String, strPassword As String, IsLocal As Boolean)
        Try

            If ADConnectionManager.EnumerationMode = 0 Then
                Dim obj As Task = Task.Factory.StartNew(Sub() GetHostsinDomainForBrowserService(strComputerName, objDomainTreeViewItem, strUserName, strPassword, IsLocal))
                obj.ContinueWith(Sub(t) ModuleEnumerationcompleted(t))
            ElseIf ADConnectionManager.EnumerationMode = 1 Then
                Dim obj As Task = Task.Factory.StartNew(Sub() LoadServersInAD(objDomainTreeViewItem, strDomainToConnect, strUserNameADDomain, strPasswordADDomain, bMainDomain))
                obj.ContinueWith(Sub(t) ModuleEnumerationcompleted(t))
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetHostFromDomains")
        End Try
    End Sub

    ''' <summary>
    ''' Cancel button of the connector popup. It closes the popup and adds the placeholder, so the
    ''' domain node does not stay empty.
    ''' </summary>
    Private Sub btnCancel_Click_Serevr(sender As Object, e As RoutedEventArgs) Handles btnDomainCancel.Click
        If String.Equals(e.OriginalSource.Name.ToString(), "btnDomainCancel", StringComparison.InvariantCultureIgnoreCase) Then
            btnADDomainOK.IsEnabled = True
            popADConnector.StaysOpen = False
            popADConnector.IsOpen = False
            AddNoHostIteminToTreeview()
        End If

    End Sub

    ''' <summary>
    ''' Mode-0 discovery. It first checks the server table for rows of this domain: the list file
    ''' when BackEndDatabase is 0, or the prefixed SQL table when it is 1. If there are none,
    ''' Utilities.GetComputersInDomain fills it. It then reads the rows and posts one "Discovering
    ''' server" update per host. "Discovered All Servers" is posted from Finally, so the node gets a
    ''' final update even after an error.
    ''' </summary>
    Private Function GetHostsinDomainForBrowserService(ByRef curPath As String, ByRef objNode As TreeViewItem, strUserName As String, strPassword As String, IsLocal As Boolean) As Boolean
        Dim blnFirstTime As Boolean = False
        Dim con As Object = Nothing
        Dim rs As Object = Nothing
        Dim strSelectQuery As String = String.Empty
        Dim _TreeNode As TreeViewItem = objNode
        GetHostsinDomainForBrowserService = False
        Dim _DomainName As String
        Try
            _DomainName = curPath
            ' Single quotes are doubled so the domain name can sit inside the SQL string literal;
            ' for example, a'b becomes a''b.
            Dim strDomainFilter As String = Replace(_DomainName, "'", "''")
            GetHostsinDomainForBrowserService = True
            If ADConnectionManager.BackEndDatabase = 0 Then
                strSelectQuery = "Select * from [tblServers]"
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                strSelectQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
            End If

            Dim bResult = HasData(strSelectQuery & " where DomainName='" & strDomainFilter & "'", IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName()))

            If bResult = False Then
                Utilities.GetComputersInDomain(_DomainName, CurrentPath("HyperVMain.lst", True), strUserName, strPassword, IsLocal)
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                con = CreateObject("ADODB.Connection")
                rs = CreateObject("ADODB.Recordset")

                mGloblive.OpenConnection(con, CurrentPath("HyperVMain.lst", True))
                OpenRecordSet(rs, "Select * from tblServers where DomainName='" & strDomainFilter & "'", con, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                If OpenDBConnectionEx(con, ADConnectionManager.GetSQLDBName()) Then
                    OpenRecordsetEx(con, rs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]" & " where DomainName='" & strDomainFilter & "'")
                End If
            End If
            Do While Not rs.EOF
                ' The host name is copied into a local before BeginInvoke. Each queued update
                ' therefore keeps its own name, even though the recordset moves on before the
                ' dispatcher runs the action.
                Dim strHostName As String = rs("Host Name").Value
                Me.Dispatcher.BeginInvoke(New Action(Sub() DomainLoadProcess(_TreeNode, _DomainName, "Discovering server " & strHostName, Nothing)))
                rs.MoveNext()
            Loop

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "GetHostsinDomainForBrowserService")
        Finally
            ' Closing runs in its own Try, so a close failure is logged and does not prevent the
            ' final progress update.
            Try
                If ADConnectionManager.BackEndDatabase = 0 Then
                    If rs IsNot Nothing Then CloseRecordset(rs, True)
                    If con IsNot Nothing Then CloseConnection(con)
                Else
                    If rs IsNot Nothing Then CloseRecordsetEx(rs)
                    If con IsNot Nothing Then CloseDBConnectionEx(con)
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "GetHostsinDomainForBrowserService")
            End Try
            Me.Dispatcher.BeginInvoke(New Action(Sub() DomainLoadProcess(_TreeNode, _DomainName, "Discovered All Servers", Nothing)))

        End Try
    End Function

End Class
