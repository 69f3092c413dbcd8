Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Management.Automation
Imports Pelvera.Hyper_V.Importer
Imports Pelvera.Hyper_V.Active_Directory
Imports Pelvera.Hyper_V.Engine
Imports Pelvera.Hyper_V.Monitor
Imports Pelvera.Hyper_V.Inventory
Imports Pelvera.Hyper_V_Reporter.Analyzer
Imports Pelvera.Hyper_V_Monitor.Analyzer
Imports Hyper_V_Suite_Common

Partial Public Class pgDomainSelection
    Inherits System.Windows.Controls.Page














    ''' <summary>
    ''' Records a host as a connection. It first updates the stored profile keyed by
    ''' activeDirectoryPath, then ensures the settings file exists, then saves the row through
    ''' ADConnectionManager.SaveInConnectionTable. The updated table is persisted with
    ''' mGlob.SaveConnectionIntoDB, and the host is added to dictConnectedDomain. Nothing here binds
    ''' to the host, so the row is saved with the fixed status "Connected".
    ''' </summary>
    Private Sub AddHostIntoConnectionTable(ByVal strHostName As String, ByVal activeDirectoryPath As String, ByVal strDomainName As String, ByVal blnIsUseCurrentContext As Boolean, ByVal blnIsUseNewContext As Boolean)
        Dim strDisplayName As String = ""
        Dim strType As String = ""
        Try
            Dim status As String = "Connected"
            ' strType starts as the domain name and is handed to Utilities.GetHostMachineInfo
            ' together with strDisplayName, which starts empty. The display name is what is later
            ' saved and stored in dictConnectedDomain.
            strType = strDomainName
            ' A new context always writes the profile. Otherwise the profile is only rewritten
            ' when one already exists for this path. Either way, the host's entry in the temporary
            ' profile table is removed after it is written.
            If (blnIsUseNewContext And Not String.IsNullOrEmpty(strDomainName)) Then
                ProfileManagment.AddProfile(activeDirectoryPath, strDomainName)
                ADConnectionManager.RemoveEntryFromTempTable(strHostName)
            Else
                If Not String.IsNullOrEmpty(strDomainName) Then
                    'check its already existing as a profile
                    If ProfileManagment.IsProfileExists(activeDirectoryPath) Then
                        ProfileManagment.AddProfile(activeDirectoryPath, strDomainName)
                        ADConnectionManager.RemoveEntryFromTempTable(strHostName)
                    End If
                End If
            End If
            Utilities.GetHostMachineInfo(strHostName, activeDirectoryPath, strType, strDisplayName)
            ' The save only happens when CheckandCreateConnectionSettings returns True. That is
            ' the case unless creating ConnectionDetails.xml throws.
            If Me.CheckandCreateConnectionSettings(IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"), strHostName, 0, blnIsUseCurrentContext, activeDirectoryPath, blnIsUseNewContext, status) Then
                If ADConnectionManager.SaveInConnectionTable(Nothing, strHostName, strDisplayName, 0, blnIsUseCurrentContext, activeDirectoryPath, blnIsUseNewContext, status, strDomainName, True, True) Then
                    ' The table is read back from ADConnectionManager after the save, persisted,
                    ' and then assigned back to the same property.
                    Dim dtConnectionTable As DataTable = ADConnectionManager.ConnectionTable
                    Call mGlob.SaveConnectionIntoDB(dtConnectionTable)
                    ADConnectionManager.ConnectionTable = dtConnectionTable
                    Dim existingdomain As Boolean
                    existingdomain = False
                    ' This scan is case-insensitive, so hosts differing only in letter case count
                    ' as one. For example, with key "HV01" present, adding "hv01" sets
                    ' existingdomain to True and skips the Add. ContainsKey alone would follow the
                    ' dictionary's own comparer.
                    For Each strKey As String In dictConnectedDomain.Keys
                        If String.Equals(strKey, strHostName, System.StringComparison.InvariantCultureIgnoreCase) Then
                            existingdomain = True
                            Exit For
                        End If
                    Next
                    If Not dictConnectedDomain.ContainsKey(strHostName) AndAlso Not existingdomain Then dictConnectedDomain.Add(strHostName, strDisplayName)
                End If
            End If
        Catch ex As Exception
            ' Failures are logged and not rethrown, so the caller gets no signal that the host was
            ' not recorded.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddHostIntoConnectionTable")
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure the connection settings file exists. When the file is missing, an empty DataSet
    ''' named CONNECTIONPROFILE is written as XML to that path. It returns True when the file
    ''' already existed or was written, and False only when the write throws; the result depends
    ''' only on strConnectionfile.
    ''' </summary>
    Private Function CheckandCreateConnectionSettings(ByVal strConnectionfile As String, ByVal strDomainName As String, ByVal strType As Integer, ByVal blnIsUseCurrentContext As Boolean, ByVal strActivedirectoryPath As String, ByVal blnIsUseNewContext As Boolean, ByVal status As String) As Boolean
        Dim dsConfiguration As DataSet = New DataSet("CONNECTIONPROFILE")
        CheckandCreateConnectionSettings = False
        Try
            If Not IO.File.Exists(strConnectionfile) Then
                dsConfiguration.WriteXml(strConnectionfile)
                CheckandCreateConnectionSettings = True
            Else
                CheckandCreateConnectionSettings = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckandCreateConnectionSettings")
        Finally
            dsConfiguration = Nothing
        End Try
    End Function
#Region "Activedirectory"

    ''' <summary>
    ''' UI-facing variant of the context check, which reports problems with MessageBox. With
    ''' UseCurrentContext it returns True at once. Otherwise it checks, in order, a non-empty user
    ''' name, IsValidAccountName, and a non-empty password, stopping at the first failure. The ByRef
    ''' overload below runs the same checks but returns the message text instead.
    ''' </summary>
    Public Function ValidateContextDetails() As Boolean
        Dim blnReturn As Boolean = False
        Try
            If Not UseCurrentContext Then
                ' Whitespace-only input counts as empty because of Trim. If strContextUser is
                ' Nothing, Trim throws, the Catch logs it, and the method returns False without a
                ' message.
                If String.IsNullOrEmpty(strContextUser.Trim().ToString()) Then
                    MessageBox.Show("Enter a valid user name in domain\username format.", mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.[Error])
                    blnReturn = False
                    Return blnReturn
                End If
                If Hyper_V_Suite_Common.mGlob.IsValidAccountName(strContextUser.Trim().ToString()) Then
                    blnReturn = True

                    If Not UseCurrentContext Then
                        If String.IsNullOrEmpty(strContextPassword.Trim().ToString()) Then
                            MessageBox.Show("Password field cannot be empty.", mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.[Error])
                            ' blnContextPasswordEmpty records the password outcome for other code
                            ' on the page; the ByRef overload leaves it untouched.
                            blnContextPasswordEmpty = True
                            blnReturn = False
                            Return blnReturn
                        Else
                            blnContextPasswordEmpty = False
                            blnReturn = True
                        End If
                    End If
                Else
                    blnReturn = False
                    MessageBox.Show("Enter a valid user name in domain\username format.", mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.[Error])
                    Return blnReturn
                End If
            Else
                blnReturn = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateContextDetails")
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Toggles the overlay grid. When it opens, it focuses cboDomain, sets the arrow labels to
    ''' "&lt;", checks chkContext, selects the first tab and reloads saved profiles into
    ''' cbodomainUserName. When it closes, the arrows switch back to "&gt;". A grid in the Hidden
    ''' state matches neither branch and is left as it is.
    ''' </summary>
    Private Sub expanderMain_Collapsed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If subOverlayedGrid.Visibility = System.Windows.Visibility.Collapsed Then
            subOverlayedGrid.Visibility = System.Windows.Visibility.Visible
            cboDomain.Focus()
            textDomains.Text = "<"
            txtDomains_RefreshAD.Text = "<"
            chkContext.IsChecked = True
            tabSelection.SelectedIndex = 0
            LoadExistingProfiles(cbodomainUserName)
            subOverlayedGrid.Visibility = System.Windows.Visibility.Visible
        ElseIf subOverlayedGrid.Visibility = System.Windows.Visibility.Visible Then
            subOverlayedGrid.Visibility = System.Windows.Visibility.Collapsed
            textDomains.Text = ">"
            txtDomains_RefreshAD.Text = ">"
        End If
    End Sub

    ''' <summary>
    ''' Opens popProfileInfoDomain; the handler below opens popLDAP_site.
    ''' </summary>
    Private Sub btnLdap_info_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        popProfileInfoDomain.IsOpen = True
    End Sub


    Private Sub btnProfileInfoADDomain_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        popLDAP_site.IsOpen = True
    End Sub


    ''' <summary>
    ''' Fills the domain password box when a user name is picked. The box is cleared first, so a
    ''' name with no stored password leaves it empty. A saved profile's password is used first;
    ''' otherwise the name is looked up by primary key in ADConnectionManager.TempProfileTable,
    ''' whose column index 2 supplies the password. If SelectedItem is Nothing, ToString throws and
    ''' the exception is only logged.
    ''' </summary>
    Private Sub cboUserName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            Dim strName As String
            If cbodomainUserName.Items.Count > 0 Then
                txtDomainPass.Clear()
                If Not [String].IsNullOrEmpty(cbodomainUserName.SelectedItem.ToString()) Then
                    strName = cbodomainUserName.SelectedItem.ToString
                    If ProfileManagment.IsProfileExists(strName) Then
                        txtDomainPass.Password = ProfileManagment.GetPasswordForProfile(cbodomainUserName.SelectedItem.ToString())
                    Else
                        If ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                            'find
                            Dim tbTempProfileRow As DataRow = Nothing
                            ' Rows.Find searches by the table's primary key, so TempProfileTable
                            ' must have one defined for this lookup to work.
                            tbTempProfileRow = ADConnectionManager.TempProfileTable.Rows.Find(cbodomainUserName.SelectedItem.Trim())
                            If Not tbTempProfileRow Is Nothing Then
                                txtDomainPass.Password = tbTempProfileRow.Item(2).ToString()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboUserName_SelectedIndexChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Runs for either radio button's Checked event. It replaces the contents of treeviewCol with a
    ''' Loading control, then starts host enumeration on a task: GetHostFromDomains for the AD LDS
    ''' option, GetHostFromADs for the AD option. dictDomain and mregKey are fresh for each click
    ''' and are passed as both the domain and host collections.
    ''' </summary>
    Private Sub btnGetHosts_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdADLDSclick.Checked, rdADclick.Checked
        Dim dictDomain As New Dictionary(Of String, Boolean)
        Dim mregKey As New List(Of String)
        Try
            Dim ldapDi As Hyper_V_Suite_Controls.Loading = New Hyper_V_Suite_Controls.Loading()
            treeviewCol.Children.Clear()
            treeviewCol.Children.Insert(0, ldapDi)
            LdapStatus.Visibility = System.Windows.Visibility.Collapsed
            treeviewCol.Visibility = System.Windows.Visibility.Visible
            If rdADLDSclick.IsChecked = True Then
                Dim t As System.Threading.Tasks.Task = System.Threading.Tasks.Task.Factory.StartNew(Sub() Me.GetHostFromDomains(dictDomain, mregKey, dictDomain, mregKey, dummy))
                ' ContinueWith runs GetHostFromDomainsContinue once the task ends, whether it
                ' completed or faulted.
                t.ContinueWith(Sub(continueAction) Me.GetHostFromDomainsContinue(dummy, mregKey, dictDomain))
            ElseIf rdADclick.IsChecked = True Then
                Dim t As System.Threading.Tasks.Task = System.Threading.Tasks.Task.Factory.StartNew(Sub() Me.GetHostFromADs(dictDomain, mregKey, dictDomain, mregKey, dummy))
                t.ContinueWith(Sub(continueAction) Me.GetHostFromDomainsContinue(dummy, mregKey, dictDomain))
            End If
        Catch ex As Exception

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Hovering opens popProfileInfoDomain and a left mouse-down on the preview button closes it.
    ''' The two handlers after it open popLDAP_site on hover.
    ''' </summary>
    Private Sub btnDomainOkD_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        popProfileInfoDomain.IsOpen = True
    End Sub

    Private Sub btnLDAPpreviewDomainOk_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        popProfileInfoDomain.IsOpen = False
    End Sub

    Private Sub btnLdap_infoD_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        popLDAP_site.IsOpen = True
    End Sub

    Private Sub btnLdap_infoAD_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        popLDAP_site.IsOpen = True
    End Sub


    ''' <summary>
    ''' Control values are copied into fields on the UI thread, because ValidateDomain reads them
    ''' from a worker thread. The user name is trimmed and the password is kept as entered. The page
    ''' stays disabled while validation runs.
    ''' </summary>
    Private Sub btnAdvancedPreviewDomain_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            tbError.Visibility = System.Windows.Visibility.Collapsed
            StrDomain = txtDomain.Text.Trim
            strContextUser = txtContextUser.Text.ToString().Trim()
            strContextPassword = txtContextPassword.Password
            ' CType from the Nullable IsChecked throws if a check box is indeterminate. The Catch
            ' then logs it, the task is not started, and the page stays enabled.
            UseCurrentContext = CType(chkDomainContext.IsChecked, Boolean)
            UseNewContext = CType(chkContextpoup.IsChecked, Boolean)
            pnlCaption.Visibility = System.Windows.Visibility.Visible
            lblCaption.Text = "Validating Domain '" & StrDomain & "'"
            dlgDomainSelection.IsEnabled = False
            ' The task is not awaited. Its outcome comes back through UpdateValidateStatus, which
            ' ValidateDomain invokes on the UI thread.
            Dim t As System.Threading.Tasks.Task = System.Threading.Tasks.Task.Factory.StartNew(AddressOf ValidateDomain)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "btnDomainOk_Click")
        End Try
    End Sub

    ''' <summary>
    ''' When the profile popup closes, this resets ExistingUserName and blnCboDomainUserNameOpen and
    ''' re-enables the tab control so selection can continue.
    ''' </summary>
    Private Sub popProfileInfo_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles popProfileInfo.Closed
        Try
            ExistingUserName = True
            tabSelection.IsEnabled = True
            popProfileInfo.IsOpen = False
            popProfileInfo.StaysOpen = False
            blnCboDomainUserNameOpen = False
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same lookup as cboUserName_SelectedIndexChanged, but for the txtContextUser combo and the
    ''' txtContextPassword box: a saved profile first, then the temporary table's column index 2.
    ''' </summary>
    Private Sub cbodomainUserName_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            Dim strName As String
            If txtContextUser.Items.Count > 0 Then
                txtContextPassword.Clear()
                If Not [String].IsNullOrEmpty(txtContextUser.SelectedItem.ToString()) Then
                    strName = txtContextUser.SelectedItem.ToString
                    If ProfileManagment.IsProfileExists(strName) Then
                        txtContextPassword.Password = ProfileManagment.GetPasswordForProfile(txtContextUser.SelectedItem.ToString())
                    Else
                        If ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                            'find
                            Dim tbTempProfileRow As DataRow = Nothing
                            tbTempProfileRow = ADConnectionManager.TempProfileTable.Rows.Find(txtContextUser.SelectedItem.Trim())
                            If Not tbTempProfileRow Is Nothing Then
                                txtContextPassword.Password = tbTempProfileRow.Item(2).ToString()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cbodomainUserName_SelectionChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker thread. All UI feedback is marshalled with Dispatcher.Invoke, which blocks
    ''' until the UI thread has applied it. If an exception is thrown, a failed status is reported.
    ''' </summary>
    Private Sub ValidateDomain()
        Dim strError As String = ""
        Dim oleBindComputer As New Dictionary(Of String, Boolean)
        Dim mregKey As New List(Of String)
        Try
            ' Field checks run before any network call, so a missing domain or a malformed user
            ' name fails without trying a bind. strError carries whichever step's message failed.
            If ValidateConnectionDetails(strError) Then
                If ConnectToServerWithUpdater(strError) Then
                    ' EnumerationMode is switched to ActiveDirectory only after a successful bind.
                    ' Later host loading reads this mode to pick GetHostFromADs.
                    ADConnectionManager.EnumerationMode = EnmEnumerationMode.ActiveDirectory
                    'GET DOMAINS
                    mGlob.GetDomainsAD(oleBindComputer, "computers", False)
                    Me.Dispatcher.Invoke(Sub()
                                             UpdateValidateStatus(True, strError)
                                         End Sub)
                Else
                    Me.Dispatcher.Invoke(Sub()
                                             UpdateValidateStatus(False, strError)
                                         End Sub)
                End If
            Else
                Me.Dispatcher.Invoke(Sub()
                                         UpdateValidateStatus(False, strError)
                                     End Sub)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "ValidateDomain")
            ' The message is copied into a local so the lambda passed to Dispatcher.Invoke
            ' captures only the text.
            Dim strExMessage As String = ex.Message
            Me.Dispatcher.Invoke(Sub()
                                     UpdateValidateStatus(False, strExMessage)
                                 End Sub)
        End Try
    End Sub


    ''' <summary>
    ''' Connects to the AD
    ''' </summary>
    Public Function ConnectToServerWithUpdater(ByRef strErrorMessage As String) As Boolean
        ' The result stays False unless MakeDomainBindingForPopupWindow succeeds. If anything
        ' throws, the exception is logged, False is returned, and strErrorMessage keeps whatever
        ' was set before the throw.
        ConnectToServerWithUpdater = False
        Dim strDomainName As String = String.Empty
        Dim intScanType As Integer = 0
        Dim blnIsUseCurrentContext As Boolean = False
        Dim strUserName As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim blnIsUseNewContext As Boolean = False
        Dim strStatus As String = String.Empty
        Dim blnIsScanType As Boolean = False
        Dim strActivedirectoryPath As String = String.Empty
        Dim strType As String = String.Empty
        Dim tempDomain As Boolean = False
        Try
            strDomainName = StrDomain
            If UseCurrentContext = True Then
                blnIsUseCurrentContext = True
                If Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    strUserName = Environment.UserDomainName & "\" & System.Environment.UserName
                Else
                    strUserName = My.Settings.CC_CurrentUser.Name
                End If
            Else
                blnIsUseCurrentContext = False
                strUserName = strContextUser
            End If

            If UseNewContext = True Then
                blnIsUseNewContext = True
            Else
                blnIsUseNewContext = False
            End If

            strStatus = "Not Connected"
            If blnIsUseCurrentContext Then
                ' DefaultNetworkCredentials does not expose the logon password. With the current
                ' context strPassword is therefore normally empty, which skips both profile
                ' branches below.
                strPassword = System.Net.CredentialCache.DefaultNetworkCredentials.Password
            Else
                strPassword = strContextPassword
            End If
            If ADConnectionManager.MakeDomainBindingForPopupWindow(strDomainName, strUserName, strPassword, strErrorMessage, _
                                                      blnIsUseCurrentContext, strType, False) = True Then
                ConnectToServerWithUpdater = True
                strStatus = "Connected"
                'make a entry in profile table
                If blnIsUseNewContext And Not String.IsNullOrEmpty(strPassword) Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                    ADConnectionManager.RemoveEntryFromTempTable(strDomainName)
                Else
                    If Not String.IsNullOrEmpty(strPassword) Then
                        'check its already existing as a profile
                        If ProfileManagment.IsProfileExists(strUserName) Then
                            ProfileManagment.AddProfile(strUserName, strPassword)
                            ADConnectionManager.RemoveEntryFromTempTable(strDomainName)
                        End If
                    End If
                End If
                ' The domain is saved with scan type 0, the status "Connected" set above, and
                ' tempDomain False. The Boolean returned by SaveInConnectionTable is not checked
                ' here.
                If Me.CheckandCreateConnectionSettings(IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"), strDomainName, intScanType, blnIsUseCurrentContext, strUserName, blnIsUseNewContext, strStatus) Then
                    Call ADConnectionManager.SaveInConnectionTable(Nothing, strDomainName, strType, intScanType, blnIsUseCurrentContext, strUserName, blnIsUseNewContext, strStatus, strPassword, False, tempDomain)
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToServerWithUpdater")
        End Try
    End Function


    ''' <summary>
    ''' Checks the domain name first. An empty or Nothing StrDomain sets "Enter a domain name." and
    ''' returns False before the credentials are looked at. Otherwise the result is whatever the
    ''' ByRef ValidateContextDetails returns, including its message.
    ''' </summary>
    Private Function ValidateConnectionDetails(ByRef strErrorMessage As String) As Boolean
        Dim blnReturn As Boolean = False
        Try
            If String.IsNullOrEmpty(StrDomain) Then
                strErrorMessage = "Enter a domain name."
                Return False
            Else
                blnReturn = True
            End If
            If ValidateContextDetails(strErrorMessage) Then
                blnReturn = True
            Else
                blnReturn = False
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateConnectionDetails")
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Message-returning overload used by ValidateDomain and ValidateDomainCredential, whose
    ''' callers show the text themselves. It runs the same order of checks as the MessageBox
    ''' variant, does not set blnContextPasswordEmpty, and leaves strErrorMessage untouched on
    ''' success.
    ''' </summary>
    Public Function ValidateContextDetails(ByRef strErrorMessage As String) As Boolean
        Dim blnReturn As Boolean = False
        Try
            If Not UseCurrentContext Then
                If String.IsNullOrEmpty(strContextUser.Trim().ToString()) Then
                    strErrorMessage = "Enter a valid user name in domain\username format."
                    blnReturn = False
                    Return blnReturn
                End If
                If Hyper_V_Suite_Common.mGlob.IsValidAccountName(strContextUser.Trim().ToString()) Then
                    blnReturn = True
                    If Not UseCurrentContext Then
                        If String.IsNullOrEmpty(strContextPassword.Trim().ToString()) Then
                            strErrorMessage = "Password field cannot be empty."
                            blnReturn = False
                            Return blnReturn
                        Else
                            blnReturn = True
                        End If
                    End If
                Else
                    blnReturn = False
                    strErrorMessage = "Enter a valid user name in domain\username format."
                    Return blnReturn
                End If
            Else
                blnReturn = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateContextDetails")
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Opening the profile popup hides the overlay grid so the two do not show at once.
    ''' </summary>
    Private Sub popProfileInfo_Opened(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles popProfileInfo.Opened
        Me.subOverlayedGrid.Visibility = System.Windows.Visibility.Collapsed
    End Sub


    ''' <summary>
    ''' Routed handler that acts only when the original source is the button named
    ''' "btnConnectDomain", compared case-insensitively. It copies the credential boxes into the
    ''' shared fields, validates them and connects through mGloblive.ConnectToDomainWithUpdater for
    ''' SelectedDomain. Any failure message is shown in the loading control. If the source has no
    ''' Name member, the late-bound call throws and the empty Catch absorbs it.
    ''' </summary>
    Private Sub ValidateDomainCredential(ByVal source As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim tvServers As System.Windows.Controls.TreeViewItem
        Dim strdomainip As String
        Try
            If String.Equals(e.OriginalSource.Name.ToString(), "btnConnectDomain", System.StringComparison.InvariantCultureIgnoreCase) Then
                loading.Visibility = System.Windows.Visibility.Collapsed
                strContextUser = txtDomainName.Text.Trim()
                strContextPassword = txtDomainPassword.Password
                strdomainip = txtIp.Text
                Dim strValDomainMessage As String = ""
                If Me.ValidateContextDetails(strValDomainMessage) Then
                    ' On success the popup closes and enumeration starts on a task over the page's
                    ' shared connected-domain and host collections. No continuation is attached
                    ' here. If EnumerationMode is neither LDAP nor Active Directory, nothing is
                    ' started, but the popup still closes.
                    If mGloblive.ConnectToDomainWithUpdater(SelectedDomain, strContextUser, strContextPassword, strValDomainMessage) = True Then
                        tvServers = tvServersHyp
                        tabSelection.IsEnabled = True
                        popDomainProfile.IsOpen = False
                        popDomainProfile.StaysOpen = False
                        If (ADConnectionManager.EnumerationMode = EnmEnumerationMode.LDAPDirectory) Then
                            Dim t As System.Threading.Tasks.Task = System.Threading.Tasks.Task.Factory.StartNew(Sub() Me.GetHostFromDomains(dictConnectedDomain, lstConnectedDomain, dictConnectedHyperVHost, lstConnectedHyperVHost, dummy))
                        ElseIf (ADConnectionManager.EnumerationMode = EnmEnumerationMode.ActiveDirectory) Then
                            Dim t As System.Threading.Tasks.Task = System.Threading.Tasks.Task.Factory.StartNew(Sub() Me.GetHostFromADs(dictConnectedDomain, lstConnectedDomain, dictConnectedHyperVHost, lstConnectedHyperVHost, dummy))
                        End If
                    Else
                        loading.Visibility = System.Windows.Visibility.Visible
                        loading.Content = strValDomainMessage
                        Exit Sub
                    End If
                Else
                    loading.Visibility = System.Windows.Visibility.Visible
                    loading.Content = strValDomainMessage
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Starts enumeration based on ADConnectionManager.EnumerationMode: LDAP mode calls
    ''' GetHostFromDomains and Active Directory mode calls GetHostFromADs. Either runs on a task
    ''' over the shared collections and is followed by GetHostFromDomainsContinue with
    ''' lstConnectedDomain and dictConnectedDomain. Any other mode does nothing.
    ''' </summary>
    Private Sub GetHostFromDomains(ByVal strOU As String, ByVal strConnectID As String, ByVal activeDirectoryPath As String, ByVal blnRefresh As Boolean)
        Try
            If ADConnectionManager.EnumerationMode = EnmEnumerationMode.LDAPDirectory Then
                Dim t As System.Threading.Tasks.Task = System.Threading.Tasks.Task.Factory.StartNew(Sub() Me.GetHostFromDomains(dictConnectedDomain, lstConnectedDomain, dictConnectedHyperVHost, lstConnectedHyperVHost, dummy))
                t.ContinueWith(Sub(continueAction) Me.GetHostFromDomainsContinue(dummy, lstConnectedDomain, dictConnectedDomain))
            ElseIf ADConnectionManager.EnumerationMode = EnmEnumerationMode.ActiveDirectory Then
                Dim t As System.Threading.Tasks.Task = System.Threading.Tasks.Task.Factory.StartNew(Sub() Me.GetHostFromADs(dictConnectedDomain, lstConnectedDomain, dictConnectedHyperVHost, lstConnectedHyperVHost, dummy))
                t.ContinueWith(Sub(continueAction) Me.GetHostFromDomainsContinue(dummy, lstConnectedDomain, dictConnectedDomain))
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetHostFromDomains")
        End Try
    End Sub

    ''' <summary>
    ''' Acts only for the button named "btnDomainCancel". It closes the domain profile popup,
    ''' re-enables tab selection and shows the placeholder if no host was loaded.
    ''' </summary>
    Private Sub ToolBarBackupDomain_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If String.Equals(e.OriginalSource.Name.ToString(), "btnDomainCancel", System.StringComparison.InvariantCultureIgnoreCase) Then
            tabSelection.IsEnabled = True
            popDomainProfile.StaysOpen = False
            popDomainProfile.IsOpen = False
            ShowEmptyHostMessage()
        End If
    End Sub

    ''' <summary>
    ''' Adds one "No Host Found" item tagged "NoHost" when tvServersHyp has no items. Since the tree
    ''' then holds one item, repeated calls add no further placeholders. The image uses a relative
    ''' pack URI resolved against the application's resources.
    ''' </summary>
    Private Sub ShowEmptyHostMessage()
        Try
            If tvServersHyp.Items.Count = 0 Then
                Dim spHost As New System.Windows.Controls.StackPanel()
                spHost.Orientation = Orientation.Horizontal

                Dim lblNoHost As New TextBlock()
                Dim thNoHost As New System.Windows.Controls.TreeViewItem()
                Dim imgNoHost As New System.Windows.Controls.Image()
                imgNoHost.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                imgNoHost.Height = 15
                spHost.Children.Add(imgNoHost)
                lblNoHost.Text = "No Host Found"
                spHost.Children.Add(lblNoHost)
                thNoHost.Header = spHost
                thNoHost.Tag = "NoHost"
                thNoHost.Margin = New System.Windows.Thickness(4)
                tvServersHyp.Items.Add(thNoHost)
                tvServersHyp.IsExpanded = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Hover shows the node's refresh button and leaving hides it. The button must remain at index
    ''' 2 of the node's StackPanel; if that child is not a Button, the assignment throws and nothing
    ''' here catches it.
    ''' </summary>
    Private Sub MouseEnterTreeView(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim spNodeInfo As System.Windows.Controls.StackPanel = CType(sender, System.Windows.Controls.StackPanel)
        Dim buttonNodeRefresh As System.Windows.Controls.Button
        buttonNodeRefresh = spNodeInfo.Children(2)
        buttonNodeRefresh.Visibility = System.Windows.Visibility.Visible
    End Sub

    Private Sub MouseLeaveTreeView(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim spNodeInfo As System.Windows.Controls.StackPanel = CType(sender, System.Windows.Controls.StackPanel)
        Dim buttonNodeRefresh As System.Windows.Controls.Button
        buttonNodeRefresh = spNodeInfo.Children(2)
        buttonNodeRefresh.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Delegates to RefreshDomain.
    ''' </summary>
    Private Sub btnRefreshDomain_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        RefreshDomain()
    End Sub


    ''' <summary>
    ''' Checking "use current context" disables the user, password and new-context controls;
    ''' unchecking enables them. An indeterminate state keeps blnDisable at its default False, so
    ''' the controls end up disabled. This handler is wired only to Checked and Unchecked, though.
    ''' </summary>
    Private Sub chkDomainContext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkDomainContext.Checked, chkDomainContext.Unchecked
        Try
            Dim blnDisable As Boolean
            If chkDomainContext.IsChecked = True Then
                blnDisable = False
            Else
                If chkDomainContext.IsChecked = False Then
                    blnDisable = True
                End If
            End If
            txtContextUser.IsEnabled = blnDisable
            txtContextPassword.IsEnabled = blnDisable
            chkContextpoup.IsEnabled = blnDisable
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
