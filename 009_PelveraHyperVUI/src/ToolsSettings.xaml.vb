' Hosts a settings panel: a list of categories on the left drives which of several page instances
' Frame1 shows, and Back/Next step through the same list. Every navigation path first runs
' ValidateEmailSettings and falls back to the e-mail page when it fails. On first load the pages'
' controls are filled from saved settings and from the shared ADConnectionManager state. OK copies
' the controls back into ADConnectionManager, validates the SQL choice and writes the settings XML
' files under the "Settings" path. Database table checks run through the status updater's
' ProcessStart event, which calls InitializeSQLDB.
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Collections.Generic
Imports Pelvera.Windows.Application.UI
Imports System.Data
Imports Pelvera.Common.Utilities
Imports Hyper_V_Suite_Common

Public Class ToolsSettings
    Inherits System.Windows.Controls.UserControl

    Dim currentActions As IActions
    Dim mainFormInstance As New MainForm
    ''' <summary>
    ''' The pages are created once per control and reused for every navigation, so values typed on a
    ''' page survive switching categories; Loaded writes into their controls and OK reads them back.
    ''' </summary>
    Dim configSettingsPage As New pgConfigSettings
    Dim connectionManagerPage As New pgConMGR
    Dim profileManagerPage As New pgProfileManager
    Dim emailSettingsPage As New pgEmailSettings
    Dim moduleListingPage As New pgModuleListing
    Dim sqlCredentialsPage As New pgSQLCredentials
    ''' <summary>
    ''' Passed as the module name to WriteToLog from most catch blocks here; SetDisplaySettings logs
    ''' under "mGlob" instead.
    ''' </summary>
    Public MODULE_NAME As String = "SELLETOHyperV-Main-frmConfigurationSettings"
    ''' <summary>
    ''' Declared WithEvents so that statusupdater_ProcessStart handles its ProcessStart event;
    ''' StartProcess with the name "SQLDB" is what leads to InitializeSQLDB.
    ''' </summary>
    Private WithEvents statusupdater As ProcessStatusUpdater = New ProcessStatusUpdater(False)
    ''' <summary>
    ''' Set to True by CreatePreliminarySQLDatabases once it has started the "SQLDB" process.
    ''' </summary>
    Dim sqlDatabasesCreated As Boolean = False
    ''' <summary>
    ''' Filled by lstSettings_SelectionChanged with the last Label child when the selected item is a
    ''' StackPanel.
    ''' </summary>
    Dim selectedLabel As System.Windows.Controls.Label = New System.Windows.Controls.Label
    ''' <summary>
    ''' Checked and set by ToolsSettings_Loaded so the loading steps run only the first time Loaded
    ''' fires, even though WPF can raise Loaded again when the control re-enters the visual tree.
    ''' </summary>
    Public blnExist As Boolean

    ''' <summary>
    ''' Builds four categories with relative image URIs and no Module Listing entry, giving the
    ''' order Database(0), Email(1), Profiles(2), Host(3); Back and Next move by index through this
    ''' order.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        Dim databaseItem, hostItem, emailItem As SettingsItem
        Dim settingsList As New List(Of SettingsItem)
        databaseItem = New SettingsItem
        databaseItem.Text = "Database Settings"
        databaseItem.ImageSource = New BitmapImage(New Uri("../Images/database.png", UriKind.Relative))
        settingsList.Add(databaseItem)
        emailItem = New SettingsItem
        emailItem.Text = "Email Settings"
        emailItem.ImageSource = New BitmapImage(New Uri("../Images/Email.png", UriKind.Relative))
        settingsList.Add(emailItem)
        Dim profileItem As New SettingsItem
        profileItem.Text = "User Connection Profiles"
        profileItem.ImageSource = New BitmapImage(New Uri("../Images/userprofile.png", UriKind.Relative))
        settingsList.Add(profileItem)
        hostItem = New SettingsItem
        hostItem.Text = "Host Credentials (Optional)"
        hostItem.ImageSource = New BitmapImage(New Uri("../Images/domain.png", UriKind.Relative))
        settingsList.Add(hostItem)
        ' SelectionChanged, Back and Next all switch on each item's Text, so these strings must
        ' match their Case labels exactly.
        lstSettings.ItemsSource = settingsList
    End Sub

    ''' <summary>
    ''' Builds five categories with pack URIs, adding Module Listing between the profiles and host
    ''' entries: Database(0), Email(1), Profiles(2), Module Listing(3), Host(4).
    ''' </summary>
    Public Sub New(ByVal action As IActions)
        ' This call is required by the designer.
        InitializeComponent()

        Dim databaseItem, hostItem, emailItem As SettingsItem
        Dim settingsList As New List(Of SettingsItem)
        databaseItem = New SettingsItem
        databaseItem.Text = "Database Settings"
        databaseItem.ImageSource = New BitmapImage(New Uri("pack://application:,,,/HyperVManagementSuite;component/Images/database.png"))
        settingsList.Add(databaseItem)
        emailItem = New SettingsItem
        emailItem.Text = "Email Settings"
        emailItem.ImageSource = New BitmapImage(New Uri("pack://application:,,,/HyperVManagementSuite;component/Images/Email.png"))
        settingsList.Add(emailItem)
        Dim moduleItem As SettingsItem
        Dim profileItem As New SettingsItem
        profileItem.Text = "User Connection Profiles"
        profileItem.ImageSource = New BitmapImage(New Uri("pack://application:,,,/HyperVManagementSuite;component/Images/userprofile.png"))
        settingsList.Add(profileItem)
        moduleItem = New SettingsItem
        moduleItem.Text = "Module Listing"
        ' The pack URI must match the resource file name exactly, including the space and the
        ' parentheses.
        moduleItem.ImageSource = New BitmapImage(New Uri("pack://application:,,,/HyperVManagementSuite;component/Images/modules (2).png"))
        settingsList.Add(moduleItem)
        hostItem = New SettingsItem
        hostItem.Text = "Host Credentials (Optional)"
        hostItem.ImageSource = New BitmapImage(New Uri("pack://application:,,,/HyperVManagementSuite;component/Images/domain.png"))
        settingsList.Add(hostItem)
        lstSettings.ItemsSource = settingsList
        ' Keeps the supplied action object in currentActions; the parameterless constructor leaves
        ' it unset.
        currentActions = action
    End Sub

    ''' <summary>
    ''' Shows the page matching the newly selected category and sets the header, description and
    ''' Back/Next visibility. Back and Next also end by changing the selection, so this handler
    ''' decides the page finally shown on those paths as well.
    ''' </summary>
    Private Sub lstSettings_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstSettings.SelectionChanged

        ' An invalid e-mail entry keeps the user on the e-mail page; the list keeps the new
        ' selection while Frame1 shows the e-mail page.
        Dim isEmailValid As Boolean = ValidateEmailSettings()
        If isEmailValid = False Then
            Frame1.Navigate(emailSettingsPage)
            lblHeader.Content = "E-mail Settings"
            lblheaderdescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
            Return
        End If
        Dim newListItem As System.Windows.Controls.ListViewItem = New ListViewItem
        Dim selectedItem As Object = Nothing
        selectedItem = lstSettings.SelectedItem
        ' The type test compares full type names as strings, and the loop keeps the last Label
        ' child it finds.
        If selectedItem.GetType().ToString() = "System.Windows.Controls.StackPanel" Then
            For Each child As Object In selectedItem.Children
                If child.GetType().ToString() = "System.Windows.Controls.Label" Then
                    selectedLabel = child
                End If
            Next
        End If
        ' selectedItem is typed Object, so Text is resolved late-bound at run time; a Text
        ' matching no Case leaves Frame1, the header and the buttons unchanged.
        Select Case selectedItem.Text
            Case "Computer Enumeration"
                Frame1.Navigate(configSettingsPage)
                lblHeader.Content = "Computer Enumeration"
                lblheaderdescription.Text = "Select an option for enumerating computers in your domain. In order to automatically enumerate computers in your network, the application may be configured to use either the Computer Browser Service (uses Windows Network APIs) or your Active Directory (queries your AD for Computer Accounts)."
                ' Back and Next are hidden on the ends of the list so the index arithmetic in the
                ' button handlers stays in range. Example: Database Settings is index 0, so Back
                ' is collapsed there; Host Credentials is the last index, so Next is collapsed
                ' there.
                BackButton.Visibility = System.Windows.Visibility.Visible
                NextButton.Visibility = System.Windows.Visibility.Visible
            Case "Host Credentials (Optional)"
                Frame1.Navigate(connectionManagerPage)
                lblHeader.Content = "Host Credentials (Optional)"
                lblheaderdescription.Text = "Manage alternate credentials for Host servers. The application by default uses the currently logged on user context to enumerate hosts. If you want to specify alternate Domain Administrator credentials you may do so by clicking on 'Add button below."
                BackButton.Visibility = System.Windows.Visibility.Visible
                NextButton.Visibility = System.Windows.Visibility.Collapsed
            Case "User Connection Profiles"
                Frame1.Navigate(profileManagerPage)
                lblHeader.Content = "User Connection Profiles"
                lblheaderdescription.Text = "Hyper-V can store user credential information as user profiles for Directory Servers using Windows Stored User Name and Passwords applet. To add a user profile, click Add. To delete a user profile, click Remove."
                BackButton.Visibility = System.Windows.Visibility.Visible
                NextButton.Visibility = System.Windows.Visibility.Visible
            Case "Email Settings"
                Frame1.Navigate(emailSettingsPage)
                lblHeader.Content = "E-mail Settings"
                lblheaderdescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
                BackButton.Visibility = System.Windows.Visibility.Visible
                NextButton.Visibility = System.Windows.Visibility.Visible
            Case "Database Settings"
                Frame1.Navigate(sqlCredentialsPage)
                lblHeader.Content = "Database Settings"
                lblheaderdescription.Text = "Select an option for storing the application data either in MS Access or SQL server. If you choose SQL server, enter a SQL server and the user credential having sufficient privileges to connect, create and delete database in the specified SQL server."
                BackButton.Visibility = System.Windows.Visibility.Collapsed
                NextButton.Visibility = System.Windows.Visibility.Visible
            Case "Module Listing"
                Frame1.Navigate(moduleListingPage)
                lblHeader.Content = "Module Listing"
                lblheaderdescription.Text = "Select an option to show modules in the Pelvera HyperV Management Suite"
                BackButton.Visibility = System.Windows.Visibility.Visible
                NextButton.Visibility = System.Windows.Visibility.Visible
        End Select
        ' Focus goes back to the list so the arrow keys keep moving through the categories after a
        ' page has been shown.
        lstSettings.Focus()
    End Sub

    Private Sub ToolsSettings_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If blnExist = False Then
            blnExist = True
            Dim strdomainname As String = String.Empty
            Dim strDirectory As String = String.Empty
            Dim strdomenumcount As String = String.Empty

            Try
                ' Setting the index raises SelectionChanged, which calls ValidateEmailSettings
                ' before the page's TextBox1 and TextBox2 are filled from the saved settings further down. Both
                ' fields are still empty at that point, so validation returns True without storing
                ' anything, and the Database Settings page opens.
                lstSettings.SelectedIndex = 0

                Dim strstarup As String = ""
                ' The call returns True when it could read the setting; the first ByRef value is
                ' then compared with "Y" to check chkStartup, and any other value clears it.
                If mGlob.GetStartupWizardSetting(strdomenumcount, strstarup) = True Then
                    chkStartup.IsChecked = IIf(strdomenumcount = "Y", True, False)
                End If

                ' The SMTP server name goes into TextBox1 and the From address into TextBox2;
                ' these are the two fields ValidateEmailSettings reads.
                Call mGlob.GetPreviousSettings(strdomainname, strDirectory)
                emailSettingsPage.TextBox1.Text = strdomainname
                emailSettingsPage.TextBox2.Text = strDirectory
                profileManagerPage.LoadExistingProfiles()
                ' The shared connection table is handed to the connection page and then assigned
                ' back to ADConnectionManager.ConnectionTable.
                Dim tempConnTable As DataTable = ADConnectionManager.ConnectionTable
                connectionManagerPage.LoadConnection(tempConnTable)
                ADConnectionManager.ConnectionTable = tempConnTable

                ' Sets ADConnectionManager.EnumerationMode and checks the matching option on the
                ' configuration page.
                InitializeEnumSettings()
                mGlob.GetConfigOptions()

                strstarup = "Settings"
                ' Reads the display mode from SQLServerDetails.xml in the "Settings" folder; any
                ' value other than "ShowAll" selects LicensedOnly.
                Dim strMode As String = mGlob.FindShowModules(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath(strstarup, True), "SQLServerDetails.xml"))
                If strMode = "ShowAll" Then
                    ADConnectionManager.DisplayModules = DisplayModules.ShowAll
                Else
                    ADConnectionManager.DisplayModules = DisplayModules.LicensedOnly
                End If

                ' enp stands for ShowAll and enq for LicensedOnly; OK_Button_Click reads these
                ' same two controls back.
                If ADConnectionManager.DisplayModules = DisplayModules.ShowAll Then
                    moduleListingPage.enp.IsChecked = True
                ElseIf ADConnectionManager.DisplayModules = DisplayModules.LicensedOnly Then
                    moduleListingPage.enq.IsChecked = True
                End If

                ' Fills eoe with the saved profiles plus the stored SQL user name, selects that
                ' name and loads its password before the backend-specific controls are set.
                LoadUserCreatedProfiles(sqlCredentialsPage.eoe, ADConnectionManager.SQLServerUserName)

                ' For SQL Server: qtFNCZ is checked, enx gets the server name, eoc or eod reflects
                ' the authentication mode, and eob (new databases) or eoa (existing databases)
                ' reflects the creation choice. Otherwise enw is checked. ValidateSQLSettings and
                ' CreatePreliminarySQLDatabases read these same controls.
                If ADConnectionManager.BackEndDatabase = BackendDatabases.SQLServer Then
                    sqlCredentialsPage.qtFNCZ.IsChecked = True
                    sqlCredentialsPage.enx.Text = ADConnectionManager.SQLServerName
                    If ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication Then
                        sqlCredentialsPage.eoc.IsChecked = True
                    ElseIf ADConnectionManager.CurrentAuthMode = AuthenticationMode.SQLServerAuthentication Then
                        sqlCredentialsPage.eod.IsChecked = True
                        LoadUserCreatedProfiles(sqlCredentialsPage.eoe, ADConnectionManager.SQLServerUserName)
                    End If
                    If ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.NewDatabases Then
                        sqlCredentialsPage.eob.IsChecked = True
                    Else
                        sqlCredentialsPage.eoa.IsChecked = True
                    End If
                Else
                    sqlCredentialsPage.enw.IsChecked = True
                End If
            Catch ex As Exception
                ' VB fills the Err object when a Try/Catch catches an exception, so Err.Number and
                ' Err.Description describe it. Any failure skips the remaining loading steps.
                Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmConfigurationSettings_Load")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs the e-mail check, navigates according to the current Text and then selects the previous
    ''' item, which raises SelectionChanged. Example: from "Email Settings" at index 1, index 0
    ''' "Database Settings" is selected and SelectionChanged shows the SQL page and collapses Back.
    ''' </summary>
    Private Sub BackButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BackButton.Click
        Dim isEmailValid As Boolean = ValidateEmailSettings()
        If isEmailValid = False Then
            Frame1.Navigate(emailSettingsPage)
            lblHeader.Content = "E-mail Settings"
            lblheaderdescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
            Return
        End If
        Dim selectedItem As Object
        selectedItem = lstSettings.SelectedItem
        Dim strValue As Object = selectedItem.Text
        Select Case strValue
            Case "Host Credentials (Optional)" 'Computer Enumeration
                Frame1.Navigate(configSettingsPage)
                lblHeader.Content = "Computer Enumeration"
                lblheaderdescription.Text = "Select an option for enumerating computers in your domain. In order to automatically enumerate computers in your network, the application may be configured to use either the Computer Browser Service (uses Windows Network APIs) or your Active Directory (queries your AD for Computer Accounts)."
            Case "User Connection Profiles" 'Host Credentials
                Frame1.Navigate(connectionManagerPage)
                lblHeader.Content = "Domain Credentials"
                lblheaderdescription.Text = "Manage alternate credentials for Domain / Directory Servers. The application by default uses the currently logged on user context to enumerate computers. If you want to specify alternate Domain Administrator credentials you may do so by clicking on the 'Add ' button below. Click 'Add domains from forest' option to enumerate domains from a different forest and then supply necessary credentials for the selected domain."
            Case "Email Settings" 'User Connection Profiles
                Frame1.Navigate(profileManagerPage)
                lblHeader.Content = "User Connection Profiles"
                lblheaderdescription.Text = "Hyper-V can store user credential information as user profiles for Directory Servers using Windows Stored User Name and Passwords applet. To add a user profile, click Add. To delete a user profile, click Remove."
            Case "Database Settings" 'E-mail Settings
                Frame1.Navigate(emailSettingsPage)
                lblHeader.Content = "E-mail Settings"
                lblheaderdescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
            Case "Module Listing"
                Frame1.Navigate(moduleListingPage)
                lblHeader.Content = "Module Listing"
                lblheaderdescription.Text = "Select an option to show modules in the Pelvera HyperV Management Suite"
        End Select
        ' SelectedIndex - 1 would be -1 at index 0; Back is collapsed while Database Settings, the
        ' first item, is shown.
        lstSettings.SelectedItem = lstSettings.Items(lstSettings.SelectedIndex - 1)
    End Sub

    ''' <summary>
    ''' Mirrors BackButton_Click but moves forward; the final page again comes from SelectionChanged
    ''' once the next item is selected.
    ''' </summary>
    Private Sub NextButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles NextButton.Click
        Dim isEmailValid As Boolean = ValidateEmailSettings()
        If isEmailValid = False Then
            Frame1.Navigate(emailSettingsPage)
            lblHeader.Content = "E-mail Settings"
            lblheaderdescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
            Return
        End If
        Dim selectedItem As Object
        selectedItem = lstSettings.SelectedItem
        Dim strValue As Object = selectedItem.Text
        Select Case strValue
            Case "Computer Enumeration"
                Frame1.Navigate(connectionManagerPage)
                lblHeader.Content = "Domain Credentials"
                lblheaderdescription.Text = "Manage alternate credentials for Domain / Directory Servers. The application by default uses the currently logged on user context to enumerate computers. If you want to specify alternate Domain Administrator credentials you may do so by clicking on the 'Add ' button below. Click 'Add domains from forest' option to enumerate domains from a different forest and then supply necessary credentials for the selected domain."
            Case "Host Credentials (Optional)"
                Frame1.Navigate(profileManagerPage)
                lblHeader.Content = "User Connection Profiles"
                lblheaderdescription.Text = "Hyper-V can store user credential information as user profiles for Directory Servers using Windows Stored User Name and Passwords applet. To add a user profile, click Add. To delete a user profile, click Remove."
            Case "User Connection Profiles"
                Frame1.Navigate(emailSettingsPage)
                lblHeader.Content = "E-mail Settings"
                lblheaderdescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
            Case "Email Settings"
                Frame1.Navigate(sqlCredentialsPage)
                lblHeader.Content = "Database Settings"
                lblheaderdescription.Text = "Select an option for storing the application data either in MS Access or SQL server. If you choose SQL server, enter a SQL server and the user credential having sufficient privileges to connect, create and delete database in the specified SQL server."
            Case "Module Listing"
                Frame1.Navigate(moduleListingPage)
                lblHeader.Content = "Module Listing"
                lblheaderdescription.Text = "Select an option to show modules in the Pelvera HyperV Management Suite"
        End Select
        ' The Host Credentials item is last in both constructors' lists, and Next is collapsed
        ' while it is shown, so SelectedIndex + 1 stays within Items.
        lstSettings.SelectedItem = lstSettings.Items(lstSettings.SelectedIndex + 1)
    End Sub

    ''' <summary>
    ''' Saves all choices: e-mail first, then enumeration mode, module display, backend database,
    ''' the startup wizard flag and the two XML files. A failed check returns early and writes
    ''' nothing further.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OK_Button.Click
        Try
            Dim isEmailValid As Boolean = ValidateEmailSettings()
            If isEmailValid = False Then
                Frame1.Navigate(emailSettingsPage)
                lblHeader.Content = "E-mail Settings"
                lblheaderdescription.Text = "Specify the SMTP Server name and Sender (From) e-mail address to send the generated reports through e-mail."
                Return
            End If

            ' If neither optNetBrowser nor optAD is checked, EnumerationMode keeps the value set while
            ' loading.
            If configSettingsPage.optNetBrowser.IsChecked = True Then
                ' optNetBrowser maps to NativeAPIs and optAD to UsingActiveDirectory, the same
                ' mapping InitializeEnumSettings uses when loading.
                ADConnectionManager.EnumerationMode = EnumerationMode.NativeAPIs
            Else
                If configSettingsPage.optAD.IsChecked = True Then
                    ADConnectionManager.EnumerationMode = EnumerationMode.UsingActiveDirectory
                End If
            End If

            ' If neither option is checked, DisplayModules keeps the value set while loading.
            If moduleListingPage.enp.IsChecked = True Then
                ADConnectionManager.DisplayModules = DisplayModules.ShowAll
            Else
                If moduleListingPage.enq.IsChecked = True Then
                    ADConnectionManager.DisplayModules = DisplayModules.LicensedOnly
                End If
            End If

            Dim enm As String = String.Empty
            Dim isIsWindows As Boolean
            ' enm is passed to SetConfigOptions: "MDB" when enw is checked, otherwise "SQL".
            If sqlCredentialsPage.enw.IsChecked = True Then
                enm = "MDB"
            Else
                enm = "SQL"
                ' A False result stops the save here with no success message; ValidateSQLSettings
                ' shows its own prompts for a missing server name, user name or password.
                If ValidateSQLSettings() = True Then
                    isIsWindows = False
                    If ADConnectionManager.BackEndDatabase = BackendDatabases.SQLServer Then
                        ' ValidateSQLSettings sets BackEndDatabase to SQLServer whenever it
                        ' succeeds on the SQL path, so this test holds after it returns True.
                        ' Creation runs on every OK so the current choices are applied.
                        CreatePreliminarySQLDatabases()
                    End If
                Else
                    Exit Sub
                End If
            End If

            ' Persists the backend choice and the enumeration mode held in ADConnectionManager.
            Call mGlob.SetConfigOptions(enm)
            Call mGlob.SetEnumerationSetting()

            ' The check box value is stored and then written back to the check box.
            Dim showStartupWizard As Boolean = chkStartup.IsChecked
            Call mGlob.SetStartupWizardVisibleSetting(showStartupWizard)
            chkStartup.IsChecked = showStartupWizard

            ' SetDisplaySettings rewrites SQLServerDetails.xml from ADConnectionManager, so the
            ' enumeration and display choices made above reach the file. The connection table is
            ' then written to ConnectionDetails.xml.
            SetDisplaySettings()
            Dim module_name As String = "Settings"
            mGlob.WriteExistingConnection(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath(module_name, True), "ConnectionDetails.xml"))
            ' The confirmation appears only when every step above completed; an exception is
            ' logged and shows no message.
            MessageBox.Show("Saved successfully.", ProductMsgCaption, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OK_Button_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Closing is delegated to a new CloseButton's btnClose_Click, called with this handler's
    ''' sender and arguments.
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Dim closeButtonControl As New CloseButton
        Try
            closeButtonControl.btnClose_Click(sender, e)
        Catch ex As Exception
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Cancel_Button_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Converts the shared ADConnectionManager state into the argument list of
    ''' CheckandCreateDatabaseSettings. Example: BackEndDatabase MDB gives "MDB" and any other
    ''' backend gives "SQL"; WindowsAuthentication gives True; DisplayModules ShowAll gives
    ''' "ShowAll" and anything else "LicensedOnly".
    ''' </summary>
    Public Sub SetDisplaySettings()
        Try
            Dim CBackend As String = IIf(ADConnectionManager.BackEndDatabase = BackendDatabases.MDB, "MDB", "SQL")
            Dim CAuth As Boolean = IIf(ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication, True, False)
            Dim CServer As String = ADConnectionManager.SQLServerName
            Dim CUName As String = ADConnectionManager.SQLServerUserName
            ' EnumerationMode is passed as its underlying integer value.
            Dim CEnumm As Integer = ADConnectionManager.EnumerationMode
            Dim Databases As Boolean = IIf(ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.NewDatabases, True, False)
            Dim strDisplay As String = IIf(ADConnectionManager.DisplayModules = DisplayModules.ShowAll, "ShowAll", "LicensedOnly")
            Dim module_name As String = "Settings"
            Call Hyper_V_Suite_Common.mGlob.CheckandCreateDatabaseSettings(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath(module_name, True), "SQLServerDetails.xml"), CBackend, CAuth, CServer, CUName, CEnumm, Databases, strDisplay)
        Catch ex As Exception
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "SetDisplaySettings")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds a combo box from the stored profiles, makes sure strUserNameToFind is listed and
    ''' selected, then loads the matching password into the SQL page.
    ''' </summary>
    Public Sub LoadUserCreatedProfiles(ByRef cboUserName As ComboBox, ByVal strUserNameToFind As String)
        Dim ProfileList As New List(Of String)
        Dim i As Integer = 0
        Try
            ' ItemsSource and Items are cleared first so profiles from an earlier call do not remain.
            cboUserName.ItemsSource = Nothing
            cboUserName.Items.Clear()
            ProfileList = ProfileManagment.GetProfiles()
            If ProfileList.Count <> 0 Then
                For Each strProfile As String In ProfileList
                    cboUserName.Items.Add(strProfile)
                Next
            End If
            ' Example: profiles "a" and "b" with strUserNameToFind "c" give the items a, b, c with
            ' c selected. With no profiles, the single item is strUserNameToFind, even when it is
            ' an empty string.
            If cboUserName.Items.Count > 0 Then
                If Not cboUserName.Items.Contains(strUserNameToFind) Then
                    cboUserName.Items.Add(strUserNameToFind)
                End If
            Else
                cboUserName.Items.Add(strUserNameToFind)
            End If
            If cboUserName.Items.Count > 0 Then
                ' Each item equal to strUserNameToFind is selected in turn, so the last match
                ' stays selected.
                For Each strItem As String In cboUserName.Items
                    If strItem = strUserNameToFind Then
                        cboUserName.SelectedItem = strItem
                    End If
                Next
                ' The password step reads sqlCredentialsPage.eoe rather than cboUserName; both
                ' calls in this file pass eoe. Items were added directly with no
                ' SelectedValuePath, so SelectedValue is the selected string itself.
                If Not String.IsNullOrEmpty(sqlCredentialsPage.eoe.SelectedValue) Then
                    If ProfileManagment.IsProfileExists(sqlCredentialsPage.eoe.SelectedValue) Then
                        ' The password box is cleared and then filled; userPassword gets the same
                        ' value because ValidateSQLSettings and CreatePreliminarySQLDatabases read
                        ' userPassword, not the password box.
                        sqlCredentialsPage.eog.Password = String.Empty
                        sqlCredentialsPage.eog.Password = ProfileManagment.GetPasswordForProfile(sqlCredentialsPage.eoe.SelectedValue)
                        sqlCredentialsPage.userPassword = ProfileManagment.GetPasswordForProfile(sqlCredentialsPage.eoe.SelectedValue)
                    Else
                        sqlCredentialsPage.eog.Password = String.Empty
                    End If
                End If
            End If
        Catch ex As Exception
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadUserCreatedProfiles")
        End Try
    End Sub

    ''' <summary>
    ''' Sets EnumerationMode from the value FindEnumMode reports and checks the matching option. The
    ''' "Y" and non-"Y" branches set the same values, so pos alone decides: 0 gives NativeAPIs and
    ''' optNetBrowser, and any other value gives UsingActiveDirectory and optAD.
    ''' </summary>
    Public Sub InitializeEnumSettings()
        Dim pos As Integer
        Dim enm As String = String.Empty
        Dim strUse As String = String.Empty
        Try
            mGlob.GetConfigPaneSetting(enm, strUse)
            Dim module_name As String = "Settings"
            ' pos is read after this call; if no value is supplied it stays 0 and selects
            ' NativeAPIs.
            mGlob.FindEnumMode(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath(module_name, True), "SQLServerDetails.xml"), pos)
            If enm = "Y" Then
                If pos = 0 Then
                    ADConnectionManager.EnumerationMode = EnumerationMode.NativeAPIs
                Else
                    ADConnectionManager.EnumerationMode = EnumerationMode.UsingActiveDirectory
                End If

                If ADConnectionManager.EnumerationMode = EnumerationMode.NativeAPIs Then
                    configSettingsPage.optNetBrowser.IsChecked = True
                ElseIf ADConnectionManager.EnumerationMode = EnumerationMode.UsingActiveDirectory Then
                    configSettingsPage.optAD.IsChecked = True
                End If
            Else
                If pos = 0 Then
                    ADConnectionManager.EnumerationMode = EnumerationMode.NativeAPIs
                Else
                    ADConnectionManager.EnumerationMode = EnumerationMode.UsingActiveDirectory
                End If
                If ADConnectionManager.EnumerationMode = EnumerationMode.NativeAPIs Then
                    configSettingsPage.optNetBrowser.IsChecked = True
                ElseIf ADConnectionManager.EnumerationMode = EnumerationMode.UsingActiveDirectory Then
                    configSettingsPage.optAD.IsChecked = True
                End If
            End If
        Catch ex As Exception
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InitializeEnumSettings")
        End Try

    End Sub

    ''' <summary>
    ''' Runs the database table checks for the current backend and posts progress text to
    ''' statusupdater. Dispatcher.Invoke runs each update synchronously on the control's UI thread.
    ''' </summary>
    Public Sub InitializeSQLDB()
        Me.Dispatcher.Invoke(Sub()
                                 statusupdater.OnProcessStatusUpdate("Creating database...")
                             End Sub)
        Dim objReportDataHandler As New Hyper_V_Suite_Reporter_Analyzer.DataHandler
        Dim objMonitorDataHandler As New Hyper_V_Suite_Monitor_Analyzer.DataHandler
        If ADConnectionManager.BackEndDatabase = BackendDatabases.SQLServer Then
            ' The SQL database name is chosen from SQLDatabaseCreation (new or existing databases)
            ' before any table check runs.
            Hyper_V_Suite_Common.mGlob.VIRTUALIZATIONSQLDBNAME = Hyper_V_Suite_Common.mGlob.GetDBNameForSQL(ADConnectionManager.SQLDatabaseCreation)
            objReportDataHandler.CheckSQLDBTables("DomainList")
            objReportDataHandler.CheckSQLDBTables("DomainList")
            objReportDataHandler.CheckSQLDBTables("Filter")
            objReportDataHandler.CheckSQLDBTables("Schedule")
            ' SavedProfiles is checked through the shared mGlob.GObj_DataHandler and
            ' MonitorSchedule through the monitor handler; the remaining tables go through the
            ' reporter handler.
            mGlob.GObj_DataHandler.CheckSQLDBTables("SavedProfiles")
            objMonitorDataHandler.CheckSQLDBTables("MonitorSchedule")
            Me.Dispatcher.Invoke(Sub()
                                     statusupdater.OnProcessStatusUpdate("Finishing database creation...")
                                 End Sub)
        ElseIf ADConnectionManager.BackEndDatabase = BackendDatabases.MDB Then
            ' For the MDB backend the reporter handler's GStr_Path is set from CurrentPath with an
            ' empty module name before its CheckDb calls.
            Dim module_name As String = ""
            objReportDataHandler.GStr_Path = Hyper_V_Suite_Common.mGlob.CurrentPath(module_name, True)
            objReportDataHandler.CheckDb("DomainList")
            objReportDataHandler.CheckDb("Filter")
            objReportDataHandler.CheckDb("Schedule")
        End If

        ' This final status text is posted whatever the backend, including when it is neither SQL
        ' Server nor MDB.
        Me.Dispatcher.Invoke(Sub()
                                 statusupdater.OnProcessStatusUpdate("Checking evaluation status...")
                             End Sub)
    End Sub

    ''' <summary>
    ''' Switches the status display to marquee style for every process it starts; only the name
    ''' "SQLDB", which both StartProcess calls in this file pass, leads to InitializeSQLDB.
    ''' </summary>
    Private Sub statusupdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles statusupdater.ProcessStart
        statusupdater.MarqueeStyle = True
        Dim processname As String = e.ProcessName
        If processname = "SQLDB" Then
            InitializeSQLDB()
        End If
    End Sub

    ''' <summary>
    ''' Applies the SQL page's values to ADConnectionManager, rewrites SQLServerDetails.xml, stores
    ''' the SQL login as a profile and starts the "SQLDB" process. It does nothing unless the
    ''' backend is already SQL Server; OK calls it after ValidateSQLSettings has set that.
    ''' </summary>
    Public Function CreatePreliminarySQLDatabases() As Boolean
        CreatePreliminarySQLDatabases = Nothing
        Dim strSQLServerName As String = String.Empty
        Dim strSQLUserName As String = String.Empty
        Dim strSQLPassword As String = String.Empty
        Dim strSQLDetailsFilePath As String = String.Empty
        Dim blnIsWindowsAuth As Boolean = False
        Try
            If ADConnectionManager.BackEndDatabase = BackendDatabases.SQLServer Then
                strSQLServerName = sqlCredentialsPage.enx.Text.Trim()

                ' The user name comes from eoe's editable text, so a typed name that is not in the
                ' list is used as well.
                strSQLUserName = sqlCredentialsPage.eoe.Text.Trim()
                strSQLPassword = sqlCredentialsPage.userPassword

                ' eoc checked means Windows authentication; any other state, including no
                ' selection, gives SQL Server authentication.
                If sqlCredentialsPage.eoc.IsChecked = True Then
                    ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication
                    blnIsWindowsAuth = True
                Else
                    ADConnectionManager.CurrentAuthMode = AuthenticationMode.SQLServerAuthentication
                End If

                ' eoa selects existing databases and eob new databases; if neither is checked, the
                ' previous SQLDatabaseCreation value is kept.
                If sqlCredentialsPage.eoa.IsChecked = True Then
                    ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.ExistingDatabases
                ElseIf sqlCredentialsPage.eob.IsChecked = True Then
                    ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.NewDatabases
                End If

                Dim module_name As String = "Settings"
                strSQLDetailsFilePath = Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath(module_name, True), "SQLServerDetails.xml")
                Call Hyper_V_Suite_Common.mGlob.CheckandCreateDatabaseSettings(strSQLDetailsFilePath, "SQL", blnIsWindowsAuth, strSQLServerName, strSQLUserName, ADConnectionManager.EnumerationMode, ADConnectionManager.SQLDatabaseCreation, IIf(ADConnectionManager.DisplayModules = DisplayModules.ShowAll, "ShowAll", "LicensedOnly"))
                ' The login is stored in the profile store and the password is then read back from
                ' it into ADConnectionManager, so the shared state holds the stored value.
                Call ProfileManagment.AddProfile(strSQLUserName, strSQLPassword)
                ADConnectionManager.SQLServerName = strSQLServerName
                ADConnectionManager.SQLServerUserName = strSQLUserName
                ADConnectionManager.SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(strSQLUserName)
                ADConnectionManager.BackEndDatabase = BackendDatabases.SQLServer
                statusupdater.StartProcess(Nothing, "SQLDB", Nothing)
                sqlDatabasesCreated = True
            End If
        Catch ex As Exception
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CreatePreliminarySQLDatabases")
        End Try
    End Function

    ''' <summary>
    ''' Returns True when both fields are empty, leaving e-mail unconfigured, or when both are
    ''' filled and the From address passes IsValidMailAddress, in which case the pair is saved.
    ''' Example: server filled and From "someone" gives a warning and False; an empty From field
    ''' also moves focus to TextBox2. An exception logs and returns False.
    ''' </summary>
    Public Function ValidateEmailSettings() As Boolean
        ValidateEmailSettings = Nothing
        Dim domainname As String = String.Empty
        Dim strDirectory As String = String.Empty
        ValidateEmailSettings = False
        Try
            domainname = emailSettingsPage.TextBox1.Text
            strDirectory = emailSettingsPage.TextBox2.Text
            If String.IsNullOrEmpty(domainname) AndAlso String.IsNullOrEmpty(strDirectory) Then
                ValidateEmailSettings = True
                Exit Function
            End If
            If Not String.IsNullOrEmpty(domainname) Then
                If Not String.IsNullOrEmpty(strDirectory) Then
                    If IsValidMailAddress(strDirectory) = True Then
                        Call mGlob.StoreConfigSettings(domainname, strDirectory)
                        ValidateEmailSettings = True
                    Else
                        MsgBox("Enter a valid From address in someone@example.com format.", MsgBoxStyle.Exclamation, "SELLETOHyper-V")
                    End If
                Else
                    MsgBox("Enter 'From' address.", MsgBoxStyle.Exclamation, "SELLETOHyper-V")
                    emailSettingsPage.TextBox2.Focus()
                End If
            Else
                MsgBox("Enter SMTP server name.", MsgBoxStyle.Exclamation, "SELLETOHyper-V")
                emailSettingsPage.TextBox1.Focus()
            End If
        Catch ex As Exception
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateEmailSettings")
        End Try

    End Function

    Public Function IsValidMailAddress(ByVal EmailAddress As String) As Boolean
        IsValidMailAddress = Nothing
        Dim blnValid As Boolean = False
        Dim arrayEmailAddress() As String = {}
        Try

            If Not String.IsNullOrEmpty(EmailAddress) Then
                EmailAddress = EmailAddress.Trim
                If Not EmailAddress.Contains("@") Then Exit Try
                If EmailAddress.StartsWith(".") Then Exit Try
                If EmailAddress.EndsWith(".") Then Exit Try
                If EmailAddress.Contains("..") Then Exit Try
                If EmailAddress.StartsWith("@") Then Exit Try
                If EmailAddress.EndsWith("@") Then Exit Try

                arrayEmailAddress = EmailAddress.Split("@"c)
                ' GetUpperBound(0) above 1 means the split gave three or more parts, that is, more
                ' than one "@".
                If arrayEmailAddress.GetUpperBound(0) > 1 Then Exit Try
                If Not (arrayEmailAddress(1).Contains(".")) Then Exit Try
                If arrayEmailAddress(1).StartsWith("-") Then Exit Try
                If arrayEmailAddress(0).EndsWith(".") Then Exit Try

                blnValid = True

            End If
        Catch ex As Exception
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsValidMailAddress")
            blnValid = False
        Finally
            IsValidMailAddress = blnValid
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the chosen backend settings were accepted and written to
    ''' SQLServerDetails.xml. With qtFNCZ checked it needs a server name; eod (SQL authentication)
    ''' also needs a user name and password, and CheckSQLExistence must succeed before
    ''' ADConnectionManager is updated. Any other state saves "MDB" settings and returns True.
    ''' </summary>
    Public Function ValidateSQLSettings() As Boolean
        ValidateSQLSettings = Nothing
        Dim strSQLServerName As String = String.Empty
        Dim strSQLUserName As String = String.Empty
        Dim strSQLPassword As String = String.Empty
        Dim strSQLDetailsFilePath As String = String.Empty
        Dim blnIsWindowsAuth As Boolean = False
        Dim blnCreateNewDatabase As Boolean = False
        Dim setValue As Boolean
        Try
            Dim module_name As String = "Settings"
            strSQLDetailsFilePath = Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath(module_name, True), "SQLServerDetails.xml")

            If sqlCredentialsPage.qtFNCZ.IsChecked = True Then
                strSQLServerName = sqlCredentialsPage.enx.Text.Trim()
                strSQLUserName = sqlCredentialsPage.eoe.Text.Trim()
                strSQLPassword = sqlCredentialsPage.userPassword
                If sqlCredentialsPage.eob.IsChecked = True Then
                    blnCreateNewDatabase = True
                Else
                    blnCreateNewDatabase = False
                End If
                If Not String.IsNullOrEmpty(strSQLServerName) Then
                    ' SQL authentication path; the Windows path below calls CheckSQLExistence with
                    ' GetSystems instead of Check and starts no "SQLDB" process here.
                    If sqlCredentialsPage.eod.IsChecked = True Then
                        'Write the settings in XML and exit till Test Connection succeeds. Login Credentials are needed.
                        If Not String.IsNullOrEmpty(strSQLUserName) Then
                            If Not String.IsNullOrEmpty(strSQLPassword) Then
                                blnIsWindowsAuth = False
                                If Hyper_V_Suite_Common.mGlob.CheckSQLExistence(strSQLServerName, ADConnectionManager.GetSQLDBName(), SQLActionEvent.Check, strSQLUserName, strSQLPassword) Then
                                    Call Hyper_V_Suite_Common.mGlob.CheckandCreateDatabaseSettings(strSQLDetailsFilePath, "SQL", blnIsWindowsAuth, strSQLServerName, strSQLUserName, ADConnectionManager.EnumerationMode, blnCreateNewDatabase, IIf(ADConnectionManager.DisplayModules = DisplayModules.ShowAll, "ShowAll", "LicensedOnly"))
                                    Call ProfileManagment.AddProfile(strSQLUserName, strSQLPassword)
                                    ADConnectionManager.SQLServerName = strSQLServerName
                                    ADConnectionManager.SQLServerUserName = strSQLUserName
                                    ADConnectionManager.SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(strSQLUserName)
                                    ADConnectionManager.CurrentAuthMode = AuthenticationMode.SQLServerAuthentication
                                    ADConnectionManager.BackEndDatabase = BackendDatabases.SQLServer
                                    setValue = True
                                    ' Starting "SQLDB" raises ProcessStart, whose handler runs
                                    ' InitializeSQLDB to check the tables for the new settings.
                                    statusupdater.StartProcess(Nothing, "SQLDB", Nothing)
                                End If
                            Else
                                MessageBox.Show("For SQL authentication, password should not be empty.", "Invalid", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            End If
                        Else
                            MessageBox.Show("Enter user name.", "Invalid", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        End If
                    Else
                        blnIsWindowsAuth = True
                        ' The user name and password read from the page are passed unchanged, even
                        ' when empty.
                        If Hyper_V_Suite_Common.mGlob.CheckSQLExistence(strSQLServerName, ADConnectionManager.GetSQLDBName(), SQLActionEvent.GetSystems, strSQLUserName, strSQLPassword) Then
                            Call Hyper_V_Suite_Common.mGlob.CheckandCreateDatabaseSettings(strSQLDetailsFilePath, "SQL", blnIsWindowsAuth, strSQLServerName, strSQLUserName, ADConnectionManager.EnumerationMode, blnCreateNewDatabase, IIf(ADConnectionManager.DisplayModules = DisplayModules.ShowAll, "ShowAll", "LicensedOnly"))
                            ADConnectionManager.SQLServerName = strSQLServerName
                            ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication
                            ADConnectionManager.BackEndDatabase = BackendDatabases.SQLServer
                            setValue = True
                        End If
                    End If
                Else
                    MessageBox.Show("Enter SQL server name.", "Invalid", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
            Else
                ' The server, user and authentication values are still read and written to the
                ' file with the "MDB" backend, so the SQL fields keep whatever was entered.
                strSQLServerName = sqlCredentialsPage.enx.Text.Trim()
                strSQLUserName = sqlCredentialsPage.eoe.Text.Trim()
                strSQLPassword = sqlCredentialsPage.userPassword
                If sqlCredentialsPage.eob.IsChecked = True Then
                    blnCreateNewDatabase = True
                Else
                    blnCreateNewDatabase = False
                End If
                If sqlCredentialsPage.eoc.IsChecked = True Then
                    blnIsWindowsAuth = True
                Else
                    blnIsWindowsAuth = False
                End If
                Call Hyper_V_Suite_Common.mGlob.CheckandCreateDatabaseSettings(strSQLDetailsFilePath, "MDB", blnIsWindowsAuth, strSQLServerName, strSQLUserName, ADConnectionManager.EnumerationMode, blnCreateNewDatabase, IIf(ADConnectionManager.DisplayModules = DisplayModules.ShowAll, "ShowAll", "LicensedOnly"))
                ADConnectionManager.BackEndDatabase = BackendDatabases.MDB
                setValue = True
            End If
        Catch ex As Exception
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateSQLSettings")
        End Try
        ' setValue stays False on every rejected input, on a failed existence check and after a
        ' caught exception.
        Return setValue
    End Function

    ''' <summary>
    ''' Reads server name, Windows-authentication flag and user name from the XML file into the
    ''' ByRef arguments and returns an empty string. A missing file leaves the arguments unchanged;
    ''' when several rows have a non-empty SQLServerName, the last row's values remain.
    ''' </summary>
    Public Function FindSQLServerDetails(ByVal strFilePath As String, ByRef strSQLServerName As String, ByRef IsWindows As Boolean, ByRef strSQLUserName As String) As String
        FindSQLServerDetails = Nothing
        FindSQLServerDetails = String.Empty

        Dim dr() As DataRow
        Dim res As DataSet = New DataSet("SQLPROFILE")
        Try
            If File.Exists(strFilePath) = True Then
                res.ReadXml(strFilePath)
                If res.Tables.Count > 0 Then
                    ' Rows with an empty SQLServerName are filtered out; a file without a
                    ' "SQLProfile Details" table makes this call fail, and the exception is
                    ' logged.
                    dr = res.Tables("SQLProfile Details").Select("[SQLServerName]<>''")
                    For Each drItem As DataRow In dr
                        strSQLServerName = drItem("SQLServerName").ToString
                        ' The column text is converted to Boolean, so "True" or "False" is
                        ' accepted; other text throws and ends the loop through the catch block.
                        IsWindows = drItem("SQLISWINDOWS").ToString
                        strSQLUserName = drItem("SQLUserName").ToString
                    Next
                End If
            End If
        Catch ex As Exception
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindSQLServerDetails")
        End Try
    End Function

End Class
