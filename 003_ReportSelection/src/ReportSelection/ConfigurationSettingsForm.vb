Imports System.IO
Imports ARKWECommon
Imports WelraTor
Imports Pelvera.Windows.Management
Imports Pelvera.Windows.Application.UI


Namespace ReportSelection
''' <summary>
''' Modal settings dialog. The tree on the left picks which panel is in front. OK saves only the
''' section that is selected. Domain connections, forests and profiles are applied through their own
''' toolbars.
''' </summary>
Friend Class ConfigurationSettingsForm
    Inherits System.Windows.Forms.Form
    Public Const MODULE_NAME As String = "ARKWEARKWE-Main-frmConfigurationSettings"
    ''' <summary>
    ''' These tag strings must equal the Tag values given to the tree nodes in InitializeComponent.
    ''' trvSettings_AfterSelect and every toolbar guard compare against them.
    ''' </summary>
    Public Const APP_NODE As String = "ntfsauditnode"
    Public Const EMAIL_NODE As String = "emailnode"
    Public Const SQL_NODE As String = "sqlnode"
    Public Const CONNECTION_NODE As String = "connection"
    Public Const ENUMERATION_NODE As String = "enumeration"
    Public Const PROFILE_NODE As String = "profilemanager"
    ''' <summary>
    ''' These three must equal the Tag values of the connection toolbar buttons, because
    ''' ConMgrOptions_ItemClicked dispatches on the clicked item's Tag.
    ''' </summary>
    Public Const NEW_CONNECTION As String = "newconnection"
    Public Const EDIT_CONNECTION As String = "editconnection"
    Public Const DELETE_CONNECTION As String = "deleteconnection"
    Public Const PROPERTIES As String = "properties"
    Public Const FOREST_NODE As String = "forestnode"
    Public Const NEW_FOREST As String = "newforest"
    Public Const EDIT_FOREST As String = "editforest"
    Public Const DELETE_FOREST As String = "deleteforest"
    Private eventIdValue As String = String.Empty
    ''' <summary>
    ''' Child node name to select on load; see ToSelectNodeTag.
    ''' </summary>
    Private selectedNodeTagValue As String = String.Empty

    '' Added for progress status update 
    Private WithEvents statusupdater As New ProcessStatusUpdater(False)

    ''=====================================================================================
    '' Procedure Name   :Public ToSelectNodeTag
    '' Procedure Type    : Property
    '' Description       : Specifies the section to be expanded when opening the configuration screen.
    ''=====================================================================================
    Public Property ToSelectNodeTag() As String
        Get
            ' Read in Load. It must be a child node Name such as "sqlnode"; an empty value selects
            ' the root node.
            Return selectedNodeTagValue
        End Get
        Set(ByVal value As String)
            selectedNodeTagValue = value
        End Set
    End Property

    ''=====================================================================================
    '' Procedure Name   :Public EventId
    '' Procedure Type    : Property
    '' Description       : Specifies the settings option to be configured.
    ''=====================================================================================
    Public Property EventId() As String
        Get
            Return eventIdValue
        End Get
        Set(ByVal value As String)
            eventIdValue = value
        End Set
    End Property

    ''=====================================================================================
    '' Procedure Name   :Private Sub OK_Button_Click
    '' Procedure Type    : Sub
    '' Description       : Saves the configuration settings on the file
    ''=====================================================================================
    ''' <summary>
    ''' Saves the configuration settings on the file
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        ' OK runs both validators, but each one acts only when its own tree node is selected, so
        ' one press saves at most the visible section. ValidateSQLSettings returns True only after
        ' a save on the Database Settings node. Every other node therefore skips the back-end
        ' update and connection write below, even after a successful e-mail save.
        Try
            ' Gets the user inputs supplied in the SMTP form , validates and stores it.
            ValidateEmailSettings()
            ' Gets the user inputs supplied in the SQL database form and validates it
            ' validate the SQL server and creates necessary database on that server.
            If ValidateSQLSettings() = True Then

                ' When the evaluation type is FreeEval this flag is set, and the connection file
                ' is neither written nor the form closed here. ValidateSQLSettings may already
                ' have set DialogResult and called Close.
                Dim gelIsBackEndSettingDetected As Boolean = False
                ' Update the radio button options in case the user toggles between db options
                SetDataBaseOptions()
                ' Runs after SetDataBaseOptions has pushed the chosen back end into
                ' ADConnectionManager and DomainTreeBuilder.
                CheckEval(False)

                If mGlob.gVssEvalType = mGlob.VSSEvalType.VssEvalTypeEval Then
                    gelIsBackEndSettingDetected = True
                End If
                If gelIsBackEndSettingDetected = False Then
                    '' Write existing connection 
                    Dim strConnectionPath As String = Path.Combine(mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml")
                    WriteExistingConnection(strConnectionPath)
                    Me.Close()
                End If
            End If
        Catch ex As Exception
            ' Inside a Catch block VB fills Err from the caught exception, so Err.Number and
            ' Err.Description describe ex. Errors are only logged, never shown to the user.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OK_Button_Click")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Public Sub SetDataBaseOptions()
    '' Procedure Type    : Sub
    '' Description       : Updates the radio button options in case the user toggles between db options
    ''=====================================================================================
    ''' <summary>
    ''' Updates the radio button options in case the user toggles between db options
    ''' </summary>
    Public Sub SetDataBaseOptions()
        ' Called from the OK path. Enabling the radios and boxes applies only while the Database
        ' Settings node is selected. The MDB/SQL string is passed to DomainTreeBuilder whenever
        ' the tree exists.
        Try
            If trvSettings IsNot Nothing Then
                If trvSettings.SelectedNode IsNot Nothing AndAlso trvSettings.SelectedNode.Tag = SQL_NODE Then
                    SqlAuthOption.Enabled = SqlDatabaseOption.Checked
                    SqlServerNameBox.Enabled = SqlDatabaseOption.Checked
                    WindowsAuthOption.Enabled = SqlDatabaseOption.Checked
                    SqlUserNameComboBox.Enabled = SqlDatabaseOption.Checked
                    SqlPasswordBox.Enabled = SqlDatabaseOption.Checked


                    If SqlAuthOption.Checked = True Then
                        ' The handler ignores sender and e, so dummy arguments are enough. It must
                        ' run after the five Enabled lines, which set the user and password boxes
                        ' from the back-end choice alone; the handler then narrows that to the SQL
                        ' authentication case.
                        optSqlAuth_CheckedChanged(New Object(), New System.EventArgs())
                    End If
                    ' Set the Config path as per the configuration settings
                    If MdbDatabaseOption.Checked Then
                        ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                    ElseIf SqlDatabaseOption.Checked Then
                        ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL
                        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                            If ADConnectionManager.CurrentAuthMode <> ADConnectionManager.AuthMode.WindowsAuth Then
                                ' Setting Checked raises CheckedChanged, which runs
                                ' optSqlAuth_CheckedChanged once before the explicit call below.
                                SqlAuthOption.Checked = True
                                SqlUserNameComboBox.Text = ADConnectionManager.SQLServerUserName
                            Else
                                WindowsAuthOption.Checked = True
                            End If
                            optSqlAuth_CheckedChanged(New Object(), New System.EventArgs())
                        End If
                    End If
                End If

                ' Update configurationsetting in the AppSettings
                Dim BackEndDBName As String = String.Empty
                ' Anything other than MS Access is recorded as "SQL", including the case where
                ' neither radio is checked.
                If MdbDatabaseOption.Checked Then
                    BackEndDBName = "MDB"

                Else
                    BackEndDBName = "SQL"
                End If
                DomainTreeBuilder.SetConfigOptions(BackEndDBName)

            End If
        Catch ex As Exception
            ' Error handling
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SetDataBaseOptions")
        End Try
    End Sub


    ''=====================================================================================
    '' Procedure Name   :Private Sub Cancel_Button_Click
    '' Procedure Type    : Sub
    '' Description       : Saves the existing connections accordingly when the user cancels .
    ''=====================================================================================
    ''' <summary>
    ''' Saves the existing connections accordingly when the user cancels 
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelActionButton.Click
        ' CancelActionButton is also the form's CancelButton, so Esc lands here too. On sections
        ' where it reads Close, it still writes the connection file.
        Try
            ' Save existing connection information settings so no update is lost
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Dim strConnectionPath As String = Path.Combine(mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml")
            WriteExistingConnection(strConnectionPath)


            Me.Close()
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Cancel_Button_Click")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub frmConfigurationSettings_Activated
    '' Procedure Type    : Sub
    '' Description       : Initializes the listview,edititems control.
    ''=====================================================================================
    ''' <summary>
    ''' Initializes the listview,edititems control
    ''' </summary>
    Private Sub frmConfigurationSettings_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Activated fires on every return to this form, for instance after a connection dialog
        ' closes. That keeps the Edit, Delete and Connect buttons in step with the grid's row
        ' count.
        InvalidateEditItems()
    End Sub


    Private Sub FrmConfigurationSettings_CausesValidationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CausesValidationChanged

    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub frmConfigurationSettings_Load
    '' Procedure Type    : Sub
    '' Description       : Initializes configuration settings screen.
    ''=====================================================================================
    ''' <summary>
    ''' Initializes configuration settings screen during the load event
    ''' </summary>
    Private Sub frmConfigurationSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strFrom As String = String.Empty
        Dim strSMTPServer As String = String.Empty

        Try

            '' Update the settings information 
            trvSettings.ExpandAll()
            ' An empty tag opens the dialog at the root "Settings" node.
            If String.IsNullOrEmpty(Me.ToSelectNodeTag) = True Then
                trvSettings.SelectedNode = trvSettings.Nodes(0)
            Else
                ' The string indexer matches the node Name, not its Tag. Each child node has the
                ' same Name and Tag, so "emailnode" or "sqlnode" both work. Setting SelectedNode
                ' raises AfterSelect, which brings that section's panel forward before the fields
                ' below are filled.
                trvSettings.SelectedNode = trvSettings.Nodes(0).Nodes(Me.ToSelectNodeTag)
            End If
            ' Update Email Configuration settings information
            DomainTreeBuilder.GetPreviousSettings(strSMTPServer, strFrom)


            SmtpServerBox.Text = strSMTPServer
            FromAddressBox.Text = strFrom
            ' Raises ProcessStart with "Load", whose handler fills the profile list through
            ' LoadExistingProfiles.
            statusupdater.StartProcess(Me, "Load", Nothing)
            ' Fill the grid with previous connection information
            ADConnectionManager.LoadExistingConnection(ConnectionsGrid)

            '' Handles the events which need to be carried during different screens 
            InvalidateEditItems()
            DomainTreeBuilder.InitializeEnumSettings()
            'Update the eval settings information 
            DomainTreeBuilder.GetConfigOptions()

            ' Fills the combo before its Text is set below, so the saved SQL user is present and
            ' selected. Selecting it also loads its stored password.
            LoadUserCreatedProfiles(SqlUserNameComboBox, ADConnectionManager.SQLServerUserName)

            ' Update SQL Server options
            SqlServerNameBox.Text = ADConnectionManager.SQLServerName
            ' Any auth mode other than WindowsAuth is shown as SQL authentication.
            If ADConnectionManager.CurrentAuthMode <> ADConnectionManager.AuthMode.WindowsAuth Then
                SqlAuthOption.Checked = True
                SqlUserNameComboBox.Text = ADConnectionManager.SQLServerUserName
            Else
                WindowsAuthOption.Checked = True
            End If
            ' Only MultipleDatabase selects the multiple option; every other value falls back to
            ' single.
            If ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.MultipleDB Then
                MultipleDatabaseOption.Checked = True
            Else
                SingleDatabaseOption.Checked = True
            End If


        Catch ex As Exception
            ' Error handling
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmConfigurationSettings_Load")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Public Sub InvalidateEditItems
    '' Procedure Type    : Sub
    '' Description       : Enbales/disables the edititems control based on the listview items count.
    ''=====================================================================================
    ''' <summary>
    ''' Enbales/disables the edititems control based on the listview items count.
    ''' </summary>
    Public Sub InvalidateEditItems()
        Try
            ' AllowUserToAddRows is False, so Rows.Count counts real connections only, with no
            ' blank new row.
            If ConnectionsGrid.Rows.Count > 0 Then
                editconnection.Enabled = True
                deleteconnection.Enabled = True
                ConnectButton.Enabled = True
            Else
                editconnection.Enabled = False
                deleteconnection.Enabled = False
                ConnectButton.Enabled = False
            End If
        Catch ex As Exception
            ' Error handling
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InvalidateEditItems")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub trvSettings_AfterSelect
    '' Procedure Type    : Sub
    '' Description       : Makes the panel viweable as per selected node information.
    ''=====================================================================================
    ''' <summary>
    ''' Makes the panel viweable as per selected node information.
    ''' </summary>
    Private Sub trvSettings_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvSettings.AfterSelect
        Try
            ' Tag is Object, so these comparisons with the string constants are made as strings at
            ' run time. Every section panel is docked Fill in the same split panel, so
            ' BringToFront decides which one is visible. MakeButtonChanges(True) marks sections
            ' saved by OK. False marks sections changed through their own toolbars, where only
            ' Close is shown.
            If e.Node.Tag = APP_NODE Then
                '' Application Settings
                EmptyPanel.BringToFront()
                EmptyDetailsLabel.Text = "Select a setting from the list of settings to configure."
                HeaderLabel.Text = "Welcome to ARKWE configuration settings"
                HeaderDescriptionLabel.Text = "Select a setting from the list of settings to configure."
                MakeButtonChanges(True)
            ElseIf e.Node.Tag = EMAIL_NODE Then
                '' Email settings
                EmailSettingsPanel.BringToFront()
                HeaderLabel.Text = "E-mail Settings"
                HeaderDescriptionLabel.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
                MakeButtonChanges(True)
            ElseIf e.Node.Tag = PROFILE_NODE Then
                ' Profile manager
                ProfileManagerPanel.BringToFront()
                HeaderLabel.Text = "User Connection Profiles"
                HeaderDescriptionLabel.Text = "ARKWE can store user credential information as user profiles for Directory Servers using Windows Stored User Name and Passwords applet. To add a user profile, click Add. To delete a user profile, click Remove."
                ' Profiles are reloaded on every visit to this node.
                statusupdater.StartProcess(Me, "Load", Nothing)
                MakeButtonChanges(False)
            ElseIf e.Node.Tag = ENUMERATION_NODE Then
                '   Server Name Enumeration settings information
                EnumerationPanel.BringToFront()
                HeaderLabel.Text = "Computer Enumeration"
                HeaderDescriptionLabel.Text = "Select an option for enumerating computers in your domain. In order to automatically enumerate computers in your network, the application may be configured to use either the Computer Browser Service (uses Windows Network APIs) or your Active Directory (queries your AD for Computer Accounts)."
                If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                    NetBrowserOption.Checked = True
                ElseIf ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                    ActiveDirectoryOption.Checked = True
                End If
                MakeButtonChanges(False)
                ' Called after setting the radio, whose CheckedChanged handler has already stored
                ' the enumeration mode.
                DomainTreeBuilder.InitializeEnumSettings()
            ElseIf e.Node.Tag = CONNECTION_NODE Then
                '' Connections
                ConnectionsPanel.BringToFront()
                HeaderLabel.Text = "Domain Credentials"
                HeaderDescriptionLabel.Text = "Manage alternate credentials for Domain / Directory Servers. Specify an account name that has admin privileges to the selected domain. The specified credentials will be used to connect to all computers in the domain to retrieve report information. If you want to specify alternate Domain Administrator credentials you may do so by clicking on the 'Add' button below. Click 'Add domains from forest' option to enumerate domains from a different forest and then supply necessary credentials for the selected domain."
                MakeButtonChanges(False)

            ElseIf e.Node.Tag = SQL_NODE Then
                '' Database Settings
                SqlPanel.BringToFront()
                HeaderLabel.Text = "Database Settings"
                HeaderDescriptionLabel.Text = "Select an option for storing the application data either in MS Access or SQL server. If you choose SQL server, enter a SQL server and the user credential having sufficient privileges to connect, create and delete database in the specified SQL server."
                ' Setting these radios raises optMDBDatabase_CheckedChanged and
                ' optSqlAuth_CheckedChanged, which re-apply the enabled state of the SQL fields.
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                    SqlDatabaseOption.Checked = True
                    If ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.WindowsAuth Then
                        WindowsAuthOption.Checked = True
                    ElseIf ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.SQLAuth Then
                        SqlAuthOption.Checked = True
                        LoadUserCreatedProfiles(SqlUserNameComboBox, ADConnectionManager.SQLServerUserName)
                    End If
                Else
                    MdbDatabaseOption.Checked = True
                End If

                MakeButtonChanges(True)

            ElseIf e.Node.Tag = FOREST_NODE Then
                '' Forest settings 
                ForestSettingsPanel.BringToFront()
                ' The forest panel stays in front only in Active Directory enumeration mode.
                ' Otherwise EmptyPanel covers it with an explanation.
                If ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory Then
                    ForestSettingsPanel.BringToFront()
                Else
                    EmptyPanel.BringToFront()
                    EmptyDetailsLabel.Text = "This option is applicable for enumerating domains in a forest using Active Directory Service Interfaces."
                End If
                HeaderLabel.Text = "Domain Enumeration Manager"
                HeaderDescriptionLabel.Text = "Use the Enumeration Manager to manage forest through the application. Click Add to add a new forest. Select a forest in the List to Edit/Delete and Connect to the forest."
                MakeButtonChanges(False)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "trvSettings_AfterSelect")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Public Sub SetPanelDescription
    '' Procedure Type    : Sub
    '' Description       :  Sets the description message based on the panel
    ''=====================================================================================
    ''' <summary>
    '''  Sets the description message based on the panel
    ''' </summary>
    ''' <param name="strTag">Denotes the tag of the node</param>
    Public Sub SetPanelDescription(ByVal strTag As String)
        ' Repeats the panel and header text of trvSettings_AfterSelect for four tags, without
        ' loading data or changing buttons. Text changed there should be changed here as well.
        ' Other tags are ignored.
        Try
            If strTag = APP_NODE Then
                ''Application settings
                EmptyPanel.BringToFront()
                HeaderLabel.Text = "Welcome to ARKWE configuration settings"
                HeaderDescriptionLabel.Text = "Select a setting from the list of settings to configure."
            ElseIf strTag = EMAIL_NODE Then
                '' E-mail settings
                EmailSettingsPanel.BringToFront()
                HeaderLabel.Text = "E-mail Settings"
                HeaderDescriptionLabel.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
            ElseIf strTag = PROFILE_NODE Then
                ' Profile manager
                ProfileManagerPanel.BringToFront()
                HeaderLabel.Text = "User Connection Profiles"
                HeaderDescriptionLabel.Text = "ARKWE can store user credential information as user profiles for Directory Servers using Windows Stored User Name and Passwords applet. To add a user profile, click Add. To delete a user profile, click Remove."
            ElseIf strTag = ENUMERATION_NODE Then
                '' Server Name enumeration 
                EnumerationPanel.BringToFront()
                HeaderLabel.Text = "Computer Enumeration"
                HeaderDescriptionLabel.Text = "Select an option for enumerating computers in your domain. In order to automatically enumerate computers in your network, the application may be configured to use either the Computer Browser Service (uses Windows Network APIs) or your Active Directory (queries your AD for Computer Accounts)."
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SetPanelDescription")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Public Function IsValidMailAddress
    '' Procedure Type    : Function
    '' Description       : Validates the given e-mail address
    ''=====================================================================================
    ''' <summary>
    ''' Validates the given e-mail address
    ''' </summary>
    ''' <param name="EmailAddress">Denotes the string of email address</param>
    Public Function IsValidMailAddress(ByVal EmailAddress As String) As Boolean
        Dim blnValid As Boolean = False
        Dim EmailArr() As String = New String() {}
        Try
            If Not String.IsNullOrEmpty(EmailAddress) Then
                EmailAddress = EmailAddress.Trim()

                ' Check for single @ character 
                If (Not (EmailAddress.Contains("@"))) Then
                    Exit Function
                    ' Check for the start of the string
                ElseIf (EmailAddress.StartsWith(".")) Then
                    Exit Function
                    ' the End of the string should not  be . before @ character
                ElseIf (EmailAddress.EndsWith(".")) Then
                    Exit Function
                    ' The string should not contains consecutive '.'
                ElseIf (EmailAddress.Contains("..")) Then
                    Exit Function
                    ' The String should not start with @
                ElseIf (EmailAddress.StartsWith("@")) Then
                    Exit Function
                ElseIf (EmailAddress.EndsWith("@")) Then
                    Exit Function
                End If

                EmailArr = EmailAddress.Split("@"c)

                ' check for more than one @ charcter 
                If (EmailArr.GetUpperBound(0) > 1) Then
                    Exit Function
                End If

                ' check for domain name
                If (Not (EmailArr(1).Contains("."))) Then
                    Exit Function
                    'check for '-' after @ symbol
                ElseIf (EmailArr(1).StartsWith("-")) Then
                    Exit Function
                    '  the string should not end with '.' before @ symbol
                ElseIf (EmailArr(0).EndsWith(".")) Then
                    Exit Function
                End If
                blnValid = True
            End If
        Catch Er As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsValidMailAddress")
            blnValid = False
        Finally
            ' Assigning the function name in Finally sets the result on every path. The early Exit
            ' Function returns leave blnValid False, and an exception also yields False.
            IsValidMailAddress = blnValid
        End Try
    End Function

    ''=====================================================================================
    '' Procedure Name   :Private Sub AddProfile_Click
    '' Procedure Type    : Sub
    '' Description       : Shows the new crendential input from  to store a user profile
    ''=====================================================================================
    ''' <summary>
    ''' Shows the new crendential input from  to store a user profile
    ''' </summary>
    Private Sub AddProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddProfileButton.Click
        Dim NewUserProfile As ARKWE.frmNewUserProfile
        Dim strProfileFilePath As String = String.Empty
        Try
            ' Guards the toolbar against use while another section is selected; SelectedNode must
            ' not be Nothing here.
            If trvSettings.SelectedNode.Tag = PROFILE_NODE Then
                ' Bring up the New User Connection Profile dialog box
                NewUserProfile = New ARKWE.frmNewUserProfile()
                ' Modal; nothing is stored unless the dialog returns OK.
                NewUserProfile.ShowDialog()

                If NewUserProfile.DialogResult = Windows.Forms.DialogResult.OK Then
                    Dim strProfileName As String = NewUserProfile.txtUserName.Text
                    Dim strPassword As String = NewUserProfile.txtPassword.Text
                    ' The result is Boolean; the list entry and the description file are updated
                    ' only when it is True.
                    Dim UserExists As Boolean = ProfileManagment.AddProfile(strProfileName, strPassword)
                    NewUserProfile.txtPassword.Text = strPassword
                    NewUserProfile.txtUserName.Text = strProfileName
                    If UserExists = True Then
                        AddItemToListView(NewUserProfile.txtUserName.Text.Trim(), NewUserProfile.txtDescription.Text.Trim())
                        strProfileFilePath = Path.Combine(mGlob.CurrentPath("Settings", True), "ProfileDetails.xml")
                        ' The Settings folder is created first, because writing the XML to a path
                        ' inside a missing folder fails.
                        If Not Directory.Exists(mGlob.CurrentPath("Settings", True)) Then
                            MkDir(mGlob.CurrentPath("Settings", True))
                        End If
                        CheckandCreateProfileSettings(strProfileFilePath, NewUserProfile.txtUserName.Text.Trim(), NewUserProfile.txtDescription.Text.Trim())
                    End If
                End If
                ' Runs whether or not the dialog was accepted, rebuilding the list from the
                ' credential store.
                statusupdater.StartProcess(Me, "Load", Nothing)
            End If
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddProfile_Click")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub RemoveProfile_Click
    '' Procedure Type    : Sub
    '' Description       : Remove a stored user crendential profile
    ''=====================================================================================
    ''' <summary>
    ''' Remove a stored user crendential profile
    ''' </summary>
    Private Sub RemoveProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveProfile.Click
        ' lstProfiles has MultiSelect False, so SelectedItems(0) is the only selection.
        Try
            If trvSettings.SelectedNode.Tag = PROFILE_NODE Then
                If lstProfiles.SelectedItems.Count > 0 Then
                    If MessageBox.Show("Are you sure you want to remove the selected user profile(s)?", "Remove Profile", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        ' The stored credential goes first, then its description row, and the list
                        ' item last, because the first two steps read its text.
                        StoredCredential.Delete(lstProfiles.SelectedItems(0).Text.ToString(), StoredCredentialType.Generic)
                        RemoveProfileDetails(lstProfiles.SelectedItems(0).Text.ToString(), Path.Combine(mGlob.CurrentPath("Settings", True), "ProfileDetails.xml"))
                        lstProfiles.SelectedItems(0).Remove()
                    End If
                End If
                ' Rebuilds the list and selects the first remaining profile.
                statusupdater.StartProcess(Me, "Load", Nothing)
            End If
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "RemoveProfile_Click")
        End Try
    End Sub


    ''=====================================================================================
    '' Procedure Name   :Public Sub LoadExistingProfiles
    '' Procedure Type    : Sub
    '' Description       : Initializes the profile information for the listview
    ''=====================================================================================
    ''' <summary>
    '''  Initializes the profile information for the listview
    ''' </summary>
    Public Sub LoadExistingProfiles()
        ' May run off the UI thread through statusupdater's ProcessStart, so every list and status
        ' update goes through Invoke when InvokeRequired.
        Dim lstItems As New List(Of String)
        Dim cntItemsLoaded As Integer = 0
        Dim totnoOfcount As Integer = 0
        Dim strDescription As String = String.Empty
        Try
            If lstProfiles.InvokeRequired Then
                ' The delegate is bound to the Items collection, so Clear runs on the list's own
                ' thread.
                lstProfiles.Invoke(New MethodInvoker(AddressOf lstProfiles.Items.Clear))
            Else
                Me.lstProfiles.Items.Clear()
            End If
            ' Update new system defined profile
            lstItems = ProfileManagment.GetProfiles()
            totnoOfcount = lstItems.Count
            ' With no status window attached, UpdaterUI is Nothing and progress text is skipped.
            If statusupdater.UpdaterUI IsNot Nothing Then
                If statusupdater.UpdaterUI.InvokeRequired Then
                    statusupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() statusupdater.OnProcessStatusUpdate("Loading profile.....")))
                Else
                    statusupdater.OnProcessStatusUpdate("Loading profile.....")
                End If
            End If
            For Each item As String In lstItems
                cntItemsLoaded += 1
                strDescription = String.Empty
                ' The description file is reread for every profile. A profile with no row gets an
                ' empty description.
                strDescription = FindDescription(item, Path.Combine(mGlob.CurrentPath("Settings", True), "ProfileDetails.xml"))
                AddItemToListView(item, strDescription)
                If statusupdater.UpdaterUI IsNot Nothing Then
                    If statusupdater.UpdaterUI.InvokeRequired Then
                        statusupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() statusupdater.OnProcessStatusUpdate("Loading profile" + ":" + Space(1) + item)))
                    Else
                        statusupdater.OnProcessStatusUpdate("Loading profile" + ":" + Space(1) + item)
                    End If
                End If
            Next
            If Me.lstProfiles.Items.Count > 0 Then
                RemoveProfile.Enabled = True
                If Me.lstProfiles.InvokeRequired Then
                    ' Selecting the first item gives Edit and Remove a default target.
                    Me.lstProfiles.Invoke(New MethodInvoker(Sub() Me.lstProfiles.Items(0).Selected = True))
                Else
                    Me.lstProfiles.Items(0).Selected = True
                End If
            Else
                RemoveProfile.Enabled = False
            End If
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadExistingProfiles")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Public Sub InitializeSQLDB
    '' Procedure Type    : Sub
    '' Description       : Creates sql server database in specified sql server
    ''=====================================================================================
    ''' <summary>
    ''' Creates sql server database in specified sql server
    ''' </summary>
    Public Sub InitializeSQLDB()
        ' Started by the "SQLDB" process. For SQL Server five checks run, including EvalSettings.
        ' The MS Access path checks three tables after setting GStr_Path. Any other back end only
        ' gets the status messages.
        Try
            If statusupdater.UpdaterUI.InvokeRequired Then
                statusupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() statusupdater.OnProcessStatusUpdate("Creating database...")))
            Else
                statusupdater.OnProcessStatusUpdate("Creating database...")
            End If
            Dim objHandle As New DataHandler()
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                objHandle.CheckSQLDBTables("DomainList")
                objHandle.CheckSQLDBTables("DomainList")
                objHandle.CheckSQLDBTables("Filter")
                objHandle.CheckSQLDBTables("TempScheduleInfo")
                objHandle.CheckSQLDBTables("EvalSettings")

                ' end database creation
                If statusupdater.UpdaterUI.InvokeRequired Then
                    statusupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() statusupdater.OnProcessStatusUpdate("Finishing database creation...")))
                Else
                    statusupdater.OnProcessStatusUpdate("Finishing database creation...")
                End If
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                ' GStr_Path must be set before any CheckDb call.
                objHandle.GStr_Path = mGlob.CurrentPath("", True)
                objHandle.CheckDb("DomainList")
                objHandle.CheckDb("Filter")
                objHandle.CheckDb("TempScheduleInfo")
            End If

            ' Update Eval settings in SQL
            If statusupdater.UpdaterUI.InvokeRequired Then
                statusupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() statusupdater.OnProcessStatusUpdate("Checking evaluation status...")))
            Else
                statusupdater.OnProcessStatusUpdate("Checking evaluation status...")
            End If

        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InitializeSQLDB")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub AddItemToListView
    '' Procedure Type    : Sub
    '' Description       : Adds a user profile to the listview
    ''=====================================================================================
    ''' <summary>
    ''' Adds a user profile to the listview 
    ''' </summary>
    ''' <param name="strProfileName">Denotes the user profile name</param>	
    ''' <param name="strDescription">Denotes the  description of the  profile</param>	
    Private Sub AddItemToListView(ByVal strProfileName As String, ByVal strDescription As String)
        ' The profile name is the ListView key. A name already listed is skipped, and its shown
        ' description is not updated. "user" is an image key in ConfigImageList.
        Dim item As ListViewItem = New ListViewItem()
        Try
            If Not (String.IsNullOrEmpty(strProfileName)) Then
                item.Text = strProfileName
            End If
            If Me.lstProfiles.InvokeRequired Then
                ' The lambda checks ContainsKey on the UI thread itself, so the check and the add
                ' happen together there.
                Me.lstProfiles.Invoke(New MethodInvoker(Sub()
                                                             If (Not Me.lstProfiles.Items.ContainsKey(item.Text)) Then
                                                                 Me.lstProfiles.Items.Add(item.Text, item.Text, "user").SubItems.Add(strDescription)
                                                             End If
                                                         End Sub))
            Else
                If (Not Me.lstProfiles.Items.ContainsKey(item.Text)) Then
                    Me.lstProfiles.Items.Add(item.Text, item.Text, "user").SubItems.Add(strDescription)
                End If
            End If

        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddItemToListView")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub CheckandCreateProfileSettings
    '' Procedure Type    : Sub
    '' Description       : Verifies and stores the initial profile  information on the xml file
    ''=====================================================================================
    ''' <summary>
    ''' Verifies and stores the initial profile  information on the xml file.
    ''' </summary>
    ''' <param name="FilePath">Denotes the  path of the configuration file</param>	
    ''' <param name="strProfileName">Denotes the user profile name</param>	
    ''' <param name="strDescription">Denotes the description  information</param>	
    Private Sub CheckandCreateProfileSettings(ByVal FilePath As String, ByVal strProfileName As String, ByVal strDescription As String)
        ' A new file holds only the empty "ARKWEProfile" DataSet, so on first use
        ' CreateProfileXMLFile finds no tables and builds "Profile Details".
        Dim ds As New DataSet("ARKWEProfile")
        Try
            If Not (File.Exists(FilePath)) Then
                ds.WriteXml(FilePath)
            End If
            CreateProfileXMLFile(FilePath, strProfileName, strDescription)
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckandCreateProfileSettings")
        Finally
            ds = Nothing
        End Try
    End Sub


    ''=====================================================================================
    '' Procedure Name   :Private Sub CreateProfileXMLFile
    '' Procedure Type    : Sub
    '' Description       : Creates the ProfileDetails.xml to store the additional information
    ''=====================================================================================
    ''' <summary>
    ''' Creates the ProfileDetails.xml to store the additional information
    ''' </summary>
    ''' <param name="strProfileName">Denotes the user profile name</param>	
    ''' <param name="strDescription">Denotes the description  information</param>	
    Private Sub CreateProfileXMLFile(ByVal FilePath As String, ByVal strProfileName As String, ByVal strDescription As String)
        Dim ds As New DataSet("ARKWEProfile")
        Dim dt As DataTable
        Dim dr As DataRow
        Try
            ds.ReadXml(FilePath)
            ' No table means a new or empty file. The table and column names created here are the
            ' ones FindDescription and RemoveProfileDetails look up.
            If ds.Tables.Count <= 0 Then
                dt = New DataTable("Profile Details")
                dt.Columns.Add("Profile Name")
                dt.Columns.Add("Description")
                dr = dt.NewRow()
                dr(0) = strProfileName
                dr(1) = strDescription
                dt.Rows.Add(dr)
                dr = Nothing
                If Not (ds.Tables.Contains(dt.TableName)) Then
                    ds.Tables.Add(dt)
                End If
                dt = Nothing
            Else
                ' Later additions go into the first table by column position: 0 is the name, 1 the
                ' description. Rows are appended without a duplicate check. EditProfile removes
                ' the old row first, and FindDescription takes the first match.
                dr = ds.Tables(0).NewRow()
                dr(0) = strProfileName
                dr(1) = strDescription
                ds.Tables(0).Rows.Add(dr)
                dr = Nothing
            End If
            ds.AcceptChanges()
            ds.WriteXml(FilePath)
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CreateProfileXMLFile")
        Finally
            ds = Nothing
        End Try
    End Sub


    ''=====================================================================================
    '' Procedure Name   :Public Function FindDescription
    '' Procedure Type    : Function
    '' Description       : Retrieves the description from the  given file for the given username
    ''=====================================================================================
    ''' <summary>
    ''' Retrieves the description from the  given file for the given user name 
    ''' </summary>
    ''' <param name="ProfileName">Denotes the  profile name to be searched</param>	
    ''' <param name="FilePath">Denotes the file path of the input xml file</param>	
    Public Function FindDescription(ByVal ProfileName As String, ByVal FilePath As String) As String
        ' Returns an empty string when the file or table is missing, when no row matches, or when
        ' reading fails. Only the first matching row counts.
        Dim Description As String = String.Empty
        Dim ds As New DataSet("ARKWEProfile")
        Dim drow As DataRow
        Dim dRows() As DataRow
        Try
            If File.Exists(FilePath) Then
                ds.ReadXml(FilePath)
                If ds.Tables.Count > 0 Then
                    ' The brackets are required because the column name contains a space. The name
                    ' passes through mGlob.Quotes before it joins the filter.
                    dRows = ds.Tables("Profile Details").Select("[Profile Name]=" + mGlob.Quotes(ProfileName))
                    For Each drow In dRows
                        Description = drow("Description").ToString()
                        Exit For
                    Next
                End If
            End If
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindDescription")
        End Try
        Return Description
    End Function

    ''=====================================================================================
    '' Procedure Name   :Public Function RemoveProfileDetails
    '' Procedure Type    : Function
    '' Description       : Deletes the  given profile details from the ProfileDetails.xml
    ''=====================================================================================
    ''' <summary>
    ''' Deletes the  given profile details from the ProfileDetails.xml
    ''' </summary>
    ''' <param name="ProfileName">Denotes the  profile name</param>	
    ''' <param name="FilePath">Denotes the file path of the input xml file</param>	
    Public Function RemoveProfileDetails(ByVal ProfileName As String, ByVal FilePath As String) As String
        ' Removes every row with the name, then rewrites the file even when none matched. Always
        ' returns an empty string.
        Dim Description As String = String.Empty
        Dim ds As New DataSet("ARKWEProfile")
        Dim drow As DataRow
        Dim dRows() As DataRow
        Try
            If File.Exists(FilePath) Then
                ds.ReadXml(FilePath)
                If ds.Tables.Count > 0 Then
                    dRows = ds.Tables("Profile Details").Select("[Profile Name]=" + mGlob.Quotes(ProfileName))
                    ' Select returns an array, so removing rows from the table inside this loop
                    ' does not disturb the iteration.
                    For Each drow In dRows
                        ds.Tables("Profile Details").Rows.Remove(drow)
                        ds.AcceptChanges()
                    Next
                    ds.WriteXml(FilePath)
                End If
            End If
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "RemoveProfileDetails")
        End Try
        Return Description
    End Function


    ''=====================================================================================
    '' Procedure Name   :Private Sub optAD_CheckedChanged
    '' Procedure Type    : Sub
    '' Description       : Sets the enumeration settings based on selected option
    ''=====================================================================================
    ''' <summary>
    ''' Sets the enumeration settings based on selected option
    ''' </summary>
    Private Sub optAD_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ActiveDirectoryOption.CheckedChanged, NetBrowserOption.CheckedChanged
        ' Wired to both enumeration radios, so one switch raises it twice: once for the radio
        ' losing the check and once for the one gaining it. Both runs read the current state and
        ' end on the same mode. If neither radio is checked the mode is left as it is, but
        ' SetEnumerationSetting still runs.
        Dim strEnumModeDesc As String = String.Empty
        Try
            If NetBrowserOption.Checked = True Then
                ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService
                strEnumModeDesc = "Browser Service"
                ConnectionsPanel.Enabled = True
            ElseIf ActiveDirectoryOption.Checked = True Then
                ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory
                strEnumModeDesc = "Active Directory"
                ConnectionsPanel.Enabled = True
            End If
            DomainTreeBuilder.SetEnumerationSetting()
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "optAD_CheckedChanged")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub ConMgrOptions_ItemClicked
    '' Procedure Type    : Sub
    '' Description       : Handles the events after taking the user inputs
    ''=====================================================================================
    ''' <summary>
    ''' Handles the events after taking the user inputs
    ''' </summary>
    Private Sub ConMgrOptions_ItemClicked(ByVal sender As Object, _
    ByVal e As ToolStripItemClickedEventArgs) Handles ConnectionToolStrip.ItemClicked
        ' Dispatches on the clicked item's Tag. Connect carries "Connect" and the forest button
        ' has no Tag, so both are served only by their own Click handlers.
        Try
            If trvSettings.SelectedNode.Tag = CONNECTION_NODE Then
                ' Perform ConnectionMangerOption
                If e.ClickedItem.Tag = NEW_CONNECTION Then
                    ' Create a new connection
                    ADConnectionManager.MakeNewConnection(ConnectionsGrid)
                ElseIf e.ClickedItem.Tag = EDIT_CONNECTION Then
                    ' Edit selected connection
                    Dim lstItem As DataGridViewSelectedRowCollection
                    Dim strText As String
                    If ConnectionsGrid.Rows.Count > 0 Then
                        lstItem = ConnectionsGrid.SelectedRows
                        If (lstItem.Count > 0) Then
                            ' "DomainName" is the column Name, not its header text. MultiSelect is
                            ' False, so at most one row is selected.
                            strText = lstItem(0).Cells("DomainName").Value.ToString()
                            ADConnectionManager.EditExistingConnection(strText, ConnectionsGrid)
                        End If
                    End If


                ElseIf e.ClickedItem.Tag = PROPERTIES Then
                ElseIf e.ClickedItem.Tag = DELETE_CONNECTION Then
                    ' Delete selected connection
                    Dim lstItem As DataGridViewSelectedRowCollection
                    Dim strText As String
                    If ConnectionsGrid.Rows.Count > 0 Then
                        lstItem = ConnectionsGrid.SelectedRows
                        If (lstItem.Count > 0) Then
                            strText = lstItem(0).Cells("DomainName").Value.ToString()
                            ADConnectionManager.DeleteConnectionEntry(strText, ConnectionsGrid)
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConMgrOptions_ItemClicked")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub RefreshConnection_Click
    '' Procedure Type    : Sub
    '' Description       : Refreshes the connections information.
    ''=====================================================================================
    ''' <summary>
    ''' Refreshes the connections information 
    ''' </summary>
    Private Sub RefreshConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshConnectionsButton.Click
        Try
            ' Load any prior connection information if at all
            ADConnectionManager.LoadExistingConnection(ConnectionsGrid)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "RefreshConnection_Click")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub Connect_Click
    '' Procedure Type    : Sub
    '' Description       : Tries to connect the selected data source
    ''=====================================================================================
    ''' <summary>
    ''' Tries to connect to the selected data source 
    ''' </summary>
    Private Sub Connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnectButton.Click
        Try
            ' The grid is reloaded after ShowProcessStatus returns.
            If trvSettings.SelectedNode.Tag = CONNECTION_NODE Then
                Dim strMSG As String = "LDAPCONNECTION"
                '' Update the Connection Manager  settings
                ADConnectionManager.ShowProcessStatus(strMSG, ConnectionsGrid)

                ' Load any prior connection information if at all
                ADConnectionManager.LoadExistingConnection(ConnectionsGrid)

            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Connect_Click")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub statusupdater_ProcessCancel
    '' Procedure Type    : Sub
    '' Description       : Handles the process cancellation event.
    ''=====================================================================================
    ''' <summary>
    ''' Handles the process cancellation event.
    ''' </summary>
    Private Sub statusupdater_ProcessCancel(ByVal sender As System.Object, ByVal e As Pelvera.Windows.Application.UI.ProcessCancelEventArgs) Handles statusupdater.ProcessCancel
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub statusupdater_ProcessStart
    '' Procedure Type    : Sub
    '' Description       : Handles the process starts event.
    ''=====================================================================================
    ''' <summary>
    ''' Handles the process starts event per the name of the process
    ''' </summary>
    Private Sub statusupdater_ProcessStart(ByVal sender As System.Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles statusupdater.ProcessStart
        ' Dispatches on the name passed to StartProcess: "Load" from the form and the profile
        ' actions, "SQLDB" from ValidateSQLSettings. Any other name does nothing.
        statusupdater.MarqueeStyle = True
        Dim eventID As String = e.ProcessName

        ' Level zero User Manager tasks
        If eventID = "Load" Then
            '' Load any profile information if at all
            LoadExistingProfiles()
        ElseIf eventID = "SQLDB" Then
            '' Create Database
            InitializeSQLDB()
        End If
    End Sub

    ''' <summary>
    ''' CellPainting fires for every cell on every repaint. This keeps the toolbar in step with rows
    ''' that ADConnectionManager adds to or removes from the grid directly. The work called here
    ''' must stay cheap.
    ''' </summary>
    Private Sub dgConnections_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles ConnectionsGrid.CellPainting
        InvalidateEditItems()
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Public Sub  MakeButtonChanges
    '' Procedure Type    : Sub
    '' Description       : Changes the OK ,Cancel button visibility
    ''=====================================================================================
    ''' <summary>
    ''' Changes the OK ,Cancel button visibility
    ''' </summary>
    Public Sub MakeButtonChanges(ByVal blnStatus As Boolean)
        ' False hides OK and relabels Cancel as Close, and that button still writes the connection
        ' file. True restores both labels and shows OK.
        Try
            If blnStatus = True Then
                OkButton.Text = "&OK"
                CancelActionButton.Text = "&Cancel"
                OkButton.Visible = True
            Else
                OkButton.Visible = False
                CancelActionButton.Text = "&Close"
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeButtonChanges")
        End Try
    End Sub

    Private Sub cboSQLDESC1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub chkShowTip_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkShowTip_CheckStateChanged")
        End Try
    End Sub
    ''=====================================================================================
    '' Procedure Name : Public Sub ValidateEmailSettings
    '' Procedure Type  : Sub
    '' Description     :  Validates and saves the e-mail options information 
    ''=====================================================================================
    ''' <summary>
    ''' Validates and saves the e-mail options information 
    ''' </summary>
    Public Sub ValidateEmailSettings()
        ' Acts only on the E-mail Settings node. Both fields empty is accepted and stores empty
        ' values. Otherwise both are required, and the From address must pass IsValidMailAddress.
        ' Text is not trimmed here, so a field of spaces counts as filled. On failure a balloon
        ' tip is shown and the dialog stays open.
        Dim strSMPTServer As String = String.Empty
        Dim strFromAddr As String = String.Empty
        Try
            ' Store e-mail settings
            ' -------------------------------
            If trvSettings.SelectedNode.Tag = EMAIL_NODE Then
                strSMPTServer = SmtpServerBox.Text
                strFromAddr = FromAddressBox.Text
                ' Check if the user has provided the SMTP settings
                If String.IsNullOrEmpty(strSMPTServer) AndAlso String.IsNullOrEmpty(strFromAddr) Then
                    ' Email settings is not provided
                    ' --------------------------------
                    ' No need to configure setting
                    DomainTreeBuilder.StoreConfigSettings(strSMPTServer, strFromAddr)
                    ' Closes the dialog. OK_Button_Click then continues, but ValidateSQLSettings
                    ' returns False off the SQL node, so nothing else is saved.
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                Else
                    ' Email settings is provided
                    ' Check if the provided settings are all valid
                    If Not String.IsNullOrEmpty(strSMPTServer) Then
                        If Not String.IsNullOrEmpty(strFromAddr) Then
                            If IsValidMailAddress(strFromAddr) Then
                                ' Email settings is valid
                                DomainTreeBuilder.StoreConfigSettings(strSMPTServer, strFromAddr)
                                Me.DialogResult = Windows.Forms.DialogResult.OK
                                Me.Close()
                            Else
                                DomainTreeBuilder.ShowTip(BalloonToolTip, "Enter a valid From address in someone@example.com format.", FromAddressBox, "Invalid", ToolTipIcon.Warning)
                                DomainTreeBuilder.ShowTip(BalloonToolTip, "Enter a valid From address in someone@example.com format.", FromAddressBox, "Invalid", ToolTipIcon.Warning)
                            End If
                        Else
                            DomainTreeBuilder.ShowTip(BalloonToolTip, "Enter 'From' address.", FromAddressBox, "Invalid", ToolTipIcon.Warning)
                            DomainTreeBuilder.ShowTip(BalloonToolTip, "Enter 'From' address.", FromAddressBox, "Invalid", ToolTipIcon.Warning)
                            FromAddressBox.Focus()
                        End If
                    Else
                        DomainTreeBuilder.ShowTip(BalloonToolTip, "Enter SMTP server name.", SmtpServerBox, "Invalid", ToolTipIcon.Warning)
                        DomainTreeBuilder.ShowTip(BalloonToolTip, "Enter SMTP server name.", SmtpServerBox, "Invalid", ToolTipIcon.Warning)
                        SmtpServerBox.Focus()
                    End If

                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateEmailSettings")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name : Public Function ValidateSQLSettings
    '' Procedure Type  : Function
    '' Description     :  Validates and saves the sql database options information 
    ''=====================================================================================
    ''' <summary>
    ''' Validates and saves the sql database options information 
    ''' </summary>
    Public Function ValidateSQLSettings() As Boolean
        ' Acts only on the Database Settings node. Returns True only when settings were saved.
        Dim strSQLServerName As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim blnIsWindowsAuth As Boolean = False
        ' Set True when MultipleDatabaseOption is checked; that is the value passed to
        ' CheckandCreateDatabaseSettings.
        Dim blnIsSingleDBMode As Boolean = False
        Dim strPassword As String = String.Empty
        Dim strConfigPath As String = String.Empty
        Dim blnIsSaved As Boolean = False
        Try
            ' Validating database settings
            ' -------------------------------
            If trvSettings.SelectedNode.Tag = SQL_NODE Then
                ' Backend datbase settings

                strConfigPath = Path.Combine(mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml")
                ' SQL Server path. A server name is required. SQL authentication also needs a user
                ' name and password, checked after Trim. Nothing is saved unless CheckSQLExistence
                ' returns True; otherwise the dialog stays open and False is returned.
                If SqlDatabaseOption.Checked Then
                    ' User wants to use SQL server as target database

                    strSQLServerName = SqlServerNameBox.Text.Trim()
                    strUserName = SqlUserNameComboBox.Text.Trim()
                    strPassword = SqlPasswordBox.Text
                    If MultipleDatabaseOption.Checked Then
                        blnIsSingleDBMode = True
                    Else
                        blnIsSingleDBMode = False
                    End If
                    If Not String.IsNullOrEmpty(strSQLServerName) Then
                        ' SQL Server provided

                        If SqlAuthOption.Checked Then
                            ' SQL Authentication
                            If Not String.IsNullOrEmpty(strUserName) Then
                                ' SQL User name provided
                                If Not String.IsNullOrEmpty(strPassword) Then
                                    ' Password provided
                                    blnIsWindowsAuth = False
                                    If DomainTreeBuilder.CheckSQLExistence(strSQLServerName, ADConnectionManager.GetSQLDBName(), ADConnectionManager.AuthMode.SQLAuth, strUserName, strPassword) = True Then
                                        ' The settings file is written before ADConnectionManager
                                        ' is updated.
                                        CheckandCreateDatabaseSettings(strConfigPath, "SQL", blnIsWindowsAuth, strSQLServerName, strUserName, ADConnectionManager.EnumerationMode, blnIsSingleDBMode)
                                        ' Adds user profile if not available
                                        ProfileManagment.AddProfile(strUserName, strPassword)
                                        ADConnectionManager.SQLServerName = strSQLServerName
                                        ADConnectionManager.SQLServerUserName = strUserName
                                        ADConnectionManager.SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(strUserName)
                                        ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.SQLAuth
                                        ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL
                                        blnIsSaved = True

                                        Me.DialogResult = Windows.Forms.DialogResult.OK
                                        Me.Close()
                                        ' Close runs first; database setup follows through the
                                        ' "SQLDB" process. Only this SQL-authentication branch
                                        ' starts it.
                                        statusupdater.StartProcess(Me, "SQLDB", Nothing)
                                    End If

                                Else
                                    ' SQL Password is empty
                                    DomainTreeBuilder.ShowTip(BalloonToolTip, "For SQL authentication, password should not be empty.", SqlPasswordBox, "Invalid", ToolTipIcon.Warning)
                                    DomainTreeBuilder.ShowTip(BalloonToolTip, "For SQL authentication, password should not be empty.", SqlPasswordBox, "Invalid", ToolTipIcon.Warning)
                                End If

                            Else
                                ' SQL User name not provided
                                DomainTreeBuilder.ShowTip(BalloonToolTip, "Enter user name.", SqlUserNameComboBox, "Invalid", ToolTipIcon.Warning)
                                DomainTreeBuilder.ShowTip(BalloonToolTip, "Enter user name.", SqlUserNameComboBox, "Invalid", ToolTipIcon.Warning)
                            End If
                        Else
                            ' Windows authentication
                            blnIsWindowsAuth = True

                            ' With Windows authentication no profile is stored, and
                            ' SQLServerUserName is left unchanged.
                            If DomainTreeBuilder.CheckSQLExistence(strSQLServerName, ADConnectionManager.GetSQLDBName(), ADConnectionManager.AuthMode.WindowsAuth, strUserName, strPassword) = True Then
                                CheckandCreateDatabaseSettings(strConfigPath, "SQL", blnIsWindowsAuth, strSQLServerName, strUserName, ADConnectionManager.EnumerationMode, blnIsSingleDBMode)
                                ADConnectionManager.SQLServerName = strSQLServerName
                                ADConnectionManager.CurrentAuthMode = ADConnectionManager.AuthMode.WindowsAuth
                                ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL
                                blnIsSaved = True
                                Me.DialogResult = Windows.Forms.DialogResult.OK

                                Me.Close()
                            End If
                        End If
                    Else
                        ' SQL Server not provided
                        DomainTreeBuilder.ShowTip(BalloonToolTip, "Enter SQL server name.", SqlServerNameBox, "Invalid", ToolTipIcon.Warning)
                        DomainTreeBuilder.ShowTip(BalloonToolTip, "Enter SQL server name.", SqlServerNameBox, "Invalid", ToolTipIcon.Warning)
                    End If

                Else
                    ' Store XML information
                    strSQLServerName = SqlServerNameBox.Text.Trim()
                    strUserName = SqlUserNameComboBox.Text.Trim()
                    strPassword = SqlPasswordBox.Text
                    If MultipleDatabaseOption.Checked Then
                        blnIsSingleDBMode = True
                    Else
                        blnIsSingleDBMode = False
                    End If


                    ' User wants to use MDB as datbase	
                    If WindowsAuthOption.Checked Then
                        blnIsWindowsAuth = True
                    Else
                        blnIsWindowsAuth = False
                    End If
                    CheckandCreateDatabaseSettings(strConfigPath, "MDB", blnIsWindowsAuth, strSQLServerName, strUserName, ADConnectionManager.EnumerationMode, blnIsSingleDBMode)
                    ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    blnIsSaved = True
                    ' Close the configuration settings 
                    Me.Close()

                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateSQLSettings")
        End Try
        ' True lets OK_Button_Click apply the back-end options and write the connection file.
        Return blnIsSaved
    End Function

    ''=====================================================================================
    '' Procedure Name   :Private Sub optSqlAuth_CheckedChanged
    '' Procedure Type    : Sub
    '' Description       : Sets the auth mode based on user selected option
    ''=====================================================================================
    ''' <summary>
    ''' Sets the auth mode based on user selected option
    ''' </summary>
    Private Sub optSqlAuth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SqlAuthOption.CheckedChanged
        ' Only SqlAuthOption's event is wired, yet switching to Windows authentication still runs
        ' this. Both auth radios sit directly in SqlServerGroup, so checking one unchecks the
        ' other and raises CheckedChanged on SqlAuthOption too.
        Try
            If trvSettings.SelectedNode.Tag = SQL_NODE Then
                ' IIf evaluates both branches and returns Object, hence CBool. With SQL Server
                ' chosen, the boxes follow SqlAuthOption: SQL auth gives True, Windows auth gives
                ' False. With MS Access chosen, the value is SqlDatabaseOption.Checked, which is
                ' False, so both boxes stay disabled.
                SqlUserNameComboBox.Enabled = CBool(IIf(SqlDatabaseOption.Checked, SqlAuthOption.Checked, SqlDatabaseOption.Checked))
                SqlPasswordBox.Enabled = CBool(IIf(SqlDatabaseOption.Checked, SqlAuthOption.Checked, SqlDatabaseOption.Checked))
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "optSqlAuth_CheckedChanged")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   : Public Sub FindSQLServerDetails 
    '' Procedure Type    : Sub
    '' Description       :  Retrieves the sql server name and user credentials information if any 
    ''=====================================================================================
    ''' <summary>
    '''  Retrieves the sql server name and user credentials information if any 
    ''' </summary>
    ''' <param name="strFilePath">Denotes the file path of the configuration xml file</param>
    ''' <param name="strSQLServerName">ByRef Denotes the sql server name retireved from the input xml file</param>
    ''' <param name="IsWindows">ByRef Denotes the Windows authentication or not</param>
    ''' <param name="strSQLUserName">ByRef Denotes the user credentials information</param>	
    Public Function FindSQLServerDetails(ByVal strFilePath As String, ByRef strSQLServerName As String, ByRef IsWindows As Boolean, ByRef strSQLUserName As String) As String
        ' Reads the "SQLProfile Details" table, and among rows with a non-empty SQLServerName the
        ' last one wins. The ByRef outputs keep their incoming values when the file or table is
        ' missing. SQLISWINDOWS must hold text CBool accepts, such as "True". Anything else
        ' raises, is logged, and may leave the server name already set. Always returns an empty
        ' string.
        Dim Description As String = String.Empty
        Dim ds As DataSet
        Dim drow As DataRow
        Dim dRows() As DataRow
        ds = New DataSet("SQLPROFILE")
        Try
            If File.Exists(strFilePath) Then
                ds.ReadXml(strFilePath)
                If ds.Tables.Count > 0 Then
                    dRows = ds.Tables("SQLProfile Details").Select("[SQLServerName]<>''")
                    For Each drow In dRows
                        strSQLServerName = drow("SQLServerName").ToString()
                        IsWindows = CBool(drow("SQLISWINDOWS").ToString())
                        strSQLUserName = drow("SQLUserName").ToString()
                    Next
                End If
            End If
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindSQLServerDetails")
        End Try
        Return Description
    End Function

    ''=====================================================================================
    '' Procedure Name   :Private Sub optMDBDatabase_CheckedChanged
    '' Procedure Type    : Sub
    '' Description       : Sets the auth mode for SQL server accordingly
    ''=====================================================================================
    ''' <summary>
    ''' Sets the auth mode for SQL server accordingly
    ''' </summary>
    Private Sub optMDBDatabase_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MdbDatabaseOption.CheckedChanged, SqlDatabaseOption.CheckedChanged
        ' Wired to both database radios, so a switch raises it twice. GetConfigOptions runs first,
        ' so the ADConnectionManager values read below come from the stored settings. Only this
        ' handler also toggles DatabaseOptionGroup.
        Try
            If Not (trvSettings Is Nothing) Then
                ' Retain the user credentials in appSetting file , retrieve it from that file instead of default config setting
                DomainTreeBuilder.GetConfigOptions()
                If trvSettings.SelectedNode IsNot Nothing AndAlso trvSettings.SelectedNode.Tag = SQL_NODE Then
                    SqlAuthOption.Enabled = SqlDatabaseOption.Checked
                    SqlServerNameBox.Enabled = SqlDatabaseOption.Checked
                    WindowsAuthOption.Enabled = SqlDatabaseOption.Checked
                    SqlUserNameComboBox.Enabled = SqlDatabaseOption.Checked
                    SqlPasswordBox.Enabled = SqlDatabaseOption.Checked
                    DatabaseOptionGroup.Enabled = SqlDatabaseOption.Checked


                    If SqlAuthOption.Checked = True Then
                        optSqlAuth_CheckedChanged(sender, e)
                    End If
                    ' Set the Config path as per the configuration settings
                    If MdbDatabaseOption.Checked Then
                        ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB
                    ElseIf SqlDatabaseOption.Checked Then
                        ' Choosing SQL here restores the saved auth mode only when the stored back
                        ' end is already SQL. Unlike SetDataBaseOptions, it does not set
                        ' BackEndDatabase to SQL.
                        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                            If ADConnectionManager.CurrentAuthMode <> ADConnectionManager.AuthMode.WindowsAuth Then
                                SqlAuthOption.Checked = True
                                SqlUserNameComboBox.Text = ADConnectionManager.SQLServerUserName
                            Else
                                WindowsAuthOption.Checked = True
                            End If
                            optSqlAuth_CheckedChanged(sender, e)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "optMDBDatabase_CheckedChanged")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Public Sub LoadUserCreatedProfiles
    '' Procedure Type    : Sub
    '' Description       : Loads the user profiles on the combobox
    ''=====================================================================================
    ''' <summary>
    ''' Loads the user profiles on the combobox
    ''' </summary>
    ''' <param name="cboUserName">Denotes the user profile combobox control   </param>
    ''' <param name="strUserNameToFind">Denotes the  selected  user profile name</param>  
    Public Sub LoadUserCreatedProfiles(ByRef cboUserName As ComboBox, ByVal strUserNameToFind As String)
        ' Makes sure strUserNameToFind is in the list and selected. For example, profiles "a" and
        ' "b" with name "c" give "a", "b", "c" with index 2 selected. FindStringExact ignores
        ' case, so "A" matches "a" and is not added.
        Dim lstItems As New List(Of String)
        Dim cntItemsLoaded As Integer = 0
        Try
            cboUserName.Items.Clear()
            ' Update new system defined profile
            lstItems = ProfileManagment.GetProfiles()
            ' Add all collection items in the combo box
            cboUserName.Items.AddRange(lstItems.ToArray())

            ' Update the selected 
            If cboUserName.Items.Count > 0 Then
                ' Check if the item exists, if so select it from the list
                cntItemsLoaded = cboUserName.FindStringExact(strUserNameToFind)

                ' If the item with particular string is not available, add it and then select it
                If cntItemsLoaded = -1 Then
                    cboUserName.Items.Add(strUserNameToFind)
                End If

            Else
                ' No user profiles exist, add it and retry finding the user profile
                cboUserName.Items.Add(strUserNameToFind)
            End If

            ' Select the item the user wants
            If cboUserName.Items.Count > 0 Then
                Dim index As Integer = 0
                index = cboUserName.FindStringExact(strUserNameToFind)
                ' Setting SelectedIndex raises SelectedIndexChanged, which fills the password box
                ' from the stored profile.
                cboUserName.SelectedIndex = index
            End If
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadUserCreatedProfiles")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub cboSQLUserName_SelectedIndexChanged
    '' Procedure Type    : Sub
    '' Description       : Updates the user password information for the selected user profile
    ''=====================================================================================
    ''' <summary>
    ''' Updates the user password information for the selected user profile
    ''' </summary>
    Private Sub cboSQLUserName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SqlUserNameComboBox.SelectedIndexChanged
        ' A known profile fills the password from the credential store, and any other name clears
        ' it. Empty text leaves the box alone. Only a change of list selection triggers this;
        ' typing does not.
        Try
            If Not (String.IsNullOrEmpty(SqlUserNameComboBox.Text)) Then
                ' Check if user has already created user profile and entered here
                If ProfileManagment.IsProfileExists(SqlUserNameComboBox.Text) = True Then
                    SqlPasswordBox.Text = String.Empty
                    ' Update password for existing profile
                    SqlPasswordBox.Text = ProfileManagment.GetPasswordForProfile(SqlUserNameComboBox.Text)
                Else
                    ' User doesnt exist, clear the password field to let user add a new username entry.
                    SqlPasswordBox.Text = String.Empty
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboSQLUserName_SelectedIndexChanged")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Public Sub UpdateDatabaseSettings
    '' Procedure Type    : Sub
    '' Description       : Updates database settings on the configuration file
    ''=====================================================================================
    ''' <summary>
    ''' Updates database settings on the configuration file
    ''' </summary>
    Public Sub UpdateDatabaseSettings()
        ' Server and user name are gathered only for SQL authentication; with Windows
        ' authentication, empty strings are written.
        Dim strDBType As String = String.Empty
        Dim strSQLServerName As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim IsWindows As Boolean = False
        Dim strPassword As String = String.Empty
        Try
            ' Set the Config path as per the configuration settings
            If MdbDatabaseOption.Checked Then
                strDBType = "MDB"
            Else
                ' User wants to use SQL server as target database
                strDBType = "SQL"
            End If
            If Me.WindowsAuthOption.Checked Then
                IsWindows = True
            Else
                IsWindows = False
                strSQLServerName = SqlServerNameBox.Text.Trim()
                strUserName = SqlUserNameComboBox.Text.Trim()
                strPassword = SqlPasswordBox.Text
            End If
            CheckandCreateDatabaseSettings(Path.Combine(mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), strDBType, IsWindows, strSQLServerName, strUserName, ADConnectionManager.EnumerationMode, CBool(ADConnectionManager.SQLDatabaseCreation))
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "UpdateDatabaseSettings")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub newforest_Click
    '' Procedure Type    : Sub
    '' Description       : Creates a new forest connection
    ''=====================================================================================
    ''' <summary>
    ''' Creates a new forest connection
    ''' </summary>
    Private Sub newforest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles newforest.Click
        Try
            ' Forest actions run only with the forest node selected. Rows are identified by their
            ' "forestDCName" cell.
            If trvSettings.SelectedNode.Tag = FOREST_NODE Then
                ' Create a new connection
                ADConnectionManager.MakeNewForestConnection(ForestGrid)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "newforest_Click")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub editForest_Click
    '' Procedure Type    : Sub
    '' Description       : Allows user to edit the selected forest connection
    ''=====================================================================================
    ''' <summary>
    ''' Allows user to edit the selected forest connection
    ''' </summary>
    Private Sub editForest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles editForest.Click
        Try
            If trvSettings.SelectedNode.Tag = FOREST_NODE Then
                ' Edit selected connection
                If ForestGrid.Rows.Count > 0 Then
                    If ForestGrid.SelectedRows.Count > 0 Then
                        ADConnectionManager.EditExistingForestConnection(ForestGrid.SelectedRows(0).Cells("forestDCName").Value.ToString(), ForestGrid)
                    End If
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "editForest_Click")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub DeleteForest_Click
    '' Procedure Type    : Sub
    '' Description       : Deletes the selected forest connection
    ''=====================================================================================
    ''' <summary>
    ''' Deletes the selected forest connection
    ''' </summary>
    Private Sub DeleteForest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteForest.Click
        Try
            If trvSettings.SelectedNode.Tag = FOREST_NODE Then
                ' Delete selected connection
                If ForestGrid.Rows.Count > 0 Then
                    If ForestGrid.SelectedRows.Count > 0 Then
                        ADConnectionManager.DeleteForestConnectionEntry(ForestGrid.SelectedRows(0).Cells("forestDCName").Value.ToString(), ForestGrid)
                    End If
                End If


            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "DeleteForest_Click")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub RefreshForest_Click
    '' Procedure Type    : Sub
    '' Description       : Refreshes the forest information
    ''=====================================================================================
    ''' <summary>
    ''' Refreshes the forest information
    ''' </summary>
    Private Sub RefreshForest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshForestButton.Click
        Try
            If trvSettings.SelectedNode.Tag = FOREST_NODE Then
                ' Load any prior connection information if at all
                ADConnectionManager.LoadExistingForestConnection(ForestGrid)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "RefreshConnection_Click")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub ConnectForest_Click
    '' Procedure Type    : Sub
    '' Description       : Connects to the selected forest
    ''=====================================================================================
    ''' <summary>
    ''' Connects to the selected forest
    ''' </summary>
    Private Sub ConnectForest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnectForestButton.Click
        Try
            If trvSettings.SelectedNode.Tag = FOREST_NODE Then
                Dim strMSG As String = "LDAPFORESTCONNECTION"
                '' Update the Connection Manager  settings
                ADConnectionManager.ShowProcessStatus(strMSG, ForestGrid)
                ' Load any prior connection information if at all
                ADConnectionManager.LoadExistingForestConnection(ForestGrid)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectForest_Click")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub tsbAddForest_Click
    '' Procedure Type    : Sub
    '' Description       : Adds a new forest connection.
    ''=====================================================================================
    ''' <summary>
    ''' Adds a new forest connection.
    ''' </summary>
    Private Sub tsbAddForest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddForestButton.Click
        ' There is no node check here. The connection grid is reloaded so that domains added from
        ' the forest appear in it.
        ADConnectionManager.EnumerateDomainsInForest()
        ' Refresh connectionforest connection node after adding new domains in forest
        ADConnectionManager.LoadExistingConnection(ConnectionsGrid)
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub optSingleDB_CheckedChanged
    '' Procedure Type    : Sub
    '' Description       : Sets the singleDb option accordingly.
    ''=====================================================================================
    ''' <summary>
    ''' Sets the singleDb option accordingly.
    ''' </summary>
    Private Sub optSingleDB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub OptMultipleDB_CheckedChanged
    '' Procedure Type    : Sub
    '' Description       : Sets the multiple Db option accordingly.
    ''=====================================================================================
    ''' <summary>
    ''' Sets the multiple Db option accordingly.
    ''' </summary>
    Private Sub OptMultipleDB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MultipleDatabaseOption.CheckedChanged
        ' Only MultipleDatabaseOption is wired. It shares DatabaseOptionGroup with
        ' SingleDatabaseOption, so choosing single unchecks it and raises this event with Checked
        ' False.
        Try
            If Me.MultipleDatabaseOption.Checked Then
                ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.MultipleDB
            Else
                ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.SingleDB
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OptMultipleDB_CheckedChanged")
        End Try
    End Sub

    ''=====================================================================================
    '' Procedure Name   :Private Sub EditProfile_Click
    '' Procedure Type    : Sub
    '' Description       : Edits  a selected user profile
    ''=====================================================================================
    ''' <summary>
    ''' Edits  a selected user profile
    ''' </summary>
    Private Sub EditProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditProfileButton.Click
        ' Editing replaces the profile: the stored credential and its description row are deleted,
        ' then added again from the dialog.
        Dim NewUserProfile As ARKWE.frmNewUserProfile
        Dim strProfileFilePath As String = String.Empty
        Try
            If trvSettings.SelectedNode.Tag = PROFILE_NODE Then
                ' Check if the user has selected a user profile prior to clicking here
                If Not (lstProfiles.SelectedItems.Count <= 0) Then

                    ' Bring up the edit  User Connection Profile dialog box
                    ' --------------------------------------------------
                    ' Get the existing Username and password information

                    NewUserProfile = New ARKWE.frmNewUserProfile()
                    NewUserProfile.txtUserName.Text = lstProfiles.SelectedItems(0).Text.ToString()
                    ' Password and confirmation are both filled from the store, so the dialog
                    ' opens with both fields set.
                    NewUserProfile.txtPassword.Text = ProfileManagment.GetPasswordForProfile(lstProfiles.SelectedItems(0).Text.ToString())
                    NewUserProfile.txtxConfirmPassword.Text = ProfileManagment.GetPasswordForProfile(lstProfiles.SelectedItems(0).Text.ToString())
                    NewUserProfile.txtDescription.Text = FindDescription(lstProfiles.SelectedItems(0).Text.ToString(), Path.Combine(mGlob.CurrentPath("Settings", True), "ProfileDetails.xml"))
                    ' Display the edit user profile form
                    ' ---------------------------------------------
                    NewUserProfile.IsEdit = True

                    NewUserProfile.ShowDialog()

                    If NewUserProfile.DialogResult = Windows.Forms.DialogResult.OK Then
                        ' Remove the existing User Profile
                        If ProfileManagment.IsProfileExists(NewUserProfile.txtUserName.Text) = True Then
                            StoredCredential.Delete(NewUserProfile.txtUserName.Text, StoredCredentialType.Generic)
                            RemoveProfileDetails(NewUserProfile.txtUserName.Text, Path.Combine(mGlob.CurrentPath("Settings", True), "ProfileDetails.xml"))
                        End If

                        ' ---------------------------------------------
                        ' Now, add the new user profile
                        If ProfileManagment.AddProfile(NewUserProfile.txtUserName.Text, NewUserProfile.txtPassword.Text) = True Then

                            ' ---------------------------------------------
                            ' Now, add the new item in the New user Profile 
                            AddItemToListView(NewUserProfile.txtUserName.Text.Trim(), NewUserProfile.txtDescription.Text.Trim())
                            strProfileFilePath = Path.Combine(mGlob.CurrentPath("Settings", True), "ProfileDetails.xml")
                            If Not Directory.Exists(mGlob.CurrentPath("Settings", True)) Then
                                MkDir(mGlob.CurrentPath("Settings", True))
                            End If
                            CheckandCreateProfileSettings(strProfileFilePath, NewUserProfile.txtUserName.Text.Trim(), NewUserProfile.txtDescription.Text.Trim())
                        End If
                    End If
                End If
                ' The list item keeps its key, so AddItemToListView skips it. This reload is what
                ' refreshes the shown description.
                statusupdater.StartProcess(Me, "Load", Nothing)
            End If
        Catch Ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddProfile_Click")
        End Try
    End Sub

    Private Sub dgConnections_CellClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles ConnectionsGrid.CellClick

    End Sub
End Class
End Namespace
