' Collects a host or domain name plus either the current Windows identity or an explicit user name
' and password, then binds to that host and records the connection. Load fills the user list from
' stored profiles, syncs the credential controls to the "connect as" check box and, in edit mode,
' prefills the fields from ConnectInfo. OK validates the input and asks the status updater to
' start the "MakeConnection" process, whose start event runs ConnectToServerWithUpdater. That
' method binds through ADConnectionManager, may store the password as a profile, ensures the
' settings file exists, saves the connection row and closes the dialog with OK. Passwords are
' looked up first in stored profiles, then in a temporary table keyed by domain.
Imports System.IO
Imports Pelvera.Windows.Management
Imports Pelvera.Windows.Application.UI
Public Class frmEnumeration
    ''' <summary>
    ''' Compared against ConnectInfo.OperationMode; Edit prefills the fields from ConnectInfo and
    ''' can lock the domain name.
    ''' </summary>
    Public Enum Mode
        Create = 0
        Edit = 1
    End Enum
    Public Const DESCRIPTION As String = "Specify a Host name will be used to retrieve VMs present in a Host. Enter host name and the user account to connect to the host."
    Public Const HEADER As String = " The Directory Server name will be used to retrieve servers present in domain. Select or enter domain name, user account to connect to the directory server."
    ''' <summary>
    ''' Passed as the module argument of every WriteToLog call so log entries identify this form.
    ''' </summary>
    Public Const MODULE_NAME As String = "SELLETOHyperV-Main-frmEnumeration"
    ''' <summary>
    ''' Declared WithEvents so Updater_ProcessStart can receive its ProcessStart event; the
    ''' connection work runs from that handler.
    ''' </summary>
    Private WithEvents Updater As New ProcessStatusUpdater(False)
    ''' <summary>
    ''' Backs OperationMode, but the load and edit logic read ConnectInfo.OperationMode rather than
    ''' this value.
    ''' </summary>
    Private mOperationMode As Integer
    ''' <summary>
    ''' Grid supplied by the caller; AddNewRowToGrid writes domain, user and password into its first
    ''' three cells.
    ''' </summary>
    Private mHideGrid As DataGridView
    Private mConnectInfo As ConnectionSelInfo
    Private mDomainToProcess As String = String.Empty
    ''' <summary>
    ''' Used by PrepareReport, which sets its description and closes it around the connection work.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingInfo
    Public Property mClientWndHandle As Integer
    Public Property DomainToProcess() As String
        Get
            Return mDomainToProcess
        End Get
        Set(ByVal value As String)
            mDomainToProcess = value
        End Set
    End Property
    Public Property ConnectInfo() As ConnectionSelInfo
        Get
            Return mConnectInfo
        End Get
        Set(ByVal value As ConnectionSelInfo)
            mConnectInfo = value
        End Set
    End Property



    Public Property OperationMode() As Integer
        Get
            Return mOperationMode
        End Get
        Set(ByVal value As Integer)
            mOperationMode = value
        End Set
    End Property
    Public Property HideGrid() As DataGridView
        Get
            Return mHideGrid
        End Get
        Set(ByVal value As DataGridView)
            mHideGrid = value
        End Set
    End Property
    ''' <summary>
    ''' The order matters: the profile list must be loaded and the enablement synced before
    ''' MakeEditSelection overwrites the fields with the edited connection's values.
    ''' </summary>
    Private Sub frmEnumeration_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        lblDescription.Text = DESCRIPTION
        LoadExistingProfiles(cboUserName)
        ' CheckedChanged fires only on a change, so the handler is called directly to apply the
        ' check box's initial state.
        chkConnectas_CheckedChanged(sender, New System.EventArgs)
        ' Setting this raises chkStoreApplet_CheckedChanged, but that handler only warns when the
        ' box is unchecked, so nothing is shown here.
        chkStoreApplet.Checked = True
        If Not (ConnectInfo Is Nothing) AndAlso ConnectInfo.OperationMode = Mode.Edit Then
            MakeEditSelection()
        End If
    End Sub
    ''' <summary>
    ''' Index 0 holds a prompt item and is selected, so the combo starts on the prompt rather than
    ''' on a real domain; errors are logged, not thrown.
    ''' </summary>
    Public Sub LoadDomains(ByRef objCombo As ComboBox)
        Dim objADUtility As DirectoryServices.DirectoryEntry
        Try
            objCombo.Items.Clear()
            objCombo.Items.Add("------SELECT A DOMAIN------")
            ADConnectionManager.GetDomainsComboAD(objCombo, True, False, "", False)
            If objCombo.Items.Count > 0 Then
                objCombo.SelectedIndex = 0
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadDomains")
        Finally
            objADUtility = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Empty or null names are skipped, so the list holds the prompt plus each non-empty name; a
    ''' null Dclist throws inside the Try and leaves only the prompt.
    ''' </summary>
    Public Sub LoadDomainControllers(ByRef objCombo As ComboBox, Dclist As List(Of String))
        Try
            objCombo.Items.Clear()
            objCombo.Items.Add("------SELECT A DOMAIN CONTROLLER------")
            For Each domainDCName As String In Dclist
                If Not String.IsNullOrEmpty(domainDCName) Then
                    objCombo.Items.Add(domainDCName)
                End If
            Next
            If objCombo.Items.Count > 0 Then
                objCombo.SelectedIndex = 0
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadDomainControllers")
        Finally

        End Try
    End Sub
    Private Sub cmdRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmdRefresh_Click")
        End Try
    End Sub
    Private Sub OptDomainName_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OptDomainName_CheckedChanged")
        End Try
    End Sub

    Private Sub chkConnectas_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConnectas.CheckedChanged
        Try
            ' The credential controls are disabled when connecting as the current user, because
            ' ConnectToServerWithUpdater then ignores the typed name and password.
            cboUserName.Enabled = IIf(chkConnectas.Checked = True, False, True)
            txtPassword.Enabled = IIf(chkConnectas.Checked = True, False, True)
            chkStoreApplet.Enabled = IIf(chkConnectas.Checked = True, False, True)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkConnectas_CheckedChanged")
        End Try
    End Sub
    Private Sub cmkOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' A failed check has already shown a tooltip, so nothing starts and the dialog stays
            ' open.
            If Me.ValidateConnectionDetails Then
                ' The connection is not made here; the updater raises ProcessStart, and
                ' Updater_ProcessStart dispatches on this name to ConnectToServerWithUpdater.
                Updater.StartProcess(Nothing, "MakeConnection", Nothing)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmkOK_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Uses On Error so any failure jumps to L1, logs, and resumes at L0, which restores the
    ''' default cursor on both paths.
    ''' </summary>
    Public Sub PrepareReport()
        On Error GoTo L1
        Dim key As String = String.Empty
        objProcessingDlg.SetReportDescription("Preparing...")
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Me.ConnectToServerWithUpdater()
        objProcessingDlg.CloseDialog()
L0:     System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Exit Sub
L1:     WriteToLog(Err.Number, Err.Description, MODULE_NAME, "PrepareReport")
        Resume L0
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' The password is found in two steps. A stored profile for the typed user name wins. Otherwise
    ''' the temp table is searched by primary key with the domain, taken from ConnectInfo in edit
    ''' mode or from the trimmed text box, and column 2 of the row is the password.
    ''' </summary>
    Private Sub cboUserName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboUserName.SelectedIndexChanged
        Dim foundedrow As DataRow
        Try
            If cboUserName.Items.Count > 0 Then
                ' Cleared first so that a user with no saved password leaves the field blank
                ' instead of keeping the previous user's password.
                txtPassword.Clear()
                If Not String.IsNullOrEmpty(cboUserName.Text.ToString) Then
                    If ProfileManagment.IsProfileExists(cboUserName.Text.ToString) Then
                        txtPassword.Text = ProfileManagment.GetPasswordForProfile(cboUserName.Text.ToString)
                    ElseIf ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                        foundedrow = Nothing
                        If ConnectInfo IsNot Nothing AndAlso ConnectInfo.OperationMode = Mode.Edit Then
                            foundedrow = ADConnectionManager.TempProfileTable.Rows.Find(ConnectInfo.DomainName)
                        Else
                            foundedrow = ADConnectionManager.TempProfileTable.Rows.Find(txtDomainName.Text.Trim())
                        End If
                        If Not foundedrow Is Nothing Then
                            txtPassword.Text = foundedrow(2).ToString()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboUserName_SelectedIndexChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure, which shows a tooltip on the offending
    ''' control. Exit Function returns the function's own implicit value, which is False, not bRet;
    ''' the results agree because every exit follows a failure.
    ''' </summary>
    Private Function ValidateConnectionDetails() As Boolean
        Dim bRet As Boolean = False
        Try
            If String.IsNullOrEmpty(Me.txtDomainName.Text.Trim.ToString) Then
                ShowTip(Me.StatusTip, "Enter a domain/host name.", Me.txtDomainName, ProductMsgCaption, ToolTipIcon.Info)
                bRet = False
                Exit Function
            Else
                bRet = True
            End If
            ' The host name is known to be non-empty here, so the result depends only on the
            ' credential checks.
            If ValidateContextDetails() Then
                bRet = True
            Else
                bRet = False
                Exit Function
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateConnectionDetails")
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' With "connect as" checked, credentials are not needed and the result is True. Otherwise the
    ''' user name must be non-empty and pass IsValidAccountName, and the password must be non-empty
    ''' after trimming; a password of "  " fails.
    ''' </summary>
    Public Function ValidateContextDetails() As Boolean
        Dim bRet As Boolean = False
        Try
            If Me.chkConnectas.Checked = False Then
                If String.IsNullOrEmpty(Me.cboUserName.Text.Trim.ToString) Then
                    ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", Me.cboUserName, ProductMsgCaption, ToolTipIcon.Info)
                    bRet = False
                    Exit Function
                Else
                    If IsValidAccountName(Me.cboUserName.Text.Trim().ToString()) = True Then
                        bRet = True
                        If String.IsNullOrEmpty(Me.txtPassword.Text.Trim.ToString) Then
                            ShowTip(Me.StatusTip, "Password field cannot be empty.", Me.txtPassword, ProductMsgCaption, ToolTipIcon.Info)
                            bRet = False
                            Exit Function
                        Else
                            bRet = True
                        End If

                    Else
                        bRet = False
                        ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", Me.cboUserName, ProductMsgCaption, ToolTipIcon.Info)
                        Exit Function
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
    ''' <summary>
    ''' Returns True when the settings file already exists or an empty DataSet named
    ''' CONNECTIONPROFILE was written there; it returns False only if the write throws.
    ''' </summary>
    Private Function CheckandCreateConnectionSettings(ByVal pSettingsFile As String, ByVal hostname As String, ByVal isImpersonate As Integer, ByVal isConnect As Boolean, ByVal contextUserName As String, ByVal storeapplet As Boolean, ByVal password As String) As Boolean
        Dim ds As New DataSet("CONNECTIONPROFILE")
        CheckandCreateConnectionSettings = False
        Try
            If Not File.Exists(pSettingsFile) Then
                ds.WriteXml(pSettingsFile)
                CheckandCreateConnectionSettings = True
            Else
                CheckandCreateConnectionSettings = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckandCreateConnectionSettings")
        Finally
            ds = Nothing
        End Try
    End Function
   
    ''' <summary>
    ''' Called from Load in edit mode. The detect button is disabled. Unless SelectDomain is set,
    ''' the domain is shown read-only so the edited connection keeps its key.
    ''' </summary>
    Public Sub MakeEditSelection()
        Dim isValid As Boolean = False
        Try
            If Me.ConnectInfo.OperationMode = Mode.Edit Then
                Me.cmdDetectandSelect.Enabled = False
                If Me.ConnectInfo.SelectDomain Then
                Else
                    Me.txtDomainName.Text = Me.ConnectInfo.DomainName
                    Me.txtDomainName.ReadOnly = True
                End If
                ' isValid is False at this point, so the domain label is disabled.
                If isValid Then
                    InvalidateEditSelection(True)
                Else
                    InvalidateEditSelection(False)
                End If
                ' When the saved connection used explicit credentials, they are restored and the
                ' stored password is loaded last, after the user name it depends on is in place.
                If Not Me.ConnectInfo.Connect Then
                    ' Unchecking raises chkConnectas_CheckedChanged, which re-enables the
                    ' credential controls before they are filled.
                    Me.chkConnectas.Checked = False
                    Me.cboUserName.Text = Me.ConnectInfo.UserName
                    Me.chkStoreApplet.Checked = Me.ConnectInfo.StoreApplet
                    LoadEditPassword()
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeEditSelection")
        End Try
    End Sub
    ''' <summary>
    ''' Rows.Add returns the index of the new row, which then addresses its cells; the grid needs at
    ''' least three columns, and a null HideGrid is logged.
    ''' </summary>
    Public Sub AddNewRowToGrid(DomainName As String, UserName As String, Password As String)
        Dim rowcount As Integer = 0
        Try
            rowcount = Me.HideGrid.Rows.Count

            rowcount = Me.HideGrid.Rows.Add()
            Me.HideGrid.Rows(rowcount).Cells(0).Value = DomainName
            Me.HideGrid.Rows(rowcount).Cells(1).Value = UserName
            Me.HideGrid.Rows(rowcount).Cells(2).Value = Password
            Me.HideGrid.Update()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddNewRowToGrid")
        End Try

    End Sub
    Private Sub cboDomainList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboDomainList_SelectedIndexChanged")
        End Try
    End Sub
    ''' <summary>
    ''' Runs through Updater so its status messages reach the progress UI. Nothing is saved unless
    ''' MakeBinding succeeds, and the dialog closes with OK only after SaveInConnectionTable
    ''' succeeds. Any failure leaves it open.
    ''' </summary>
    Public Sub ConnectToServerWithUpdater()
        Dim strDomain As String = String.Empty
        Dim ctxType As Integer = 0
        Dim ctxOptions As Boolean = False
        Dim ctxUserName As String = String.Empty
        Dim storeApplet As Boolean = False
        Dim connectionstatus As String = String.Empty
        Dim isConnect As Boolean = False
        Dim ctxPassword As String = String.Empty
        Dim key As String = String.Empty
        Dim strPath As String = String.Empty
        Dim bLegacy As Boolean = False

        Try

            Updater.OnProcessStatusUpdate("Initializing connection...")
            Updater.OnProcessStatusUpdate("Validating...")
            strDomain = Me.txtDomainName.Text.Trim
            ' For the current identity, the user name comes from the global server object's user
            ' or, if that is empty, from the environment; for example, domain "CORP" and user
            ' "jdoe" give "CORP\jdoe".
            If Me.chkConnectas.Checked Then
                ctxOptions = True
                If ISEmpty(gobjVMwareServer.User.Name) Then
                    ctxUserName = System.Environment.UserDomainName & "\" & System.Environment.UserName
                Else
                    ctxUserName = gobjVMwareServer.User.Name
                End If
            Else
                ctxOptions = False
                ctxUserName = Me.cboUserName.Text.Trim.ToString()
            End If

            If Me.chkStoreApplet.Checked Then
                storeApplet = True
            Else
                storeApplet = False
            End If

            connectionstatus = "Not Connected"
            ' With "connect as" checked, the password is taken from the default network
            ' credentials rather than the text box.
            If ctxOptions Then
                ctxPassword = System.Net.CredentialCache.DefaultNetworkCredentials.Password
            Else
                ' The password is used as typed, so leading and trailing spaces are kept.
                ctxPassword = Me.txtPassword.Text
            End If
            Updater.OnProcessStatusUpdate("Contacting host:" & Space(1) & strDomain)

            ' strPath and bLegacy are passed to MakeBinding and then reused when the row is saved
            ' in the connection table.
            If ADConnectionManager.MakeBinding(strDomain, ctxUserName, ctxPassword, ctxOptions, Updater.UpdaterUI, strPath, bLegacy) Then
                connectionstatus = "Connected"
                ' A profile is written when "store" is checked or a profile for this user already
                ' exists, and only with a non-empty password. The temp entry for the domain is
                ' then removed because the profile now holds the password. Otherwise the temp
                ' entry stays, which fits the session-only warning.
                If storeApplet And Not String.IsNullOrEmpty(ctxPassword) Then
                    ProfileManagment.AddProfile(ctxUserName, ctxPassword)
                    ADConnectionManager.RemoveEntryFromTempTable(strDomain)
                ElseIf Not String.IsNullOrEmpty(ctxPassword) AndAlso ProfileManagment.IsProfileExists(ctxUserName) Then
                    ProfileManagment.AddProfile(ctxUserName, ctxPassword)
                    ADConnectionManager.RemoveEntryFromTempTable(strDomain)
                End If
                Updater.OnProcessStatusUpdate("Saving connection details....")
                ' The settings file lives under the Settings folder returned by CurrentPath, and
                ' saving stops if it cannot be created.
                If Me.CheckandCreateConnectionSettings(Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"), strDomain, ctxType, ctxOptions, ctxUserName, storeApplet, connectionstatus) Then
                    Dim isEditSelection As Boolean = False
                    ' Tells SaveInConnectionTable whether this call edits an existing connection
                    ' or adds a new one.
                    If Not (ConnectInfo Is Nothing) AndAlso ConnectInfo.OperationMode = Mode.Edit Then
                        isEditSelection = True
                    End If
                    If ADConnectionManager.SaveInConnectionTable(Updater.UpdaterUI, strDomain, strPath, ctxType, ctxOptions, ctxUserName, storeApplet, connectionstatus, ctxPassword, isEditSelection, bLegacy) Then
                        Me.DialogResult = Windows.Forms.DialogResult.OK
                        Me.Close()
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToServerWithUpdater")

        End Try
    End Sub

    ''' <summary>
    ''' Marquee style is used because the connection work gives no measurable progress. Only
    ''' "MakeConnection" is dispatched; other names do nothing.
    ''' </summary>
    Private Sub Updater_ProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles Updater.ProcessStart
        Updater.MarqueeStyle = True
        Updater.ShowProgressBar = True

        Select Case e.ProcessName
            Case "MakeConnection"
                ConnectToServerWithUpdater()
        End Select

    End Sub

    ''' <summary>
    ''' Same two-step lookup as cboUserName_SelectedIndexChanged. It reads ConnectInfo without a
    ''' null check, so it relies on being called from MakeEditSelection, where ConnectInfo is set.
    ''' </summary>
    Public Sub LoadEditPassword()
        Dim foundedrow As DataRow
        Try
            If cboUserName.Items.Count > 0 Then
                txtPassword.Clear()
                If Not String.IsNullOrEmpty(cboUserName.Text.ToString) Then
                    If ProfileManagment.IsProfileExists(cboUserName.Text.ToString) Then
                        txtPassword.Text = ProfileManagment.GetPasswordForProfile(cboUserName.SelectedItem.ToString)
                    ElseIf ADConnectionManager.TempProfileTable.Rows.Count > 0 Then
                        foundedrow = Nothing
                        If ConnectInfo.OperationMode = Mode.Edit Then
                            foundedrow = ADConnectionManager.TempProfileTable.Rows.Find(ConnectInfo.DomainName)
                        Else
                            foundedrow = ADConnectionManager.TempProfileTable.Rows.Find(txtDomainName.Text.Trim())
                        End If
                        If Not foundedrow Is Nothing Then
                            txtPassword.Text = foundedrow(2).ToString()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadEditPassword")
        End Try
    End Sub

    ''' <summary>
    ''' Only toggles the domain label's enabled state.
    ''' </summary>
    Public Sub InvalidateEditSelection(ByVal isEnabled As Boolean)
        Try

            Me.lblDomainName.Enabled = isEnabled

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InvalidateEditSelection")
        End Try
    End Sub

    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        ' Opens the profile-manager settings topic of the help file under the startup folder
        ' through hh.exe.
        System.Diagnostics.Process.Start("hh.exe", Application.StartupPath & "\Fabrikam Virtualization Management Suite.chm::/how-do-i/profile-manager/profile-manager-settings.htm")
    End Sub

    Private Sub chkStoreApplet_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkStoreApplet.CheckedChanged
        Try
            ' Warns only for a new connection with ConnectInfo set and the box unchecked; Load
            ' sets the box to True, so no warning appears then.
            If Not (Me.ConnectInfo Is Nothing) AndAlso Me.ConnectInfo.OperationMode <> frmEnumeration.Mode.Edit AndAlso Not Me.chkStoreApplet.Checked Then
                MessageBox.Show("Connection will be valid only for the current session.")
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkStoreApplet_CheckedChanged")
        End Try
    End Sub


    Private Sub cmdDetectandSelect_Click(sender As System.Object, e As System.EventArgs) Handles cmdDetectandSelect.Click
        Dim dlgResult As New DialogResult
        Try
            If dlgResult = DialogResult.OK Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmdDetectandSelect_Click")
        End Try

    End Sub

    Private Sub chkDefaultDC_CheckedChanged(sender As System.Object, e As System.EventArgs)
        Try

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkDefaultDC_CheckedChanged")
        End Try
    End Sub
End Class
