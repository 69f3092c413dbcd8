Namespace ReportSelection
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigurationSettingsForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConfigurationSettingsForm))
        Dim dataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim Node1 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Database Settings")
        Dim Node2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Computer Enumeration")
        Dim Node3 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Domain Credentials")
        Dim Node4 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("E-mail Settings", 0, 0)
        Dim Node5 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("User Connection Profiles", 3, 3)
        Dim Node6 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Settings", 7, 7, New System.Windows.Forms.TreeNode() {Node1, Node2, Node3, Node4, Node5})
        Dim dataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.DatabaseOptionGroup = New System.Windows.Forms.GroupBox
        Me.MultipleDatabaseOption = New System.Windows.Forms.RadioButton
        Me.SingleDatabaseOption = New System.Windows.Forms.RadioButton
        Me.SqlPasswordBox = New System.Windows.Forms.TextBox
        Me.ButtonLayoutPanel = New System.Windows.Forms.TableLayoutPanel
        Me.OkButton = New System.Windows.Forms.Button
        Me.CancelActionButton = New System.Windows.Forms.Button
        Me.SqlUserNameComboBox = New System.Windows.Forms.ComboBox
        Me.PasswordLabel = New System.Windows.Forms.Label
        Me.UserNameLabel = New System.Windows.Forms.Label
        Me.SqlAuthOption = New System.Windows.Forms.RadioButton
        Me.WindowsAuthOption = New System.Windows.Forms.RadioButton
        Me.AuthModeLabel = New System.Windows.Forms.Label
        Me.SqlServerGroup = New System.Windows.Forms.GroupBox
        Me.SqlServerIcon = New System.Windows.Forms.PictureBox
        Me.SqlServerNameBox = New System.Windows.Forms.TextBox
        Me.SqlServerExampleLabel = New System.Windows.Forms.Label
        Me.SqlServerLabel = New System.Windows.Forms.Label
        Me.editForest = New System.Windows.Forms.ToolStripButton
        Me.SqlPanel = New System.Windows.Forms.Panel
        Me.DatabaseTypePanel = New System.Windows.Forms.Panel
        Me.MdbDatabaseOption = New System.Windows.Forms.RadioButton
        Me.SqlDatabaseOption = New System.Windows.Forms.RadioButton
        Me.ForestNewEditSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.ForestEditDeleteSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.newforest = New System.Windows.Forms.ToolStripButton
        Me.DeleteForest = New System.Windows.Forms.ToolStripButton
        Me.ConnectForestButton = New System.Windows.Forms.ToolStripButton
        Me.ForestDeleteRefreshSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.ForestRefreshConnectSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.RefreshForestButton = New System.Windows.Forms.ToolStripButton
        Me.NetBrowserDescriptionLabel = New System.Windows.Forms.Label
        Me.NetBrowserOption = New System.Windows.Forms.RadioButton
        Me.SampleEmailLabel = New System.Windows.Forms.Label
        Me.ActiveDirectoryOption = New System.Windows.Forms.RadioButton
        Me.FromAddressBox = New System.Windows.Forms.TextBox
        Me.EmptyPanel = New System.Windows.Forms.Panel
        Me.EmptyDetailsLabel = New System.Windows.Forms.Label
        Me.ValidationToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.FromAddressLabel = New System.Windows.Forms.Label
        Me.EmailLayoutPanel = New System.Windows.Forms.TableLayoutPanel
        Me.SmtpServerBox = New System.Windows.Forms.TextBox
        Me.SenderNameHintLabel = New System.Windows.Forms.Label
        Me.ActiveDirectoryDescriptionLabel = New System.Windows.Forms.Label
        Me.EnumerationPanel = New System.Windows.Forms.Panel
        Me.EmailSettingsPanel = New System.Windows.Forms.Panel
        Me.SmtpServerLabel = New System.Windows.Forms.Label
        Me.SmtpServerDescriptionLabel = New System.Windows.Forms.Label
        Me.ForestToolStrip = New System.Windows.Forms.ToolStrip
        Me.ForestNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ForestStatusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DomainNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.UserNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ConnectionsGrid = New System.Windows.Forms.DataGridView
        Me.PasswordColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ConnectionStatusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ConnectionAddEditSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.newconnection = New System.Windows.Forms.ToolStripButton
        Me.ConnectionsPanel = New System.Windows.Forms.Panel
        Me.ConnectionToolStrip = New System.Windows.Forms.ToolStrip
        Me.editconnection = New System.Windows.Forms.ToolStripButton
        Me.ConnectionEditDeleteSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.deleteconnection = New System.Windows.Forms.ToolStripButton
        Me.ConnectionDeleteConnectSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.ConnectButton = New System.Windows.Forms.ToolStripButton
        Me.ConnectionConnectAddSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.AddForestButton = New System.Windows.Forms.ToolStripButton
        Me.ConnectionRefreshSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.RefreshConnectionsButton = New System.Windows.Forms.ToolStripButton
        Me.trvSettings = New System.Windows.Forms.TreeView
        Me.ConfigImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.MainSplitContainer = New System.Windows.Forms.SplitContainer
        Me.ProfileManagerPanel = New System.Windows.Forms.Panel
        Me.ProfileToolStrip = New System.Windows.Forms.ToolStrip
        Me.AddProfileButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.EditProfileButton = New System.Windows.Forms.ToolStripButton
        Me.ProfileEditRemoveSeparator = New System.Windows.Forms.ToolStripSeparator
        Me.RemoveProfile = New System.Windows.Forms.ToolStripButton
        Me.lstProfiles = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ForestSettingsPanel = New System.Windows.Forms.Panel
        Me.ForestGrid = New System.Windows.Forms.DataGridView
        Me.ForestDcNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ForestUserNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ForestPasswordColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.HeaderPanel = New System.Windows.Forms.Panel
        Me.HeaderDescriptionLabel = New System.Windows.Forms.Label
        Me.HeaderLabel = New System.Windows.Forms.Label
        Me.HeaderIcon = New System.Windows.Forms.PictureBox
        Me.BalloonToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.HeaderLayoutPanel = New System.Windows.Forms.TableLayoutPanel
        Me.ContextHelp = New System.Windows.Forms.HelpProvider
        Me.DatabaseOptionGroup.SuspendLayout()
        Me.ButtonLayoutPanel.SuspendLayout()
        Me.SqlServerGroup.SuspendLayout()
        CType(Me.SqlServerIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SqlPanel.SuspendLayout()
        Me.DatabaseTypePanel.SuspendLayout()
        Me.EmptyPanel.SuspendLayout()
        Me.EnumerationPanel.SuspendLayout()
        Me.EmailSettingsPanel.SuspendLayout()
        Me.ForestToolStrip.SuspendLayout()
        CType(Me.ConnectionsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ConnectionsPanel.SuspendLayout()
        Me.ConnectionToolStrip.SuspendLayout()
        CType(Me.MainSplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MainSplitContainer.Panel1.SuspendLayout()
        Me.MainSplitContainer.Panel2.SuspendLayout()
        Me.MainSplitContainer.SuspendLayout()
        Me.ProfileManagerPanel.SuspendLayout()
        Me.ProfileToolStrip.SuspendLayout()
        Me.ForestSettingsPanel.SuspendLayout()
        CType(Me.ForestGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.HeaderPanel.SuspendLayout()
        CType(Me.HeaderIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DatabaseOptionGroup
        '
        Me.DatabaseOptionGroup.Controls.Add(Me.MultipleDatabaseOption)
        Me.DatabaseOptionGroup.Controls.Add(Me.SingleDatabaseOption)
        Me.DatabaseOptionGroup.ForeColor = System.Drawing.SystemColors.ControlText
        Me.DatabaseOptionGroup.Location = New System.Drawing.Point(32, 53)
        Me.DatabaseOptionGroup.Name = "grpDatabaseOption"
        Me.DatabaseOptionGroup.Size = New System.Drawing.Size(357, 61)
        Me.DatabaseOptionGroup.TabIndex = 61
        Me.DatabaseOptionGroup.TabStop = False
        Me.DatabaseOptionGroup.Text = "Database Option"
        '
        'MultipleDatabaseOption
        '
        Me.MultipleDatabaseOption.AutoSize = True
        Me.MultipleDatabaseOption.Location = New System.Drawing.Point(14, 38)
        Me.MultipleDatabaseOption.Name = "OptMultipleDB"
        Me.MultipleDatabaseOption.Size = New System.Drawing.Size(313, 17)
        Me.MultipleDatabaseOption.TabIndex = 1
        Me.MultipleDatabaseOption.Text = "Use a separate database for each instance of the application"
        Me.MultipleDatabaseOption.UseVisualStyleBackColor = True
        '
        'SingleDatabaseOption
        '
        Me.SingleDatabaseOption.AutoSize = True
        Me.SingleDatabaseOption.Checked = True
        Me.SingleDatabaseOption.Location = New System.Drawing.Point(15, 18)
        Me.SingleDatabaseOption.Name = "optSingleDB"
        Me.SingleDatabaseOption.Size = New System.Drawing.Size(325, 17)
        Me.SingleDatabaseOption.TabIndex = 0
        Me.SingleDatabaseOption.TabStop = True
        Me.SingleDatabaseOption.Text = "Use a single central database for all instances of the application"
        Me.SingleDatabaseOption.UseVisualStyleBackColor = True
        '
        'SqlPasswordBox
        '
        Me.SqlPasswordBox.Location = New System.Drawing.Point(184, 219)
        Me.SqlPasswordBox.Name = "txtSQLPassword"
        Me.SqlPasswordBox.Size = New System.Drawing.Size(194, 20)
        Me.SqlPasswordBox.TabIndex = 59
        Me.SqlPasswordBox.UseSystemPasswordChar = True
        '
        'ButtonLayoutPanel
        '
        Me.ButtonLayoutPanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonLayoutPanel.ColumnCount = 2
        Me.ButtonLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ButtonLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ButtonLayoutPanel.Controls.Add(Me.OkButton, 0, 0)
        Me.ButtonLayoutPanel.Controls.Add(Me.CancelActionButton, 1, 0)
        Me.ButtonLayoutPanel.Location = New System.Drawing.Point(486, 406)
        Me.ButtonLayoutPanel.Name = "TableLayoutPanel1"
        Me.ButtonLayoutPanel.RowCount = 1
        Me.ButtonLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ButtonLayoutPanel.Size = New System.Drawing.Size(146, 32)
        Me.ButtonLayoutPanel.TabIndex = 11
        '
        'OkButton
        '
        Me.OkButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OkButton.Location = New System.Drawing.Point(3, 4)
        Me.OkButton.Name = "OK_Button"
        Me.OkButton.Size = New System.Drawing.Size(67, 23)
        Me.OkButton.TabIndex = 3
        Me.OkButton.Text = "&OK"
        '
        'CancelActionButton
        '
        Me.CancelActionButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CancelActionButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelActionButton.Location = New System.Drawing.Point(76, 4)
        Me.CancelActionButton.Name = "Cancel_Button"
        Me.CancelActionButton.Size = New System.Drawing.Size(67, 23)
        Me.CancelActionButton.TabIndex = 4
        Me.CancelActionButton.Text = "&Cancel"
        '
        'SqlUserNameComboBox
        '
        Me.SqlUserNameComboBox.FormattingEnabled = True
        Me.SqlUserNameComboBox.Location = New System.Drawing.Point(184, 190)
        Me.SqlUserNameComboBox.Name = "cboSQLUserName"
        Me.SqlUserNameComboBox.Size = New System.Drawing.Size(194, 21)
        Me.SqlUserNameComboBox.TabIndex = 58
        '
        'PasswordLabel
        '
        Me.PasswordLabel.AutoSize = True
        Me.PasswordLabel.Location = New System.Drawing.Point(122, 222)
        Me.PasswordLabel.Name = "Label4"
        Me.PasswordLabel.Size = New System.Drawing.Size(56, 13)
        Me.PasswordLabel.TabIndex = 57
        Me.PasswordLabel.Text = "Password:"
        Me.PasswordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'UserNameLabel
        '
        Me.UserNameLabel.AutoSize = True
        Me.UserNameLabel.Location = New System.Drawing.Point(115, 193)
        Me.UserNameLabel.Name = "Label3"
        Me.UserNameLabel.Size = New System.Drawing.Size(63, 13)
        Me.UserNameLabel.TabIndex = 56
        Me.UserNameLabel.Text = "User Name:"
        Me.UserNameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SqlAuthOption
        '
        Me.SqlAuthOption.AutoSize = True
        Me.SqlAuthOption.Location = New System.Drawing.Point(77, 166)
        Me.SqlAuthOption.Name = "optSqlAuth"
        Me.SqlAuthOption.Size = New System.Drawing.Size(151, 17)
        Me.SqlAuthOption.TabIndex = 55
        Me.SqlAuthOption.Text = "SQL Server Authentication"
        Me.SqlAuthOption.UseVisualStyleBackColor = True
        '
        'WindowsAuthOption
        '
        Me.WindowsAuthOption.AutoSize = True
        Me.WindowsAuthOption.Location = New System.Drawing.Point(77, 142)
        Me.WindowsAuthOption.Name = "optWinAuth"
        Me.WindowsAuthOption.Size = New System.Drawing.Size(263, 17)
        Me.WindowsAuthOption.TabIndex = 54
        Me.WindowsAuthOption.Text = "Windows Authentication (Currently logged on user)"
        Me.WindowsAuthOption.UseVisualStyleBackColor = True
        '
        'AuthModeLabel
        '
        Me.AuthModeLabel.AutoSize = True
        Me.AuthModeLabel.Location = New System.Drawing.Point(55, 125)
        Me.AuthModeLabel.Name = "Label2"
        Me.AuthModeLabel.Size = New System.Drawing.Size(108, 13)
        Me.AuthModeLabel.TabIndex = 53
        Me.AuthModeLabel.Text = "Authentication Mode:"
        '
        'SqlServerGroup
        '
        Me.SqlServerGroup.Controls.Add(Me.DatabaseOptionGroup)
        Me.SqlServerGroup.Controls.Add(Me.SqlPasswordBox)
        Me.SqlServerGroup.Controls.Add(Me.SqlUserNameComboBox)
        Me.SqlServerGroup.Controls.Add(Me.PasswordLabel)
        Me.SqlServerGroup.Controls.Add(Me.UserNameLabel)
        Me.SqlServerGroup.Controls.Add(Me.SqlAuthOption)
        Me.SqlServerGroup.Controls.Add(Me.WindowsAuthOption)
        Me.SqlServerGroup.Controls.Add(Me.AuthModeLabel)
        Me.SqlServerGroup.Controls.Add(Me.SqlServerIcon)
        Me.SqlServerGroup.Controls.Add(Me.SqlServerNameBox)
        Me.SqlServerGroup.Controls.Add(Me.SqlServerExampleLabel)
        Me.SqlServerGroup.Controls.Add(Me.SqlServerLabel)
        Me.SqlServerGroup.Location = New System.Drawing.Point(40, 63)
        Me.SqlServerGroup.Name = "GroupBox1"
        Me.SqlServerGroup.Size = New System.Drawing.Size(393, 243)
        Me.SqlServerGroup.TabIndex = 49
        Me.SqlServerGroup.TabStop = False
        '
        'SqlServerIcon
        '
        Me.SqlServerIcon.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.SqlServerIcon.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.SqlServerIcon.Location = New System.Drawing.Point(38, 120)
        Me.SqlServerIcon.Name = "PictureBox2"
        Me.SqlServerIcon.Size = New System.Drawing.Size(16, 21)
        Me.SqlServerIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.SqlServerIcon.TabIndex = 52
        Me.SqlServerIcon.TabStop = False
        '
        'SqlServerNameBox
        '
        Me.SqlServerNameBox.Location = New System.Drawing.Point(99, 13)
        Me.SqlServerNameBox.Name = "txtSQLSerName"
        Me.SqlServerNameBox.Size = New System.Drawing.Size(279, 20)
        Me.SqlServerNameBox.TabIndex = 50
        '
        'SqlServerExampleLabel
        '
        Me.SqlServerExampleLabel.AutoSize = True
        Me.SqlServerExampleLabel.Location = New System.Drawing.Point(103, 36)
        Me.SqlServerExampleLabel.Name = "lblsqleg"
        Me.SqlServerExampleLabel.Size = New System.Drawing.Size(96, 13)
        Me.SqlServerExampleLabel.TabIndex = 49
        Me.SqlServerExampleLabel.Text = "e.g., MSSQLSRV1"
        '
        'SqlServerLabel
        '
        Me.SqlServerLabel.AutoSize = True
        Me.SqlServerLabel.Location = New System.Drawing.Point(28, 16)
        Me.SqlServerLabel.Name = "lblSqlServer"
        Me.SqlServerLabel.Size = New System.Drawing.Size(65, 13)
        Me.SqlServerLabel.TabIndex = 48
        Me.SqlServerLabel.Text = "SQL Server:"
        Me.SqlServerLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'editForest
        '
        Me.editForest.Image = CType(resources.GetObject("editForest.Image"), System.Drawing.Image)
        Me.editForest.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.editForest.Name = "editForest"
        Me.editForest.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.editForest.Size = New System.Drawing.Size(47, 22)
        Me.editForest.Tag = "editconnection"
        Me.editForest.Text = "&Edit"
        '
        'SqlPanel
        '
        Me.SqlPanel.Controls.Add(Me.SqlServerGroup)
        Me.SqlPanel.Controls.Add(Me.DatabaseTypePanel)
        Me.SqlPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SqlPanel.Location = New System.Drawing.Point(0, 0)
        Me.SqlPanel.Name = "pnlSQL"
        Me.SqlPanel.Size = New System.Drawing.Size(466, 310)
        Me.SqlPanel.TabIndex = 23
        '
        'DatabaseTypePanel
        '
        Me.DatabaseTypePanel.Controls.Add(Me.MdbDatabaseOption)
        Me.DatabaseTypePanel.Controls.Add(Me.SqlDatabaseOption)
        Me.DatabaseTypePanel.Location = New System.Drawing.Point(5, 5)
        Me.DatabaseTypePanel.Name = "Panel2"
        Me.DatabaseTypePanel.Size = New System.Drawing.Size(417, 55)
        Me.DatabaseTypePanel.TabIndex = 48
        '
        'MdbDatabaseOption
        '
        Me.MdbDatabaseOption.AutoSize = True
        Me.MdbDatabaseOption.Location = New System.Drawing.Point(7, 10)
        Me.MdbDatabaseOption.Name = "optMDBDatabase"
        Me.MdbDatabaseOption.Size = New System.Drawing.Size(104, 17)
        Me.MdbDatabaseOption.TabIndex = 13
        Me.MdbDatabaseOption.Text = "Use MS Access "
        Me.MdbDatabaseOption.UseVisualStyleBackColor = True
        '
        'SqlDatabaseOption
        '
        Me.SqlDatabaseOption.AutoSize = True
        Me.SqlDatabaseOption.Location = New System.Drawing.Point(7, 34)
        Me.SqlDatabaseOption.Name = "optSQLDatabase"
        Me.SqlDatabaseOption.Size = New System.Drawing.Size(102, 17)
        Me.SqlDatabaseOption.TabIndex = 14
        Me.SqlDatabaseOption.Text = "Use SQL Server"
        Me.SqlDatabaseOption.UseVisualStyleBackColor = True
        '
        'ForestNewEditSeparator
        '
        Me.ForestNewEditSeparator.Name = "ToolStripSeparator6"
        Me.ForestNewEditSeparator.Size = New System.Drawing.Size(6, 25)
        '
        'ForestEditDeleteSeparator
        '
        Me.ForestEditDeleteSeparator.Name = "ToolStripSeparator7"
        Me.ForestEditDeleteSeparator.Size = New System.Drawing.Size(6, 25)
        '
        'newforest
        '
        Me.newforest.Image = CType(resources.GetObject("newforest.Image"), System.Drawing.Image)
        Me.newforest.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.newforest.Name = "newforest"
        Me.newforest.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.newforest.Size = New System.Drawing.Size(49, 22)
        Me.newforest.Tag = "newconnection"
        Me.newforest.Text = "&Add"
        '
        'DeleteForest
        '
        Me.DeleteForest.Image = CType(resources.GetObject("DeleteForest.Image"), System.Drawing.Image)
        Me.DeleteForest.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DeleteForest.Name = "DeleteForest"
        Me.DeleteForest.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.DeleteForest.Size = New System.Drawing.Size(60, 22)
        Me.DeleteForest.Tag = "deleteconnection"
        Me.DeleteForest.Text = "&Delete"
        '
        'ConnectForestButton
        '
        Me.ConnectForestButton.Image = CType(resources.GetObject("ConnectForest.Image"), System.Drawing.Image)
        Me.ConnectForestButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ConnectForestButton.Name = "ConnectForest"
        Me.ConnectForestButton.Size = New System.Drawing.Size(72, 22)
        Me.ConnectForestButton.Tag = "Connect"
        Me.ConnectForestButton.Text = "Connect"
        '
        'ForestDeleteRefreshSeparator
        '
        Me.ForestDeleteRefreshSeparator.Name = "ToolStripSeparator8"
        Me.ForestDeleteRefreshSeparator.Size = New System.Drawing.Size(6, 25)
        Me.ForestDeleteRefreshSeparator.Visible = False
        '
        'ForestRefreshConnectSeparator
        '
        Me.ForestRefreshConnectSeparator.Name = "ToolStripSeparator9"
        Me.ForestRefreshConnectSeparator.Size = New System.Drawing.Size(6, 25)
        '
        'RefreshForestButton
        '
        Me.RefreshForestButton.Image = CType(resources.GetObject("RefreshForest.Image"), System.Drawing.Image)
        Me.RefreshForestButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.RefreshForestButton.Name = "RefreshForest"
        Me.RefreshForestButton.Size = New System.Drawing.Size(66, 22)
        Me.RefreshForestButton.Tag = "refresh"
        Me.RefreshForestButton.Text = "Refresh"
        Me.RefreshForestButton.Visible = False
        '
        'NetBrowserDescriptionLabel
        '
        Me.NetBrowserDescriptionLabel.Location = New System.Drawing.Point(39, 36)
        Me.NetBrowserDescriptionLabel.Name = "lblNetBrowserDesc"
        Me.NetBrowserDescriptionLabel.Size = New System.Drawing.Size(396, 53)
        Me.NetBrowserDescriptionLabel.TabIndex = 2
        Me.NetBrowserDescriptionLabel.Text = resources.GetString("lblNetBrowserDesc.Text")
        '
        'NetBrowserOption
        '
        Me.NetBrowserOption.AutoSize = True
        Me.NetBrowserOption.Location = New System.Drawing.Point(19, 11)
        Me.NetBrowserOption.Name = "optNetBrowser"
        Me.NetBrowserOption.Size = New System.Drawing.Size(172, 17)
        Me.NetBrowserOption.TabIndex = 1
        Me.NetBrowserOption.Text = "Use Computer Browser Service"
        Me.NetBrowserOption.UseVisualStyleBackColor = True
        '
        'SampleEmailLabel
        '
        Me.SampleEmailLabel.Location = New System.Drawing.Point(96, 154)
        Me.SampleEmailLabel.Name = "lblsampleemail"
        Me.SampleEmailLabel.Size = New System.Drawing.Size(164, 23)
        Me.SampleEmailLabel.TabIndex = 6
        Me.SampleEmailLabel.Text = "E.x: someone@example.com"
        '
        'ActiveDirectoryOption
        '
        Me.ActiveDirectoryOption.AutoSize = True
        Me.ActiveDirectoryOption.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ActiveDirectoryOption.Location = New System.Drawing.Point(19, 111)
        Me.ActiveDirectoryOption.Name = "optAD"
        Me.ActiveDirectoryOption.Size = New System.Drawing.Size(166, 17)
        Me.ActiveDirectoryOption.TabIndex = 0
        Me.ActiveDirectoryOption.Text = "Use Active Directory Services"
        Me.ActiveDirectoryOption.UseVisualStyleBackColor = True
        '
        'FromAddressBox
        '
        Me.FromAddressBox.Location = New System.Drawing.Point(99, 122)
        Me.FromAddressBox.Name = "TextBox2"
        Me.FromAddressBox.Size = New System.Drawing.Size(249, 20)
        Me.FromAddressBox.TabIndex = 2
        '
        'EmptyPanel
        '
        Me.EmptyPanel.Controls.Add(Me.EmptyDetailsLabel)
        Me.EmptyPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EmptyPanel.Location = New System.Drawing.Point(0, 0)
        Me.EmptyPanel.Name = "pnlEmpty"
        Me.EmptyPanel.Size = New System.Drawing.Size(466, 310)
        Me.EmptyPanel.TabIndex = 0
        '
        'EmptyDetailsLabel
        '
        Me.EmptyDetailsLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EmptyDetailsLabel.Location = New System.Drawing.Point(28, 81)
        Me.EmptyDetailsLabel.Name = "lblemptydetails"
        Me.EmptyDetailsLabel.Size = New System.Drawing.Size(402, 40)
        Me.EmptyDetailsLabel.TabIndex = 0
        Me.EmptyDetailsLabel.Text = "This option is applicable for Domain\Server enumeration using Active Directory as " & _
            "the source."
        '
        'FromAddressLabel
        '
        Me.FromAddressLabel.AutoSize = True
        Me.FromAddressLabel.Location = New System.Drawing.Point(19, 125)
        Me.FromAddressLabel.Name = "lblemailaddress"
        Me.FromAddressLabel.Size = New System.Drawing.Size(74, 13)
        Me.FromAddressLabel.TabIndex = 4
        Me.FromAddressLabel.Text = "From Address:"
        Me.FromAddressLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'EmailLayoutPanel
        '
        Me.EmailLayoutPanel.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.OutsetPartial
        Me.EmailLayoutPanel.ColumnCount = 1
        Me.EmailLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.EmailLayoutPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.EmailLayoutPanel.Location = New System.Drawing.Point(0, 400)
        Me.EmailLayoutPanel.Name = "TableLayoutPanel3"
        Me.EmailLayoutPanel.RowCount = 1
        Me.EmailLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.EmailLayoutPanel.Size = New System.Drawing.Size(637, 3)
        Me.EmailLayoutPanel.TabIndex = 15
        '
        'SmtpServerBox
        '
        Me.SmtpServerBox.Location = New System.Drawing.Point(99, 43)
        Me.SmtpServerBox.Name = "TextBox1"
        Me.SmtpServerBox.Size = New System.Drawing.Size(249, 20)
        Me.SmtpServerBox.TabIndex = 1
        '
        'SenderNameHintLabel
        '
        Me.SenderNameHintLabel.Location = New System.Drawing.Point(16, 81)
        Me.SenderNameHintLabel.Name = "lblEmailDescription"
        Me.SenderNameHintLabel.Size = New System.Drawing.Size(346, 35)
        Me.SenderNameHintLabel.TabIndex = 2
        Me.SenderNameHintLabel.Text = "When you send e-mail, your name will appear in the from of the outgoing message." & _
            "Type your name as you would like it to appear."
        '
        'ActiveDirectoryDescriptionLabel
        '
        Me.ActiveDirectoryDescriptionLabel.Location = New System.Drawing.Point(39, 137)
        Me.ActiveDirectoryDescriptionLabel.Name = "lblADDesc"
        Me.ActiveDirectoryDescriptionLabel.Size = New System.Drawing.Size(405, 53)
        Me.ActiveDirectoryDescriptionLabel.TabIndex = 3
        Me.ActiveDirectoryDescriptionLabel.Text = "Queries your Directory Server to enumerate its computers. This option requires Do" & _
            "main Administrator privilege to connect to your domain controller. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'EnumerationPanel
        '
        Me.EnumerationPanel.Controls.Add(Me.ActiveDirectoryDescriptionLabel)
        Me.EnumerationPanel.Controls.Add(Me.NetBrowserDescriptionLabel)
        Me.EnumerationPanel.Controls.Add(Me.NetBrowserOption)
        Me.EnumerationPanel.Controls.Add(Me.ActiveDirectoryOption)
        Me.EnumerationPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EnumerationPanel.Location = New System.Drawing.Point(0, 0)
        Me.EnumerationPanel.Name = "pnlEnumeration"
        Me.EnumerationPanel.Size = New System.Drawing.Size(466, 310)
        Me.EnumerationPanel.TabIndex = 2
        '
        'EmailSettingsPanel
        '
        Me.EmailSettingsPanel.Controls.Add(Me.SampleEmailLabel)
        Me.EmailSettingsPanel.Controls.Add(Me.FromAddressBox)
        Me.EmailSettingsPanel.Controls.Add(Me.FromAddressLabel)
        Me.EmailSettingsPanel.Controls.Add(Me.SmtpServerBox)
        Me.EmailSettingsPanel.Controls.Add(Me.SenderNameHintLabel)
        Me.EmailSettingsPanel.Controls.Add(Me.SmtpServerLabel)
        Me.EmailSettingsPanel.Controls.Add(Me.SmtpServerDescriptionLabel)
        Me.EmailSettingsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EmailSettingsPanel.Location = New System.Drawing.Point(0, 0)
        Me.EmailSettingsPanel.Name = "pnlEmailSettings"
        Me.EmailSettingsPanel.Size = New System.Drawing.Size(466, 310)
        Me.EmailSettingsPanel.TabIndex = 0
        '
        'SmtpServerLabel
        '
        Me.SmtpServerLabel.Location = New System.Drawing.Point(13, 43)
        Me.SmtpServerLabel.Name = "lblServerName"
        Me.SmtpServerLabel.Size = New System.Drawing.Size(80, 17)
        Me.SmtpServerLabel.TabIndex = 1
        Me.SmtpServerLabel.Text = "SMTP Server:"
        Me.SmtpServerLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SmtpServerDescriptionLabel
        '
        Me.SmtpServerDescriptionLabel.Location = New System.Drawing.Point(16, 17)
        Me.SmtpServerDescriptionLabel.Name = "lblServerDescription"
        Me.SmtpServerDescriptionLabel.Size = New System.Drawing.Size(346, 22)
        Me.SmtpServerDescriptionLabel.TabIndex = 0
        Me.SmtpServerDescriptionLabel.Text = "An SMTP server is the server that is used for your outgoing e-mail."
        '
        'ForestToolStrip
        '
        Me.ForestToolStrip.CanOverflow = False
        Me.ForestToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ForestToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.newforest, Me.ForestNewEditSeparator, Me.editForest, Me.ForestEditDeleteSeparator, Me.DeleteForest, Me.ForestDeleteRefreshSeparator, Me.RefreshForestButton, Me.ForestRefreshConnectSeparator, Me.ConnectForestButton})
        Me.ForestToolStrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.ForestToolStrip.Location = New System.Drawing.Point(0, 0)
        Me.ForestToolStrip.Name = "forestMGROptions"
        Me.ForestToolStrip.Size = New System.Drawing.Size(466, 25)
        Me.ForestToolStrip.TabIndex = 0
        Me.ForestToolStrip.TabStop = True
        Me.ForestToolStrip.Text = "ToolStrip1"
        '
        'ForestNameColumn
        '
        Me.ForestNameColumn.HeaderText = "Forest Name"
        Me.ForestNameColumn.Name = "ForestName"
        Me.ForestNameColumn.ReadOnly = True
        '
        'ForestStatusColumn
        '
        Me.ForestStatusColumn.HeaderText = "Status"
        Me.ForestStatusColumn.Name = "forestConnectionStatus"
        Me.ForestStatusColumn.ReadOnly = True
        '
        'DomainNameColumn
        '
        Me.DomainNameColumn.HeaderText = "Domain/Server Name"
        Me.DomainNameColumn.Name = "DomainName"
        Me.DomainNameColumn.ReadOnly = True
        '
        'UserNameColumn
        '
        Me.UserNameColumn.HeaderText = "User Name"
        Me.UserNameColumn.Name = "UserName"
        Me.UserNameColumn.ReadOnly = True
        '
        'ConnectionsGrid
        '
        Me.ConnectionsGrid.AllowUserToAddRows = False
        Me.ConnectionsGrid.AllowUserToDeleteRows = False
        Me.ConnectionsGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.ConnectionsGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        Me.ConnectionsGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ConnectionsGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DomainNameColumn, Me.ForestNameColumn, Me.UserNameColumn, Me.PasswordColumn, Me.ConnectionStatusColumn})
        dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        dataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ConnectionsGrid.DefaultCellStyle = dataGridViewCellStyle1
        Me.ConnectionsGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ConnectionsGrid.Location = New System.Drawing.Point(0, 25)
        Me.ConnectionsGrid.MultiSelect = False
        Me.ConnectionsGrid.Name = "dgConnections"
        Me.ConnectionsGrid.ReadOnly = True
        Me.ConnectionsGrid.RowHeadersVisible = False
        Me.ConnectionsGrid.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders
        Me.ConnectionsGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.ConnectionsGrid.Size = New System.Drawing.Size(466, 285)
        Me.ConnectionsGrid.TabIndex = 121
        Me.ConnectionsGrid.TabStop = False
        '
        'PasswordColumn
        '
        Me.PasswordColumn.HeaderText = "Password"
        Me.PasswordColumn.Name = "Password"
        Me.PasswordColumn.ReadOnly = True
        Me.PasswordColumn.Visible = False
        '
        'ConnectionStatusColumn
        '
        Me.ConnectionStatusColumn.HeaderText = "Status"
        Me.ConnectionStatusColumn.Name = "ConnectionStatus"
        Me.ConnectionStatusColumn.ReadOnly = True
        '
        'ConnectionAddEditSeparator
        '
        Me.ConnectionAddEditSeparator.Name = "ToolStripSeparator2"
        Me.ConnectionAddEditSeparator.Size = New System.Drawing.Size(6, 25)
        '
        'newconnection
        '
        Me.newconnection.Image = CType(resources.GetObject("newconnection.Image"), System.Drawing.Image)
        Me.newconnection.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.newconnection.Name = "newconnection"
        Me.newconnection.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.newconnection.Size = New System.Drawing.Size(49, 22)
        Me.newconnection.Tag = "newconnection"
        Me.newconnection.Text = "&Add"
        '
        'ConnectionsPanel
        '
        Me.ConnectionsPanel.Controls.Add(Me.ConnectionsGrid)
        Me.ConnectionsPanel.Controls.Add(Me.ConnectionToolStrip)
        Me.ConnectionsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ConnectionsPanel.Location = New System.Drawing.Point(0, 0)
        Me.ConnectionsPanel.Name = "pnlConMGR"
        Me.ConnectionsPanel.Size = New System.Drawing.Size(466, 310)
        Me.ConnectionsPanel.TabIndex = 2
        '
        'ConnectionToolStrip
        '
        Me.ConnectionToolStrip.AutoSize = False
        Me.ConnectionToolStrip.CanOverflow = False
        Me.ConnectionToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ConnectionToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.newconnection, Me.ConnectionAddEditSeparator, Me.editconnection, Me.ConnectionEditDeleteSeparator, Me.deleteconnection, Me.ConnectionDeleteConnectSeparator, Me.ConnectButton, Me.ConnectionConnectAddSeparator, Me.AddForestButton, Me.ConnectionRefreshSeparator, Me.RefreshConnectionsButton})
        Me.ConnectionToolStrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.ConnectionToolStrip.Location = New System.Drawing.Point(0, 0)
        Me.ConnectionToolStrip.Name = "ConMgrOptions"
        Me.ConnectionToolStrip.Size = New System.Drawing.Size(466, 25)
        Me.ConnectionToolStrip.TabIndex = 0
        Me.ConnectionToolStrip.TabStop = True
        Me.ConnectionToolStrip.Text = "ToolStrip1"
        '
        'editconnection
        '
        Me.editconnection.Image = CType(resources.GetObject("editconnection.Image"), System.Drawing.Image)
        Me.editconnection.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.editconnection.Name = "editconnection"
        Me.editconnection.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.editconnection.Size = New System.Drawing.Size(47, 22)
        Me.editconnection.Tag = "editconnection"
        Me.editconnection.Text = "&Edit"
        '
        'ConnectionEditDeleteSeparator
        '
        Me.ConnectionEditDeleteSeparator.Name = "ToolStripSeparator3"
        Me.ConnectionEditDeleteSeparator.Size = New System.Drawing.Size(6, 25)
        '
        'deleteconnection
        '
        Me.deleteconnection.Image = CType(resources.GetObject("deleteconnection.Image"), System.Drawing.Image)
        Me.deleteconnection.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.deleteconnection.Name = "deleteconnection"
        Me.deleteconnection.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.deleteconnection.Size = New System.Drawing.Size(60, 22)
        Me.deleteconnection.Tag = "deleteconnection"
        Me.deleteconnection.Text = "&Delete"
        '
        'ConnectionDeleteConnectSeparator
        '
        Me.ConnectionDeleteConnectSeparator.Name = "ToolStripSeparator4"
        Me.ConnectionDeleteConnectSeparator.Size = New System.Drawing.Size(6, 25)
        '
        'ConnectButton
        '
        Me.ConnectButton.Image = CType(resources.GetObject("Connect.Image"), System.Drawing.Image)
        Me.ConnectButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ConnectButton.Name = "Connect"
        Me.ConnectButton.Size = New System.Drawing.Size(72, 22)
        Me.ConnectButton.Tag = "Connect"
        Me.ConnectButton.Text = "Connect"
        '
        'ConnectionConnectAddSeparator
        '
        Me.ConnectionConnectAddSeparator.Name = "ToolStripSeparator5"
        Me.ConnectionConnectAddSeparator.Size = New System.Drawing.Size(6, 25)
        '
        'AddForestButton
        '
        Me.AddForestButton.Image = CType(resources.GetObject("tsbAddForest.Image"), System.Drawing.Image)
        Me.AddForestButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AddForestButton.Name = "tsbAddForest"
        Me.AddForestButton.Size = New System.Drawing.Size(169, 22)
        Me.AddForestButton.Text = "Add domains from forest..."
        '
        'ConnectionRefreshSeparator
        '
        Me.ConnectionRefreshSeparator.Name = "ToolStripSeparator10"
        Me.ConnectionRefreshSeparator.Size = New System.Drawing.Size(6, 25)
        Me.ConnectionRefreshSeparator.Visible = False
        '
        'RefreshConnectionsButton
        '
        Me.RefreshConnectionsButton.Image = CType(resources.GetObject("RefreshConnections.Image"), System.Drawing.Image)
        Me.RefreshConnectionsButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.RefreshConnectionsButton.Name = "RefreshConnections"
        Me.RefreshConnectionsButton.Size = New System.Drawing.Size(66, 22)
        Me.RefreshConnectionsButton.Tag = "refresh"
        Me.RefreshConnectionsButton.Text = "Refresh"
        Me.RefreshConnectionsButton.Visible = False
        '
        'trvSettings
        '
        Me.trvSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trvSettings.HideSelection = False
        Me.trvSettings.ImageIndex = 4
        Me.trvSettings.ImageList = Me.ConfigImageList
        Me.trvSettings.Indent = 19
        Me.trvSettings.ItemHeight = 20
        Me.trvSettings.Location = New System.Drawing.Point(0, 0)
        Me.trvSettings.Name = "trvSettings"
        Node1.ImageKey = "sqlnode"
        Node1.Name = "sqlnode"
        Node1.SelectedImageKey = "sqlnode"
        Node1.Tag = "sqlnode"
        Node1.Text = "Database Settings"
        Node2.ImageKey = "enumeration"
        Node2.Name = "enumeration"
        Node2.SelectedImageKey = "enumeration"
        Node2.Tag = "enumeration"
        Node2.Text = "Computer Enumeration"
        Node3.Name = "connection"
        Node3.Tag = "connection"
        Node3.Text = "Domain Credentials"
        Node4.ImageIndex = 0
        Node4.Name = "emailnode"
        Node4.SelectedImageIndex = 0
        Node4.Tag = "emailnode"
        Node4.Text = "E-mail Settings"
        Node5.ImageIndex = 3
        Node5.Name = "profilemanager"
        Node5.SelectedImageIndex = 3
        Node5.Tag = "profilemanager"
        Node5.Text = "User Connection Profiles"
        Node6.ImageIndex = 7
        Node6.Name = "ntfsauditnode"
        Node6.SelectedImageIndex = 7
        Node6.Tag = "ntfsauditnode"
        Node6.Text = "Settings"
        Me.trvSettings.Nodes.AddRange(New System.Windows.Forms.TreeNode() {Node6})
        Me.trvSettings.SelectedImageIndex = 4
        Me.trvSettings.Size = New System.Drawing.Size(167, 310)
        Me.trvSettings.TabIndex = 0
        '
        'ConfigImageList
        '
        Me.ConfigImageList.ImageStream = CType(resources.GetObject("ImgConfigsettings.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ConfigImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.ConfigImageList.Images.SetKeyName(0, "email")
        Me.ConfigImageList.Images.SetKeyName(1, "root2")
        Me.ConfigImageList.Images.SetKeyName(2, "user")
        Me.ConfigImageList.Images.SetKeyName(3, "msrating_106.png")
        Me.ConfigImageList.Images.SetKeyName(4, "enumeration")
        Me.ConfigImageList.Images.SetKeyName(5, "connection")
        Me.ConfigImageList.Images.SetKeyName(6, "root1")
        Me.ConfigImageList.Images.SetKeyName(7, "root")
        Me.ConfigImageList.Images.SetKeyName(8, "sqlnode")
        Me.ConfigImageList.Images.SetKeyName(9, "domainnode1")
        Me.ConfigImageList.Images.SetKeyName(10, "domainnode")
        '
        'MainSplitContainer
        '
        Me.MainSplitContainer.Dock = System.Windows.Forms.DockStyle.Top
        Me.MainSplitContainer.Location = New System.Drawing.Point(0, 90)
        Me.MainSplitContainer.Name = "SplitContainer1"
        '
        'MainSplitContainer.Panel1
        '
        Me.MainSplitContainer.Panel1.Controls.Add(Me.trvSettings)
        '
        'MainSplitContainer.Panel2
        '
        Me.MainSplitContainer.Panel2.Controls.Add(Me.ConnectionsPanel)
        Me.MainSplitContainer.Panel2.Controls.Add(Me.ProfileManagerPanel)
        Me.MainSplitContainer.Panel2.Controls.Add(Me.ForestSettingsPanel)
        Me.MainSplitContainer.Panel2.Controls.Add(Me.SqlPanel)
        Me.MainSplitContainer.Panel2.Controls.Add(Me.EmailSettingsPanel)
        Me.MainSplitContainer.Panel2.Controls.Add(Me.EnumerationPanel)
        Me.MainSplitContainer.Panel2.Controls.Add(Me.EmptyPanel)
        Me.MainSplitContainer.Size = New System.Drawing.Size(637, 310)
        Me.MainSplitContainer.SplitterDistance = 167
        Me.MainSplitContainer.TabIndex = 14
        Me.MainSplitContainer.TabStop = False
        '
        'ProfileManagerPanel
        '
        Me.ProfileManagerPanel.Controls.Add(Me.ProfileToolStrip)
        Me.ProfileManagerPanel.Controls.Add(Me.lstProfiles)
        Me.ProfileManagerPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProfileManagerPanel.Location = New System.Drawing.Point(0, 0)
        Me.ProfileManagerPanel.Name = "pnlProfileManager"
        Me.ProfileManagerPanel.Size = New System.Drawing.Size(466, 310)
        Me.ProfileManagerPanel.TabIndex = 7
        '
        'ProfileToolStrip
        '
        Me.ProfileToolStrip.AutoSize = False
        Me.ProfileToolStrip.Dock = System.Windows.Forms.DockStyle.None
        Me.ProfileToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ProfileToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddProfileButton, Me.ToolStripSeparator1, Me.EditProfileButton, Me.ProfileEditRemoveSeparator, Me.RemoveProfile})
        Me.ProfileToolStrip.Location = New System.Drawing.Point(0, 3)
        Me.ProfileToolStrip.Name = "ProfileToolStrip"
        Me.ProfileToolStrip.Size = New System.Drawing.Size(218, 25)
        Me.ProfileToolStrip.TabIndex = 1
        Me.ProfileToolStrip.Text = "ProfileToolStrip"
        '
        'AddProfileButton
        '
        Me.AddProfileButton.Image = CType(resources.GetObject("AddProfile.Image"), System.Drawing.Image)
        Me.AddProfileButton.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AddProfileButton.Name = "AddProfile"
        Me.AddProfileButton.Size = New System.Drawing.Size(58, 22)
        Me.AddProfileButton.Text = "&Add..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'EditProfileButton
        '
        Me.EditProfileButton.Image = CType(resources.GetObject("EditProfile.Image"), System.Drawing.Image)
        Me.EditProfileButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.EditProfileButton.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.EditProfileButton.Name = "EditProfile"
        Me.EditProfileButton.Size = New System.Drawing.Size(45, 22)
        Me.EditProfileButton.Text = "Ed&it"
        '
        'ProfileEditRemoveSeparator
        '
        Me.ProfileEditRemoveSeparator.Name = "ToolStripSeparator11"
        Me.ProfileEditRemoveSeparator.Size = New System.Drawing.Size(6, 25)
        '
        'RemoveProfile
        '
        Me.RemoveProfile.Image = CType(resources.GetObject("RemoveProfile.Image"), System.Drawing.Image)
        Me.RemoveProfile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.RemoveProfile.Name = "RemoveProfile"
        Me.RemoveProfile.Size = New System.Drawing.Size(79, 22)
        Me.RemoveProfile.Text = "&Remove..."
        Me.RemoveProfile.ToolTipText = "Remove"
        '
        'lstProfiles
        '
        Me.lstProfiles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstProfiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.lstProfiles.FullRowSelect = True
        Me.lstProfiles.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lstProfiles.HideSelection = False
        Me.lstProfiles.LabelWrap = False
        Me.lstProfiles.Location = New System.Drawing.Point(0, 31)
        Me.lstProfiles.MultiSelect = False
        Me.lstProfiles.Name = "lstProfiles"
        Me.lstProfiles.Size = New System.Drawing.Size(450, 276)
        Me.lstProfiles.SmallImageList = Me.ConfigImageList
        Me.lstProfiles.TabIndex = 1
        Me.lstProfiles.UseCompatibleStateImageBehavior = False
        Me.lstProfiles.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Profile Name"
        Me.ColumnHeader1.Width = 189
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Description"
        Me.ColumnHeader2.Width = 230
        '
        'ForestSettingsPanel
        '
        Me.ForestSettingsPanel.Controls.Add(Me.ForestGrid)
        Me.ForestSettingsPanel.Controls.Add(Me.ForestToolStrip)
        Me.ForestSettingsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ForestSettingsPanel.Location = New System.Drawing.Point(0, 0)
        Me.ForestSettingsPanel.Name = "pnlForestSettings"
        Me.ForestSettingsPanel.Size = New System.Drawing.Size(466, 310)
        Me.ForestSettingsPanel.TabIndex = 24
        '
        'ForestGrid
        '
        Me.ForestGrid.AllowUserToAddRows = False
        Me.ForestGrid.AllowUserToDeleteRows = False
        Me.ForestGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.ForestGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        Me.ForestGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ForestGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ForestDcNameColumn, Me.ForestUserNameColumn, Me.ForestPasswordColumn, Me.ForestStatusColumn})
        dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        dataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ForestGrid.DefaultCellStyle = dataGridViewCellStyle2
        Me.ForestGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ForestGrid.Location = New System.Drawing.Point(0, 25)
        Me.ForestGrid.MultiSelect = False
        Me.ForestGrid.Name = "dgForest"
        Me.ForestGrid.ReadOnly = True
        Me.ForestGrid.RowHeadersVisible = False
        Me.ForestGrid.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders
        Me.ForestGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.ForestGrid.Size = New System.Drawing.Size(466, 285)
        Me.ForestGrid.TabIndex = 121
        Me.ForestGrid.TabStop = False
        '
        'ForestDcNameColumn
        '
        Me.ForestDcNameColumn.HeaderText = "DC Name"
        Me.ForestDcNameColumn.Name = "forestDCName"
        Me.ForestDcNameColumn.ReadOnly = True
        '
        'ForestUserNameColumn
        '
        Me.ForestUserNameColumn.HeaderText = "User Name"
        Me.ForestUserNameColumn.Name = "forestUserName"
        Me.ForestUserNameColumn.ReadOnly = True
        '
        'ForestPasswordColumn
        '
        Me.ForestPasswordColumn.HeaderText = "Password"
        Me.ForestPasswordColumn.Name = "forestPassword"
        Me.ForestPasswordColumn.ReadOnly = True
        Me.ForestPasswordColumn.Visible = False
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackColor = System.Drawing.Color.White
        Me.HeaderPanel.BackgroundImage = CType(resources.GetObject("Panel1.BackgroundImage"), System.Drawing.Image)
        Me.HeaderPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.HeaderPanel.Controls.Add(Me.HeaderDescriptionLabel)
        Me.HeaderPanel.Controls.Add(Me.HeaderLabel)
        Me.HeaderPanel.Controls.Add(Me.HeaderIcon)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Name = "Panel1"
        Me.HeaderPanel.Size = New System.Drawing.Size(637, 87)
        Me.HeaderPanel.TabIndex = 12
        '
        'HeaderDescriptionLabel
        '
        Me.HeaderDescriptionLabel.BackColor = System.Drawing.Color.Transparent
        Me.HeaderDescriptionLabel.Location = New System.Drawing.Point(42, 18)
        Me.HeaderDescriptionLabel.Name = "lblheaderdescription"
        Me.HeaderDescriptionLabel.Size = New System.Drawing.Size(581, 66)
        Me.HeaderDescriptionLabel.TabIndex = 2
        Me.HeaderDescriptionLabel.Text = "Label7"
        '
        'HeaderLabel
        '
        Me.HeaderLabel.BackColor = System.Drawing.Color.Transparent
        Me.HeaderLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HeaderLabel.Location = New System.Drawing.Point(39, 0)
        Me.HeaderLabel.Name = "lblHeader"
        Me.HeaderLabel.Size = New System.Drawing.Size(598, 18)
        Me.HeaderLabel.TabIndex = 1
        Me.HeaderLabel.Text = "Label6"
        Me.HeaderLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'HeaderIcon
        '
        Me.HeaderIcon.BackColor = System.Drawing.Color.Transparent
        Me.HeaderIcon.BackgroundImage = CType(resources.GetObject("PictureBox1.BackgroundImage"), System.Drawing.Image)
        Me.HeaderIcon.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.HeaderIcon.Dock = System.Windows.Forms.DockStyle.Left
        Me.HeaderIcon.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.HeaderIcon.Location = New System.Drawing.Point(0, 0)
        Me.HeaderIcon.Name = "PictureBox1"
        Me.HeaderIcon.Size = New System.Drawing.Size(39, 87)
        Me.HeaderIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.HeaderIcon.TabIndex = 0
        Me.HeaderIcon.TabStop = False
        '
        'BalloonToolTip
        '
        Me.BalloonToolTip.AutomaticDelay = 100
        Me.BalloonToolTip.BackColor = System.Drawing.Color.AliceBlue
        Me.BalloonToolTip.IsBalloon = True
        Me.BalloonToolTip.StripAmpersands = True
        Me.BalloonToolTip.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.BalloonToolTip.ToolTipTitle = "ARKWE Settings"
        '
        'HeaderLayoutPanel
        '
        Me.HeaderLayoutPanel.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.OutsetPartial
        Me.HeaderLayoutPanel.ColumnCount = 1
        Me.HeaderLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.HeaderLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.HeaderLayoutPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderLayoutPanel.Location = New System.Drawing.Point(0, 87)
        Me.HeaderLayoutPanel.Name = "TableLayoutPanel2"
        Me.HeaderLayoutPanel.RowCount = 1
        Me.HeaderLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.HeaderLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.HeaderLayoutPanel.Size = New System.Drawing.Size(637, 3)
        Me.HeaderLayoutPanel.TabIndex = 13
        '
        'ConfigurationSettingsForm
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelActionButton
        Me.ClientSize = New System.Drawing.Size(637, 441)
        Me.Controls.Add(Me.ButtonLayoutPanel)
        Me.Controls.Add(Me.EmailLayoutPanel)
        Me.Controls.Add(Me.MainSplitContainer)
        Me.Controls.Add(Me.HeaderLayoutPanel)
        Me.Controls.Add(Me.HeaderPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfigurationSettings"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuration Settings"
        Me.DatabaseOptionGroup.ResumeLayout(False)
        Me.DatabaseOptionGroup.PerformLayout()
        Me.ButtonLayoutPanel.ResumeLayout(False)
        Me.SqlServerGroup.ResumeLayout(False)
        Me.SqlServerGroup.PerformLayout()
        CType(Me.SqlServerIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SqlPanel.ResumeLayout(False)
        Me.DatabaseTypePanel.ResumeLayout(False)
        Me.DatabaseTypePanel.PerformLayout()
        Me.EmptyPanel.ResumeLayout(False)
        Me.EnumerationPanel.ResumeLayout(False)
        Me.EnumerationPanel.PerformLayout()
        Me.EmailSettingsPanel.ResumeLayout(False)
        Me.EmailSettingsPanel.PerformLayout()
        Me.ForestToolStrip.ResumeLayout(False)
        Me.ForestToolStrip.PerformLayout()
        CType(Me.ConnectionsGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ConnectionsPanel.ResumeLayout(False)
        Me.ConnectionToolStrip.ResumeLayout(False)
        Me.ConnectionToolStrip.PerformLayout()
        Me.MainSplitContainer.Panel1.ResumeLayout(False)
        Me.MainSplitContainer.Panel2.ResumeLayout(False)
        CType(Me.MainSplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MainSplitContainer.ResumeLayout(False)
        Me.ProfileManagerPanel.ResumeLayout(False)
        Me.ProfileToolStrip.ResumeLayout(False)
        Me.ProfileToolStrip.PerformLayout()
        Me.ForestSettingsPanel.ResumeLayout(False)
        Me.ForestSettingsPanel.PerformLayout()
        CType(Me.ForestGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.HeaderPanel.ResumeLayout(False)
        CType(Me.HeaderIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DatabaseOptionGroup As System.Windows.Forms.GroupBox
    Friend WithEvents MultipleDatabaseOption As System.Windows.Forms.RadioButton
    Friend WithEvents SingleDatabaseOption As System.Windows.Forms.RadioButton
    Friend WithEvents SqlPasswordBox As System.Windows.Forms.TextBox
    Friend WithEvents ButtonLayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents CancelActionButton As System.Windows.Forms.Button
    Friend WithEvents SqlUserNameComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents PasswordLabel As System.Windows.Forms.Label
    Friend WithEvents UserNameLabel As System.Windows.Forms.Label
    Friend WithEvents SqlAuthOption As System.Windows.Forms.RadioButton
    Friend WithEvents WindowsAuthOption As System.Windows.Forms.RadioButton
    Friend WithEvents AuthModeLabel As System.Windows.Forms.Label
    Friend WithEvents SqlServerGroup As System.Windows.Forms.GroupBox
    Friend WithEvents SqlServerIcon As System.Windows.Forms.PictureBox
    Friend WithEvents SqlServerNameBox As System.Windows.Forms.TextBox
    Friend WithEvents SqlServerExampleLabel As System.Windows.Forms.Label
    Friend WithEvents SqlServerLabel As System.Windows.Forms.Label
    Public WithEvents editForest As System.Windows.Forms.ToolStripButton
    Friend WithEvents SqlPanel As System.Windows.Forms.Panel
    Friend WithEvents DatabaseTypePanel As System.Windows.Forms.Panel
    Friend WithEvents MdbDatabaseOption As System.Windows.Forms.RadioButton
    Friend WithEvents SqlDatabaseOption As System.Windows.Forms.RadioButton
    Friend WithEvents ForestNewEditSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ForestEditDeleteSeparator As System.Windows.Forms.ToolStripSeparator
    Public WithEvents newforest As System.Windows.Forms.ToolStripButton
    Public WithEvents DeleteForest As System.Windows.Forms.ToolStripButton
    Friend WithEvents ConnectForestButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ForestDeleteRefreshSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ForestRefreshConnectSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents RefreshForestButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents NetBrowserDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents NetBrowserOption As System.Windows.Forms.RadioButton
    Friend WithEvents SampleEmailLabel As System.Windows.Forms.Label
    Friend WithEvents ActiveDirectoryOption As System.Windows.Forms.RadioButton
    Friend WithEvents FromAddressBox As System.Windows.Forms.TextBox
    Friend WithEvents EmptyPanel As System.Windows.Forms.Panel
    Friend WithEvents EmptyDetailsLabel As System.Windows.Forms.Label
    Friend WithEvents ValidationToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents FromAddressLabel As System.Windows.Forms.Label
    Friend WithEvents EmailLayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SmtpServerBox As System.Windows.Forms.TextBox
    Friend WithEvents SenderNameHintLabel As System.Windows.Forms.Label
    Friend WithEvents ActiveDirectoryDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents EnumerationPanel As System.Windows.Forms.Panel
    Friend WithEvents EmailSettingsPanel As System.Windows.Forms.Panel
    Friend WithEvents SmtpServerLabel As System.Windows.Forms.Label
    Friend WithEvents SmtpServerDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents ForestToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents ForestNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ForestStatusColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DomainNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents UserNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ConnectionsGrid As System.Windows.Forms.DataGridView
    Friend WithEvents PasswordColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ConnectionStatusColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ConnectionAddEditSeparator As System.Windows.Forms.ToolStripSeparator
    Public WithEvents newconnection As System.Windows.Forms.ToolStripButton
    Friend WithEvents ConnectionsPanel As System.Windows.Forms.Panel
    Friend WithEvents ConnectionToolStrip As System.Windows.Forms.ToolStrip
    Public WithEvents editconnection As System.Windows.Forms.ToolStripButton
    Friend WithEvents ConnectionEditDeleteSeparator As System.Windows.Forms.ToolStripSeparator
    Public WithEvents deleteconnection As System.Windows.Forms.ToolStripButton
    Friend WithEvents ConnectionDeleteConnectSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ConnectButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ConnectionConnectAddSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AddForestButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ConnectionRefreshSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents RefreshConnectionsButton As System.Windows.Forms.ToolStripButton
    Public WithEvents trvSettings As System.Windows.Forms.TreeView
    Friend WithEvents ConfigImageList As System.Windows.Forms.ImageList
    Friend WithEvents MainSplitContainer As System.Windows.Forms.SplitContainer
    Friend WithEvents ProfileManagerPanel As System.Windows.Forms.Panel
    Public WithEvents ProfileToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents AddProfileButton As System.Windows.Forms.ToolStripButton
    Public WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents EditProfileButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ProfileEditRemoveSeparator As System.Windows.Forms.ToolStripSeparator
    Public WithEvents RemoveProfile As System.Windows.Forms.ToolStripButton
    Public WithEvents lstProfiles As System.Windows.Forms.ListView
    Public WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Public WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ForestSettingsPanel As System.Windows.Forms.Panel
    Friend WithEvents ForestGrid As System.Windows.Forms.DataGridView
    Friend WithEvents ForestDcNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ForestUserNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ForestPasswordColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents HeaderPanel As System.Windows.Forms.Panel
    Friend WithEvents HeaderDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderIcon As System.Windows.Forms.PictureBox
    Friend WithEvents BalloonToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents HeaderLayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ContextHelp As System.Windows.Forms.HelpProvider
End Class
End Namespace
