Namespace ReportSelection
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserManagementForm
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cboScanProfiles As System.Windows.Forms.ComboBox
	Public WithEvents PannelRes As System.Windows.Forms.PictureBox
	Public WithEvents lblDescription As System.Windows.Forms.Label
	Public WithEvents FraDescription As System.Windows.Forms.Panel
	Public WithEvents FraBack As System.Windows.Forms.Panel
	Public WithEvents tvwEnterprise As System.Windows.Forms.TreeView
	Public WithEvents refreshex As System.Windows.Forms.ToolStripButton
	Public WithEvents _tbrTools_Button2 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents _tbrTools_Button4 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents _tbrTools_Button6 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents export As System.Windows.Forms.ToolStripButton
	Public WithEvents _tbrTools_Button8 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents filter As System.Windows.Forms.ToolStripButton
	Public WithEvents _tbrTools_Button10 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents customize As System.Windows.Forms.ToolStripButton
	Public WithEvents _tbrTools_Button12 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents exportplus As System.Windows.Forms.ToolStripButton
	Public WithEvents _tbrTools_Button14 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents printplus As System.Windows.Forms.ToolStripButton
	Public WithEvents _tbrTools_Button16 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents applyprofile As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents clearprofile As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents favorites As System.Windows.Forms.ToolStripDropDownButton
	Public WithEvents tbrTools As System.Windows.Forms.ToolStrip
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UserManagementForm))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.cboScanProfiles = New System.Windows.Forms.ComboBox
		Me.PannelRes = New System.Windows.Forms.PictureBox
		Me.FraBack = New System.Windows.Forms.Panel
		Me.fraBanner = New System.Windows.Forms.Panel
		Me.StatusLayout = New System.Windows.Forms.TableLayoutPanel
		Me.lblDcStatus = New System.Windows.Forms.Label
		Me.lblFiltered = New System.Windows.Forms.Label
		Me.lblGenerate = New System.Windows.Forms.Label
		Me.FraDescription = New System.Windows.Forms.Panel
		Me.lblDescription = New System.Windows.Forms.Label
		Me.ResultsGrid = New System.Windows.Forms.DataGridView
		Me.ColumnOne = New System.Windows.Forms.DataGridViewTextBoxColumn
		Me.ColumnTwo = New System.Windows.Forms.DataGridViewTextBoxColumn
		Me.tabMode = New System.Windows.Forms.TabControl
		Me.props = New System.Windows.Forms.TabPage
		Me.StatusTab = New System.Windows.Forms.TabPage
		Me.LogonTab = New System.Windows.Forms.TabPage
		Me.priv = New System.Windows.Forms.TabPage
		Me.UserGroupsTab = New System.Windows.Forms.TabPage
		Me.GroupMembersTab = New System.Windows.Forms.TabPage
		Me.tvwEnterprise = New System.Windows.Forms.TreeView
		Me.tbrTools = New System.Windows.Forms.ToolStrip
		Me.RefreshDropDown = New System.Windows.Forms.ToolStripDropDownButton
		Me.mnuRefreshDomain = New System.Windows.Forms.ToolStripMenuItem
		Me.mnuRefreshData = New System.Windows.Forms.ToolStripMenuItem
		Me.SeparatorAfterRefreshDropDown = New System.Windows.Forms.ToolStripSeparator
		Me.refreshex = New System.Windows.Forms.ToolStripButton
		Me._tbrTools_Button2 = New System.Windows.Forms.ToolStripSeparator
		Me.filter = New System.Windows.Forms.ToolStripButton
		Me._tbrTools_Button10 = New System.Windows.Forms.ToolStripSeparator
		Me.preview = New System.Windows.Forms.ToolStripButton
		Me._tbrTools_Button4 = New System.Windows.Forms.ToolStripSeparator
		Me.print = New System.Windows.Forms.ToolStripButton
		Me._tbrTools_Button6 = New System.Windows.Forms.ToolStripSeparator
		Me.export = New System.Windows.Forms.ToolStripButton
		Me._tbrTools_Button8 = New System.Windows.Forms.ToolStripSeparator
		Me.customize = New System.Windows.Forms.ToolStripButton
		Me._tbrTools_Button12 = New System.Windows.Forms.ToolStripSeparator
		Me.exportplus = New System.Windows.Forms.ToolStripButton
		Me._tbrTools_Button14 = New System.Windows.Forms.ToolStripSeparator
		Me.printplus = New System.Windows.Forms.ToolStripButton
		Me._tbrTools_Button16 = New System.Windows.Forms.ToolStripSeparator
		Me.favorites = New System.Windows.Forms.ToolStripDropDownButton
		Me.applyprofile = New System.Windows.Forms.ToolStripMenuItem
		Me.clearprofile = New System.Windows.Forms.ToolStripMenuItem
		Me.SeparatorBeforeEmail = New System.Windows.Forms.ToolStripSeparator
		Me.email = New System.Windows.Forms.ToolStripButton
		Me.find = New System.Windows.Forms.ToolStripButton
		Me.txtFind = New System.Windows.Forms.ToolStripTextBox
		Me.lblFind = New System.Windows.Forms.ToolStripLabel
		Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
		Me.MainSplitter = New System.Windows.Forms.SplitContainer
		Me.TreePanel = New System.Windows.Forms.Panel
		Me.StripPanel = New System.Windows.Forms.Panel
		Me.AddDomainsButton = New System.Windows.Forms.Button
		Me.ContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.MnuPopupRefresh = New System.Windows.Forms.ToolStripMenuItem
		Me.MnuPopupSep1 = New System.Windows.Forms.ToolStripSeparator
		Me.PopupRefreshDomainsItem = New System.Windows.Forms.ToolStripMenuItem
		Me.SeparatorAfterRefreshDomains = New System.Windows.Forms.ToolStripSeparator
		Me.MnuPopupCustomize = New System.Windows.Forms.ToolStripMenuItem
		Me.MnuPopupFilter = New System.Windows.Forms.ToolStripMenuItem
		Me.MnuPopupSep3 = New System.Windows.Forms.ToolStripSeparator
		Me.MnuPopupExport = New System.Windows.Forms.ToolStripMenuItem
		Me.MnuPopupSep4 = New System.Windows.Forms.ToolStripSeparator
		Me.MnuPopupPowerExport = New System.Windows.Forms.ToolStripMenuItem
		Me.MnuPopupSep5 = New System.Windows.Forms.ToolStripSeparator
		CType(Me.PannelRes, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.FraBack.SuspendLayout()
		Me.fraBanner.SuspendLayout()
		Me.StatusLayout.SuspendLayout()
		Me.FraDescription.SuspendLayout()
		CType(Me.ResultsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.tabMode.SuspendLayout()
		Me.tbrTools.SuspendLayout()
		CType(Me.MainSplitter, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.MainSplitter.Panel1.SuspendLayout()
		Me.MainSplitter.Panel2.SuspendLayout()
		Me.MainSplitter.SuspendLayout()
		Me.TreePanel.SuspendLayout()
		Me.StripPanel.SuspendLayout()
		Me.ContextMenu.SuspendLayout()
		Me.SuspendLayout()
		'
		'cboScanProfiles
		'
		Me.cboScanProfiles.BackColor = System.Drawing.SystemColors.Window
		Me.cboScanProfiles.Cursor = System.Windows.Forms.Cursors.Default
		Me.cboScanProfiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboScanProfiles.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cboScanProfiles.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cboScanProfiles.Location = New System.Drawing.Point(246, 0)
		Me.cboScanProfiles.Name = "cboScanProfiles"
		Me.cboScanProfiles.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cboScanProfiles.Size = New System.Drawing.Size(199, 22)
		Me.cboScanProfiles.TabIndex = 8
		Me.cboScanProfiles.Visible = False
		'
		'PannelRes
		'
		Me.PannelRes.BackColor = System.Drawing.SystemColors.Control
		Me.PannelRes.Cursor = System.Windows.Forms.Cursors.SizeWE
		Me.PannelRes.ForeColor = System.Drawing.SystemColors.ControlText
		Me.PannelRes.Location = New System.Drawing.Point(178, -2)
		Me.PannelRes.Name = "PannelRes"
		Me.PannelRes.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.PannelRes.Size = New System.Drawing.Size(1, 345)
		Me.PannelRes.TabIndex = 4
		Me.PannelRes.TabStop = False
		Me.PannelRes.Visible = False
		'
		'FraBack
		'
		Me.FraBack.BackColor = System.Drawing.SystemColors.Control
		Me.FraBack.Controls.Add(Me.fraBanner)
		Me.FraBack.Controls.Add(Me.FraDescription)
		Me.FraBack.Controls.Add(Me.ResultsGrid)
		Me.FraBack.Controls.Add(Me.tabMode)
		Me.FraBack.Cursor = System.Windows.Forms.Cursors.Default
		Me.FraBack.Dock = System.Windows.Forms.DockStyle.Fill
		Me.FraBack.ForeColor = System.Drawing.SystemColors.ControlText
		Me.FraBack.Location = New System.Drawing.Point(0, 0)
		Me.FraBack.Name = "FraBack"
		Me.FraBack.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.FraBack.Size = New System.Drawing.Size(839, 518)
		Me.FraBack.TabIndex = 1
		'
		'fraBanner
		'
		Me.fraBanner.BackColor = System.Drawing.SystemColors.Info
		Me.fraBanner.Controls.Add(Me.StatusLayout)
		Me.fraBanner.Dock = System.Windows.Forms.DockStyle.Top
		Me.fraBanner.Location = New System.Drawing.Point(0, 26)
		Me.fraBanner.Name = "fraBanner"
		Me.fraBanner.Size = New System.Drawing.Size(839, 20)
		Me.fraBanner.TabIndex = 6
		'
		'StatusLayout
		'
		Me.StatusLayout.ColumnCount = 3
		Me.StatusLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 260.0!))
		Me.StatusLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140.0!))
		Me.StatusLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
		Me.StatusLayout.Controls.Add(Me.lblDcStatus, 1, 0)
		Me.StatusLayout.Controls.Add(Me.lblFiltered, 2, 0)
		Me.StatusLayout.Controls.Add(Me.lblGenerate, 0, 0)
		Me.StatusLayout.Dock = System.Windows.Forms.DockStyle.Fill
		Me.StatusLayout.Location = New System.Drawing.Point(0, 0)
		Me.StatusLayout.Name = "pnlStatus"
		Me.StatusLayout.RowCount = 1
		Me.StatusLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
		Me.StatusLayout.Size = New System.Drawing.Size(839, 20)
		Me.StatusLayout.TabIndex = 0
		'
		'lblDcStatus
		'
		Me.lblDcStatus.AutoSize = True
		Me.lblDcStatus.Dock = System.Windows.Forms.DockStyle.Fill
		Me.lblDcStatus.Location = New System.Drawing.Point(263, 0)
		Me.lblDcStatus.Name = "lblDcStatus"
		Me.lblDcStatus.Size = New System.Drawing.Size(134, 20)
		Me.lblDcStatus.TabIndex = 1
		Me.lblDcStatus.Text = "Status: "
		Me.lblDcStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'lblFiltered
		'
		Me.lblFiltered.AutoSize = True
		Me.lblFiltered.Dock = System.Windows.Forms.DockStyle.Fill
		Me.lblFiltered.Location = New System.Drawing.Point(403, 0)
		Me.lblFiltered.Name = "lblFiltered"
		Me.lblFiltered.Size = New System.Drawing.Size(433, 20)
		Me.lblFiltered.TabIndex = 2
		Me.lblFiltered.Text = "Filtered: "
		Me.lblFiltered.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'lblGenerate
		'
		Me.lblGenerate.AutoSize = True
		Me.lblGenerate.BackColor = System.Drawing.Color.Transparent
		Me.lblGenerate.Dock = System.Windows.Forms.DockStyle.Fill
		Me.lblGenerate.Location = New System.Drawing.Point(3, 0)
		Me.lblGenerate.Name = "lblGenerate"
		Me.lblGenerate.Size = New System.Drawing.Size(254, 20)
		Me.lblGenerate.TabIndex = 0
		Me.lblGenerate.Text = "Generated on: "
		Me.lblGenerate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'FraDescription
		'
		Me.FraDescription.BackColor = System.Drawing.SystemColors.Control
		Me.FraDescription.Controls.Add(Me.lblDescription)
		Me.FraDescription.Cursor = System.Windows.Forms.Cursors.Default
		Me.FraDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FraDescription.ForeColor = System.Drawing.SystemColors.ControlText
		Me.FraDescription.Location = New System.Drawing.Point(54, 120)
		Me.FraDescription.Name = "FraDescription"
		Me.FraDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.FraDescription.Size = New System.Drawing.Size(367, 41)
		Me.FraDescription.TabIndex = 5
		Me.FraDescription.Visible = False
		'
		'lblDescription
		'
		Me.lblDescription.BackColor = System.Drawing.SystemColors.Control
		Me.lblDescription.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblDescription.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblDescription.Location = New System.Drawing.Point(6, 14)
		Me.lblDescription.Name = "lblDescription"
		Me.lblDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblDescription.Size = New System.Drawing.Size(359, 19)
		Me.lblDescription.TabIndex = 6
		Me.lblDescription.Text = "[No Data Available]"
		Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.TopCenter
		'
		'ResultsGrid
		'
		Me.ResultsGrid.AllowUserToAddRows = False
		Me.ResultsGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.ResultsGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
		Me.ResultsGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnOne, Me.ColumnTwo})
		Me.ResultsGrid.Location = New System.Drawing.Point(0, 49)
		Me.ResultsGrid.Name = "Grd1"
		Me.ResultsGrid.ReadOnly = True
		Me.ResultsGrid.RowHeadersVisible = False
		DataGridViewCellStyle1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.ResultsGrid.RowsDefaultCellStyle = DataGridViewCellStyle1
		Me.ResultsGrid.Size = New System.Drawing.Size(840, 471)
		Me.ResultsGrid.TabIndex = 3
		'
		'ColumnOne
		'
		Me.ColumnOne.HeaderText = "Column1"
		Me.ColumnOne.Name = "Column1"
		Me.ColumnOne.ReadOnly = True
		'
		'ColumnTwo
		'
		Me.ColumnTwo.HeaderText = "Column2"
		Me.ColumnTwo.Name = "Column2"
		Me.ColumnTwo.ReadOnly = True
		'
		'tabMode
		'
		Me.tabMode.Controls.Add(Me.props)
		Me.tabMode.Controls.Add(Me.StatusTab)
		Me.tabMode.Controls.Add(Me.LogonTab)
		Me.tabMode.Controls.Add(Me.priv)
		Me.tabMode.Controls.Add(Me.UserGroupsTab)
		Me.tabMode.Controls.Add(Me.GroupMembersTab)
		Me.tabMode.Dock = System.Windows.Forms.DockStyle.Top
		Me.tabMode.Location = New System.Drawing.Point(0, 0)
		Me.tabMode.Name = "tabMode"
		Me.tabMode.SelectedIndex = 0
		Me.tabMode.Size = New System.Drawing.Size(839, 26)
		Me.tabMode.TabIndex = 2
		'
		'props
		'
		Me.props.Location = New System.Drawing.Point(4, 23)
		Me.props.Name = "props"
		Me.props.Padding = New System.Windows.Forms.Padding(3)
		Me.props.Size = New System.Drawing.Size(831, 0)
		Me.props.TabIndex = 0
		Me.props.Tag = "props"
		Me.props.Text = "General  "
		Me.props.UseVisualStyleBackColor = True
		'
		'StatusTab
		'
		Me.StatusTab.Location = New System.Drawing.Point(4, 23)
		Me.StatusTab.Name = "scales"
		Me.StatusTab.Size = New System.Drawing.Size(881, 0)
		Me.StatusTab.TabIndex = 1
		Me.StatusTab.Tag = "scales"
		Me.StatusTab.Text = "Status"
		Me.StatusTab.UseVisualStyleBackColor = True
		'
		'LogonTab
		'
		Me.LogonTab.Location = New System.Drawing.Point(4, 23)
		Me.LogonTab.Name = "key"
		Me.LogonTab.Size = New System.Drawing.Size(881, 0)
		Me.LogonTab.TabIndex = 2
		Me.LogonTab.Tag = "key"
		Me.LogonTab.Text = "Logon"
		Me.LogonTab.UseVisualStyleBackColor = True
		'
		'priv
		'
		Me.priv.Location = New System.Drawing.Point(4, 23)
		Me.priv.Name = "priv"
		Me.priv.Size = New System.Drawing.Size(881, 0)
		Me.priv.TabIndex = 6
		Me.priv.Tag = "priv"
		Me.priv.Text = "Privileges"
		Me.priv.UseVisualStyleBackColor = True
		'
		'UserGroupsTab
		'
		Me.UserGroupsTab.Location = New System.Drawing.Point(4, 23)
		Me.UserGroupsTab.Name = "singleuser"
		Me.UserGroupsTab.Size = New System.Drawing.Size(881, 0)
		Me.UserGroupsTab.TabIndex = 4
		Me.UserGroupsTab.Tag = "singleuser"
		Me.UserGroupsTab.Text = "User-Groups"
		Me.UserGroupsTab.UseVisualStyleBackColor = True
		'
		'GroupMembersTab
		'
		Me.GroupMembersTab.Location = New System.Drawing.Point(4, 23)
		Me.GroupMembersTab.Name = "users"
		Me.GroupMembersTab.Size = New System.Drawing.Size(881, 0)
		Me.GroupMembersTab.TabIndex = 5
		Me.GroupMembersTab.Tag = "users"
		Me.GroupMembersTab.Text = "Group-Members"
		Me.GroupMembersTab.UseVisualStyleBackColor = True
		'
		'tvwEnterprise
		'
		Me.tvwEnterprise.Dock = System.Windows.Forms.DockStyle.Fill
		Me.tvwEnterprise.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvwEnterprise.HideSelection = False
		Me.tvwEnterprise.Indent = 20
		Me.tvwEnterprise.ItemHeight = 20
		Me.tvwEnterprise.Location = New System.Drawing.Point(0, 0)
		Me.tvwEnterprise.Name = "tvwEnterprise"
		Me.tvwEnterprise.Size = New System.Drawing.Size(176, 491)
		Me.tvwEnterprise.TabIndex = 0
		'
		'tbrTools
		'
		Me.tbrTools.BackColor = System.Drawing.SystemColors.Control
		Me.tbrTools.CanOverflow = False
		Me.tbrTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
		Me.tbrTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RefreshDropDown, Me.SeparatorAfterRefreshDropDown, Me.refreshex, Me._tbrTools_Button2, Me.filter, Me._tbrTools_Button10, Me.preview, Me._tbrTools_Button4, Me.print, Me._tbrTools_Button6, Me.export, Me._tbrTools_Button8, Me.customize, Me._tbrTools_Button12, Me.exportplus, Me._tbrTools_Button14, Me.printplus, Me._tbrTools_Button16, Me.favorites, Me.SeparatorBeforeEmail, Me.email, Me.find, Me.txtFind, Me.lblFind, Me.ToolStripSeparator2})
		Me.tbrTools.Location = New System.Drawing.Point(0, 0)
		Me.tbrTools.Name = "tbrTools"
		Me.tbrTools.Size = New System.Drawing.Size(1017, 25)
		Me.tbrTools.TabIndex = 7
		'
		'RefreshDropDown
		'
		Me.RefreshDropDown.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRefreshDomain, Me.mnuRefreshData})
		Me.RefreshDropDown.ForeColor = System.Drawing.Color.Red
		Me.RefreshDropDown.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.RefreshDropDown.Name = "tsDrpButRefresh"
		Me.RefreshDropDown.Size = New System.Drawing.Size(59, 22)
		Me.RefreshDropDown.Tag = "refresh"
		Me.RefreshDropDown.Text = "Refresh"
		'
		'mnuRefreshDomain
		'
		Me.mnuRefreshDomain.Image = CType(resources.GetObject("mnuRefreshDomain.Image"), System.Drawing.Image)
		Me.mnuRefreshDomain.Name = "mnuRefreshDomain"
		Me.mnuRefreshDomain.Size = New System.Drawing.Size(172, 22)
		Me.mnuRefreshDomain.Text = "Refresh Domains..."
		'
		'mnuRefreshData
		'
		Me.mnuRefreshData.Image = CType(resources.GetObject("mnuRefreshData.Image"), System.Drawing.Image)
		Me.mnuRefreshData.Name = "mnuRefreshData"
		Me.mnuRefreshData.Size = New System.Drawing.Size(172, 22)
		Me.mnuRefreshData.Text = "Refresh Data..."
		'
		'SeparatorAfterRefreshDropDown
		'
		Me.SeparatorAfterRefreshDropDown.Name = "ToolStripSeparator3"
		Me.SeparatorAfterRefreshDropDown.Size = New System.Drawing.Size(6, 25)
		'
		'refreshex
		'
		Me.refreshex.ForeColor = System.Drawing.Color.Red
		Me.refreshex.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.refreshex.Name = "refreshex"
		Me.refreshex.Size = New System.Drawing.Size(50, 22)
		Me.refreshex.Tag = "refresh"
		Me.refreshex.Text = "Refresh"
		Me.refreshex.ToolTipText = "Refresh"
		Me.refreshex.Visible = False
		'
		'_tbrTools_Button2
		'
		Me._tbrTools_Button2.Name = "_tbrTools_Button2"
		Me._tbrTools_Button2.Size = New System.Drawing.Size(6, 25)
		Me._tbrTools_Button2.Visible = False
		'
		'filter
		'
		Me.filter.ForeColor = System.Drawing.Color.Red
		Me.filter.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.filter.Name = "filter"
		Me.filter.Size = New System.Drawing.Size(37, 22)
		Me.filter.Tag = "filter"
		Me.filter.Text = "Filter"
		Me.filter.ToolTipText = "Filter"
		'
		'_tbrTools_Button10
		'
		Me._tbrTools_Button10.Name = "_tbrTools_Button10"
		Me._tbrTools_Button10.Size = New System.Drawing.Size(6, 25)
		'
		'preview
		'
		Me.preview.Enabled = False
		Me.preview.ForeColor = System.Drawing.Color.Red
		Me.preview.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.preview.Name = "preview"
		Me.preview.Size = New System.Drawing.Size(82, 22)
		Me.preview.Tag = "preview"
		Me.preview.Text = "Print/Preview"
		Me.preview.ToolTipText = "Preview"
		Me.preview.Visible = False
		'
		'_tbrTools_Button4
		'
		Me._tbrTools_Button4.Name = "_tbrTools_Button4"
		Me._tbrTools_Button4.Size = New System.Drawing.Size(6, 25)
		Me._tbrTools_Button4.Visible = False
		'
		'print
		'
		Me.print.ForeColor = System.Drawing.Color.Red
		Me.print.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.print.Name = "print"
		Me.print.Size = New System.Drawing.Size(23, 22)
		Me.print.Tag = "print"
		Me.print.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
		Me.print.ToolTipText = "Print"
		Me.print.Visible = False
		'
		'_tbrTools_Button6
		'
		Me._tbrTools_Button6.Name = "_tbrTools_Button6"
		Me._tbrTools_Button6.Size = New System.Drawing.Size(6, 25)
		Me._tbrTools_Button6.Visible = False
		'
		'export
		'
		Me.export.ForeColor = System.Drawing.Color.Red
		Me.export.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.export.Name = "export"
		Me.export.Size = New System.Drawing.Size(44, 22)
		Me.export.Tag = "export"
		Me.export.Text = "Export"
		Me.export.ToolTipText = "Export"
		'
		'_tbrTools_Button8
		'
		Me._tbrTools_Button8.Name = "_tbrTools_Button8"
		Me._tbrTools_Button8.Size = New System.Drawing.Size(6, 25)
		'
		'customize
		'
		Me.customize.ForeColor = System.Drawing.Color.Red
		Me.customize.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.customize.Name = "customize"
		Me.customize.Size = New System.Drawing.Size(67, 22)
		Me.customize.Tag = "customize"
		Me.customize.Text = "Customize"
		Me.customize.ToolTipText = "Customize"
		'
		'_tbrTools_Button12
		'
		Me._tbrTools_Button12.Name = "_tbrTools_Button12"
		Me._tbrTools_Button12.Size = New System.Drawing.Size(6, 25)
		'
		'exportplus
		'
		Me.exportplus.ForeColor = System.Drawing.Color.Red
		Me.exportplus.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.exportplus.Name = "exportplus"
		Me.exportplus.Size = New System.Drawing.Size(23, 22)
		Me.exportplus.Tag = "exportplus"
		Me.exportplus.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
		Me.exportplus.ToolTipText = "Export Plus"
		Me.exportplus.Visible = False
		'
		'_tbrTools_Button14
		'
		Me._tbrTools_Button14.Name = "_tbrTools_Button14"
		Me._tbrTools_Button14.Size = New System.Drawing.Size(6, 25)
		Me._tbrTools_Button14.Visible = False
		'
		'printplus
		'
		Me.printplus.ForeColor = System.Drawing.Color.Red
		Me.printplus.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.printplus.Name = "printplus"
		Me.printplus.Size = New System.Drawing.Size(23, 22)
		Me.printplus.Tag = "printplus"
		Me.printplus.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
		Me.printplus.ToolTipText = "Print Plus"
		Me.printplus.Visible = False
		'
		'_tbrTools_Button16
		'
		Me._tbrTools_Button16.Name = "_tbrTools_Button16"
		Me._tbrTools_Button16.Size = New System.Drawing.Size(6, 25)
		Me._tbrTools_Button16.Visible = False
		'
		'favorites
		'
		Me.favorites.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.applyprofile, Me.clearprofile})
		Me.favorites.ForeColor = System.Drawing.Color.Red
		Me.favorites.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.favorites.Name = "favorites"
		Me.favorites.Size = New System.Drawing.Size(157, 22)
		Me.favorites.Tag = "favorites"
		Me.favorites.Text = "Scan Profiles (Computers)"
		Me.favorites.ToolTipText = "Scan Profiles"
		'
		'applyprofile
		'
		Me.applyprofile.Name = "applyprofile"
		Me.applyprofile.Size = New System.Drawing.Size(151, 22)
		Me.applyprofile.Text = "Apply Profile..."
		'
		'clearprofile
		'
		Me.clearprofile.Name = "clearprofile"
		Me.clearprofile.Size = New System.Drawing.Size(151, 22)
		Me.clearprofile.Text = "Clear Profile"
		'
		'SeparatorBeforeEmail
		'
		Me.SeparatorBeforeEmail.Name = "ToolStripSeparator1"
		Me.SeparatorBeforeEmail.Size = New System.Drawing.Size(6, 25)
		'
		'email
		'
		Me.email.ForeColor = System.Drawing.Color.Red
		Me.email.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.email.ImageTransparentColor = System.Drawing.Color.White
		Me.email.Name = "email"
		Me.email.Size = New System.Drawing.Size(45, 22)
		Me.email.Tag = "email"
		Me.email.Text = "E-mail"
		'
		'find
		'
		Me.find.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
		Me.find.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.find.ImageTransparentColor = System.Drawing.Color.Transparent
		Me.find.Name = "find"
		Me.find.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
		Me.find.Size = New System.Drawing.Size(23, 22)
		Me.find.Tag = "find"
		Me.find.Text = "ToolStripButton1"
		'
		'txtFind
		'
		Me.txtFind.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
		Me.txtFind.Name = "txtFind"
		Me.txtFind.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
		Me.txtFind.Size = New System.Drawing.Size(100, 25)
		'
		'lblFind
		'
		Me.lblFind.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
		Me.lblFind.Name = "lblFind"
		Me.lblFind.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
		Me.lblFind.Size = New System.Drawing.Size(30, 22)
		Me.lblFind.Text = "Find"
		'
		'ToolStripSeparator2
		'
		Me.ToolStripSeparator2.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
		Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
		Me.ToolStripSeparator2.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
		Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
		'
		'MainSplitter
		'
		Me.MainSplitter.Dock = System.Windows.Forms.DockStyle.Fill
		Me.MainSplitter.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
		Me.MainSplitter.Location = New System.Drawing.Point(0, 25)
		Me.MainSplitter.Name = "SplitContainer1"
		'
		'MainSplitter.Panel1
		'
		Me.MainSplitter.Panel1.Controls.Add(Me.TreePanel)
		'
		'MainSplitter.Panel2
		'
		Me.MainSplitter.Panel2.Controls.Add(Me.FraBack)
		Me.MainSplitter.Size = New System.Drawing.Size(1017, 518)
		Me.MainSplitter.SplitterDistance = 176
		Me.MainSplitter.SplitterWidth = 2
		Me.MainSplitter.TabIndex = 9
		'
		'TreePanel
		'
		Me.TreePanel.Controls.Add(Me.tvwEnterprise)
		Me.TreePanel.Controls.Add(Me.StripPanel)
		Me.TreePanel.Dock = System.Windows.Forms.DockStyle.Fill
		Me.TreePanel.Location = New System.Drawing.Point(0, 0)
		Me.TreePanel.Name = "pnlTree"
		Me.TreePanel.Size = New System.Drawing.Size(176, 518)
		Me.TreePanel.TabIndex = 1
		'
		'StripPanel
		'
		Me.StripPanel.Controls.Add(Me.AddDomainsButton)
		Me.StripPanel.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.StripPanel.Location = New System.Drawing.Point(0, 491)
		Me.StripPanel.Name = "pnlStrip"
		Me.StripPanel.Size = New System.Drawing.Size(176, 27)
		Me.StripPanel.TabIndex = 16
		'
		'AddDomainsButton
		'
		Me.AddDomainsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.AddDomainsButton.ForeColor = System.Drawing.SystemColors.ControlText
		Me.AddDomainsButton.Image = CType(resources.GetObject("cmdAddDomain.Image"), System.Drawing.Image)
		Me.AddDomainsButton.ImageAlign = System.Drawing.ContentAlignment.TopLeft
		Me.AddDomainsButton.Location = New System.Drawing.Point(76, 3)
		Me.AddDomainsButton.Name = "cmdAddDomain"
		Me.AddDomainsButton.Size = New System.Drawing.Size(98, 23)
		Me.AddDomainsButton.TabIndex = 0
		Me.AddDomainsButton.Text = "Add Domains"
		Me.AddDomainsButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		Me.AddDomainsButton.UseVisualStyleBackColor = True
		'
		'ContextMenu
		'
		Me.ContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuPopupRefresh, Me.MnuPopupSep1, Me.PopupRefreshDomainsItem, Me.SeparatorAfterRefreshDomains, Me.MnuPopupCustomize, Me.MnuPopupFilter, Me.MnuPopupSep3, Me.MnuPopupExport, Me.MnuPopupSep4, Me.MnuPopupPowerExport, Me.MnuPopupSep5})
		Me.ContextMenu.Name = "mnuContectMenu"
		Me.ContextMenu.Size = New System.Drawing.Size(164, 166)
		'
		'MnuPopupRefresh
		'
		Me.MnuPopupRefresh.Image = CType(resources.GetObject("MnuPopupRefresh.Image"), System.Drawing.Image)
		Me.MnuPopupRefresh.Name = "MnuPopupRefresh"
		Me.MnuPopupRefresh.Size = New System.Drawing.Size(163, 22)
		Me.MnuPopupRefresh.Text = "&Refresh Data"
		'
		'MnuPopupSep1
		'
		Me.MnuPopupSep1.Name = "MnuPopupSep1"
		Me.MnuPopupSep1.Size = New System.Drawing.Size(160, 6)
		'
		'PopupRefreshDomainsItem
		'
		Me.PopupRefreshDomainsItem.Image = CType(resources.GetObject("MnuPopupRefreshDomain.Image"), System.Drawing.Image)
		Me.PopupRefreshDomainsItem.Name = "MnuPopupRefreshDomain"
		Me.PopupRefreshDomainsItem.Size = New System.Drawing.Size(163, 22)
		Me.PopupRefreshDomainsItem.Text = "Refresh &Domains"
		'
		'SeparatorAfterRefreshDomains
		'
		Me.SeparatorAfterRefreshDomains.Name = "MnuPopupSep6"
		Me.SeparatorAfterRefreshDomains.Size = New System.Drawing.Size(160, 6)
		'
		'MnuPopupCustomize
		'
		Me.MnuPopupCustomize.Name = "MnuPopupCustomize"
		Me.MnuPopupCustomize.Size = New System.Drawing.Size(163, 22)
		Me.MnuPopupCustomize.Text = "&Customize"
		'
		'MnuPopupFilter
		'
		Me.MnuPopupFilter.Name = "MnuPopupFilter"
		Me.MnuPopupFilter.Size = New System.Drawing.Size(163, 22)
		Me.MnuPopupFilter.Text = "&Filter"
		'
		'MnuPopupSep3
		'
		Me.MnuPopupSep3.Name = "MnuPopupSep3"
		Me.MnuPopupSep3.Size = New System.Drawing.Size(160, 6)
		'
		'MnuPopupExport
		'
		Me.MnuPopupExport.Name = "MnuPopupExport"
		Me.MnuPopupExport.Size = New System.Drawing.Size(163, 22)
		Me.MnuPopupExport.Text = "&Export"
		'
		'MnuPopupSep4
		'
		Me.MnuPopupSep4.Name = "MnuPopupSep4"
		Me.MnuPopupSep4.Size = New System.Drawing.Size(160, 6)
		'
		'MnuPopupPowerExport
		'
		Me.MnuPopupPowerExport.Image = CType(resources.GetObject("MnuPopupPowerExport.Image"), System.Drawing.Image)
		Me.MnuPopupPowerExport.Name = "MnuPopupPowerExport"
		Me.MnuPopupPowerExport.Size = New System.Drawing.Size(163, 22)
		Me.MnuPopupPowerExport.Text = "&Scheduled Tasks"
		'
		'MnuPopupSep5
		'
		Me.MnuPopupSep5.Name = "MnuPopupSep5"
		Me.MnuPopupSep5.Size = New System.Drawing.Size(160, 6)
		Me.MnuPopupSep5.Visible = False
		'
		'UserManagementForm
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(1017, 543)
		Me.Controls.Add(Me.MainSplitter)
		Me.Controls.Add(Me.cboScanProfiles)
		Me.Controls.Add(Me.PannelRes)
		Me.Controls.Add(Me.tbrTools)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.ForeColor = System.Drawing.Color.Black
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.KeyPreview = True
		Me.Location = New System.Drawing.Point(302, 105)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmUser"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
		Me.Tag = "User"
		Me.Text = "Users"
		CType(Me.PannelRes, System.ComponentModel.ISupportInitialize).EndInit()
		Me.FraBack.ResumeLayout(False)
		Me.fraBanner.ResumeLayout(False)
		Me.StatusLayout.ResumeLayout(False)
		Me.StatusLayout.PerformLayout()
		Me.FraDescription.ResumeLayout(False)
		CType(Me.ResultsGrid, System.ComponentModel.ISupportInitialize).EndInit()
		Me.tabMode.ResumeLayout(False)
		Me.tbrTools.ResumeLayout(False)
		Me.tbrTools.PerformLayout()
		Me.MainSplitter.Panel1.ResumeLayout(False)
		Me.MainSplitter.Panel2.ResumeLayout(False)
		CType(Me.MainSplitter, System.ComponentModel.ISupportInitialize).EndInit()
		Me.MainSplitter.ResumeLayout(False)
		Me.TreePanel.ResumeLayout(False)
		Me.StripPanel.ResumeLayout(False)
		Me.ContextMenu.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Public WithEvents tabMode As System.Windows.Forms.TabControl
	Public WithEvents props As System.Windows.Forms.TabPage
	Public WithEvents ResultsGrid As System.Windows.Forms.DataGridView
	Friend WithEvents ColumnOne As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents ColumnTwo As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents StatusTab As System.Windows.Forms.TabPage
	Friend WithEvents LogonTab As System.Windows.Forms.TabPage
	Friend WithEvents UserGroupsTab As System.Windows.Forms.TabPage
	Friend WithEvents GroupMembersTab As System.Windows.Forms.TabPage
	Friend WithEvents SeparatorBeforeEmail As System.Windows.Forms.ToolStripSeparator
	Public WithEvents email As System.Windows.Forms.ToolStripButton
	Public WithEvents find As System.Windows.Forms.ToolStripButton
	Public WithEvents txtFind As System.Windows.Forms.ToolStripTextBox
	Public WithEvents lblFind As System.Windows.Forms.ToolStripLabel
	Public WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
	Friend WithEvents StatusLayout As System.Windows.Forms.TableLayoutPanel
	Friend WithEvents MainSplitter As System.Windows.Forms.SplitContainer
	Public WithEvents fraBanner As System.Windows.Forms.Panel
	Friend WithEvents TreePanel As System.Windows.Forms.Panel
	Friend WithEvents StripPanel As System.Windows.Forms.Panel
	Friend WithEvents AddDomainsButton As System.Windows.Forms.Button
	Friend Shadows WithEvents ContextMenu As System.Windows.Forms.ContextMenuStrip
	Public WithEvents MnuPopupRefresh As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents MnuPopupSep1 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents MnuPopupCustomize As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents MnuPopupFilter As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents MnuPopupSep3 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents MnuPopupExport As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents MnuPopupSep4 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents MnuPopupPowerExport As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents MnuPopupSep5 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents lblGenerate As System.Windows.Forms.Label
	Public WithEvents lblDcStatus As System.Windows.Forms.Label
	Public WithEvents lblFiltered As System.Windows.Forms.Label
	Public WithEvents priv As System.Windows.Forms.TabPage
	Friend WithEvents RefreshDropDown As System.Windows.Forms.ToolStripDropDownButton
	Friend WithEvents SeparatorAfterRefreshDropDown As System.Windows.Forms.ToolStripSeparator
	Public WithEvents mnuRefreshDomain As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnuRefreshData As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents PopupRefreshDomainsItem As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents SeparatorAfterRefreshDomains As System.Windows.Forms.ToolStripSeparator
	Public WithEvents preview As System.Windows.Forms.ToolStripButton
	Public WithEvents print As System.Windows.Forms.ToolStripButton
#End Region
End Class
End Namespace
