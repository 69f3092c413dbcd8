' Collects either a host name or an Active Directory domain, plus credentials, from the page and
' its popups, validates them and connects on a background task. The domain flow runs
' btnAddDomain_Click to reset the popup, then btnDomainOk_Click, which copies the inputs into the
' m_ fields and starts ConnectToDomains. ConnectToDomains calls ValidateConnectionDetails (which
' calls ValidateContextDetails), then ConnectToServerWithUpdater, then enumerates AD computers.
' btnNext_Click does the same for a host and starts ValidateHost. The m_ fields are shared by both
' flows and are written on the UI thread before each task starts. The background code touches
' controls only through Dispatcher.Invoke.
#Region "Imports"
Imports System.ComponentModel
Imports System.DirectoryServices.ActiveDirectory
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Media.Animation
Imports System.Xml
Imports Hyper_V_Suite_Common.AppTools
Imports Hyper_V_Suite_Common.Win32
Imports Hyper_V_Suite_Common.mConstants
Imports Hyper_V_Suite_Common.mGlob
Imports System.IO
Imports System.Threading.Tasks
Imports System.DirectoryServices
Imports System.Security.Permissions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

#End Region
Partial Public Class PgHostSelection
    Inherits System.Windows.Controls.Page

#Region " Variable Declaration "

    ''' <summary>
    ''' Host name trimmed from txtHostName by btnNext_Click. It is the shared input read by the
    ''' host-validation task.
    ''' </summary>
    Private m_strSelectedHost As String
    ''' <summary>
    ''' Domain typed in the popup, trimmed. An empty value makes ValidateConnectionDetails fail with
    ''' "Enter a domain name." before any binding is attempted.
    ''' </summary>
    Private m_strSelectedADDomain As String
    Private m_strUserName As String
    Private m_strPassword As String
    ''' <summary>
    ''' True when a current-user radio is checked. ValidateContextDetails then skips the user name
    ''' and password checks, and ConnectToServerWithUpdater takes the name from settings or
    ''' Environment and the password from the default network credentials.
    ''' </summary>
    Private m_blnIsCurrentUser As Boolean
    ''' <summary>
    ''' Copy of the save-credentials checkbox. ConnectToServerWithUpdater turns it into bIsSavCred,
    ''' which decides whether a new profile is stored.
    ''' </summary>
    Private OptConnectToServer As Boolean
    ''' <summary>
    ''' True only while the domain popup is open: set by btnAddDomain_Click and cleared by
    ''' btnClose_Click. cboCredentials_SelectionChanged uses it to pick which dialog's domain-user
    ''' radio to check.
    ''' </summary>
    Private m_blnIsDomainDialog As Boolean

#End Region


    ''' <summary>
    ''' Loads the hosts in the combobox
    ''' </summary>
    ''' <param name="strHostName">Selected host</param>
    ''' <param name="strDomainname">domain name</param>
    ''' <param name="lstServers">List of VMs selected to monitor</param>
    ''' <remarks></remarks>
    Private Sub LoadHost(ByVal strHostName As String, ByVal strDomainname As String, ByVal lstServers As List(Of String))

        ' Builds the combo as: a disabled "Host" header, a separator, the host item, then, only
        ' when VMs exist, a disabled "List of VMs" header, a separator and one item per VM. For
        ' example, with lstServers {"A","B"} the combo gets 7 items; with an empty list it gets 3.
        Try


            ' Reuses the existing Hostlist instance by clearing it, and creates one only on the
            ' first call, so each call starts from an empty map.
            If Not IsNothing(Hostlist) = True Then
                Hostlist.Clear()
            Else
                Hostlist = New Dictionary(Of String, String)
            End If


            Me.cboHostVM.Items.Clear()

            Dim lstVM As New List(Of String)
            ' Headers are disabled so they cannot be selected and have no Tag. Only real entries
            ' carry a Tag of "Host" or "VM", which tells them apart.
            Dim cboitm0 As New ComboBoxItem
            cboitm0.Content = "Host"
            cboitm0.IsEnabled = False
            cboitm0.Foreground = Brushes.Black
            cboitm0.FontWeight = FontWeights.Bold
            Me.cboHostVM.Items.Add(cboitm0)

            Dim sprt2 = New Controls.Separator
            sprt2.Background = System.Windows.Media.Brushes.Black
            Me.cboHostVM.Items.Add(sprt2)


            With Me.cboHostVM.Items

                Dim cboitm As New ComboBoxItem

                cboitm.Tag = "Host"
                cboitm.Content = strHostName
                .Add(cboitm)

            End With
            ' The VM header and separator are added only when there is at least one VM, so no
            ' empty section appears.
            If lstServers.Count <> 0 Then

                Dim cboitm1 As New ComboBoxItem
                cboitm1.IsEnabled = False
                cboitm1.Content = "List of VMs"
                cboitm1.Foreground = Brushes.Black
                cboitm1.FontWeight = FontWeights.Bold
                Me.cboHostVM.Items.Add(cboitm1)
                Dim sprt = New Controls.Separator
                sprt.Background = System.Windows.Media.Brushes.Black
                Me.cboHostVM.Items.Add(sprt)


                For Each svr As String In lstServers
                    With Me.cboHostVM.Items
                        Dim cboitmNew As New ComboBoxItem
                        cboitmNew.Tag = "VM"
                        cboitmNew.Content = svr
                        .Add(cboitmNew)
                        ' A duplicate VM name overwrites its existing entry instead of throwing,
                        ' so the remaining VMs are still listed and LabelDomain is still set.
                        Hostlist(svr) = SelectedHost
                    End With

                Next

            End If
            ' Runs only when every item was added without an exception. Otherwise the catch logs
            ' the error and leaves the partly filled combo as it is.
            LabelDomain.Text = strHostName
        Catch ex As Exception
            hyper_v_suite_common.WriteToLog(Err.Number(), ex.Message(), MODULE_NAME, "LoadHost")
        End Try

    End Sub
    ''' <summary>
    ''' Returns whatever GetVMList gives for the host and credentials, with IsLocalCredential passed
    ''' through. If an exception is thrown before the assignment, the empty list created below is
    ''' returned instead.
    ''' </summary>
    Public Function LoadVMs(ByVal strHost As String, ByVal strUserName As String, ByVal strPassword As String) As List(Of String)

        Dim lstVMs As New List(Of String)

        Try

            Me.Dispatcher.Invoke(Sub()
                                 End Sub)

            lstVMs = hyper_v_suite_common.GetVMList(strHost, strUserName, strPassword, IsLocalCredential)


        Catch ex As Exception
            hyper_v_suite_common.WriteToLog(Err.Number(), ex.Message(), MODULE_NAME, "LoadVMs")
        End Try

        Return lstVMs
    End Function

    Public Sub LoadExistingProfiles(ByRef cboUserName As System.Windows.Controls.ComboBox)
        Dim lstProfiles As New List(Of String)()
        Dim index As Integer = 0
        Try
            cboUserName.Items.Clear()
            lstProfiles = ProfileManagment.GetProfiles()
            For Each strProfileEntry As String In lstProfiles
                cboUserName.Items.Add(strProfileEntry)
            Next

            If (cboUserName.Items.Count > 0) Then
                If hyper_v_suite_common.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    index = cboUserName.Items.IndexOf(Environment.UserDomainName + "\" + Environment.UserName)
                Else
                    index = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If


                ' Adds the current user's name at the end when no profile matches it, so the
                ' lookup at the selection step finds it. For example, profiles {"CORP\a"}, an
                ' empty setting and CORP\b as the logged-on user give items {"CORP\a","CORP\b"}
                ' and select index 1.
                If index = -1 Then
                    If hyper_v_suite_common.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                        cboUserName.Items.Add(Environment.UserDomainName + "\" + Environment.UserName)
                    Else
                        cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                    End If

                End If
            Else
                ' With no saved profiles, the current user's name becomes the only item, so it is
                ' selected at index 0.
                If hyper_v_suite_common.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    cboUserName.Items.Add(Environment.UserDomainName + "\" + Environment.UserName)
                Else
                    cboUserName.Items.Add(My.Settings.CC_CurrentUser.Name)
                End If
            End If
            If cboUserName.Items.Count > 0 Then
                Dim selectedUserIndex As Integer = (0)
                If hyper_v_suite_common.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    selectedUserIndex = cboUserName.Items.IndexOf(Environment.UserDomainName + "\" + Environment.UserName)
                Else
                    selectedUserIndex = cboUserName.Items.IndexOf(My.Settings.CC_CurrentUser.Name)
                End If
                cboUserName.SelectedIndex = (selectedUserIndex)
            End If

        Catch ex As Exception
            hyper_v_suite_common.WriteToLog(Err.Number(), Err.Description(), MODULE_NAME, "LoadExistingProfiles")
        End Try
    End Sub

    ''' <summary>
    ''' To show the popup window for domain selection
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnAddDomain_Click(sender As Object, e As RoutedEventArgs)


        ' Resets the domain popup to its defaults: the current-user radio checked, an empty domain
        ' and password, and the progress panel hidden.
        Try

            Me.popupConnectWithUpdater.Visibility = System.Windows.Visibility.Collapsed
            m_blnIsDomainDialog = True
            Me.txtDomain.Clear()
            Me.progressStatus.Visibility = System.Windows.Visibility.Collapsed
            Me.rdoCurrentUser.IsChecked = True

            Me.txtPwd.Clear()
            Me.txtDomain.Focus()

            ' The main credentials combo is disabled while the popup is open, and btnClose_Click
            ' enables it again.
            Me.cboCredentials.IsEnabled = (False)

            LoadExistingProfiles(Me.cbodomainUserName)
            ' StaysOpen keeps the popup open when the user clicks outside it, so it closes only
            ' through btnClose_Click.
            Me.popupOOO.IsOpen = True
            Me.popupOOO.StaysOpen = True
        Catch ex As Exception
            hyper_v_suite_common.WriteToLog(Err.Number(), ex.Message(), MODULE_NAME, "btnAddDomain_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Connect with connection updater
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnDomainOk_Click(sender As Object, e As RoutedEventArgs)

        Try

            Me.popupConnectWithUpdater.Visibility = System.Windows.Visibility.Collapsed
            ' Copies every input into fields here on the UI thread, because ConnectToDomains runs
            ' on a worker thread and reads only these fields, not the controls.
            m_strSelectedADDomain = Me.txtDomain.Text.Trim
            m_strUserName = Me.cbodomainUserName.Text.ToString().Trim
            m_strPassword = Me.txtPwd.Password
            m_blnIsCurrentUser = Me.rdoCurrentUser.IsChecked
            OptConnectToServer = Me.ChkSav.IsChecked
            Me.progressStatus.Visibility = System.Windows.Visibility.Visible
            Me.txtDisplayStatus.Text = "Validating Domain '" & m_strSelectedADDomain & "'"
            ' The save button stays disabled while the task runs. The exception path in
            ' ConnectToDomains enables it again.
            Me.btnSavecred.IsEnabled = False

            ' The task is not awaited: the click returns at once, and ConnectToDomains handles its
            ' own exceptions.
            Dim addDomainTask As Task = Task.Factory.StartNew(Sub() ConnectToDomains())

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Closes the domain popup and undoes what btnAddDomain_Click set, so
    ''' cboCredentials_SelectionChanged targets the host form again.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Me.cboCredentials.IsEnabled = (True)

        Me.popupOOO.IsOpen = False
        Me.popupOOO.StaysOpen = False
        m_blnIsDomainDialog = False

    End Sub

    ''' <summary>
    ''' Runs on a background task. Each step runs only when the one before it succeeds: validation,
    ''' then domain binding, then enumeration of AD computers.
    ''' </summary>
    Private Sub ConnectToDomains()

        Dim strErrorMessage As String = ""
        Dim dctComputers As New Dictionary(Of String, Boolean)
        Dim lstDomains As New List(Of String)
        Try

            If ValidateConnectionDetails(strErrorMessage) Then
                If ConnectToServerWithUpdater(strErrorMessage) Then

                    ' Mode 1 makes FillTreeViewNodes build its nodes from the computer dictionary
                    ' instead of the domain list.
                    hyper_v_suite_common.ADConnectionManager.EnumerationMode = 1
                    ' Fills dctComputers with names from AD under the "computers" category.
                    mGlob.GetDomainsAD(dctComputers, "computers", False)
                    Me.Dispatcher.Invoke(Sub()
                                         End Sub)

                Else
                    Me.Dispatcher.Invoke(Sub()
                                         End Sub)

                End If
            Else

                Me.Dispatcher.Invoke(Sub()
                                     End Sub)
            End If
        Catch ex As Exception
            ' On any exception, the message is logged and then shown in lblDomainError on the UI
            ' thread. The progress panel is hidden and the save button enabled again, so the user
            ' can retry.
            hyper_v_suite_common.WriteToLog(Err.Number(), ex.Message(), MODULE_NAME, "ConnectToDomains")
            Dim strExMessage As String = ex.Message
            Me.Dispatcher.Invoke(Sub()
                                     Me.progressStatus.Visibility = System.Windows.Visibility.Collapsed
                                     Me.lblDomainError.Content = strExMessage
                                     Me.lblDomainError.Visibility = System.Windows.Visibility.Visible
                                     Me.btnSavecred.IsEnabled = True
                                 End Sub)
        End Try

    End Sub

    ''' <summary>
    ''' For connecting with the connection updater or to add profile to connection updater
    ''' </summary>
    ''' <param name="strErrorMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConnectToServerWithUpdater(ByRef strErrorMessage As String) As Boolean


        ' Returns True only when MakeDomainBindingForPopupWindow succeeds. Profile and
        ' connection-table saving happen after that, so an exception during saving still returns
        ' True because bIsAlreadyConnected is already set.
        Dim sDomainSelected As String = String.Empty
        Dim iPortNumber As Integer = 0
        Dim bIsCurrentUser As Boolean = (False)
        Dim strUserName As String = String.Empty
        Dim bIsSavCred As Boolean = (False)
        Dim strConnectionStatus As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim strConnectString As String = String.Empty
        Dim strAdditionalInfo As String = String.Empty
        Dim bIsAlreadyConnected As Boolean = False
        Dim bIsSelected As Boolean = False
        Dim bIsconnectionFromSaved = False
        Try

            sDomainSelected = m_strSelectedADDomain

            If m_blnIsCurrentUser Then

                bIsCurrentUser = True
                If hyper_v_suite_common.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    strUserName = Environment.UserDomainName & "\" & Environment.UserName
                Else
                    strUserName = My.Settings.CC_CurrentUser.Name
                End If

            Else

                bIsCurrentUser = (False)
                strUserName = m_strUserName

            End If

            If OptConnectToServer Then

                bIsSavCred = True

            Else
                bIsSavCred = False

            End If

            strConnectionStatus = "Not Connected"

            If bIsCurrentUser Then

                ' DefaultNetworkCredentials normally exposes an empty password, so for the current
                ' user the profile-saving branches below, which need a non-empty password, are
                ' skipped.
                strPassword = System.Net.CredentialCache.DefaultNetworkCredentials.Password

            Else

                strPassword = m_strPassword

            End If
            If hyper_v_suite_common.ADConnectionManager.MakeDomainBindingForPopupWindow(sDomainSelected, strUserName, strPassword, strErrorMessage, bIsCurrentUser, strAdditionalInfo, False) Then

                bIsAlreadyConnected = True
                strConnectionStatus = "Connected"

                ' A profile is stored when saving was requested and a password exists. It is also
                ' refreshed when a profile with this name already exists, even without the save
                ' option. In both cases the temporary entry for the domain is removed.
                If bIsSavCred And Not String.IsNullOrEmpty(strPassword) Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                    hyper_v_suite_common.ADConnectionManager.RemoveEntryFromTempTable(sDomainSelected)
                ElseIf Not String.IsNullOrEmpty(strPassword) AndAlso ProfileManagment.IsProfileExists(strUserName) Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                    hyper_v_suite_common.ADConnectionManager.RemoveEntryFromTempTable(sDomainSelected)
                End If

                ' The connection is added to the connection table only when
                ' CheckandCreateCollectionSettings, given the ConnectionDetails.xml path under
                ' Settings, returns True. The port passed is always 0 here.
                If Me.CheckandCreateCollectionSettings(Path.Combine(hyper_v_suite_common.CurrentPath("Settings", True), "ConnectionDetails.xml"), sDomainSelected, iPortNumber, bIsCurrentUser, strUserName, bIsSavCred, strConnectionStatus) Then
                    hyper_v_suite_common.ADConnectionManager.SaveInConnectionTable(Nothing, sDomainSelected, strAdditionalInfo, iPortNumber, bIsCurrentUser, strUserName, bIsSavCred, strConnectionStatus, strPassword, False, bIsSelected)
                End If

            End If

        Catch ex As Exception
            hyper_v_suite_common.WriteToLog(Err.Number(), Err.Description(), MODULE_NAME, "ConnectToServerWithUpdater")
        End Try

        Return bIsAlreadyConnected

    End Function

    ''' <summary>
    ''' Rejects an empty domain with its own message. Otherwise the result is whatever
    ''' ValidateContextDetails returns, and its message is passed back through the same ByRef
    ''' argument.
    ''' </summary>
    Private Function ValidateConnectionDetails(ByRef strErrorMessage As String) As Boolean
        ValidateConnectionDetails = (False)

        Try
            If (String.IsNullOrEmpty(m_strSelectedADDomain)) Then
                strErrorMessage = ("Enter a domain name.")
                Return (False)
            End If
            ValidateConnectionDetails = (True)
            If (ValidateContextDetails(strErrorMessage)) Then
                Return (True)
            End If

            Return (False)
        Catch ex As Exception
            hyper_v_suite_common.WriteToLog(Err.Number(), Err.Description(), MODULE_NAME, "ValidateConnectionDetails")
        End Try
    End Function


    ''' <summary>
    ''' Fills the popup's password from a saved profile, or else from the temporary profile table,
    ''' whenever a user name is chosen.
    ''' </summary>
    Private Sub cbodomainUserName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Try

            If Me.cbodomainUserName.Items.Count > 0 Then

                ' Clears the password first, so that when neither source has an entry, the
                ' previous user's password does not stay in the box.
                Me.txtPwd.Clear()

                If Not String.IsNullOrEmpty(Me.cbodomainUserName.SelectedItem.ToString()) Then

                    If ProfileManagment.IsProfileExists(Me.cbodomainUserName.SelectedItem.ToString()) Then
                        Me.txtPwd.Password = ProfileManagment.GetPasswordForProfile(Me.cbodomainUserName.SelectedItem.ToString())
                    ElseIf (hyper_v_suite_common.ADConnectionManager.TempProfileTable.Rows.Count > 0) Then
                        Dim foundrow As DataRow = (Nothing)
                        ' Rows.Find looks up the table's primary key, so the trimmed user name
                        ' must equal a key value. Column 2 of the matching row holds the password
                        ' used.
                        foundrow = hyper_v_suite_common.ADConnectionManager.TempProfileTable.Rows.Find(Me.cbodomainUserName.SelectedItem.Trim())
                        If Not foundrow Is (Nothing) Then
                            Me.txtPwd.Password = foundrow(2).ToString()
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            hyper_v_suite_common.WriteToLog(Err.Number(), Err.Description(), MODULE_NAME, "cbodomainUserName_SelectionChanged")
        End Try
    End Sub

    Public Function ValidateContextDetails(ByRef strErrorMessage As String) As Boolean
        ValidateContextDetails = (False)
        Try

            If Not m_blnIsCurrentUser Then

                If String.IsNullOrEmpty(m_strUserName.Trim.ToString()) Then

                    strErrorMessage = "Enter a valid user name in domain\username format."
                    ValidateContextDetails = False
                    Exit Function
                Else
                    If (hyper_v_suite_common.IsValidAccountName(m_strUserName.Trim.ToString())) Then
                        ValidateContextDetails = True

                        If Not m_blnIsCurrentUser Then

                            ' The password is trimmed for this check, so one made only of spaces
                            ' is rejected here.
                            If (String.IsNullOrEmpty(m_strPassword.Trim.ToString())) Then

                                strErrorMessage = "Password field cannot be empty."
                                ValidateContextDetails = False
                                Exit Function
                            Else
                                ValidateContextDetails = True
                            End If
                        End If

                    Else
                        ValidateContextDetails = False
                        strErrorMessage = "Enter a valid user name in domain\username format."
                        Exit Function
                    End If
                End If
            Else
                ValidateContextDetails = True
            End If

        Catch ex As Exception
            hyper_v_suite_common.WriteToLog(Err.Number(), Err.Description(), MODULE_NAME, "ValidateContextDetails")
        End Try
    End Function


    ''' <summary>
    ''' Loading the domains and hypervisors in the treeview
    ''' </summary>
    ''' <param name="lstDomains">List of domains</param>
    ''' <param name="dctComputers">List of hypervisors in AD</param>
    ''' <remarks></remarks>
    Private Sub FillTreeViewNodes(ByVal lstDomains As List(Of String), ByVal dctComputers As Dictionary(Of String, Boolean))


        ' Builds the tree from either input, depending on ADConnectionManager.EnumerationMode. All
        ' nodes go under the first item of tvHostSelection, so that root must exist before this is
        ' called.
        Dim tvItemDomain As TreeViewItem = Nothing
        Dim tvItemDomainDummy As TreeViewItem = Nothing
        Dim rootTreeNode As TreeViewItem = Me.tvHostSelection.Items(0)
        Try


            ' Mode 0: each domain name becomes a node with a domain icon and a "Domain" tag.
            If hyper_v_suite_common.ADConnectionManager.EnumerationMode = 0 Then
                If lstDomains.Count <> 0 Then
                    tvHostSelection.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf tvwNewNodeToBeAdded_Expanded))
                    ' The root is cleared only when there is something to add, so empty input
                    ' leaves the current nodes in place.
                    rootTreeNode.Items.Clear()
                    For Each domainName As String In lstDomains
                        Dim stkDomainPnl As StackPanel = New StackPanel()
                        stkDomainPnl.Orientation = Orientation.Horizontal
                        stkDomainPnl.Height = 15
                        stkDomainPnl.Width = 150
                        Dim tblk1 As TextBlock = New TextBlock()
                        Dim bitimg As New BitmapImage()
                        bitimg.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                        Dim hostimg As Image = New Image()
                        hostimg.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                        hostimg.Height = 15
                        stkDomainPnl.Children.Add(hostimg)
                        tblk1.Text = domainName
                        stkDomainPnl.Children.Add(tblk1)
                        tvItemDomain = New TreeViewItem()
                        tvItemDomainDummy = New TreeViewItem()
                        tvItemDomain.Header = stkDomainPnl
                        tvItemDomain.Visibility = System.Windows.Visibility.Visible
                        tvItemDomain.Tag = "Domain"
                        ' The empty placeholder child gives the node an expander arrow, so the
                        ' user can expand it and raise the Expanded event handled by
                        ' tvwNewNodeToBeAdded_Expanded.
                        tvItemDomain.Items.Add(tvItemDomainDummy)
                        tvItemDomain.Margin = New Thickness(4)
                        rootTreeNode.Items.Add(tvItemDomain)
                        stkDomainPnl = Nothing
                    Next
                End If
            ElseIf hyper_v_suite_common.ADConnectionManager.EnumerationMode = 1 Then
                ' Mode 1: a True value makes the entry a host checkbox node tagged "HOST", with no
                ' children and wired to Host_Checked and Host_UnChecked. A False value makes a
                ' domain node like in mode 0. For example, {"HV01":True, "corp":False} gives one
                ' checkbox and one expandable domain node.
                If Not dctComputers.Count = 0 Then
                    tvHostSelection.AddHandler(TreeViewItem.ExpandedEvent, New RoutedEventHandler(AddressOf tvwNewNodeToBeAdded_Expanded))
                    rootTreeNode.Items.Clear()
                    For Each domainName As KeyValuePair(Of String, Boolean) In dctComputers
                        Dim nodeChecked As Boolean = domainName.Value
                        Dim stkDomainPnl As StackPanel = New StackPanel()
                        If nodeChecked Then
                            Dim hostCheckBox As CheckBox = New CheckBox()
                            AddHandler hostCheckBox.Checked, New RoutedEventHandler(AddressOf Host_Checked)
                            AddHandler hostCheckBox.Unchecked, New RoutedEventHandler(AddressOf Host_UnChecked)
                            hostCheckBox.Height = 15
                            hostCheckBox.Content = domainName.Key
                            hostCheckBox.Margin = New Thickness(5, 0, 0, 0)
                            hostCheckBox.Tag = domainName.Key
                            stkDomainPnl.Children.Add(hostCheckBox)
                            tvItemDomain = New TreeViewItem()
                            tvItemDomainDummy = New TreeViewItem()
                            tvItemDomain.Header = stkDomainPnl
                            tvItemDomain.Tag = "HOST"
                            tvItemDomain.Margin = New Thickness(4)
                            rootTreeNode.Items.Add(tvItemDomain)
                        Else
                            stkDomainPnl.Orientation = Orientation.Horizontal
                            stkDomainPnl.Height = 15
                            stkDomainPnl.Width = 150
                            Dim tblk1 As TextBlock = New TextBlock()
                            Dim bitimg As New BitmapImage()
                            bitimg.UriSource = New Uri("/Images/domain.png", UriKind.Relative)
                            Dim hostimg As Image = New Image()
                            hostimg.Source = New BitmapImage(New Uri("/Images/domain.png", UriKind.Relative))
                            hostimg.Height = 15
                            stkDomainPnl.Children.Add(hostimg)
                            tblk1.Text = domainName.Key
                            stkDomainPnl.Children.Add(tblk1)
                            tvItemDomain = New TreeViewItem()
                            tvItemDomainDummy = New TreeViewItem()
                            tvItemDomain.Header = stkDomainPnl
                            tvItemDomain.Visibility = System.Windows.Visibility.Visible
                            tvItemDomain.Tag = "Domain"
                            tvItemDomain.Items.Add(tvItemDomainDummy)
                            tvItemDomain.Margin = New Thickness(4)
                            rootTreeNode.Items.Add(tvItemDomain)
                        End If


                        stkDomainPnl = Nothing
                    Next
                End If
            End If


        Catch ex As Exception
            WriteToLog(Err.Number(), ex.Message(), "WDomainSelection", "FillTreeViewNodes")
        End Try

    End Sub

    ''' <summary>
    ''' Blanks the domain label whenever the host selection changes.
    ''' </summary>
    Private Sub cboHostName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Me.LabelDomain.Text = " "
    End Sub


    ''' <summary>
    ''' Index 0 changes nothing. Index 1 checks the domain-user radio of whichever dialog is active,
    ''' as decided by m_blnIsDomainDialog.
    ''' </summary>
    Private Sub cboCredentials_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try


            If (Me.cboCredentials.SelectedIndex = 0) Then
            ElseIf (Me.cboCredentials.SelectedIndex = 1) Then

                If (m_blnIsDomainDialog) Then
                    Me.rdoDomainUser.IsChecked = (True)
                Else
                    Me.lrdoDomainUser.IsChecked = (True)
                End If

            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same lookup as the popup's user combo, but for the host form's password box: the saved
    ''' profile first, then the temporary profile table.
    ''' </summary>
    Private Sub cboUserName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Try

            If Me.cboUserName.Items.Count > 0 Then

                Me.txtCredPwd.Clear()

                If Not String.IsNullOrEmpty(Me.cboUserName.SelectedItem.ToString()) Then

                    If ProfileManagment.IsProfileExists(Me.cboUserName.SelectedItem.ToString()) Then
                        Me.txtCredPwd.Password = ProfileManagment.GetPasswordForProfile(Me.cboUserName.SelectedItem.ToString())
                    ElseIf (hyper_v_suite_common.ADConnectionManager.TempProfileTable.Rows.Count > 0) Then
                        Dim foundrow As DataRow = (Nothing)
                        foundrow = hyper_v_suite_common.ADConnectionManager.TempProfileTable.Rows.Find(Me.cboUserName.SelectedItem.Trim())
                        If Not foundrow Is (Nothing) Then
                            Me.txtCredPwd.Password = foundrow(2).ToString()
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            hyper_v_suite_common.WriteToLog(Err.Number(), Err.Description(), MODULE_NAME, "cboUserName_SelectedIndexChanged")
        End Try
    End Sub

    ''' <summary>
    ''' The error panel is hidden first, so an earlier error message disappears when the user
    ''' retries.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs)
        Try

            Me.DockPanel8.Visibility = System.Windows.Visibility.Collapsed
            ' The emptiness check treats a name made only of spaces as empty, so it is
            ' rejected like an empty name.
            If (String.IsNullOrWhiteSpace(Me.txtHostName.Text)) Then

                Me.DockPanel8.Visibility = System.Windows.Visibility.Visible
                Me.lblError.Text = ("Enter a Host Name.")
            Else
                ' Writes the same shared fields as the domain popup, but from the host form's
                ' controls, so whichever flow ran last decides what the background code reads.
                m_strSelectedHost = Me.txtHostName.Text.Trim
                m_strUserName = Me.cboUserName.Text.ToString().Trim
                m_strPassword = Me.txtCredPwd.Password
                m_blnIsCurrentUser = Me.lrdoCurrentUser.IsChecked
                OptConnectToServer = Me.lChkSav.IsChecked
                Me.txtDisplayStatusHost.Text = "Validating Host '" & m_strSelectedHost & "'"
                Me.ProgStatus.Visibility = System.Windows.Visibility.Visible
                Me.btnSav.IsEnabled = False

                ' ValidateHost runs on a task that is not awaited, so the UI stays responsive
                ' while the host is checked.
                Dim addDomainTask As Task = Task.Factory.StartNew(Sub() ValidateHost())

            End If

        Catch ex As Exception
            hyper_v_suite_common.WriteToLog(Err.Number(), ex.Message(), MODULE_NAME, "btnSav_Click")
        Finally

        End Try

    End Sub


    ''' <summary>
    ''' These hover handlers open a help popup when the pointer enters the control and close it when
    ''' the pointer leaves.
    ''' </summary>
    Private Sub cboHostName_MouseEnter(sender As Object, e As Input.MouseEventArgs)
        Me.HostNamePopup.IsOpen = True
    End Sub

    Private Sub cboHostName_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        Me.HostNamePopup.IsOpen = False
    End Sub
    Private Sub txtHostName_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        Me.WindowsHostPopup.IsOpen = False
    End Sub
    Private Sub txtHostName_MouseEnter(sender As Object, e As Input.MouseEventArgs)
        Me.WindowsHostPopup.IsOpen = True
    End Sub


End Class
