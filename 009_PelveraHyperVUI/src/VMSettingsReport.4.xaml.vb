' Code-behind for a WPF UserControl that collects domain credentials, validates and binds them,
' saves profiles and connection settings, and fills a host tree that shows a "No Host Found"
' placeholder when it has no children. btnValidate_Click copies the form into shared fields
' (strTempDomain, strDomainUserName, strDomainPassword, blnDefault, blnRemember) and runs
' BindComputers on a worker thread, which calls ValidateConnectionDetails, then
' ValidateContextDetails, then ConnectToServerWithUpdater. btnConnectClick takes its own path
' through mGloblive.ConnectToDomainWithUpdater. The shared fields must be set before any
' validation runs, and worker threads reach controls only through the Dispatcher. The user-name
' combo handlers prefill passwords from saved profiles or the temporary profile table.
Imports System.Data
Imports System.DirectoryServices.ActiveDirectory
Imports System.IO
Imports System.Net.Mail
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports Pelvera.Windows.Application
Imports Hyper_V_Suite_Common
Imports Forms = System.Windows.Forms
Imports System.Windows.Documents

Partial Public Class VMSettingsReport
    Inherits UserControl

    ''' <summary>
    ''' Adds a single "No Host Found" child to the given node so that an empty node does not look
    ''' expandable. It is the same as the parameterless overload, but targets the caller's node
    ''' instead of tviHost.
    ''' </summary>
    Private Sub MarkNoHost(ByVal nodHost As TreeViewItem)
        Try
            ' The placeholder is only added to a node with no children, so repeated calls add at
            ' most one, and a node that already holds hosts is left alone.
            If nodHost.Items.Count = 0 Then
                'Yes there has been an issue in the treeview where the + key still appears for an expanded node  when thereis no child was added by mistake.Hence adding this check fixes that.
                Dim stckpnl As New StackPanel With {.Orientation = Orientation.Horizontal}
                Dim txtblk As New TextBlock

                Dim tvi As New TreeViewItem
                Dim img As New Image
                img.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                img.Height = 15
                stckpnl.Children.Add(img)
                txtblk.Text = "No Host Found"
                stckpnl.Children.Add(txtblk)
                tvi.Header = stckpnl
                ' The "NoHost" tag lets other code tell the placeholder apart from real host
                ' items, since its header is a StackPanel rather than text.
                tvi.Tag = "NoHost"
                tvi.Margin = New Thickness(4)
                nodHost.Items.Add(tvi)
                ' The node is expanded so the placeholder is visible at once, without the user
                ' having to open it.
                nodHost.IsExpanded = True
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Runs the AD computer enumeration through dlg02 on the calling thread, then queues the
    ''' placeholder check for objNode on the UI thread. Failures are logged under "LoadServers".
    ''' </summary>
    Public Sub LoadServersInAD(objNode As TreeViewItem, strDomainName As String, strUserName As String, strPassword As String, IsLocal As Boolean)
        Try
            dlg02.GetADComputersInDomain(strUserName, strPassword, IsLocal, Nothing, Nothing, Nothing, False, strDomainName, True)
            ' BeginInvoke does not wait, so MarkNoHost runs later on the UI thread. If the
            ' enumeration has already added children to objNode by then, no placeholder appears.
            Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                     MarkNoHost(objNode)
                                                 End Sub))
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingReport", "LoadServers")
        End Try
    End Sub

    Private Sub btnHostInfo_Click(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Prefills the password box for the chosen user name. A saved profile is tried first, then
    ''' ADConnectionManager.TempProfileTable.
    ''' </summary>
    Private Sub cboUserName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            If cboUserName.Items.Count > 0 Then
                ' The box is cleared first, so a name with no stored password leaves it empty
                ' instead of keeping the previous user's password.
                txtPassword.Clear()
                'selected Text
                If Not String.IsNullOrEmpty(cboUserName.SelectedItem.ToString()) Then
                    ' If the selection is cleared, SelectedItem is Nothing and ToString throws.
                    ' The Catch below then logs the error and the box stays empty.
                    If ProfileManagment.IsProfileExists(cboUserName.SelectedItem.ToString()) Then
                        txtPassword.Password = ProfileManagment.GetPasswordForProfile(cboUserName.SelectedItem.ToString)
                    ElseIf ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                        Dim drTempRow As DataRow = Nothing
                        ' Rows.Find looks the row up by the table's primary key, using the trimmed
                        ' name, and returns Nothing when no row matches.
                        drTempRow = ADConnectionManager.TempProfileTable.Rows.Find(cboUserName.SelectedItem.Trim())
                        If drTempRow IsNot Nothing Then
                            ' Column index 2 of the temporary profile row is read as the password.
                            txtPassword.Password = drTempRow.Item(2).ToString
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "cboUserName_SelectedIndexChanged")
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        rctValidation.Visibility = Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Handles only events whose OriginalSource is named "btnConnectDomain", compared
    ''' case-insensitively. It validates the typed credentials and then connects through
    ''' mGloblive.ConnectToDomainWithUpdater.
    ''' </summary>
    Private Sub btnConnectClick(sender As Object, e As RoutedEventArgs)
        Try
            If (String.Equals(e.OriginalSource.[Name].ToString(), "btnConnectDomain", StringComparison.InvariantCultureIgnoreCase)) Then
                tvlidationErrormessage.Visibility = Visibility.Collapsed
                ' The shared fields are written before ValidateContextDetails runs, because that
                ' method reads strDomainUserName and strDomainPassword rather than the text boxes.
                strDomainUserName = txtDomainUserName.Text.Trim()
                strDomainPassword = txtConnectAsPassword.Password
                Dim strDomainName As String = txtDomainName.Text
                Dim tskHosts As Task
                Dim strLogMessage As String = ""
                If Me.ValidateContextDetails(strLogMessage) Then
                    If mGloblive.ConnectToDomainWithUpdater(SelectedDomain, strDomainUserName, strDomainPassword, strLogMessage) Then
                        Dim nodHost As TreeViewItem = tviHost
                        tabConnection.IsEnabled = True
                        HostValidationPopup.IsOpen = False
                        HostValidationPopup.StaysOpen = False
                        If (ADConnectionManager.EnumerationMode = ADEnumerationMode.Domain) Then
                            ' Both enumeration modes start a pool task that marshals
                            ' MarkNoHost(tviHost) back to the UI thread. Dispatcher.Invoke blocks
                            ' that task until the UI thread has run it.
                            tskHosts = Task.Factory.StartNew(Sub()
                                                                 Me.Dispatcher.Invoke(New Action(Sub() MarkNoHost(nodHost)))
                                                             End Sub)
                        ElseIf (ADConnectionManager.EnumerationMode = ADEnumerationMode.Computers) Then
                            tskHosts = Task.Factory.StartNew(Sub()
                                                                 Me.Dispatcher.Invoke(New Action(Sub() MarkNoHost(nodHost)))
                                                             End Sub)
                        End If
                    Else
                        ' strLogMessage holds whatever text the failed connect call put into it by
                        ' reference.
                        tvlidationErrormessage.Visibility = Visibility.Visible
                        tvlidationErrormessage.Content = strLogMessage
                    End If
                Else
                    tvlidationErrormessage.Visibility = Visibility.Visible
                    tvlidationErrormessage.Content = strLogMessage
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub GetHostFromDomains(SelectDomain As String, strDomainUserName As String, strDomainPassword As String, _
                                   ByVal IsLocalLogin As Boolean)
        Try
            If ADConnectionManager.EnumerationMode = ADEnumerationMode.Domain Then
                Dim tskEnumareteHosts = Task.Factory.StartNew(Sub()
                                                              End Sub)
                tskEnumareteHosts.ContinueWith(AddressOf UpdateTreeView)

            ElseIf ADConnectionManager.EnumerationMode = ADEnumerationMode.Computers Then
                ' In Computers mode, EnumerateComputerHosts runs on the thread pool, and
                ' UpdateComputersTreeView follows as a continuation. By default that continuation
                ' runs whether the enumeration finished or faulted.
                Dim tskEnumareteHosts = Task.Factory.StartNew(AddressOf EnumerateComputerHosts)
                tskEnumareteHosts.ContinueWith(AddressOf UpdateComputersTreeView)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "GetHostFromDomains")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when blnDefault is set, with no further checks. Otherwise the user name must be
    ''' non-blank and pass IsValidAccountName, and the password must be non-blank. Each failure sets
    ''' strErrorMessage and returns False.
    ''' </summary>
    Public Function ValidateContextDetails(ByRef strErrorMessage As String) As Boolean
        Dim rtn As Boolean = False
        Try
            If Not blnDefault Then
                If String.IsNullOrEmpty(strDomainUserName.Trim().ToString()) Then
                    strErrorMessage = "Enter a valid user name in domain\username format."
                    Return False
                End If
                If Hyper_V_Suite_Common.mGlob.IsValidAccountName(strDomainUserName.Trim().ToString()) Then
                    rtn = True
                    If Not blnDefault Then
                        ' The password is trimmed only for this test, so "   " is rejected, while
                        ' the value actually used elsewhere stays untrimmed.
                        If String.IsNullOrEmpty(strDomainPassword.Trim().ToString()) Then
                            strErrorMessage = "Password field cannot be empty."
                            Return False
                        End If
                        rtn = True
                    End If

                Else
                    rtn = False
                    strErrorMessage = "Enter a valid user name in domain\username format."
                    Return False
                End If
            Else
                rtn = True
            End If
        Catch ex As Exception
            ' If strDomainUserName is Nothing, Trim throws and the error is logged. rtn is still
            ' False and strErrorMessage is unchanged.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "ValidateContextDetails")
        End Try
        Return rtn
    End Function
    ''' <summary>
    ''' Acts only when the event came from the element named "btnDomainCancel". It closes the popup,
    ''' re-enables the tab and puts the placeholder on tviHost.
    ''' </summary>
    Private Sub btnDomainCancel_Click(sender As Object, e As RoutedEventArgs)
        If String.Equals(e.OriginalSource.[Name].ToString(), "btnDomainCancel", StringComparison.InvariantCultureIgnoreCase) Then
            tabConnection.IsEnabled = True
            HostValidationPopup.StaysOpen = False
            HostValidationPopup.IsOpen = False
            MarkNoHost()
        End If
    End Sub
    ''' <summary>
    ''' Same placeholder logic as the overload above, fixed to tviHost.
    ''' </summary>
    Private Sub MarkNoHost()
        Try
            If tviHost.Items.Count = 0 Then
                'Yes there has been an issue in the treeview where the + key still appears for an expanded node  when thereis no child was added by mistake.Hence adding this check fixes that.
                Dim stckpnl As New StackPanel With {.Orientation = Orientation.Horizontal}
                Dim txtblk As New TextBlock

                Dim tvi As New TreeViewItem
                Dim img As New Image
                img.Source = New BitmapImage(New Uri("/Images/nodomain.png", UriKind.Relative))
                img.Height = 15
                stckpnl.Children.Add(img)
                txtblk.Text = "No Host Found"
                stckpnl.Children.Add(txtblk)
                tvi.Header = stckpnl
                tvi.Tag = "NoHost"
                tvi.Margin = New Thickness(4)
                tviHost.Items.Add(tvi)
                tviHost.IsExpanded = True
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub btnValidate_Click(sender As Object, e As RoutedEventArgs)
        Try
            rctDomainValidation.Visibility = Visibility.Collapsed
            ' All inputs are copied into fields on the UI thread, because BindComputers runs on a
            ' worker thread that cannot read WPF controls.
            strTempDomain = txtDomain.Text.Trim()
            strDomainUserName = cboDomainUserName.Text.ToString.Trim()
            'Get the password
            strDomainPassword = txtDomainAdminPassword.Password
            blnDefault = chkDefaultUser.IsChecked
            blnRemember = chkRememberUserName.IsChecked

            pnlProgress.Visibility = Visibility.Visible
            lblProgress.Text = "Validating Domain '" & strTempDomain & "'"
            ' The window is disabled while validation runs in the background.
            wndEnumerateDomains.IsEnabled = False
            ' The task is started and not awaited, so this handler returns at once.
            Dim tskValidate As Task = Task.Factory.StartNew(AddressOf BindComputers)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Closes the GetHosts popup and clears IsRefreshingAuthDomain, so that refresh state does not
    ''' persist after a cancel.
    ''' </summary>
    Private Sub btnValidateCancel_Click(sender As Object, e As RoutedEventArgs)
        tabConnection.IsEnabled = True
        GetHosts.IsOpen = False
        GetHosts.StaysOpen = False
        IsRefreshingAuthDomain = False
    End Sub

    ''' <summary>
    ''' Same prefill logic as cboUserName_SelectionChanged, applied to the domain-validation user
    ''' combo and password box.
    ''' </summary>
    Private Sub cboDomainUserName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            If cboDomainUserName.Items.Count > 0 Then
                txtDomainAdminPassword.Clear()
                'selected Text
                If Not String.IsNullOrEmpty(cboDomainUserName.SelectedItem.ToString()) Then
                    If ProfileManagment.IsProfileExists(cboDomainUserName.SelectedItem.ToString()) Then
                        txtDomainAdminPassword.Password = ProfileManagment.GetPasswordForProfile(cboDomainUserName.SelectedItem.ToString)
                    ElseIf ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                        Dim drTempRow As DataRow = Nothing
                        drTempRow = ADConnectionManager.TempProfileTable.Rows.Find(cboDomainUserName.SelectedItem.Trim())
                        If drTempRow IsNot Nothing Then
                            txtDomainAdminPassword.Password = drTempRow.Item(2).ToString
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "cbodomainUserName_SelectionChanged")
        End Try
    End Sub
    ''' <summary>
    ''' Worker-thread body started by btnValidate_Click. It validates first, then binds. Only after
    ''' a successful bind does it set the enumeration mode to Computers and fill alComputersToAdd
    ''' through mGlob.GetDomainsAD.
    ''' </summary>
    Private Sub BindComputers()
        Dim strComputersFileFullPath As String = ""
        Dim alComputersToAdd As New Dictionary(Of String, Boolean)
        Dim alComputersNotAdded As New List(Of String)
        Try
            ' strComputersFileFullPath is passed by reference to both calls and receives their
            ' error message.
            If ValidateConnectionDetails(strComputersFileFullPath) Then
                If ConnectToServerWithUpdater(strComputersFileFullPath) Then
                    ' The mode is set before GetDomainsAD runs, so later code that checks
                    ' EnumerationMode takes the Computers branch.
                    ADConnectionManager.EnumerationMode = ADEnumerationMode.Computers
                    mGlob.GetDomainsAD(alComputersToAdd, "computers", False)
                    Me.Dispatcher.Invoke(New Action(Sub()
                                                    End Sub))
                Else
                    Me.Dispatcher.Invoke(New Action(Sub()
                                                    End Sub))

                End If
            Else
                Me.Dispatcher.Invoke(New Action(Sub()
                                                End Sub))
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Binds to strTempDomain using either the current Windows user or the typed credentials. On
    ''' success it may save or update a profile and records the connection. The return value
    ''' reflects only whether the bind succeeded.
    ''' </summary>
    Public Function ConnectToServerWithUpdater(ByRef strErrorMessage As String) As Boolean
        Dim cnnSuccess As Boolean = False
        Try
            Dim strServerName As String = String.Empty
            Dim intConnectionProtocol As Integer = 0
            Dim blnIsCurrentUser As Boolean = False
            Dim strUserName As String = String.Empty
            Dim blnIsProfileUser As Boolean = False
            Dim strPassword As String = String.Empty
            Dim strDisplayServerName As String = String.Empty
            Dim strHypervListnerPort As String = String.Empty
            Dim onlyAuthenticationException As Boolean = False
            Dim processID As String = String.Empty
            Dim isAlreadyMonitored As Boolean = False

            'get server name
            strServerName = strTempDomain


            If blnDefault Then
                blnIsCurrentUser = True
                If Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    strUserName = Environment.UserDomainName & "\" & Environment.UserName
                Else
                    strUserName = My.Settings.CC_CurrentUser.Name
                End If
            Else
                blnIsCurrentUser = False
                strUserName = strDomainUserName
            End If

            If blnRemember Then
                'profile 
                blnIsProfileUser = True
            Else
                blnIsProfileUser = False
            End If

            strDisplayServerName = "Not Connected"

            'password
            If blnIsCurrentUser Then
                ' DefaultNetworkCredentials.Password is an empty string, so for the current user
                ' neither profile branch below runs.
                strPassword = System.Net.CredentialCache.DefaultNetworkCredentials.Password
            Else
                strPassword = strDomainPassword
            End If

            ' The outcome of the binding decides cnnSuccess, and error text comes back through
            ' strErrorMessage.
            If ADConnectionManager.MakeDomainBindingForPopupWindow(strServerName, strUserName, strPassword, strErrorMessage, blnIsCurrentUser, processID, False) Then
                cnnSuccess = True
                strDisplayServerName = "Connected"
                'connection success
                'updater process
                'Save it to defined place if this mode is domain and it is an alternate login it has to be checked any how


                'should save it to the configuration 
                'create profile if remember is checked 
                'Remember password is checked and defiend password is not empty 
                If (blnIsProfileUser And Not String.IsNullOrEmpty(strPassword)) Then
                    ' A profile is saved when Remember is checked, or when a profile already
                    ' exists for the name. In both cases the password must be non-empty. The
                    ' temporary entry keyed by the server name is then dropped.
                    ProfileManagment.AddProfile(strUserName, strPassword)
                    ADConnectionManager.RemoveEntryFromTempTable(strServerName)
                ElseIf (Not String.IsNullOrEmpty(strPassword) AndAlso ProfileManagment.IsProfileExists(strUserName)) Then
                    'Its edit and user name still not changed
                    ProfileManagment.AddProfile(strUserName, strPassword)
                    ADConnectionManager.RemoveEntryFromTempTable(strServerName)
                End If

                ' Settings go to ConnectionDetails.xml under the Settings folder. The in-memory
                ' connection table is updated only when that call returns True, with protocol 0
                ' and isAlreadyMonitored False.
                If CheckandCreateConnectionSettings(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"), strServerName, intConnectionProtocol, blnIsCurrentUser, strUserName, blnIsProfileUser, strDisplayServerName) Then
                    ADConnectionManager.SaveInConnectionTable(Nothing, strServerName, processID, intConnectionProtocol, blnIsCurrentUser, strUserName, blnIsProfileUser, strDisplayServerName, strPassword, False, isAlreadyMonitored)
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "ConnectToServerWithUpdater")
        End Try
        ' If an exception occurs after a successful bind, it is logged and True is still returned.
        Return cnnSuccess
    End Function
    Private Function ValidateConnectionDetails(ByRef strErrorMessage As String) As Boolean
        Dim rtnValue As Boolean = False
        Dim strMessage As String
        Try
            ' A blank domain fails before the credentials are checked. strTempDomain was trimmed
            ' in btnValidate_Click, so whitespace-only input also counts as blank.
            If String.IsNullOrEmpty(strTempDomain) Then
                strMessage = "Enter a domain name."
                strErrorMessage = strMessage
                Return False
            End If

            rtnValue = True
            If ValidateContextDetails(strErrorMessage) Then
                rtnValue = True
            Else
                rtnValue = False
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "VMSettingsReport", "ValidateConnectionDetails")
        End Try
        Return rtnValue
    End Function

    Private Sub btnExportReport_MouseEnter(sender As Object, e As Input.MouseEventArgs)
        pop_ExportReport.IsOpen = True
    End Sub

    Private Sub btnExportReport_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        pop_ExportReport.IsOpen = False
    End Sub

    Private Sub btnEmailReport_MouseEnter(sender As Object, e As Input.MouseEventArgs)
        pop_EmailReport.IsOpen = True
    End Sub

    Private Sub btnEmailReport_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        pop_EmailReport.IsOpen = False
    End Sub
    ''' <summary>
    ''' Reveals the third child of the hovered StackPanel. The panel must have at least three
    ''' children and the third must be a Button, or the cast or index throws.
    ''' </summary>
    Private Sub ctl_MouseEnter(sender As Object, e As RoutedEventArgs)
        Dim spnl As StackPanel = CType(sender, StackPanel)
        Dim Btn As Button = CType(spnl.Children(2), Button)
        Btn.Visibility = Visibility.Visible
    End Sub
    Private Sub ctl_MouseLeave(sender As Object, e As RoutedEventArgs)
        Dim spnl As StackPanel = CType(sender, StackPanel)
        Dim Btn As Button = CType(spnl.Children(2), Button)
        Btn.Visibility = Visibility.Collapsed
    End Sub

    Private Sub btnDomRefresh_Click(sender As Object, e As RoutedEventArgs)
        RefreshDomain()
    End Sub

    Private Sub fAllDomain_Selection_Changed(sender As Object, e As RoutedEventArgs)
        Try

            Dim IsEnb As Boolean
            ' If IsChecked is Nothing, GetValueOrDefault gives False and "Nothing = False" is not
            ' True. IsEnb then keeps its default False, so the credential controls are disabled,
            ' the same as when the box is checked.
            If (chkDefaultUser.IsChecked.GetValueOrDefault()) Then
                IsEnb = False
            ElseIf (chkDefaultUser.IsChecked = False) Then
                IsEnb = True
            End If

            cboDomainUserName.IsEnabled = IsEnb
            txtDomainAdminPassword.IsEnabled = IsEnb
            chkRememberUserName.IsEnabled = IsEnb
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnAddHostConfig_Click(sender As Object, e As RoutedEventArgs)
        Dim frm As New AddHost
        Try

            ' lstConfiguredHost is passed to the AddHost dialog before it is shown. ShowDialog
            ' blocks until the dialog closes, and any exception is logged with ex.Message.
            frm.lstConfiguredHost = lstConfiguredHost
            frm.DialogResult = frm.ShowDialog()
            If frm.DialogResult = True Then
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "VMSettingsReport", "btnAddHostConfig_Click")
        End Try

    End Sub

End Class
