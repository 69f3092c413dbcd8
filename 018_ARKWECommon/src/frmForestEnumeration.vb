' The form collects a domain controller (global catalog) name plus either the current user's or
' explicit credentials, then binds to the forest and records the connection. On load it fills the
' user list from stored profiles and enables or disables the credential controls from the
' current-user checkbox. In edit mode it also prefills the fixed DC name and the saved
' credentials. Pressing OK validates the input and starts the updater's "MakeConnection" process.
' Its ProcessStart handler runs ConnectToDCWithUpdater, which binds, updates stored profiles and
' the temporary profile table, makes sure the settings XML exists and saves the connection row
' before closing with OK. ConnectInfo, set by the caller before the form is shown, decides between
' create and edit behaviour.
Imports System.IO
Imports System.DirectoryServices
Imports System.Net
Imports Pelvera.Windows.Application.UI
Public Class frmForestEnumeration
    ''' <summary>
    ''' Compared against ConnectInfo.OperationMode throughout the form; Create is 0 and Edit is 1.
    ''' </summary>
    Public Enum Mode
        Create = 0
        Edit
    End Enum
    Public Const DESCRIPTION As String = "Specify a Domain Controller name.The DC Name will be used to retrieve domains " & _
    "present in the forest.Check 'Log on using current user' to specify alternate credentials for " & _
    "connecting to the forest."
    ''' <summary>
    ''' Passed as the source name to WriteToLog in every catch block of the form.
    ''' </summary>
    Public Const MODULE_NAME As String = "ARKWE-Main-frmEnumeration"
    ''' <summary>
    ''' Runs the connection work and shows its progress; its ProcessStart event is handled below,
    ''' and its UpdaterUI is handed to the binding and save calls in ConnectToDCWithUpdater.
    ''' </summary>
    Private WithEvents Updater As New ProcessStatusUpdater(False)
    Private miOpMode As Integer
    ''' <summary>
    ''' Target grid for AddNewRowToGrid; it must be assigned before that call, or the resulting
    ''' exception is only logged.
    ''' </summary>
    Private mHideGrid As DataGridView
    ''' <summary>
    ''' May be Nothing, meaning a new connection; when its OperationMode is Edit, the form prefills
    ''' DCName, UserName and StoreApplet from it and looks up the temporary password by DCName.
    ''' </summary>
    Private mConnectInfo As ForestConnectSelInfo
    Private mbCleanup As Boolean = False
    Public Property Cleanup() As Boolean
        Get
            Return mbCleanup
        End Get
        Set(ByVal value As Boolean)
            mbCleanup = value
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
            Return miOpMode
        End Get
        Set(ByVal value As Integer)
            miOpMode = value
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
    ''' Order matters here: profiles are loaded first so cboUserName has items before edit mode sets
    ''' its text and LoadEditPassword checks Items.Count. The checkbox handler is called directly to
    ''' apply the initial enabled state, because no CheckedChanged event has fired yet. Storing
    ''' credentials defaults to on, and MakeEditSelection may overwrite that from ConnectInfo.
    ''' </summary>
    Private Sub DomainConectionDetails_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        lblDescription.Text = DESCRIPTION
        LoadExistingProfiles()
        chkConnectas_CheckedChanged(sender, New EventArgs)
        chkStoreApplet.Checked = True
        If ConnectInfo IsNot Nothing Then
            If ConnectInfo.OperationMode = Mode.Edit Then
                MakeEditSelection()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills the user list with stored profile names and makes sure the current user's name is
    ''' present exactly once, then selects it. Example: profiles "A\x" and "A\y" with current user
    ''' "A\z" gives FindStringExact = -1, so "A\z" is appended at index 2 and selected. Selecting it
    ''' raises SelectedIndexChanged, which loads that user's stored password.
    ''' </summary>
    Public Sub LoadExistingProfiles()
        Dim Profiles As New List(Of String)
        Dim index As Integer = 0
        Try
            cboUserName.Items.Clear()
            Profiles = ProfileManagment.GetProfiles
            cboUserName.Items.AddRange(Profiles.ToArray)
            If cboUserName.Items.Count > 0 Then
                index = cboUserName.FindStringExact(CoreAD.User.Name)
                If index = -1 Then
                    cboUserName.Items.Add(CoreAD.User.Name)
                End If
            Else
                cboUserName.Items.Add(CoreAD.User.Name)
            End If
            If cboUserName.Items.Count > 0 Then
                Dim pos As Integer = 0
                ' The index is looked up again because the name may have just been appended at the
                ' end.
                pos = cboUserName.FindStringExact(CoreAD.User.Name)
                cboUserName.SelectedIndex = pos
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadExistingProfiles")
        End Try
    End Sub
    ''' <summary>
    ''' Enumerates the children of the ADSI WinNT provider root. Index 0 always holds a prompt
    ''' placeholder, so real names start at index 1 and a SelectedIndex of 0 means nothing was
    ''' chosen.
    ''' </summary>
    Public Sub LoadDomains(ByRef objCombo As ComboBox)
        Dim domainTree As DirectoryEntry
        Dim domain As DirectoryEntry
        Try
            objCombo.Items.Clear()
            objCombo.Items.Add("------SELECT A DOMAIN------")
            domainTree = New DirectoryEntry("WinNT:")
            For Each domain In domainTree.Children()
                If Not String.IsNullOrEmpty(domain.Name.ToString) Then
                    objCombo.Items.Add(domain.Name)
                End If
                ' Each child entry is disposed once its name has been read; the root entry is
                ' disposed in Finally, even when enumeration throws.
                domain.Dispose()
            Next
            If objCombo.Items.Count > 0 Then
                objCombo.SelectedIndex = 0
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadDomains")
        Finally
            If domainTree IsNot Nothing Then domainTree.Dispose()
            domainTree = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Same placeholder pattern as LoadDomains. Null or empty names are skipped, duplicates are
    ''' kept in list order, and an empty list leaves only the placeholder selected.
    ''' </summary>
    Public Sub LoadDomainControllers(ByRef objCombo As ComboBox, ByVal Dclist As List(Of String))
        Dim DCName As String
        Try
            objCombo.Items.Clear()
            objCombo.Items.Add("---SELECT A DOMAIN CONTROLLER---")
            For Each DCName In Dclist
                If Not String.IsNullOrEmpty(DCName) Then
                    objCombo.Items.Add(DCName)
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
    ''' Checking the current-user box disables the explicit credential and store controls, because
    ''' the connection then runs with the process credentials. Unchecking it re-enables them.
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
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim bIsCurrentUser As Boolean = False
        Dim bStoreApplet As Boolean = False
        Dim sUserName As String = String.Empty
        Dim sPassword As String = String.Empty
        Dim oForest As System.DirectoryServices.ActiveDirectory.Forest

        Dim sGC As String = String.Empty
        Try
            If Not ValidateConnectionDetails() Then Exit Sub
            sGC = txtDomainName.Text
            If chkConnectas.Checked Then
                bIsCurrentUser = True
                sUserName = CoreAD.User.Name
            Else
                bIsCurrentUser = False
                sUserName = Me.cboUserName.Text.Trim().ToString()
            End If
            If chkStoreApplet.Checked Then
                bStoreApplet = True
            Else
                bStoreApplet = False
            End If
            If bIsCurrentUser = True Then
                sPassword = CredentialCache.DefaultNetworkCredentials.Password
            Else
                sPassword = Me.txtPassword.Text
            End If
            Dim oDirectoryContext As System.DirectoryServices.ActiveDirectory.DirectoryContext
            ' When logging on as the current user, no user name and password are passed;
            ' the current user's credentials are used instead
            If bIsCurrentUser = True Then
                oDirectoryContext = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.DirectoryServer, sGC)
            Else
                oDirectoryContext = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.DirectoryServer, sGC, sUserName, sPassword)
            End If
            oForest = System.DirectoryServices.ActiveDirectory.Forest.GetForest(oDirectoryContext)
            ADConnectionManager.GetADDomainListUsingContext(Cleanup, False, sGC, sUserName, sPassword)
            If bStoreApplet = True Then
                ProfileManagment.AddProfile(sUserName, sPassword)
            Else
                If ProfileManagment.IsProfileExists(sUserName) Then
                    ProfileManagment.AddProfile(sUserName, sPassword)
                End If
            End If
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmkOK_Click")
        End Try
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Each time a user is picked, the password box is cleared and then refilled: first from the
    ''' stored profile for that name. Otherwise, only in edit mode, it is filled from column 2 of
    ''' the temporary forest profile row found by ConnectInfo.DCName. If neither source applies, the
    ''' password stays empty.
    ''' </summary>
    Private Sub cboUserName_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboUserName.SelectedIndexChanged
        Try
            If cboUserName.Items.Count > 0 Then
                txtPassword.Clear()
                If Not String.IsNullOrEmpty(cboUserName.Text.ToString()) Then
                    If ProfileManagment.IsProfileExists(cboUserName.Text.ToString()) Then
                        txtPassword.Text = ProfileManagment.GetPasswordForProfile(cboUserName.Text.ToString())
                    Else
                        If ADConnectionManager.ForestTempProfileTable.Rows.Count > 0 Then
                            Dim row As DataRow = Nothing
                            If ConnectInfo IsNot Nothing Then
                                If ConnectInfo.OperationMode = Mode.Edit Then
                                    ' DataRowCollection.Find needs a primary key on the table;
                                    ' here the row is looked up by the DC name being edited.
                                    row = ADConnectionManager.ForestTempProfileTable.Rows.Find(ConnectInfo.DCName)
                                End If
                            End If
                            If Not row Is Nothing Then
                                Me.txtPassword.Text = row.Item(2).ToString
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
    ''' Returns True only when the DC name is non-blank and ValidateContextDetails passes. Each
    ''' failure shows a tip on the offending control and returns False.
    ''' </summary>
    Private Function ValidateConnectionDetails() As Boolean
        Dim bRetVal As Boolean = False
        Try
            If String.IsNullOrEmpty(txtDomainName.Text.Trim().ToString()) Then
                ShowTip(StatusTip, "Enter a GC Server name.", txtDomainName, "ARKWE", System.Windows.Forms.ToolTipIcon.Info)
                ShowTip(Me.StatusTip, "Enter a GC Server name.", txtDomainName, "ARKWE", System.Windows.Forms.ToolTipIcon.Info)
                bRetVal = False
                Return bRetVal
            End If
            bRetVal = True
            If ValidateContextDetails() Then
                bRetVal = True
                Return bRetVal
            End If

            bRetVal = False
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateConnectionDetails")
        End Try
        Return bRetVal
    End Function

    ''' <summary>
    ''' With the current-user box checked, no credential checks are made and the result is True.
    ''' Otherwise the name must be non-blank and pass IsValidAccountName, and the trimmed password
    ''' must be non-empty. Example: a name that passes with the password "  " trims to empty, so a
    ''' tip appears on the password box and False is returned.
    ''' </summary>
    Public Function ValidateContextDetails() As Boolean
        Dim bRetVal As Boolean = False
        Try
            If chkConnectas.Checked = False Then
                If String.IsNullOrEmpty(Me.cboUserName.Text.Trim().ToString()) Then
                    ShowTip(StatusTip, "Enter a valid user name in domain\username format.", cboUserName, "ARKWE", System.Windows.Forms.ToolTipIcon.Info)
                    ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", cboUserName, "ARKWE", System.Windows.Forms.ToolTipIcon.Info)
                    bRetVal = False
                    Return bRetVal
                Else
                    If (IsValidAccountName(Me.cboUserName.Text.Trim().ToString())) Then
                        'check for credential for a blank password
                        bRetVal = True
                        If String.IsNullOrEmpty(txtPassword.Text.Trim().ToString()) Then
                            ShowTip(StatusTip, "Password field cannot be empty.", txtPassword, "ARKWE", System.Windows.Forms.ToolTipIcon.Info)
                            ShowTip(Me.StatusTip, "Password field cannot be empty.", txtPassword, "ARKWE", System.Windows.Forms.ToolTipIcon.Info)
                            bRetVal = False
                            Return bRetVal
                        End If
                        bRetVal = True
                    Else
                        bRetVal = False
                        ShowTip(StatusTip, "Enter a valid user name in domain\username format.", cboUserName, "ARKWE", System.Windows.Forms.ToolTipIcon.Info)
                        ShowTip(Me.StatusTip, "Enter a valid user name in domain\username format.", cboUserName, "ARKWE", System.Windows.Forms.ToolTipIcon.Info)
                        Return bRetVal
                    End If
                End If
            End If
            bRetVal = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateContextDetails")
        End Try
        Return bRetVal
    End Function
    ''' <summary>
    ''' Returns True when the file at sFilePath already exists or has just been created by writing
    ''' an empty dataset named CONNECTIONPROFILE; a write failure is logged and yields False.
    ''' </summary>
    Private Function CheckAndCreateForestConnectionSettings(ByVal sFilePath As String, ByVal sForestName As String, ByVal oOperationMode As Integer, ByVal bConnect As Boolean, ByVal sUserName As String, ByVal bStoreApplet As Boolean, ByVal sConnectionStatus As String) As Boolean
        Dim tblConnection As New DataSet("CONNECTIONPROFILE")
        Dim bRetVal As Boolean = False
        Try
            If (File.Exists(sFilePath) = False) Then
                tblConnection.WriteXml(sFilePath) 'Create the xml file
                bRetVal = True
                Return bRetVal
            End If
            bRetVal = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckandCreateForestConnectionSettings")
        Finally
            tblConnection = Nothing
        End Try
        Return bRetVal
    End Function
    ''' <summary>
    ''' Edit mode: the DC name comes from ConnectInfo and is made read-only so the edited connection
    ''' keeps its key, and the domain label is disabled. When ConnectInfo.Connect is False,
    ''' unchecking the current-user box re-enables the credential controls, the saved user name and
    ''' store flag are restored, and LoadEditPassword fills the password. ConnectInfo must be
    ''' non-null; Load checks this before calling.
    ''' </summary>
    Public Sub MakeEditSelection()
        Dim bIsNTADFlag As Boolean = False
        Try
            If ConnectInfo.OperationMode = Mode.Edit Then
                txtDomainName.Text = ConnectInfo.DCName
                txtDomainName.ReadOnly = True
                If bIsNTADFlag = True Then
                    InvalidateEditSelection(True)
                Else
                    InvalidateEditSelection(False)
                End If
                If ConnectInfo.Connect = False Then
                    chkConnectas.Checked = False
                    cboUserName.Text = ConnectInfo.UserName
                    Me.chkStoreApplet.Checked = ConnectInfo.StoreApplet
                    LoadEditPassword()
                End If

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeEditSelection")
        End Try
    End Sub
    ''' <summary>
    ''' Writes domain, user and password into cells 0, 1 and 2 of a new HideGrid row, so the grid
    ''' needs at least three columns.
    ''' </summary>
    Public Sub AddNewRowToGrid(ByVal DomainName As String, ByVal UserName As String, ByVal Password As String)
        Dim rowIndex As Integer = 0
        Try
            rowIndex = HideGrid.Rows.Add()
            HideGrid.Rows(rowIndex).Cells(0).Value = DomainName
            HideGrid.Rows(rowIndex).Cells(1).Value = UserName
            HideGrid.Rows(rowIndex).Cells(2).Value = Password
            HideGrid.Update()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddNewRowToGrid")
        End Try
    End Sub
    ''' <summary>
    ''' Reads the current control values and binds to the forest through MakeForestBinding. If
    ''' binding fails, nothing is saved and the form stays open. On success it updates the profile
    ''' store, ensures the settings XML exists under the Settings folder, and saves the connection
    ''' row. The form closes with OK only when both the settings check and the save return True.
    ''' </summary>
    Public Sub ConnectToDCWithUpdater()
        Dim sGCName As String = String.Empty
        Dim iOperationMode As Integer = 0
        Dim bIsCurrentUser As Boolean = False
        Dim bStoreApplet As Boolean = False
        Dim sUserName As String = String.Empty
        Dim sPassword As String = String.Empty
        Dim sConnectionStatus As String = String.Empty
        Dim bIsEditFlag As Boolean = False
        Try
            Updater.OnProcessStatusUpdate("Initializing connection...")
            Updater.OnProcessStatusUpdate("Validating...")
            If chkConnectas.Checked Then
                bIsCurrentUser = True
                sUserName = CoreAD.User.Name
            Else
                bIsCurrentUser = False
                sUserName = Me.cboUserName.Text.Trim().ToString()
            End If

            If chkStoreApplet.Checked Then
                bStoreApplet = True
            Else
                bStoreApplet = False
            End If
            ' The status starts as "Not Connected" and changes only after a successful binding,
            ' which is the only path that saves anything.
            sConnectionStatus = "Not Connected"
            If bIsCurrentUser = True Then
                sPassword = CredentialCache.DefaultNetworkCredentials.Password
            Else
                sPassword = Me.txtPassword.Text
            End If
            sGCName = txtDomainName.Text
            Updater.OnProcessStatusUpdate("Contacting global catalog server:" & Space(1) & sGCName)
            ' The current-user flag is passed along with the credentials; only this call's result
            ' decides whether any profile or settings data is written.
            If (ADConnectionManager.MakeForestBinding(sGCName, sUserName, sPassword, bIsCurrentUser, Updater.UpdaterUI)) Then
                sConnectionStatus = "Connected"
                ' Credentials go to the profile store when the user asks for it. They are also
                ' rewritten when a profile for this user already exists, so a changed password
                ' replaces the stored one. In both cases the temporary entry for this DC is
                ' dropped. Otherwise that entry remains, and edit mode later reads the password
                ' back from it. The current user's profile keeps its stored password, as the
                ' password here is empty.
                If bStoreApplet = True Then
                    If Not bIsCurrentUser Then ProfileManagment.AddProfile(sUserName, sPassword)
                    ADConnectionManager.RemoveEntryFromForestTempTable(sGCName)
                Else
                    If ProfileManagment.IsProfileExists(sUserName) Then
                        If Not bIsCurrentUser Then ProfileManagment.AddProfile(sUserName, sPassword)
                        ADConnectionManager.RemoveEntryFromForestTempTable(sGCName)
                    End If
                End If
                Updater.OnProcessStatusUpdate("Saving connection details....")
                ' The settings file must exist, or be creatable, before the connection row is
                ' saved; otherwise the row is not saved and the form stays open.
                If (CheckAndCreateForestConnectionSettings(System.IO.Path.Combine(CurrentPath("Settings", True), "ForestConnectionDetails.xml"), sGCName, iOperationMode, bIsCurrentUser, sUserName, bStoreApplet, sConnectionStatus) = True) Then
                    Dim bIsGridDataLoad As Boolean = False
                    If Not ConnectInfo Is Nothing Then
                        ' Edit mode is signalled to the save call through bIsGridDataLoad; a
                        ' missing ConnectInfo counts as create.
                        If Me.ConnectInfo.OperationMode = Mode.Edit Then
                            bIsGridDataLoad = True
                        End If
                    End If
                    If (ADConnectionManager.SaveInForestConnectionTable(Updater.UpdaterUI, sGCName, iOperationMode, bIsCurrentUser, sUserName, bStoreApplet, sConnectionStatus, sPassword, bIsGridDataLoad) = True) Then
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
    ''' Runs when cmdOK_Click_1 starts the "MakeConnection" process. A marquee bar is used because
    ''' binding gives no measurable progress, and other process names are ignored.
    ''' </summary>
    Private Sub Updater_ProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles Updater.ProcessStart
        'Initializes the processstart for connection to forest
        Updater.MarqueeStyle = True
        Updater.ShowProgressBar = True
        Select Case e.ProcessName
            Case "MakeConnection"
                ConnectToDCWithUpdater()
        End Select
    End Sub
    ''' <summary>
    ''' Uses the same lookup order as the user-list handler, but reads the profile password by
    ''' SelectedItem. Outside the profile path it dereferences ConnectInfo without a null check, so
    ''' callers must set it; MakeEditSelection is its caller here.
    ''' </summary>
    Public Sub LoadEditPassword()
        Try
            If cboUserName.Items.Count > 0 Then
                txtPassword.Clear()
                If Not String.IsNullOrEmpty(cboUserName.Text.ToString()) Then
                    If ProfileManagment.IsProfileExists(cboUserName.Text.ToString()) Then
                        txtPassword.Text = ProfileManagment.GetPasswordForProfile(cboUserName.SelectedItem.ToString())
                    Else
                        Dim row As DataRow = Nothing
                        If ADConnectionManager.ForestTempProfileTable.Rows.Count > 0 Then
                            If ConnectInfo.OperationMode = Mode.Edit Then
                                row = ADConnectionManager.ForestTempProfileTable.Rows.Find(ConnectInfo.DCName)
                            End If
                            If Not row Is Nothing Then
                                txtPassword.Text = row.Item(2).ToString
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
    ''' Changes only lblDomainName's Enabled state to the given value.
    ''' </summary>
    Public Sub InvalidateEditSelection(ByVal isEnabled As Boolean)
        Try
            lblDomainName.Enabled = isEnabled
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InvalidateEditSelection")
        End Try
    End Sub
    ''' <summary>
    ''' Opens the compiled help file in the application's start folder at the profile manager
    ''' settings topic, using the Windows HTML Help viewer.
    ''' </summary>
    Private Sub PictureBox2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PictureBox2.Click
        Process.Start("hh.exe", Application.StartupPath & "\arkwe.chm::/how-do-i/profile-manager/profile-manager-settings.htm")
    End Sub
    ''' <summary>
    ''' Validation runs here on the form before the updater process starts, so invalid input never
    ''' reaches ConnectToDCWithUpdater.
    ''' </summary>
    Private Sub cmdOK_Click_1(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        If ValidateConnectionDetails() Then
            Updater.StartProcess(Nothing, "MakeConnection", Nothing)
        End If
    End Sub
    Private Sub chkStoreApplet_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkStoreApplet.CheckedChanged
    End Sub
End Class
