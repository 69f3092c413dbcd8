' Provides a dialog that reads a forest name and either the current user's credentials or an
' alternate user name and password, connects to the forest through
' System.DirectoryServices.ActiveDirectory, lists the forest's domains as a checked tree and saves
' the chosen domains through ADConnectionManager.SaveInConnectionTableForEnumDomains. The View
' Domains button starts the "MakeConnection" process on the Updater; the Updater's ProcessStart
' handler dispatches to ConnectToDCWithUpdater, which fills slCollectedDomain, and the click
' handler then loads that dictionary into trvDomains. OK walks the tree into slDomain and saves
' each entry. The "AllDomains" process skips the tree and saves every collected domain.
' Credentials can be stored or refreshed through ProfileManagment, and the connection path also
' logs DNS, service and firewall details.
Imports System.IO
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Net
Imports System.Net.NetworkInformation
Imports Pelvera.Windows.Application.UI
Imports ARKWECommon.SharePointFarmMgrtToolKit.KERODBManagement

Public Class frmAddDomainsFromForest

#Region "Constants"

    ''' <summary>
    ''' Shown in lblDescription when the form loads.
    ''' </summary>
    Public Const DESCRIPTION As String = "Specify a Forest Name. The Forest Name will be used to retrieve domains present in the " &
                                         "forest. Clear the 'Log on using current user' checkbox to specify alternate credentials for connecting " &
                                         "to the forest."
    ''' <summary>
    ''' Passed to every WriteToLog call so that log entries from this form can be told apart.
    ''' </summary>
    Public Const MODULE_NAME As String = "ARKWE-Main-frmAddDomainsFromForest"

    ''' <summary>
    ''' Tag given to each domain node in trvDomains; AddSelecetedPermisisonstoList only collects
    ''' nodes whose tag starts with this value.
    ''' </summary>
    Public Const DOM_ITEM As String = "DomItem"
    Public Const FOREST_ITEM As String = "ForestItem"

    ''' Constants Created to differentiate the Form Modes as Create/Edit
    Enum Mode
        ''' <summary>
        ''' Compared against ConnectInfo.OperationMode to decide whether the form prefills itself
        ''' from an existing connection; it is separate from the form's own OperationMode property.
        ''' </summary>
        Create = 0
        [Edit] = 1
    End Enum


#End Region


#Region "Variables"

    ''' <summary>
    ''' Backing store for OperationMode; the shown code only stores it and returns it.
    ''' </summary>
    Private miDCOption As Integer
    ''' <summary>
    ''' Grid supplied by the caller through HideGrid; AddNewRowToGrid writes into it, so it must be
    ''' set before that method is called.
    ''' </summary>
    Private m_hideGrid As DataGridView
    ''' <summary>
    ''' Connection being edited; when its OperationMode is Mode.Edit, the load path prefills the
    ''' fields from it.
    ''' </summary>
    Private m_Info As ForestConnectSelInfo
    ''' <summary>
    ''' Passed through unchanged as the first argument of GetADDomainListUsingContextFromForest.
    ''' </summary>
    Private blnCleanup As Boolean = False
    ''' <summary>
    ''' Set by trvDomains_KeyDown and consumed by trvDomains_NodeMouseClick, which skips its
    ''' propagation once when the flag is True and then clears it.
    ''' </summary>
    Private isKeyboardInputForSelectionIgnored As Boolean
    ''' <summary>
    ''' Domains ticked in the tree, keyed by node text, with the parent node's text as the value
    ''' (empty for root nodes); filled by CollectSelectedNodes and read by cmdOK_Click.
    ''' </summary>
    Private slDomain As New Dictionary(Of String, String)
    ''' <summary>
    ''' Domain name to forest name, as returned by GetADDomainListUsingForestName; replaced on each
    ''' connect and read by LoadCollectedDomains and LoadAllCollectedDomains.
    ''' </summary>
    Private slCollectedDomain As New Dictionary(Of String, String)
    ''' <summary>
    ''' Forest name used when saving domains; LoadCollectedDomains and LoadAllCollectedDomains
    ''' overwrite it with the value of the last dictionary entry they visit.
    ''' </summary>
    Private strCurrForest As String = String.Empty

#End Region


#Region "Properties"

    ''' <summary>
    ''' Declared WithEvents so that frmAddDomainsFromForest_ProcessStart receives its ProcessStart
    ''' event. StartProcess passes a process name, and status messages are routed through the same
    ''' instance.
    ''' </summary>
    Private WithEvents Updater As ProcessStatusUpdater = New ProcessStatusUpdater(False)

    Public Property CurrentForest() As String
        Get
            Return strCurrForest
        End Get
        Set(ByVal Value As String)
            strCurrForest = Value
        End Set
    End Property

    Public Property Cleanup() As Boolean
        Get
            Return blnCleanup
        End Get
        Set(ByVal Value As Boolean)
            blnCleanup = Value
        End Set
    End Property

    Public Property ConnectInfo() As ForestConnectSelInfo
        Get
            Return m_Info
        End Get
        Set(ByVal Value As ForestConnectSelInfo)
            m_Info = Value
        End Set
    End Property

    Public Property OperationMode() As Integer
        Get
            Return miDCOption
        End Get
        Set(ByVal value As Integer)
            miDCOption = value
        End Set
    End Property

    'Grid that holds the domains already added
    Public Property HideGrid() As DataGridView
        Get
            Return m_hideGrid
        End Get
        Set(ByVal value As DataGridView)
            m_hideGrid = value
        End Set
    End Property

#End Region


#Region "EventHandlers"

    ''' <summary>
    ''' The order of these steps matters. Loading profiles selects the current user and raises the
    ''' combo's SelectedIndexChanged, which fills the password. The direct CheckedChanged call then
    ''' syncs the enabled state of the credential fields with the checkbox. Edit prefill runs last
    ''' so that its values are not overwritten.
    ''' </summary>
    Private Sub frmAddDomainsFromForest_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblDescription.Text = DESCRIPTION

        LoadExistingProfiles()
        ' Called by hand because no CheckedChanged event fires unless the checkbox value actually
        ' changes during load.
        chkConnectas_CheckedChanged(sender, New System.EventArgs)
        ' Store-credentials defaults to ticked. The current-user checkbox only disables it and
        ' never clears it, which is why the connect path excludes the current user explicitly.
        chkStoreApplet.Checked = True
        ' ConnectInfo is optional; without it, the form opens in create mode with empty fields.
        If (Not Me.ConnectInfo Is Nothing) Then
            If (Me.ConnectInfo.OperationMode = Mode.Edit) Then
                Call MakeEditSelection()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the compiled help file at the profile-manager settings page through hh.exe, with the
    ''' path built from the application start-up folder.
    ''' </summary>
    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        Call Process.Start("hh.exe", Application.StartupPath & "\arkwe.chm::/how-do-i/profile-manager/profile-manager-settings.htm")
    End Sub

    ''' <summary>
    ''' Validates the input, resolves the forest to confirm the name and credentials work, asks
    ''' ADConnectionManager for the forest's domain list, stores or refreshes the profile and then
    ''' closes with OK. Any exception is logged and the dialog stays open.
    ''' </summary>
    Private Sub cmkOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim blnConnectas As Boolean = False
        Dim strUserName As String = String.Empty
        Dim blnStoreApplet As Boolean = False
        Dim blnDomainController As Boolean = False
        Dim strPassword As String = String.Empty
        Dim dCtx As System.DirectoryServices.ActiveDirectory.DirectoryContext

        Try
            If Me.ValidateConnectionDetails Then

                Dim strDC As String = String.Empty


                strDC = txtDomainName.Text

                ' When the current-user box is ticked, the logged-on user's name and the default
                ' network credentials stand in for the typed values.
                If chkConnectas.Checked = True Then
                    blnConnectas = True
                    strUserName = My.User.Name
                Else
                    blnConnectas = False
                    strUserName = cboUserName.Text.Trim.ToString
                End If


                If chkStoreApplet.Checked = True Then
                    blnStoreApplet = True
                Else
                    blnStoreApplet = False
                End If

                If blnConnectas = True Then
                    strPassword = CredentialCache.DefaultNetworkCredentials.Password
                Else
                    strPassword = txtPassword.Text
                End If

                'Get forest using directory context
                If blnConnectas Then
                    ' The two-argument DirectoryContext uses the current security context, and the
                    ' four-argument form binds with the typed user name and password.
                    dCtx = New DirectoryContext(DirectoryContextType.Forest, strDC)
                Else

                    dCtx = New DirectoryContext(DirectoryContextType.Forest, strDC, strUserName, strPassword)


                End If
                ' Forest.GetForest throws if the forest cannot be reached or the credentials are
                ' refused, so control jumps to the Catch before anything is saved.
                Dim fstCurrForest As Forest = Forest.GetForest(dCtx)
                Call ADConnectionManager.GetADDomainListUsingContextFromForest(Me.Cleanup, False, strDC, _
                strUserName, strPassword, False)

                ' A ticked store box always saves the profile. An unticked box still updates the
                ' password of a profile that already exists, so stored credentials do not go
                ' stale.
                If blnStoreApplet Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                Else

                    If ProfileManagment.IsProfileExists(strUserName) Then
                        ProfileManagment.AddProfile(strUserName, strPassword)
                    End If
                End If


                ' Setting DialogResult before Close lets the caller tell a completed connection
                ' from a cancel.
                Me.DialogResult = DialogResult.OK
                Me.Close()

            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmkOK_Click")
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Cancel closes without touching any connection or profile data.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Ticking "Log on using current user" disables the user name, password and store-credentials
    ''' controls, and clearing it enables them again. Values typed earlier stay in the controls.
    ''' </summary>
    Private Sub chkConnectas_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConnectas.CheckedChanged
        Try
            cboUserName.Enabled = IIf(chkConnectas.Checked, False, True)
            txtPassword.Enabled = IIf(chkConnectas.Checked, False, True)
            chkStoreApplet.Enabled = IIf(chkConnectas.Checked, False, True)
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkConnectas_CheckedChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the password box for the chosen user. A saved profile takes precedence. Otherwise, in
    ''' edit mode, the password comes from the row of ForestTempProfileTable whose primary key
    ''' equals ConnectInfo.DCName, and the third column (index 2) of that row holds the password.
    ''' </summary>
    Private Sub cboUsername_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboUserName.SelectedIndexChanged

        Try
            If cboUserName.Items.Count > 0 Then
                ' Cleared first so that a user with no stored password never shows the previous
                ' user's password.
                txtPassword.Clear()
                If Not String.IsNullOrEmpty(cboUserName.Text.ToString) Then
                    If ProfileManagment.IsProfileExists(cboUserName.Text.ToString) Then
                        txtPassword.Text = ProfileManagment.GetPasswordForProfile(cboUserName.Text.ToString)
                    Else
                        If ADConnectionManager.ForestTempProfileTable.Rows.Count > 0 Then
                            Dim drConnDetails As DataRow = Nothing
                            If (Not Me.ConnectInfo Is Nothing) Then
                                If (Me.ConnectInfo.OperationMode = Mode.Edit) Then
                                    ' Rows.Find looks up by the table's primary key and returns
                                    ' Nothing when no row matches, which leaves the password box
                                    ' empty.
                                    drConnDetails = ADConnectionManager.ForestTempProfileTable.Rows.Find(Me.ConnectInfo.DCName)
                                End If
                            End If
                            If Not drConnDetails Is Nothing Then
                                txtPassword.Text = drConnDetails.Item(2).ToString
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboUserName_SelectedIndexChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the connection through the Updater and then shows the tree. The tree is built from
    ''' slCollectedDomain as it stands once StartProcess returns. If validation fails, the group box
    ''' is still shown with whatever an earlier connection collected, or with nothing.
    ''' </summary>
    Private Sub cmdViewDomains_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdViewDomains.Click
        If ValidateConnectionDetails() Then
            ' The process name "MakeConnection" is matched in
            ' frmAddDomainsFromForest_ProcessStart, which calls ConnectToDCWithUpdater.
            Call Updater.StartProcess(Nothing, "MakeConnection", Nothing)
        End If

        Call Me.LoadCollectedDomains(slCollectedDomain)

        grpDomains.Visible = True
    End Sub

    ''' <summary>
    ''' Saves each ticked domain as a "Not Connected" connection entry under CurrentForest and the
    ''' user name in the combo, and then closes with OK. If no domain is ticked, the user is
    ''' prompted and the dialog stays open.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            If (ValidateConnectionDetails()) Then
                ' Fills slDomain from the tree's checked nodes; duplicates are ignored, so a node
                ' reached twice is saved once.
                Call CollectSelectedNodes()
                If (slDomain.Keys.Count > 0) Then
                    For Each strDomainName As String In slDomain.Keys
                        Dim strForestValue As String = String.Empty
                        slDomain.TryGetValue(strDomainName, strForestValue)
                        ' Every domain is saved with CurrentForest, the forest value set while the
                        ' tree was loaded, rather than the parent value stored in slDomain.
                        Call ADConnectionManager.SaveInConnectionTableForEnumDomains(strDomainName, Me.CurrentForest, _
                        0, False, Me.cboUserName.Text, True, "Not Connected", String.Empty, False)
                    Next

                Else
                    MessageBox.Show("Select domain(s)", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmdOK_Click")
        End Try
    End Sub

#End Region


#Region "Functions/Methods"

    ''' <summary>
    ''' Refills the user combo with saved profiles and makes sure the logged-on user is always
    ''' present and selected. For example, with profiles {"CORP\a"} and current user "CORP\b",
    ''' FindStringExact returns -1, so "CORP\b" is appended and index 1 is selected.
    ''' </summary>
    Public Sub LoadExistingProfiles()
        Dim iIndex As Integer
        Dim lstProfiles As New List(Of String)
        iIndex = 0
        Try
            ' Cleared first so that calling this again does not duplicate entries.
            cboUserName.Items.Clear()
            lstProfiles = ProfileManagment.GetProfiles()
            cboUserName.Items.AddRange(lstProfiles.ToArray())
            If cboUserName.Items.Count > 0 Then
                ' FindStringExact compares without regard to case, so a stored profile differing
                ' only in case counts as the current user.
                iIndex = cboUserName.FindStringExact(My.User.Name)
                If iIndex = -1 Then
                    cboUserName.Items.Add(My.User.Name)
                End If
            Else
                cboUserName.Items.Add(My.User.Name)
            End If
            If cboUserName.Items.Count > 0 Then
                Dim iSelectedIndex As Integer = 0
                iSelectedIndex = cboUserName.FindStringExact(My.User.Name)
                ' Setting SelectedIndex raises SelectedIndexChanged when the index changes, which
                ' loads the stored password for that user.
                cboUserName.SelectedIndex = iSelectedIndex
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadExistingProfiles")
        End Try
    End Sub

    ''' <summary>
    ''' Lists the names the ADSI "WinNT:" provider returns as its children, preceded by a
    ''' placeholder item, and selects the placeholder.
    ''' </summary>
    Public Sub LoadDomains(ByRef objCombo As ComboBox)
        Dim objDomains As DirectoryEntry
        Dim objDomain As DirectoryEntry
        Try
            objCombo.Items.Clear()
            ' The placeholder sits at index 0, so real domains start at index 1.
            objCombo.Items.Add("------SELECT A DOMAIN------")
            objDomains = New DirectoryEntry("WinNT:")
            For Each objDomain In objDomains.Children
                If Not String.IsNullOrEmpty(objDomain.Name.ToString) Then
                    objCombo.Items.Add(objDomain.Name)
                End If
                ' Each child DirectoryEntry is disposed as soon as its name is read, and the
                ' parent is disposed in Finally even when enumeration throws.
                objDomain.Dispose()
            Next
            ' Always true because the placeholder was added, so index 0 (the placeholder) ends up
            ' selected.
            If objCombo.Items.Count > 0 Then
                objCombo.SelectedIndex = 0
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadDomains")
        Finally
            If objDomains IsNot Nothing Then objDomains.Dispose()
            objDomains = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fills a combo with the given domain controller names after a placeholder, skipping empty or
    ''' null names, and selects the placeholder.
    ''' </summary>
    Public Sub LoadDomainControllers(ByRef objCombo As ComboBox, ByVal Dclist As List(Of String))
        Try
            objCombo.Items.Clear()
            objCombo.Items.Add("---SELECT A DOMAIN CONTROLLER---")
            For Each strDCName As String In Dclist
                If Not String.IsNullOrEmpty(strDCName) Then
                    objCombo.Items.Add(strDCName)
                End If
            Next
            If objCombo.Items.Count > 0 Then
                objCombo.SelectedIndex = 0
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadDomainControllers")
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without going further when the forest-name box is blank after trimming, and
    ''' otherwise returns the result of ValidateContextDetails. Hints are shown on the offending
    ''' control.
    ''' </summary>
    Private Function ValidateConnectionDetails() As Boolean

        Dim blnDomainController As Boolean = False

        Try
            If String.IsNullOrEmpty(txtDomainName.Text.Trim.ToString) Then
                ShowTip(Me.StatusTip, "Enter a domain controller name.", txtDomainName, "ARKWE", ToolTipIcon.Info)
                ShowTip(Me.StatusTip, "Enter a domain controller name.", txtDomainName, "ARKWE", ToolTipIcon.Info)
                blnDomainController = False
                ' The jump skips the credential checks, so only the forest-name hint is shown.
                GoTo Exit_Point
            Else
                blnDomainController = True

            End If

            If ValidateContextDetails() Then
                blnDomainController = True
                GoTo Exit_Point
            Else
                blnDomainController = False
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateConnectionDetails")
        End Try
Exit_Point:
        Return blnDomainController
    End Function


    ''' <summary>
    ''' Checks credentials only when alternate credentials are in use. The user name must be
    ''' non-blank and accepted by IsValidAccountName, and the password must be non-blank after
    ''' trimming. With the current-user box ticked, the result is True without any checks.
    ''' </summary>
    Public Function ValidateContextDetails() As Boolean
        Dim blncontext As Boolean = False
        Try
            If chkConnectas.Checked = False Then

                ' When called from a non-UI thread, as from the Updater's connection path, the
                ' checks run on the combo's thread through Invoke. Invoke waits for the delegate,
                ' so blncontext is set before it is returned.
                If Me.cboUserName.InvokeRequired Then
                    Me.cboUserName.Invoke(New MethodInvoker(Sub()
                                                                If String.IsNullOrEmpty(Me.cboUserName.Text.Trim.ToString) Then
                                                                    ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", cboUserName, "ARKWE", ToolTipIcon.Info)
                                                                    ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", cboUserName, "ARKWE", ToolTipIcon.Info)
                                                                    blncontext = False
                                                                Else
                                                                    ' A name that passes IsValidAccountName sets the
                                                                    ' result to True before the password check, and an
                                                                    ' empty password then turns it back to False.
                                                                    If IsValidAccountName(Me.cboUserName.Text.Trim.ToString) Then
                                                                        blncontext = True
                                                                        If String.IsNullOrEmpty(txtPassword.Text.Trim.ToString) Then
                                                                            ShowTip(Me.StatusTip, "Password field cannot be empty.", txtPassword, "ARKWE", ToolTipIcon.Info)
                                                                            ShowTip(Me.StatusTip, "Password field cannot be empty.", txtPassword, "ARKWE", ToolTipIcon.Info)
                                                                            blncontext = False
                                                                        Else
                                                                            blncontext = True
                                                                        End If

                                                                    Else
                                                                        blncontext = False
                                                                        ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", cboUserName, "ARKWE", ToolTipIcon.Info)
                                                                        ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", cboUserName, "ARKWE", ToolTipIcon.Info)
                                                                    End If
                                                                End If
                                                            End Sub))
                Else
                    If String.IsNullOrEmpty(Me.cboUserName.Text.Trim.ToString) Then
                        ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", cboUserName, "ARKWE", ToolTipIcon.Info)
                        ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", cboUserName, "ARKWE", ToolTipIcon.Info)
                        blncontext = False
                    Else

                        If IsValidAccountName(Me.cboUserName.Text.Trim.ToString) Then
                            blncontext = True
                            If String.IsNullOrEmpty(txtPassword.Text.Trim.ToString) Then
                                ShowTip(Me.StatusTip, "Password field cannot be empty.", txtPassword, "ARKWE", ToolTipIcon.Info)
                                ShowTip(Me.StatusTip, "Password field cannot be empty.", txtPassword, "ARKWE", ToolTipIcon.Info)
                                blncontext = False
                            Else
                                blncontext = True
                            End If

                        Else
                            blncontext = False
                            ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", cboUserName, "ARKWE", ToolTipIcon.Info)
                            ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", cboUserName, "ARKWE", ToolTipIcon.Info)
                        End If

                    End If
                End If
            Else
                ' The current-user path has nothing to validate because the logged-on identity is
                ' used.
                blncontext = True
            End If

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateContextDetails")
        End Try
Exit_Point:
        Return blncontext
    End Function

    ''' <summary>
    ''' Makes sure the forest connection settings file exists, creating it as an empty
    ''' "CONNECTIONPROFILE" DataSet when missing. Only the path parameter is consulted. The result
    ''' is True whether the file already existed or was just created, and False only when WriteXml
    ''' throws.
    ''' </summary>
    Private Function CheckandCreateForestConnectionSettings(ByVal strConnectionFilePath As String, _
    ByVal strForestName As String, _
    ByVal iDCOption As Integer, _
    ByVal blnConnectas As Boolean, _
    ByVal strUserName As String, _
    ByVal blnStoreApplet As Boolean, _
    ByVal strConnectedStatus As String) As Boolean

        Const THIS_SUB As String = "CheckandCreateForestConnectionSettings"
        Dim bln As Boolean = False
        Dim dst As New DataSet("CONNECTIONPROFILE")

        Try
            'if connection details file has not been created, create it
            If Not (File.Exists(strConnectionFilePath)) Then

                ' An empty DataSet is written, so the file holds just the dataset's root element
                ' for later saves to build on.
                dst.WriteXml(strConnectionFilePath)

                bln = True
            Else

                bln = True
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, THIS_SUB)
        Finally
            dst = Nothing
        End Try

        Return bln

    End Function

    ''' <summary>
    ''' Method written to prepare Edit Selection
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MakeEditSelection()
        Dim blnIsDCAvailable As Boolean = False
        Try

            ' Prefills the form from ConnectInfo. The forest name becomes read-only, so an edit
            ' cannot retarget the connection.
            If (Me.ConnectInfo.OperationMode = Mode.Edit) Then
                txtDomainName.Text = Me.ConnectInfo.DCName
                txtDomainName.ReadOnly = True
                ' blnIsDCAvailable is initialised to False and not changed, so edit mode always
                ' disables lblDomainName.
                If (blnIsDCAvailable) Then
                    InvalidateEditSelection(True)
                Else
                    InvalidateEditSelection(False)
                End If
                ' Alternate-credential fields are filled only when ConnectInfo.Connect is False.
                ' Clearing chkConnectas raises CheckedChanged, which enables the fields before
                ' they are set.
                If Not Me.ConnectInfo.Connect Then
                    chkConnectas.Checked = False
                    cboUserName.Text = Me.ConnectInfo.UserName
                    chkStoreApplet.Checked = Me.ConnectInfo.StoreApplet
                    ' Runs after the user name is set, because the password lookup keys on the
                    ' combo's text.
                    Call LoadEditPassword()
                End If
            End If

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeEditSelection")
        End Try
    End Sub

    'Method Created to add a new Row to the existing collection of Domains which
    'were already added and are Displaying on the Grid
    Public Sub AddNewRowToGrid(ByVal DomainName As String, ByVal UserName As String, ByVal Password As String)
        Dim iNewRowIndex As Integer = 0
        Try
            'Add a row and get its index
            iNewRowIndex = m_hideGrid.Rows.Add()
            ' Column order in HideGrid is domain, user name, password. The grid must have at least
            ' three columns, or the failure is logged and the row is left partly filled.
            m_hideGrid.Rows(iNewRowIndex).Cells(0).Value = DomainName
            m_hideGrid.Rows(iNewRowIndex).Cells(1).Value = UserName
            m_hideGrid.Rows(iNewRowIndex).Cells(2).Value = Password
            m_hideGrid.Update()
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddNewRowToGrid")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the View Domains connection, possibly off the UI thread. It posts status, validates,
    ''' reads the credentials and logs DNS, service and firewall details. It then confirms the
    ''' forest is reachable, resolves the domain controller through GetPDCName, collects the
    ''' forest's domains into slCollectedDomain and saves the profile. Any exception is shown in a
    ''' message box owned by the Updater UI and is logged.
    ''' </summary>
    Public Sub ConnectToDCWithUpdater()
        Dim blnConnectas As Boolean = False
        Dim strUserName As String = String.Empty
        Dim blnStoreApplet As Boolean = False
        Dim strDC As String = String.Empty
        Dim blnDomainController As Boolean = False
        Dim strPassword As String = String.Empty

        Try
            Dim objUpdater As ProcessStatusUpdater = Nothing
            ' Status updates are marshalled to the Updater UI's thread when required; with no UI,
            ' they are posted directly.
            If Not IsNothing(Updater.UpdaterUI) Then
                If Updater.UpdaterUI.InvokeRequired Then
                    objUpdater = New ProcessStatusUpdater(False)
                    objUpdater = Updater
                    Updater.UpdaterUI.Invoke(New MethodInvoker(Sub()
                                                                   objUpdater.OnProcessStatusUpdate("Initializing connection...")
                                                                   objUpdater.OnProcessStatusUpdate("Validating connection details ...")
                                                               End Sub))
                Else
                    Call Updater.OnProcessStatusUpdate("Initializing connection...")
                    Call Updater.OnProcessStatusUpdate("Validating connection details ...")
                End If
            Else
                Call Updater.OnProcessStatusUpdate("Initializing connection...")
                Call Updater.OnProcessStatusUpdate("Validating connection details ...")
            End If

            ' Nothing further runs when validation fails, so slCollectedDomain keeps its previous
            ' contents.
            If ValidateConnectionDetails() Then

                Dim strDomController As String = String.Empty

                strDC = txtDomainName.Text
                Call WriteToLog(0, "Entered Forest Name: " & strDC, MODULE_NAME, "ConnectToDcWithUpdater")

                If chkConnectas.Checked = True Then
                    blnConnectas = True
                    strUserName = My.User.Name
                Else
                    blnConnectas = False

                    ' The combo is read through Invoke when required, and the lambda assigns the
                    ' trimmed text to strUserName before Invoke returns.
                    If cboUserName.InvokeRequired Then
                        cboUserName.Invoke(New MethodInvoker(Sub() strUserName = cboUserName.Text.Trim.ToString))
                    Else
                        strUserName = cboUserName.Text.Trim.ToString
                    End If


                End If
                Call WriteToLog(0, "Entered User Name: " & strUserName, MODULE_NAME, "ConnectToDcWithUpdater")

                If chkStoreApplet.Checked = True Then
                    blnStoreApplet = True
                Else
                    blnStoreApplet = False
                End If

                ' In current-user mode, the password comes from
                ' CredentialCache.DefaultNetworkCredentials instead of the password box.
                If blnConnectas = True Then
                    strPassword = CredentialCache.DefaultNetworkCredentials.Password
                Else
                    strPassword = txtPassword.Text
                End If
                ' The DNS, service and firewall calls only write diagnostics to the log; each
                ' catches its own errors, so none of them stops the connection.
                Call GetDNSEntries(strDC)

                Call IsServiceEnabled(Environment.MachineName, "", "")
                If Not blnConnectas Then
                    ' The remote service check runs only with alternate credentials, because the
                    ' local check above passes empty credentials.
                    Call IsServiceEnabled(strDC, strUserName, strPassword)

                End If

                Call GetFireWallSettingsOfCurrentMachine()

                Dim dCtx As DirectoryContext
                'Get forest using directory context
                If blnConnectas Then
                    dCtx = New DirectoryContext(DirectoryContextType.Forest, strDC)
                Else
                    dCtx = New DirectoryContext(DirectoryContextType.Forest, strDC, strUserName, strPassword)
                End If
                Call WriteToLog(0, "Getting Forest Name.. " & strDomController, MODULE_NAME, "ConnectToDcWithUpdater")

                ' The Forest object is disposed at once. GetForest is called only so that an
                ' unreachable forest or refused credentials throws here, before the domain list is
                ' requested.
                Using fstCurrForest As Forest = Forest.GetForest(dCtx)
                End Using

                Call WriteToLog(0, "Getting DC Name.. " & strDomController, MODULE_NAME, "ConnectToDcWithUpdater")
                ' GetPDCName may return the name with a leading "\\". For example,
                ' "\\DC01.corp.local" becomes "DC01.corp.local" after the replace and trim.
                strDomController = GetPDCName(strDC, Nothing, Nothing, Nothing)
                Call WriteToLog(0, "DC Name of " & strDC & " is: " & strDomController, MODULE_NAME, "ConnectToDcWithUpdater")
                If Not String.IsNullOrEmpty(strDomController) Then
                    strDomController = strDomController.Replace("\\", "").Trim
                End If

                Call WriteToLog(0, "Trying to get list of domains from the forest. ", MODULE_NAME, "ConnectToDcWithUpdater")
                ' Overwrites the collected set; cmdViewDomains_Click loads this dictionary into
                ' the tree after the process returns.
                slCollectedDomain = ADConnectionManager.GetADDomainListUsingForestName(strDomController, False, strDC, strUserName, strPassword, blnConnectas, Updater.UpdaterUI)
                Call WriteToLog(0, "Successfully collected domains list. ", MODULE_NAME, "ConnectToDcWithUpdater")


                ' chkStoreApplet is ticked on load and only disabled, not cleared, by 'Log on
                ' using current user', so the current user is excluded here explicitly.
                If blnStoreApplet AndAlso Not blnConnectas Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                Else

                    If Not blnConnectas AndAlso ProfileManagment.IsProfileExists(strUserName) Then
                        ProfileManagment.AddProfile(strUserName, strPassword)
                    End If

                End If


            End If
        Catch ex As Exception
            ' The error box is shown on the Updater UI's thread, through Invoke when required, and
            ' is owned by that UI so that it appears above the progress window.
            If Not IsNothing(Updater.UpdaterUI) Then
                Dim objErrUpdater As ProcessStatusUpdater = Nothing
                If Updater.UpdaterUI.InvokeRequired Then
                    objErrUpdater = New ProcessStatusUpdater(False)
                    objErrUpdater = Updater
                    Updater.UpdaterUI.Invoke(New MethodInvoker(Sub() MessageBox.Show(objErrUpdater.UpdaterUI, ex.Message, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)))
                Else
                    Call MessageBox.Show(Updater.UpdaterUI, ex.Message, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                Call MessageBox.Show(Updater.UpdaterUI, ex.Message, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToDcWithUpdater")
        End Try


    End Sub

    ''' <summary>
    ''' Connects through ADConnectionManager.MakeForestBinding instead of Forest.GetForest, without
    ''' input validation. On success, it stores or refreshes the profile, clears the forest's
    ''' temporary entry and makes sure the settings file exists. It then saves the connection as
    ''' "Connected" and closes with OK. When binding fails, the dialog stays open.
    ''' </summary>
    Public Sub ConnectToDCWithUpdateruuuu()
        Dim blnIsReportSel As Boolean = False
        Dim iDCOption As Integer = 0
        Dim blnConnectas As Boolean = False
        Dim strUserName As String = String.Empty
        Dim blnStoreApplet As Boolean = False
        Dim strDC As String = String.Empty
        Dim strConnectedStatus As String = String.Empty
        Dim strPassword As String = String.Empty

        Try
            Call Updater.OnProcessStatusUpdate("Initializing connection...")
            Call Updater.OnProcessStatusUpdate("Validating...")

            If chkConnectas.Checked = True Then
                blnConnectas = True
                strUserName = My.User.Name
            Else
                blnConnectas = False

                strUserName = cboUserName.Text.Trim.ToString


            End If

            If chkStoreApplet.Checked = True Then
                blnStoreApplet = True
            Else
                blnStoreApplet = False
            End If

            ' Stays "Not Connected" unless MakeForestBinding succeeds.
            strConnectedStatus = "Not Connected"

            If blnConnectas = True Then
                strPassword = CredentialCache.DefaultNetworkCredentials.Password
            Else
                strPassword = txtPassword.Text
            End If
            strDC = txtDomainName.Text

            Call Updater.OnProcessStatusUpdate("Contacting global catalog server:" & Space(1) & strDC)

            If ADConnectionManager.MakeForestBinding(strDC, strUserName, strPassword, _
            blnConnectas, Updater.UpdaterUI) Then
                strConnectedStatus = "Connected"
                ' The temporary entry for the forest is removed only when a profile now holds the
                ' credentials.
                If blnStoreApplet Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                    ADConnectionManager.RemoveEntryFromForestTempTable(strDC)
                Else
                    If ProfileManagment.IsProfileExists(strUserName) Then
                        ProfileManagment.AddProfile(strUserName, strPassword)
                        ADConnectionManager.RemoveEntryFromForestTempTable(strDC)
                    End If
                End If
                Call Updater.OnProcessStatusUpdate("Saving connection details....")
                'CheckandCreateForestConnectionSettings returns true if connection details file created and saved successfully.
                If CheckandCreateForestConnectionSettings(Path.Combine(CurrentPath("Settings", True), "ForestConnectionDetails.xml"), _
                strDC, iDCOption, blnConnectas, strUserName, blnStoreApplet, strConnectedStatus) Then
                    ' Edit mode passes True as the last argument of SaveInForestConnectionTable,
                    ' and create mode passes False. iDCOption is still 0 at this point.
                    Dim blnForestStatus As Boolean = False
                    If Not Me.ConnectInfo Is Nothing Then
                        If Me.ConnectInfo.OperationMode = Mode.Edit Then
                            blnForestStatus = True
                        End If
                    End If
                    'This function save the connection settings in the dataset
                    If ADConnectionManager.SaveInForestConnectionTable(Updater.UpdaterUI, strDC, iDCOption, blnConnectas, _
                    strUserName, blnStoreApplet, strConnectedStatus, strPassword, blnForestStatus) Then

                        Me.DialogResult = DialogResult.OK

                        Me.Close()
                    End If
                End If


            End If


        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToDCWithUpdater")
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches by process name, with a marquee progress bar because the connection time is
    ''' unknown. Only "MakeConnection" and "AllDomains" are handled; any other name runs nothing.
    ''' </summary>
    Private Sub frmAddDomainsFromForest_ProcessStart(ByVal sender As Object, _
    ByVal e As ProcessStartEventArgs) Handles Updater.ProcessStart

        Updater.MarqueeStyle = True
        Updater.ShowProgressBar = True

        Select Case e.ProcessName

            Case "MakeConnection"
                Call ConnectToDCWithUpdater()

            Case "AllDomains"
                Call ConnectToDCWithUpdaterForAllDomains()

        End Select

    End Sub

    ''' <summary>
    ''' Loads the password for the edit prefill. A saved profile wins; otherwise, the row of
    ''' ForestTempProfileTable keyed by ConnectInfo.DCName supplies column 2. It is called from
    ''' MakeEditSelection, which has already read ConnectInfo, so ConnectInfo is not checked for
    ''' Nothing here.
    ''' </summary>
    Public Sub LoadEditPassword()
        Try
            ' Cleared first so that a user with no stored password never keeps a previous
            ' password.
            If cboUserName.Items.Count > 0 Then
                txtPassword.Clear()
                If Not String.IsNullOrEmpty(cboUserName.Text.ToString) Then
                    If ProfileManagment.IsProfileExists(cboUserName.Text.ToString) Then
                        txtPassword.Text = ProfileManagment.GetPasswordForProfile(cboUserName.SelectedItem.ToString)
                    Else
                        If ADConnectionManager.ForestTempProfileTable.Rows.Count > 0 Then
                            Dim drConnDetails As DataRow = Nothing
                            If Me.ConnectInfo.OperationMode = Mode.Edit Then
                                drConnDetails = ADConnectionManager.ForestTempProfileTable.Rows.Find(Me.ConnectInfo.DCName)
                            End If
                            If Not drConnDetails Is Nothing Then
                                txtPassword.Text = drConnDetails.Item(2).ToString
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadEditPassword")
        End Try
    End Sub
    ''' <summary>
    ''' In the shown code, this only toggles lblDomainName; the text box's read-only state is set
    ''' separately in MakeEditSelection.
    ''' </summary>
    Public Sub InvalidateEditSelection(ByVal isEnabled As Boolean)
        Try
            lblDomainName.Enabled = isEnabled
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InvalidateEditSelection")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the tree as one root node per domain, each named by the domain, tagged DOM_ITEM and
    ''' ticked by default. The group caption and CurrentForest end up with the forest value of the
    ''' last dictionary entry visited; with an empty dictionary, the tree is left empty and neither
    ''' is changed.
    ''' </summary>
    Public Sub LoadCollectedDomains(ByVal lsDomainList As Dictionary(Of String, String))
        Dim strDomainName As String
        Dim strForestValue As String
        Try
            trvDomains.Nodes.Clear()
            For Each strDomainName In lsDomainList.Keys
                strForestValue = String.Empty
                lsDomainList.TryGetValue(strDomainName, strForestValue)
                ' Set inside the loop, so with several entries the last one visited decides the
                ' caption.
                grpDomains.Text = "Domains in forest [ " & strForestValue & " ]"
                Me.CurrentForest = strForestValue
                ' TreeNodeCollection.ContainsKey ignores case, so "corp.local" and "CORP.local"
                ' would give a single node, the first one met.
                If Not trvDomains.Nodes.ContainsKey(strDomainName) Then
                    trvDomains.Nodes.Add(strDomainName, strDomainName).Tag = DOM_ITEM
                    trvDomains.Nodes(strDomainName).Checked = True
                End If
            Next
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadCollectedDomains")
        End Try
    End Sub

    ''' <summary>
    ''' Saves every domain in the dictionary as a "Not Connected" entry for the given user, with no
    ''' tree selection involved. CurrentForest is updated per entry and ends with the last value.
    ''' </summary>
    Public Sub LoadAllCollectedDomains(ByVal lsDomainList As Dictionary(Of String, String), _
   ByVal strUserName As String)
        Try

            For Each strDomainName As String In lsDomainList.Keys
                Dim strForestValue As String = String.Empty
                lsDomainList.TryGetValue(strDomainName, strForestValue)
                Me.CurrentForest = strForestValue
                ADConnectionManager.SaveInConnectionTableForEnumDomains(strDomainName, Me.CurrentForest, _
               0, False, strUserName, True, "Not Connected", String.Empty, False)
            Next
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadAllCollectedDomains")
        End Try
    End Sub
    ''' <summary>
    ''' Handles key presses for non-"Report" nodes. IgnoreKeyboardInputForNodeSelection decides
    ''' whether the key is ignored, and the result is kept in isKeyboardInputForSelectionIgnored for
    ''' the mouse-click handler. For a key that is not ignored, parent and child states are
    ''' propagated as if the node's tick had flipped.
    ''' </summary>
    Private Sub trvDomains_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles trvDomains.KeyDown
        Dim lKeyCode As Short = e.KeyCode
        Dim objNode As TreeNode
        Dim lShiftButton As Short = e.KeyData \ &H10000


        ' Reset on each key press so that a flag from an earlier key cannot suppress a later mouse
        ' click.
        isKeyboardInputForSelectionIgnored = False


        If Not trvDomains.SelectedNode Is Nothing Then
            If trvDomains.SelectedNode.ImageKey <> "Report" Then
                isKeyboardInputForSelectionIgnored = IgnoreKeyboardInputForNodeSelection(lKeyCode)


                If isKeyboardInputForSelectionIgnored = False Then
                    lKeyCode = 0
                    objNode = trvDomains.SelectedNode
                    ' The tick is flipped first so that SetParentNode and SetChildNodes work from
                    ' the node's new state.
                    objNode.Checked = IIf(objNode.Checked, False, True)

                    ' Leaf nodes only affect their ancestors; nodes with children push the new
                    ' state down and then recompute their ancestors.
                    If objNode.GetNodeCount(False) = 0 Then
                        Call SetParentNode(objNode)
                    Else
                        Call SetChildNodes(objNode, CBool(objNode.Checked))
                        If Not objNode.Parent Is Nothing Then
                            Call SetParentNode(objNode)
                        End If
                    End If

                    ' The node's own tick is restored after propagation, so only its parents and
                    ' children keep the propagated values.
                    objNode.Checked = IIf(objNode.Checked, False, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks up from the node's parent to the root. Each ancestor is ticked exactly when
    ''' GetChildSelCount equals its number of direct children, and cleared otherwise. For example, a
    ''' parent with 3 children is ticked for a count of 3 and cleared for a count of 2.
    ''' </summary>
    Public Sub SetParentNode(ByRef ANode As TreeNode)

        'SetParentNode function checks whether parent is checked when child node is checked
        'this is used when user checks the child node
        Dim objCurrNode As TreeNode
        'If no parent exit


        If ANode.Parent Is Nothing Then
            ' Root nodes have no ancestors to update.
            Exit Sub
        End If

        If ANode.Checked And Not ANode.Checked Then
            Exit Sub
        End If


        'Check all parent nodes
        objCurrNode = ANode.Parent

        Do Until objCurrNode Is Nothing
            ' Every ancestor up to the root is recomputed, not just the direct parent, so a change
            ' deep in the tree can tick or clear the whole chain.
            If objCurrNode.GetNodeCount(False) = GetChildSelCount(objCurrNode) Then
                objCurrNode.Checked = True
            Else
                objCurrNode.Checked = False
            End If
            objCurrNode = objCurrNode.Parent
        Loop

    End Sub

    ''' <summary>
    ''' Sets up to three levels below ANode (children, grandchildren and great-grandchildren) to
    ''' blnCheck and returns how many nodes actually changed, accumulated through the function-name
    ''' variable. For example, two children, one ticked and one not, set to True return 1. Levels
    ''' deeper than three are left unchanged.
    ''' </summary>
    Public Function SetChildNodes(ByRef ANode As TreeNode, ByRef blnCheck As Boolean) As Short

        Dim tmpNode As TreeNode
        Dim objSubNode As TreeNode
        Dim objChildNode As TreeNode

        objSubNode = ANode.FirstNode
        Do While Not objSubNode Is Nothing

            ' A child that has children of its own is set and then its children are walked; a leaf
            ' child is set in the Else branch below.
            If objSubNode.GetNodeCount(False) > 0 Then
                If objSubNode.Checked Or Not objSubNode.Checked Then

                    If objSubNode.Checked <> IIf(blnCheck = True, True, False) Then SetChildNodes += 1
                    objSubNode.Checked = IIf(blnCheck = True, True, False)
                End If
                ' Second level: each grandchild is set, and if it has children, those are set too,
                ' without descending further.
                objChildNode = objSubNode.FirstNode
                Do While Not objChildNode Is Nothing
                    If objChildNode.Checked Or Not objChildNode.Checked Then
                        If objChildNode.Checked <> IIf(blnCheck = True, True, False) Then SetChildNodes += 1

                        objChildNode.Checked = IIf(blnCheck = True, True, False)
                    End If

                    If objChildNode.GetNodeCount(False) > 0 Then

                        tmpNode = objChildNode.FirstNode
                        Do While Not tmpNode Is Nothing
                            If tmpNode.Checked Or Not tmpNode.Checked Then
                                If tmpNode.Checked <> IIf(blnCheck = True, True, False) Then SetChildNodes += 1
                                tmpNode.Checked = IIf(blnCheck = True, True, False)
                            End If
                            tmpNode = tmpNode.NextNode
                        Loop

                    Else

                        ' A grandchild without children is set by this branch.
                        If objChildNode.Checked Or Not objChildNode.Checked Then
                            If objChildNode.Checked <> IIf(blnCheck = True, True, False) Then SetChildNodes += 1
                            objChildNode.Checked = IIf(blnCheck = True, True, False)
                        End If
                    End If
                    objChildNode = objChildNode.NextNode
                Loop
            Else
                ' A direct child with no children is set and counted once.
                If objSubNode.Checked Or Not objSubNode.Checked Then
                    If objSubNode.Checked <> IIf(blnCheck = True, True, False) Then SetChildNodes += 1
                    objSubNode.Checked = IIf(blnCheck = True, True, False)
                End If
            End If
            objSubNode = objSubNode.NextNode
        Loop

    End Function

    ''' <summary>
    ''' Propagates a mouse click on a node's tick in the same way as the key handler, except that it
    ''' uses the node's current state. When the preceding key press set the skip flag, this one
    ''' click is skipped and the flag cleared. Clicking a "Report" node only focuses the tree and
    ''' selects that node.
    ''' </summary>
    Private Sub trvDomains_NodeMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles trvDomains.NodeMouseClick

        Dim ANode As TreeNode

        'check if treview key was pressed
        ANode = e.Node

        ' One-shot: the flag is cleared here, so only the first click after such a key is skipped.
        If isKeyboardInputForSelectionIgnored Then
            isKeyboardInputForSelectionIgnored = False
            Exit Sub
        End If

        If ANode.ImageKey <> "Report" Then
            If ANode.GetNodeCount(False) = 0 Then
                SetParentNode(ANode)
            Else
                SetChildNodes(ANode, CBool(ANode.Checked))
                If Not ANode.Parent Is Nothing Then
                    SetParentNode(ANode)
                End If
            End If
        Else
            'make sure that report node is not selected
            trvDomains.Focus()
            trvDomains.SelectedNode = ANode
        End If

    End Sub


    ''' <summary>
    ''' Adds every ticked node in the tree to slDomain. Root nodes are checked here and again at the
    ''' start of SearchSubNodes, and the ContainsKey guard in AddSelecetedPermisisonstoList keeps
    ''' them from being added twice.
    ''' </summary>
    Public Sub CollectSelectedNodes()
        Dim objNode As TreeNode

        For Each objNode In trvDomains.Nodes
            If objNode.Checked Then
                AddSelecetedPermisisonstoList(objNode)
            End If
            SearchSubNodes(objNode)
        Next
    End Sub

    ''' <summary>
    ''' Depth-first walk that adds each ticked node to slDomain. Child nodes are checked in the loop
    ''' and again at the start of the recursive call, which relies on the same duplicate guard. A
    ''' failure anywhere in the subtree is logged and ends the walk for that branch.
    ''' </summary>
    Public Sub SearchSubNodes(ByRef PresentNode As TreeNode)

        Dim tmpNode As TreeNode
        Try
            If PresentNode.Checked Then
                AddSelecetedPermisisonstoList(PresentNode)
            End If
            If PresentNode.Nodes.Count > 0 Then
                For Each tmpNode In PresentNode.Nodes
                    If tmpNode.Checked Then
                        AddSelecetedPermisisonstoList(tmpNode)
                    End If
                    SearchSubNodes(tmpNode)
                Next

            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SearchSubNode")
        End Try

    End Sub

    ''' <summary>
    ''' Records a ticked node in slDomain when its tag starts with DOM_ITEM and its text is not
    ''' already a key. The value is the parent's text, or an empty string for a root node. A node
    ''' whose tag cannot be read as a string is logged and skipped.
    ''' </summary>
    Public Sub AddSelecetedPermisisonstoList(ByVal CurrentNode As TreeNode)

        Dim NodeItem As String = String.Empty
        Dim strParentNodeName As String = String.Empty
        Dim strCheckedNodeName As String = String.Empty

        Try
            NodeItem = CStr(CurrentNode.Tag)
            If CurrentNode.Parent IsNot Nothing Then
                strParentNodeName = CurrentNode.Parent.Text
            End If
            strCheckedNodeName = CurrentNode.Text

            ' The first entry wins: a later node with the same text keeps the parent value already
            ' stored.
            If NodeItem.StartsWith(DOM_ITEM) AndAlso (Not Me.slDomain.ContainsKey(strCheckedNodeName)) Then
                slDomain.Add(strCheckedNodeName, strParentNodeName)
            End If

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddSelecetedPermisisonstoList")
        End Try

    End Sub
    ''' <summary>
    ''' Runs the "AllDomains" process. It validates, reads credentials, confirms the forest through
    ''' Forest.GetForest, resolves the domain controller, collects the domain list and stores or
    ''' refreshes the profile. It then saves every collected domain through LoadAllCollectedDomains
    ''' without showing the tree. Exceptions are shown over the Updater UI and logged.
    ''' </summary>
    Public Sub ConnectToDCWithUpdaterForAllDomains()
        Dim blnDomainController As Boolean = False
        Dim blnConnectas As Boolean = False
        Dim blnStoreApplet As Boolean = False
        Dim strPassword As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim strDC As String = String.Empty

        Try
            ' Status updates are posted directly here, with no thread marshalling.
            Call Updater.OnProcessStatusUpdate("Initializing connection...")
            Call Updater.OnProcessStatusUpdate("Validating connection details ...")

            If ValidateConnectionDetails() Then

                strDC = txtDomainName.Text

                If chkConnectas.Checked = True Then
                    blnConnectas = True
                    strUserName = My.User.Name
                Else
                    blnConnectas = False
                    strUserName = cboUserName.Text.Trim.ToString
                End If

                If chkStoreApplet.Checked = True Then
                    blnStoreApplet = True
                Else
                    blnStoreApplet = False
                End If


                If blnConnectas = True Then
                    strPassword = CredentialCache.DefaultNetworkCredentials.Password
                Else
                    strPassword = txtPassword.Text
                End If

                Dim dCtx As DirectoryContext
                'Get forest using directory context
                If blnConnectas Then
                    dCtx = New DirectoryContext(DirectoryContextType.Forest, strDC)
                Else
                    dCtx = New DirectoryContext(DirectoryContextType.Forest, strDC, strUserName, strPassword)
                End If
                ' Throws for an unreachable forest or refused credentials, which sends control to
                ' the Catch before any domain is saved.
                Dim fstCurrForest As Forest = Forest.GetForest(dCtx)
                Dim strDomController As String = String.Empty
                ' A leading "\\" is stripped, as in ConnectToDCWithUpdater, before the controller
                ' name is passed to GetADDomainListUsingForestName.
                strDomController = GetPDCName(strDC, Nothing, Nothing, Nothing)
                If Not String.IsNullOrEmpty(strDomController) Then
                    strDomController = strDomController.Replace("\\", "").Trim
                End If
                slCollectedDomain = ADConnectionManager.GetADDomainListUsingForestName(strDomController, _
                False, strDC, strUserName, strPassword, blnConnectas, Updater.UpdaterUI)
                If blnStoreApplet Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                Else

                    If ProfileManagment.IsProfileExists(strUserName) Then
                        ProfileManagment.AddProfile(strUserName, strPassword)
                    End If

                End If

                ' Each domain is saved under the user resolved above, which is the logged-on user
                ' in current-user mode.
                Call LoadAllCollectedDomains(slCollectedDomain, strUserName)

            End If
        Catch ex As Exception
            Call MessageBox.Show(Updater.UpdaterUI, ex.Message, "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToDcWithUpdaterForAllDomains")
        End Try


    End Sub

    ''' <summary>
    ''' Logs the DNS server addresses of each network interface whose status is Up. It then resolves
    ''' the target's domain controller through GetPDCName and logs the first IP address that DNS
    ''' returns for it. Any failure, including an empty address list, is logged and swallowed, so
    ''' callers always continue.
    ''' </summary>
    Public Sub GetDNSEntries(ByVal strTargetDNS As String)
        Dim netInterfaces() As NetworkInterface
        Dim hostEntry As IPHostEntry
        Dim strDomController As String


        Try

            netInterfaces = NetworkInterface.GetAllNetworkInterfaces()
            Call WriteToLog(0, "DNS Entries in current machine " & Environment.MachineName & " is: ", MODULE_NAME, "ConnectToDcWithUpdater")
            For Each netInterface As NetworkInterface In netInterfaces

                ' Interfaces that are down are skipped, because their DNS settings do not affect
                ' resolution.
                If netInterface.OperationalStatus = OperationalStatus.Up Then
                    Dim iPInterface As IPInterfaceProperties = netInterface.GetIPProperties
                    Dim DNS As IPAddressCollection = iPInterface.DnsAddresses

                    Call WriteToLog(0, "Network Adapter Name: " & netInterface.Name, MODULE_NAME, "ConnectToDcWithUpdater")
                    For Dominum As Int32 = 0 To DNS.Count - 1
                        Call WriteToLog(0, "DNS Server Address: " & DNS.Item(Dominum).ToString, MODULE_NAME, "ConnectToDcWithUpdater")
                    Next
                End If
            Next

            ' A leading "\\" is stripped before the name is resolved, as host-name lookup needs
            ' the bare name.
            strDomController = GetPDCName(strTargetDNS, Nothing, Nothing, Nothing)
            If Not String.IsNullOrEmpty(strDomController) And strDomController.Contains("\\") Then
                strDomController = strDomController.Replace("\\", "").Trim
            End If
            hostEntry = Dns.GetHostByName(strDomController)

            ' Only the first address of the resolved host is logged, even when several are
            ' returned.
            Call WriteToLog(0, "DNS Address of " & strTargetDNS & " is: " & hostEntry.AddressList(0).ToString, MODULE_NAME, "ConnectToDcWithUpdater")

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetDNSEntries")
        End Try

    End Sub


    'Check the given service is started in a particular machine.
    Public Sub IsServiceEnabled(ByVal strMachineName As String, ByVal strUserName As String, ByVal strPassword As String)

        ' These are the WMI impersonate (3) and packet-privacy (6) levels, applied to the service
        ' connection below.
        Dim iWMIImpersonate As Integer = 3
        Dim iWMIAuthenticate As Integer = 6
        Dim objItem As Object
        Dim objSWbemLocator As Object
        Dim objSWbemService As Object
        Dim ObjectSet As Object
        ' Despite its name, the method returns nothing and only logs whether the "Browser" service
        ' is started on the target machine, queried through WMI scripting over root\cimv2.
        objSWbemLocator = CreateObject("WbemScripting.SWbemLocator")
        Dim strDCName As String = String.Empty
        Try
            Dim strDomainName As String
            ' For the local machine, the machine name is used as given, which is how
            ' ConnectToDCWithUpdater calls it with empty credentials. For any other name, the
            ' domain controller is resolved through GetPDCName with the leading "\\" removed.
            If String.Compare(Environment.MachineName, strMachineName, True) = 0 Then
                strDCName = strMachineName

            Else
                strDomainName = GetPDCName(strMachineName, Nothing, Nothing, Nothing)
                If Not String.IsNullOrEmpty(strDomainName) And strDomainName.Contains("\\") Then
                    strDCName = strDomainName.Replace("\\", "").Trim
                End If
            End If


            objSWbemService = objSWbemLocator.ConnectServer(strDCName, "root\cimv2", strUserName, strPassword)

            ' All services are enumerated and the loop stops at the first one named "Browser"; if
            ' there is none, nothing is logged.
            ObjectSet = objSWbemService.ExecQuery("Select * from Win32_Service")

            objSWbemService.Security_.ImpersonationLevel = iWMIImpersonate
            objSWbemService.Security_.AuthenticationLevel = iWMIAuthenticate

            For Each objItem In ObjectSet
                If objItem.Name = "Browser" Then

                    Call WriteToLog(0, "Is " + objItem.DisplayName & " service started in " + strDCName + " machine: " + objItem.Started.ToString, MODULE_NAME, "IsServiceEnabled")

                    Exit For
                End If
            Next

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsServiceEnabled")
        End Try

    End Sub

    ''' <summary>
    ''' Logs whether the Windows firewall is on for each profile type that is currently active, read
    ''' through the HNetCfg.FwPolicy2 COM object. Failures, such as the object being unavailable,
    ''' are logged and swallowed.
    ''' </summary>
    Public Sub GetFireWallSettingsOfCurrentMachine()

        Dim objFireWallPolicy As Object
        Dim objFireWallProfileTypes As Object
        Try
            objFireWallPolicy = CreateObject("HNetCfg.FwPolicy2")
            ' CurrentProfileTypes is a bit mask of active profiles: 1 is domain, 2 is private and
            ' 4 is public. For example, a mask of 5 logs the domain and public profiles only.
            objFireWallProfileTypes = objFireWallPolicy.CurrentProfileTypes
            Call WriteToLog(0, "Firewall settings in current machine.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
            If (objFireWallProfileTypes And 1) Then
                If (objFireWallPolicy.FirewallEnabled(1) = True) Then
                    Call WriteToLog(0, "Firewall is ON on domain profile.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
                Else
                    Call WriteToLog(0, "Firewall is OFF on domain profile.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
                End If
            End If
            If (objFireWallProfileTypes And 2) Then

                If (objFireWallPolicy.FirewallEnabled(2) = True) Then
                    Call WriteToLog(0, "Firewall is ON on private profile.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")

                Else
                    Call WriteToLog(0, "Firewall is OFF on private profile.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
                End If

            End If

            ' Each profile bit is tested on its own, so several active profiles each get their own
            ' log line.
            If (objFireWallProfileTypes And 4) Then

                If (objFireWallPolicy.FirewallEnabled(4) = True) Then
                    Call WriteToLog(0, "Firewall is ON on public profile.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
                Else
                    Call WriteToLog(0, "Firewall is OFF on public profile.", MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetFireWallSettingsOfCurrentMachine")
        End Try
    End Sub

#End Region

End Class
