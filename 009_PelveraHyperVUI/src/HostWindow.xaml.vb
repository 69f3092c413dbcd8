' A WPF dialog that collects a host name and either the current Windows login or typed
' credentials, checks them, and records the connection. The Loaded handler fills the host combo
' from configuredHostlist, which the caller must assign beforehand. btnOk_Click validates the
' input, asks mGlob.IsHostingComputerSystem whether the host exists, then passes control to
' AddHostIntoConnectionTable: it updates profiles, makes sure ConnectionDetails.xml exists, and
' saves the host into the shared ADConnectionManager table and the DB. The settings file is
' written afterwards and the window closes. The caller reads the public fields once the dialog has
' closed.
#Region "NameSpaces"
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.DirectoryServices
Imports System.IO

#End Region

Public Class HostWindow

#Region "variable declaration"

    ''' <summary>
    ''' The Cancel button sets this to True, and a successful connect sets it to False; the caller
    ''' reads it after the window closes.
    ''' </summary>
    Public blnDialogCancelled As Boolean
    Public strUserName As String 'Store Logged in UserName
    Public strHostName As String 'Store Logged in HostName
    ''' <summary>
    ''' Taken untrimmed from the password box in btnOk_Click, while the user and host names are
    ''' trimmed.
    ''' </summary>
    Public strPassword As String 'Store UserPassword
    ''' <summary>
    ''' Declared as String but assigned the Boolean True or False in ValidateCredentialsControls, so
    ''' it holds that value converted to text; it is passed as the last argument of every
    ''' IsHostingComputerSystem call.
    ''' </summary>
    Public IsLocalCredential As String
    ''' <summary>
    ''' The key is the host name shown in the combo and the value goes into the item's Tag. It must
    ''' be set before the window loads, because HostWindow_Loaded reads it straight away.
    ''' </summary>
    Public configuredHostlist As Dictionary(Of String, String)
    ''' <summary>
    ''' Used as the log module name by some handlers; others pass the literal "HostWindow".
    ''' </summary>
    Public Const MODULE_NAME As String = "Host Window"

#End Region

#Region "HostWindow"
    ''' <summary>
    ''' Loading Host Windows User Control
    ''' </summary>
    Private Sub HostWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' Checking the box fires chkConnectas_Clicked, which disables the credential fields
            ' and sets IsLocalCredential before anything else runs.
            chkConnectas.IsChecked = True
            txtUserName.Text = Environment.UserDomainName & "\" & Environment.UserName
            ' Any failure here, such as configuredHostlist being Nothing, is swallowed by the
            ' empty Catch and leaves the combo empty.
            ShowHostList(configuredHostlist)
        Catch ex As Exception
        End Try
    End Sub

#End Region
#Region "btnOk event For connecting to the host"
    ''' <summary>
    ''' Ok Button Clicked
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim sSettingsFolderPath As String
            strUserName = txtUserName.Text.Trim
            strPassword = txtPassword.Password
            ' Uses the combo's text rather than the selected item, so a typed host name that is
            ' not in the list is accepted.
            strHostName = cboHostName.Text.Trim.ToString

            ' The validators show their own messages, so a False result simply leaves the dialog
            ' open with no further message here.
            If ValidateConnectionDetails() Then


                ' The wait cursor is reset on every exit path: success, the "host does not exist"
                ' message, and the Catch block.
                Mouse.OverrideCursor = Cursors.Wait
                'If We Connect Using Current LoggedInUser
                If chkConnectas.IsChecked = True Then
                    ' In current-login mode the host check gets empty strings instead of the typed
                    ' credentials. AddHostIntoConnectionTable still receives whatever the disabled
                    ' user and password fields hold.
                    If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(strHostName, "", "", "", IsLocalCredential) Then
                        'Adding Connection To Table
                        AddHostIntoConnectionTable(strHostName, strUserName, strPassword, chkConnectas.IsChecked, chkStoreApplet.IsChecked)
                        'Write Host Into Connection File
                        sSettingsFolderPath = Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml")
                        ' Runs only after AddHostIntoConnectionTable has made sure
                        ' ConnectionDetails.xml exists and updated the connection table.
                        mGlob.WriteExistingConnection(sSettingsFolderPath)
                        blnDialogCancelled = False
                        Mouse.OverrideCursor = Nothing
                        Me.Close()
                    Else
                        Mouse.OverrideCursor = Nothing
                        MessageBox.Show("The specified host does not exist. Specify a valid host name.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Stop)
                    End If
                Else
                    ' Identical to the current-login branch except that the typed user name and
                    ' password go to the host check.
                    If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(strHostName, strUserName, strPassword, "", IsLocalCredential) Then
                        'Adding Connection To Table
                        AddHostIntoConnectionTable(strHostName, strUserName, strPassword, chkConnectas.IsChecked, chkStoreApplet.IsChecked)
                        'Write Host Into Connection File
                        sSettingsFolderPath = Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml")
                        mGlob.WriteExistingConnection(sSettingsFolderPath)
                        blnDialogCancelled = False
                        Mouse.OverrideCursor = Nothing
                        Me.Close()
                    Else
                        Mouse.OverrideCursor = Nothing
                        MessageBox.Show("The specified host does not exist. Specify a valid host name.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Stop)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Also catches the exception that AddHostIntoConnectionTable rethrows, such as the
            ' IOException when the settings file cannot be created; the window stays open so the
            ' user can retry.
            Mouse.OverrideCursor = Nothing
            'Write To Log
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "HostWindow", "btnOk_Click")
            MessageBox.Show(ex.Message, Hyper_V_Suite_Common.mVariables.GStr_MsgCap, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Stop)
        End Try

    End Sub
    ''' <summary>
    ''' Populating host in the combo box
    ''' </summary>
    ''' <param name="configuredHostlist">host List</param>
    Private Sub ShowHostList(ByVal configuredHostlist As Dictionary(Of String, String))
        Try
            Dim item As ComboBoxItem
            ' An empty dictionary adds nothing, while a Nothing dictionary throws and is swallowed
            ' by the empty Catch.
            If configuredHostlist.Count > 0 Then
                For Each pair As KeyValuePair(Of String, String) In configuredHostlist
                    item = New ComboBoxItem
                    ' cboHostName_SelectionChanged reads only Content, so the key is what drives
                    ' the credential lookup; the value is kept only in Tag.
                    item.Content = pair.Key
                    item.Tag = pair.Value
                    cboHostName.Items.Add(item)
                Next
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Add the connected host into connection table
    ''' </summary>
    ''' <param name="hostname">hostname</param>
    ''' <param name="username">username</param>
    ''' <param name="password">password</param>
    ''' <param name="isconnectaschecked">Ischecked</param>
    Private Sub AddHostIntoConnectionTable(ByVal hostname As String, ByVal username As String, ByVal password As String, ByVal isconnectaschecked As Boolean, ByVal bStoreApplet As Boolean)

        ' Passed to GetHostMachineInfo and then on to SaveInConnectionTable.
        Dim licChar As String = ""
        Dim strStatus As String

        Try
            ' The status is always "Connected", because this is only called after the host check
            ' has succeeded.
            strStatus = "Connected"

            ' With Store checked and a password present, a profile is added. With Store unchecked,
            ' only a profile that already exists is updated. For example, if "DOM\a" already has a
            ' profile, a new password replaces it even though Store is unchecked. An empty
            ' password skips both branches.
            If bStoreApplet And Not String.IsNullOrEmpty(password) Then
                'Add profile 
                ARKWECommon.ProfileManagment.AddProfile(username, password)
                'remove the host entry from the temptable
                Hyper_V_Suite_Common.ADConnectionManager.RemoveEntryFromTempTable(hostname)
            ElseIf Not String.IsNullOrEmpty(password) Then
                'Check and Update Profile Credentials
                If ARKWECommon.ProfileManagment.IsProfileExists(username) Then
                    'Add profile 
                    ARKWECommon.ProfileManagment.AddProfile(username, password)
                    'remove the host entry from the temptable
                    Hyper_V_Suite_Common.ADConnectionManager.RemoveEntryFromTempTable(hostname)
                End If
            End If

            ' Called on every path, even when no profile work was done.
            ARKWECommon.Utilities.GetHostMachineInfo(hostname, username, password, licChar)

            ' The start time is always 0. The settings file must exist or be creatable before
            ' anything is saved; otherwise the IOException below is thrown.
            If CheckandCreateConnectionSettings(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"), hostname, 0, isconnectaschecked, username, bStoreApplet, strStatus) Then
                ' The DB is written only when SaveInConnectionTable reports success, and the whole
                ' table is saved, not only this host.
                If Hyper_V_Suite_Common.ADConnectionManager.SaveInConnectionTable(Nothing, hostname, licChar, 0, isconnectaschecked, username, bStoreApplet, strStatus, password, True, True) Then
                    'Save Connection Rebindlist to DB
                    mGlob.SaveConnectionIntoDB(Hyper_V_Suite_Common.ADConnectionManager.ConnectionTable)
                End If
            Else
                Throw New IOException("The connection settings file could not be created.")
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "AddHostIntoConnectionTable")
            ' Rethrows after logging so that btnOk_Click shows the message and does not close the
            ' dialog.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Create connection Details file
    ''' </summary>
    ''' <param name="FilePath">Connectionfilepath</param>
    ''' <param name="hostname">hostname</param>
    ''' <param name="phStartTime">phStartTime</param>
    ''' <param name="blnconnectaschecked">blnconnectaschecked</param>
    ''' <param name="strUsername">strUsername</param>
    ''' <param name="bIsProfile">bIsProfile</param>
    ''' <param name="strStatus">strStatus</param>
    Private Function CheckandCreateConnectionSettings(ByVal FilePath As String, ByVal hostname As String, _
                                                     ByVal phStartTime As Integer, _
                                                     ByVal blnconnectaschecked As Boolean, _
                                                     ByVal strUsername As String, _
                                                     ByVal bIsProfile As Boolean, _
                                                     ByVal strStatus As String) As Boolean
        ' WriteXml of this empty DataSet produces a file holding only a CONNECTIONPROFILE root
        ' element.
        Dim olddataset As DataSet = New DataSet("CONNECTIONPROFILE")
        CheckandCreateConnectionSettings = False
        Try
            ' An existing file is left untouched and still counts as success.
            If Not File.Exists(FilePath) Then
                'Write Object To New rebind Settings File
                olddataset.WriteXml(FilePath)
                CheckandCreateConnectionSettings = True
            Else
                CheckandCreateConnectionSettings = True
            End If
        Catch ex As Exception
            ' A write failure, such as a missing or read-only Settings folder, is logged and makes
            ' the function return False.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckandCreateConnectionSettings")
        Finally
            olddataset = Nothing
        End Try
        Return CheckandCreateConnectionSettings
    End Function

#End Region
#Region "Validate Connection Details"
    ''' <summary>
    ''' Validate HostName and User inputs
    ''' </summary>
    ''' <returns>IsValid()</returns>
    Private Function ValidateConnectionDetails() As Boolean
        ' Returns False if an exception occurs before a result is set.
        ValidateConnectionDetails = False
        Try
            'Check For HostName
            If String.IsNullOrEmpty(cboHostName.Text.Trim.ToString) Then
                MessageBox.Show("Enter a Host Name", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                Return False
            Else
                ValidateConnectionDetails = True
                'Check For Context Details
                If ValidateContextDetails() Then
                    ValidateConnectionDetails = True
                Else
                    ValidateConnectionDetails = False
                End If
            End If
        Catch ex As Exception
            'Write To Log
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "HostWindow", "ValidateConnectionDetails")
        End Try
    End Function

    ''' <summary>
    ''' Public, but it reads the dialog's own controls, so it only makes sense while the window is
    ''' open.
    ''' </summary>
    Public Function ValidateContextDetails() As Boolean
        ValidateContextDetails = False
        Try
            ' In current-login mode every check is skipped and True is returned.
            If chkConnectas.IsChecked = False Then
                If String.IsNullOrEmpty(txtUserName.Text.Trim.ToString) Then
                    MessageBox.Show("Enter a valid user name in domain\username format.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Stop)
                    Return False
                Else
                    ' The account format rule lives in mGlob.IsValidAccountName; this method only
                    ' shows the message.
                    If (Hyper_V_Suite_Common.mGlob.IsValidAccountName(txtUserName.Text.Trim.ToString) = True) Then
                        ValidateContextDetails = True
                    Else
                        ValidateContextDetails = False
                        MessageBox.Show("Enter a valid user name in domain\username format.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Stop)
                        ' Returns the False set just above, so the password is not checked.
                        Exit Function
                    End If
                End If

                ' A password of only spaces is rejected here, although btnOk_Click stores the
                ' password untrimmed.
                If String.IsNullOrEmpty(txtPassword.Password.Trim.ToString) Then
                    MessageBox.Show("Password field cannot be empty.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Stop)
                    Return False
                Else
                    ValidateContextDetails = True
                End If
            Else
                ValidateContextDetails = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "HostWindow", "ValidateContextDetails")
        End Try
    End Function
#End Region

#Region "btnCancel Event"
    ''' <summary>
    ''' cancel button clicked
    ''' </summary>
    ''' <param name="sender">default</param>
    ''' <param name="e">default</param>
    ''' <remarks>close the window if cancel button is clicked</remarks>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Marks the dialog as cancelled so the caller skips the connection results.
        blnDialogCancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Choose And Connect To Configured Host
    ''' </summary>
    ''' <param name="sender">default</param>
    ''' <param name="e">default</param>
    Private Sub btnHost_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Despite its name, this holds the selection dialog's Cancelled flag; the fields are
        ' filled only when it is True.
        Dim disconfiguredhost As Boolean = False
        Dim duplicateList As New Dictionary(Of String, String)
        Dim keyValue As KeyValuePair(Of String, String)
        Dim strconfiguredhost As String = ""
        Dim licenseCharacters As String = ""
        Dim possibleLicenseChar As String() = Nothing

        Dim configuredhostlist As New Dictionary(Of String, String)

        Dim sConnectAs As String = ""
        Try
            Dim _windomainselection As WdomainSelection
            _windomainselection = New WdomainSelection

            Dim owner As Window = Window.GetWindow(Me)
            _windomainselection.Owner = owner

            ' Modal, so control returns here only after the selection window closes.
            _windomainselection.ShowDialog()

            disconfiguredhost = _windomainselection.Cancelled
            If disconfiguredhost Then
                duplicateList = _windomainselection.lstSelectedHost
                ' Each pass overwrites the previous one, so when several hosts are selected only
                ' the last one fills the fields.
                For Each keyValue In duplicateList
                    strconfiguredhost = keyValue.Key
                    licenseCharacters = keyValue.Value
                    possibleLicenseChar = licenseCharacters.Split("|"c)
                Next
                ' An empty selection (array still Nothing) or fewer than four parts throws here,
                ' before any field is changed, and the error is only logged.
                sConnectAs = possibleLicenseChar(3)

                ' CBool needs text such as "True" or "False". Setting the box fires
                ' chkConnectas_Clicked, which enables or disables the credential fields.
                chkConnectas.IsChecked = CBool(sConnectAs)

                cboHostName.Text = strconfiguredhost
                txtUserName.Text = possibleLicenseChar(1)
                txtPassword.Password = possibleLicenseChar(2)

                _windomainselection = Nothing
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "HostWindow", "btnHost_Click")
        End Try

    End Sub


#End Region

#Region "Connectas Checkbox Events"
    ''' <summary>
    ''' to validate the Controls of credentials
    ''' </summary>
    Private Sub ValidateCredentialsControls()
        ' Also called for programmatic changes of the checkbox from HostWindow_Loaded,
        ' btnHost_Click and cboHostName_SelectionChanged.
        Try
            If chkConnectas.IsChecked = True Then
                ' IsLocalCredential is a String, so this stores the Boolean as its text.
                IsLocalCredential = True
                lblUserName.IsEnabled = False
                lblPwd.IsEnabled = False
                txtUserName.IsEnabled = False
                txtPassword.IsEnabled = False
                ' Storing a profile only makes sense with typed credentials, so the Store box is
                ' disabled along with them.
                chkStoreApplet.IsEnabled = False
            Else
                IsLocalCredential = False
                lblUserName.IsEnabled = True
                lblPwd.IsEnabled = True
                txtUserName.IsEnabled = True
                txtPassword.IsEnabled = True
                chkStoreApplet.IsEnabled = True
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "HostWindow", "ValidateCredentialsControls")
        End Try
    End Sub

    ''' <summary>
    ''' Handling both Checked and Unchecked means every state change re-runs the control update.
    ''' </summary>
    Private Sub chkConnectas_Clicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkConnectas.Unchecked, chkConnectas.Checked
        ValidateCredentialsControls()
    End Sub
#End Region
#Region "combo box selection changed"
    ''' <summary>
    ''' -Binds the Credentials of Host 
    ''' acceccording to host name
    ''' </summary>
    ''' <param name="sender">default</param>
    ''' <param name="e">default</param>
    Private Sub cboHostName_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cboHostName.SelectionChanged
        Dim strUsername As String = ""
        Dim strpassword As String = ""
        Dim boolIsProfile As Boolean
        Dim _comboitem As ComboBoxItem
        Try
            ' With no value path set, SelectedValue is the ComboBoxItem created in ShowHostList.
            ' When the selection is cleared it is Nothing, and reading Content throws; that error
            ' is logged.
            _comboitem = CType(cboHostName.SelectedValue, ComboBoxItem)
            If Not String.IsNullOrEmpty(_comboitem.Content) Then
                ' Looks up the stored credentials by the host name in Content and returns the
                ' user, password and profile flag into the locals.
                Hyper_V_Suite_Common.ADConnectionManager.GetBindingCredentials(_comboitem.Content, strUsername, strpassword, boolIsProfile)
                txtUserName.Text = strUsername
                txtPassword.Password = strpassword
                ' The stored profile flag decides the connect-as mode, which in turn enables or
                ' disables the fields just filled.
                chkConnectas.IsChecked = boolIsProfile

            Else
                ' Clears both fields using the empty initial values of the locals.
                txtUserName.Text = strUsername
                txtPassword.Password = strpassword
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "cboHostName_SelectionChanged")
        End Try
    End Sub
#End Region


End Class
