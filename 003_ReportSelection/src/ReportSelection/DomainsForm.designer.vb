Namespace ReportSelection
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DomainsForm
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
    Public WithEvents tbrTools As System.Windows.Forms.ToolStrip
    Public WithEvents PannelRes As System.Windows.Forms.PictureBox
    Friend WithEvents EmailSeparator As System.Windows.Forms.ToolStripSeparator
    Public WithEvents email As System.Windows.Forms.ToolStripButton
    Friend WithEvents FindSeparator As System.Windows.Forms.ToolStripSeparator
    Public WithEvents txtFind As System.Windows.Forms.ToolStripTextBox
    Public WithEvents FindButton As System.Windows.Forms.ToolStripButton
    Public WithEvents lblfind As System.Windows.Forms.ToolStripLabel
    Public WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents ToolStripButton2 As System.Windows.Forms.ToolStripButton
    Public WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents FilterLabel As System.Windows.Forms.Label
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Public WithEvents lblBanner As System.Windows.Forms.Label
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
    Friend WithEvents TopPanel As System.Windows.Forms.Panel
    Friend WithEvents SplitContainer As System.Windows.Forms.SplitContainer
    Friend WithEvents TreePanel As System.Windows.Forms.Panel
    Public WithEvents tvwEnterprise As System.Windows.Forms.TreeView
    Friend WithEvents StripPanel As System.Windows.Forms.Panel
    Friend WithEvents AddDomainButton As System.Windows.Forms.Button
    Friend WithEvents ContentPanel As System.Windows.Forms.Panel
    Public WithEvents FraBack As System.Windows.Forms.Panel
    Public WithEvents FraDescription As System.Windows.Forms.Panel
    Public WithEvents lblDescription As System.Windows.Forms.Label
    Public WithEvents ResultGrid As System.Windows.Forms.DataGridView
    Friend WithEvents FirstColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SecondColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Public WithEvents fraBanner As System.Windows.Forms.Panel
    Friend WithEvents StatusLayout As System.Windows.Forms.TableLayoutPanel
    Public WithEvents lblGenerate As System.Windows.Forms.Label
    Public WithEvents lblDcStatus As System.Windows.Forms.Label
    Public WithEvents lblFiltered As System.Windows.Forms.Label
    Public WithEvents tabMode As System.Windows.Forms.TabControl
    Public WithEvents diskshare As System.Windows.Forms.TabPage
    Friend WithEvents SummaryTab As System.Windows.Forms.TabPage
    Friend WithEvents TrustTab As System.Windows.Forms.TabPage
    Friend WithEvents ApplicationsTab As System.Windows.Forms.TabPage
    Friend WithEvents RefreshDropDown As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents RefreshDropSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ContextRefreshDomainItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContextSeparator6 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents mnuRefreshDomain As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuRefreshData As System.Windows.Forms.ToolStripMenuItem

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DomainsForm))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tbrTools = New System.Windows.Forms.ToolStrip()
        Me.RefreshDropDown = New System.Windows.Forms.ToolStripDropDownButton()
        Me.mnuRefreshDomain = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRefreshData = New System.Windows.Forms.ToolStripMenuItem()
        Me.RefreshDropSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.refreshex = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button2 = New System.Windows.Forms.ToolStripSeparator()
        Me.preview = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button4 = New System.Windows.Forms.ToolStripSeparator()
        Me.print = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButton2 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button6 = New System.Windows.Forms.ToolStripSeparator()
        Me.export = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button8 = New System.Windows.Forms.ToolStripSeparator()
        Me.filter = New System.Windows.Forms.ToolStripButton()
        Me._tbrTools_Button10 = New System.Windows.Forms.ToolStripSeparator()
        Me.customize = New System.Windows.Forms.ToolStripButton()
        Me.EmailSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.email = New System.Windows.Forms.ToolStripButton()
        Me.FindButton = New System.Windows.Forms.ToolStripButton()
        Me.txtFind = New System.Windows.Forms.ToolStripTextBox()
        Me.lblfind = New System.Windows.Forms.ToolStripLabel()
        Me.FindSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.FilterLabel = New System.Windows.Forms.Label()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.lblBanner = New System.Windows.Forms.Label()
        Me.ContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MnuPopupRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuPopupSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ContextRefreshDomainItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnuPopupCustomize = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuPopupFilter = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuPopupSep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnuPopupExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuPopupSep4 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnuPopupPowerExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuPopupSep5 = New System.Windows.Forms.ToolStripSeparator()
        Me.PannelRes = New System.Windows.Forms.PictureBox()
        Me.TopPanel = New System.Windows.Forms.Panel()
        Me.SplitContainer = New System.Windows.Forms.SplitContainer()
        Me.TreePanel = New System.Windows.Forms.Panel()
        Me.tvwEnterprise = New System.Windows.Forms.TreeView()
        Me.StripPanel = New System.Windows.Forms.Panel()
        Me.AddDomainButton = New System.Windows.Forms.Button()
        Me.ContentPanel = New System.Windows.Forms.Panel()
        Me.FraBack = New System.Windows.Forms.Panel()
        Me.FraDescription = New System.Windows.Forms.Panel()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.ResultGrid = New System.Windows.Forms.DataGridView()
        Me.FirstColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SecondColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.fraBanner = New System.Windows.Forms.Panel()
        Me.StatusLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.lblGenerate = New System.Windows.Forms.Label()
        Me.lblDcStatus = New System.Windows.Forms.Label()
        Me.lblFiltered = New System.Windows.Forms.Label()
        Me.tabMode = New System.Windows.Forms.TabControl()
        Me.SummaryTab = New System.Windows.Forms.TabPage()
        Me.TrustTab = New System.Windows.Forms.TabPage()
        Me.diskshare = New System.Windows.Forms.TabPage()
        Me.ApplicationsTab = New System.Windows.Forms.TabPage()
        Me.tbrTools.SuspendLayout()
        Me.ContextMenu.SuspendLayout()
        CType(Me.PannelRes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer.Panel1.SuspendLayout()
        Me.SplitContainer.Panel2.SuspendLayout()
        Me.SplitContainer.SuspendLayout()
        Me.TreePanel.SuspendLayout()
        Me.StripPanel.SuspendLayout()
        Me.ContentPanel.SuspendLayout()
        Me.FraBack.SuspendLayout()
        Me.FraDescription.SuspendLayout()
        CType(Me.ResultGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraBanner.SuspendLayout()
        Me.StatusLayout.SuspendLayout()
        Me.tabMode.SuspendLayout()
        Me.SuspendLayout()
        '
        'tbrTools
        '
        Me.tbrTools.BackColor = System.Drawing.SystemColors.Control
        Me.tbrTools.CanOverflow = False
        Me.tbrTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tbrTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RefreshDropDown, Me.RefreshDropSeparator, Me.refreshex, Me._tbrTools_Button2, Me.preview, Me._tbrTools_Button4, Me.print, Me.ToolStripSeparator4, Me.ToolStripSeparator3, Me.ToolStripButton2, Me.ToolStripSeparator2, Me.ToolStripButton1, Me._tbrTools_Button6, Me.export, Me._tbrTools_Button8, Me.filter, Me._tbrTools_Button10, Me.customize, Me.EmailSeparator, Me.email, Me.FindButton, Me.txtFind, Me.lblfind, Me.FindSeparator})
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
        'RefreshDropSeparator
        '
        Me.RefreshDropSeparator.Name = "ToolStripSeparator5"
        Me.RefreshDropSeparator.Size = New System.Drawing.Size(6, 25)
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
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 25)
        Me.ToolStripSeparator4.Visible = False
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        Me.ToolStripSeparator3.Visible = False
        '
        'ToolStripButton2
        '
        Me.ToolStripButton2.ForeColor = System.Drawing.Color.Red
        Me.ToolStripButton2.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButton2.Name = "ToolStripButton2"
        Me.ToolStripButton2.Size = New System.Drawing.Size(82, 22)
        Me.ToolStripButton2.Tag = "preview"
        Me.ToolStripButton2.Text = "Print/Preview"
        Me.ToolStripButton2.ToolTipText = "Preview"
        Me.ToolStripButton2.Visible = False
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        Me.ToolStripSeparator2.Visible = False
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.ForeColor = System.Drawing.Color.Red
        Me.ToolStripButton1.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(50, 22)
        Me.ToolStripButton1.Tag = "refresh"
        Me.ToolStripButton1.Text = "Refresh"
        Me.ToolStripButton1.ToolTipText = "Refresh"
        Me.ToolStripButton1.Visible = False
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
        'EmailSeparator
        '
        Me.EmailSeparator.Name = "_tbrTools_Button11"
        Me.EmailSeparator.Size = New System.Drawing.Size(6, 25)
        '
        'email
        '
        Me.email.ForeColor = System.Drawing.Color.Red
        Me.email.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.email.Name = "email"
        Me.email.Size = New System.Drawing.Size(45, 22)
        Me.email.Tag = "email"
        Me.email.Text = "E-mail"
        Me.email.ToolTipText = "E-Mail"
        '
        'FindButton
        '
        Me.FindButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.FindButton.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.FindButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.FindButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FindButton.Name = "find"
        Me.FindButton.Size = New System.Drawing.Size(23, 22)
        Me.FindButton.Tag = "find"
        '
        'txtFind
        '
        Me.txtFind.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.txtFind.Name = "txtFind"
        Me.txtFind.Size = New System.Drawing.Size(100, 25)
        '
        'lblfind
        '
        Me.lblfind.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.lblfind.Name = "lblfind"
        Me.lblfind.Size = New System.Drawing.Size(30, 22)
        Me.lblfind.Text = "Find"
        '
        'FindSeparator
        '
        Me.FindSeparator.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.FindSeparator.Name = "ToolStripSeparator1"
        Me.FindSeparator.Size = New System.Drawing.Size(6, 25)
        '
        'FilterLabel
        '
        Me.FilterLabel.AutoSize = True
        Me.FilterLabel.Location = New System.Drawing.Point(497, 3)
        Me.FilterLabel.Name = "lblFilter"
        Me.FilterLabel.Size = New System.Drawing.Size(48, 14)
        Me.FilterLabel.TabIndex = 6
        Me.FilterLabel.Text = "Filtered :"
        '
        'StatusLabel
        '
        Me.StatusLabel.AutoSize = True
        Me.StatusLabel.Location = New System.Drawing.Point(230, 3)
        Me.StatusLabel.Name = "lblStatus"
        Me.StatusLabel.Size = New System.Drawing.Size(41, 14)
        Me.StatusLabel.TabIndex = 5
        Me.StatusLabel.Text = "Status:"
        '
        'lblBanner
        '
        Me.lblBanner.AutoSize = True
        Me.lblBanner.BackColor = System.Drawing.Color.Transparent
        Me.lblBanner.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblBanner.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBanner.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblBanner.Location = New System.Drawing.Point(4, 2)
        Me.lblBanner.Name = "lblBanner"
        Me.lblBanner.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblBanner.Size = New System.Drawing.Size(42, 14)
        Me.lblBanner.TabIndex = 4
        Me.lblBanner.Text = "Testing"
        '
        'ContextMenu
        '
        Me.ContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuPopupRefresh, Me.MnuPopupSep1, Me.ContextRefreshDomainItem, Me.ContextSeparator6, Me.MnuPopupCustomize, Me.MnuPopupFilter, Me.MnuPopupSep3, Me.MnuPopupExport, Me.MnuPopupSep4, Me.MnuPopupPowerExport, Me.MnuPopupSep5})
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
        'ContextRefreshDomainItem
        '
        Me.ContextRefreshDomainItem.Image = CType(resources.GetObject("MnuPopupRefreshDomain.Image"), System.Drawing.Image)
        Me.ContextRefreshDomainItem.Name = "MnuPopupRefreshDomain"
        Me.ContextRefreshDomainItem.Size = New System.Drawing.Size(163, 22)
        Me.ContextRefreshDomainItem.Text = "Refresh Domains"
        '
        'ContextSeparator6
        '
        Me.ContextSeparator6.Name = "MnuPopupSep6"
        Me.ContextSeparator6.Size = New System.Drawing.Size(160, 6)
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
        Me.PannelRes.TabIndex = 4
        Me.PannelRes.TabStop = False
        '
        'TopPanel
        '
        Me.TopPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.TopPanel.Location = New System.Drawing.Point(0, 25)
        Me.TopPanel.Name = "Panel1"
        Me.TopPanel.Size = New System.Drawing.Size(1017, 3)
        Me.TopPanel.TabIndex = 17
        '
        'SplitContainer
        '
        Me.SplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer.Location = New System.Drawing.Point(0, 28)
        Me.SplitContainer.Name = "SplitContainer1"
        '
        'SplitContainer.Panel1
        '
        Me.SplitContainer.Panel1.Controls.Add(Me.TreePanel)
        '
        'SplitContainer.Panel2
        '
        Me.SplitContainer.Panel2.Controls.Add(Me.ContentPanel)
        Me.SplitContainer.Size = New System.Drawing.Size(1017, 515)
        Me.SplitContainer.SplitterDistance = 158
        Me.SplitContainer.TabIndex = 18
        '
        'TreePanel
        '
        Me.TreePanel.Controls.Add(Me.tvwEnterprise)
        Me.TreePanel.Controls.Add(Me.StripPanel)
        Me.TreePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreePanel.Location = New System.Drawing.Point(0, 0)
        Me.TreePanel.Name = "Panel4"
        Me.TreePanel.Size = New System.Drawing.Size(158, 515)
        Me.TreePanel.TabIndex = 9
        '
        'tvwEnterprise
        '
        Me.tvwEnterprise.CausesValidation = False
        Me.tvwEnterprise.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvwEnterprise.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwEnterprise.HideSelection = False
        Me.tvwEnterprise.Indent = 20
        Me.tvwEnterprise.ItemHeight = 20
        Me.tvwEnterprise.Location = New System.Drawing.Point(0, 0)
        Me.tvwEnterprise.Name = "tvwEnterprise"
        Me.tvwEnterprise.Size = New System.Drawing.Size(158, 488)
        Me.tvwEnterprise.TabIndex = 18
        '
        'StripPanel
        '
        Me.StripPanel.Controls.Add(Me.AddDomainButton)
        Me.StripPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.StripPanel.Location = New System.Drawing.Point(0, 488)
        Me.StripPanel.Name = "pnlStrip"
        Me.StripPanel.Size = New System.Drawing.Size(158, 27)
        Me.StripPanel.TabIndex = 15
        '
        'AddDomainButton
        '
        Me.AddDomainButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AddDomainButton.Image = CType(resources.GetObject("cmdAddDomain.Image"), System.Drawing.Image)
        Me.AddDomainButton.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.AddDomainButton.Location = New System.Drawing.Point(57, 3)
        Me.AddDomainButton.Name = "cmdAddDomain"
        Me.AddDomainButton.Size = New System.Drawing.Size(98, 23)
        Me.AddDomainButton.TabIndex = 0
        Me.AddDomainButton.Text = "Add Domains"
        Me.AddDomainButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.AddDomainButton.UseVisualStyleBackColor = True
        '
        'ContentPanel
        '
        Me.ContentPanel.Controls.Add(Me.FraBack)
        Me.ContentPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContentPanel.Location = New System.Drawing.Point(0, 0)
        Me.ContentPanel.Name = "Panel2"
        Me.ContentPanel.Size = New System.Drawing.Size(855, 515)
        Me.ContentPanel.TabIndex = 14
        '
        'FraBack
        '
        Me.FraBack.BackColor = System.Drawing.SystemColors.Control
        Me.FraBack.Controls.Add(Me.FraDescription)
        Me.FraBack.Controls.Add(Me.ResultGrid)
        Me.FraBack.Controls.Add(Me.fraBanner)
        Me.FraBack.Controls.Add(Me.tabMode)
        Me.FraBack.Cursor = System.Windows.Forms.Cursors.Default
        Me.FraBack.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FraBack.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FraBack.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FraBack.Location = New System.Drawing.Point(0, 0)
        Me.FraBack.Name = "FraBack"
        Me.FraBack.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FraBack.Size = New System.Drawing.Size(855, 515)
        Me.FraBack.TabIndex = 14
        '
        'FraDescription
        '
        Me.FraDescription.BackColor = System.Drawing.SystemColors.Control
        Me.FraDescription.Controls.Add(Me.lblDescription)
        Me.FraDescription.Cursor = System.Windows.Forms.Cursors.Default
        Me.FraDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FraDescription.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FraDescription.Location = New System.Drawing.Point(98, 98)
        Me.FraDescription.Name = "FraDescription"
        Me.FraDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FraDescription.Size = New System.Drawing.Size(316, 41)
        Me.FraDescription.TabIndex = 5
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
        'ResultGrid
        '
        Me.ResultGrid.AllowUserToAddRows = False
        Me.ResultGrid.AllowUserToResizeRows = False
        Me.ResultGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ResultGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.FirstColumn, Me.SecondColumn})
        Me.ResultGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ResultGrid.Location = New System.Drawing.Point(0, 45)
        Me.ResultGrid.MultiSelect = False
        Me.ResultGrid.Name = "Grd1"
        Me.ResultGrid.ReadOnly = True
        Me.ResultGrid.RowHeadersVisible = False
        Me.ResultGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.ResultGrid.Size = New System.Drawing.Size(855, 470)
        Me.ResultGrid.TabIndex = 19
        '
        'FirstColumn
        '
        Me.FirstColumn.HeaderText = "Column1"
        Me.FirstColumn.Name = "Column1"
        Me.FirstColumn.ReadOnly = True
        Me.FirstColumn.Width = 239
        '
        'SecondColumn
        '
        Me.SecondColumn.HeaderText = "Column2"
        Me.SecondColumn.Name = "Column2"
        Me.SecondColumn.ReadOnly = True
        Me.SecondColumn.Width = 239
        '
        'fraBanner
        '
        Me.fraBanner.BackColor = System.Drawing.SystemColors.Info
        Me.fraBanner.Controls.Add(Me.StatusLayout)
        Me.fraBanner.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraBanner.Dock = System.Windows.Forms.DockStyle.Top
        Me.fraBanner.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraBanner.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraBanner.Location = New System.Drawing.Point(0, 25)
        Me.fraBanner.Name = "fraBanner"
        Me.fraBanner.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraBanner.Size = New System.Drawing.Size(855, 20)
        Me.fraBanner.TabIndex = 18
        '
        'StatusLayout
        '
        Me.StatusLayout.ColumnCount = 3
        Me.StatusLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 260.0!))
        Me.StatusLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 140.0!))
        Me.StatusLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.StatusLayout.Controls.Add(Me.lblGenerate, 0, 0)
        Me.StatusLayout.Controls.Add(Me.lblDcStatus, 1, 0)
        Me.StatusLayout.Controls.Add(Me.lblFiltered, 2, 0)
        Me.StatusLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatusLayout.Location = New System.Drawing.Point(0, 0)
        Me.StatusLayout.Name = "pnlStatus"
        Me.StatusLayout.RowCount = 1
        Me.StatusLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.StatusLayout.Size = New System.Drawing.Size(855, 20)
        Me.StatusLayout.TabIndex = 10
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
        Me.lblGenerate.Text = "Generated on :"
        Me.lblGenerate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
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
        'lblFiltered
        '
        Me.lblFiltered.AutoSize = True
        Me.lblFiltered.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblFiltered.Location = New System.Drawing.Point(403, 0)
        Me.lblFiltered.Name = "lblFiltered"
        Me.lblFiltered.Size = New System.Drawing.Size(449, 20)
        Me.lblFiltered.TabIndex = 6
        Me.lblFiltered.Text = "Filtered :"
        Me.lblFiltered.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tabMode
        '
        Me.tabMode.Controls.Add(Me.SummaryTab)
        Me.tabMode.Controls.Add(Me.TrustTab)
        Me.tabMode.Controls.Add(Me.diskshare)
        Me.tabMode.Controls.Add(Me.ApplicationsTab)
        Me.tabMode.Dock = System.Windows.Forms.DockStyle.Top
        Me.tabMode.Location = New System.Drawing.Point(0, 0)
        Me.tabMode.Name = "tabMode"
        Me.tabMode.SelectedIndex = 0
        Me.tabMode.Size = New System.Drawing.Size(855, 25)
        Me.tabMode.TabIndex = 14
        '
        'SummaryTab
        '
        Me.SummaryTab.Location = New System.Drawing.Point(4, 23)
        Me.SummaryTab.Name = "props"
        Me.SummaryTab.Size = New System.Drawing.Size(847, 0)
        Me.SummaryTab.TabIndex = 3
        Me.SummaryTab.Tag = "props"
        Me.SummaryTab.Text = "Summary   "
        Me.SummaryTab.UseVisualStyleBackColor = True
        '
        'TrustTab
        '
        Me.TrustTab.Location = New System.Drawing.Point(4, 23)
        Me.TrustTab.Name = "scales"
        Me.TrustTab.Size = New System.Drawing.Size(897, 0)
        Me.TrustTab.TabIndex = 4
        Me.TrustTab.Tag = "scales"
        Me.TrustTab.Text = "Trust  "
        Me.TrustTab.UseVisualStyleBackColor = True
        '
        'diskshare
        '
        Me.diskshare.Location = New System.Drawing.Point(4, 23)
        Me.diskshare.Name = "diskshare"
        Me.diskshare.Size = New System.Drawing.Size(897, 0)
        Me.diskshare.TabIndex = 2
        Me.diskshare.Tag = "diskshare"
        Me.diskshare.Text = " Shares"
        Me.diskshare.UseVisualStyleBackColor = True
        '
        'ApplicationsTab
        '
        Me.ApplicationsTab.Location = New System.Drawing.Point(4, 23)
        Me.ApplicationsTab.Name = "appinstalled"
        Me.ApplicationsTab.Size = New System.Drawing.Size(897, 0)
        Me.ApplicationsTab.TabIndex = 5
        Me.ApplicationsTab.Tag = "appinstalled"
        Me.ApplicationsTab.Text = "Applications"
        Me.ApplicationsTab.UseVisualStyleBackColor = True
        '
        'DomainsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1017, 543)
        Me.Controls.Add(Me.SplitContainer)
        Me.Controls.Add(Me.TopPanel)
        Me.Controls.Add(Me.tbrTools)
        Me.Controls.Add(Me.PannelRes)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(302, 105)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDomains"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Tag = "Domains"
        Me.Text = "Domains"
        Me.tbrTools.ResumeLayout(False)
        Me.tbrTools.PerformLayout()
        Me.ContextMenu.ResumeLayout(False)
        CType(Me.PannelRes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer.Panel1.ResumeLayout(False)
        Me.SplitContainer.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer.ResumeLayout(False)
        Me.TreePanel.ResumeLayout(False)
        Me.StripPanel.ResumeLayout(False)
        Me.ContentPanel.ResumeLayout(False)
        Me.FraBack.ResumeLayout(False)
        Me.FraDescription.ResumeLayout(False)
        CType(Me.ResultGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraBanner.ResumeLayout(False)
        Me.StatusLayout.ResumeLayout(False)
        Me.StatusLayout.PerformLayout()
        Me.tabMode.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
End Namespace
