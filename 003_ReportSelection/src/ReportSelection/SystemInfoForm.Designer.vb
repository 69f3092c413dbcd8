Namespace ReportSelection
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SystemInfoForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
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
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SystemInfoForm))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.FraBack = New System.Windows.Forms.Panel()
        Me.FraDescription = New System.Windows.Forms.Panel()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.Grd1 = New System.Windows.Forms.DataGridView()
        Me.ReportStatusPanel = New System.Windows.Forms.Panel()
        Me.StatusLayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.lblDcStatus = New System.Windows.Forms.Label()
        Me.lblFiltered = New System.Windows.Forms.Label()
        Me.lblGenerate = New System.Windows.Forms.Label()
        Me.tabSub = New System.Windows.Forms.TabControl()
        Me.SharesTab = New System.Windows.Forms.TabPage()
        Me.DisksTab = New System.Windows.Forms.TabPage()
        Me.PrintersTab = New System.Windows.Forms.TabPage()
        Me.SessionsTab = New System.Windows.Forms.TabPage()
        Me.ReplicationTab = New System.Windows.Forms.TabPage()
        Me.OpenFilesTab = New System.Windows.Forms.TabPage()
        Me.DataSourcesTab = New System.Windows.Forms.TabPage()
        Me.ScheduleTab = New System.Windows.Forms.TabPage()
        Me.OtherSharesTab = New System.Windows.Forms.TabPage()
        Me.tabMode = New System.Windows.Forms.TabControl()
        Me.props = New System.Windows.Forms.TabPage()
        Me.appinstalled = New System.Windows.Forms.TabPage()
        Me.tbrTools = New System.Windows.Forms.ToolStrip()
        Me.tsDrpButRefresh = New System.Windows.Forms.ToolStripDropDownButton()
        Me.mnuRefreshDomain = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRefreshData = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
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
        Me.ScanSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.email = New System.Windows.Forms.ToolStripButton()
        Me.find = New System.Windows.Forms.ToolStripButton()
        Me.txtFind = New System.Windows.Forms.ToolStripTextBox()
        Me.lblFind = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.PannelRes = New System.Windows.Forms.PictureBox()
        Me.fraBanner = New System.Windows.Forms.Panel()
        Me.lblBanner = New System.Windows.Forms.Label()
        Me.SplitContainer = New System.Windows.Forms.SplitContainer()
        Me.TreePanel = New System.Windows.Forms.Panel()
        Me.tvwEnterprise = New System.Windows.Forms.TreeView()
        Me.StripPanel = New System.Windows.Forms.Panel()
        Me.AddDomainButton = New System.Windows.Forms.Button()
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
        Me.FraBack.SuspendLayout()
        Me.FraDescription.SuspendLayout()
        CType(Me.Grd1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ReportStatusPanel.SuspendLayout()
        Me.StatusLayoutPanel.SuspendLayout()
        Me.tabSub.SuspendLayout()
        Me.tabMode.SuspendLayout()
        Me.tbrTools.SuspendLayout()
        CType(Me.PannelRes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraBanner.SuspendLayout()
        CType(Me.SplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer.Panel1.SuspendLayout()
        Me.SplitContainer.Panel2.SuspendLayout()
        Me.SplitContainer.SuspendLayout()
        Me.TreePanel.SuspendLayout()
        Me.StripPanel.SuspendLayout()
        Me.ContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'FraBack
        '
        Me.FraBack.BackColor = System.Drawing.SystemColors.Control
        Me.FraBack.Controls.Add(Me.FraDescription)
        Me.FraBack.Controls.Add(Me.Grd1)
        Me.FraBack.Controls.Add(Me.ReportStatusPanel)
        Me.FraBack.Controls.Add(Me.tabSub)
        Me.FraBack.Controls.Add(Me.tabMode)
        Me.FraBack.Cursor = System.Windows.Forms.Cursors.Default
        Me.FraBack.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FraBack.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FraBack.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FraBack.Location = New System.Drawing.Point(0, 0)
        Me.FraBack.Name = "FraBack"
        Me.FraBack.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FraBack.Size = New System.Drawing.Size(823, 492)
        Me.FraBack.TabIndex = 1
        '
        'FraDescription
        '
        Me.FraDescription.BackColor = System.Drawing.SystemColors.Control
        Me.FraDescription.Controls.Add(Me.lblDescription)
        Me.FraDescription.Cursor = System.Windows.Forms.Cursors.Default
        Me.FraDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FraDescription.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FraDescription.Location = New System.Drawing.Point(78, 128)
        Me.FraDescription.Name = "FraDescription"
        Me.FraDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FraDescription.Size = New System.Drawing.Size(316, 41)
        Me.FraDescription.TabIndex = 10
        Me.FraDescription.Visible = False
        '
        'lblDescription
        '
        Me.lblDescription.BackColor = System.Drawing.SystemColors.Control
        Me.lblDescription.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDescription.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDescription.Location = New System.Drawing.Point(6, 14)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDescription.Size = New System.Drawing.Size(359, 19)
        Me.lblDescription.TabIndex = 6
        Me.lblDescription.Text = "[No data found]"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Grd1
        '
        Me.Grd1.AllowUserToAddRows = False
        Me.Grd1.AllowUserToDeleteRows = False
        Me.Grd1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.Grd1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Grd1.Location = New System.Drawing.Point(0, 44)
        Me.Grd1.Name = "Grd1"
        Me.Grd1.ReadOnly = True
        Me.Grd1.Size = New System.Drawing.Size(823, 448)
        Me.Grd1.TabIndex = 9
        '
        'fraReportStatus
        '
        Me.ReportStatusPanel.BackColor = System.Drawing.SystemColors.Info
        Me.ReportStatusPanel.Controls.Add(Me.StatusLayoutPanel)
        Me.ReportStatusPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ReportStatusPanel.Location = New System.Drawing.Point(0, 26)
        Me.ReportStatusPanel.Name = "fraReportStatus"
        Me.ReportStatusPanel.Size = New System.Drawing.Size(823, 18)
        Me.ReportStatusPanel.TabIndex = 8
        '
        'pnlStatus
        '
        Me.StatusLayoutPanel.ColumnCount = 3
        Me.StatusLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 260.0!))
        Me.StatusLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140.0!))
        Me.StatusLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.StatusLayoutPanel.Controls.Add(Me.lblDcStatus, 1, 0)
        Me.StatusLayoutPanel.Controls.Add(Me.lblFiltered, 2, 0)
        Me.StatusLayoutPanel.Controls.Add(Me.lblGenerate, 0, 0)
        Me.StatusLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatusLayoutPanel.Location = New System.Drawing.Point(0, 0)
        Me.StatusLayoutPanel.Name = "pnlStatus"
        Me.StatusLayoutPanel.RowCount = 1
        Me.StatusLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.StatusLayoutPanel.Size = New System.Drawing.Size(823, 18)
        Me.StatusLayoutPanel.TabIndex = 6
        '
        'lblDcStatus
        '
        Me.lblDcStatus.AutoSize = True
        Me.lblDcStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDcStatus.Location = New System.Drawing.Point(263, 0)
        Me.lblDcStatus.Name = "lblDcStatus"
        Me.lblDcStatus.Size = New System.Drawing.Size(134, 18)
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
        Me.lblFiltered.Size = New System.Drawing.Size(417, 18)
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
        Me.lblGenerate.Size = New System.Drawing.Size(254, 18)
        Me.lblGenerate.TabIndex = 0
        Me.lblGenerate.Text = "Generated on: "
        Me.lblGenerate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tabSub
        '
        Me.tabSub.Controls.Add(Me.SharesTab)
        Me.tabSub.Controls.Add(Me.DisksTab)
        Me.tabSub.Controls.Add(Me.PrintersTab)
        Me.tabSub.Controls.Add(Me.SessionsTab)
        Me.tabSub.Controls.Add(Me.ReplicationTab)
        Me.tabSub.Controls.Add(Me.OpenFilesTab)
        Me.tabSub.Controls.Add(Me.DataSourcesTab)
        Me.tabSub.Controls.Add(Me.ScheduleTab)
        Me.tabSub.Controls.Add(Me.OtherSharesTab)
        Me.tabSub.Location = New System.Drawing.Point(135, 47)
        Me.tabSub.Name = "tabSub"
        Me.tabSub.SelectedIndex = 0
        Me.tabSub.Size = New System.Drawing.Size(404, 24)
        Me.tabSub.TabIndex = 6
        Me.tabSub.Visible = False
        '
        'diskshare
        '
        Me.SharesTab.Location = New System.Drawing.Point(4, 23)
        Me.SharesTab.Name = "diskshare"
        Me.SharesTab.Padding = New System.Windows.Forms.Padding(3)
        Me.SharesTab.Size = New System.Drawing.Size(396, 0)
        Me.SharesTab.TabIndex = 0
        Me.SharesTab.Tag = "diskshare"
        Me.SharesTab.Text = "  Shares  "
        Me.SharesTab.UseVisualStyleBackColor = True
        '
        'disks
        '
        Me.DisksTab.Location = New System.Drawing.Point(4, 23)
        Me.DisksTab.Name = "disks"
        Me.DisksTab.Padding = New System.Windows.Forms.Padding(3)
        Me.DisksTab.Size = New System.Drawing.Size(396, 0)
        Me.DisksTab.TabIndex = 1
        Me.DisksTab.Tag = "disks"
        Me.DisksTab.Text = "  Disks  "
        Me.DisksTab.UseVisualStyleBackColor = True
        '
        'printshare
        '
        Me.PrintersTab.Location = New System.Drawing.Point(4, 23)
        Me.PrintersTab.Name = "printshare"
        Me.PrintersTab.Size = New System.Drawing.Size(396, 0)
        Me.PrintersTab.TabIndex = 2
        Me.PrintersTab.Tag = "printshare"
        Me.PrintersTab.Text = "  Printers  "
        Me.PrintersTab.UseVisualStyleBackColor = True
        '
        'use
        '
        Me.SessionsTab.Location = New System.Drawing.Point(4, 23)
        Me.SessionsTab.Name = "use"
        Me.SessionsTab.Size = New System.Drawing.Size(396, 0)
        Me.SessionsTab.TabIndex = 3
        Me.SessionsTab.Tag = "use"
        Me.SessionsTab.Text = "  Current Sessions  "
        Me.SessionsTab.UseVisualStyleBackColor = True
        '
        'repl
        '
        Me.ReplicationTab.Location = New System.Drawing.Point(4, 23)
        Me.ReplicationTab.Name = "repl"
        Me.ReplicationTab.Size = New System.Drawing.Size(396, 0)
        Me.ReplicationTab.TabIndex = 4
        Me.ReplicationTab.Tag = "repl"
        Me.ReplicationTab.Text = "  Replication  "
        Me.ReplicationTab.UseVisualStyleBackColor = True
        '
        'openfiles
        '
        Me.OpenFilesTab.Location = New System.Drawing.Point(4, 23)
        Me.OpenFilesTab.Name = "openfiles"
        Me.OpenFilesTab.Size = New System.Drawing.Size(396, 0)
        Me.OpenFilesTab.TabIndex = 5
        Me.OpenFilesTab.Tag = "openfiles"
        Me.OpenFilesTab.Text = "  Open Files  "
        Me.OpenFilesTab.UseVisualStyleBackColor = True
        '
        'datasrc
        '
        Me.DataSourcesTab.Location = New System.Drawing.Point(4, 23)
        Me.DataSourcesTab.Name = "datasrc"
        Me.DataSourcesTab.Size = New System.Drawing.Size(396, 0)
        Me.DataSourcesTab.TabIndex = 6
        Me.DataSourcesTab.Tag = "datasrc"
        Me.DataSourcesTab.Text = "  Data Sources  "
        Me.DataSourcesTab.UseVisualStyleBackColor = True
        '
        'schedule
        '
        Me.ScheduleTab.Location = New System.Drawing.Point(4, 23)
        Me.ScheduleTab.Name = "schedule"
        Me.ScheduleTab.Size = New System.Drawing.Size(396, 0)
        Me.ScheduleTab.TabIndex = 7
        Me.ScheduleTab.Tag = "schedule"
        Me.ScheduleTab.Text = "  Scheduled Tasks  "
        Me.ScheduleTab.UseVisualStyleBackColor = True
        '
        'othershare
        '
        Me.OtherSharesTab.Location = New System.Drawing.Point(4, 23)
        Me.OtherSharesTab.Name = "othershare"
        Me.OtherSharesTab.Size = New System.Drawing.Size(396, 0)
        Me.OtherSharesTab.TabIndex = 8
        Me.OtherSharesTab.Tag = "othershare"
        Me.OtherSharesTab.Text = "  Others   "
        Me.OtherSharesTab.UseVisualStyleBackColor = True
        '
        'tabMode
        '
        Me.tabMode.Controls.Add(Me.props)
        Me.tabMode.Controls.Add(Me.appinstalled)
        Me.tabMode.Dock = System.Windows.Forms.DockStyle.Top
        Me.tabMode.Location = New System.Drawing.Point(0, 0)
        Me.tabMode.Name = "tabMode"
        Me.tabMode.SelectedIndex = 0
        Me.tabMode.Size = New System.Drawing.Size(823, 26)
        Me.tabMode.TabIndex = 2
        '
        'props
        '
        Me.props.Location = New System.Drawing.Point(4, 23)
        Me.props.Name = "props"
        Me.props.Padding = New System.Windows.Forms.Padding(3)
        Me.props.Size = New System.Drawing.Size(815, 0)
        Me.props.TabIndex = 0
        Me.props.Tag = "props"
        Me.props.Text = "  System Summary  "
        Me.props.UseVisualStyleBackColor = True
        '
        'appinstalled
        '
        Me.appinstalled.Location = New System.Drawing.Point(4, 23)
        Me.appinstalled.Name = "appinstalled"
        Me.appinstalled.Padding = New System.Windows.Forms.Padding(3)
        Me.appinstalled.Size = New System.Drawing.Size(865, 0)
        Me.appinstalled.TabIndex = 1
        Me.appinstalled.Tag = "appinstalled"
        Me.appinstalled.Text = "  Applications Installed  "
        Me.appinstalled.UseVisualStyleBackColor = True
        '
        'tbrTools
        '
        Me.tbrTools.BackColor = System.Drawing.SystemColors.Control
        Me.tbrTools.CanOverflow = False
        Me.tbrTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tbrTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsDrpButRefresh, Me.ToolStripSeparator3, Me.refreshex, Me._tbrTools_Button2, Me.preview, Me._tbrTools_Button4, Me.print, Me._tbrTools_Button6, Me.export, Me._tbrTools_Button8, Me.filter, Me._tbrTools_Button10, Me.customize, Me._tbrTools_Button12, Me.exportplus, Me._tbrTools_Button14, Me.printplus, Me._tbrTools_Button16, Me.favorites, Me.ScanSeparator, Me.email, Me.find, Me.txtFind, Me.lblFind, Me.ToolStripSeparator2})
        Me.tbrTools.Location = New System.Drawing.Point(0, 0)
        Me.tbrTools.Name = "tbrTools"
        Me.tbrTools.Size = New System.Drawing.Size(1017, 25)
        Me.tbrTools.TabIndex = 9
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
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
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
        'preview
        '
        Me.preview.Enabled = False
        Me.preview.ForeColor = System.Drawing.Color.Red
        Me.preview.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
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
        Me.print.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.print.Name = "print"
        Me.print.Size = New System.Drawing.Size(36, 22)
        Me.print.Tag = "print"
        Me.print.Text = "Print"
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
        Me._tbrTools_Button12.Visible = False
        '
        'exportplus
        '
        Me.exportplus.ForeColor = System.Drawing.Color.Red
        Me.exportplus.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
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
        Me.printplus.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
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
        Me.favorites.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.favorites.Name = "favorites"
        Me.favorites.Size = New System.Drawing.Size(87, 22)
        Me.favorites.Tag = "favorites"
        Me.favorites.Text = "Scan Profiles"
        Me.favorites.ToolTipText = "Scan Profiles"
        Me.favorites.Visible = False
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
        'ToolStripSeparator1
        '
        Me.ScanSeparator.Name = "ToolStripSeparator1"
        Me.ScanSeparator.Size = New System.Drawing.Size(6, 25)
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
        Me.PannelRes.BackColor = System.Drawing.SystemColors.Control
        Me.PannelRes.Cursor = System.Windows.Forms.Cursors.SizeWE
        Me.PannelRes.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PannelRes.ForeColor = System.Drawing.SystemColors.ControlText
        Me.PannelRes.Location = New System.Drawing.Point(178, -2)
        Me.PannelRes.Name = "PannelRes"
        Me.PannelRes.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.PannelRes.Size = New System.Drawing.Size(1, 345)
        Me.PannelRes.TabIndex = 5
        Me.PannelRes.TabStop = False
        '
        'fraBanner
        '
        Me.fraBanner.BackColor = System.Drawing.SystemColors.Info
        Me.fraBanner.Controls.Add(Me.lblBanner)
        Me.fraBanner.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraBanner.Dock = System.Windows.Forms.DockStyle.Top
        Me.fraBanner.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraBanner.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraBanner.Location = New System.Drawing.Point(0, 25)
        Me.fraBanner.Name = "fraBanner"
        Me.fraBanner.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraBanner.Size = New System.Drawing.Size(1017, 26)
        Me.fraBanner.TabIndex = 13
        '
        'lblBanner
        '
        Me.lblBanner.BackColor = System.Drawing.Color.Transparent
        Me.lblBanner.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblBanner.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblBanner.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBanner.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblBanner.Location = New System.Drawing.Point(0, 0)
        Me.lblBanner.Name = "lblBanner"
        Me.lblBanner.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblBanner.Size = New System.Drawing.Size(1017, 26)
        Me.lblBanner.TabIndex = 5
        Me.lblBanner.Text = "Testing"
        Me.lblBanner.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'SplitContainer1
        '
        Me.SplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer.Location = New System.Drawing.Point(0, 51)
        Me.SplitContainer.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer.Panel1.Controls.Add(Me.TreePanel)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer.Panel2.Controls.Add(Me.FraBack)
        Me.SplitContainer.Size = New System.Drawing.Size(1017, 492)
        Me.SplitContainer.SplitterDistance = 192
        Me.SplitContainer.SplitterWidth = 2
        Me.SplitContainer.TabIndex = 14
        '
        'pnlTree
        '
        Me.TreePanel.Controls.Add(Me.tvwEnterprise)
        Me.TreePanel.Controls.Add(Me.StripPanel)
        Me.TreePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreePanel.Location = New System.Drawing.Point(0, 0)
        Me.TreePanel.Name = "pnlTree"
        Me.TreePanel.Size = New System.Drawing.Size(192, 492)
        Me.TreePanel.TabIndex = 1
        '
        'tvwEnterprise
        '
        Me.tvwEnterprise.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvwEnterprise.HideSelection = False
        Me.tvwEnterprise.Indent = 20
        Me.tvwEnterprise.ItemHeight = 20
        Me.tvwEnterprise.Location = New System.Drawing.Point(0, 0)
        Me.tvwEnterprise.Name = "tvwEnterprise"
        Me.tvwEnterprise.Size = New System.Drawing.Size(192, 465)
        Me.tvwEnterprise.TabIndex = 0
        '
        'pnlStrip
        '
        Me.StripPanel.Controls.Add(Me.AddDomainButton)
        Me.StripPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.StripPanel.Location = New System.Drawing.Point(0, 465)
        Me.StripPanel.Name = "pnlStrip"
        Me.StripPanel.Size = New System.Drawing.Size(192, 27)
        Me.StripPanel.TabIndex = 17
        '
        'cmdAddDomain
        '
        Me.AddDomainButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AddDomainButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.AddDomainButton.Image = CType(resources.GetObject("cmdAddDomain.Image"), System.Drawing.Image)
        Me.AddDomainButton.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.AddDomainButton.Location = New System.Drawing.Point(92, 3)
        Me.AddDomainButton.Name = "cmdAddDomain"
        Me.AddDomainButton.Size = New System.Drawing.Size(98, 23)
        Me.AddDomainButton.TabIndex = 0
        Me.AddDomainButton.Text = "Add Domains"
        Me.AddDomainButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.AddDomainButton.UseVisualStyleBackColor = True
        '
        'mnuContectMenu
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
        Me.MnuPopupRefreshDomain.Text = "Refresh Domains"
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
        'frmSystemInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1017, 543)
        Me.Controls.Add(Me.SplitContainer)
        Me.Controls.Add(Me.fraBanner)
        Me.Controls.Add(Me.tbrTools)
        Me.Controls.Add(Me.PannelRes)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(302, 105)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSystemInfo"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Tag = "Resource"
        Me.Text = "System Information"
        Me.FraBack.ResumeLayout(False)
        Me.FraDescription.ResumeLayout(False)
        CType(Me.Grd1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ReportStatusPanel.ResumeLayout(False)
        Me.StatusLayoutPanel.ResumeLayout(False)
        Me.StatusLayoutPanel.PerformLayout()
        Me.tabSub.ResumeLayout(False)
        Me.tabMode.ResumeLayout(False)
        Me.tbrTools.ResumeLayout(False)
        Me.tbrTools.PerformLayout()
        CType(Me.PannelRes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraBanner.ResumeLayout(False)
        Me.SplitContainer.Panel1.ResumeLayout(False)
        Me.SplitContainer.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer.ResumeLayout(False)
        Me.TreePanel.ResumeLayout(False)
        Me.StripPanel.ResumeLayout(False)
        Me.ContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents tabMode As System.Windows.Forms.TabControl
    Public WithEvents props As System.Windows.Forms.TabPage
    Public WithEvents appinstalled As System.Windows.Forms.TabPage
    Public WithEvents tabSub As System.Windows.Forms.TabControl
    Friend WithEvents SharesTab As System.Windows.Forms.TabPage
    Friend WithEvents DisksTab As System.Windows.Forms.TabPage
    Friend WithEvents PrintersTab As System.Windows.Forms.TabPage
    Friend WithEvents SessionsTab As System.Windows.Forms.TabPage
    Friend WithEvents ReplicationTab As System.Windows.Forms.TabPage
    Friend WithEvents OpenFilesTab As System.Windows.Forms.TabPage
    Friend WithEvents DataSourcesTab As System.Windows.Forms.TabPage
    Friend WithEvents ScheduleTab As System.Windows.Forms.TabPage
    Friend WithEvents OtherSharesTab As System.Windows.Forms.TabPage
    Friend WithEvents ScanSeparator As System.Windows.Forms.ToolStripSeparator
    Public WithEvents email As System.Windows.Forms.ToolStripButton
    Public WithEvents find As System.Windows.Forms.ToolStripButton
    Public WithEvents txtFind As System.Windows.Forms.ToolStripTextBox
    Public WithEvents lblFind As System.Windows.Forms.ToolStripLabel
    Public WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents fraBanner As System.Windows.Forms.Panel
    Public WithEvents lblBanner As System.Windows.Forms.Label
    Friend WithEvents StatusLayoutPanel As System.Windows.Forms.TableLayoutPanel
    Public WithEvents lblDcStatus As System.Windows.Forms.Label
    Public WithEvents lblFiltered As System.Windows.Forms.Label
    Public WithEvents lblGenerate As System.Windows.Forms.Label
    Friend WithEvents SplitContainer As System.Windows.Forms.SplitContainer
    Friend WithEvents TreePanel As System.Windows.Forms.Panel
    Friend WithEvents StripPanel As System.Windows.Forms.Panel
    Friend WithEvents AddDomainButton As System.Windows.Forms.Button
    Friend WithEvents ReportStatusPanel As System.Windows.Forms.Panel
    Public WithEvents Grd1 As System.Windows.Forms.DataGridView
    Public WithEvents tvwEnterprise As System.Windows.Forms.TreeView
    Public WithEvents FraDescription As System.Windows.Forms.Panel
    Public WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents ContextMenu As System.Windows.Forms.ContextMenuStrip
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
    Public WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents MnuPopupRefreshDomain As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents MnuPopupSep6 As System.Windows.Forms.ToolStripSeparator
End Class
End Namespace
