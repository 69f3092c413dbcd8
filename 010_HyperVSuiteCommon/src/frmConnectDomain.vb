' Collects a domain or host name and optional alternate credentials, validates them, and then
' binds to the directory through ADConnectionManager inside a ProcessStatusUpdater run. Clicking
' OK validates the input and starts the "MakeConnection" process, whose ProcessStart handler calls
' ConnectToServerWithUpdater. After a successful binding, that method stores or refreshes the
' saved profile, makes sure the connection settings XML exists, records the connection, and closes
' the form with DialogResult.OK. Callers set DomainToProcess and ConnectInfo before showing the
' form, because Load reads the domain and Edit behaviour depends on ConnectInfo.OperationMode.
Imports Pelvera.Windows.Application.UI
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.ARKM2012Session
Imports System.IO
Public Class frmConnectDomain

    Public Const DESCRIPTION As String = "Specify a Domain Name to retrieve host computers present in the domain." &
        " Clear the 'Log on using current user' checkbox to specify alternate credentials for connecting to the domain."
    Public Const HEADER As String = " The Directory Server name will be used to retrieve servers present in domain. " &
        "Select or enter domain name, user account to connect to the directory server."

    ''' <summary>
    ''' Module tag that every handler in this form passes to WriteToLog, together with the method
    ''' name, when it catches an exception.
    ''' </summary>
    Public Const MODULE_NAME As String = "ARKWEHyperV-Main-frmEnumeration"
    Private WithEvents Updater As New ProcessStatusUpdater(False)
    Private mOperationMode As Integer
    Private mConnectInfo As ConnectionSelInfo
    Private _dmainToProcess As String = String.Empty
    Private WithEvents objProcessingDlg As ProcessingDlg
    Private _mClientWndHandle As Integer


    ''' <summary>
    ''' Create is 0 and Edit is 1; these values are compared against ConnectInfo.OperationMode,
    ''' which is why the literal 1 in chkStoreApplet_CheckedChanged means Edit.
    ''' </summary>
    Enum Mode
        Create
        Edit
    End Enum

    Private Sub chkConnectas_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkConnectas.CheckedChanged
        Dim mEnable As Boolean
        Try
            ' The result is inverted: ticking "log on using current user" disables the user name,
            ' password and store-credential controls, and clearing it enables them.
            mEnable = IIf(chkConnectas.Checked = True, False, True)
            cboUserName.Enabled = mEnable
            txtPassword.Enabled = mEnable
            chkStoreApplet.Enabled = mEnable
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkConnectas_CheckedChanged")
        End Try
    End Sub

    Private Sub chkStoreApplet_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkStoreApplet.CheckedChanged
        Try
            If ConnectInfo IsNot Nothing Then
                ' In Edit mode (1) the warning is suppressed; it also stays silent when
                ' ConnectInfo is Nothing.
                If ConnectInfo.OperationMode <> 1 Then
                    If chkStoreApplet.Checked = False Then
                        MessageBox.Show("Connection will be valid only for the current session.")
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkStoreApplet_CheckedChanged")
        End Try
    End Sub

    Private Sub frmConnectDomain_Load(sender As Object, e As EventArgs) Handles Me.Load

        lblDescription.Text = frmConnectDomain.DESCRIPTION
        Me.txtDomainName.Text = DomainToProcess
        Call LoadExistingProfiles(cboUserName)
        ' The handler is called directly so the credential controls' enabled state matches the
        ' checkbox's initial value before the user changes anything.
        chkConnectas_CheckedChanged(sender, New EventArgs())
        ' Setting this to True raises CheckedChanged, but the session-only warning appears only on
        ' unchecking, so nothing is shown at load.
        chkStoreApplet.Checked = True

    End Sub

    Private Sub cmkOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Try
            ' The updater process starts only when both the domain and the credential checks pass;
            ' otherwise a tooltip points at the field that failed.
            If ValidateConnectionDetails() Then
                Updater.StartProcess(Nothing, "MakeConnection", Nothing)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmkOK_Click")
        End Try
    End Sub

    Private Function ValidateConnectionDetails() As Boolean
        Dim bRet As Boolean = False
        Try
            ' A name of only spaces counts as empty.
            If String.IsNullOrEmpty(Me.txtDomainName.Text.Trim.ToString) Then
                ShowTip(Me.StatusTip, "Enter a domain/host name.", Me.txtDomainName, mVariables.GStr_MsgCap, ToolTipIcon.Info)
                Return False
            Else
                bRet = True
            End If
            ' Once the domain is present, the overall result is simply the result of the
            ' credential check.
            If ValidateContextDetails() Then
                bRet = True
            Else
                bRet = False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateConnectionDetails")
        End Try
        Return bRet
    End Function

    Public Function ValidateContextDetails() As Boolean
        Dim bRet As Boolean = False
        Try
            ' With current-user logon the credentials are not inspected at all and the check
            ' passes.
            If chkConnectas.Checked = False Then
                If String.IsNullOrEmpty(Me.cboUserName.Text.Trim.ToString) Then
                    ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", Me.cboUserName, mVariables.GStr_MsgCap, ToolTipIcon.Info)
                    Return False
                Else
                    If IsValidAccountName(Me.cboUserName.Text.Trim.ToString) = True Then
                        bRet = True
                        ' A password of only spaces is rejected.
                        If String.IsNullOrEmpty(Me.txtPassword.Text.Trim.ToString) Then
                            ShowTip(Me.StatusTip, "Password field cannot be empty.", Me.txtPassword, mVariables.GStr_MsgCap, ToolTipIcon.Info)
                            Return False
                        Else
                            bRet = True
                        End If
                    Else
                        bRet = False
                        ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", Me.cboUserName, mVariables.GStr_MsgCap, ToolTipIcon.Info)
                        Return bRet
                    End If
                End If
            Else
                bRet = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateContextDetails")
        End Try
        Return bRet
    End Function

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cboUserName_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboUserName.SelectedIndexChanged
        Try
            If Me.cboUserName.Items.Count > 0 Then
                Me.txtPassword.Clear()
                If Not String.IsNullOrEmpty(Me.cboUserName.Text.ToString) Then
                    ' A saved profile takes priority; its password is loaded for the selected user
                    ' name.
                    If ProfileManagment.IsProfileExists(Me.cboUserName.Text.ToString) Then
                        Me.txtPassword.Text = ProfileManagment.GetPasswordForProfile(Me.cboUserName.Text.ToString)
                    Else
                        If ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                            Dim dRow As DataRow = Nothing
                            If Not ConnectInfo Is Nothing AndAlso ConnectInfo.OperationMode = Mode.Edit Then
                                ' TempProfileTable.Rows.Find searches the table's primary key, and
                                ' here it is given a domain name. In Edit mode the domain stored
                                ' in ConnectInfo is used, otherwise the text typed in the domain
                                ' box; column index 2 of the matching row is read as the password.
                                dRow = ADConnectionManager.TempProfileTable.Rows.Find(ConnectInfo.DomainName)
                            Else
                                dRow = ADConnectionManager.TempProfileTable.Rows.Find(Me.txtDomainName.Text.Trim)
                            End If
                            If Not dRow Is Nothing Then
                                Me.txtPassword.Text = dRow.Item(2).ToString
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboUserName_SelectedIndexChanged")
        End Try
    End Sub


    Private Sub Updater_ProcessStart(o As Object, e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles Updater.ProcessStart
        Updater.MarqueeStyle = True
        Updater.ShowProgressBar = True
        ' Only "MakeConnection" is dispatched; any other process name just switches the updater to
        ' a marquee progress bar.
        Select Case e.ProcessName
            Case "MakeConnection"
                ConnectToServerWithUpdater()
        End Select
    End Sub

    Public Sub ConnectToServerWithUpdater()
        Dim lastUserName As String = String.Empty
        Dim serverPort As Integer = 0
        Dim useCurrentCredentials As Boolean = False
        Dim ConnectAsUserName As String = String.Empty
        Dim storeCredential As Boolean = False
        Dim ConnectionStatus As String = String.Empty
        Dim isVerifiedUser As Boolean = False
        Dim passWord As String = String.Empty
        Dim servicePassword As String = String.Empty
        Dim lastPath As String = String.Empty
        Dim enableUAC As Boolean = False
        Try
            Updater.OnProcessStatusUpdate("Initializing connection...")
            Updater.OnProcessStatusUpdate("Validating...")
            ' Despite its name, lastUserName holds the trimmed domain/host name and is the target
            ' passed to MakeBinding and the connection table.
            lastUserName = Me.txtDomainName.Text.Trim
            If chkConnectas.Checked Then
                useCurrentCredentials = True
                If ISEmpty(CurSession.User.Name) Then
                    ConnectAsUserName = Environment.UserDomainName & "\" & Environment.UserName
                Else
                    ConnectAsUserName = CurSession.User.Name
                End If
            Else
                useCurrentCredentials = False
                ConnectAsUserName = Me.cboUserName.Text.Trim.ToString
            End If
            If chkStoreApplet.Checked Then
                storeCredential = True
            Else
                storeCredential = False
            End If
            ConnectionStatus = "Not Connected"
            If useCurrentCredentials Then
                ' For the current security context DefaultNetworkCredentials does not expose the
                ' password, so the profile steps below, which require a non-empty password, do not
                ' store anything on this path.
                passWord = System.Net.CredentialCache.DefaultNetworkCredentials.Password
            Else
                passWord = Me.txtPassword.Text
            End If
            Updater.OnProcessStatusUpdate("Contacting domain:" + Space(1) + lastUserName)
            ' If binding returns False, nothing is saved and the dialog stays open with no message
            ' from this method.
            If ADConnectionManager.MakeBinding(lastUserName, ConnectAsUserName, passWord, useCurrentCredentials, Updater.UpdaterUI, lastPath, enableUAC) Then
                ConnectionStatus = "Connected"
                ' When storing is requested, the profile is added and any temporary entry for this
                ' domain is removed, so later lookups in cboUserName_SelectedIndexChanged find the
                ' stored profile first.
                If storeCredential = True And Not String.IsNullOrEmpty(passWord) Then
                    ProfileManagment.AddProfile(ConnectAsUserName, passWord)
                    Call ADConnectionManager.RemoveEntryFromTempTable(lastUserName)
                ElseIf Not String.IsNullOrEmpty(passWord) Then
                    If ProfileManagment.IsProfileExists(ConnectAsUserName) Then
                        ProfileManagment.AddProfile(ConnectAsUserName, passWord)
                        Call ADConnectionManager.RemoveEntryFromTempTable(lastUserName)
                    End If
                End If
                Updater.OnProcessStatusUpdate("Saving connection details....")
                ' serverPort is always 0 here. If the settings file cannot be created, the
                ' connection is not recorded and the dialog remains open.
                If Me.CheckandCreateConnectionSettings(Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"), lastUserName, serverPort, useCurrentCredentials, ConnectAsUserName, storeCredential, ConnectionStatus) Then
                    Dim blnRoleManager As Boolean = False
                    ' Edit mode is passed on as the role-manager flag, so SaveInConnectionTable
                    ' can tell an edit from a new connection.
                    If Not ConnectInfo Is Nothing AndAlso ConnectInfo.OperationMode = Mode.Edit Then
                        blnRoleManager = True
                    End If
                    If ADConnectionManager.SaveInConnectionTable(Updater.UpdaterUI, lastUserName, lastPath, serverPort, useCurrentCredentials, ConnectAsUserName, storeCredential, ConnectionStatus, passWord, blnRoleManager, enableUAC) Then
                        ' The form closes with OK only after the connection is recorded, so
                        ' callers can treat DialogResult.OK as a saved connection.
                        DialogResult = DialogResult.OK
                        Me.Close()
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToServerWithUpdater")
            ' Any failure during binding or saving is both logged and shown to the user, unlike
            ' the validation handlers, which only log.
            MessageBox.Show("Unable to connect: " & ex.Message, mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function CheckandCreateConnectionSettings(ByVal strPath As String, ByVal strServer As String, ByVal serverport As Integer, ByVal isVerifiedUser As Boolean, ByVal connectAsUser As String, ByVal storeCredential As Boolean, ByVal conStatus As String) As Boolean
        Dim ds As New DataSet("CONNECTIONPROFILE")
        Dim bRet As Boolean = False
        Try
            ' An existing file is left untouched; a missing one is created from an empty DataSet
            ' named CONNECTIONPROFILE. The result is False only when writing the file throws.
            If Not File.Exists(strPath) Then
                ds.WriteXml(strPath)
                bRet = True
            Else
                bRet = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckandCreateConnectionSettings")
        Finally
            ds = Nothing
        End Try
        Return bRet
    End Function

    Public Property mClientWndHandle As Integer
        Get
            Return _mClientWndHandle
        End Get
        Set(value As Integer)
            _mClientWndHandle = value
        End Set
    End Property

    ''' <summary>
    ''' Read once in Load to fill the domain box, so setting it after the form is shown has no
    ''' effect on the text.
    ''' </summary>
    Public Property DomainToProcess As String
        Get
            Return _dmainToProcess
        End Get
        Set(value As String)
            _dmainToProcess = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing is treated as Create mode by every check in this form that reads it.
    ''' </summary>
    Public Property ConnectInfo As ConnectionSelInfo
        Get
            Return mConnectInfo
        End Get
        Set(value As ConnectionSelInfo)
            mConnectInfo = value
        End Set
    End Property

    Public Property OperationMode As Integer
        Get
            Return mOperationMode
        End Get
        Set(value As Integer)
            mOperationMode = value
        End Set
    End Property

End Class
