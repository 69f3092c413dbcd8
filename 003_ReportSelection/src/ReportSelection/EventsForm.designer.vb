Namespace ReportSelection
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EventsForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents cboScanProfiles As System.Windows.Forms.ComboBox
    Public WithEvents lblDescription As System.Windows.Forms.Label
    Public WithEvents FraDescription As System.Windows.Forms.Panel
    Public WithEvents FraBack As System.Windows.Forms.Panel
    Public WithEvents refreshex As System.Windows.Forms.ToolStripButton
    Public WithEvents _tbrTools_Button2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents preview As System.Windows.Forms.ToolStripButton
    Public WithEvents _tbrTools_Button4 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents print As System.Windows.Forms.ToolStripButton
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
    Public WithEvents PannelRes As System.Windows.Forms.PictureBox
    Public WithEvents tabMode As System.Windows.Forms.TabControl
    Public WithEvents application As System.Windows.Forms.TabPage
    Public WithEvents security As System.Windows.Forms.TabPage
    Public WithEvents systemex As System.Windows.Forms.TabPage
    Public WithEvents backup As System.Windows.Forms.TabPage
    Public WithEvents DataGrid As System.Windows.Forms.DataGridView
    Friend WithEvents ColumnOne As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnTwo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SeparatorBeforeEmail As System.Windows.Forms.ToolStripSeparator
    Public WithEvents email As System.Windows.Forms.ToolStripButton
    Public WithEvents find As System.Windows.Forms.ToolStripButton
    Public WithEvents txtFind As System.Windows.Forms.ToolStripTextBox
    Public WithEvents lblFind As System.Windows.Forms.ToolStripLabel
    Public WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MainSplitter As System.Windows.Forms.SplitContainer
    Friend WithEvents TreePanel As System.Windows.Forms.Panel
    Public WithEvents tvwEnterprise As System.Windows.Forms.TreeView
    Friend WithEvents StripPanel As System.Windows.Forms.Panel
    Friend WithEvents AddDomainsButton As System.Windows.Forms.Button
    Public WithEvents fraBanner As System.Windows.Forms.Panel
    Friend WithEvents StatusPanel As System.Windows.Forms.TableLayoutPanel
    Public WithEvents lblDcStatus As System.Windows.Forms.Label
    Public WithEvents lblFiltered As System.Windows.Forms.Label
    Public WithEvents lblGenerate As System.Windows.Forms.Label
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
    Public WithEvents tsDrpButRefresh As System.Windows.Forms.ToolStripDropDownButton
    Public WithEvents mnuRefreshDomain As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuRefreshData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SeparatorBeforeRefresh As System.Windows.Forms.ToolStripSeparator
    Public WithEvents MnuPopupRefreshDomain As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents MnuPopupSep6 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents iml16by16BMP As System.Windows.Forms.ImageList
    Public WithEvents img16by16 As System.Windows.Forms.ImageList

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EventsForm))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cboScanProfiles = New System.Windows.Forms.ComboBox()
        Me.FraBack = New System.Windows.Forms.Panel()
        Me.fraBanner = New System.Windows.Forms.Panel()
        Me.StatusPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.lblDcStatus = New System.Windows.Forms.Label()
        Me.lblFiltered = New System.Windows.Forms.Label()
        Me.lblGenerate = New System.Windows.Forms.Label()
        Me.FraDescription = New System.Windows.Forms.Panel()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.DataGrid = New System.Windows.Forms.DataGridView()
        Me.ColumnOne = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnTwo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tabMode = New System.Windows.Forms.TabControl()
        Me.application = New System.Windows.Forms.TabPage()
        Me.security = New System.Windows.Forms.TabPage()
        Me.systemex = New System.Windows.Forms.TabPage()
        Me.backup = New System.Windows.Forms.TabPage()
        Me.iml16by16BMP = New System.Windows.Forms.ImageList(Me.components)
        Me.tbrTools = New System.Windows.Forms.ToolStrip()
        Me.tsDrpButRefresh = New System.Windows.Forms.ToolStripDropDownButton()
        Me.mnuRefreshDomain = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRefreshData = New System.Windows.Forms.ToolStripMenuItem()
        Me.SeparatorBeforeRefresh = New System.Windows.Forms.ToolStripSeparator()
        Me.refreshex = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button2 = New System.Windows.Forms.ToolStripSeparator()
        Me.preview = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button4 = New System.Windows.Forms.ToolStripSeparator()
        Me.print = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button6 = New System.Windows.Forms.ToolStripSeparator()
        Me.export = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button8 = New System.Windows.Forms.ToolStripSeparator()
        Me.filter = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button10 = New System.Windows.Forms.ToolStripSeparator()
        Me.customize = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button12 = New System.Windows.Forms.ToolStripSeparator()
        Me.exportplus = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button14 = New System.Windows.Forms.ToolStripSeparator()
        Me.printplus = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button16 = New System.Windows.Forms.ToolStripSeparator()
        Me.favorites = New System.Windows.Forms.ToolStripDropDownButton()
        Me.applyprofile = New System.Windows.Forms.ToolStripMenuItem()
        Me.clearprofile = New System.Windows.Forms.ToolStripMenuItem()
        Me.SeparatorBeforeEmail = New System.Windows.Forms.ToolStripSeparator()
        Me.email = New System.Windows.Forms.ToolStripButton()
        Me.find = New System.Windows.Forms.ToolStripButton()
        Me.txtFind = New System.Windows.Forms.ToolStripTextBox()
        Me.lblFind = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.PannelRes = New System.Windows.Forms.PictureBox()
        Me.MainSplitter = New System.Windows.Forms.SplitContainer()
        Me.TreePanel = New System.Windows.Forms.Panel()
        Me.tvwEnterprise = New System.Windows.Forms.TreeView()
        Me.StripPanel = New System.Windows.Forms.Panel()
        Me.AddDomainsButton = New System.Windows.Forms.Button()
        Me.ContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MnuPopupRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuPopupSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnuPopupRefreshDomain = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuPopupSep6 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnuPopupCustomize = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuPopupFilter = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuPopupSep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnuPopupExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuPopupSep4 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnuPopupPowerExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuPopupSep5 = New System.Windows.Forms.ToolStripSeparator()
        Me.img16by16 = New System.Windows.Forms.ImageList(Me.components)
        Me.FraBack.SuspendLayout()
        Me.fraBanner.SuspendLayout()
        Me.StatusPanel.SuspendLayout()
        Me.FraDescription.SuspendLayout()
        CType(Me.DataGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabMode.SuspendLayout()
        Me.tbrTools.SuspendLayout()
        CType(Me.PannelRes, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.cboScanProfiles.Location = New System.Drawing.Point(264, 2)
        Me.cboScanProfiles.Name = "cboScanProfiles"
        Me.cboScanProfiles.Size = New System.Drawing.Size(199, 21)
        Me.cboScanProfiles.TabIndex = 8
        Me.cboScanProfiles.Visible = False
        '
        'FraBack
        '
        Me.FraBack.Controls.Add(Me.fraBanner)
        Me.FraBack.Controls.Add(Me.FraDescription)
        Me.FraBack.Controls.Add(Me.DataGrid)
        Me.FraBack.Controls.Add(Me.tabMode)
        Me.FraBack.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FraBack.Location = New System.Drawing.Point(0, 0)
        Me.FraBack.Name = "FraBack"
        Me.FraBack.Size = New System.Drawing.Size(844, 518)
        Me.FraBack.TabIndex = 1
        '
        'fraBanner
        '
        Me.fraBanner.BackColor = System.Drawing.SystemColors.Info
        Me.fraBanner.Controls.Add(Me.StatusPanel)
        Me.fraBanner.Dock = System.Windows.Forms.DockStyle.Top
        Me.fraBanner.Location = New System.Drawing.Point(0, 25)
        Me.fraBanner.Name = "fraBanner"
        Me.fraBanner.Size = New System.Drawing.Size(844, 20)
        Me.fraBanner.TabIndex = 7
        '
        'StatusPanel
        '
        Me.StatusPanel.ColumnCount = 3
        Me.StatusPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 260.0!))
        Me.StatusPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140.0!))
        Me.StatusPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.StatusPanel.Controls.Add(Me.lblDcStatus, 1, 0)
        Me.StatusPanel.Controls.Add(Me.lblFiltered, 2, 0)
        Me.StatusPanel.Controls.Add(Me.lblGenerate, 0, 0)
        Me.StatusPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatusPanel.Location = New System.Drawing.Point(0, 0)
        Me.StatusPanel.Name = "pnlStatus"
        Me.StatusPanel.RowCount = 1
        Me.StatusPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.StatusPanel.Size = New System.Drawing.Size(844, 20)
        Me.StatusPanel.TabIndex = 0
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
        Me.lblFiltered.Size = New System.Drawing.Size(438, 20)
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
        Me.FraDescription.Controls.Add(Me.lblDescription)
        Me.FraDescription.Location = New System.Drawing.Point(32, 168)
        Me.FraDescription.Name = "FraDescription"
        Me.FraDescription.Size = New System.Drawing.Size(367, 41)
        Me.FraDescription.TabIndex = 5
        Me.FraDescription.Visible = False
        '
        'lblDescription
        '
        Me.lblDescription.AllowDrop = True
        Me.lblDescription.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(6, 14)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(359, 19)
        Me.lblDescription.TabIndex = 6
        Me.lblDescription.Text = "[No Data Available]"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'DataGrid
        '
        Me.DataGrid.AllowUserToResizeRows = False
        Me.DataGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGrid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnOne, Me.ColumnTwo})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGrid.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGrid.Location = New System.Drawing.Point(1, 48)
        Me.DataGrid.Name = "Grd1"
        Me.DataGrid.ReadOnly = True
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGrid.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.DataGrid.RowHeadersVisible = False
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DataGrid.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.DataGrid.Size = New System.Drawing.Size(839, 470)
        Me.DataGrid.TabIndex = 3
        '
        'ColumnOne
        '
        Me.ColumnOne.HeaderText = "Column1"
        Me.ColumnOne.Name = "Column1"
        Me.ColumnOne.ReadOnly = True
        Me.ColumnOne.Width = 73
        '
        'ColumnTwo
        '
        Me.ColumnTwo.HeaderText = "Column2"
        Me.ColumnTwo.Name = "Column2"
        Me.ColumnTwo.ReadOnly = True
        Me.ColumnTwo.Width = 73
        '
        'tabMode
        '
        Me.tabMode.Controls.Add(Me.application)
        Me.tabMode.Controls.Add(Me.security)
        Me.tabMode.Controls.Add(Me.systemex)
        Me.tabMode.Controls.Add(Me.backup)
        Me.tabMode.Dock = System.Windows.Forms.DockStyle.Top
        Me.tabMode.ImageList = Me.iml16by16BMP
        Me.tabMode.Location = New System.Drawing.Point(0, 0)
        Me.tabMode.Name = "tabMode"
        Me.tabMode.SelectedIndex = 0
        Me.tabMode.Size = New System.Drawing.Size(844, 25)
        Me.tabMode.TabIndex = 2
        '
        'application
        '
        Me.application.ImageKey = "(none)"
        Me.application.Location = New System.Drawing.Point(4, 23)
        Me.application.Name = "application"
        Me.application.Padding = New System.Windows.Forms.Padding(3)
        Me.application.Size = New System.Drawing.Size(836, 0)
        Me.application.TabIndex = 0
        Me.application.Tag = "application"
        Me.application.Text = " Application  "
        Me.application.UseVisualStyleBackColor = True
        '
        'security
        '
        Me.security.ImageKey = "(none)"
        Me.security.Location = New System.Drawing.Point(4, 23)
        Me.security.Name = "security"
        Me.security.Padding = New System.Windows.Forms.Padding(3)
        Me.security.Size = New System.Drawing.Size(486, 0)
        Me.security.TabIndex = 1
        Me.security.Tag = "security"
        Me.security.Text = "  Security  "
        Me.security.UseVisualStyleBackColor = True
        '
        'systemex
        '
        Me.systemex.Location = New System.Drawing.Point(4, 23)
        Me.systemex.Name = "systemex"
        Me.systemex.Size = New System.Drawing.Size(486, 0)
        Me.systemex.TabIndex = 2
        Me.systemex.Tag = "system"
        Me.systemex.Text = "  System  "
        Me.systemex.UseVisualStyleBackColor = True
        '
        'backup
        '
        Me.backup.Location = New System.Drawing.Point(4, 23)
        Me.backup.Name = "backup"
        Me.backup.Size = New System.Drawing.Size(486, 0)
        Me.backup.TabIndex = 3
        Me.backup.Tag = "backup"
        Me.backup.Text = "  Saved Logs  "
        Me.backup.UseVisualStyleBackColor = True
        '
        'iml16by16BMP
        '
        Me.iml16by16BMP.ImageStream = CType(resources.GetObject("iml16by16BMP.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.iml16by16BMP.TransparentColor = System.Drawing.Color.FromArgb(192, 192, 192)
        Me.iml16by16BMP.Images.SetKeyName(0, "video adapter info1")
        Me.iml16by16BMP.Images.SetKeyName(1, "monitor info")
        Me.iml16by16BMP.Images.SetKeyName(2, "disk drives1")
        Me.iml16by16BMP.Images.SetKeyName(3, "bios info")
        Me.iml16by16BMP.Images.SetKeyName(4, "physical memory1")
        Me.iml16by16BMP.Images.SetKeyName(5, "processors1")
        Me.iml16by16BMP.Images.SetKeyName(6, "summary1")
        Me.iml16by16BMP.Images.SetKeyName(7, "network protocols")
        Me.iml16by16BMP.Images.SetKeyName(8, "operating system configuration")
        Me.iml16by16BMP.Images.SetKeyName(9, "hot fixes")
        Me.iml16by16BMP.Images.SetKeyName(10, "login profiles1")
        Me.iml16by16BMP.Images.SetKeyName(11, "network adapters1")
        Me.iml16by16BMP.Images.SetKeyName(12, "ip configuration1")
        Me.iml16by16BMP.Images.SetKeyName(13, "files1")
        Me.iml16by16BMP.Images.SetKeyName(14, "folders1")
        Me.iml16by16BMP.Images.SetKeyName(15, "appinstalled")
        Me.iml16by16BMP.Images.SetKeyName(16, "datasrc1")
        Me.iml16by16BMP.Images.SetKeyName(17, "domains2")
        Me.iml16by16BMP.Images.SetKeyName(18, "policies1")
        Me.iml16by16BMP.Images.SetKeyName(19, "events")
        Me.iml16by16BMP.Images.SetKeyName(20, "scales")
        Me.iml16by16BMP.Images.SetKeyName(21, "stand")
        Me.iml16by16BMP.Images.SetKeyName(22, "control")
        Me.iml16by16BMP.Images.SetKeyName(23, "props1")
        Me.iml16by16BMP.Images.SetKeyName(24, "priv1")
        Me.iml16by16BMP.Images.SetKeyName(25, "key3")
        Me.iml16by16BMP.Images.SetKeyName(26, "diskshare1")
        Me.iml16by16BMP.Images.SetKeyName(27, "use1")
        Me.iml16by16BMP.Images.SetKeyName(28, "printshare")
        Me.iml16by16BMP.Images.SetKeyName(29, "othershare")
        Me.iml16by16BMP.Images.SetKeyName(30, "printers1")
        Me.iml16by16BMP.Images.SetKeyName(31, "repl")
        Me.iml16by16BMP.Images.SetKeyName(32, "custom")
        Me.iml16by16BMP.Images.SetKeyName(33, "eventlog_old")
        Me.iml16by16BMP.Images.SetKeyName(34, "disks1")
        Me.iml16by16BMP.Images.SetKeyName(35, "schedule1")
        Me.iml16by16BMP.Images.SetKeyName(36, "openfiles1")
        Me.iml16by16BMP.Images.SetKeyName(37, "openfiles")
        Me.iml16by16BMP.Images.SetKeyName(38, "instapplications")
        Me.iml16by16BMP.Images.SetKeyName(39, "builtin")
        Me.iml16by16BMP.Images.SetKeyName(40, "newreports")
        Me.iml16by16BMP.Images.SetKeyName(41, "systeminfo")
        Me.iml16by16BMP.Images.SetKeyName(42, "report")
        Me.iml16by16BMP.Images.SetKeyName(43, "audit1")
        Me.iml16by16BMP.Images.SetKeyName(44, "password-old")
        Me.iml16by16BMP.Images.SetKeyName(45, "ipsecurity1")
        Me.iml16by16BMP.Images.SetKeyName(46, "userright1")
        Me.iml16by16BMP.Images.SetKeyName(47, "lockout1")
        Me.iml16by16BMP.Images.SetKeyName(48, "systemex1")
        Me.iml16by16BMP.Images.SetKeyName(49, "backup1")
        Me.iml16by16BMP.Images.SetKeyName(50, "Users and Groups1")
        Me.iml16by16BMP.Images.SetKeyName(51, "Shares and Resources")
        Me.iml16by16BMP.Images.SetKeyName(52, "Domains1")
        Me.iml16by16BMP.Images.SetKeyName(53, "Permissions1")
        Me.iml16by16BMP.Images.SetKeyName(54, "singleuser1")
        Me.iml16by16BMP.Images.SetKeyName(55, "users1")
        Me.iml16by16BMP.Images.SetKeyName(56, "security")
        Me.iml16by16BMP.Images.SetKeyName(57, "eventlog1")
        Me.iml16by16BMP.Images.SetKeyName(58, "secoptions1")
        Me.iml16by16BMP.Images.SetKeyName(59, "disks")
        Me.iml16by16BMP.Images.SetKeyName(60, "password")
        Me.iml16by16BMP.Images.SetKeyName(61, "environmentrpt")
        Me.iml16by16BMP.Images.SetKeyName(62, "rasinforpt")
        Me.iml16by16BMP.Images.SetKeyName(63, "singleuser2")
        Me.iml16by16BMP.Images.SetKeyName(64, "users2")
        Me.iml16by16BMP.Images.SetKeyName(65, "users3")
        Me.iml16by16BMP.Images.SetKeyName(66, "priv2")
        Me.iml16by16BMP.Images.SetKeyName(67, "key1")
        Me.iml16by16BMP.Images.SetKeyName(68, "summary")
        Me.iml16by16BMP.Images.SetKeyName(69, "props")
        Me.iml16by16BMP.Images.SetKeyName(70, "priv")
        Me.iml16by16BMP.Images.SetKeyName(71, "users")
        Me.iml16by16BMP.Images.SetKeyName(72, "singleuser")
        Me.iml16by16BMP.Images.SetKeyName(73, "login profiles34")
        Me.iml16by16BMP.Images.SetKeyName(74, "printers3")
        Me.iml16by16BMP.Images.SetKeyName(75, "ip configuration45")
        Me.iml16by16BMP.Images.SetKeyName(76, "diskshare2")
        Me.iml16by16BMP.Images.SetKeyName(77, "diskshare")
        Me.iml16by16BMP.Images.SetKeyName(78, "printers")
        Me.iml16by16BMP.Images.SetKeyName(79, "key")
        Me.iml16by16BMP.Images.SetKeyName(80, "datasrc_ol")
        Me.iml16by16BMP.Images.SetKeyName(81, "schedule")
        Me.iml16by16BMP.Images.SetKeyName(82, "audit")
        Me.iml16by16BMP.Images.SetKeyName(83, "userright")
        Me.iml16by16BMP.Images.SetKeyName(84, "folders")
        Me.iml16by16BMP.Images.SetKeyName(85, "secoptions")
        Me.iml16by16BMP.Images.SetKeyName(86, "systemex")
        Me.iml16by16BMP.Images.SetKeyName(87, "datasrc")
        Me.iml16by16BMP.Images.SetKeyName(88, "use")
        Me.iml16by16BMP.Images.SetKeyName(89, "policies")
        Me.iml16by16BMP.Images.SetKeyName(90, "regedit")
        Me.iml16by16BMP.Images.SetKeyName(91, "Users and Groups")
        Me.iml16by16BMP.Images.SetKeyName(92, "files")
        Me.iml16by16BMP.Images.SetKeyName(93, "printshare1")
        Me.iml16by16BMP.Images.SetKeyName(94, "eventlog")
        Me.iml16by16BMP.Images.SetKeyName(95, "backup")
        Me.iml16by16BMP.Images.SetKeyName(96, "Permissions25")
        Me.iml16by16BMP.Images.SetKeyName(97, "services")
        Me.iml16by16BMP.Images.SetKeyName(98, "ipsecurity")
        Me.iml16by16BMP.Images.SetKeyName(99, "disk drives")
        Me.iml16by16BMP.Images.SetKeyName(100, "printshare1")
        Me.iml16by16BMP.Images.SetKeyName(101, "wmi")
        Me.iml16by16BMP.Images.SetKeyName(102, "domains455")
        Me.iml16by16BMP.Images.SetKeyName(103, "video adapter info")
        Me.iml16by16BMP.Images.SetKeyName(104, "lockout45")
        Me.iml16by16BMP.Images.SetKeyName(105, "lockout")
        Me.iml16by16BMP.Images.SetKeyName(106, "network adapters33")
        Me.iml16by16BMP.Images.SetKeyName(107, "network adapters")
        Me.iml16by16BMP.Images.SetKeyName(108, "domains")
        Me.iml16by16BMP.Images.SetKeyName(109, "physical memory")
        Me.iml16by16BMP.Images.SetKeyName(110, "processors")
        Me.iml16by16BMP.Images.SetKeyName(111, "login profiles")
        Me.iml16by16BMP.Images.SetKeyName(112, "ip configuration")
        Me.iml16by16BMP.Images.SetKeyName(113, "computerinfo")
        Me.iml16by16BMP.Images.SetKeyName(114, "Envinfo")
        Me.iml16by16BMP.Images.SetKeyName(115, "newprinter")
        Me.iml16by16BMP.Images.SetKeyName(116, "statuscuurent")
        Me.iml16by16BMP.Images.SetKeyName(117, "Ieexplorer")
        Me.iml16by16BMP.Images.SetKeyName(118, "displayconfigu")
        Me.iml16by16BMP.Images.SetKeyName(119, "hardwareinfonew")
        Me.iml16by16BMP.Images.SetKeyName(120, "netconfigu")
        Me.iml16by16BMP.Images.SetKeyName(121, "osconfigu")
        Me.iml16by16BMP.Images.SetKeyName(122, "ShareandResource")
        Me.iml16by16BMP.Images.SetKeyName(123, "Permissions")
        Me.iml16by16BMP.Images.SetKeyName(124, "softwareinfo")
        Me.iml16by16BMP.Images.SetKeyName(125, "ireports")
        '
        'tbrTools
        '
        Me.tbrTools.BackColor = System.Drawing.SystemColors.Control
        Me.tbrTools.CanOverflow = False
        Me.tbrTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tbrTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsDrpButRefresh, Me.SeparatorBeforeRefresh, Me.refreshex, Me._tbrTools_Button2, Me.preview, Me._tbrTools_Button4, Me.print, Me._tbrTools_Button6, Me.export, Me._tbrTools_Button8, Me.filter, Me._tbrTools_Button10, Me.customize, Me._tbrTools_Button12, Me.exportplus, Me._tbrTools_Button14, Me.printplus, Me._tbrTools_Button16, Me.favorites, Me.SeparatorBeforeEmail, Me.email, Me.find, Me.txtFind, Me.lblFind, Me.ToolStripSeparator2})
        Me.tbrTools.Location = New System.Drawing.Point(0, 0)
        Me.tbrTools.Name = "tbrTools"
        Me.tbrTools.Size = New System.Drawing.Size(1017, 25)
        Me.tbrTools.TabIndex = 7
        '
        'tsDrpButRefresh
        '
        Me.tsDrpButRefresh.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRefreshDomain, Me.mnuRefreshData})
        Me.tsDrpButRefresh.ForeColor = System.Drawing.Color.Red
        Me.tsDrpButRefresh.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsDrpButRefresh.Name = "tsDrpButRefresh"
        Me.tsDrpButRefresh.Size = New System.Drawing.Size(59, 22)
        Me.tsDrpButRefresh.Tag = "refresh"
        Me.tsDrpButRefresh.Text = "Refresh"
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
        'SeparatorBeforeRefresh
        '
        Me.SeparatorBeforeRefresh.Name = "ToolStripSeparator3"
        Me.SeparatorBeforeRefresh.Size = New System.Drawing.Size(6, 25)
        '
        'refreshex
        '
        Me.refreshex.ForeColor = System.Drawing.Color.Red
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
        'preview
        '
        Me.preview.Enabled = False
        Me.preview.ForeColor = System.Drawing.Color.Red
        Me.preview.Name = "preview"
        Me.preview.Size = New System.Drawing.Size(88, 22)
        Me.preview.Tag = "preview"
        Me.preview.Text = "Print / Preview"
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
        Me.print.Name = "print"
        Me.print.Size = New System.Drawing.Size(23, 22)
        Me.print.Tag = "print"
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
        'filter
        '
        Me.filter.ForeColor = System.Drawing.Color.Red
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
        'customize
        '
        Me.customize.ForeColor = System.Drawing.Color.Red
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
        Me.exportplus.Name = "exportplus"
        Me.exportplus.Size = New System.Drawing.Size(23, 22)
        Me.exportplus.Tag = "exportplus"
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
        Me.printplus.Name = "printplus"
        Me.printplus.Size = New System.Drawing.Size(23, 22)
        Me.printplus.Tag = "printplus"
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
        Me.find.Size = New System.Drawing.Size(23, 22)
        Me.find.Tag = "find"
        Me.find.Text = "ToolStripButton1"
        '
        'txtFind
        '
        Me.txtFind.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.txtFind.Name = "txtFind"
        Me.txtFind.Size = New System.Drawing.Size(100, 25)
        '
        'lblFind
        '
        Me.lblFind.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.lblFind.Name = "lblFind"
        Me.lblFind.Size = New System.Drawing.Size(30, 22)
        Me.lblFind.Text = "Find"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'PannelRes
        '
        Me.PannelRes.Location = New System.Drawing.Point(178, -2)
        Me.PannelRes.Name = "PannelRes"
        Me.PannelRes.Size = New System.Drawing.Size(1, 345)
        Me.PannelRes.TabIndex = 4
        Me.PannelRes.TabStop = False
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
        Me.MainSplitter.SplitterDistance = 170
        Me.MainSplitter.SplitterWidth = 3
        Me.MainSplitter.TabIndex = 9
        '
        'TreePanel
        '
        Me.TreePanel.Controls.Add(Me.tvwEnterprise)
        Me.TreePanel.Controls.Add(Me.StripPanel)
        Me.TreePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreePanel.Location = New System.Drawing.Point(0, 0)
        Me.TreePanel.Name = "pnlTree"
        Me.TreePanel.Size = New System.Drawing.Size(170, 518)
        Me.TreePanel.TabIndex = 2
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
        Me.tvwEnterprise.Size = New System.Drawing.Size(170, 491)
        Me.tvwEnterprise.TabIndex = 0
        '
        'StripPanel
        '
        Me.StripPanel.Controls.Add(Me.AddDomainsButton)
        Me.StripPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.StripPanel.Location = New System.Drawing.Point(0, 491)
        Me.StripPanel.Name = "pnlStrip"
        Me.StripPanel.Size = New System.Drawing.Size(170, 27)
        Me.StripPanel.TabIndex = 16
        '
        'AddDomainsButton
        '
        Me.AddDomainsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AddDomainsButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.AddDomainsButton.Image = CType(resources.GetObject("cmdAddDomain.Image"), System.Drawing.Image)
        Me.AddDomainsButton.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.AddDomainsButton.Location = New System.Drawing.Point(70, 3)
        Me.AddDomainsButton.Name = "cmdAddDomain"
        Me.AddDomainsButton.Size = New System.Drawing.Size(98, 23)
        Me.AddDomainsButton.TabIndex = 0
        Me.AddDomainsButton.Text = "Add Domains"
        Me.AddDomainsButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.AddDomainsButton.UseVisualStyleBackColor = True
        '
        'ContextMenu
        '
        Me.ContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuPopupRefresh, Me.MnuPopupSep1, Me.MnuPopupRefreshDomain, Me.MnuPopupSep6, Me.MnuPopupCustomize, Me.MnuPopupFilter, Me.MnuPopupSep3, Me.MnuPopupExport, Me.MnuPopupSep4, Me.MnuPopupPowerExport, Me.MnuPopupSep5})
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
        'MnuPopupRefreshDomain
        '
        Me.MnuPopupRefreshDomain.Image = CType(resources.GetObject("MnuPopupRefreshDomain.Image"), System.Drawing.Image)
        Me.MnuPopupRefreshDomain.Name = "MnuPopupRefreshDomain"
        Me.MnuPopupRefreshDomain.Size = New System.Drawing.Size(163, 22)
        Me.MnuPopupRefreshDomain.Text = "Refresh &Domains"
        '
        'MnuPopupSep6
        '
        Me.MnuPopupSep6.Name = "MnuPopupSep6"
        Me.MnuPopupSep6.Size = New System.Drawing.Size(160, 6)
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
        'img16by16
        '
        Me.img16by16.ImageStream = CType(resources.GetObject("img16by16.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.img16by16.TransparentColor = System.Drawing.Color.FromArgb(192, 192, 192)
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
        Me.img16by16.Images.SetKeyName(21, "users12")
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
        Me.img16by16.Images.SetKeyName(65, "checkednew")
        Me.img16by16.Images.SetKeyName(66, "uncheckednew")
        Me.img16by16.Images.SetKeyName(67, "line")
        Me.img16by16.Images.SetKeyName(68, "users")
        '
        'EventsForm
        '
        Me.ClientSize = New System.Drawing.Size(1017, 543)
        Me.Controls.Add(Me.MainSplitter)
        Me.Controls.Add(Me.cboScanProfiles)
        Me.Controls.Add(Me.tbrTools)
        Me.Controls.Add(Me.PannelRes)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(302, 105)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEvents"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Tag = "Event"
        Me.Text = ResourceName
        Me.FraBack.ResumeLayout(False)
        Me.fraBanner.ResumeLayout(False)
        Me.StatusPanel.ResumeLayout(False)
        Me.StatusPanel.PerformLayout()
        Me.FraDescription.ResumeLayout(False)
        CType(Me.DataGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabMode.ResumeLayout(False)
        Me.tbrTools.ResumeLayout(False)
        Me.tbrTools.PerformLayout()
        CType(Me.PannelRes, System.ComponentModel.ISupportInitialize).EndInit()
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
End Class
End Namespace
