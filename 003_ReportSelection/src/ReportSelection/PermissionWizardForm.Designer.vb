Namespace ReportSelection
Partial Class PermissionWizardForm
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.Components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PermissionWizardForm))
		Me.BrowseButton = New System.Windows.Forms.Button
		Me.Label9 = New System.Windows.Forms.Label
		Me.RefreshButton = New System.Windows.Forms.Button
		Me.frFolders = New System.Windows.Forms.Panel
		Me.ExportButton = New System.Windows.Forms.Button
		Me.Label10 = New System.Windows.Forms.Label
		Me.ReportTypeCombo = New System.Windows.Forms.ComboBox
		Me.ResetButton = New System.Windows.Forms.Button
		Me.chkIncludeSID = New System.Windows.Forms.CheckBox
		Me.chkIncludeMembership = New System.Windows.Forms.CheckBox
		Me.AddServer = New System.Windows.Forms.Button
		Me.cmdImportFolderUNCPathFromFile = New System.Windows.Forms.Button
		Me.chkHideIdenticalPermissions = New System.Windows.Forms.CheckBox
		Me.chkSelectAllFolders = New System.Windows.Forms.CheckBox
		Me.cmdEditFolderSettings = New System.Windows.Forms.Button
		Me.txtFolderPath = New System.Windows.Forms.TextBox
		Me.cmdAddFolder = New System.Windows.Forms.Button
		Me.lvwFolders = New System.Windows.Forms.ListView
		Me.Label1 = New System.Windows.Forms.Label
		Me.StatusLabel = New System.Windows.Forms.Label
		Me.MainLayoutPanel = New System.Windows.Forms.TableLayoutPanel
		Me.ServerLabel = New System.Windows.Forms.Label
		Me.Label3 = New System.Windows.Forms.Label
		Me.cmdShowAccounts = New System.Windows.Forms.Button
		Me.chkUser = New System.Windows.Forms.CheckBox
		Me.chkGlobalGroup = New System.Windows.Forms.CheckBox
		Me.chkLocalGroup = New System.Windows.Forms.CheckBox
		Me.DomainCombo = New System.Windows.Forms.ComboBox
		Me.ApplyButton = New System.Windows.Forms.Button
		Me.HelpButton = New System.Windows.Forms.Button
		Me.PrintButton = New System.Windows.Forms.Button
		Me.SearchTextBox = New System.Windows.Forms.TextBox
		Me.NoteLabel = New System.Windows.Forms.Label
		Me.tvwBuiltinReport = New System.Windows.Forms.TreeView
		Me.lblInfo = New System.Windows.Forms.Label
		Me.FilterTextBox = New System.Windows.Forms.TextBox
		Me.FolderToolTip = New System.Windows.Forms.ToolTip(Me.Components)
		Me.OptionsGroup = New System.Windows.Forms.GroupBox
		Me.AccountToolTip = New System.Windows.Forms.ToolTip(Me.Components)
		Me.SelectAllButton = New System.Windows.Forms.Button
		Me.ClearButton = New System.Windows.Forms.Button
		Me.SaveButton = New System.Windows.Forms.Button
		Me.PreviewButton = New System.Windows.Forms.Button
		Me.ReportToolTip = New System.Windows.Forms.ToolTip(Me.Components)
		Me.fraReportSelection = New System.Windows.Forms.Panel
		Me.Frame12 = New System.Windows.Forms.GroupBox
		Me.LogoPictureBox = New System.Windows.Forms.PictureBox
		Me.IconPictureBox = New System.Windows.Forms.PictureBox
		Me.cmdAddAccntToList = New System.Windows.Forms.Button
		Me.SelectionLabel = New System.Windows.Forms.Label
		Me.ToolbarButton = New System.Windows.Forms.ToolStripButton
		Me.SortCombo = New System.Windows.Forms.ComboBox
		Me.MainToolStrip = New System.Windows.Forms.ToolStrip
		Me.BackButton = New System.Windows.Forms.Button
		Me.lvwAccountsList = New System.Windows.Forms.ListView
		Me.AccountCountLabel = New System.Windows.Forms.Label
		Me.AllAccountsRadio = New System.Windows.Forms.RadioButton
		Me.cmdClose = New System.Windows.Forms.Button
		Me.cmdOK = New System.Windows.Forms.Button
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.frUserListServerSelection = New System.Windows.Forms.Panel
		Me.FolderRadio = New System.Windows.Forms.RadioButton
		Me.GroupRadio = New System.Windows.Forms.RadioButton
		Me.tvwUserListServers = New System.Windows.Forms.TreeView
		Me.img16by16 = New System.Windows.Forms.ImageList(Me.Components)
		Me.tvwSelected = New System.Windows.Forms.TreeView
		Me.lblUserSelection = New System.Windows.Forms.Label
		Me.lblBanner = New System.Windows.Forms.Label
		Me.ButtonLayoutPanel = New System.Windows.Forms.TableLayoutPanel
		Me.ProgressLabel = New System.Windows.Forms.Label
		Me.WarningLabel = New System.Windows.Forms.Label
		Me.ReportCombo = New System.Windows.Forms.ComboBox
		Me.frSelectAccounts = New System.Windows.Forms.Panel
		Me.cmdRemoveAccntFromList = New System.Windows.Forms.Button
		Me.lvwSelectedAccounts = New System.Windows.Forms.ListView
		Me.Label6 = New System.Windows.Forms.Label
		Me.lblShareSelection = New System.Windows.Forms.Label
		Me.tvwSharedFolderListServers = New System.Windows.Forms.TreeView
		Me.frShareListServerSelection = New System.Windows.Forms.Panel
		Me.ReuseEnumerationCheckBox = New System.Windows.Forms.CheckBox
		Me.SavedProfilesComboBox = New System.Windows.Forms.ComboBox
		Me.frFolders.SuspendLayout()
		Me.OptionsGroup.SuspendLayout()
		Me.fraReportSelection.SuspendLayout()
		Me.Frame12.SuspendLayout()
		CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.IconPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.MainToolStrip.SuspendLayout()
		Me.frUserListServerSelection.SuspendLayout()
		Me.frSelectAccounts.SuspendLayout()
		Me.frShareListServerSelection.SuspendLayout()
		Me.SuspendLayout()
		'
		'BrowseButton
		'
		Me.BrowseButton.AutoSize = True
		Me.BrowseButton.BackColor = System.Drawing.SystemColors.Control
		Me.BrowseButton.Cursor = System.Windows.Forms.Cursors.Hand
		Me.BrowseButton.FlatAppearance.BorderSize = 0
		Me.BrowseButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
		Me.BrowseButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.BrowseButton.Image = CType(resources.GetObject("Button1.Image"), System.Drawing.Image)
		Me.BrowseButton.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.BrowseButton.Location = New System.Drawing.Point(465, 80)
		Me.BrowseButton.Name = "Button1"
		Me.BrowseButton.Size = New System.Drawing.Size(22, 22)
		Me.BrowseButton.TabIndex = 164
		Me.BrowseButton.UseVisualStyleBackColor = False
		'
		'Label9
		'
		Me.Label9.BackColor = System.Drawing.SystemColors.Control
		Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label9.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label9.Location = New System.Drawing.Point(10, 12)
		Me.Label9.Name = "Label9"
		Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label9.Size = New System.Drawing.Size(82, 16)
		Me.Label9.TabIndex = 87
		Me.Label9.Text = "Account Type:"
		'
		'RefreshButton
		'
		Me.RefreshButton.Location = New System.Drawing.Point(615, 150)
		Me.RefreshButton.Name = "cmdReset"
		Me.RefreshButton.Size = New System.Drawing.Size(70, 25)
		Me.RefreshButton.TabIndex = 163
		Me.RefreshButton.Text = "Re&set"
		Me.RefreshButton.UseVisualStyleBackColor = True
		'
		'frFolders
		'
		Me.frFolders.BackColor = System.Drawing.SystemColors.Control
		Me.frFolders.Controls.Add(Me.ExportButton)
		Me.frFolders.Controls.Add(Me.Label10)
		Me.frFolders.Controls.Add(Me.ReportTypeCombo)
		Me.frFolders.Controls.Add(Me.ResetButton)
		Me.frFolders.Controls.Add(Me.chkIncludeSID)
		Me.frFolders.Controls.Add(Me.chkIncludeMembership)
		Me.frFolders.Controls.Add(Me.AddServer)
		Me.frFolders.Controls.Add(Me.cmdImportFolderUNCPathFromFile)
		Me.frFolders.Controls.Add(Me.chkHideIdenticalPermissions)
		Me.frFolders.Controls.Add(Me.chkSelectAllFolders)
		Me.frFolders.Controls.Add(Me.cmdEditFolderSettings)
		Me.frFolders.Controls.Add(Me.txtFolderPath)
		Me.frFolders.Controls.Add(Me.cmdAddFolder)
		Me.frFolders.Controls.Add(Me.lvwFolders)
		Me.frFolders.Controls.Add(Me.Label1)
		Me.frFolders.Cursor = System.Windows.Forms.Cursors.Default
		Me.frFolders.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.frFolders.ForeColor = System.Drawing.SystemColors.ControlText
		Me.frFolders.Location = New System.Drawing.Point(-5, 81)
		Me.frFolders.Name = "frFolders"
		Me.frFolders.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.frFolders.Size = New System.Drawing.Size(691, 329)
		Me.frFolders.TabIndex = 120
		Me.frFolders.Text = "Domains/Servers: "
		'
		'ExportButton
		'
		Me.ExportButton.AutoSize = True
		Me.ExportButton.BackColor = System.Drawing.SystemColors.Control
		Me.ExportButton.Cursor = System.Windows.Forms.Cursors.Hand
		Me.ExportButton.FlatAppearance.BorderSize = 0
		Me.ExportButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
		Me.ExportButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.ExportButton.Image = CType(resources.GetObject("cmdShareProfileInfo.Image"), System.Drawing.Image)
		Me.ExportButton.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.ExportButton.Location = New System.Drawing.Point(432, 44)
		Me.ExportButton.Name = "cmdShareProfileInfo"
		Me.ExportButton.Size = New System.Drawing.Size(22, 22)
		Me.ExportButton.TabIndex = 165
		Me.ExportButton.UseVisualStyleBackColor = False
		'
		'Label10
		'
		Me.Label10.AutoSize = True
		Me.Label10.BackColor = System.Drawing.SystemColors.Control
		Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label10.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label10.Location = New System.Drawing.Point(25, 47)
		Me.Label10.Name = "Label10"
		Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label10.Size = New System.Drawing.Size(111, 13)
		Me.Label10.TabIndex = 80
		Me.Label10.Text = "Scan Profile (Shares):"
		'
		'ReportTypeCombo
		'
		Me.ReportTypeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.ReportTypeCombo.FormattingEnabled = True
		Me.ReportTypeCombo.Location = New System.Drawing.Point(142, 44)
		Me.ReportTypeCombo.Name = "cboSavedShareProfiles"
		Me.ReportTypeCombo.Size = New System.Drawing.Size(281, 22)
		Me.ReportTypeCombo.TabIndex = 79
		'
		'ResetButton
		'
		Me.ResetButton.Location = New System.Drawing.Point(622, 135)
		Me.ResetButton.Name = "cmdRemove"
		Me.ResetButton.Size = New System.Drawing.Size(62, 23)
		Me.ResetButton.TabIndex = 78
		Me.ResetButton.Text = "Re&move"
		Me.ResetButton.UseVisualStyleBackColor = True
		'
		'chkIncludeSID
		'
		Me.chkIncludeSID.AutoSize = True
		Me.chkIncludeSID.BackColor = System.Drawing.SystemColors.Control
		Me.chkIncludeSID.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkIncludeSID.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkIncludeSID.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkIncludeSID.Location = New System.Drawing.Point(16, 309)
		Me.chkIncludeSID.Name = "chkIncludeSID"
		Me.chkIncludeSID.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkIncludeSID.Size = New System.Drawing.Size(81, 17)
		Me.chkIncludeSID.TabIndex = 77
		Me.chkIncludeSID.Text = "Include &SID"
		Me.chkIncludeSID.UseVisualStyleBackColor = False
		'
		'chkIncludeMembership
		'
		Me.chkIncludeMembership.AutoSize = True
		Me.chkIncludeMembership.BackColor = System.Drawing.SystemColors.Control
		Me.chkIncludeMembership.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkIncludeMembership.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkIncludeMembership.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkIncludeMembership.Location = New System.Drawing.Point(16, 286)
		Me.chkIncludeMembership.Name = "chkIncludeMembership"
		Me.chkIncludeMembership.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkIncludeMembership.Size = New System.Drawing.Size(209, 17)
		Me.chkIncludeMembership.TabIndex = 76
		Me.chkIncludeMembership.Text = "Include &group membership information"
		Me.chkIncludeMembership.UseVisualStyleBackColor = False
		'
		'AddServer
		'
		Me.AddServer.BackColor = System.Drawing.SystemColors.ControlLight
		Me.AddServer.Location = New System.Drawing.Point(622, 72)
		Me.AddServer.Name = "AddServer"
		Me.AddServer.Size = New System.Drawing.Size(63, 25)
		Me.AddServer.TabIndex = 75
		Me.AddServer.Text = "&Add From"
		Me.AddServer.UseVisualStyleBackColor = True
		'
		'cmdImportFolderUNCPathFromFile
		'
		Me.cmdImportFolderUNCPathFromFile.BackColor = System.Drawing.SystemColors.Control
		Me.cmdImportFolderUNCPathFromFile.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdImportFolderUNCPathFromFile.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdImportFolderUNCPathFromFile.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdImportFolderUNCPathFromFile.Location = New System.Drawing.Point(622, 104)
		Me.cmdImportFolderUNCPathFromFile.Name = "cmdImportFolderUNCPathFromFile"
		Me.cmdImportFolderUNCPathFromFile.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdImportFolderUNCPathFromFile.Size = New System.Drawing.Size(63, 25)
		Me.cmdImportFolderUNCPathFromFile.TabIndex = 38
		Me.cmdImportFolderUNCPathFromFile.Text = "&Import"
		Me.cmdImportFolderUNCPathFromFile.UseVisualStyleBackColor = True
		'
		'chkHideIdenticalPermissions
		'
		Me.chkHideIdenticalPermissions.AutoSize = True
		Me.chkHideIdenticalPermissions.BackColor = System.Drawing.SystemColors.Control
		Me.chkHideIdenticalPermissions.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkHideIdenticalPermissions.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkHideIdenticalPermissions.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkHideIdenticalPermissions.Location = New System.Drawing.Point(16, 265)
		Me.chkHideIdenticalPermissions.Name = "chkHideIdenticalPermissions"
		Me.chkHideIdenticalPermissions.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkHideIdenticalPermissions.Size = New System.Drawing.Size(370, 17)
		Me.chkHideIdenticalPermissions.TabIndex = 40
		Me.chkHideIdenticalPermissions.Text = "&Do not display files that have the same permissions as the parent folder"
		Me.chkHideIdenticalPermissions.UseVisualStyleBackColor = False
		'
		'chkSelectAllFolders
		'
		Me.chkSelectAllFolders.BackColor = System.Drawing.SystemColors.Control
		Me.chkSelectAllFolders.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkSelectAllFolders.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkSelectAllFolders.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkSelectAllFolders.Location = New System.Drawing.Point(312, 282)
		Me.chkSelectAllFolders.Name = "chkSelectAllFolders"
		Me.chkSelectAllFolders.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkSelectAllFolders.Size = New System.Drawing.Size(10, 10)
		Me.chkSelectAllFolders.TabIndex = 39
		Me.chkSelectAllFolders.Text = "&Select all"
		Me.chkSelectAllFolders.UseVisualStyleBackColor = False
		Me.chkSelectAllFolders.Visible = False
		'
		'cmdEditFolderSettings
		'
		Me.cmdEditFolderSettings.BackColor = System.Drawing.SystemColors.Control
		Me.cmdEditFolderSettings.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdEditFolderSettings.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdEditFolderSettings.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdEditFolderSettings.Location = New System.Drawing.Point(509, 262)
		Me.cmdEditFolderSettings.Name = "cmdEditFolderSettings"
		Me.cmdEditFolderSettings.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdEditFolderSettings.Size = New System.Drawing.Size(107, 26)
		Me.cmdEditFolderSettings.TabIndex = 41
		Me.cmdEditFolderSettings.Text = "&Edit Folder Options"
		Me.cmdEditFolderSettings.UseVisualStyleBackColor = True
		'
		'txtFolderPath
		'
		Me.txtFolderPath.AcceptsReturn = True
		Me.txtFolderPath.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
		Me.txtFolderPath.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystem
		Me.txtFolderPath.BackColor = System.Drawing.SystemColors.Window
		Me.txtFolderPath.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtFolderPath.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtFolderPath.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtFolderPath.Location = New System.Drawing.Point(142, 11)
		Me.txtFolderPath.MaxLength = 0
		Me.txtFolderPath.Name = "txtFolderPath"
		Me.txtFolderPath.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtFolderPath.Size = New System.Drawing.Size(395, 21)
		Me.txtFolderPath.TabIndex = 35
		'
		'cmdAddFolder
		'
		Me.cmdAddFolder.BackColor = System.Drawing.SystemColors.Control
		Me.cmdAddFolder.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdAddFolder.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdAddFolder.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdAddFolder.Location = New System.Drawing.Point(543, 9)
		Me.cmdAddFolder.Name = "cmdAddFolder"
		Me.cmdAddFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdAddFolder.Size = New System.Drawing.Size(60, 23)
		Me.cmdAddFolder.TabIndex = 36
		Me.cmdAddFolder.Text = "Ad&d"
		Me.cmdAddFolder.UseVisualStyleBackColor = True
		'
		'lvwFolders
		'
		Me.lvwFolders.BackColor = System.Drawing.SystemColors.Window
		Me.lvwFolders.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lvwFolders.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lvwFolders.HideSelection = False
		Me.lvwFolders.LabelEdit = True
		Me.lvwFolders.Location = New System.Drawing.Point(16, 72)
		Me.lvwFolders.Name = "lvwFolders"
		Me.lvwFolders.Size = New System.Drawing.Size(600, 183)
		Me.lvwFolders.TabIndex = 37
		Me.lvwFolders.UseCompatibleStateImageBehavior = False
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.BackColor = System.Drawing.SystemColors.Control
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(16, 15)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(122, 13)
		Me.Label1.TabIndex = 74
		Me.Label1.Text = "Share/Folder UNC Path:"
		'
		'StatusLabel
		'
		Me.StatusLabel.AutoSize = True
		Me.StatusLabel.Location = New System.Drawing.Point(90, 47)
		Me.StatusLabel.Name = "Label8"
		Me.StatusLabel.Size = New System.Drawing.Size(154, 14)
		Me.StatusLabel.TabIndex = 162
		Me.StatusLabel.Text = "Accounts from domain\server:"
		'
		'MainLayoutPanel
		'
		Me.MainLayoutPanel.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.OutsetPartial
		Me.MainLayoutPanel.ColumnCount = 1
		Me.MainLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
		Me.MainLayoutPanel.Location = New System.Drawing.Point(-5, 75)
		Me.MainLayoutPanel.Name = "Sep1"
		Me.MainLayoutPanel.RowCount = 1
		Me.MainLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
		Me.MainLayoutPanel.Size = New System.Drawing.Size(682, 3)
		Me.MainLayoutPanel.TabIndex = 103
		'
		'ServerLabel
		'
		Me.ServerLabel.AutoSize = True
		Me.ServerLabel.Location = New System.Drawing.Point(135, 12)
		Me.ServerLabel.Name = "Label7"
		Me.ServerLabel.Size = New System.Drawing.Size(109, 14)
		Me.ServerLabel.TabIndex = 161
		Me.ServerLabel.Text = "Enter account name :"
		'
		'Label3
		'
		Me.Label3.BackColor = System.Drawing.SystemColors.Control
		Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label3.Location = New System.Drawing.Point(15, 420)
		Me.Label3.Name = "Label3"
		Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label3.Size = New System.Drawing.Size(10, 10)
		Me.Label3.TabIndex = 114
		Me.Label3.Text = "To view only a desired set of accounts, select the account type using the checkbo" & _
			"xes given below and then click Refresh Accounts."
		Me.Label3.Visible = False
		'
		'cmdShowAccounts
		'
		Me.cmdShowAccounts.BackColor = System.Drawing.SystemColors.Control
		Me.cmdShowAccounts.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdShowAccounts.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdShowAccounts.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdShowAccounts.Location = New System.Drawing.Point(442, 7)
		Me.cmdShowAccounts.Name = "cmdShowAccounts"
		Me.cmdShowAccounts.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdShowAccounts.Size = New System.Drawing.Size(10, 24)
		Me.cmdShowAccounts.TabIndex = 29
		Me.cmdShowAccounts.Text = "Re&fresh Accounts"
		Me.cmdShowAccounts.UseVisualStyleBackColor = True
		'
		'chkUser
		'
		Me.chkUser.AutoSize = True
		Me.chkUser.BackColor = System.Drawing.SystemColors.Control
		Me.chkUser.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkUser.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkUser.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkUser.Location = New System.Drawing.Point(90, 11)
		Me.chkUser.Name = "chkUser"
		Me.chkUser.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkUser.Size = New System.Drawing.Size(90, 17)
		Me.chkUser.TabIndex = 26
		Me.chkUser.Text = "User Account"
		Me.chkUser.UseVisualStyleBackColor = False
		'
		'chkGlobalGroup
		'
		Me.chkGlobalGroup.AutoSize = True
		Me.chkGlobalGroup.BackColor = System.Drawing.SystemColors.Control
		Me.chkGlobalGroup.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkGlobalGroup.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkGlobalGroup.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkGlobalGroup.Location = New System.Drawing.Point(274, 12)
		Me.chkGlobalGroup.Name = "chkGlobalGroup"
		Me.chkGlobalGroup.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkGlobalGroup.Size = New System.Drawing.Size(87, 17)
		Me.chkGlobalGroup.TabIndex = 28
		Me.chkGlobalGroup.Text = "Global Group"
		Me.chkGlobalGroup.UseVisualStyleBackColor = False
		'
		'chkLocalGroup
		'
		Me.chkLocalGroup.AutoSize = True
		Me.chkLocalGroup.BackColor = System.Drawing.SystemColors.Control
		Me.chkLocalGroup.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkLocalGroup.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkLocalGroup.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkLocalGroup.Location = New System.Drawing.Point(186, 12)
		Me.chkLocalGroup.Name = "chkLocalGroup"
		Me.chkLocalGroup.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkLocalGroup.Size = New System.Drawing.Size(82, 17)
		Me.chkLocalGroup.TabIndex = 27
		Me.chkLocalGroup.Text = "Local Group"
		Me.chkLocalGroup.UseVisualStyleBackColor = False
		'
		'DomainCombo
		'
		Me.DomainCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.DomainCombo.FormattingEnabled = True
		Me.DomainCombo.Location = New System.Drawing.Point(250, 77)
		Me.DomainCombo.Name = "cboSavedUserProfiiles"
		Me.DomainCombo.Size = New System.Drawing.Size(199, 22)
		Me.DomainCombo.TabIndex = 158
		'
		'ApplyButton
		'
		Me.ApplyButton.Location = New System.Drawing.Point(250, 43)
		Me.ApplyButton.Name = "cmdBrowse"
		Me.ApplyButton.Size = New System.Drawing.Size(199, 23)
		Me.ApplyButton.TabIndex = 92
		Me.ApplyButton.Text = "B&rowse and Select"
		Me.ApplyButton.UseVisualStyleBackColor = True
		'
		'HelpButton
		'
		Me.HelpButton.AutoSize = True
		Me.HelpButton.BackColor = System.Drawing.SystemColors.Control
		Me.HelpButton.Cursor = System.Windows.Forms.Cursors.Hand
		Me.HelpButton.FlatAppearance.BorderSize = 0
		Me.HelpButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
		Me.HelpButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.HelpButton.Image = CType(resources.GetObject("cmdInfoHelp.Image"), System.Drawing.Image)
		Me.HelpButton.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.HelpButton.Location = New System.Drawing.Point(557, 10)
		Me.HelpButton.Name = "cmdInfoHelp"
		Me.HelpButton.Size = New System.Drawing.Size(22, 22)
		Me.HelpButton.TabIndex = 91
		Me.HelpButton.UseVisualStyleBackColor = False
		'
		'PrintButton
		'
		Me.PrintButton.Image = CType(resources.GetObject("cmdSpecifyAccountName.Image"), System.Drawing.Image)
		Me.PrintButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.PrintButton.Location = New System.Drawing.Point(465, 9)
		Me.PrintButton.Name = "cmdSpecifyAccountName"
		Me.PrintButton.Size = New System.Drawing.Size(86, 23)
		Me.PrintButton.TabIndex = 90
		Me.PrintButton.Text = "A&dd to list"
		Me.PrintButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		Me.PrintButton.UseVisualStyleBackColor = True
		'
		'SearchTextBox
		'
		Me.SearchTextBox.Location = New System.Drawing.Point(250, 8)
		Me.SearchTextBox.Name = "txtSpecifyAccountName"
		Me.SearchTextBox.Size = New System.Drawing.Size(199, 20)
		Me.SearchTextBox.TabIndex = 89
		'
		'NoteLabel
		'
		Me.NoteLabel.AutoSize = True
		Me.NoteLabel.Location = New System.Drawing.Point(16, 80)
		Me.NoteLabel.Name = "lblSpecifyAccountName"
		Me.NoteLabel.Size = New System.Drawing.Size(228, 14)
		Me.NoteLabel.TabIndex = 88
		Me.NoteLabel.Text = "Accounts from Scan Profiles (Users/Groups):"
		'
		'tvwBuiltinReport
		'
		Me.tvwBuiltinReport.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvwBuiltinReport.HideSelection = False
		Me.tvwBuiltinReport.Indent = 24
		Me.tvwBuiltinReport.ItemHeight = 20
		Me.tvwBuiltinReport.Location = New System.Drawing.Point(10, 12)
		Me.tvwBuiltinReport.Name = "tvwBuiltinReport"
		Me.tvwBuiltinReport.Size = New System.Drawing.Size(506, 313)
		Me.tvwBuiltinReport.TabIndex = 25
		'
		'lblInfo
		'
		Me.lblInfo.BackColor = System.Drawing.Color.White
		Me.lblInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblInfo.Location = New System.Drawing.Point(2, 1)
		Me.lblInfo.Name = "lblInfo"
		Me.lblInfo.Size = New System.Drawing.Size(73, 20)
		Me.lblInfo.TabIndex = 121
		Me.lblInfo.Text = "Step 2 of 3"
		Me.lblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'FilterTextBox
		'
		Me.FilterTextBox.BackColor = System.Drawing.SystemColors.Window
		Me.FilterTextBox.Dock = System.Windows.Forms.DockStyle.Fill
		Me.FilterTextBox.Location = New System.Drawing.Point(3, 16)
		Me.FilterTextBox.Multiline = True
		Me.FilterTextBox.Name = "txtDescription"
		Me.FilterTextBox.ReadOnly = True
		Me.FilterTextBox.Size = New System.Drawing.Size(150, 297)
		Me.FilterTextBox.TabIndex = 26
		'
		'OptionsGroup
		'
		Me.OptionsGroup.Controls.Add(Me.FilterTextBox)
		Me.OptionsGroup.ForeColor = System.Drawing.SystemColors.ControlText
		Me.OptionsGroup.Location = New System.Drawing.Point(522, 9)
		Me.OptionsGroup.Name = "grpDescription"
		Me.OptionsGroup.Size = New System.Drawing.Size(156, 316)
		Me.OptionsGroup.TabIndex = 27
		Me.OptionsGroup.TabStop = False
		Me.OptionsGroup.Text = "Description"
		'
		'SelectAllButton
		'
		Me.SelectAllButton.Image = CType(resources.GetObject("cmdEditAccountProf.Image"), System.Drawing.Image)
		Me.SelectAllButton.Location = New System.Drawing.Point(120, 428)
		Me.SelectAllButton.Name = "cmdEditAccountProf"
		Me.SelectAllButton.Size = New System.Drawing.Size(10, 10)
		Me.SelectAllButton.TabIndex = 124
		Me.AccountToolTip.SetToolTip(Me.SelectAllButton, "Edit Profile")
		Me.SelectAllButton.UseVisualStyleBackColor = True
		Me.SelectAllButton.Visible = False
		'
		'ClearButton
		'
		Me.ClearButton.Image = CType(resources.GetObject("cmdNewAccountProf.Image"), System.Drawing.Image)
		Me.ClearButton.Location = New System.Drawing.Point(668, 295)
		Me.ClearButton.Name = "cmdNewAccountProf"
		Me.ClearButton.Size = New System.Drawing.Size(10, 10)
		Me.ClearButton.TabIndex = 99
		Me.AccountToolTip.SetToolTip(Me.ClearButton, "New Profile")
		Me.ClearButton.UseVisualStyleBackColor = True
		Me.ClearButton.Visible = False
		'
		'SaveButton
		'
		Me.SaveButton.Image = CType(resources.GetObject("cmdEditProfile.Image"), System.Drawing.Image)
		Me.SaveButton.Location = New System.Drawing.Point(667, 244)
		Me.SaveButton.Name = "cmdEditProfile"
		Me.SaveButton.Size = New System.Drawing.Size(10, 10)
		Me.SaveButton.TabIndex = 90
		Me.AccountToolTip.SetToolTip(Me.SaveButton, "Edit Profile")
		Me.SaveButton.UseVisualStyleBackColor = True
		Me.SaveButton.Visible = False
		'
		'PreviewButton
		'
		Me.PreviewButton.Image = CType(resources.GetObject("cmdNewProfile.Image"), System.Drawing.Image)
		Me.PreviewButton.Location = New System.Drawing.Point(664, 176)
		Me.PreviewButton.Name = "cmdNewProfile"
		Me.PreviewButton.Size = New System.Drawing.Size(10, 10)
		Me.PreviewButton.TabIndex = 89
		Me.AccountToolTip.SetToolTip(Me.PreviewButton, "New Profile")
		Me.PreviewButton.UseVisualStyleBackColor = True
		Me.PreviewButton.Visible = False
		'
		'fraReportSelection
		'
		Me.fraReportSelection.BackColor = System.Drawing.SystemColors.Control
		Me.fraReportSelection.Controls.Add(Me.OptionsGroup)
		Me.fraReportSelection.Controls.Add(Me.tvwBuiltinReport)
		Me.fraReportSelection.Cursor = System.Windows.Forms.Cursors.Default
		Me.fraReportSelection.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.fraReportSelection.ForeColor = System.Drawing.SystemColors.ControlText
		Me.fraReportSelection.Location = New System.Drawing.Point(-5, 81)
		Me.fraReportSelection.Name = "fraReportSelection"
		Me.fraReportSelection.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.fraReportSelection.Size = New System.Drawing.Size(691, 329)
		Me.fraReportSelection.TabIndex = 117
		Me.fraReportSelection.Text = "Domains/Servers: "
		'
		'Frame12
		'
		Me.Frame12.BackColor = System.Drawing.SystemColors.Control
		Me.Frame12.Controls.Add(Me.cmdShowAccounts)
		Me.Frame12.Controls.Add(Me.chkUser)
		Me.Frame12.Controls.Add(Me.chkLocalGroup)
		Me.Frame12.Controls.Add(Me.chkGlobalGroup)
		Me.Frame12.Controls.Add(Me.Label9)
		Me.Frame12.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Frame12.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame12.Location = New System.Drawing.Point(30, 397)
		Me.Frame12.Name = "Frame12"
		Me.Frame12.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame12.Size = New System.Drawing.Size(10, 10)
		Me.Frame12.TabIndex = 113
		Me.Frame12.TabStop = False
		Me.Frame12.Visible = False
		'
		'LogoPictureBox
		'
		Me.LogoPictureBox.BackColor = System.Drawing.Color.White
		Me.LogoPictureBox.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
		Me.LogoPictureBox.Location = New System.Drawing.Point(607, 14)
		Me.LogoPictureBox.Name = "PictureBox2"
		Me.LogoPictureBox.Size = New System.Drawing.Size(41, 37)
		Me.LogoPictureBox.TabIndex = 106
		Me.LogoPictureBox.TabStop = False
		'
		'IconPictureBox
		'
		Me.IconPictureBox.BackColor = System.Drawing.Color.White
		Me.IconPictureBox.Dock = System.Windows.Forms.DockStyle.Top
		Me.IconPictureBox.Location = New System.Drawing.Point(0, 0)
		Me.IconPictureBox.Name = "PictureBox1"
		Me.IconPictureBox.Size = New System.Drawing.Size(681, 76)
		Me.IconPictureBox.TabIndex = 102
		Me.IconPictureBox.TabStop = False
		'
		'cmdAddAccntToList
		'
		Me.cmdAddAccntToList.BackColor = System.Drawing.SystemColors.Control
		Me.cmdAddAccntToList.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdAddAccntToList.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdAddAccntToList.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdAddAccntToList.Location = New System.Drawing.Point(88, 418)
		Me.cmdAddAccntToList.Name = "cmdAddAccntToList"
		Me.cmdAddAccntToList.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdAddAccntToList.Size = New System.Drawing.Size(10, 10)
		Me.cmdAddAccntToList.TabIndex = 112
		Me.cmdAddAccntToList.Text = "Ad&d ->"
		Me.cmdAddAccntToList.UseVisualStyleBackColor = True
		Me.cmdAddAccntToList.Visible = False
		'
		'SelectionLabel
		'
		Me.SelectionLabel.AutoSize = True
		Me.SelectionLabel.Location = New System.Drawing.Point(20, 11)
		Me.SelectionLabel.Name = "Label5"
		Me.SelectionLabel.Size = New System.Drawing.Size(81, 14)
		Me.SelectionLabel.TabIndex = 106
		Me.SelectionLabel.Text = "Select a option:"
		'
		'ToolbarButton
		'
		Me.ToolbarButton.Image = CType(resources.GetObject("tsbAddDomain.Image"), System.Drawing.Image)
		Me.ToolbarButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.ToolbarButton.Name = "tsbAddDomain"
		Me.ToolbarButton.Size = New System.Drawing.Size(99, 17)
		Me.ToolbarButton.Text = "Add Domains"
		'
		'SortCombo
		'
		Me.SortCombo.FormattingEnabled = True
		Me.SortCombo.Location = New System.Drawing.Point(113, 8)
		Me.SortCombo.Name = "ComboBox1"
		Me.SortCombo.Size = New System.Drawing.Size(226, 22)
		Me.SortCombo.TabIndex = 105
		'
		'MainToolStrip
		'
		Me.MainToolStrip.AutoSize = False
		Me.MainToolStrip.CanOverflow = False
		Me.MainToolStrip.Dock = System.Windows.Forms.DockStyle.None
		Me.MainToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
		Me.MainToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolbarButton})
		Me.MainToolStrip.Location = New System.Drawing.Point(457, 27)
		Me.MainToolStrip.Name = "tsAdd"
		Me.MainToolStrip.Size = New System.Drawing.Size(91, 20)
		Me.MainToolStrip.TabIndex = 104
		Me.MainToolStrip.Text = "ToolStrip1"
		'
		'BackButton
		'
		Me.BackButton.Image = CType(resources.GetObject("cmdAddDomain.Image"), System.Drawing.Image)
		Me.BackButton.ImageAlign = System.Drawing.ContentAlignment.TopLeft
		Me.BackButton.Location = New System.Drawing.Point(661, 192)
		Me.BackButton.Name = "cmdAddDomain"
		Me.BackButton.Size = New System.Drawing.Size(10, 19)
		Me.BackButton.TabIndex = 103
		Me.BackButton.Text = "Add Domains"
		Me.BackButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.BackButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		Me.BackButton.UseVisualStyleBackColor = True
		Me.BackButton.Visible = False
		'
		'lvwAccountsList
		'
		Me.lvwAccountsList.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lvwAccountsList.LabelEdit = True
		Me.lvwAccountsList.Location = New System.Drawing.Point(65, 418)
		Me.lvwAccountsList.Name = "lvwAccountsList"
		Me.lvwAccountsList.Size = New System.Drawing.Size(10, 10)
		Me.lvwAccountsList.TabIndex = 111
		Me.lvwAccountsList.UseCompatibleStateImageBehavior = False
		Me.lvwAccountsList.Visible = False
		'
		'AccountCountLabel
		'
		Me.AccountCountLabel.Location = New System.Drawing.Point(664, 229)
		Me.AccountCountLabel.Name = "Label4"
		Me.AccountCountLabel.Size = New System.Drawing.Size(10, 10)
		Me.AccountCountLabel.TabIndex = 102
		Me.AccountCountLabel.Text = "Profile Name:"
		Me.AccountCountLabel.Visible = False
		'
		'AllAccountsRadio
		'
		Me.AllAccountsRadio.Location = New System.Drawing.Point(660, 254)
		Me.AllAccountsRadio.Name = "optProfUserGroup"
		Me.AllAccountsRadio.Size = New System.Drawing.Size(11, 18)
		Me.AllAccountsRadio.TabIndex = 97
		Me.AllAccountsRadio.TabStop = True
		Me.AllAccountsRadio.Text = "Select a Scan Profile (Users / Groups)"
		Me.AllAccountsRadio.UseVisualStyleBackColor = True
		Me.AllAccountsRadio.Visible = False
		'
		'cmdClose
		'
		Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
		Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdClose.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdClose.Location = New System.Drawing.Point(607, 419)
		Me.cmdClose.Name = "cmdClose"
		Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdClose.Size = New System.Drawing.Size(73, 25)
		Me.cmdClose.TabIndex = 110
		Me.cmdClose.Text = "C&lose"
		Me.cmdClose.UseVisualStyleBackColor = True
		'
		'cmdOK
		'
		Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
		Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdOK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdOK.Location = New System.Drawing.Point(449, 419)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdOK.Size = New System.Drawing.Size(73, 25)
		Me.cmdOK.TabIndex = 109
		Me.cmdOK.Text = "&OK"
		Me.cmdOK.UseVisualStyleBackColor = True
		'
		'cmdCancel
		'
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Location = New System.Drawing.Point(528, 419)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.Size = New System.Drawing.Size(73, 25)
		Me.cmdCancel.TabIndex = 108
		Me.cmdCancel.Text = "&Cancel"
		Me.cmdCancel.UseVisualStyleBackColor = True
		'
		'frUserListServerSelection
		'
		Me.frUserListServerSelection.BackColor = System.Drawing.SystemColors.Control
		Me.frUserListServerSelection.Controls.Add(Me.SelectionLabel)
		Me.frUserListServerSelection.Controls.Add(Me.SortCombo)
		Me.frUserListServerSelection.Controls.Add(Me.MainToolStrip)
		Me.frUserListServerSelection.Controls.Add(Me.BackButton)
		Me.frUserListServerSelection.Controls.Add(Me.AccountCountLabel)
		Me.frUserListServerSelection.Controls.Add(Me.ClearButton)
		Me.frUserListServerSelection.Controls.Add(Me.AllAccountsRadio)
		Me.frUserListServerSelection.Controls.Add(Me.SaveButton)
		Me.frUserListServerSelection.Controls.Add(Me.PreviewButton)
		Me.frUserListServerSelection.Controls.Add(Me.FolderRadio)
		Me.frUserListServerSelection.Controls.Add(Me.GroupRadio)
		Me.frUserListServerSelection.Controls.Add(Me.tvwUserListServers)
		Me.frUserListServerSelection.Controls.Add(Me.tvwSelected)
		Me.frUserListServerSelection.Controls.Add(Me.lblUserSelection)
		Me.frUserListServerSelection.Cursor = System.Windows.Forms.Cursors.Default
		Me.frUserListServerSelection.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.frUserListServerSelection.ForeColor = System.Drawing.SystemColors.ControlText
		Me.frUserListServerSelection.Location = New System.Drawing.Point(-5, 81)
		Me.frUserListServerSelection.Name = "frUserListServerSelection"
		Me.frUserListServerSelection.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.frUserListServerSelection.Size = New System.Drawing.Size(691, 329)
		Me.frUserListServerSelection.TabIndex = 115
		Me.frUserListServerSelection.Text = "Domains/Servers: "
		'
		'FolderRadio
		'
		Me.FolderRadio.Location = New System.Drawing.Point(664, 217)
		Me.FolderRadio.Name = "optProfComputer"
		Me.FolderRadio.Size = New System.Drawing.Size(10, 18)
		Me.FolderRadio.TabIndex = 87
		Me.FolderRadio.Text = "Select a Scan Profile (Computers)"
		Me.FolderRadio.UseVisualStyleBackColor = True
		Me.FolderRadio.Visible = False
		'
		'GroupRadio
		'
		Me.GroupRadio.Checked = True
		Me.GroupRadio.Location = New System.Drawing.Point(659, 36)
		Me.GroupRadio.Name = "optSelectServer"
		Me.GroupRadio.Size = New System.Drawing.Size(10, 10)
		Me.GroupRadio.TabIndex = 86
		Me.GroupRadio.TabStop = True
		Me.GroupRadio.Text = "Select a server to view all the available accounts"
		Me.GroupRadio.UseVisualStyleBackColor = True
		Me.GroupRadio.Visible = False
		'
		'tvwUserListServers
		'
		Me.tvwUserListServers.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvwUserListServers.HideSelection = False
		Me.tvwUserListServers.ImageIndex = 0
		Me.tvwUserListServers.ImageList = Me.img16by16
		Me.tvwUserListServers.Indent = 24
		Me.tvwUserListServers.ItemHeight = 20
		Me.tvwUserListServers.Location = New System.Drawing.Point(19, 50)
		Me.tvwUserListServers.Name = "tvwUserListServers"
		Me.tvwUserListServers.SelectedImageIndex = 0
		Me.tvwUserListServers.Size = New System.Drawing.Size(529, 239)
		Me.tvwUserListServers.TabIndex = 24
		'
		'img16by16
		'
		Me.img16by16.ImageStream = CType(resources.GetObject("img16by16.ImageStream"), System.Windows.Forms.ImageListStreamer)
		Me.img16by16.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.img16by16.Images.SetKeyName(0, "computers")
		Me.img16by16.Images.SetKeyName(1, "report")
		Me.img16by16.Images.SetKeyName(2, "new")
		Me.img16by16.Images.SetKeyName(3, "refresh1")
		Me.img16by16.Images.SetKeyName(4, "export_old")
		Me.img16by16.Images.SetKeyName(5, "ipsecurity")
		Me.img16by16.Images.SetKeyName(6, "password")
		Me.img16by16.Images.SetKeyName(7, "lockout")
		Me.img16by16.Images.SetKeyName(8, "saasanam")
		Me.img16by16.Images.SetKeyName(9, "key")
		Me.img16by16.Images.SetKeyName(10, "printer")
		Me.img16by16.Images.SetKeyName(11, "print")
		Me.img16by16.Images.SetKeyName(12, "props")
		Me.img16by16.Images.SetKeyName(13, "net1")
		Me.img16by16.Images.SetKeyName(14, "preview_old")
		Me.img16by16.Images.SetKeyName(15, "event")
		Me.img16by16.Images.SetKeyName(16, "net")
		Me.img16by16.Images.SetKeyName(17, "computer")
		Me.img16by16.Images.SetKeyName(18, "user")
		Me.img16by16.Images.SetKeyName(19, "share")
		Me.img16by16.Images.SetKeyName(20, "share1")
		Me.img16by16.Images.SetKeyName(21, "users")
		Me.img16by16.Images.SetKeyName(22, "close_all")
		Me.img16by16.Images.SetKeyName(23, "minimize_all")
		Me.img16by16.Images.SetKeyName(24, "service")
		Me.img16by16.Images.SetKeyName(25, "restore_all")
		Me.img16by16.Images.SetKeyName(26, "print_setup")
		Me.img16by16.Images.SetKeyName(27, "props1")
		Me.img16by16.Images.SetKeyName(28, "torch")
		Me.img16by16.Images.SetKeyName(29, "computererror")
		Me.img16by16.Images.SetKeyName(30, "stand")
		Me.img16by16.Images.SetKeyName(31, "domainerror")
		Me.img16by16.Images.SetKeyName(32, "custom")
		Me.img16by16.Images.SetKeyName(33, "filter_old")
		Me.img16by16.Images.SetKeyName(34, "filterold1")
		Me.img16by16.Images.SetKeyName(35, "customize")
		Me.img16by16.Images.SetKeyName(36, "exportplus")
		Me.img16by16.Images.SetKeyName(37, "printplus")
		Me.img16by16.Images.SetKeyName(38, "favorites")
		Me.img16by16.Images.SetKeyName(39, "warn")
		Me.img16by16.Images.SetKeyName(40, "clock")
		Me.img16by16.Images.SetKeyName(41, "unchecked1")
		Me.img16by16.Images.SetKeyName(42, "checked1")
		Me.img16by16.Images.SetKeyName(43, "greencomputersel")
		Me.img16by16.Images.SetKeyName(44, "greencomputer")
		Me.img16by16.Images.SetKeyName(45, "dots")
		Me.img16by16.Images.SetKeyName(46, "dotsexp")
		Me.img16by16.Images.SetKeyName(47, "branch_old")
		Me.img16by16.Images.SetKeyName(48, "value")
		Me.img16by16.Images.SetKeyName(49, "error")
		Me.img16by16.Images.SetKeyName(50, "cancelled")
		Me.img16by16.Images.SetKeyName(51, "export1")
		Me.img16by16.Images.SetKeyName(52, "preview1")
		Me.img16by16.Images.SetKeyName(53, "branch")
		Me.img16by16.Images.SetKeyName(54, "systeminfo")
		Me.img16by16.Images.SetKeyName(55, "preview3")
		Me.img16by16.Images.SetKeyName(56, "filter2")
		Me.img16by16.Images.SetKeyName(57, "email")
		Me.img16by16.Images.SetKeyName(58, "find")
		Me.img16by16.Images.SetKeyName(59, "filter1")
		Me.img16by16.Images.SetKeyName(60, "refresh")
		Me.img16by16.Images.SetKeyName(61, "filter")
		Me.img16by16.Images.SetKeyName(62, "export")
		Me.img16by16.Images.SetKeyName(63, "preview")
		Me.img16by16.Images.SetKeyName(64, "Forest")
		'
		'tvwSelected
		'
		Me.tvwSelected.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.tvwSelected.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvwSelected.Indent = 24
		Me.tvwSelected.ItemHeight = 20
		Me.tvwSelected.Location = New System.Drawing.Point(629, 201)
		Me.tvwSelected.Name = "tvwSelected"
		Me.tvwSelected.Size = New System.Drawing.Size(10, 10)
		Me.tvwSelected.TabIndex = 84
		Me.tvwSelected.Visible = False
		'
		'lblUserSelection
		'
		Me.lblUserSelection.BackColor = System.Drawing.SystemColors.Control
		Me.lblUserSelection.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblUserSelection.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblUserSelection.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblUserSelection.Location = New System.Drawing.Point(662, 11)
		Me.lblUserSelection.Name = "lblUserSelection"
		Me.lblUserSelection.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblUserSelection.Size = New System.Drawing.Size(10, 22)
		Me.lblUserSelection.TabIndex = 85
		Me.lblUserSelection.Text = "Select a server to view all the available accounts"
		Me.lblUserSelection.Visible = False
		'
		'lblBanner
		'
		Me.lblBanner.BackColor = System.Drawing.Color.White
		Me.lblBanner.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblBanner.Location = New System.Drawing.Point(71, 1)
		Me.lblBanner.Name = "lblBanner"
		Me.lblBanner.Size = New System.Drawing.Size(530, 21)
		Me.lblBanner.TabIndex = 104
		Me.lblBanner.Text = "Label1"
		Me.lblBanner.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'ButtonLayoutPanel
		'
		Me.ButtonLayoutPanel.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.OutsetPartial
		Me.ButtonLayoutPanel.ColumnCount = 1
		Me.ButtonLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
		Me.ButtonLayoutPanel.Location = New System.Drawing.Point(-5, 412)
		Me.ButtonLayoutPanel.Name = "Sep2"
		Me.ButtonLayoutPanel.RowCount = 1
		Me.ButtonLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
		Me.ButtonLayoutPanel.Size = New System.Drawing.Size(689, 3)
		Me.ButtonLayoutPanel.TabIndex = 107
		'
		'ProgressLabel
		'
		Me.ProgressLabel.BackColor = System.Drawing.Color.White
		Me.ProgressLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.ProgressLabel.Location = New System.Drawing.Point(15, 21)
		Me.ProgressLabel.Name = "lblDescription"
		Me.ProgressLabel.Size = New System.Drawing.Size(586, 51)
		Me.ProgressLabel.TabIndex = 105
		Me.ProgressLabel.Text = "Label2"
		'
		'WarningLabel
		'
		Me.WarningLabel.Location = New System.Drawing.Point(140, 415)
		Me.WarningLabel.Name = "Label2"
		Me.WarningLabel.Size = New System.Drawing.Size(10, 10)
		Me.WarningLabel.TabIndex = 125
		Me.WarningLabel.Text = "Profile Name:"
		Me.WarningLabel.Visible = False
		'
		'ReportCombo
		'
		Me.ReportCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.ReportCombo.FormattingEnabled = True
		Me.ReportCombo.Location = New System.Drawing.Point(188, 424)
		Me.ReportCombo.Name = "cboSavedAccProfile"
		Me.ReportCombo.Size = New System.Drawing.Size(10, 21)
		Me.ReportCombo.TabIndex = 123
		Me.ReportCombo.Visible = False
		'
		'frSelectAccounts
		'
		Me.frSelectAccounts.BackColor = System.Drawing.SystemColors.Control
		Me.frSelectAccounts.Controls.Add(Me.BrowseButton)
		Me.frSelectAccounts.Controls.Add(Me.RefreshButton)
		Me.frSelectAccounts.Controls.Add(Me.StatusLabel)
		Me.frSelectAccounts.Controls.Add(Me.ServerLabel)
		Me.frSelectAccounts.Controls.Add(Me.DomainCombo)
		Me.frSelectAccounts.Controls.Add(Me.ApplyButton)
		Me.frSelectAccounts.Controls.Add(Me.HelpButton)
		Me.frSelectAccounts.Controls.Add(Me.PrintButton)
		Me.frSelectAccounts.Controls.Add(Me.SearchTextBox)
		Me.frSelectAccounts.Controls.Add(Me.NoteLabel)
		Me.frSelectAccounts.Controls.Add(Me.cmdRemoveAccntFromList)
		Me.frSelectAccounts.Controls.Add(Me.lvwSelectedAccounts)
		Me.frSelectAccounts.Controls.Add(Me.Label6)
		Me.frSelectAccounts.Cursor = System.Windows.Forms.Cursors.Default
		Me.frSelectAccounts.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.frSelectAccounts.ForeColor = System.Drawing.SystemColors.ControlText
		Me.frSelectAccounts.Location = New System.Drawing.Point(-5, 81)
		Me.frSelectAccounts.Name = "frSelectAccounts"
		Me.frSelectAccounts.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.frSelectAccounts.Size = New System.Drawing.Size(691, 329)
		Me.frSelectAccounts.TabIndex = 118
		Me.frSelectAccounts.Text = "Domains/Servers: "
		'
		'cmdRemoveAccntFromList
		'
		Me.cmdRemoveAccntFromList.BackColor = System.Drawing.SystemColors.Control
		Me.cmdRemoveAccntFromList.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdRemoveAccntFromList.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdRemoveAccntFromList.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdRemoveAccntFromList.Location = New System.Drawing.Point(615, 119)
		Me.cmdRemoveAccntFromList.Name = "cmdRemoveAccntFromList"
		Me.cmdRemoveAccntFromList.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdRemoveAccntFromList.Size = New System.Drawing.Size(70, 25)
		Me.cmdRemoveAccntFromList.TabIndex = 34
		Me.cmdRemoveAccntFromList.Text = "Re&move"
		Me.cmdRemoveAccntFromList.UseVisualStyleBackColor = True
		'
		'lvwSelectedAccounts
		'
		Me.lvwSelectedAccounts.BackColor = System.Drawing.SystemColors.Window
		Me.lvwSelectedAccounts.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lvwSelectedAccounts.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lvwSelectedAccounts.LabelEdit = True
		Me.lvwSelectedAccounts.Location = New System.Drawing.Point(16, 119)
		Me.lvwSelectedAccounts.Name = "lvwSelectedAccounts"
		Me.lvwSelectedAccounts.Size = New System.Drawing.Size(593, 206)
		Me.lvwSelectedAccounts.TabIndex = 33
		Me.lvwSelectedAccounts.UseCompatibleStateImageBehavior = False
		'
		'Label6
		'
		Me.Label6.BackColor = System.Drawing.SystemColors.Control
		Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label6.Location = New System.Drawing.Point(15, 104)
		Me.Label6.Name = "Label6"
		Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label6.Size = New System.Drawing.Size(145, 18)
		Me.Label6.TabIndex = 78
		Me.Label6.Text = "Selected Accounts:"
		'
		'lblShareSelection
		'
		Me.lblShareSelection.AutoSize = True
		Me.lblShareSelection.BackColor = System.Drawing.SystemColors.Control
		Me.lblShareSelection.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblShareSelection.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblShareSelection.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblShareSelection.Location = New System.Drawing.Point(13, 14)
		Me.lblShareSelection.Name = "lblShareSelection"
		Me.lblShareSelection.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblShareSelection.Size = New System.Drawing.Size(284, 13)
		Me.lblShareSelection.TabIndex = 81
		Me.lblShareSelection.Text = "Select one or more server(s) to enumerate shared folders"
		'
		'tvwSharedFolderListServers
		'
		Me.tvwSharedFolderListServers.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvwSharedFolderListServers.Indent = 24
		Me.tvwSharedFolderListServers.Location = New System.Drawing.Point(13, 36)
		Me.tvwSharedFolderListServers.Name = "tvwSharedFolderListServers"
		Me.tvwSharedFolderListServers.Size = New System.Drawing.Size(268, 266)
		Me.tvwSharedFolderListServers.TabIndex = 25
		'
		'frShareListServerSelection
		'
		Me.frShareListServerSelection.BackColor = System.Drawing.SystemColors.Control
		Me.frShareListServerSelection.Controls.Add(Me.tvwSharedFolderListServers)
		Me.frShareListServerSelection.Controls.Add(Me.lblShareSelection)
		Me.frShareListServerSelection.Cursor = System.Windows.Forms.Cursors.Default
		Me.frShareListServerSelection.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.frShareListServerSelection.ForeColor = System.Drawing.SystemColors.ControlText
		Me.frShareListServerSelection.Location = New System.Drawing.Point(-5, 81)
		Me.frShareListServerSelection.Name = "frShareListServerSelection"
		Me.frShareListServerSelection.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.frShareListServerSelection.Size = New System.Drawing.Size(691, 329)
		Me.frShareListServerSelection.TabIndex = 116
		Me.frShareListServerSelection.Text = "Domains/Servers: "
		'
		'ReuseEnumerationCheckBox
		'
		Me.ReuseEnumerationCheckBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.ReuseEnumerationCheckBox.Location = New System.Drawing.Point(43, 417)
		Me.ReuseEnumerationCheckBox.Name = "chkUsethisEnum"
		Me.ReuseEnumerationCheckBox.Size = New System.Drawing.Size(10, 10)
		Me.ReuseEnumerationCheckBox.TabIndex = 119
		Me.ReuseEnumerationCheckBox.Text = "&Use this enumeration for future use"
		Me.ReuseEnumerationCheckBox.UseVisualStyleBackColor = False
		Me.ReuseEnumerationCheckBox.Visible = False
		'
		'SavedProfilesComboBox
		'
		Me.SavedProfilesComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.SavedProfilesComboBox.FormattingEnabled = True
		Me.SavedProfilesComboBox.Location = New System.Drawing.Point(156, 417)
		Me.SavedProfilesComboBox.Name = "cboSavedProfiles"
		Me.SavedProfilesComboBox.Size = New System.Drawing.Size(10, 21)
		Me.SavedProfilesComboBox.TabIndex = 122
		Me.SavedProfilesComboBox.Visible = False
		'
		'PermissionWizardForm
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(681, 446)
		Me.Controls.Add(Me.frFolders)
		Me.Controls.Add(Me.frSelectAccounts)
		Me.Controls.Add(Me.fraReportSelection)
		Me.Controls.Add(Me.MainLayoutPanel)
		Me.Controls.Add(Me.frUserListServerSelection)
		Me.Controls.Add(Me.WarningLabel)
		Me.Controls.Add(Me.ReportCombo)
		Me.Controls.Add(Me.frShareListServerSelection)
		Me.Controls.Add(Me.SelectAllButton)
		Me.Controls.Add(Me.lvwAccountsList)
		Me.Controls.Add(Me.cmdAddAccntToList)
		Me.Controls.Add(Me.ReuseEnumerationCheckBox)
		Me.Controls.Add(Me.lblBanner)
		Me.Controls.Add(Me.lblInfo)
		Me.Controls.Add(Me.SavedProfilesComboBox)
		Me.Controls.Add(Me.cmdClose)
		Me.Controls.Add(Me.cmdOK)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.Frame12)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.ButtonLayoutPanel)
		Me.Controls.Add(Me.LogoPictureBox)
		Me.Controls.Add(Me.ProgressLabel)
		Me.Controls.Add(Me.IconPictureBox)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmBRWizardForPermission"
		Me.ShowIcon = False
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "frmBRWizardForPermission.vb"
		Me.frFolders.ResumeLayout(False)
		Me.frFolders.PerformLayout()
		Me.OptionsGroup.ResumeLayout(False)
		Me.OptionsGroup.PerformLayout()
		Me.fraReportSelection.ResumeLayout(False)
		Me.Frame12.ResumeLayout(False)
		Me.Frame12.PerformLayout()
		CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.IconPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
		Me.MainToolStrip.ResumeLayout(False)
		Me.MainToolStrip.PerformLayout()
		Me.frUserListServerSelection.ResumeLayout(False)
		Me.frUserListServerSelection.PerformLayout()
		Me.frSelectAccounts.ResumeLayout(False)
		Me.frSelectAccounts.PerformLayout()
		Me.frShareListServerSelection.ResumeLayout(False)
		Me.frShareListServerSelection.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
#End Region
End Class
End Namespace
