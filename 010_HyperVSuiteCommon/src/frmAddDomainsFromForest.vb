' Connects to an Active Directory forest, lists its domains in a checkable tree, loads each
' domain's hosts on demand and, on OK, saves either the checked hosts or every domain of the
' forest through ADConnectionManager. Credentials come either from the current Windows user or
' from a user name picked in cboUserName. That name's password is filled from ProfileManagment or,
' in edit mode, from ADConnectionManager.ForestTempProfileTable. Long work runs through the
' Updater: buttons and tree events call StartProcess with a name, and Updater_ProcessStart
' dispatches that name to a connect or host-loading method. mCollectDict carries the domain list
' from the connect methods to the tree builders, mCurrentNode tells the host loader which domain
' node to fill, and mCollectUsers gathers checked hosts for cmdOK_Click.
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System
Imports System.IO
Imports System.Data
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports Pelvera.Windows.Application.UI
#Region " Class frmAddDomainsFromForest "
Public Class frmAddDomainsFromForest
#Region "Wizard Mode Enumaration"
    ''' <summary>
    ''' Create and Edit carry the values 0 and 1; the edit-mode checks below compare
    ''' ConnectInfo.OperationMode with the literal 1.
    ''' </summary>
    Enum Mode
        Create = 0
        Edit = 1
    End Enum
#End Region
#Region "Class Level Constants"
    ''' <summary>
    ''' Shown in lblDescription when the form loads.
    ''' </summary>
    Public Const DESCRIPTION As String = "Specify a forest name. The forest name will be used to retrieve domains present" _
                                      & " in the forest. Clear the 'Log on using current user' checkbox to specify alternate" _
                                      & " credentials for Connecting to the forest. Expand the domains in Domain in forest treeview to retrieve the host present in the domains."
    ''' <summary>
    ''' Passed as the module argument of the WriteToLog calls in this form, except AddNodesForAD,
    ''' which logs under "mGlob".
    ''' </summary>
    Public Const MODULE_NAME As String = "SELLETOHyperV-Main-frmAddDomainsFromForest"
#End Region
#Region "Variable Declaration"
    ''' <summary>
    ''' StartProcess raises ProcessStart, which Updater_ProcessStart handles; the worker methods
    ''' report progress text through OnProcessStatusUpdate and use UpdaterUI as the owner window for
    ''' ADConnectionManager calls and message boxes.
    ''' </summary>
    Private WithEvents Updater As New ProcessStatusUpdater(False)
    ''' <summary>
    ''' Tag given to host nodes by AddNodesForAD; domain nodes and placeholders carry other tags.
    ''' </summary>
    Public Const DOM_ITEM As String = "DomItem"
    Public Const FOREST_ITEM As String = "ForestItem"
    ''' <summary>
    ''' Backs OperationMode; the edit-mode checks in this form read ConnectInfo.OperationMode
    ''' instead of this field.
    ''' </summary>
    Private mOperationMode As Integer
    ''' <summary>
    ''' Grid supplied through HideGrid; AddNewRowToGrid writes into its first three cells, so it
    ''' must be set and have at least three columns before that call.
    ''' </summary>
    Private mHideGrid As DataGridView
    ''' <summary>
    ''' When non-null with OperationMode 1, Load puts the form in edit mode: forest name filled from
    ''' DCName and shown read-only, and stored credentials restored.
    ''' </summary>
    Private mConnectInfo As ForestConnectSelInfo
    Private mCleanup As Boolean = False
    ''' <summary>
    ''' Set by trvDomains_KeyDown from IgnoreKeyboardInputForNodeSelection; the next AfterExpand or
    ''' NodeMouseClick clears it and skips its own work once.
    ''' </summary>
    Private BlockKey As Boolean
    ''' <summary>
    ''' Host name to the text of its parent node, filled from checked host nodes by
    ''' CollectSelectedNodes; keys are unique, so a host name seen under two domains keeps the first
    ''' domain.
    ''' </summary>
    Private mCollectUsers As New Dictionary(Of String, String)
    ''' <summary>
    ''' Result of ADConnectionManager.GetADDomainListUsingForestName: each key becomes a root domain
    ''' node, and the value is shown in the group title and copied into CurrentForest.
    ''' </summary>
    Private mCollectDict As New Dictionary(Of String, String)
    Private mCurrentForest As String = String.Empty
    ''' <summary>
    ''' Progress dialog used by PrepareReport, which needs it assigned before it runs.
    ''' </summary>
    Private WithEvents objProcessingDlg As ReportLoadingDialog
    Private _mClientWndHandle As Integer
    ''' <summary>
    ''' Domain node last expanded or clicked; CollectHostFromDomain fills this node, so it has to be
    ''' set before the "LoadHost" process starts.
    ''' </summary>
    Private mCurrentNode As TreeNode
#Region "Property Declaration"
    Public Property mClientWndHandle() As Integer
        Get
            Return _mClientWndHandle
        End Get
        Set(ByVal Value As Integer)
            _mClientWndHandle = Value
        End Set
    End Property
    ''' <summary>
    ''' Set from mCollectDict values while domains are loaded or saved; cmdOK_Click saves host
    ''' entries under the value it holds at that moment.
    ''' </summary>
    Public Property CurrentForest() As String
        Get
            Return mCurrentForest
        End Get
        Set(ByVal value As String)
            mCurrentForest = value
        End Set
    End Property
    ''' <summary>
    ''' Passed as the first argument of ADConnectionManager.GetADDomainListUsingContextFromForest in
    ''' cmkOK_Click.
    ''' </summary>
    Public Property Cleanup() As Boolean
        Get
            Return mCleanup
        End Get
        Set(ByVal value As Boolean)
            mCleanup = value
        End Set
    End Property
    Public Property ConnectInfo() As ForestConnectSelInfo
        Get
            Return mConnectInfo
        End Get
        Set(ByVal value As ForestConnectSelInfo)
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
#End Region
#End Region
#Region "Form Level Methods"
    ''' <summary>
    ''' Order matters: LoadExistingProfiles selects a user, which raises
    ''' cboUserName_SelectedIndexChanged and fills the password. The direct call to
    ''' chkConnectas_CheckedChanged then matches the enabled state of the credential controls to the
    ''' checkbox's initial value. Edit mode runs last so its values override these defaults.
    ''' </summary>
    Private Sub frmAddDomainsFromForest_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.lblDescription.Text = DESCRIPTION
        Me.lblDescription.TextAlign = ContentAlignment.MiddleLeft
        Call LoadExistingProfiles()
        Call chkConnectas_CheckedChanged(sender, New System.EventArgs)
        ' The store option starts checked and keeps its value even while disabled in current-user
        ' mode, which ConnectToDCWithProcess allows for.
        chkStoreApplet.Checked = True
        If ConnectInfo IsNot Nothing Then
            If ConnectInfo.OperationMode = 1 Then
                Call MakeEditSelection()
            End If
        End If
    End Sub
#End Region
#Region "Connect Dialog Specific Methods"
    ''' <summary>
    ''' Fills the user combo from ProfileManagment.GetProfiles, makes sure the current user's name
    ''' is in the list, and selects it. Failures are logged and leave the combo as far as it got.
    ''' </summary>
    Public Sub LoadExistingProfiles()
        Dim retVal As Integer
        Dim retCol As List(Of String) = New List(Of String)
        retVal = 0
        Try
            Me.cboUserName.Items.Clear()
            retCol = ProfileManagment.GetProfiles()
            Me.cboUserName.Items.AddRange(retCol.ToArray)
            If Me.cboUserName.Items.Count > 0 Then
                If ISEmpty(My.User.Name) Then
                    retVal = Me.cboUserName.FindStringExact(Environment.UserDomainName & "\" & Environment.UserName)
                Else
                    retVal = Me.cboUserName.FindStringExact(My.User.Name)
                End If
                If retVal = -1 Then
                    If ISEmpty(My.User.Name) Then
                        Me.cboUserName.Items.Add(Environment.UserDomainName & "\" & Environment.UserName)
                    Else
                        Me.cboUserName.Items.Add(My.User.Name)
                    End If
                End If
            Else
                If ISEmpty(My.User.Name) Then
                    Me.cboUserName.Items.Add(Environment.UserDomainName & "\" & Environment.UserName)
                Else
                    Me.cboUserName.Items.Add(My.User.Name)
                End If
            End If
            If Me.cboUserName.Items.Count > 0 Then
                Dim i As Integer = 0
                If ISEmpty(My.User.Name) Then
                    i = Me.cboUserName.FindStringExact(Environment.UserDomainName & "\" & Environment.UserName)
                Else
                    i = Me.cboUserName.FindStringExact(My.User.Name)
                End If
                ' Setting SelectedIndex raises SelectedIndexChanged, which loads the stored
                ' password for the selected name.
                Me.cboUserName.SelectedIndex = i
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadExistingProfiles")
        End Try
    End Sub
    ''' <summary>
    ''' Lists the names the WinNT: provider returns as its children after a prompt item at index 0,
    ''' so a caller must treat index 0 as no selection. Each child entry is disposed as soon as its
    ''' name is read, and the root entry is disposed in Finally even when enumeration throws.
    ''' </summary>
    Public Sub LoadDomains(ByRef objCombo As ComboBox)
        Dim objDomain As DirectoryServices.DirectoryEntry
        Try
            objCombo.Items.Clear()
            objCombo.Items.Add("------SELECT A DOMAIN------")
            objDomain = New DirectoryServices.DirectoryEntry("WinNT:")
            Dim objChild As DirectoryServices.DirectoryEntry
            For Each objChild In objDomain.Children
                If Not String.IsNullOrEmpty(objChild.Name.ToString()) Then
                    objCombo.Items.Add(objChild.Name)
                End If
                objChild.Dispose()
            Next
            If objCombo.Items.Count > 0 Then
                objCombo.SelectedIndex = 0
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadDomains")
        Finally
            If objDomain IsNot Nothing Then objDomain.Dispose()
            objDomain = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Same layout as LoadDomains from a supplied list: prompt at index 0, then each non-empty name
    ''' in list order. A Nothing list throws inside the loop; the error is logged and only the
    ''' prompt remains.
    ''' </summary>
    Public Sub LoadDomainControllers(ByRef objCombo As ComboBox, ByVal Dclist As List(Of String))
        Try
            objCombo.Items.Clear()
            objCombo.Items.Add("---SELECT A DOMAIN CONTROLLER---")
            For Each dc As String In Dclist
                If Not String.IsNullOrEmpty(dc) Then
                    objCombo.Items.Add(dc)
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
    ''' <summary>
    ''' Checked means log on as the current user, so the user, password and store controls are
    ''' disabled; the connect methods then take the user from My.User.Name and the password from the
    ''' default network credentials instead.
    ''' </summary>
    Private Sub chkConnectas_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConnectas.CheckedChanged
        Try
            cboUserName.Enabled = IIf(chkConnectas.Checked, False, True)
            txtPassword.Enabled = IIf(chkConnectas.Checked, False, True)
            chkStoreApplet.Enabled = IIf(chkConnectas.Checked, False, True)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkConnectas_CheckedChanged")
        End Try
    End Sub
#End Region
#Region "DirectoryContext"
    ''' <summary>
    ''' Validates, then opens the forest with a DirectoryContext built from the current user or the
    ''' typed credentials. Forest.GetForest throws when the forest can't be reached or the
    ''' credentials are refused; the Catch logs it and the dialog stays open. After the domain list
    ''' is fetched, credentials are stored as a profile when the store box is checked, and an
    ''' existing profile is refreshed even when it isn't.
    ''' </summary>
    Private Sub cmkOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ConnectusingCurrent As Boolean = False
        Dim UserName As String = String.Empty
        Dim StoreCreds As Boolean = False
        Dim StoreLocally As Boolean = False
        Dim Pwd As String = String.Empty
        Try
            If ValidateConnectionDetails() Then
                Dim currDC As String = String.Empty
                currDC = txtDomainName.Text
                If chkConnectas.Checked Then
                    ConnectusingCurrent = True
                    UserName = My.User.Name
                Else
                    ConnectusingCurrent = False
                    UserName = cboUserName.Text.Trim.ToString
                End If
                If chkStoreApplet.Checked Then
                    StoreCreds = True
                Else
                    StoreCreds = False
                End If
                If ConnectusingCurrent Then
                    Pwd = Net.CredentialCache.DefaultNetworkCredentials.Password
                Else
                    Pwd = txtPassword.Text
                End If
                Dim dc As DirectoryContext
                If ConnectusingCurrent Then
                    dc = New DirectoryContext(DirectoryContextType.Forest, currDC)
                Else
                    dc = New DirectoryContext(DirectoryContextType.Forest, currDC, UserName, Pwd)
                End If
                ' The Forest object itself isn't read; the call matters because it fails before
                ' anything is saved.
                Dim frst As Forest = Forest.GetForest(dc)
                Call ADConnectionManager.GetADDomainListUsingContextFromForest(Cleanup, False, currDC, UserName, Pwd, False)
                If StoreCreds Then
                    Call ProfileManagment.AddProfile(UserName, Pwd)
                Else
                    If ProfileManagment.IsProfileExists(UserName) Then
                        Call ProfileManagment.AddProfile(UserName, Pwd)
                    End If
                End If
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmkOK_Click")
        End Try
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' The password box is cleared first so a name without stored credentials never keeps the
    ''' previous user's password. A saved profile wins; otherwise, only in edit mode, the
    ''' ForestTempProfileTable row whose primary key equals ConnectInfo.DCName supplies the password
    ''' from its third column.
    ''' </summary>
    Private Sub cboUserName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboUserName.SelectedIndexChanged
        Dim foundRow As DataRow
        Try
            If cboUserName.Items.Count > 0 Then
                txtPassword.Clear()
                If Not String.IsNullOrEmpty(cboUserName.Text.ToString()) Then
                    If ProfileManagment.IsProfileExists(cboUserName.Text.ToString) Then
                        txtPassword.Text = ProfileManagment.GetPasswordForProfile(cboUserName.Text.ToString)
                    Else
                        If ADConnectionManager.ForestTempProfileTable.Rows.Count > 0 Then
                            foundRow = Nothing
                            If ConnectInfo IsNot Nothing Then
                                If ConnectInfo.OperationMode = 1 Then
                                    foundRow = ADConnectionManager.ForestTempProfileTable.Rows.Find(ConnectInfo.DCName)
                                End If
                            End If
                            If foundRow IsNot Nothing Then
                                txtPassword.Text = foundRow(2).ToString
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboUserName_SelectedIndexChanged")
        End Try
    End Sub
    ''' <summary>
    ''' Two-stage check: a non-blank forest name, then the credential rules of
    ''' ValidateContextDetails. Each failure shows a tip balloon on the offending control and
    ''' returns False, so callers simply skip their work.
    ''' </summary>
    Private Function ValidateConnectionDetails() As Boolean
        Dim retVal As Boolean = False
        Try
            If String.IsNullOrEmpty(txtDomainName.Text.Trim.ToString) Then
                Call ShowTip(StatusTip, "Enter a forest name.", txtDomainName, ProductMsgCaption, ToolTipIcon.Info)
                Return False
            Else
                retVal = True
            End If
            If ValidateContextDetails() Then
                retVal = True
            Else
                retVal = False
                Exit Function
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateConnectionDetails")
        End Try
        Return retVal
    End Function
    Public Function ValidateContextDetails() As Boolean
        Dim retVal As Boolean = False
        Try
            If Not chkConnectas.Checked Then
                If String.IsNullOrEmpty(cboUserName.Text.Trim.ToString) Then
                    Call ShowTip(StatusTip, "Enter a valid user name in domain\username format.", cboUserName, ProductMsgCaption, ToolTipIcon.Info)
                    retVal = False
                    Exit Function
                Else
                    If IsValidAccountName(cboUserName.Text.Trim.ToString) Then
                        retVal = True
                        ' A password of only spaces fails here.
                        If String.IsNullOrEmpty(txtPassword.Text.Trim.ToString) Then
                            Call ShowTip(StatusTip, "Password field cannot be empty.", txtPassword, ProductMsgCaption, ToolTipIcon.Info)
                            retVal = False
                            Exit Function
                        Else
                            retVal = True
                        End If
                    Else
                        retVal = False
                        Call ShowTip(StatusTip, "Enter a valid user name in domain\username format.", cboUserName, ProductMsgCaption, ToolTipIcon.Info)
                        Exit Function
                    End If
                End If
            Else
                retVal = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateContextDetails")
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Makes sure the settings file exists: when strFilePath is absent it writes an empty DataSet
    ''' named CONNECTIONPROFILE there, and an existing file is left as it is. Returns True in both
    ''' cases and False when writing throws, which makes ConnectToDCWithUpdaterUU stop before
    ''' saving. Only strFilePath is read.
    ''' </summary>
    Private Function CheckandCreateForestConnectionSettings(ByVal strFilePath As String, ByVal strDC As String, ByVal adMode As Integer, ByVal blnConnectStatus As Boolean, _
                                          ByVal strUserName As String, ByVal blnSaveinPM As Boolean, ByVal strConnectStatus As String) As Boolean
        Dim retVal As Boolean
        Dim ds As New DataSet("CONNECTIONPROFILE")
        retVal = False
        Try
            If Not File.Exists(strFilePath) Then
                ds.WriteXml(strFilePath)
                retVal = True
            Else
                retVal = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckandCreateForestConnectionSettings")
        Finally
            ds = Nothing
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Needs a non-null ConnectInfo, which Load checks before calling. bCred stays False, so
    ''' lblDomainName is disabled whenever edit mode is applied.
    ''' </summary>
    Public Sub MakeEditSelection()
        Dim bCred As Boolean = False
        Try
            If ConnectInfo.OperationMode = 1 Then
                txtDomainName.Text = ConnectInfo.DCName
                txtDomainName.ReadOnly = True
                If bCred Then
                    InvalidateEditSelection(True)
                Else
                    InvalidateEditSelection(False)
                End If
                ' Unchecking chkConnectas raises its CheckedChanged handler, which re-enables the
                ' credential controls before the user name, store option and password are
                ' restored.
                If ConnectInfo.Connect = False Then
                    chkConnectas.Checked = False
                    cboUserName.Text = ConnectInfo.UserName
                    chkStoreApplet.Checked = ConnectInfo.StoreApplet
                    ' Runs after cboUserName.Text is set because the password lookup goes by that
                    ' user name.
                    Call LoadEditPassword()
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeEditSelection")
        End Try
    End Sub
    ''' <summary>
    ''' Rows.Add returns the index of the new row, which then addresses cells 0, 1 and 2 for domain,
    ''' user and password. With HideGrid unset the null reference is caught and logged and nothing
    ''' is added.
    ''' </summary>
    Public Sub AddNewRowToGrid(ByVal DomainName As String, ByVal UserName As String, ByVal Password As String)
        Dim nCurr As Integer = 0
        Try
            nCurr = mHideGrid.Rows.Count
            nCurr = mHideGrid.Rows.Add()
            mHideGrid.Rows(nCurr).Cells(0).Value = DomainName
            mHideGrid.Rows(nCurr).Cells(1).Value = UserName
            mHideGrid.Rows(nCurr).Cells(2).Value = Password
            mHideGrid.Update()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddNewRowToGrid")
        End Try
    End Sub
    ''' <summary>
    ''' Handler for the "MakeConnection" process. After validation it checks that the forest opens
    ''' with the chosen credentials, takes the name GetPDCName returns for the forest, and asks
    ''' ADConnectionManager for the forest's domains, storing them in mCollectDict. Errors are shown
    ''' in a message box as well as logged.
    ''' </summary>
    Public Sub ConnectToDCWithUpdater()
        Dim ConnectusingCurrent As Boolean = False
        Dim UserName As String = String.Empty
        Dim StoreCreds As Boolean = False
        Dim Pwd As String = String.Empty
        Dim currDC As String = String.Empty
        Dim isConnected As Boolean = False
        Dim retVal As String
        Try
            Updater.OnProcessStatusUpdate("Initializing connection...")
            Updater.OnProcessStatusUpdate("Validating connection details ...")
            If ValidateConnectionDetails() Then
                'Enumerate all domains present in the forest.
                currDC = String.Empty
                retVal = String.Empty
                currDC = txtDomainName.Text
                If chkConnectas.Checked Then
                    ConnectusingCurrent = True
                    UserName = My.User.Name
                Else
                    ConnectusingCurrent = False
                    UserName = cboUserName.Text.Trim.ToString
                End If
                If chkStoreApplet.Checked Then
                    StoreCreds = True
                Else
                    StoreCreds = False
                End If
                If ConnectusingCurrent Then
                    Pwd = Net.CredentialCache.DefaultNetworkCredentials.Password
                Else
                    Pwd = txtPassword.Text
                End If
                Dim dc As DirectoryContext
                If ConnectusingCurrent Then
                    dc = New DirectoryContext(DirectoryContextType.Forest, currDC)
                Else
                    dc = New DirectoryContext(DirectoryContextType.Forest, currDC, UserName, Pwd)
                End If
                Dim frst As Forest = Forest.GetForest(dc)
                retVal = GetPDCName(currDC, Nothing, Nothing, Nothing)
                ' Removes every double backslash, so a UNC-style "\\DC01.example.local" becomes
                ' "DC01.example.local"; a null or empty result is passed on unchanged.
                If Not String.IsNullOrEmpty(retVal) Then retVal = retVal.Replace("\\", "").Trim
                ' The returned dictionary replaces mCollectDict entirely, so domains from an
                ' earlier forest don't linger in the next tree.
                mCollectDict = ADConnectionManager.GetADDomainListUsingForestName(retVal, False, currDC, UserName, Pwd, ConnectusingCurrent, Updater.UpdaterUI)
                If StoreCreds Then
                    Call ProfileManagment.AddProfile(UserName, Pwd)
                Else
                    If ProfileManagment.IsProfileExists(UserName) Then
                        Call ProfileManagment.AddProfile(UserName, Pwd)
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, ProductMsgCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToDcWithUpdater")
        End Try
    End Sub
    ''' <summary>
    ''' Handler for "LoadHost": fills mCurrentNode, the domain node just expanded or clicked, with
    ''' its hosts. ADConnectionManager.GetADComputersInDomain1 is called with the tree and node
    ''' first, then AddNodesForAD rebuilds the node's children from the stored server table.
    ''' </summary>
    Public Sub CollectHostFromDomain()
        Dim HostExits As Boolean
        Dim ConnectusingKnown As Boolean = False
        Dim UserName As String = String.Empty
        Dim StoreCreds As Boolean = False
        Dim Pwd As String = String.Empty
        Dim currDomain As String
        Dim checkBoxState As Boolean = False
        Try
            currDomain = mCurrentNode.Text
            If chkConnectas.Checked Then
                ConnectusingKnown = True
                UserName = My.User.Name
            Else
                ConnectusingKnown = False
                UserName = cboUserName.Text.Trim.ToString
            End If
            If chkConnectas.Checked Then
                If ISEmpty(UserName) Then
                    UserName = Environment.UserDomainName & "\" & Environment.UserName
                End If
            End If
            If chkStoreApplet.Checked Then
                StoreCreds = True
            Else
                StoreCreds = False
            End If
            If ConnectusingKnown Then
                Pwd = Net.CredentialCache.DefaultNetworkCredentials.Password
            Else
                Pwd = txtPassword.Text
            End If
            Updater.OnProcessStatusUpdate("Collecting host list for '" + currDomain + "' Domain...")
            Call ADConnectionManager.GetADComputersInDomain1(UserName, Pwd, ConnectusingKnown, trvDomains, mCurrentNode, False, False, currDomain, True)
            ' Passing the domain node's Checked state makes every new host start checked or
            ' unchecked along with its domain.
            Call AddNodesForAD(mCurrentNode, currDomain, HostExits, mCurrentNode.Checked)
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CollectHostFromDomain")
        End Try
    End Sub
    ''' <summary>
    ''' Replaces ATTree's children with one node per host row stored for strDomainName.
    ''' BackEndDatabase 0 reads tblADServers through ADODB from the HyperVMain.lst file under
    ''' CurrentPath; any other value reads the prefixed MainDBtblADServers table from the SQL
    ''' database. blnHostExist becomes True once a row is read and is not set to False here, so
    ''' callers set its starting value.
    ''' </summary>
    Public Function AddNodesForAD(ByRef ATTree As TreeNode, ByRef strDomainName As String, ByRef blnHostExist As Boolean, ByVal isChecked As Boolean) As Object
        Dim bRet As Boolean = False
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim blnRecordsetOpened As Boolean = False
        Dim strDomain As String
        Dim objTree As TreeNode = ATTree
        Try
            strDomain = strDomainName
            ' Clearing also removes the "FirstNode" placeholder, so later expansions of this node
            ' no longer pass the placeholder test and don't reload; a domain with no stored hosts
            ' ends up with no children.
            objTree.Nodes.Clear()
            If ADConnectionManager.BackEndDatabase = 0 Then
                objConn = CreateObject("ADODB.Connection")
                objRs = CreateObject("ADODB.Recordset")
                bRet = OpenConnection(objConn, CurrentPath("HyperVMain.lst", True))
            Else
                bRet = OpenDBConnectionEx(objConn, ADConnectionManager.GetSQLDBName)
            End If
            If bRet = True Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' Single quotes in the domain name are doubled for the SQL literal, so ab'c
                    ' becomes ab''c in the WHERE clause.
                    blnRecordsetOpened = OpenRecordSet(objRs, "Select distinct * from tblADServers where DomainName='" & Replace(strDomain, "'", "''") & "'", objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                Else
                    blnRecordsetOpened = OpenRecordsetEx(objConn, objRs, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers] where DomainName='" & Replace(strDomain, "'", "''") & "'")
                End If
                If blnRecordsetOpened Then
                    While Not objRs.EOF
                        Dim strHostName As String = CStr(objRs("Host Name").value)
                        ' Both branches tag host nodes with DOM_ITEM. That tag decides whether
                        ' AddSelecetedPermisisonstoList picks the host up on OK. BeginInvoke
                        ' returns at once, so nodes may appear after this loop and the Finally
                        ' have run. strHostName is declared inside the loop, so each queued
                        ' delegate keeps its own name.
                        If trvDomains.InvokeRequired Then
                            trvDomains.BeginInvoke(New MethodInvoker(Sub()
                                                                         objTree.Nodes.Add(strHostName, strHostName).Tag = DOM_ITEM
                                                                         objTree.Nodes(strHostName).Checked = isChecked
                                                                     End Sub))
                        Else
                            objTree.Nodes.Add(strHostName, strHostName).Tag = DOM_ITEM
                            objTree.Nodes(strHostName).Checked = isChecked
                        End If
                        blnHostExist = True
                        objRs.MoveNext()
                    End While
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Call CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    Call CloseConnection(objConn)
                Else
                    Call CloseDBConnectionEx(objConn)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodesForAD")
        Finally
            ' Closing again in Finally releases the recordset and connection also when reading
            ' rows throws.
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call CloseRecordset(objRs, True)
            Else
                CloseRecordsetEx(objRs)
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                Call CloseConnection(objConn)
            Else
                Call CloseDBConnectionEx(objConn)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Binds to the forest through ADConnectionManager.MakeForestBinding and, on success, records
    ''' the connection: credentials are stored or refreshed, the settings XML is created if missing,
    ''' and SaveInForestConnectionTable writes the entry with the edit-mode flag. The dialog closes
    ''' with OK only when that save reports success; a failed binding leaves it open. It does not
    ''' call ValidateConnectionDetails.
    ''' </summary>
    Public Sub ConnectToDCWithUpdaterUU()
        Dim iDCCount As Integer = 0
        Dim isConnected As Boolean = False
        Dim UserName As String = String.Empty
        Dim StoreCreds As Boolean = False
        Dim ConnectusingCurrent As Boolean = False
        Dim connStat As String = String.Empty
        Dim Pwd As String = String.Empty
        Dim currDC As String = String.Empty
        Try
            Updater.OnProcessStatusUpdate("Initializing connection...")
            Updater.OnProcessStatusUpdate("Validating...")
            If chkConnectas.Checked Then
                ConnectusingCurrent = True
                UserName = My.User.Name
            Else
                ConnectusingCurrent = False
                UserName = cboUserName.Text.Trim.ToString
            End If
            If chkStoreApplet.Checked Then
                StoreCreds = True
            Else
                StoreCreds = False
            End If
            connStat = "Not Connected"
            If ConnectusingCurrent Then
                Pwd = Net.CredentialCache.DefaultNetworkCredentials.Password
            Else
                Pwd = txtPassword.Text
            End If
            currDC = txtDomainName.Text
            Updater.OnProcessStatusUpdate("Contacting global catalog server:" & Space(1) & currDC)
            If ADConnectionManager.MakeForestBinding(currDC, UserName, Pwd, ConnectusingCurrent, Updater.UpdaterUI) Then
                connStat = "Connected"
                If StoreCreds Then
                    Call ProfileManagment.AddProfile(UserName, Pwd)
                    ' The forest's temporary entry is removed only when the credentials were
                    ' written to a profile, so the temporary copy is dropped just when a profile
                    ' holds them.
                    Call ADConnectionManager.RemoveEntryFromForestTempTable(currDC)
                Else
                    If ProfileManagment.IsProfileExists(UserName) Then
                        Call ProfileManagment.AddProfile(UserName, Pwd)
                        Call ADConnectionManager.RemoveEntryFromForestTempTable(currDC)
                    End If
                End If
                Updater.OnProcessStatusUpdate("Saving connection details....")
                ' The settings file lives in the Settings folder under CurrentPath; iDCCount is
                ' still 0 when passed here and to the save below.
                If CheckandCreateForestConnectionSettings(Path.Combine(CurrentPath("Settings", True), "ForestConnectionDetails.xml"), currDC, iDCCount, ConnectusingCurrent, UserName, StoreCreds, connStat) Then
                    Dim isevenMode As Boolean = False
                    If ConnectInfo IsNot Nothing Then
                        If ConnectInfo.OperationMode = 1 Then
                            isevenMode = True
                        End If
                    End If
                    ' isevenMode is True only when ConnectInfo exists with OperationMode 1,
                    ' passing the edit-mode state on to the save.
                    If ADConnectionManager.SaveInForestConnectionTable(Updater.UpdaterUI, currDC, iDCCount, ConnectusingCurrent, UserName, StoreCreds, connStat, Pwd, isevenMode) Then
                        Me.DialogResult = DialogResult.OK
                        Me.Close()
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToDCWithUpdater")
        End Try
    End Sub
    ''' <summary>
    ''' The name given to Updater.StartProcess selects the worker: "MakeConnection", "AllDomains",
    ''' "ShowDomains" or "LoadHost". Any other name shows the marquee bar and runs nothing.
    ''' </summary>
    Private Sub Updater_ProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles Updater.ProcessStart
        Updater.MarqueeStyle = True
        Updater.ShowProgressBar = True
        Select Case e.ProcessName
            Case "MakeConnection"
                Call ConnectToDCWithUpdater()
            Case "AllDomains"
                Call ConnectToDCWithUpdaterForAllDomains()
            Case "ShowDomains"
                Call ConnectToDCWithProcess()
            Case "LoadHost"
                Call CollectHostFromDomain()
        End Select
    End Sub
    ''' <summary>
    ''' Edit-mode counterpart of cboUserName_SelectedIndexChanged, called by MakeEditSelection after
    ''' the user name is set. It reads ConnectInfo without a null check, so it is meant to run only
    ''' in edit mode. The profile password is looked up by SelectedItem, so it relies on
    ''' cboUserName.Text having selected a matching list item.
    ''' </summary>
    Public Sub LoadEditPassword()
        Dim foundRow As DataRow
        Try
            If cboUserName.Items.Count > 0 Then
                txtPassword.Clear()
                If Not String.IsNullOrEmpty(cboUserName.Text.ToString()) Then
                    If ProfileManagment.IsProfileExists(cboUserName.Text.ToString) Then
                        txtPassword.Text = ProfileManagment.GetPasswordForProfile(cboUserName.SelectedItem.ToString)
                    Else
                        If ADConnectionManager.ForestTempProfileTable.Rows.Count > 0 Then
                            foundRow = Nothing
                            If ConnectInfo.OperationMode = 1 Then
                                foundRow = ADConnectionManager.ForestTempProfileTable.Rows.Find(ConnectInfo.DCName)
                            End If
                            If foundRow IsNot Nothing Then
                                txtPassword.Text = foundRow(2).ToString
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadEditPassword")
        End Try
    End Sub
    ''' <summary>
    ''' Handler for "ShowDomains", also called directly by PrepareReport. It validates, confirms the
    ''' forest opens with the chosen credentials, then fills mCollectDict with the forest's domains
    ''' for cmdViewDomains_Click to turn into the tree. Unlike ConnectToDCWithUpdater it disposes
    ''' the Forest at once and never writes a profile for the current user.
    ''' </summary>
    Public Sub ConnectToDCWithProcess()
        Dim ConnectusingCurrent As Boolean = False
        Dim UserName As String = String.Empty
        Dim StoreCreds As Boolean = False
        Dim Pwd As String = String.Empty
        Dim currDC As String = String.Empty
        Dim isConnected As Boolean = False
        Dim retVal As String
        Try
            Updater.OnProcessStatusUpdate("Initializing connection...")
            Updater.OnProcessStatusUpdate("Validating connection details ...")
            If ValidateConnectionDetails() Then
                'Enumerate all domains present in the forest.
                currDC = String.Empty
                retVal = String.Empty
                currDC = txtDomainName.Text
                If chkConnectas.Checked Then
                    ConnectusingCurrent = True
                    UserName = My.User.Name
                Else
                    ConnectusingCurrent = False
                    UserName = cboUserName.Text.Trim.ToString
                End If
                ' chkStoreApplet keeps its value while disabled, and Load sets it to True. So in
                ' current-user mode StoreCreds is normally True; the current user is excluded
                ' below, so no profile is written with that empty password.
                If chkStoreApplet.Checked Then
                    StoreCreds = True
                Else
                    StoreCreds = False
                End If
                If ConnectusingCurrent Then
                    Pwd = Net.CredentialCache.DefaultNetworkCredentials.Password
                Else
                    Pwd = txtPassword.Text
                End If
                Dim dc As DirectoryContext
                If ConnectusingCurrent Then
                    dc = New DirectoryContext(DirectoryContextType.Forest, currDC)
                Else
                    dc = New DirectoryContext(DirectoryContextType.Forest, currDC, UserName, Pwd)
                End If
                ' The Forest object only serves as a reachability and credential check; disposing
                ' it at once releases its directory connection.
                Using frst As Forest = Forest.GetForest(dc)
                End Using
                retVal = GetPDCName(currDC, Nothing, Nothing, Nothing)
                ' Same double-backslash stripping as in ConnectToDCWithUpdater.
                If Not String.IsNullOrEmpty(retVal) Then retVal = retVal.Replace("\\", "").Trim
                mCollectDict = ADConnectionManager.GetADDomainListUsingForestName(retVal, False, currDC, UserName, Pwd, ConnectusingCurrent, Updater.UpdaterUI)
                If StoreCreds AndAlso Not ConnectusingCurrent Then
                    Call ProfileManagment.AddProfile(UserName, Pwd)
                Else
                    If Not ConnectusingCurrent AndAlso ProfileManagment.IsProfileExists(UserName) Then
                        Call ProfileManagment.AddProfile(UserName, Pwd)
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, ProductMsgCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToDcWithUpdater")
        End Try
    End Sub
    ''' <summary>
    ''' Only lblDomainName follows the flag; the forest name box's read-only state is set separately
    ''' by MakeEditSelection.
    ''' </summary>
    Public Sub InvalidateEditSelection(ByVal isEnabled As Boolean)
        Try
            lblDomainName.Enabled = isEnabled
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InvalidateEditSelection")
        End Try
    End Sub
    Private Sub PictureBox2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        ' hh.exe opens a compiled help file at a topic using the file.chm::/topic path syntax; the
        ' help file is expected next to the executable.
        Process.Start("hh.exe", Application.StartupPath + "\Example Virtualization Management Suite.chm::/how-do-i/profile-manager/profile-manager-settings.htm")
    End Sub
#End Region
#Region "EnumerateAllDomains"
    ''' <summary>
    ''' Saves the choice and closes. Checked host nodes are collected into mCollectUsers, and each
    ''' host is saved under CurrentForest with the combo's user name and status "Not Connected".
    ''' With no host checked, the "AllDomains" process enumerates the forest again and saves every
    ''' domain instead. The dialog returns OK whenever validation passed.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            If ValidateConnectionDetails() Then
                CollectSelectedNodes()
                If Me.mCollectUsers.Keys.Count > 0 Then
                    For Each itm As String In Me.mCollectUsers.Keys
                        Dim strValue As String = String.Empty
                        Me.mCollectUsers.TryGetValue(itm, strValue)
                        ' The last argument is True here and False in LoadAllCollectedDomains;
                        ' apart from the name and user passed, that is the only difference between
                        ' the two save paths.
                        ADConnectionManager.SaveInConnectionTableForEnumDomains(itm, CurrentForest, 0, False, Me.cboUserName.Text, True, "Not Connected", String.Empty, False, True)
                    Next
                Else
                    Updater.StartProcess(Nothing, "AllDomains", Nothing)
                End If
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmdOK_Click")
        End Try
    End Sub
    ''' <summary>
    ''' LoadCollectedDomains reads mCollectDict as it stands when StartProcess returns; if
    ''' validation fails the tree is rebuilt from the previous result, empty on first use, and the
    ''' group box is shown anyway.
    ''' </summary>
    Private Sub cmdViewDomains_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdViewDomains.Click
        If ValidateConnectionDetails() Then
            Updater.StartProcess(Nothing, "ShowDomains", Nothing)
        End If
        Call LoadCollectedDomains(mCollectDict)
        Me.grpDomains.Visible = True
    End Sub
    ''' <summary>
    ''' Runs ConnectToDCWithProcess directly on the calling thread with a wait cursor while
    ''' objProcessingDlg shows progress. Resume ExitPoint sends the error path through the cursor
    ''' reset too.
    ''' </summary>
    Sub PrepareReport()
        On Error GoTo ErrorHandler
        Dim strPriviligeName As String = String.Empty
        objProcessingDlg.SetReportDescription("Preparing...")
        Cursor.Current = Cursors.WaitCursor
        ConnectToDCWithProcess()
        objProcessingDlg.CloseDialog()
ExitPoint:
        Cursor.Current = Cursors.Default
        Exit Sub
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "PrepareReport")
        Resume ExitPoint
    End Sub
    ''' <summary>
    ''' Rebuilds the tree from lsDomainList, one root node per key. Example: "corp.example" and
    ''' "eu.corp.example", both with value "forest.example", give two root nodes with one
    ''' placeholder child each and the title "Domains in forest [ forest.example ]". Title and
    ''' CurrentForest end up with the value of the last key enumerated.
    ''' </summary>
    Public Sub LoadCollectedDomains(ByVal lsDomainList As Dictionary(Of String, String))
        Try
            trvDomains.Nodes.Clear()
            Dim itm As String
            Dim currDomainController As String
            Dim tempNode, infoNode As TreeNode
            For Each itm In lsDomainList.Keys
                currDomainController = String.Empty
                lsDomainList.TryGetValue(itm, currDomainController)
                Me.grpDomains.Text = "Domains in forest [ " & currDomainController & " ]"
                Me.CurrentForest = currDomainController
                ' TreeNodeCollection keys compare without regard to case, so two names differing
                ' only in case give a single node.
                If Not Me.trvDomains.Nodes.ContainsKey(itm) Then
                    tempNode = trvDomains.Nodes.Add(itm, itm)
                    tempNode.Tag = itm
                    ' The placeholder makes the node expandable and marks its hosts as not yet
                    ' loaded; AfterExpand and NodeMouseClick look for its "FirstNode" tag.
                    infoNode = tempNode.Nodes.Add("FirstNode", "FirstNode")
                    infoNode.Tag = "FirstNode"
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadCollectedDomains")
        End Try
    End Sub
    ''' <summary>
    ''' Called by ConnectToDCWithUpdaterForAllDomains after it enumerates the forest: saves every
    ''' domain in the list, setting CurrentForest to that entry's value before each save, and leaves
    ''' the tree alone.
    ''' </summary>
    Public Sub LoadAllCollectedDomains(ByVal lsDomainList As Dictionary(Of String, String), ByVal strUserName As String)
        Try
            Dim itm As String
            Dim currDomainController As String
            For Each itm In lsDomainList.Keys
                currDomainController = String.Empty
                lsDomainList.TryGetValue(itm, currDomainController)
                Me.CurrentForest = currDomainController
                ADConnectionManager.SaveInConnectionTableForEnumDomains(itm, CurrentForest, 0, False, strUserName, True, "Not Connected", String.Empty, False, False)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadAllCollectedDomains")
        End Try
    End Sub
    ''' <summary>
    ''' Applies a keyboard check toggle to related nodes. e.KeyData \ &amp;H10000 shifts the
    ''' modifier bits, which Keys keeps above bit 16, down into iMod. An empty selection or a
    ''' "Report" node is left alone.
    ''' </summary>
    Private Sub trvDomains_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles trvDomains.KeyDown
        Dim iKey As Short
        Dim iMod As Short
        Dim currentNode As TreeNode
        iKey = e.KeyCode
        iMod = e.KeyData \ &H10000
        BlockKey = False
        If trvDomains.SelectedNode Is Nothing OrElse trvDomains.SelectedNode.ImageKey = "Report" Then
        Else
            ' A key to be ignored sets BlockKey, which makes the next expand or click handler skip
            ' its work once.
            BlockKey = IgnoreKeyboardInputForNodeSelection(iKey)
            If BlockKey = True Then
            Else
                iKey = 0
                currentNode = trvDomains.SelectedNode
                ' Checked is flipped only while SetChildNodes and SetParentNode apply it, then
                ' flipped back below, so children and ancestors take the toggled state while the
                ' node itself ends as it started. The parentheses around currentNode.Checked pass
                ' a copy to the ByRef parameter.
                currentNode.Checked = IIf(currentNode.Checked, False, True)
                If currentNode.GetNodeCount(False) = 0 Then
                    SetParentNode(currentNode)
                Else
                    SetChildNodes(currentNode, (currentNode.Checked))
                    If currentNode.Parent IsNot Nothing Then
                        SetParentNode(currentNode)
                    End If
                End If
                currentNode.Checked = IIf(currentNode.Checked, False, True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Walks from ANode's parent up to the root, checking each ancestor when its direct child count
    ''' equals GetChildSelCount for it and unchecking it otherwise. Example: a domain with three
    ''' hosts is checked when GetChildSelCount gives 3 and unchecked when it gives 2. A root node
    ''' returns at once.
    ''' </summary>
    Public Sub SetParentNode(ByRef ANode As TreeNode)
        Dim parentNode As TreeNode
        If ANode.Parent Is Nothing Then
            Exit Sub
        End If
        If ANode.Checked And Not ANode.Checked Then
            Exit Sub
        End If
        parentNode = ANode.Parent
        While parentNode IsNot Nothing
            If parentNode.GetNodeCount(False) = GetChildSelCount(parentNode) Then
                parentNode.Checked = True
            Else
                parentNode.Checked = False
            End If
            parentNode = parentNode.Parent
        End While
    End Sub
    ''' <summary>
    ''' Sets every node up to three levels below ANode to blnCheck and returns how many of them
    ''' changed state; deeper levels are not visited. Example: a domain with hosts A, B and C, where
    ''' A and B are already checked, and blnCheck True leaves all three checked and returns 1.
    ''' </summary>
    Public Function SetChildNodes(ByRef ANode As TreeNode, ByRef blnCheck As Boolean) As Short
        Dim objChild As TreeNode
        Dim objGrandChild As TreeNode
        Dim objDetailNode As TreeNode
        Dim nCount As Short
        nCount = 0
        objChild = ANode.FirstNode
        While objChild IsNot Nothing
            If objChild.GetNodeCount(False) > 0 Then
                If objChild.Checked Or Not objChild.Checked Then
                    If objChild.Checked <> IIf(blnCheck = True, True, False) Then
                        nCount = nCount + 1
                    End If
                    objChild.Checked = IIf(blnCheck = True, True, False)
                End If
                objGrandChild = objChild.FirstNode
                While objGrandChild IsNot Nothing
                    If objGrandChild.Checked Or Not objGrandChild.Checked Then
                        If objGrandChild.Checked <> IIf(blnCheck = True, True, False) Then
                            nCount = nCount + 1
                        End If
                        objGrandChild.Checked = IIf(blnCheck = True, True, False)
                    End If
                    If objGrandChild.GetNodeCount(False) > 0 Then
                        objDetailNode = objGrandChild.FirstNode
                        While objDetailNode IsNot Nothing
                            If objDetailNode.Checked Or Not objDetailNode.Checked Then
                                If objDetailNode.Checked <> IIf(blnCheck = True, True, False) Then
                                    nCount = nCount + 1
                                End If
                                objDetailNode.Checked = IIf(blnCheck = True, True, False)
                            End If
                            objDetailNode = objDetailNode.NextNode()
                        End While
                    Else
                        If objGrandChild.Checked Or Not objGrandChild.Checked Then
                            If objGrandChild.Checked <> IIf(blnCheck = True, True, False) Then
                                nCount = nCount + 1
                            End If
                            objGrandChild.Checked = IIf(blnCheck = True, True, False)
                        End If
                    End If
                    objGrandChild = objGrandChild.NextNode()
                End While
            Else
                If objChild.Checked Or Not objChild.Checked Then
                    If objChild.Checked <> IIf(blnCheck = True, True, False) Then
                        nCount = nCount + 1
                    End If
                    objChild.Checked = IIf(blnCheck = True, True, False)
                End If
            End If
            objChild = objChild.NextNode()
        End While
        SetChildNodes = nCount
    End Function
    ''' <summary>
    ''' Expanding a domain whose first child is still the placeholder records it in mCurrentNode and
    ''' starts "LoadHost"; once AddNodesForAD has replaced the placeholder, further expansions do
    ''' nothing. A pending BlockKey suppresses one expansion.
    ''' </summary>
    Private Sub trvDomains_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvDomains.AfterExpand
        mCurrentNode = e.Node
        If BlockKey = True Then
            BlockKey = False
            Exit Sub
        End If
        Try
            If mCurrentNode.ImageKey <> "Report" Then
                If mCurrentNode.FirstNode.Tag = "FirstNode" Then
                    Updater.StartProcess(Nothing, "LoadHost", Nothing)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' A click on a domain still showing its placeholder also loads its hosts, so they can appear
    ''' without expanding. A click on a node without children updates its ancestors' check state
    ''' through SetParentNode. "Report" nodes are only focused and selected.
    ''' </summary>
    Private Sub trvDomains_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles trvDomains.NodeMouseClick
        mCurrentNode = e.Node
        If BlockKey = True Then
            BlockKey = False
            Exit Sub
        End If
        If mCurrentNode.ImageKey <> "Report" Then
            If Not IsNothing(mCurrentNode.FirstNode) Then
                If mCurrentNode.FirstNode.Tag = "FirstNode" Then
                    Updater.StartProcess(Nothing, "LoadHost", Nothing)
                Else
                End If
            Else
                If mCurrentNode.GetNodeCount(False) = 0 Then
                    SetParentNode(mCurrentNode)
                Else
                    Dim iChn As Short
                    iChn = SetChildNodes(mCurrentNode, (mCurrentNode.Checked))
                    If mCurrentNode.Parent IsNot Nothing Then
                        SetParentNode(mCurrentNode)
                    End If
                End If
            End If
        Else
            Me.trvDomains.Focus()
            Me.trvDomains.SelectedNode = mCurrentNode
        End If
    End Sub
    ''' <summary>
    ''' Each checked node reaches AddSelecetedPermisisonstoList more than once: roots here and again
    ''' at the top of SearchSubNodes, children in their parent's loop and again in their own
    ''' recursive call. The ContainsKey test there keeps mCollectUsers free of duplicates; entries
    ''' from an earlier call are kept.
    ''' </summary>
    Public Sub CollectSelectedNodes()
        For Each objNode As TreeNode In trvDomains.Nodes
            If objNode.Checked Then
                Call AddSelecetedPermisisonstoList(objNode)
            End If
            Call SearchSubNodes(objNode)
        Next
    End Sub
    ''' <summary>
    ''' Depth-first walk over PresentNode and all its descendants, offering every checked node for
    ''' collection; recursion follows the tree to any depth.
    ''' </summary>
    Public Sub SearchSubNodes(ByRef PresentNode As TreeNode)
        Try
            If PresentNode.Checked Then
                Call AddSelecetedPermisisonstoList(PresentNode)
            End If
            If PresentNode.Nodes.Count > 0 Then
                For Each objNode As TreeNode In PresentNode.Nodes
                    If objNode.Checked Then
                        Call AddSelecetedPermisisonstoList(objNode)
                    End If
                    Call SearchSubNodes(objNode)
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SearchSubNode")
        End Try
    End Sub
    ''' <summary>
    ''' Maps the node's text to its parent's text, so a host maps to its domain; a root node gets an
    ''' empty parent name. A node whose Tag is Nothing makes StartsWith throw, which is caught and
    ''' logged.
    ''' </summary>
    Public Sub AddSelecetedPermisisonstoList(ByVal CurrentNode As TreeNode)
        Dim strChildren As String = String.Empty
        Dim strParentName As String = String.Empty
        Dim strValue As String = String.Empty
        Try
            strChildren = CurrentNode.Tag
            If CurrentNode.Parent IsNot Nothing Then
                strParentName = CurrentNode.Parent.Text
            End If
            strValue = CurrentNode.Text
            ' Only nodes whose Tag starts with DOM_ITEM are collected. Domain nodes carry their
            ' own name as Tag and the placeholder carries "FirstNode", so they never match. Host
            ' nodes added by AddNodesForAD match.
            If strChildren.StartsWith(DOM_ITEM) Then
                If Not mCollectUsers.ContainsKey(strValue) Then
                    Me.mCollectUsers.Add(strValue, strParentName)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddSelecetedPermisisonstoList")
        End Try
    End Sub
#End Region
#Region "EnumerateAllDomains-All"
    ''' <summary>
    ''' Handler for "AllDomains", started by cmdOK_Click when no host is checked. It repeats the
    ''' validation, forest check and domain enumeration of ConnectToDCWithUpdater, then hands the
    ''' new mCollectDict and the resolved user name to LoadAllCollectedDomains so every domain is
    ''' saved.
    ''' </summary>
    Public Sub ConnectToDCWithUpdaterForAllDomains()
        Dim ConnectusingCurrent As Boolean = False
        Dim UserName As String = String.Empty
        Dim StoreCreds As Boolean = False
        Dim Pwd As String = String.Empty
        Dim currDC As String = String.Empty
        Dim isConnected As Boolean = False
        Try
            Updater.OnProcessStatusUpdate("Initializing connection...")
            Updater.OnProcessStatusUpdate("Validating connection details ...")
            If ValidateConnectionDetails() Then
                'Validate the connection details for connecting the forest.          
                currDC = String.Empty
                currDC = txtDomainName.Text
                If chkConnectas.Checked Then
                    ConnectusingCurrent = True
                    UserName = My.User.Name
                Else
                    ConnectusingCurrent = False
                    UserName = cboUserName.Text.Trim.ToString
                End If
                If chkStoreApplet.Checked Then
                    StoreCreds = True
                Else
                    StoreCreds = False
                End If
                If ConnectusingCurrent Then
                    Pwd = Net.CredentialCache.DefaultNetworkCredentials.Password
                Else
                    Pwd = txtPassword.Text
                End If
                Dim dc As DirectoryContext
                If ConnectusingCurrent Then
                    dc = New DirectoryContext(DirectoryContextType.Forest, currDC)
                Else
                    dc = New DirectoryContext(DirectoryContextType.Forest, currDC, UserName, Pwd)
                End If
                Dim frst As Forest = Forest.GetForest(dc)
                'Enumerate all domains present in the forest.
                Dim strMasterDomainController As String = String.Empty
                strMasterDomainController = GetPDCName(currDC, Nothing, Nothing, Nothing)
                If Not String.IsNullOrEmpty(strMasterDomainController) Then strMasterDomainController = strMasterDomainController.Replace("\\", "").Trim
                mCollectDict = ADConnectionManager.GetADDomainListUsingForestName(strMasterDomainController, False, currDC, UserName, Pwd, ConnectusingCurrent, Updater.UpdaterUI)
                If StoreCreds Then
                    Call ProfileManagment.AddProfile(UserName, Pwd)
                Else
                    If ProfileManagment.IsProfileExists(UserName) Then
                        Call ProfileManagment.AddProfile(UserName, Pwd)
                    End If
                End If
                Call LoadAllCollectedDomains(Me.mCollectDict, UserName)
            End If
        Catch ex As Exception
            ' Using UpdaterUI as owner keeps the message box in front of the progress window.
            MessageBox.Show(Updater.UpdaterUI, ex.Message, ProductMsgCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToDcWithUpdaterForAllDomains")
        End Try
    End Sub
#End Region

End Class
#End Region
