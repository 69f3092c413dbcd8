' Collects a domain name and either the current Windows logon or an alternate user name and
' password, checks the input, then binds to the domain through a background status updater and
' records the connection. On load the form fills the user name list from saved profiles and sets
' the credential controls to match the "current user" checkbox. When ConnectInfo arrives in Edit
' mode, it also prefills and locks fields. OK validates the input and starts the "MakeConnection"
' process, whose ProcessStart handler runs ConnectToServerWithUpdater; that method binds, stores
' the profile, ensures the settings XML exists, saves the connection and closes with
' DialogResult.OK. Passwords come from stored profiles or from the shared TempProfileTable keyed
' by domain name, and public helpers log DNS, firewall and service diagnostics.
Imports Pelvera.Windows.Application
Imports Pelvera.Windows.Application.UI
Imports Pelvera.Windows.Management
Public Class frmEnumeration
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shown in lblDescription when the form loads.
    ''' </summary>
    Public Const DESCRIPTION = "Specify a Domain name to retrieve computers present in domain. Clear the 'Log on using current user' checkbox to specify alternate credentials for connecting to the domain or server."
    Public Const HEADER = " The Directory Server name will be used to retrieve servers present in domain. Select or enter domain name, user account to connect to the directory server."
    ''' <summary>
    ''' Every WriteToLog call in this form passes this as its module tag, so log entries can be
    ''' traced back here.
    ''' </summary>
    Public Const MODULE_NAME As String = "ARKWE-Main-frmEnumeration"

    Public Property DomainToProcess As String = String.Empty

    ''' <summary>
    ''' Supplied by the caller. When Nothing the form acts as a new connection; in Edit mode it
    ''' drives the prefilled fields, the TempProfileTable lookup key and the flag that stops the XML
    ''' from being rewritten.
    ''' </summary>
    Public Property ConnectInfo As ARKWECommon.ConnectionSelInfo
    Public Property OperationMode As Integer

    ''' <summary>
    ''' Must be assigned before AddNewRowToGrid is called; that method writes domain, user and
    ''' password into its first three columns.
    ''' </summary>
    Public Property HideGrid As DataGridView

    ''' <summary>
    ''' Because the field is WithEvents, Updater_ProcessStart follows whatever instance it holds,
    ''' including the new one assigned in ConnectToServerWithUpdater.
    ''' </summary>
    Private WithEvents Updater As New ProcessStatusUpdater(False)
    Private Sub frmEnumeration_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Setting the description
        Me.lblDescription.Text = DESCRIPTION

        Call LoadExistingProfiles(Me.cboUserName)

        ' CheckedChanged only fires when the value changes, so the handler is called directly to
        ' make the user name, password and store options match the checkbox's starting value.
        Call chkConnectas_CheckedChanged(sender, New EventArgs)

        ' This raises chkStoreApplet_CheckedChanged, but that handler only warns when the box is
        ' cleared, so no message appears here.
        Me.chkStoreApplet.Checked = True


        ' Edit prefill runs after the defaults above so the saved values, including the
        ' store-credentials flag, override them.
        If Not IsNothing(Me.ConnectInfo) Then
            If Me.ConnectInfo.OperationMode = Mode.Edit Then
                Call MakeEditSelection()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Index 0 is a placeholder, and the domains found by GetDomainsComboAD follow it, so a freshly
    ''' loaded list shows the placeholder until the user picks a domain.
    ''' </summary>
    Public Sub LoadDomains(ByRef objCombo As ComboBox)
        Dim objDirEntry As System.DirectoryServices.DirectoryEntry
        Try
            objCombo.Items.Clear()
            objCombo.Items.Add("------SELECT A DOMAIN------")

            Call GetDomainsComboAD(objCombo, True, False, "", False)

            If objCombo.Items.Count > 0 Then
                objCombo.SelectedIndex = 0
            End If
        Catch ex As Exception
            ' VB sets Err.Number and Err.Description from the caught exception, so the log records
            ' the failure and the list keeps whatever was added before it.
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadDomains")
        Finally
            objDirEntry = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Blank or Nothing entries are skipped so the list holds only real names after the placeholder
    ''' at index 0. A Nothing list makes For Each throw, and that exception is logged.
    ''' </summary>
    Public Sub LoadDomainControllers(ByRef objCombo As ComboBox, ByVal Dclist As List(Of String))
        Dim strDC As String
        Try
            objCombo.Items.Clear()
            objCombo.Items.Add("------SELECT A DOMAIN CONTROLLER------")

            For Each strDC In Dclist
                If Not String.IsNullOrEmpty(strDC) Then
                    objCombo.Items.Add(strDC)
                End If
            Next

            If objCombo.Items.Count > 0 Then
                objCombo.SelectedIndex = 0
            End If

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadDomainControllers")
        Finally
        End Try
    End Sub

    Private Sub cmdRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmdRefresh_Click")
        Finally
        End Try
    End Sub
    Private Sub OptDomainName_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OptDomainName_CheckedChanged")
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Each control is enabled exactly when the box is cleared. IIf returns Object, which is
    ''' converted back to Boolean on assignment.
    ''' </summary>
    Private Sub chkConnectas_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConnectas.CheckedChanged
        Try
            Me.cboUserName.Enabled = IIf(chkConnectas.Checked, False, True)
            Me.txtPassword.Enabled = IIf(chkConnectas.Checked, False, True)
            Me.chkStoreApplet.Enabled = IIf(chkConnectas.Checked, False, True)
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkConnectas_CheckedChanged")
        Finally
        End Try

    End Sub

    Private Sub cmkOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            ' Validation runs on the UI thread before anything starts, so a failure only shows a
            ' tooltip. The process name must match the Case in Updater_ProcessStart.
            If Me.ValidateConnectionDetails = True Then
                Updater.StartProcess(Nothing, "MakeConnection", Nothing)
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmkOK_Click")
        Finally
        End Try
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Reloads the password whenever a different user is chosen. The box is cleared first so the
    ''' previous user's password never stays behind.
    ''' </summary>
    Private Sub cboUserName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboUserName.SelectedIndexChanged
        Dim objDtRow As DataRow
        Try
            If Me.cboUserName.Items.Count > 0 Then

                Me.txtPassword.Clear()
                If Not String.IsNullOrEmpty(Me.cboUserName.Text.ToString) Then
                    ' A stored profile for the user wins. Otherwise the password is taken from the
                    ' TempProfileTable row whose primary key equals the domain name.
                    If IsProfileExists(Me.cboUserName.Text.ToString) = True Then
                        Me.txtPassword.Text = GetPasswordForProfile(Me.cboUserName.Text.ToString)

                    Else
                        ' When Store the above credentials in windows Password & User name Applet option is deselected 
                        ' Password will be stored in DataTable 
                        ' In this case Credentials will not be stored in Windows store So we take the password from temp datatable
                        If TempProfileTable.Rows.Count > 0 Then
                            objDtRow = Nothing
                            If Not IsNothing(Me.ConnectInfo) AndAlso Me.ConnectInfo.OperationMode = Mode.Edit Then
                                ' In Edit mode the key is the saved domain, because the domain
                                ' text box may be locked or differ; otherwise it is the typed
                                ' domain, trimmed. Rows.Find needs the table to have a primary
                                ' key.
                                objDtRow = TempProfileTable.Rows.Find(Me.ConnectInfo.DomainName)
                            Else
                                objDtRow = TempProfileTable.Rows.Find(Me.txtDomainName.Text.Trim)
                            End If
                            If Not objDtRow Is Nothing Then
                                ' The value in the row's third column (index 2) is used as the
                                ' password.
                                Me.txtPassword.Text = objDtRow.Item(2).ToString()
                            End If
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboUserName_SelectedIndexChanged")
        Finally
        End Try

    End Sub

   
    ''' <summary>
    ''' The domain must contain more than whitespace, then the credential rules decide. If an
    ''' exception is logged, the function falls through and returns False, the Boolean default.
    ''' </summary>
    Private Function ValidateConnectionDetails() As Boolean
        Dim Isvalid As Boolean = False
        Try
            If String.IsNullOrEmpty(Me.txtDomainName.Text.Trim.ToString) Then

                ShowTip(StatusTip, "Enter a domain name.", Me.txtDomainName, "ARKWE", ToolTipIcon.Info)
                ShowTip(StatusTip, "Enter a domain name.", Me.txtDomainName, "ARKWE", ToolTipIcon.Info)
                Return False
            End If

            Isvalid = True
            If Not Me.ValidateContextDetails() Then
                Return False
            End If

            Isvalid = True

            Return Isvalid
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateConnectionDetails")
        Finally
        End Try

    End Function
    Public Function ValidateContextDetails() As Boolean
        Dim IsContextValid As Boolean
        Try
            If Me.chkConnectas.Checked = False Then
                If String.IsNullOrEmpty(Me.cboUserName.Text.Trim.ToString) Then
                    ShowTip(StatusTip, "Enter a valid user name in domain\username format.", Me.cboUserName, "ARKWE", ToolTipIcon.Info)
                    ShowTip(StatusTip, "Enter a valid user name in domain\username format.", Me.cboUserName, "ARKWE", ToolTipIcon.Info)
                    Return False
                ElseIf IsValidAccountName(Me.cboUserName.Text.Trim.ToString) Then
                    IsContextValid = True
                    ' A whitespace-only password is rejected.
                    If String.IsNullOrEmpty(Me.txtPassword.Text.Trim.ToString) Then
                        ShowTip(StatusTip, "Password field cannot be empty.", Me.txtPassword, "ARKWE", ToolTipIcon.Info)
                        ShowTip(StatusTip, "Password field cannot be empty.", Me.txtPassword, "ARKWE", ToolTipIcon.Info)
                        Return False
                    End If
                    IsContextValid = True
                Else
                    IsContextValid = False
                    ShowTip(StatusTip, "Enter a valid user name in domain\username format.", Me.cboUserName, "ARKWE", ToolTipIcon.Info)
                    ShowTip(StatusTip, "Enter a valid user name in domain\username format.", Me.cboUserName, "ARKWE", ToolTipIcon.Info)
                    Return IsContextValid
                End If
            Else
                IsContextValid = True
            End If

            Return IsContextValid

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateContextDetails")
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Only the path is read. An existing file returns True untouched; a missing file is created
    ''' from an empty DataSet named CONNECTIONPROFILE and returns True; a write failure is logged
    ''' and returns False.
    ''' </summary>
    Private Function CheckandCreateConnectionSettings(ByVal strConfigFilePath As String, ByVal strDomainName As String, ByVal Password As Integer, ByVal blnConnectas As Boolean, ByVal strUserName As String, ByVal blnStoreApplet As Boolean, ByVal strProfileName As String) As Boolean
        Dim objDs As New DataSet("CONNECTIONPROFILE")
        Dim blnpflcreated As Boolean = False
        Try
            If Not System.IO.File.Exists(strConfigFilePath) Then
                objDs.WriteXml(strConfigFilePath)
                blnpflcreated = True
            Else
                Return True
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckandCreateConnectionSettings")
        Finally
            objDs = Nothing
        End Try
        Return blnpflcreated
    End Function

    Public Sub MakeEditSelection()
        Dim blnv3 As Boolean = False
        Try
            ' The detect button is disabled in Edit mode. The domain box is locked to the saved
            ' name unless SelectDomain is set.
            If Me.ConnectInfo.OperationMode = Mode.Edit Then
                Me.cmdDetectandSelect.Enabled = False
                If Me.ConnectInfo.SelectDomain Then
                Else
                    Me.txtDomainName.Text = Me.ConnectInfo.DomainName
                    Me.txtDomainName.ReadOnly = True
                End If

                ' With blnv3 left False, InvalidateEditSelection disables the domain label.
                If blnv3 Then
                    Call InvalidateEditSelection(True)
                Else
                    Call InvalidateEditSelection(False)
                End If


                ' Connect False means alternate credentials were saved. Clearing chkConnectas
                ' re-enables the credential fields through its handler, and the user name is set
                ' before LoadEditPassword because that method reads it.
                If Not Me.ConnectInfo.Connect Then
                    Me.chkConnectas.Checked = False
                    Me.cboUserName.Text = Me.ConnectInfo.UserName
                    Me.chkStoreApplet.Checked = Me.ConnectInfo.StoreApplet
                    Call LoadEditPassword()
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeEditSelection")
        Finally
        End Try
    End Sub
    Public Sub AddNewRowToGrid(ByVal DomainName As String, ByVal UserName As String, ByVal Password As String)
        Dim Introws As Integer = 0

        Try
            ' Rows.Add returns the index of the new row, and that index addresses its cells.
            Introws = Me.HideGrid.Rows.Add()

            Me.HideGrid.Rows.Item(Introws).Cells(0).Value = DomainName

            Me.HideGrid.Rows.Item(Introws).Cells(1).Value = UserName
            Me.HideGrid.Rows.Item(Introws).Cells(2).Value = Password
            Me.HideGrid.Update()

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddNewRowToGrid")
        Finally
        End Try
    End Sub

    Private Sub cboDomainList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboDomainList_SelectedIndexChanged")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Runs from the ProcessStart handler and takes the same validated input as the OK button. If
    ''' the bind fails, nothing is saved and the form stays open.
    ''' </summary>
    Public Sub ConnectToServerWithUpdater()

        Dim strDomainName As String = String.Empty
        Dim strViewName As String = String.Empty
        Dim intProtocol As Integer = 0
        Dim blnAuthenticated As Boolean = False
        Dim strUserName As String = String.Empty
        Dim strRootDseCtx As String = String.Empty
        Dim blnUsePort As Boolean = False

        Dim strSearchBase As String = String.Empty
        Dim strErr As String = ""
        Dim strConnstatus As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim blnErr As Boolean = False
        Dim Port As Integer = 389
        Dim blnUseCurrentCredential As Boolean = False

        Dim objcbo As New ComboBox

        Dim objform As New Form
        Try

            ' A fresh updater is created for this run, and the status messages below go to it.
            Me.Updater = New ProcessStatusUpdater(False)


            Me.Updater.OnProcessStatusUpdate("Initializing connection...")

            Me.Updater.OnProcessStatusUpdate("Validating...")

            strDomainName = Me.txtDomainName.Text.Trim
            ' Current-user mode binds as My.User.Name with the default network credential's
            ' password; otherwise the typed name and password are used.
            If chkConnectas.Checked Then
                blnAuthenticated = True
                strUserName = My.User.Name
            Else
                blnAuthenticated = False

                'Access underlying combo box, not main thread 
                If Me.cboUserName.InvokeRequired Then
                    objcbo = Me.cboUserName
                    objcbo.Invoke(New MethodInvoker(Sub() strUserName = objcbo.Text.Trim.ToString))
                Else
                    strUserName = Me.cboUserName.Text.Trim.ToString
                End If


            End If
            Dim strpdcName As String = ""

            strpdcName = GetPDCName(strDomainName, Nothing, Nothing, Nothing)
            ' The store-credentials checkbox becomes the flag later passed to
            ' SaveInConnectionTable.
            If Me.chkStoreApplet.Checked Then
                blnUseCurrentCredential = True
            Else
                blnUseCurrentCredential = False
            End If

            strConnstatus = "Not Connected"

            If blnAuthenticated Then
                strPassword = System.Net.CredentialCache.DefaultNetworkCredentials.Password
            Else
                strPassword = Me.txtPassword.Text
            End If

            Me.Updater.OnProcessStatusUpdate("Contacting domain:" + Space(1) + strDomainName)

            ' Everything after this runs only when MakeBinding reports success. strRootDseCtx is
            ' then passed on to SaveInConnectionTable.
            If (ADConnectionManager.MakeBinding(strDomainName, strUserName, strPassword, blnAuthenticated, Me.Updater.UpdaterUI, strRootDseCtx, blnErr)) Then
                strConnstatus = "Connected"

                ' Store checked with a password saves the profile. Store cleared with a password
                ' updates the profile only if it already exists, then removes the domain's
                ' TempProfileTable entry. An empty password saves nothing.
                If blnUseCurrentCredential And Not String.IsNullOrEmpty(strPassword) Then
                    AddProfile(strUserName, strPassword)
                Else
                    ' Even blnUseCurrentCredential is false ProfileManagment.vb function  AddProfile is updates temptable needed for AD key generation
                    If Not String.IsNullOrEmpty(strPassword) Then
                        If IsProfileExists(strUserName) = True Then
                            AddProfile(strUserName, strPassword)
                            ADConnectionManager.RemoveEntryFromTempTable(strDomainName)
                        End If
                    End If
                End If

                Me.Updater.OnProcessStatusUpdate("Saving connection details....")
                ' The file lives in the Settings folder as ConnectionDetails.xml. Saving to the
                ' connection table only happens when that file exists or could be created.
                If Me.CheckandCreateConnectionSettings(System.IO.Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"), strDomainName, intProtocol, blnAuthenticated, strUserName, blnUseCurrentCredential, strConnstatus) = True Then
                    Dim blndontupdateXml As Boolean = False

                    ' In Edit mode the flag is set, and SaveInConnectionTable receives it so the
                    ' XML is left alone.
                    If Not Me.ConnectInfo Is Nothing Then
                        If Me.ConnectInfo.OperationMode = Mode.Edit Then
                            blndontupdateXml = True
                        End If
                    End If

                    If ADConnectionManager.SaveInConnectionTable(Me.Updater.UpdaterUI, strDomainName, strRootDseCtx, intProtocol, blnAuthenticated, strUserName, blnUseCurrentCredential, strConnstatus, strPassword, blndontupdateXml) = True Then
                        ' Closing must run on the UI thread, so a background caller goes through
                        ' CloseDialog via Invoke; both paths end with DialogResult.OK.
                        If Me.InvokeRequired Then
                            objform = Me
                            Me.Invoke(New MethodInvoker(AddressOf CloseDialog))
                        Else
                            Me.DialogResult = Windows.Forms.DialogResult.OK
                            Me.Close()
                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToServerWithUpdater")
        Finally

        End Try


    End Sub
    Private Sub Updater_ProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles Updater.ProcessStart

        ' Marquee mode fits here because the connection steps report text, not a percentage.
        Updater.MarqueeStyle = True
        Updater.ShowProgressBar = True

        ' The process name chosen by the OK button picks the work; unknown names do nothing.
        Select Case e.ProcessName
            Case "MakeConnection"
                Call ConnectToServerWithUpdater()
        End Select
    End Sub
    ''' <summary>
    ''' Same lookup as the user name selection handler, used when prefilling Edit mode. It reads
    ''' ConnectInfo without a Nothing check and the profile password through SelectedItem, so it
    ''' expects ConnectInfo to be set and the user to be a list item.
    ''' </summary>
    Public Sub LoadEditPassword()
        Dim objDtRow As DataRow
        Try
            If Me.cboUserName.Items.Count > 0 Then

                Me.txtPassword.Clear()
                If Not String.IsNullOrEmpty(Me.cboUserName.Text.ToString) Then
                    If IsProfileExists(Me.cboUserName.Text.ToString) = True Then
                        Me.txtPassword.Text = GetPasswordForProfile(Me.cboUserName.SelectedItem.ToString)

                    Else
                        ' When Store the above credentials in windows Password & User name Applet option is deselected 
                        ' Password will be stored in DataTable 
                        ' In this case Credentials will not be stored in Windows store So we take the password from temp datatable
                        If TempProfileTable.Rows.Count > 0 Then
                            objDtRow = Nothing

                            If Me.ConnectInfo.OperationMode = Mode.Edit Then
                                objDtRow = TempProfileTable.Rows.Find(Me.ConnectInfo.DomainName)
                            Else
                                objDtRow = TempProfileTable.Rows.Find(Me.txtDomainName.Text.Trim)
                            End If

                            If Not objDtRow Is Nothing Then
                                Me.txtPassword.Text = objDtRow.Item(2).ToString()
                            End If
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadEditPassword")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Only the domain label's enabled state changes.
    ''' </summary>
    Public Sub InvalidateEditSelection(ByVal isEnabled As Boolean)
        Try
            Me.lblDomainName.Enabled = isEnabled
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InvalidateEditSelection")
        Finally
        End Try
    End Sub

    Private Sub PictureBox2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        ' Opens the profile settings topic of the help file in the startup folder through hh.exe.
        System.Diagnostics.Process.Start("hh.exe", Application.StartupPath + "\arkwe.chm::/how-do-i/profile-manager/profile-manager-settings.htm")
    End Sub

    Private Sub chkStoreApplet_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkStoreApplet.CheckedChanged
        Try
            ' The warning appears only for a new connection, meaning ConnectInfo is set and not
            ' Edit, when the box is cleared; with ConnectInfo Nothing nothing is shown.
            If Not Me.ConnectInfo Is Nothing Then
                If Me.ConnectInfo.OperationMode <> Mode.Edit Then
                    If Me.chkStoreApplet.Checked = False Then
                        MessageBox.Show("Connection will be valid only for the current session.")
                    End If
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkStoreApplet_CheckedChanged")
        End Try
    End Sub

    Private Sub cmdDetectandSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDetectandSelect.Click

        Dim res As DialogResult = System.Windows.Forms.DialogResult.None
        Try
            If res = System.Windows.Forms.DialogResult.OK Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmdDetectandSelect_Click")
        Finally
        End Try
    End Sub
    Private Sub chkDefaultDC_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkDefaultDC_CheckedChanged")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Diagnostics only: logs the DNS servers of every adapter that is up, then resolves the
    ''' domain's controller name and logs its first address. These log entries are tagged
    ''' "ConnectToDcWithUpdater".
    ''' </summary>
    Public Sub GetDNSEntries(ByVal strTargetDNS As String)
        Dim NET As System.Net.NetworkInformation.NetworkInterface()
        Dim ipostAt As System.Net.IPHostEntry
        Dim strSerName As String
        Dim nicIndvCard As System.Net.NetworkInformation.NetworkInterface
        Dim ipAdCol As System.Net.NetworkInformation.IPAddressCollection
        Dim ipinfo As System.Net.NetworkInformation.IPInterfaceProperties
        Try

            NET = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            Call WriteToLog(0, "DNS Entries in current machine " & System.Environment.MachineName & " is: ", MODULE_NAME, "ConnectToDcWithUpdater")
            For Each nicIndvCard In NET
                If nicIndvCard.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then
                    ipinfo = nicIndvCard.GetIPProperties()
                    ipAdCol = ipinfo.DnsAddresses
                    Call WriteToLog(0, "Network Adapter Name: " & nicIndvCard.Name, MODULE_NAME, "ConnectToDcWithUpdater")
                    Dim intCs As Integer
                    For intCs = 0 To ipAdCol.Count - 1
                        Call WriteToLog(0, "DNS Server Address: " & ipAdCol.Item(intCs).ToString, MODULE_NAME, "ConnectToDcWithUpdater")
                    Next
                End If
            Next

            strSerName = GetPDCName(strTargetDNS, Nothing, Nothing, Nothing)
            ' Removes every "\\" so a UNC-style name like "\\DC01" becomes "DC01" before it is
            ' resolved.
            If Not String.IsNullOrEmpty(strSerName) And strSerName.Contains("\\") Then
                strSerName = strSerName.Replace("\\", "").Trim
            End If

            ipostAt = System.Net.Dns.GetHostByName(strSerName)
            Call WriteToLog(0, "DNS Address of " & strTargetDNS & " is: " & ipostAt.AddressList(0).ToString, MODULE_NAME, "ConnectToDcWithUpdater")

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetDNSEntries")
        Finally
        End Try
    End Sub

    Public Sub GetFireWallSettingsOfCurrentMachine()
        Dim fwPolicy As Object
        Dim CurrentProfiles As Object

        Try
            ' The firewall policy object is late bound through COM, so every member call below is
            ' resolved at run time.
            fwPolicy = CreateObject("HNetCfg.FwPolicy2")

            ' Get the current profile type
            CurrentProfiles = fwPolicy.CurrentProfileTypes

            ' The returned bitmask can have more than 1 bit set if multiple profiles 
            ' are active or current at the same time
            Call WriteToLog(0, "Firewall settings in current machine.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
            ' Each bit is tested separately, so a value of 3 logs both the domain and private
            ' profile lines.
            If CurrentProfiles And 1 Then
                If fwPolicy.FirewallEnabled(1) = True Then
                    Call WriteToLog(0, "Firewall is ON on domain profile.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
                Else
                    Call WriteToLog(0, "Firewall is OFF on domain profile.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
                End If
            End If
            If CurrentProfiles And 2 Then
                If fwPolicy.FirewallEnabled(2) = True Then
                    Call WriteToLog(0, "Firewall is ON on private profile.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
                Else
                    Call WriteToLog(0, "Firewall is OFF on private profile.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
                End If
            End If
            If CurrentProfiles And 4 Then
                If fwPolicy.FirewallEnabled(4) = True Then
                    Call WriteToLog(0, "Firewall is ON on public profile.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
                Else
                    Call WriteToLog(0, "Firewall is OFF on public profile.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
                End If
            End If

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Logs whether the service named "Browser" is started on the target and returns nothing. A
    ''' name matching this machine, ignoring case, is used as is; otherwise the PDC name with "\\"
    ''' removed is used, and if that name lacks "\\" the server stays empty.
    ''' </summary>
    Public Sub IsServiceEnabled(ByVal strMachineName As String, ByVal strUserName As String, ByVal strPassword As String)
        Dim ImpLevState2 As Integer = 3
        Dim AnnounceState As Integer = 6
        Dim objrec As Object
        Dim ObjWbemLocator As Object
        Dim items As Object
        Dim callConnectServer As String = String.Empty
        Dim objWMIService As Object
        Dim strpdcName As String = ""
        Dim strserverName As String
        Dim srvname As String
        ' Created before the Try, so a failure here goes to the caller instead of being logged.
        ObjWbemLocator = CreateObject("WbemScripting.SWbemLocator")
        strserverName = String.Empty
        Try
            If String.Compare(System.Environment.MachineName, strMachineName, True) = 0 Then
                strserverName = strMachineName
            Else
                srvname = strMachineName
                strpdcName = GetPDCName(srvname, Nothing, Nothing, Nothing)
                If Not String.IsNullOrEmpty(strpdcName) And strpdcName.Contains("\\") Then
                    strserverName = strpdcName.Replace("\\", "").Trim
                End If
            End If

            objWMIService = ObjWbemLocator.ConnectServer(strserverName, "root\cimv2", strUserName, strPassword)
            ' The query lists all services; the loop stops at the first one named "Browser".
            items = objWMIService.ExecQuery("Select * from Win32_Service")
            ' The levels are set on the service object after the query has run.
            objWMIService.Security_.ImpersonationLevel = ImpLevState2
            objWMIService.Security_.AuthenticationLevel = AnnounceState
            For Each objrec In items
                If objrec.Name = "Browser" Then
                    Call WriteToLog(0, "Is " + objrec.DisplayName & " service started in " + strserverName + " machine: " + objrec.Started.ToString, MODULE_NAME, "IsServiceEnabled")
                    Exit For
                End If
            Next
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsServiceEnabled")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Invoke target for closing from a background thread; it sets OK so the caller sees success.
    ''' </summary>
    Private Sub CloseDialog()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Compared with ConnectInfo.OperationMode throughout; Edit changes the prefill, the password
    ''' key and XML updating.
    ''' </summary>
    Public Enum Mode As Integer
        Create = 0
        Edit = 1
    End Enum

End Class
