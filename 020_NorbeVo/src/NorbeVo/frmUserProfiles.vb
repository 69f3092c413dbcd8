Namespace NorbeVo
''' <summary>
''' The account profile dialog: a named list of user and group accounts by host, picked in the
''' account loader (frmAccLoadDlg) and kept in the user profile store (tblUserSavedProfiles, one row
''' a profile; tblUserSavedProfileDetails, one row an account).
''' </summary>
Public Class frmUserProfiles
    Inherits System.Windows.Forms.Form

    Private Const MODULE_NAME As String = "frmUserProfiles"
    Private ReadOnly mobjInfo As UserProfileInfo
    Private mstrSavedProfile As String = String.Empty
    Friend InfoTip As New ToolTip
    Friend cboProfiles As New ComboBox With {.Left = 110, .Top = 12, .Width = 300, .DropDownStyle = ComboBoxStyle.DropDownList}
    Friend txtProfileName As New TextBox With {.Left = 110, .Top = 42, .Width = 300}
    Friend lvwAccounts As New ListView With {.Left = 12, .Top = 72, .Width = 398, .Height = 200, .View = View.Details, .FullRowSelect = True}
    Friend WithEvents cmdAddAccounts As New Button With {.Text = "&Add Accounts...", .Left = 12, .Top = 282, .Width = 110}
    Friend WithEvents cmdRemove As New Button With {.Text = "&Remove", .Left = 128, .Top = 282, .Width = 80}
    Friend WithEvents cmdSave As New Button With {.Text = "&Save", .Left = 250, .Top = 282, .Width = 75}
    Friend WithEvents cmdClose As New Button With {.Text = "&Close", .Left = 335, .Top = 282, .Width = 75, .DialogResult = DialogResult.Cancel}

    Public Sub New(ByVal objInfo As UserProfileInfo)
        mobjInfo = objInfo
        Text = "Account Profiles"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(422, 318)
        MaximizeBox = False
        MinimizeBox = False
        CancelButton = cmdClose
        lvwAccounts.Columns.Add("Host", 120)
        lvwAccounts.Columns.Add("Account", 160)
        lvwAccounts.Columns.Add("Type", 100)
        Controls.AddRange(New Control() {New Label With {.Text = "Profiles:", .Left = 12, .Top = 15, .Width = 90}, cboProfiles,
                                         New Label With {.Text = "Profile name:", .Left = 12, .Top = 45, .Width = 90}, txtProfileName,
                                         lvwAccounts, cmdAddAccounts, cmdRemove, cmdSave, cmdClose})
        AddHandler cboProfiles.SelectedIndexChanged, Sub() If cboProfiles.SelectedIndex >= 0 Then LoadProfile(cboProfiles.Text)
    End Sub

    ''' <summary>Fills the profile list from the store.</summary>
    Public Sub ReLoadProfiles()
        Dim lstProfiles As New List(Of String)
        Helpers.CommonFunctions.GetUserSavedProfileListFromDB(mobjInfo.DatabasePath, lstProfiles, mobjInfo.ErrorLogFileName)
        cboProfiles.Items.Clear()
        For Each strProfile As String In lstProfiles
            cboProfiles.Items.Add(strProfile)
        Next
    End Sub

    ''' <summary>Opens the dialog on an empty profile; strNewProfileName is the name saved, empty when none was.</summary>
    Public Sub CreateNewAccountProfile(ByRef strNewProfileName As String)
        ReLoadProfiles()
        txtProfileName.Text = strNewProfileName
        lvwAccounts.Items.Clear()
        ShowDialog()
        strNewProfileName = mstrSavedProfile
    End Sub

    ''' <summary>Opens the dialog on the saved profile strProfileName; True when it was saved again.</summary>
    Public Function EditProfile(ByVal strProfileName As String) As Boolean
        ReLoadProfiles()
        If Not LoadProfile(strProfileName) Then Return False
        ShowDialog()
        Return mstrSavedProfile <> String.Empty
    End Function

    ''' <summary>Shows the accounts saved under strProfileName; False when it has none.</summary>
    Public Function LoadProfile(ByVal strProfileName As String) As Boolean
        Dim dctAccounts As New Dictionary(Of String, List(Of String))
        lvwAccounts.Items.Clear()
        txtProfileName.Text = strProfileName
        If Not Helpers.CommonFunctions.GetUserProfileSavedAccounts(strProfileName, mobjInfo.DatabasePath, dctAccounts, mobjInfo.ErrorLogFileName) Then Return False
        For Each strHost As String In dctAccounts.Keys
            For Each strAccount As String In dctAccounts(strHost)
                Dim arrParts() As String = Split(strAccount, "|")
                AddAccount(strHost, arrParts(0), arrParts(1))
            Next
        Next
        Return lvwAccounts.Items.Count > 0
    End Function

    ''' <summary>Adds an account once; the same account of the same host is not listed twice.</summary>
    Public Sub AddAccount(ByVal strHost As String, ByVal strAccount As String, ByVal strType As String)
        Dim strKey As String = LCase(strHost & "\" & strAccount)
        If lvwAccounts.Items.ContainsKey(strKey) Then Exit Sub
        lvwAccounts.Items.Add(strKey, strHost, 0).SubItems.AddRange(New String() {strAccount, strType})
    End Sub

    ''' <summary>Adds the accounts checked in the account loader: account nodes under their server node.</summary>
    Public Sub AddCheckedAccounts(ByVal objNodes As TreeNodeCollection)
        For Each objNode As TreeNode In objNodes
            Dim strTag As String = CStr(objNode.Tag)
            If strTag IsNot Nothing AndAlso strTag.StartsWith("*$^&@") AndAlso objNode.ImageKey = "checked1" AndAlso objNode.Parent IsNot Nothing Then
                AddAccount(objNode.Parent.Text, objNode.Text, Mid(strTag, 6))
            End If
            AddCheckedAccounts(objNode.Nodes)
        Next
    End Sub

    ''' <summary>
    ''' Replaces the profile txtProfileName in the store with the listed accounts. False, with a
    ''' balloon, for an empty name or list.
    ''' </summary>
    Public Function SaveProfile() As Boolean
        Dim strName As String = Trim(txtProfileName.Text)
        Dim objCn As Object = Nothing
        If strName = String.Empty Then
            ShowBaloonTooltip(InfoTip, "Profile name cannot be empty.", txtProfileName, "Admin Report Kit for Windows Enterprise", ToolTipIcon.Warning)
            Return False
        End If
        If lvwAccounts.Items.Count = 0 Then
            ShowBaloonTooltip(InfoTip, "Select at least one user/group account.", lvwAccounts, "Admin Report Kit for Windows Enterprise", ToolTipIcon.Warning)
            Return False
        End If
        Try
            If Not Helpers.CommonFunctions.OpenStore(objCn, mobjInfo.DatabasePath) Then Return False
            Dim strProfiles As String = Helpers.CommonFunctions.StoreTable("SCPRUSER", "tblUserSavedProfiles")
            Dim strDetails As String = Helpers.CommonFunctions.StoreTable("SCPRUSER", "tblUserSavedProfileDetails")
            Helpers.CommonFunctions.Run(objCn, "DELETE FROM [" & strDetails & "] WHERE [Profile Name] = ?", strName)
            Helpers.CommonFunctions.Run(objCn, "DELETE FROM [" & strProfiles & "] WHERE [Profile Name] = ?", strName)
            Helpers.CommonFunctions.Run(objCn, "INSERT INTO [" & strProfiles & "] ([Profile Name], [Profile Type], [Scan Profile Name], [Version], [Host Name], [DomainName]) VALUES (?, ?, '', ?, ?, '')",
                                        strName, mobjInfo.ScanProfileMode, mobjInfo.ProductVersion, lvwAccounts.Items(0).Text)
            For Each objItem As ListViewItem In lvwAccounts.Items
                Helpers.CommonFunctions.Run(objCn, "INSERT INTO [" & strDetails & "] ([Profile Name], [Profile Type], [Scan Profile Name], [Account Name], [Account Type], [Host Name]) VALUES (?, ?, '', ?, ?, ?)",
                                            strName, mobjInfo.ScanProfileMode, objItem.SubItems(1).Text, objItem.SubItems(2).Text, objItem.Text)
            Next
            mstrSavedProfile = strName
            Return True
        Catch ex As Exception
            Helpers.CommonFunctions.WriteToLogFile(mobjInfo.ErrorLogFileName, Err.Number, ex.Message, MODULE_NAME, "SaveProfile")
            Return False
        Finally
            Helpers.CommonFunctions.CloseStore(objCn)
        End Try
    End Function

    Private Sub cmdAddAccounts_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAddAccounts.Click
        Using objLoader As New frmAccLoadDlg
            If objLoader.ShowDialog(Me) = DialogResult.OK Then AddCheckedAccounts(objLoader.tvwUserListServers.Nodes)
        End Using
    End Sub

    Private Sub cmdRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRemove.Click
        For Each objItem As ListViewItem In lvwAccounts.SelectedItems
            objItem.Remove()
        Next
    End Sub

    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSave.Click
        If SaveProfile() Then ReLoadProfiles() : cboProfiles.Text = mstrSavedProfile
    End Sub
End Class

''' <summary>The account profile manager: the saved profiles, opened or created.</summary>
Public Class frmAccountProfile
    Inherits System.Windows.Forms.Form

    Private ReadOnly mobjUserProfile As New UserProfile
    Friend lstProfiles As New ListBox With {.Left = 12, .Top = 12, .Width = 250, .Height = 200}
    Friend WithEvents cmdNew As New Button With {.Text = "&New...", .Left = 272, .Top = 12, .Width = 80}
    Friend WithEvents cmdEdit As New Button With {.Text = "&Edit...", .Left = 272, .Top = 42, .Width = 80}
    Friend cmdClose As New Button With {.Text = "&Close", .Left = 272, .Top = 188, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Account Profiles"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(364, 224)
        CancelButton = cmdClose
        Controls.AddRange(New Control() {lstProfiles, cmdNew, cmdEdit, cmdClose})
        mobjUserProfile.AppPath = ARKWECommon.mGlob.CurrentPath("", False)
        mobjUserProfile.ErrorLogFileName = ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True)
        ReloadList()
    End Sub

    Private Sub ReloadList()
        Dim lstNames As New List(Of String)
        mobjUserProfile.GetSavedUserProfile(lstNames)
        lstProfiles.Items.Clear()
        lstProfiles.Items.AddRange(lstNames.ToArray())
    End Sub

    Private Sub cmdNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdNew.Click
        mobjUserProfile.CreateNewAccountProfile(String.Empty)
        ReloadList()
    End Sub

    Private Sub cmdEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEdit.Click
        If lstProfiles.SelectedIndex >= 0 Then mobjUserProfile.EditExistingProfile(lstProfiles.Text)
        ReloadList()
    End Sub
End Class
End Namespace
