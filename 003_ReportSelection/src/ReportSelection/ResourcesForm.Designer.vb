Namespace ReportSelection
  <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
  Partial Class ResourcesForm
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
    Public WithEvents PannelRes As System.Windows.Forms.PictureBox
    Public WithEvents cboScanProfiles As System.Windows.Forms.ComboBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
    Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ResourcesForm))
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.PannelRes = New System.Windows.Forms.PictureBox
    Me.cboScanProfiles = New System.Windows.Forms.ComboBox
    Me.tbrTools = New System.Windows.Forms.ToolStrip
    Me.RefreshDropDown = New System.Windows.Forms.ToolStripDropDownButton
    Me.mnuRefreshDomain = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuRefreshData = New System.Windows.Forms.ToolStripMenuItem
    Me.RefreshSeparator = New System.Windows.Forms.ToolStripSeparator
    Me.refreshex = New System.Windows.Forms.ToolStripButton
    Me._tbrTools_Button2 = New System.Windows.Forms.ToolStripSeparator
    Me.preview = New System.Windows.Forms.ToolStripButton
    Me._tbrTools_Button4 = New System.Windows.Forms.ToolStripSeparator
    Me.print = New System.Windows.Forms.ToolStripButton
    Me._tbrTools_Button6 = New System.Windows.Forms.ToolStripSeparator
    Me.export = New System.Windows.Forms.ToolStripButton
    Me._tbrTools_Button8 = New System.Windows.Forms.ToolStripSeparator
    Me.filter = New System.Windows.Forms.ToolStripButton
    Me._tbrTools_Button10 = New System.Windows.Forms.ToolStripSeparator
    Me.customize = New System.Windows.Forms.ToolStripButton
    Me._tbrTools_Button12 = New System.Windows.Forms.ToolStripSeparator
    Me.favorites = New System.Windows.Forms.ToolStripDropDownButton
    Me.applyprofile = New System.Windows.Forms.ToolStripMenuItem
    Me.clearprofile = New System.Windows.Forms.ToolStripMenuItem
    Me.exportplus = New System.Windows.Forms.ToolStripButton
    Me._tbrTools_Button14 = New System.Windows.Forms.ToolStripSeparator
    Me.printplus = New System.Windows.Forms.ToolStripButton
    Me._tbrTools_Button16 = New System.Windows.Forms.ToolStripSeparator
    Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
    Me.email = New System.Windows.Forms.ToolStripButton
    Me.find = New System.Windows.Forms.ToolStripButton
    Me.txtFind = New System.Windows.Forms.ToolStripTextBox
    Me.lblFind = New System.Windows.Forms.ToolStripLabel
    Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
    Me.PopupMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.MnuPopupRefresh = New System.Windows.Forms.ToolStripMenuItem
    Me.MnuPopupSep1 = New System.Windows.Forms.ToolStripSeparator
    Me.MnuPopupRefreshDomain = New System.Windows.Forms.ToolStripMenuItem
    Me.MnuPopupSep6 = New System.Windows.Forms.ToolStripSeparator
    Me.MnuPopupCustomize = New System.Windows.Forms.ToolStripMenuItem
    Me.MnuPopupFilter = New System.Windows.Forms.ToolStripMenuItem
    Me.MnuPopupSep3 = New System.Windows.Forms.ToolStripSeparator
    Me.MnuPopupExport = New System.Windows.Forms.ToolStripMenuItem
    Me.MnuPopupSep4 = New System.Windows.Forms.ToolStripSeparator
    Me.MnuPopupPowerExport = New System.Windows.Forms.ToolStripMenuItem
    Me.MnuPopupSep5 = New System.Windows.Forms.ToolStripSeparator
    Me.ExtraPanel = New System.Windows.Forms.Panel
    Me.TopStripPanel = New System.Windows.Forms.Panel
    Me.MainSplit = New System.Windows.Forms.SplitContainer
    Me.TreePanel = New System.Windows.Forms.Panel
    Me.tvwEnterprise = New System.Windows.Forms.TreeView
    Me.TreeFooterPanel = New System.Windows.Forms.Panel
    Me.AddDomainButton = New System.Windows.Forms.Button
    Me.FraBack = New System.Windows.Forms.Panel
    Me.FraDescription = New System.Windows.Forms.Panel
    Me.lblDescription = New System.Windows.Forms.Label
    Me.Grd1 = New System.Windows.Forms.DataGridView
    Me.DomainNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
    Me.DetailColumn = New System.Windows.Forms.DataGridViewTextBoxColumn
    Me.fraBanner = New System.Windows.Forms.Panel
    Me.StatusLayout = New System.Windows.Forms.TableLayoutPanel
    Me.lblGenerate = New System.Windows.Forms.Label
    Me.lblFiltered = New System.Windows.Forms.Label
    Me.lblDcStatus = New System.Windows.Forms.Label
    Me.tabMode = New System.Windows.Forms.TabControl
    Me.diskshare = New System.Windows.Forms.TabPage
    Me.folders = New System.Windows.Forms.TabPage
    Me.files = New System.Windows.Forms.TabPage
    CType(Me.PannelRes, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.tbrTools.SuspendLayout()
    Me.PopupMenu.SuspendLayout()
    CType(Me.MainSplit, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.MainSplit.Panel1.SuspendLayout()
    Me.MainSplit.Panel2.SuspendLayout()
    Me.MainSplit.SuspendLayout()
    Me.TreePanel.SuspendLayout()
    Me.TreeFooterPanel.SuspendLayout()
    Me.FraBack.SuspendLayout()
    Me.FraDescription.SuspendLayout()
    CType(Me.Grd1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.fraBanner.SuspendLayout()
    Me.StatusLayout.SuspendLayout()
    Me.tabMode.SuspendLayout()
    Me.SuspendLayout()
    '
    'PannelRes
    '
    Me.PannelRes.BackColor = System.Drawing.SystemColors.Control
    Me.PannelRes.Cursor = System.Windows.Forms.Cursors.SizeWE
    Me.PannelRes.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.PannelRes.ForeColor = System.Drawing.SystemColors.ControlText
    Me.PannelRes.Location = New System.Drawing.Point(178, 0)
    Me.PannelRes.Name = "PannelRes"
    Me.PannelRes.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.PannelRes.Size = New System.Drawing.Size(1, 345)
    Me.PannelRes.TabIndex = 1
    Me.PannelRes.TabStop = False
    '
    'cboScanProfiles
    '
    Me.cboScanProfiles.BackColor = System.Drawing.SystemColors.Window
    Me.cboScanProfiles.Cursor = System.Windows.Forms.Cursors.Default
    Me.cboScanProfiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cboScanProfiles.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.cboScanProfiles.ForeColor = System.Drawing.SystemColors.WindowText
    Me.cboScanProfiles.Location = New System.Drawing.Point(274, 2)
    Me.cboScanProfiles.Name = "cboScanProfiles"
    Me.cboScanProfiles.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.cboScanProfiles.Size = New System.Drawing.Size(199, 22)
    Me.cboScanProfiles.TabIndex = 0
    Me.cboScanProfiles.Visible = False
    '
    'tbrTools
    '
    Me.tbrTools.BackColor = System.Drawing.SystemColors.Control
    Me.tbrTools.CanOverflow = False
    Me.tbrTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
    Me.tbrTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RefreshDropDown, Me.RefreshSeparator, Me.refreshex, Me._tbrTools_Button2, Me.preview, Me._tbrTools_Button4, Me.print, Me._tbrTools_Button6, Me.export, Me._tbrTools_Button8, Me.filter, Me._tbrTools_Button10, Me.customize, Me._tbrTools_Button12, Me.favorites, Me.exportplus, Me._tbrTools_Button14, Me.printplus, Me._tbrTools_Button16, Me.ToolStripSeparator1, Me.email, Me.find, Me.txtFind, Me.lblFind, Me.ToolStripSeparator2})
    Me.tbrTools.Location = New System.Drawing.Point(0, 0)
    Me.tbrTools.Name = "tbrTools"
    Me.tbrTools.Size = New System.Drawing.Size(1017, 25)
    Me.tbrTools.TabIndex = 10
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
    'RefreshSeparator
    '
    Me.RefreshSeparator.Name = "ToolStripSeparator3"
    Me.RefreshSeparator.Size = New System.Drawing.Size(6, 25)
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
    'ToolStripSeparator1
    '
    Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
    Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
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
    Me.email.ToolTipText = "E-mail"
    '
    'find
    '
    Me.find.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
    Me.find.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
    Me.find.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.find.Name = "find"
    Me.find.Size = New System.Drawing.Size(23, 22)
    Me.find.Tag = "find"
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
    'PopupMenu
    '
    Me.PopupMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuPopupRefresh, Me.MnuPopupSep1, Me.MnuPopupRefreshDomain, Me.MnuPopupSep6, Me.MnuPopupCustomize, Me.MnuPopupFilter, Me.MnuPopupSep3, Me.MnuPopupExport, Me.MnuPopupSep4, Me.MnuPopupPowerExport, Me.MnuPopupSep5})
    Me.PopupMenu.Name = "mnuContectMenu"
    Me.PopupMenu.Size = New System.Drawing.Size(164, 166)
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
    'ExtraPanel
    '
    Me.ExtraPanel.Location = New System.Drawing.Point(544, 342)
    Me.ExtraPanel.Name = "Panel3"
    Me.ExtraPanel.Size = New System.Drawing.Size(129, 28)
    Me.ExtraPanel.TabIndex = 4
    '
    'TopStripPanel
    '
    Me.TopStripPanel.Dock = System.Windows.Forms.DockStyle.Top
    Me.TopStripPanel.Location = New System.Drawing.Point(0, 25)
    Me.TopStripPanel.Name = "Panel1"
    Me.TopStripPanel.Size = New System.Drawing.Size(1017, 3)
    Me.TopStripPanel.TabIndex = 13
    '
    'MainSplit
    '
    Me.MainSplit.Dock = System.Windows.Forms.DockStyle.Fill
    Me.MainSplit.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
    Me.MainSplit.Location = New System.Drawing.Point(0, 28)
    Me.MainSplit.Name = "SplitContainer1"
    '
    'MainSplit.Panel1
    '
    Me.MainSplit.Panel1.Controls.Add(Me.TreePanel)
    '
    'MainSplit.Panel2
    '
    Me.MainSplit.Panel2.Controls.Add(Me.FraBack)
    Me.MainSplit.Size = New System.Drawing.Size(1017, 515)
    Me.MainSplit.SplitterDistance = 190
    Me.MainSplit.TabIndex = 14
    '
    'TreePanel
    '
    Me.TreePanel.Controls.Add(Me.tvwEnterprise)
    Me.TreePanel.Controls.Add(Me.TreeFooterPanel)
    Me.TreePanel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TreePanel.Location = New System.Drawing.Point(0, 0)
    Me.TreePanel.Name = "Panel2"
    Me.TreePanel.Size = New System.Drawing.Size(190, 515)
    Me.TreePanel.TabIndex = 12
    '
    'tvwEnterprise
    '
    Me.tvwEnterprise.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tvwEnterprise.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.tvwEnterprise.HideSelection = False
    Me.tvwEnterprise.Indent = 24
    Me.tvwEnterprise.ItemHeight = 20
    Me.tvwEnterprise.Location = New System.Drawing.Point(0, 0)
    Me.tvwEnterprise.Name = "tvwEnterprise"
    Me.tvwEnterprise.Size = New System.Drawing.Size(190, 488)
    Me.tvwEnterprise.TabIndex = 17
    '
    'TreeFooterPanel
    '
    Me.TreeFooterPanel.Controls.Add(Me.AddDomainButton)
    Me.TreeFooterPanel.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.TreeFooterPanel.Location = New System.Drawing.Point(0, 488)
    Me.TreeFooterPanel.Name = "pnlStrip"
    Me.TreeFooterPanel.Size = New System.Drawing.Size(190, 27)
    Me.TreeFooterPanel.TabIndex = 16
    '
    'AddDomainButton
    '
    Me.AddDomainButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.AddDomainButton.Image = CType(resources.GetObject("cmdAddDomain.Image"), System.Drawing.Image)
    Me.AddDomainButton.ImageAlign = System.Drawing.ContentAlignment.TopLeft
    Me.AddDomainButton.Location = New System.Drawing.Point(92, 3)
    Me.AddDomainButton.Name = "cmdAddDomain"
    Me.AddDomainButton.Size = New System.Drawing.Size(98, 22)
    Me.AddDomainButton.TabIndex = 0
    Me.AddDomainButton.Text = "Add Domains"
    Me.AddDomainButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
    Me.AddDomainButton.UseVisualStyleBackColor = True
    '
    'FraBack
    '
    Me.FraBack.BackColor = System.Drawing.SystemColors.Control
    Me.FraBack.Controls.Add(Me.FraDescription)
    Me.FraBack.Controls.Add(Me.Grd1)
    Me.FraBack.Controls.Add(Me.fraBanner)
    Me.FraBack.Controls.Add(Me.tabMode)
    Me.FraBack.Cursor = System.Windows.Forms.Cursors.Default
    Me.FraBack.Dock = System.Windows.Forms.DockStyle.Fill
    Me.FraBack.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FraBack.ForeColor = System.Drawing.SystemColors.ControlText
    Me.FraBack.Location = New System.Drawing.Point(0, 0)
    Me.FraBack.Name = "FraBack"
    Me.FraBack.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.FraBack.Size = New System.Drawing.Size(823, 515)
    Me.FraBack.TabIndex = 2
    '
    'FraDescription
    '
    Me.FraDescription.BackColor = System.Drawing.SystemColors.Control
    Me.FraDescription.Controls.Add(Me.lblDescription)
    Me.FraDescription.Cursor = System.Windows.Forms.Cursors.Default
    Me.FraDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FraDescription.ForeColor = System.Drawing.SystemColors.ControlText
    Me.FraDescription.Location = New System.Drawing.Point(124, 152)
    Me.FraDescription.Name = "FraDescription"
    Me.FraDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.FraDescription.Size = New System.Drawing.Size(305, 41)
    Me.FraDescription.TabIndex = 3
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
    Me.lblDescription.TabIndex = 4
    Me.lblDescription.Text = "[No data found]"
    Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.TopCenter
    '
    'Grd1
    '
    DataGridViewCellStyle1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Grd1.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
    Me.Grd1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
    Me.Grd1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DomainNameColumn, Me.DetailColumn})
    Me.Grd1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Grd1.Location = New System.Drawing.Point(0, 46)
    Me.Grd1.Name = "Grd1"
    Me.Grd1.ReadOnly = True
    Me.Grd1.RowHeadersVisible = False
    DataGridViewCellStyle2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Grd1.RowsDefaultCellStyle = DataGridViewCellStyle2
    Me.Grd1.Size = New System.Drawing.Size(823, 469)
    Me.Grd1.TabIndex = 15
    '
    'DomainNameColumn
    '
    Me.DomainNameColumn.HeaderText = "Column1"
    Me.DomainNameColumn.Name = "Column1"
    Me.DomainNameColumn.ReadOnly = True
    '
    'DetailColumn
    '
    Me.DetailColumn.HeaderText = "Column2"
    Me.DetailColumn.Name = "Column2"
    Me.DetailColumn.ReadOnly = True
    '
    'fraBanner
    '
    Me.fraBanner.BackColor = System.Drawing.SystemColors.Info
    Me.fraBanner.Controls.Add(Me.StatusLayout)
    Me.fraBanner.Cursor = System.Windows.Forms.Cursors.Default
    Me.fraBanner.Dock = System.Windows.Forms.DockStyle.Top
    Me.fraBanner.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.fraBanner.ForeColor = System.Drawing.SystemColors.ControlText
    Me.fraBanner.Location = New System.Drawing.Point(0, 26)
    Me.fraBanner.Name = "fraBanner"
    Me.fraBanner.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.fraBanner.Size = New System.Drawing.Size(823, 20)
    Me.fraBanner.TabIndex = 14
    '
    'StatusLayout
    '
    Me.StatusLayout.ColumnCount = 3
    Me.StatusLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 260.0!))
    Me.StatusLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140.0!))
    Me.StatusLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
    Me.StatusLayout.Controls.Add(Me.lblGenerate, 0, 0)
    Me.StatusLayout.Controls.Add(Me.lblFiltered, 2, 0)
    Me.StatusLayout.Controls.Add(Me.lblDcStatus, 1, 0)
    Me.StatusLayout.Dock = System.Windows.Forms.DockStyle.Fill
    Me.StatusLayout.Location = New System.Drawing.Point(0, 0)
    Me.StatusLayout.Name = "pnlStatus"
    Me.StatusLayout.RowCount = 1
    Me.StatusLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.StatusLayout.Size = New System.Drawing.Size(823, 20)
    Me.StatusLayout.TabIndex = 7
    '
    'lblGenerate
    '
    Me.lblGenerate.AutoSize = True
    Me.lblGenerate.BackColor = System.Drawing.Color.Transparent
    Me.lblGenerate.Cursor = System.Windows.Forms.Cursors.Hand
    Me.lblGenerate.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblGenerate.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.lblGenerate.ForeColor = System.Drawing.SystemColors.ControlText
    Me.lblGenerate.Location = New System.Drawing.Point(3, 0)
    Me.lblGenerate.Name = "lblGenerate"
    Me.lblGenerate.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.lblGenerate.Size = New System.Drawing.Size(254, 20)
    Me.lblGenerate.TabIndex = 4
    Me.lblGenerate.Text = "Generated on:"
    Me.lblGenerate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'lblFiltered
    '
    Me.lblFiltered.AutoSize = True
    Me.lblFiltered.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblFiltered.Location = New System.Drawing.Point(403, 0)
    Me.lblFiltered.Name = "lblFiltered"
    Me.lblFiltered.Size = New System.Drawing.Size(417, 20)
    Me.lblFiltered.TabIndex = 6
    Me.lblFiltered.Text = "Filtered :"
    Me.lblFiltered.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'lblDcStatus
    '
    Me.lblDcStatus.AutoSize = True
    Me.lblDcStatus.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblDcStatus.Location = New System.Drawing.Point(263, 0)
    Me.lblDcStatus.Name = "lblDcStatus"
    Me.lblDcStatus.Size = New System.Drawing.Size(134, 20)
    Me.lblDcStatus.TabIndex = 5
    Me.lblDcStatus.Text = "Status:"
    Me.lblDcStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'tabMode
    '
    Me.tabMode.Controls.Add(Me.diskshare)
    Me.tabMode.Controls.Add(Me.folders)
    Me.tabMode.Controls.Add(Me.files)
    Me.tabMode.Dock = System.Windows.Forms.DockStyle.Top
    Me.tabMode.Location = New System.Drawing.Point(0, 0)
    Me.tabMode.Name = "tabMode"
    Me.tabMode.SelectedIndex = 0
    Me.tabMode.Size = New System.Drawing.Size(823, 26)
    Me.tabMode.TabIndex = 9
    '
    'diskshare
    '
    Me.diskshare.Location = New System.Drawing.Point(4, 23)
    Me.diskshare.Name = "diskshare"
    Me.diskshare.Padding = New System.Windows.Forms.Padding(3)
    Me.diskshare.Size = New System.Drawing.Size(815, 0)
    Me.diskshare.TabIndex = 0
    Me.diskshare.Tag = "diskshare"
    Me.diskshare.Text = "  Shares  "
    Me.diskshare.UseVisualStyleBackColor = True
    '
    'folders
    '
    Me.folders.Location = New System.Drawing.Point(4, 23)
    Me.folders.Name = "folders"
    Me.folders.Padding = New System.Windows.Forms.Padding(3)
    Me.folders.Size = New System.Drawing.Size(471, 0)
    Me.folders.TabIndex = 1
    Me.folders.Tag = "folders"
    Me.folders.Text = " Folders"
    Me.folders.UseVisualStyleBackColor = True
    '
    'files
    '
    Me.files.Location = New System.Drawing.Point(4, 23)
    Me.files.Name = "files"
    Me.files.Size = New System.Drawing.Size(471, 0)
    Me.files.TabIndex = 2
    Me.files.Tag = "files"
    Me.files.Text = "Files"
    Me.files.UseVisualStyleBackColor = True
    '
    'ResourcesForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.SystemColors.Control
    Me.ClientSize = New System.Drawing.Size(1017, 543)
    Me.Controls.Add(Me.MainSplit)
    Me.Controls.Add(Me.TopStripPanel)
    Me.Controls.Add(Me.tbrTools)
    Me.Controls.Add(Me.ExtraPanel)
    Me.Controls.Add(Me.PannelRes)
    Me.Controls.Add(Me.cboScanProfiles)
    Me.Cursor = System.Windows.Forms.Cursors.Default
    Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.KeyPreview = True
    Me.Location = New System.Drawing.Point(302, 105)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmResources"
    Me.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Tag = "Resource"
    Me.Text = "Resources"
    CType(Me.PannelRes, System.ComponentModel.ISupportInitialize).EndInit()
    Me.tbrTools.ResumeLayout(False)
    Me.tbrTools.PerformLayout()
    Me.PopupMenu.ResumeLayout(False)
    Me.MainSplit.Panel1.ResumeLayout(False)
    Me.MainSplit.Panel2.ResumeLayout(False)
    CType(Me.MainSplit, System.ComponentModel.ISupportInitialize).EndInit()
    Me.MainSplit.ResumeLayout(False)
    Me.TreePanel.ResumeLayout(False)
    Me.TreeFooterPanel.ResumeLayout(False)
    Me.FraBack.ResumeLayout(False)
    Me.FraDescription.ResumeLayout(False)
    CType(Me.Grd1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.fraBanner.ResumeLayout(False)
    Me.StatusLayout.ResumeLayout(False)
    Me.StatusLayout.PerformLayout()
    Me.tabMode.ResumeLayout(False)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Public WithEvents tbrTools As System.Windows.Forms.ToolStrip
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
  Public WithEvents favorites As System.Windows.Forms.ToolStripDropDownButton
  Public WithEvents applyprofile As System.Windows.Forms.ToolStripMenuItem
  Public WithEvents clearprofile As System.Windows.Forms.ToolStripMenuItem
  Public WithEvents email As System.Windows.Forms.ToolStripButton
  Public WithEvents find As System.Windows.Forms.ToolStripButton
  Public WithEvents txtFind As System.Windows.Forms.ToolStripTextBox
  Public WithEvents lblFind As System.Windows.Forms.ToolStripLabel
  Public WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
  Public WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents PopupMenu As System.Windows.Forms.ContextMenuStrip
  Public WithEvents MnuPopupRefresh As System.Windows.Forms.ToolStripMenuItem
  Public WithEvents MnuPopupSep1 As System.Windows.Forms.ToolStripSeparator
  Public WithEvents MnuPopupCustomize As System.Windows.Forms.ToolStripMenuItem
  Public WithEvents MnuPopupFilter As System.Windows.Forms.ToolStripMenuItem
  Public WithEvents MnuPopupSep3 As System.Windows.Forms.ToolStripSeparator
  Public WithEvents MnuPopupExport As System.Windows.Forms.ToolStripMenuItem
  Public WithEvents MnuPopupSep4 As System.Windows.Forms.ToolStripSeparator
  Public WithEvents MnuPopupPowerExport As System.Windows.Forms.ToolStripMenuItem
  Public WithEvents MnuPopupSep5 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents ExtraPanel As System.Windows.Forms.Panel
  Friend WithEvents TopStripPanel As System.Windows.Forms.Panel
  Friend WithEvents MainSplit As System.Windows.Forms.SplitContainer
  Friend WithEvents TreePanel As System.Windows.Forms.Panel
  Public WithEvents tvwEnterprise As System.Windows.Forms.TreeView
  Friend WithEvents TreeFooterPanel As System.Windows.Forms.Panel
  Friend WithEvents AddDomainButton As System.Windows.Forms.Button
  Public WithEvents FraBack As System.Windows.Forms.Panel
  Public WithEvents FraDescription As System.Windows.Forms.Panel
  Public WithEvents lblDescription As System.Windows.Forms.Label
  Public WithEvents Grd1 As System.Windows.Forms.DataGridView
  Friend WithEvents DomainNameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
  Friend WithEvents DetailColumn As System.Windows.Forms.DataGridViewTextBoxColumn
  Public WithEvents fraBanner As System.Windows.Forms.Panel
  Friend WithEvents StatusLayout As System.Windows.Forms.TableLayoutPanel
  Public WithEvents lblGenerate As System.Windows.Forms.Label
  Public WithEvents lblFiltered As System.Windows.Forms.Label
  Public WithEvents lblDcStatus As System.Windows.Forms.Label
  Public WithEvents tabMode As System.Windows.Forms.TabControl
  Public WithEvents diskshare As System.Windows.Forms.TabPage
  Public WithEvents folders As System.Windows.Forms.TabPage
  Public WithEvents files As System.Windows.Forms.TabPage
  Friend WithEvents RefreshDropDown As System.Windows.Forms.ToolStripDropDownButton
  Public WithEvents mnuRefreshDomain As System.Windows.Forms.ToolStripMenuItem
  Public WithEvents mnuRefreshData As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents RefreshSeparator As System.Windows.Forms.ToolStripSeparator
  Public WithEvents MnuPopupRefreshDomain As System.Windows.Forms.ToolStripMenuItem
  Public WithEvents MnuPopupSep6 As System.Windows.Forms.ToolStripSeparator
End Class
End Namespace
