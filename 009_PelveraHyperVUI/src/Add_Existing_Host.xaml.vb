' Handles the add-domain and validate-domain popups of the Reportswindow control. The click
' handlers copy the domain, user name, password and checkbox states into class-level fields and
' then hand the slow work to background tasks. The worker methods read those fields rather than
' the controls, so each handler must fill them on the UI thread before its task starts. Connecting
' goes through ValidateContextDetails and then, depending on ADConnectionManager.EnumerationMode,
' through GetHostFromDomains or GetServerFromDomain. GetServerFromDomain chains
' CanConnectToDomain, ConnectToServerWithUpdater and a computer enumeration.
' ConnectToServerWithUpdater binds to the domain, stores or refreshes the credential profile and
' records the connection.
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Hyper_V_Suite_Common

Partial Public Class Reportswindow
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Reads the credentials into the shared DomainUserName and Password fields, validates them and
    ''' connects to SelectedDomain. On success it closes the ADDdomain popup and starts host
    ''' enumeration on a worker thread. Any failure text is shown in autovalidationshow; exceptions
    ''' are only logged.
    ''' </summary>
    Private Sub btnConnectDomain_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' OriginalSource is typed as Object, so Name is resolved at run time; a source without
            ' a Name member throws, and the Catch below logs it.
            If String.Equals(e.OriginalSource.Name.ToString(), "btnConnectDomain", StringComparison.InvariantCultureIgnoreCase) Then
                ' Hidden first so that an error from an earlier attempt does not stay on screen
                ' when this attempt succeeds.
                autovalidationshow.Visibility = System.Windows.Visibility.Collapsed
                DomainUserName = txtDomainUsername.Text.Trim
                Password = txtDomainPassword.Password
                Dim ddomain As String = cboDomain.Text
                Dim errorMessage As String = ""
                Dim progressTask As System.Threading.Tasks.Task
                ' ValidateContextDetails skips every check when validationbit is set. This handler
                ' does not set it, so it uses the value btnValidateHost_Click last stored.
                If Me.ValidateContextDetails(errorMessage) Then
                    ' errorMessage is passed ByRef to both calls, so whichever step fails first
                    ' leaves its text for the label shown below.
                    If mGloblive.ConnectToDomainWithUpdater(SelectedDomain, DomainUserName, Password, errorMessage) Then
                        ' A local copy is captured by the lambda, so the worker gets the domain as
                        ' it was at click time.
                        Dim selected As String = SelectedDomain
                        Me.AddDomAdd.IsEnabled = True
                        Me.ADDdomain.IsOpen = False
                        Me.ADDdomain.StaysOpen = False

                        ' Neither task is awaited. The handler returns at once, and an exception
                        ' thrown inside a task is held by the Task rather than reaching the Catch
                        ' below.
                        If ADConnectionManager.EnumerationMode = GetServerMode.FromAD Then
                            ' The checkbox is read here on the UI thread because WPF controls
                            ' cannot be touched from the thread the task runs on.
                            Dim loginUser As Boolean? = Me.ChkDomLoginUser.IsChecked
                            progressTask = Task.Factory.StartNew(
                                Sub()
                                    Me.GetHostFromDomains(selected, DomainUserName, Password, loginUser)
                                End Sub)
                        ElseIf ADConnectionManager.EnumerationMode = GetServerMode.BrowserMode Then
                            progressTask = Task.Factory.StartNew(
                                Sub()
                                    Me.GetServerFromDomain()
                                End Sub)
                        End If
                    Else
                        ' Shows the text that ConnectToDomainWithUpdater left in errorMessage.
                        Me.autovalidationshow.Visibility = System.Windows.Visibility.Visible
                        Me.autovalidationshow.Content = errorMessage
                    End If
                Else
                    Me.autovalidationshow.Visibility = System.Windows.Visibility.Visible
                    Me.autovalidationshow.Content = errorMessage
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Reportswindow", "btnConnectDomain_Click")
        End Try
    End Sub


    ''' <summary>
    ''' Fills a local servers dictionary with the domain's computers, choosing the GetDomainsAD call
    ''' by EnumerationMode. The enumeration runs on a further task, so this method returns before
    ''' the dictionary is filled, and its Catch only covers starting the task.
    ''' </summary>
    Private Sub GetHostFromDomains(ByVal domainName As String, ByVal usr As String, ByVal pwd As String, ByVal IsCurrentUser As Boolean)
        Try
            Dim servers As New Dictionary(Of String, Boolean)
            Dim strerror As New List(Of String)
            Dim progressTask As System.Threading.Tasks.Task
            ' If EnumerationMode matches neither branch, no task starts and the method does
            ' nothing.
            If ADConnectionManager.EnumerationMode = GetServerMode.FromAD Then

                progressTask = Task.Factory.StartNew(Sub()
                                                         GetDomainsAD(servers, "computers", False)
                                                     End Sub)
                ' A ContinueWith with no options runs after GetDomainsAD ends, whether or not it
                ' threw. Dispatcher.Invoke then blocks the continuation until its delegate has run
                ' on the UI thread.
                progressTask.ContinueWith(
                    Sub()
                        Dispatcher.Invoke(
                          Sub()
                          End Sub)
                    End Sub)

            ElseIf ADConnectionManager.EnumerationMode = GetServerMode.BrowserMode Then

                progressTask = Task.Factory.StartNew(Sub()
                                                         mGlob.GetDomainsAD(servers, "computers", False)
                                                     End Sub)
                progressTask.ContinueWith(
                    Sub()
                        Dispatcher.Invoke(
                         Sub()

                         End Sub)
                    End Sub)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Reportswindow", "GetHostFromDomains")
        End Try

    End Sub

    ''' <summary>
    ''' Returns True without checks when validationbit (current-user mode) is set. Otherwise it
    ''' requires a non-blank user name accepted by mGlob.IsValidAccountName and a password that is
    ''' not blank after trimming, and writes the first failure's message to strErrorMessage.
    ''' Example: user CORP\admin with password "   " fails at the password check.
    ''' </summary>
    Public Function ValidateContextDetails(ByRef strErrorMessage As String) As Boolean
        ValidateContextDetails = False
        Try
            If Not validationbit Then
                ' Trim throws if DomainUserName is Nothing; the Catch logs it and the function
                ' keeps the False set above.
                If String.IsNullOrEmpty(DomainUserName.Trim.ToString) Then
                    strErrorMessage = "Enter a valid user name in domain\username format."
                    ValidateContextDetails = False
                    Exit Function
                End If

                ' Only the format of the name is checked here; whether the account works is
                ' decided later by the domain bind.
                If Hyper_V_Suite_Common.mGlob.IsValidAccountName(DomainUserName.Trim.ToString()) Then
                    ValidateContextDetails = True
                    If Not validationbit Then
                        ' The trimmed value is tested, but the untrimmed Password is what later
                        ' gets sent.
                        If String.IsNullOrEmpty(Password.Trim.ToString) Then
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
            Else
                ValidateContextDetails = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Reportswindow", "ValidateContextDetails")
        End Try
    End Function

#Region "click event"

    ''' <summary>
    ''' Acts only when the click came from the element named btnDomainCancel. It re-enables the add
    ''' button, closes the popup and rebinds the domain combo.
    ''' </summary>
    Private Sub btnDomainCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If String.Equals(e.OriginalSource.Name.ToString(), "btnDomainCancel", StringComparison.InvariantCultureIgnoreCase) Then
            Me.AddDomAdd.IsEnabled = True
            Me.ADDdomain.StaysOpen = False
            Me.ADDdomain.IsOpen = False
            Me.bindcombo()
        End If
    End Sub

    Private Sub Add_Hostbtnok(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.SuccessMessageBox.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Copies the validate-popup inputs into the shared fields on the UI thread, shows the progress
    ''' alert and disables Previousbutton. It then runs ConnectToDomain on a worker, which reads
    ''' those fields.
    ''' </summary>
    Private Sub btnValidateHost_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Me.GrdAutoValidEnter.Visibility = System.Windows.Visibility.Collapsed

            enterdomain = GetDomTxt.Text.Trim
            DomainUserName = cbodomainUserName.Text.ToString.Trim
            Password = txtDomPassword.Password
            ' validationbit selects current-user mode in ValidateContextDetails and
            ' ConnectToServerWithUpdater. SaveinToFile decides whether a new credential profile is
            ' stored.
            validationbit = ChkCurrentUser.IsChecked
            SaveinToFile = ChkSaveCredentials.IsChecked
            Me.Validatedomalert.Visibility = System.Windows.Visibility.Visible
            Me.ValidatedomalertText.Text = "Validating Domain " + "'" + enterdomain + "'"
            Me.Previousbutton.IsEnabled = False

            Dim progressTask = Task.Factory.StartNew(
                     Sub()

                         ConnectToDomain()

                     End Sub)


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Closes the validation popup, clears bIsValidating and re-enables the add button.
    ''' </summary>
    Private Sub btnDomainclose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.AddDomAdd.IsEnabled = True
        Me.ValidateDomainPopup.IsOpen = False
        Me.ValidateDomainPopup.StaysOpen = False
        Me.bIsValidating = False
    End Sub

    ''' <summary>
    ''' Refills the password box for the chosen user. A stored profile wins; otherwise the
    ''' TempProfileTable row keyed by the trimmed user name supplies column 2. The box is cleared
    ''' first, so a user with neither source ends up with an empty password.
    ''' </summary>
    Private Sub cbodomainUserName_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Try
            If cbodomainUserName.Items.Count > 0 Then
                txtDomPassword.Clear()
                ' A Nothing SelectedItem makes ToString throw, and the Catch logs it.
                If Not String.IsNullOrEmpty(cbodomainUserName.SelectedItem.ToString()) Then
                    Dim Username As String = cbodomainUserName.SelectedItem.ToString()
                    If ProfileManagment.IsProfileExists(Username) Then
                        txtDomPassword.Password = ProfileManagment.GetPasswordForProfile(cbodomainUserName.SelectedItem.ToString())
                    Else
                        If ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                            Dim objRowProfile As DataRow = Nothing
                            ' Rows.Find searches by the table's primary key and throws if the
                            ' table has none; the Catch logs that case.
                            objRowProfile = ADConnectionManager.TempProfileTable.Rows.Find(cbodomainUserName.SelectedItem.Trim)
                            If objRowProfile IsNot Nothing Then
                                txtDomPassword.Password = objRowProfile(2).ToString()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Reportswindow", "cbodomainUserName_SelectionChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker thread and checks the domain and credentials, then binds to the domain. On
    ''' success it switches EnumerationMode to BrowserMode and enumerates the domain's computers
    ''' into a local dictionary. Each outcome ends with a Dispatcher.Invoke that waits for its
    ''' delegate to run on the UI thread.
    ''' </summary>
    Private Sub GetServerFromDomain()
        Dim errorMessage As String = String.Empty
        Dim servers As New Dictionary(Of String, Boolean)
        Dim strerror As New List(Of String)

        Try
            If CanConnectToDomain(errorMessage) Then
                If ConnectToServerWithUpdater(errorMessage) Then
                    ' Set only after a successful bind, so later runs of btnConnectDomain_Click
                    ' and GetHostFromDomains take the BrowserMode branch.
                    ADConnectionManager.EnumerationMode = GetServerMode.BrowserMode
                    mGlob.GetDomainsAD(servers, "computers", False)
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
            WriteToLog(Err.Number, ex.Message, "Reportswindow", "GetServerFromDomain")
        End Try
    End Sub

    ''' <summary>
    ''' Picks the identity and password from validationbit and binds to enterdomain through
    ''' MakeDomainBindingForPopupWindow. It then updates the credential profile and records the
    ''' connection. Returns True whenever the bind succeeded, even if
    ''' CheckandCreateConnectionSettings returns False.
    ''' </summary>
    Public Function ConnectToServerWithUpdater(ByRef strErrorMessage As String) As Boolean
        Dim strDomainName As String = String.Empty
        Dim secPort As Integer = 0
        Dim snmpVersion As Boolean = False
        Dim level As String = String.Empty
        Dim retVal As Boolean = False
        Dim ConnectionUser As String = String.Empty
        Dim ConnectionPassword As String = String.Empty
        Dim uncredssp As Boolean = False
        Dim dbtime As String = String.Empty
        Dim ConnectionState As Boolean = False
        Dim DbStatus As String = String.Empty
        Dim sid As String = String.Empty
        Dim AddDomain As Boolean = False
        Try
            strDomainName = enterdomain
            If validationbit Then
                uncredssp = True
                ' If the saved current-user name is empty, falls back to the process's own
                ' identity; for example, domain CORP and user jdoe give CORP\jdoe.
                If Hyper_V_Suite_Common.mGlob.ISEmpty(My.Settings.CC_CurrentUser.Name) Then
                    ConnectionUser = System.Environment.UserDomainName + "\" + System.Environment.UserName
                Else
                    ConnectionUser = My.Settings.CC_CurrentUser.Name
                End If
            Else
                uncredssp = False
                ConnectionUser = DomainUserName
            End If
            ' ConnectionState records whether credentials are to be saved, and it is written to
            ' both the settings file and the connection table.
            If SaveinToFile Then
                ConnectionState = True
            Else
                ConnectionState = False
            End If
            DbStatus = "Not Connected"
            If uncredssp Then
                ' For the current security context this password is typically empty, and the
                ' profile branches below then do nothing because they need a non-empty password.
                ConnectionPassword = System.Net.CredentialCache.DefaultNetworkCredentials.Password
            Else
                ConnectionPassword = Password
            End If
            If ADConnectionManager.MakeDomainBindingForPopupWindow(strDomainName, ConnectionUser, ConnectionPassword, strErrorMessage, uncredssp, sid, False) Then
                AddDomain = True
                DbStatus = "Connected"
                ' With saving on, a profile is added for the user; with saving off, only an
                ' existing profile is refreshed with the new password. In both cases the temporary
                ' entry for the domain is removed.
                If ConnectionState And Not String.IsNullOrEmpty(ConnectionPassword) Then
                    ProfileManagment.AddProfile(ConnectionUser, ConnectionPassword)
                    ADConnectionManager.RemoveEntryFromTempTable(strDomainName)
                ElseIf Not String.IsNullOrEmpty(ConnectionPassword) Then
                    If ProfileManagment.IsProfileExists(ConnectionUser) Then
                        ProfileManagment.AddProfile(ConnectionUser, ConnectionPassword)
                        ADConnectionManager.RemoveEntryFromTempTable(strDomainName)
                    End If
                End If
                ' The connection is written first to ConnectionDetails.xml in the Settings folder
                ' under mGlob.CurrentPath. The connection table is updated only when that call
                ' returns True. secPort stays 0 throughout.
                If CheckandCreateConnectionSettings(System.IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"), strDomainName, secPort, uncredssp, ConnectionUser, ConnectionState, DbStatus) Then
                    ADConnectionManager.SaveInConnectionTable(Nothing, strDomainName, sid, secPort, uncredssp, ConnectionUser, ConnectionState, DbStatus, ConnectionPassword, False, AddDomain)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Reportswindow", "ConnectToServerWithUpdater")
        End Try

        Return AddDomain
    End Function

    ''' <summary>
    ''' Fails with "Enter a domain name." when enterdomain is Nothing or empty. Otherwise it returns
    ''' the result of ValidateContextDetails, whose message then fills strErrorMessage.
    ''' </summary>
    Private Function CanConnectToDomain(ByRef strErrorMessage As String) As Boolean
        Dim ReturnVal As Boolean = False

        Try
            ' A domain typed as spaces is already empty here, because btnValidateHost_Click trims
            ' it before storing.
            If String.IsNullOrEmpty(enterdomain) Then
                strErrorMessage = "Enter a domain name."
                ReturnVal = False
                Return ReturnVal
            Else
                ReturnVal = True
            End If
            If ValidateContextDetails(strErrorMessage) Then
                ReturnVal = True
                Return ReturnVal
            Else
                ReturnVal = False

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Reportswindow", "ValidateConnectionDetails")
        End Try
        Return ReturnVal
    End Function

#End Region

#Region "Add Host Mouse Events"

    ''' <summary>
    ''' The hover pair opens the ADDDomainInfo popup while the pointer is over its target and closes
    ''' it on leave.
    ''' </summary>
    Private Sub OnMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Me.ADDDomainInfo.IsOpen = True
    End Sub

    Private Sub OnMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Me.ADDDomainInfo.IsOpen = False
    End Sub
    ''' <summary>
    ''' The same hover behaviour for the ADDHost popup.
    ''' </summary>
    Private Sub OnMouseEnter1(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Me.ADDHost.IsOpen = True
    End Sub

    Private Sub OnMouseLeave1(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        Me.ADDHost.IsOpen = False
    End Sub

#End Region

    ''' <summary>
    ''' The sender must be a StackPanel whose third child is a Button. Any other layout throws, and
    ''' this handler has no Catch.
    ''' </summary>
    Private Sub Folder_MouseEnter(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim btn As Button = CType(CType(sender, StackPanel).Children(2), Button)
        btn.Visibility = System.Windows.Visibility.Visible
    End Sub

    Private Sub Folder_MouseLeave(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim btn As Button = CType(CType(sender, StackPanel).Children(2), Button)
        btn.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' All the work is done by RefreshDomain.
    ''' </summary>
    Private Sub RefreshDomain_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.RefreshDomain()
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked, so the user, password and save-credentials controls are
    ''' enabled exactly when current-user mode is off. An indeterminate IsChecked (Nothing) matches
    ''' neither test, so state stays False and the controls are disabled.
    ''' </summary>
    Private Sub CheckBox1_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ChkCurrentUser.Unchecked, ChkCurrentUser.Checked
        Try
            Dim state As Boolean
            If (Me.ChkCurrentUser.IsChecked) Then
                state = False
            Else
                If (Me.ChkCurrentUser.IsChecked = False) Then
                    state = True
                End If
            End If


            Me.cbodomainUserName.IsEnabled = state
            Me.txtDomPassword.IsEnabled = state
            Me.ChkSaveCredentials.IsEnabled = state
        Catch ex As Exception

        End Try
    End Sub



End Class
