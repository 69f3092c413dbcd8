Namespace ReportSelection
Partial Class PowerExportForm
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me._componentContainer = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PowerExportForm))
        Dim DataGridViewCellStyle19 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle20 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle21 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle22 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle23 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle24 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle25 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle26 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me._componentContainer)
        Me.ApplyButton = New System.Windows.Forms.Button()
        Me.chkday4 = New System.Windows.Forms.CheckBox()
        Me.chkday5 = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.fraReports = New System.Windows.Forms.Panel()
        Me.tvwReports = New System.Windows.Forms.TreeView()
        Me.cboReportCategory = New System.Windows.Forms.ComboBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.chkday6 = New System.Windows.Forms.CheckBox()
        Me.chkday0 = New System.Windows.Forms.CheckBox()
        Me.OptDay = New System.Windows.Forms.RadioButton()
        Me.OptThe = New System.Windows.Forms.RadioButton()
        Me.WeekOrdinalCombo = New System.Windows.Forms.ComboBox()
        Me.cboday = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.WeekIntervalUpDown = New System.Windows.Forms.NumericUpDown()
        Me.chkday1 = New System.Windows.Forms.CheckBox()
        Me.grdDomains = New System.Windows.Forms.DataGridView()
        Me.ReportNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ValueColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.chkday2 = New System.Windows.Forms.CheckBox()
        Me.tvwDomainReports = New System.Windows.Forms.TreeView()
        Me.chkday3 = New System.Windows.Forms.CheckBox()
        Me.fraDomainReport = New System.Windows.Forms.Panel()
        Me.cmdDomainList0 = New System.Windows.Forms.Button()
        Me.fraReportType = New System.Windows.Forms.Panel()
        Me.optReportType1 = New System.Windows.Forms.RadioButton()
        Me.optReportType0 = New System.Windows.Forms.RadioButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdMonths = New System.Windows.Forms.Button()
        Me.optGenReport0 = New System.Windows.Forms.RadioButton()
        Me.dtpStartTime = New System.Windows.Forms.DateTimePicker()
        Me.Frame10 = New System.Windows.Forms.GroupBox()
        Me.UDMonthDay = New System.Windows.Forms.NumericUpDown()
        Me.cmdAdvanced = New System.Windows.Forms.Button()
        Me.TxtTaskName = New System.Windows.Forms.TextBox()
        Me.lblDays = New System.Windows.Forms.Label()
        Me.cmdSetpassword = New System.Windows.Forms.Button()
        Me.txtRunas = New System.Windows.Forms.TextBox()
        Me.optGenReport1 = New System.Windows.Forms.RadioButton()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cboScheduleTask = New System.Windows.Forms.ComboBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.UDMin = New System.Windows.Forms.NumericUpDown()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.ScheduleLabel = New System.Windows.Forms.Label()
        Me.TaskComboBox = New System.Windows.Forms.ComboBox()
        Me.grdSummary = New System.Windows.Forms.DataGridView()
        Me.SummaryColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TotalColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DescriptionBox = New System.Windows.Forms.RichTextBox()
        Me.BrowseButton = New System.Windows.Forms.Button()
        Me.RemoveButton = New System.Windows.Forms.Button()
        Me.EnableCheckBox = New System.Windows.Forms.CheckBox()
        Me.IntervalComboBox = New System.Windows.Forms.ComboBox()
        Me.HintLabel = New System.Windows.Forms.Label()
        Me.HelpToolTip = New System.Windows.Forms.ToolTip(Me._componentContainer)
        Me.RefreshButton = New System.Windows.Forms.Button()
        Me.AddButton = New System.Windows.Forms.Button()
        Me.EditButton = New System.Windows.Forms.Button()
        Me.DeleteButton = New System.Windows.Forms.Button()
        Me.lblSelected = New System.Windows.Forms.Label()
        Me.txtSchedule = New System.Windows.Forms.TextBox()
        Me.fraSummary = New System.Windows.Forms.Panel()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.lblReportType = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.lblTaskName = New System.Windows.Forms.Label()
        Me.lblRunAs = New System.Windows.Forms.Label()
        Me.ActiveCheckBox = New System.Windows.Forms.CheckBox()
        Me.cmdDomainList1 = New System.Windows.Forms.Button()
        Me.fraCriteria = New System.Windows.Forms.Panel()
        Me.txtCriteriaDesc = New System.Windows.Forms.TextBox()
        Me.cmdCriteriaSettings = New System.Windows.Forms.Button()
        Me.tvwCriteriaSettings = New System.Windows.Forms.TreeView()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tvwServerReports = New System.Windows.Forms.TreeView()
        Me.ServerNameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.fraServerReport = New System.Windows.Forms.Panel()
        Me.grdServers = New System.Windows.Forms.DataGridView()
        Me.ServerStatusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ServerReportLabel = New System.Windows.Forms.Label()
        Me.ChkPrint = New System.Windows.Forms.CheckBox()
        Me.ChkExport = New System.Windows.Forms.CheckBox()
        Me.cboPrinters = New System.Windows.Forms.ComboBox()
        Me.txtExportPath = New System.Windows.Forms.TextBox()
        Me.CmdBrowse = New System.Windows.Forms.Button()
        Me.lblPrinter = New System.Windows.Forms.Label()
        Me.fraExportSettings = New System.Windows.Forms.Panel()
        Me.lblExportPath = New System.Windows.Forms.Label()
        Me.lblEvery = New System.Windows.Forms.Label()
        Me.fraUserListSelection = New System.Windows.Forms.Panel()
        Me.UpButton = New System.Windows.Forms.Button()
        Me.UserCountLabel = New System.Windows.Forms.Label()
        Me.AccountCountLabel = New System.Windows.Forms.Label()
        Me.GroupCountLabel = New System.Windows.Forms.Label()
        Me.InfoButton = New System.Windows.Forms.Button()
        Me.ReportTypeComboBox = New System.Windows.Forms.ComboBox()
        Me.AddServerButton = New System.Windows.Forms.Button()
        Me.RemoveServerButton = New System.Windows.Forms.Button()
        Me.ReportTitleTextBox = New System.Windows.Forms.TextBox()
        Me.cmdAddAccntToList = New System.Windows.Forms.Button()
        Me.cmdRemoveAccntFromList = New System.Windows.Forms.Button()
        Me.txtPermissionsReportTitle1 = New System.Windows.Forms.TextBox()
        Me.lvwSelectedAccounts = New System.Windows.Forms.ListView()
        Me.lvwAccountsList = New System.Windows.Forms.ListView()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.UDDay = New System.Windows.Forms.NumericUpDown()
        Me.ExecuteButton = New System.Windows.Forms.Button()
        Me.ReportTreeView = New System.Windows.Forms.TreeView()
        Me.StatusLabel2 = New System.Windows.Forms.Label()
        Me.DailyOptionRadio = New System.Windows.Forms.RadioButton()
        Me.FrequencyComboBox = New System.Windows.Forms.ComboBox()
        Me.Picture1 = New System.Windows.Forms.PictureBox()
        Me.ImgListTvw = New System.Windows.Forms.ImageList(Me._componentContainer)
        Me.fraServerSelForUserList = New System.Windows.Forms.Panel()
        Me.UnitLabel = New System.Windows.Forms.Label()
        Me.IntervalComboBox2 = New System.Windows.Forms.ComboBox()
        Me.WeeklyOptionRadio = New System.Windows.Forms.RadioButton()
        Me.MonthlyOptionRadio = New System.Windows.Forms.RadioButton()
        Me.txtPermissionsReportTitle0 = New System.Windows.Forms.TextBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lblAction = New System.Windows.Forms.Label()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.cboReports = New System.Windows.Forms.ComboBox()
        Me.Frame3 = New System.Windows.Forms.GroupBox()
        Me.FraBottomsep = New System.Windows.Forms.GroupBox()
        Me.fraBanner = New System.Windows.Forms.Panel()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.chkIncludeErrorDetails = New System.Windows.Forms.CheckBox()
        Me.ErrorDetailsButton = New System.Windows.Forms.Button()
        Me.DefaultOptionRadio = New System.Windows.Forms.RadioButton()
        Me.CustomOptionRadio = New System.Windows.Forms.RadioButton()
        Me.chkValidateError = New System.Windows.Forms.CheckBox()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.ReportFormatComboBox = New System.Windows.Forms.ComboBox()
        Me.ResetButton = New System.Windows.Forms.Button()
        Me.chkIncludeMembership = New System.Windows.Forms.CheckBox()
        Me.DtpOnce = New System.Windows.Forms.DateTimePicker()
        Me.lblScheduledTask = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.FrmScheduleInfo3 = New System.Windows.Forms.GroupBox()
        Me.chkIncludeSid = New System.Windows.Forms.CheckBox()
        Me.FrmScheduleInfo0 = New System.Windows.Forms.GroupBox()
        Me.FrmScheduleInfo1 = New System.Windows.Forms.GroupBox()
        Me.FrmScheduleInfo4 = New System.Windows.Forms.GroupBox()
        Me.FrmScheduleInfo2 = New System.Windows.Forms.GroupBox()
        Me.fraScheduleSettings = New System.Windows.Forms.Panel()
        Me.cmdImportFolderUNCPathFromFile = New System.Windows.Forms.Button()
        Me.fraServerSelForShareList = New System.Windows.Forms.Panel()
        Me.chkHideIdenticalPermissions = New System.Windows.Forms.CheckBox()
        Me.chkSelectAllFolders = New System.Windows.Forms.CheckBox()
        Me.txtPermissionsReportTitle2 = New System.Windows.Forms.TextBox()
        Me.cmdAddFolder = New System.Windows.Forms.Button()
        Me.txtFolderPath = New System.Windows.Forms.TextBox()
        Me.cmdEditFolderSettings = New System.Windows.Forms.Button()
        Me.cmdDomainList3 = New System.Windows.Forms.Button()
        Me.lvwFolders = New System.Windows.Forms.ListView()
        Me.lblHideIdenticalPerm = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Frame12 = New System.Windows.Forms.GroupBox()
        Me.chkGlobalGroup = New System.Windows.Forms.CheckBox()
        Me.chkLocalGroup = New System.Windows.Forms.CheckBox()
        Me.chkUser = New System.Windows.Forms.CheckBox()
        Me.cmdShowAccounts = New System.Windows.Forms.Button()
        Me.ChkReportOption = New System.Windows.Forms.CheckBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.HelpToolTip2 = New System.Windows.Forms.ToolTip(Me._componentContainer)
        Me.fraReports.SuspendLayout()
        CType(Me.WeekIntervalUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdDomains, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraDomainReport.SuspendLayout()
        Me.fraReportType.SuspendLayout()
        CType(Me.UDMonthDay, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UDMin, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdSummary, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraSummary.SuspendLayout()
        Me.fraCriteria.SuspendLayout()
        Me.fraServerReport.SuspendLayout()
        CType(Me.grdServers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraExportSettings.SuspendLayout()
        Me.fraUserListSelection.SuspendLayout()
        CType(Me.UDDay, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Picture1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraServerSelForUserList.SuspendLayout()
        Me.fraBanner.SuspendLayout()
        Me.FrmScheduleInfo3.SuspendLayout()
        Me.FrmScheduleInfo0.SuspendLayout()
        Me.FrmScheduleInfo1.SuspendLayout()
        Me.FrmScheduleInfo4.SuspendLayout()
        Me.FrmScheduleInfo2.SuspendLayout()
        Me.fraScheduleSettings.SuspendLayout()
        Me.fraServerSelForShareList.SuspendLayout()
        Me.Frame12.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolTip1
        '
        Me.ToolTip1.BackColor = System.Drawing.Color.AliceBlue
        Me.ToolTip1.IsBalloon = True
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        '
        'ApplyButton
        '
        Me.ApplyButton.Image = CType(resources.GetObject("cmdSpecifyAccountName.Image"), System.Drawing.Image)
        Me.ApplyButton.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ApplyButton.Location = New System.Drawing.Point(443, 23)
        Me.ApplyButton.Name = "cmdSpecifyAccountName"
        Me.ApplyButton.Size = New System.Drawing.Size(81, 21)
        Me.ApplyButton.TabIndex = 151
        Me.ApplyButton.Text = "A&dd to list"
        Me.ApplyButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip1.SetToolTip(Me.ApplyButton, "Add to List")
        Me.ApplyButton.UseVisualStyleBackColor = True
        '
        'chkday4
        '
        Me.chkday4.BackColor = System.Drawing.SystemColors.Control
        Me.chkday4.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkday4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkday4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkday4.Location = New System.Drawing.Point(200, 78)
        Me.chkday4.Name = "chkday4"
        Me.chkday4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkday4.Size = New System.Drawing.Size(51, 17)
        Me.chkday4.TabIndex = 42
        Me.chkday4.Text = "Fri"
        Me.chkday4.UseVisualStyleBackColor = False
        '
        'chkday5
        '
        Me.chkday5.BackColor = System.Drawing.SystemColors.Control
        Me.chkday5.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkday5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkday5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkday5.Location = New System.Drawing.Point(258, 10)
        Me.chkday5.Name = "chkday5"
        Me.chkday5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkday5.Size = New System.Drawing.Size(49, 17)
        Me.chkday5.TabIndex = 43
        Me.chkday5.Text = "Sat"
        Me.chkday5.UseVisualStyleBackColor = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(254, 46)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(82, 13)
        Me.Label5.TabIndex = 97
        Me.Label5.Text = "of the month(s)"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.Color.Transparent
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(110, 22)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(82, 13)
        Me.Label7.TabIndex = 96
        Me.Label7.Text = "of the month(s)"
        '
        'fraReports
        '
        Me.fraReports.BackColor = System.Drawing.SystemColors.Control
        Me.fraReports.Controls.Add(Me.tvwReports)
        Me.fraReports.Controls.Add(Me.cboReportCategory)
        Me.fraReports.Controls.Add(Me.Label18)
        Me.fraReports.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraReports.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraReports.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraReports.Location = New System.Drawing.Point(1, 83)
        Me.fraReports.Name = "fraReports"
        Me.fraReports.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraReports.Size = New System.Drawing.Size(610, 315)
        Me.fraReports.TabIndex = 137
        '
        'tvwReports
        '
        Me.tvwReports.CheckBoxes = True
        Me.tvwReports.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwReports.FullRowSelect = True
        Me.tvwReports.Indent = 30
        Me.tvwReports.ItemHeight = 20
        Me.tvwReports.Location = New System.Drawing.Point(21, 34)
        Me.tvwReports.Name = "tvwReports"
        Me.tvwReports.Size = New System.Drawing.Size(587, 272)
        Me.tvwReports.TabIndex = 2
        '
        'cboReportCategory
        '
        Me.cboReportCategory.BackColor = System.Drawing.SystemColors.Window
        Me.cboReportCategory.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboReportCategory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboReportCategory.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboReportCategory.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboReportCategory.Location = New System.Drawing.Point(144, 6)
        Me.cboReportCategory.Name = "cboReportCategory"
        Me.cboReportCategory.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboReportCategory.Size = New System.Drawing.Size(464, 21)
        Me.cboReportCategory.TabIndex = 1
        '
        'Label18
        '
        Me.Label18.BackColor = System.Drawing.SystemColors.Control
        Me.Label18.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label18.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label18.Location = New System.Drawing.Point(20, 6)
        Me.Label18.Name = "Label18"
        Me.Label18.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label18.Size = New System.Drawing.Size(117, 17)
        Me.Label18.TabIndex = 0
        Me.Label18.Text = "Select Report Category:"
        '
        'chkday6
        '
        Me.chkday6.BackColor = System.Drawing.SystemColors.Control
        Me.chkday6.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkday6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkday6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkday6.Location = New System.Drawing.Point(258, 27)
        Me.chkday6.Name = "chkday6"
        Me.chkday6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkday6.Size = New System.Drawing.Size(49, 17)
        Me.chkday6.TabIndex = 44
        Me.chkday6.Text = "Sun"
        Me.chkday6.UseVisualStyleBackColor = False
        '
        'chkday0
        '
        Me.chkday0.BackColor = System.Drawing.SystemColors.Control
        Me.chkday0.Checked = True
        Me.chkday0.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkday0.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkday0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkday0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkday0.Location = New System.Drawing.Point(200, 10)
        Me.chkday0.Name = "chkday0"
        Me.chkday0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkday0.Size = New System.Drawing.Size(51, 17)
        Me.chkday0.TabIndex = 38
        Me.chkday0.Text = "Mon"
        Me.chkday0.UseVisualStyleBackColor = False
        '
        'OptDay
        '
        Me.OptDay.BackColor = System.Drawing.SystemColors.Control
        Me.OptDay.Checked = True
        Me.OptDay.Cursor = System.Windows.Forms.Cursors.Default
        Me.OptDay.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OptDay.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OptDay.Location = New System.Drawing.Point(12, 18)
        Me.OptDay.Name = "OptDay"
        Me.OptDay.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OptDay.Size = New System.Drawing.Size(45, 19)
        Me.OptDay.TabIndex = 95
        Me.OptDay.TabStop = True
        Me.OptDay.Text = "Da&y"
        Me.OptDay.UseVisualStyleBackColor = False
        '
        'OptThe
        '
        Me.OptThe.BackColor = System.Drawing.SystemColors.Control
        Me.OptThe.Cursor = System.Windows.Forms.Cursors.Default
        Me.OptThe.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OptThe.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OptThe.Location = New System.Drawing.Point(12, 44)
        Me.OptThe.Name = "OptThe"
        Me.OptThe.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OptThe.Size = New System.Drawing.Size(45, 19)
        Me.OptThe.TabIndex = 94
        Me.OptThe.TabStop = True
        Me.OptThe.Text = "Th&e"
        Me.OptThe.UseVisualStyleBackColor = False
        '
        'WeekOrdinalCombo
        '
        Me.WeekOrdinalCombo.BackColor = System.Drawing.SystemColors.Window
        Me.WeekOrdinalCombo.Cursor = System.Windows.Forms.Cursors.Default
        Me.WeekOrdinalCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.WeekOrdinalCombo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.WeekOrdinalCombo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.WeekOrdinalCombo.Items.AddRange(New Object() {"First", "Second", "Third", "Fourth", "last"})
        Me.WeekOrdinalCombo.Location = New System.Drawing.Point(62, 44)
        Me.WeekOrdinalCombo.Name = "cboWeek"
        Me.WeekOrdinalCombo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.WeekOrdinalCombo.Size = New System.Drawing.Size(77, 21)
        Me.WeekOrdinalCombo.TabIndex = 49
        '
        'cboday
        '
        Me.cboday.BackColor = System.Drawing.SystemColors.Window
        Me.cboday.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboday.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboday.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboday.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboday.Items.AddRange(New Object() {"Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday"})
        Me.cboday.Location = New System.Drawing.Point(146, 44)
        Me.cboday.Name = "cboday"
        Me.cboday.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboday.Size = New System.Drawing.Size(105, 21)
        Me.cboday.TabIndex = 50
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(118, 18)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(67, 13)
        Me.Label6.TabIndex = 103
        Me.Label6.Text = "week(s) on: "
        '
        'WeekIntervalUpDown
        '
        Me.WeekIntervalUpDown.Cursor = System.Windows.Forms.Cursors.Default
        Me.WeekIntervalUpDown.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.WeekIntervalUpDown.Location = New System.Drawing.Point(50, 16)
        Me.WeekIntervalUpDown.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.WeekIntervalUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.WeekIntervalUpDown.Name = "UDWeek"
        Me.WeekIntervalUpDown.Size = New System.Drawing.Size(64, 21)
        Me.WeekIntervalUpDown.TabIndex = 36
        Me.WeekIntervalUpDown.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'chkday1
        '
        Me.chkday1.BackColor = System.Drawing.SystemColors.Control
        Me.chkday1.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkday1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkday1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkday1.Location = New System.Drawing.Point(200, 27)
        Me.chkday1.Name = "chkday1"
        Me.chkday1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkday1.Size = New System.Drawing.Size(51, 17)
        Me.chkday1.TabIndex = 39
        Me.chkday1.Text = "Tue"
        Me.chkday1.UseVisualStyleBackColor = False
        '
        'grdDomains
        '
        Me.grdDomains.AllowUserToAddRows = False
        Me.grdDomains.AllowUserToDeleteRows = False
        DataGridViewCellStyle19.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grdDomains.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle19
        Me.grdDomains.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.grdDomains.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.grdDomains.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdDomains.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ReportNameColumn, Me.ValueColumn})
        DataGridViewCellStyle20.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle20.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle20.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle20.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle20.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle20.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle20.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdDomains.DefaultCellStyle = DataGridViewCellStyle20
        Me.grdDomains.Location = New System.Drawing.Point(370, 10)
        Me.grdDomains.MultiSelect = False
        Me.grdDomains.Name = "grdDomains"
        Me.grdDomains.ReadOnly = True
        Me.grdDomains.RowHeadersVisible = False
        DataGridViewCellStyle21.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grdDomains.RowsDefaultCellStyle = DataGridViewCellStyle21
        Me.grdDomains.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdDomains.Size = New System.Drawing.Size(240, 269)
        Me.grdDomains.TabIndex = 6
        '
        'ReportNameColumn
        '
        Me.ReportNameColumn.HeaderText = "Column1"
        Me.ReportNameColumn.Name = "Column1"
        Me.ReportNameColumn.ReadOnly = True
        '
        'ValueColumn
        '
        Me.ValueColumn.HeaderText = "Column2"
        Me.ValueColumn.Name = "Column2"
        Me.ValueColumn.ReadOnly = True
        '
        'chkday2
        '
        Me.chkday2.BackColor = System.Drawing.SystemColors.Control
        Me.chkday2.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkday2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkday2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkday2.Location = New System.Drawing.Point(200, 44)
        Me.chkday2.Name = "chkday2"
        Me.chkday2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkday2.Size = New System.Drawing.Size(51, 17)
        Me.chkday2.TabIndex = 40
        Me.chkday2.Text = "Wed"
        Me.chkday2.UseVisualStyleBackColor = False
        '
        'tvwDomainReports
        '
        Me.tvwDomainReports.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwDomainReports.HideSelection = False
        Me.tvwDomainReports.Indent = 25
        Me.tvwDomainReports.ItemHeight = 20
        Me.tvwDomainReports.Location = New System.Drawing.Point(20, 6)
        Me.tvwDomainReports.Name = "tvwDomainReports"
        Me.tvwDomainReports.Size = New System.Drawing.Size(341, 290)
        Me.tvwDomainReports.TabIndex = 5
        '
        'chkday3
        '
        Me.chkday3.BackColor = System.Drawing.SystemColors.Control
        Me.chkday3.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkday3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkday3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkday3.Location = New System.Drawing.Point(200, 61)
        Me.chkday3.Name = "chkday3"
        Me.chkday3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkday3.Size = New System.Drawing.Size(51, 17)
        Me.chkday3.TabIndex = 41
        Me.chkday3.Text = "Thu"
        Me.chkday3.UseVisualStyleBackColor = False
        '
        'fraDomainReport
        '
        Me.fraDomainReport.BackColor = System.Drawing.SystemColors.Control
        Me.fraDomainReport.Controls.Add(Me.tvwDomainReports)
        Me.fraDomainReport.Controls.Add(Me.grdDomains)
        Me.fraDomainReport.Controls.Add(Me.cmdDomainList0)
        Me.fraDomainReport.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraDomainReport.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraDomainReport.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraDomainReport.Location = New System.Drawing.Point(1, 83)
        Me.fraDomainReport.Name = "fraDomainReport"
        Me.fraDomainReport.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraDomainReport.Size = New System.Drawing.Size(610, 315)
        Me.fraDomainReport.TabIndex = 138
        '
        'cmdDomainList0
        '
        Me.cmdDomainList0.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDomainList0.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDomainList0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDomainList0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDomainList0.Location = New System.Drawing.Point(503, 281)
        Me.cmdDomainList0.Name = "cmdDomainList0"
        Me.cmdDomainList0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDomainList0.Size = New System.Drawing.Size(103, 23)
        Me.cmdDomainList0.TabIndex = 7
        Me.cmdDomainList0.Text = "Add &Domains..."
        Me.cmdDomainList0.UseVisualStyleBackColor = True
        '
        'fraReportType
        '
        Me.fraReportType.BackColor = System.Drawing.SystemColors.Control
        Me.fraReportType.Controls.Add(Me.optReportType1)
        Me.fraReportType.Controls.Add(Me.optReportType0)
        Me.fraReportType.Controls.Add(Me.Label2)
        Me.fraReportType.Controls.Add(Me.Label1)
        Me.fraReportType.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraReportType.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraReportType.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraReportType.Location = New System.Drawing.Point(1, 83)
        Me.fraReportType.Name = "fraReportType"
        Me.fraReportType.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraReportType.Size = New System.Drawing.Size(610, 315)
        Me.fraReportType.TabIndex = 148
        Me.fraReportType.Visible = False
        '
        'optReportType1
        '
        Me.optReportType1.BackColor = System.Drawing.SystemColors.Control
        Me.optReportType1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optReportType1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optReportType1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optReportType1.Location = New System.Drawing.Point(28, 130)
        Me.optReportType1.Name = "optReportType1"
        Me.optReportType1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optReportType1.Size = New System.Drawing.Size(89, 19)
        Me.optReportType1.TabIndex = 84
        Me.optReportType1.TabStop = True
        Me.optReportType1.Text = "Built-in Report."
        Me.optReportType1.UseVisualStyleBackColor = False
        '
        'optReportType0
        '
        Me.optReportType0.BackColor = System.Drawing.SystemColors.Control
        Me.optReportType0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optReportType0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optReportType0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optReportType0.Location = New System.Drawing.Point(26, 36)
        Me.optReportType0.Name = "optReportType0"
        Me.optReportType0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optReportType0.Size = New System.Drawing.Size(107, 19)
        Me.optReportType0.TabIndex = 82
        Me.optReportType0.TabStop = True
        Me.optReportType0.Text = "Inventory Report."
        Me.optReportType0.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(48, 156)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(343, 53)
        Me.Label2.TabIndex = 85
        Me.Label2.Text = "A brief description about what is a built-in report goes here."
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(46, 62)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(325, 41)
        Me.Label1.TabIndex = 83
        Me.Label1.Text = "A brief description about what is a inventory report goes here."
        '
        'cmdMonths
        '
        Me.cmdMonths.BackColor = System.Drawing.SystemColors.Control
        Me.cmdMonths.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdMonths.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdMonths.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdMonths.Location = New System.Drawing.Point(10, 68)
        Me.cmdMonths.Name = "cmdMonths"
        Me.cmdMonths.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdMonths.Size = New System.Drawing.Size(89, 23)
        Me.cmdMonths.TabIndex = 51
        Me.cmdMonths.Text = "Select &Months"
        Me.cmdMonths.UseVisualStyleBackColor = False
        '
        'optGenReport0
        '
        Me.optGenReport0.BackColor = System.Drawing.SystemColors.Control
        Me.optGenReport0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optGenReport0.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optGenReport0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optGenReport0.Location = New System.Drawing.Point(452, 24)
        Me.optGenReport0.Name = "optGenReport0"
        Me.optGenReport0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optGenReport0.Size = New System.Drawing.Size(121, 15)
        Me.optGenReport0.TabIndex = 109
        Me.optGenReport0.TabStop = True
        Me.optGenReport0.Text = "Export report(s) later"
        Me.optGenReport0.UseVisualStyleBackColor = False
        Me.optGenReport0.Visible = False
        '
        'dtpStartTime
        '
        Me.dtpStartTime.CustomFormat = "hh:mm tt"
        Me.dtpStartTime.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpStartTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpStartTime.Location = New System.Drawing.Point(302, 116)
        Me.dtpStartTime.Name = "dtpStartTime"
        Me.dtpStartTime.ShowUpDown = True
        Me.dtpStartTime.Size = New System.Drawing.Size(101, 21)
        Me.dtpStartTime.TabIndex = 30
        '
        'Frame10
        '
        Me.Frame10.BackColor = System.Drawing.SystemColors.Control
        Me.Frame10.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame10.Location = New System.Drawing.Point(1, 38)
        Me.Frame10.Name = "Frame10"
        Me.Frame10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame10.Size = New System.Drawing.Size(614, 2)
        Me.Frame10.TabIndex = 115
        Me.Frame10.TabStop = False
        '
        'UDMonthDay
        '
        Me.UDMonthDay.Cursor = System.Windows.Forms.Cursors.Default
        Me.UDMonthDay.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UDMonthDay.Location = New System.Drawing.Point(61, 20)
        Me.UDMonthDay.Maximum = New Decimal(New Integer() {31, 0, 0, 0})
        Me.UDMonthDay.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.UDMonthDay.Name = "UDMonthDay"
        Me.UDMonthDay.Size = New System.Drawing.Size(43, 21)
        Me.UDMonthDay.TabIndex = 47
        Me.UDMonthDay.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'cmdAdvanced
        '
        Me.cmdAdvanced.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAdvanced.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAdvanced.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAdvanced.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAdvanced.Location = New System.Drawing.Point(414, 116)
        Me.cmdAdvanced.Name = "cmdAdvanced"
        Me.cmdAdvanced.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAdvanced.Size = New System.Drawing.Size(85, 23)
        Me.cmdAdvanced.TabIndex = 31
        Me.cmdAdvanced.Text = "Ad&vanced"
        Me.cmdAdvanced.UseVisualStyleBackColor = True
        '
        'TxtTaskName
        '
        Me.TxtTaskName.AcceptsReturn = True
        Me.TxtTaskName.BackColor = System.Drawing.SystemColors.Window
        Me.TxtTaskName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TxtTaskName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxtTaskName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TxtTaskName.Location = New System.Drawing.Point(106, 10)
        Me.TxtTaskName.MaxLength = 30
        Me.TxtTaskName.Name = "TxtTaskName"
        Me.TxtTaskName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TxtTaskName.Size = New System.Drawing.Size(297, 21)
        Me.TxtTaskName.TabIndex = 26
        '
        'lblDays
        '
        Me.lblDays.AutoSize = True
        Me.lblDays.BackColor = System.Drawing.Color.Transparent
        Me.lblDays.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDays.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDays.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDays.Location = New System.Drawing.Point(120, 30)
        Me.lblDays.Name = "lblDays"
        Me.lblDays.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDays.Size = New System.Drawing.Size(38, 13)
        Me.lblDays.TabIndex = 105
        Me.lblDays.Text = "day(s)"
        '
        'cmdSetpassword
        '
        Me.cmdSetpassword.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSetpassword.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSetpassword.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSetpassword.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSetpassword.Location = New System.Drawing.Point(414, 83)
        Me.cmdSetpassword.Name = "cmdSetpassword"
        Me.cmdSetpassword.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSetpassword.Size = New System.Drawing.Size(85, 23)
        Me.cmdSetpassword.TabIndex = 28
        Me.cmdSetpassword.Text = "Set &Password"
        Me.cmdSetpassword.UseVisualStyleBackColor = True
        '
        'txtRunas
        '
        Me.txtRunas.AcceptsReturn = True
        Me.txtRunas.BackColor = System.Drawing.SystemColors.Window
        Me.txtRunas.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtRunas.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRunas.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtRunas.Location = New System.Drawing.Point(106, 84)
        Me.txtRunas.MaxLength = 0
        Me.txtRunas.Name = "txtRunas"
        Me.txtRunas.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtRunas.Size = New System.Drawing.Size(297, 21)
        Me.txtRunas.TabIndex = 27
        '
        'optGenReport1
        '
        Me.optGenReport1.BackColor = System.Drawing.SystemColors.Control
        Me.optGenReport1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optGenReport1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optGenReport1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optGenReport1.Location = New System.Drawing.Point(444, 6)
        Me.optGenReport1.Name = "optGenReport1"
        Me.optGenReport1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optGenReport1.Size = New System.Drawing.Size(121, 15)
        Me.optGenReport1.TabIndex = 108
        Me.optGenReport1.TabStop = True
        Me.optGenReport1.Text = "Export report(s) now"
        Me.optGenReport1.UseVisualStyleBackColor = False
        Me.optGenReport1.Visible = False
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.BackColor = System.Drawing.Color.Transparent
        Me.Label11.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label11.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label11.Location = New System.Drawing.Point(14, 18)
        Me.Label11.Name = "Label11"
        Me.Label11.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label11.Size = New System.Drawing.Size(35, 13)
        Me.Label11.TabIndex = 102
        Me.Label11.Text = "&Every"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.BackColor = System.Drawing.Color.Transparent
        Me.Label13.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label13.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label13.Location = New System.Drawing.Point(255, 28)
        Me.Label13.Name = "Label13"
        Me.Label13.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label13.Size = New System.Drawing.Size(52, 13)
        Me.Label13.TabIndex = 99
        Me.Label13.Text = "minute(s)"
        '
        'cboScheduleTask
        '
        Me.cboScheduleTask.BackColor = System.Drawing.SystemColors.Window
        Me.cboScheduleTask.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboScheduleTask.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboScheduleTask.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboScheduleTask.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboScheduleTask.Items.AddRange(New Object() {"Daily", "Weekly", "Monthly", "Once", "At System startup", "At Logon", "When idle"})
        Me.cboScheduleTask.Location = New System.Drawing.Point(106, 116)
        Me.cboScheduleTask.Name = "cboScheduleTask"
        Me.cboScheduleTask.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboScheduleTask.Size = New System.Drawing.Size(137, 21)
        Me.cboScheduleTask.TabIndex = 29
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.BackColor = System.Drawing.Color.Transparent
        Me.Label12.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label12.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label12.Location = New System.Drawing.Point(16, 26)
        Me.Label12.Name = "Label12"
        Me.Label12.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label12.Size = New System.Drawing.Size(189, 13)
        Me.Label12.TabIndex = 100
        Me.Label12.Text = "&When the computer has been idle for:"
        '
        'lblStartTime
        '
        Me.lblStartTime.AutoSize = True
        Me.lblStartTime.BackColor = System.Drawing.Color.Transparent
        Me.lblStartTime.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblStartTime.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStartTime.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblStartTime.Location = New System.Drawing.Point(248, 118)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStartTime.Size = New System.Drawing.Size(58, 13)
        Me.lblStartTime.TabIndex = 114
        Me.lblStartTime.Text = "S&tart time:"
        '
        'UDMin
        '
        Me.UDMin.Cursor = System.Windows.Forms.Cursors.Default
        Me.UDMin.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UDMin.Location = New System.Drawing.Point(206, 25)
        Me.UDMin.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.UDMin.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.UDMin.Name = "UDMin"
        Me.UDMin.Size = New System.Drawing.Size(45, 21)
        Me.UDMin.TabIndex = 45
        Me.UDMin.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.BackColor = System.Drawing.Color.Transparent
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(24, 12)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(62, 13)
        Me.Label9.TabIndex = 113
        Me.Label9.Text = "Task Name "
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(24, 86)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(41, 13)
        Me.Label4.TabIndex = 112
        Me.Label4.Text = "Run As"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(24, 50)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(551, 27)
        Me.Label3.TabIndex = 111
        Me.Label3.Text = "Specify an account that has sufficient privileges to retrieve report information " & _
            "from the selected Domains/Servers."
        '
        'StatusLabel
        '
        Me.StatusLabel.Location = New System.Drawing.Point(240, 12)
        Me.StatusLabel.Name = "lblExcelVersion"
        Me.StatusLabel.Size = New System.Drawing.Size(51, 15)
        Me.StatusLabel.TabIndex = 128
        Me.StatusLabel.Text = "Version: "
        Me.StatusLabel.Visible = False
        '
        'ScheduleLabel
        '
        Me.ScheduleLabel.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ScheduleLabel.Location = New System.Drawing.Point(3, 178)
        Me.ScheduleLabel.Name = "lblEvalInfo"
        Me.ScheduleLabel.Size = New System.Drawing.Size(603, 29)
        Me.ScheduleLabel.TabIndex = 127
        '
        'TaskComboBox
        '
        Me.TaskComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TaskComboBox.Enabled = False
        Me.TaskComboBox.Items.AddRange(New Object() {"Pre-Excel 2007", "Excel 2007 and above"})
        Me.TaskComboBox.Location = New System.Drawing.Point(292, 7)
        Me.TaskComboBox.Name = "cmbExcelVersion"
        Me.TaskComboBox.Size = New System.Drawing.Size(131, 22)
        Me.TaskComboBox.TabIndex = 129
        Me.TaskComboBox.Visible = False
        '
        'grdSummary
        '
        Me.grdSummary.AllowUserToAddRows = False
        Me.grdSummary.AllowUserToDeleteRows = False
        DataGridViewCellStyle22.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grdSummary.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle22
        Me.grdSummary.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.grdSummary.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        Me.grdSummary.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdSummary.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.SummaryColumn, Me.TotalColumn})
        Me.grdSummary.Location = New System.Drawing.Point(22, 84)
        Me.grdSummary.MultiSelect = False
        Me.grdSummary.Name = "grdSummary"
        Me.grdSummary.ReadOnly = True
        Me.grdSummary.RowHeadersVisible = False
        DataGridViewCellStyle23.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grdSummary.RowsDefaultCellStyle = DataGridViewCellStyle23
        Me.grdSummary.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdSummary.Size = New System.Drawing.Size(586, 226)
        Me.grdSummary.TabIndex = 72
        '
        'SummaryColumn
        '
        Me.SummaryColumn.HeaderText = "Column1"
        Me.SummaryColumn.Name = "DataGridViewTextBoxColumn3"
        Me.SummaryColumn.ReadOnly = True
        Me.SummaryColumn.Width = 73
        '
        'TotalColumn
        '
        Me.TotalColumn.HeaderText = "Column2"
        Me.TotalColumn.Name = "DataGridViewTextBoxColumn4"
        Me.TotalColumn.ReadOnly = True
        Me.TotalColumn.Width = 73
        '
        'DescriptionBox
        '
        Me.DescriptionBox.Location = New System.Drawing.Point(113, 124)
        Me.DescriptionBox.Name = "txttoaddress"
        Me.DescriptionBox.Size = New System.Drawing.Size(263, 22)
        Me.DescriptionBox.TabIndex = 126
        Me.DescriptionBox.Text = ""
        '
        'BrowseButton
        '
        Me.BrowseButton.AutoSize = True
        Me.BrowseButton.Location = New System.Drawing.Point(423, 125)
        Me.BrowseButton.Name = "cmdAdditionalSettings"
        Me.BrowseButton.Size = New System.Drawing.Size(146, 25)
        Me.BrowseButton.TabIndex = 125
        Me.BrowseButton.Text = "&Additional E-mail Settings..."
        Me.BrowseButton.UseVisualStyleBackColor = True
        '
        'RemoveButton
        '
        Me.RemoveButton.AutoSize = True
        Me.RemoveButton.BackgroundImage = CType(resources.GetObject("cmdcheckname.BackgroundImage"), System.Drawing.Image)
        Me.RemoveButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.RemoveButton.Location = New System.Drawing.Point(383, 122)
        Me.RemoveButton.Name = "cmdcheckname"
        Me.RemoveButton.Size = New System.Drawing.Size(29, 28)
        Me.RemoveButton.TabIndex = 124
        Me.RemoveButton.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.RemoveButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.RemoveButton.UseVisualStyleBackColor = True
        '
        'EnableCheckBox
        '
        Me.EnableCheckBox.AutoSize = True
        Me.EnableCheckBox.Checked = True
        Me.EnableCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.EnableCheckBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EnableCheckBox.Location = New System.Drawing.Point(115, 153)
        Me.EnableCheckBox.Name = "chkcompress"
        Me.EnableCheckBox.Size = New System.Drawing.Size(150, 17)
        Me.EnableCheckBox.TabIndex = 123
        Me.EnableCheckBox.Text = "&Compress the attachment"
        Me.EnableCheckBox.UseVisualStyleBackColor = True
        '
        'IntervalComboBox
        '
        Me.IntervalComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.IntervalComboBox.FormattingEnabled = True
        Me.IntervalComboBox.Items.AddRange(New Object() {"HTML", "CSV", "XLS", "SQL"})
        Me.IntervalComboBox.Location = New System.Drawing.Point(115, 7)
        Me.IntervalComboBox.Name = "cbofileformat"
        Me.IntervalComboBox.Size = New System.Drawing.Size(118, 22)
        Me.IntervalComboBox.TabIndex = 122
        '
        'HintLabel
        '
        Me.HintLabel.AutoSize = True
        Me.HintLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HintLabel.Location = New System.Drawing.Point(33, 10)
        Me.HintLabel.Name = "lblexportformat"
        Me.HintLabel.Size = New System.Drawing.Size(70, 13)
        Me.HintLabel.TabIndex = 120
        Me.HintLabel.Text = "Export Type:"
        '
        'RefreshButton
        '
        Me.RefreshButton.Image = CType(resources.GetObject("cmdNewAccountProf.Image"), System.Drawing.Image)
        Me.RefreshButton.Location = New System.Drawing.Point(344, 237)
        Me.RefreshButton.Name = "cmdNewAccountProf"
        Me.RefreshButton.Size = New System.Drawing.Size(33, 23)
        Me.RefreshButton.TabIndex = 153
        Me.HelpToolTip.SetToolTip(Me.RefreshButton, "New Profile")
        Me.RefreshButton.UseVisualStyleBackColor = True
        '
        'AddButton
        '
        Me.AddButton.Image = CType(resources.GetObject("cmdEditAccountProf.Image"), System.Drawing.Image)
        Me.AddButton.Location = New System.Drawing.Point(388, 237)
        Me.AddButton.Name = "cmdEditAccountProf"
        Me.AddButton.Size = New System.Drawing.Size(31, 23)
        Me.AddButton.TabIndex = 154
        Me.HelpToolTip.SetToolTip(Me.AddButton, "Edit Profile")
        Me.AddButton.UseVisualStyleBackColor = True
        '
        'EditButton
        '
        Me.EditButton.Image = CType(resources.GetObject("cmdEditProfile.Image"), System.Drawing.Image)
        Me.EditButton.Location = New System.Drawing.Point(388, 192)
        Me.EditButton.Name = "cmdEditProfile"
        Me.EditButton.Size = New System.Drawing.Size(31, 24)
        Me.EditButton.TabIndex = 147
        Me.HelpToolTip.SetToolTip(Me.EditButton, "Edit Profile")
        Me.EditButton.UseVisualStyleBackColor = True
        '
        'DeleteButton
        '
        Me.DeleteButton.Image = CType(resources.GetObject("cmdNewProfile.Image"), System.Drawing.Image)
        Me.DeleteButton.Location = New System.Drawing.Point(344, 192)
        Me.DeleteButton.Name = "cmdNewProfile"
        Me.DeleteButton.Size = New System.Drawing.Size(34, 24)
        Me.DeleteButton.TabIndex = 146
        Me.HelpToolTip.SetToolTip(Me.DeleteButton, "New Profile")
        Me.DeleteButton.UseVisualStyleBackColor = True
        '
        'lblSelected
        '
        Me.lblSelected.BackColor = System.Drawing.SystemColors.Control
        Me.lblSelected.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSelected.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSelected.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblSelected.Location = New System.Drawing.Point(61, 350)
        Me.lblSelected.Name = "lblSelected"
        Me.lblSelected.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblSelected.Size = New System.Drawing.Size(259, 23)
        Me.lblSelected.TabIndex = 151
        Me.lblSelected.Visible = False
        '
        'txtSchedule
        '
        Me.txtSchedule.AcceptsReturn = True
        Me.txtSchedule.BackColor = System.Drawing.SystemColors.Control
        Me.txtSchedule.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtSchedule.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSchedule.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSchedule.Location = New System.Drawing.Point(104, 50)
        Me.txtSchedule.MaxLength = 0
        Me.txtSchedule.Multiline = True
        Me.txtSchedule.Name = "txtSchedule"
        Me.txtSchedule.ReadOnly = True
        Me.txtSchedule.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtSchedule.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtSchedule.Size = New System.Drawing.Size(501, 27)
        Me.txtSchedule.TabIndex = 71
        Me.txtSchedule.Text = "Test" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "jdoe" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'fraSummary
        '
        Me.fraSummary.BackColor = System.Drawing.SystemColors.Control
        Me.fraSummary.Controls.Add(Me.grdSummary)
        Me.fraSummary.Controls.Add(Me.txtSchedule)
        Me.fraSummary.Controls.Add(Me.lblCaption)
        Me.fraSummary.Controls.Add(Me.Label17)
        Me.fraSummary.Controls.Add(Me.Label16)
        Me.fraSummary.Controls.Add(Me.lblReportType)
        Me.fraSummary.Controls.Add(Me.Label14)
        Me.fraSummary.Controls.Add(Me.Label10)
        Me.fraSummary.Controls.Add(Me.lblTaskName)
        Me.fraSummary.Controls.Add(Me.lblRunAs)
        Me.fraSummary.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraSummary.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraSummary.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraSummary.Location = New System.Drawing.Point(1, 83)
        Me.fraSummary.Name = "fraSummary"
        Me.fraSummary.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraSummary.Size = New System.Drawing.Size(610, 315)
        Me.fraSummary.TabIndex = 146
        '
        'lblCaption
        '
        Me.lblCaption.AutoSize = True
        Me.lblCaption.BackColor = System.Drawing.SystemColors.Control
        Me.lblCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaption.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCaption.Location = New System.Drawing.Point(8, 116)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCaption.Size = New System.Drawing.Size(54, 13)
        Me.lblCaption.TabIndex = 127
        Me.lblCaption.Text = "lblCaption"
        Me.lblCaption.Visible = False
        '
        'Label17
        '
        Me.Label17.BackColor = System.Drawing.SystemColors.Control
        Me.Label17.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label17.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label17.Location = New System.Drawing.Point(20, 54)
        Me.Label17.Name = "Label17"
        Me.Label17.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label17.Size = New System.Drawing.Size(77, 17)
        Me.Label17.TabIndex = 126
        Me.Label17.Text = "Schedule:"
        '
        'Label16
        '
        Me.Label16.BackColor = System.Drawing.SystemColors.Control
        Me.Label16.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label16.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label16.Location = New System.Drawing.Point(400, 6)
        Me.Label16.Name = "Label16"
        Me.Label16.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label16.Size = New System.Drawing.Size(77, 15)
        Me.Label16.TabIndex = 125
        Me.Label16.Text = "Report Type:"
        '
        'lblReportType
        '
        Me.lblReportType.BackColor = System.Drawing.SystemColors.Control
        Me.lblReportType.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblReportType.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReportType.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblReportType.Location = New System.Drawing.Point(487, 6)
        Me.lblReportType.Name = "lblReportType"
        Me.lblReportType.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblReportType.Size = New System.Drawing.Size(110, 15)
        Me.lblReportType.TabIndex = 124
        Me.lblReportType.Text = "Inventory Report"
        '
        'Label14
        '
        Me.Label14.BackColor = System.Drawing.SystemColors.Control
        Me.Label14.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label14.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label14.Location = New System.Drawing.Point(20, 6)
        Me.Label14.Name = "Label14"
        Me.Label14.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label14.Size = New System.Drawing.Size(77, 17)
        Me.Label14.TabIndex = 123
        Me.Label14.Text = "Task Name:"
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.SystemColors.Control
        Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label10.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label10.Location = New System.Drawing.Point(20, 28)
        Me.Label10.Name = "Label10"
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.Size = New System.Drawing.Size(77, 15)
        Me.Label10.TabIndex = 122
        Me.Label10.Text = "Run As:"
        '
        'lblTaskName
        '
        Me.lblTaskName.BackColor = System.Drawing.SystemColors.Control
        Me.lblTaskName.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTaskName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTaskName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTaskName.Location = New System.Drawing.Point(104, 6)
        Me.lblTaskName.Name = "lblTaskName"
        Me.lblTaskName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTaskName.Size = New System.Drawing.Size(209, 15)
        Me.lblTaskName.TabIndex = 121
        Me.lblTaskName.Text = "TESTSTD"
        '
        'lblRunAs
        '
        Me.lblRunAs.BackColor = System.Drawing.SystemColors.Control
        Me.lblRunAs.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblRunAs.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRunAs.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblRunAs.Location = New System.Drawing.Point(104, 28)
        Me.lblRunAs.Name = "lblRunAs"
        Me.lblRunAs.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblRunAs.Size = New System.Drawing.Size(199, 15)
        Me.lblRunAs.TabIndex = 120
        Me.lblRunAs.Text = "DEVELOPMENT\jdoe"
        '
        'ActiveCheckBox
        '
        Me.ActiveCheckBox.AutoSize = True
        Me.ActiveCheckBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ActiveCheckBox.Location = New System.Drawing.Point(18, 104)
        Me.ActiveCheckBox.Name = "chkemail"
        Me.ActiveCheckBox.Size = New System.Drawing.Size(54, 17)
        Me.ActiveCheckBox.TabIndex = 118
        Me.ActiveCheckBox.Text = "&E-mail"
        Me.ActiveCheckBox.UseVisualStyleBackColor = True
        '
        'cmdDomainList1
        '
        Me.cmdDomainList1.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDomainList1.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDomainList1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDomainList1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDomainList1.Location = New System.Drawing.Point(502, 281)
        Me.cmdDomainList1.Name = "cmdDomainList1"
        Me.cmdDomainList1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDomainList1.Size = New System.Drawing.Size(103, 23)
        Me.cmdDomainList1.TabIndex = 11
        Me.cmdDomainList1.Text = "Add &Servers..."
        Me.cmdDomainList1.UseVisualStyleBackColor = True
        '
        'fraCriteria
        '
        Me.fraCriteria.BackColor = System.Drawing.SystemColors.Control
        Me.fraCriteria.Controls.Add(Me.txtCriteriaDesc)
        Me.fraCriteria.Controls.Add(Me.cmdCriteriaSettings)
        Me.fraCriteria.Controls.Add(Me.tvwCriteriaSettings)
        Me.fraCriteria.Controls.Add(Me.Label19)
        Me.fraCriteria.Controls.Add(Me.Label8)
        Me.fraCriteria.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraCriteria.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraCriteria.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraCriteria.Location = New System.Drawing.Point(1, 83)
        Me.fraCriteria.Name = "fraCriteria"
        Me.fraCriteria.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraCriteria.Size = New System.Drawing.Size(610, 315)
        Me.fraCriteria.TabIndex = 140
        '
        'txtCriteriaDesc
        '
        Me.txtCriteriaDesc.AcceptsReturn = True
        Me.txtCriteriaDesc.BackColor = System.Drawing.SystemColors.Control
        Me.txtCriteriaDesc.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtCriteriaDesc.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCriteriaDesc.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtCriteriaDesc.Location = New System.Drawing.Point(370, 26)
        Me.txtCriteriaDesc.MaxLength = 0
        Me.txtCriteriaDesc.Multiline = True
        Me.txtCriteriaDesc.Name = "txtCriteriaDesc"
        Me.txtCriteriaDesc.ReadOnly = True
        Me.txtCriteriaDesc.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtCriteriaDesc.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtCriteriaDesc.Size = New System.Drawing.Size(238, 223)
        Me.txtCriteriaDesc.TabIndex = 14
        '
        'cmdCriteriaSettings
        '
        Me.cmdCriteriaSettings.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCriteriaSettings.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCriteriaSettings.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCriteriaSettings.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCriteriaSettings.Location = New System.Drawing.Point(502, 255)
        Me.cmdCriteriaSettings.Name = "cmdCriteriaSettings"
        Me.cmdCriteriaSettings.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCriteriaSettings.Size = New System.Drawing.Size(103, 23)
        Me.cmdCriteriaSettings.TabIndex = 15
        Me.cmdCriteriaSettings.Text = "&Edit Criteria ..."
        Me.cmdCriteriaSettings.UseVisualStyleBackColor = False
        '
        'tvwCriteriaSettings
        '
        Me.tvwCriteriaSettings.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tvwCriteriaSettings.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwCriteriaSettings.HideSelection = False
        Me.tvwCriteriaSettings.Indent = 31
        Me.tvwCriteriaSettings.ItemHeight = 20
        Me.tvwCriteriaSettings.Location = New System.Drawing.Point(20, 10)
        Me.tvwCriteriaSettings.Name = "tvwCriteriaSettings"
        Me.tvwCriteriaSettings.Size = New System.Drawing.Size(341, 264)
        Me.tvwCriteriaSettings.TabIndex = 13
        '
        'Label19
        '
        Me.Label19.BackColor = System.Drawing.SystemColors.Control
        Me.Label19.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label19.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label19.Location = New System.Drawing.Point(408, 96)
        Me.Label19.Name = "Label19"
        Me.Label19.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label19.Size = New System.Drawing.Size(109, 17)
        Me.Label19.TabIndex = 89
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label8.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(370, 8)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(229, 13)
        Me.Label8.TabIndex = 88
        Me.Label8.Text = "Criteria Description:"
        '
        'tvwServerReports
        '
        Me.tvwServerReports.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tvwServerReports.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwServerReports.HideSelection = False
        Me.tvwServerReports.Indent = 31
        Me.tvwServerReports.ItemHeight = 20
        Me.tvwServerReports.Location = New System.Drawing.Point(20, 10)
        Me.tvwServerReports.Name = "tvwServerReports"
        Me.tvwServerReports.Size = New System.Drawing.Size(341, 290)
        Me.tvwServerReports.TabIndex = 9
        '
        'ServerNameColumn
        '
        Me.ServerNameColumn.HeaderText = "Column2"
        Me.ServerNameColumn.Name = "DataGridViewTextBoxColumn2"
        Me.ServerNameColumn.ReadOnly = True
        '
        'fraServerReport
        '
        Me.fraServerReport.BackColor = System.Drawing.SystemColors.Control
        Me.fraServerReport.Controls.Add(Me.grdServers)
        Me.fraServerReport.Controls.Add(Me.tvwServerReports)
        Me.fraServerReport.Controls.Add(Me.cmdDomainList1)
        Me.fraServerReport.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraServerReport.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraServerReport.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraServerReport.Location = New System.Drawing.Point(1, 83)
        Me.fraServerReport.Name = "fraServerReport"
        Me.fraServerReport.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraServerReport.Size = New System.Drawing.Size(610, 315)
        Me.fraServerReport.TabIndex = 139
        '
        'grdServers
        '
        Me.grdServers.AllowUserToAddRows = False
        Me.grdServers.AllowUserToDeleteRows = False
        DataGridViewCellStyle24.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grdServers.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle24
        Me.grdServers.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.grdServers.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.grdServers.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ServerStatusColumn, Me.ServerNameColumn})
        DataGridViewCellStyle25.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle25.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle25.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle25.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle25.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle25.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle25.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdServers.DefaultCellStyle = DataGridViewCellStyle25
        Me.grdServers.Location = New System.Drawing.Point(360, 10)
        Me.grdServers.MultiSelect = False
        Me.grdServers.Name = "grdServers"
        Me.grdServers.ReadOnly = True
        Me.grdServers.RowHeadersVisible = False
        DataGridViewCellStyle26.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grdServers.RowsDefaultCellStyle = DataGridViewCellStyle26
        Me.grdServers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdServers.Size = New System.Drawing.Size(245, 269)
        Me.grdServers.TabIndex = 10
        '
        'ServerStatusColumn
        '
        Me.ServerStatusColumn.HeaderText = "Column1"
        Me.ServerStatusColumn.Name = "DataGridViewTextBoxColumn1"
        Me.ServerStatusColumn.ReadOnly = True
        '
        'ServerReportLabel
        '
        Me.ServerReportLabel.AutoSize = True
        Me.ServerReportLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ServerReportLabel.Location = New System.Drawing.Point(41, 128)
        Me.ServerReportLabel.Name = "lbltoaddress"
        Me.ServerReportLabel.Size = New System.Drawing.Size(65, 13)
        Me.ServerReportLabel.TabIndex = 119
        Me.ServerReportLabel.Text = "To Address:"
        '
        'ChkPrint
        '
        Me.ChkPrint.AutoSize = True
        Me.ChkPrint.BackColor = System.Drawing.SystemColors.Control
        Me.ChkPrint.Cursor = System.Windows.Forms.Cursors.Default
        Me.ChkPrint.Enabled = False
        Me.ChkPrint.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkPrint.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ChkPrint.Location = New System.Drawing.Point(18, 176)
        Me.ChkPrint.Name = "ChkPrint"
        Me.ChkPrint.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ChkPrint.Size = New System.Drawing.Size(48, 17)
        Me.ChkPrint.TabIndex = 26
        Me.ChkPrint.Text = "Print"
        Me.ChkPrint.UseVisualStyleBackColor = False
        Me.ChkPrint.Visible = False
        '
        'ChkExport
        '
        Me.ChkExport.AutoSize = True
        Me.ChkExport.BackColor = System.Drawing.SystemColors.Control
        Me.ChkExport.Cursor = System.Windows.Forms.Cursors.Default
        Me.ChkExport.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkExport.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ChkExport.Location = New System.Drawing.Point(18, 49)
        Me.ChkExport.Name = "ChkExport"
        Me.ChkExport.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ChkExport.Size = New System.Drawing.Size(58, 17)
        Me.ChkExport.TabIndex = 17
        Me.ChkExport.Text = "Export"
        Me.ChkExport.UseVisualStyleBackColor = False
        '
        'cboPrinters
        '
        Me.cboPrinters.BackColor = System.Drawing.SystemColors.Window
        Me.cboPrinters.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboPrinters.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPrinters.Enabled = False
        Me.cboPrinters.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPrinters.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboPrinters.Items.AddRange(New Object() {"HTML", "XML", "MDB", "CSV"})
        Me.cboPrinters.Location = New System.Drawing.Point(113, 196)
        Me.cboPrinters.Name = "cboPrinters"
        Me.cboPrinters.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboPrinters.Size = New System.Drawing.Size(263, 21)
        Me.cboPrinters.TabIndex = 28
        Me.cboPrinters.Visible = False
        '
        'txtExportPath
        '
        Me.txtExportPath.AcceptsReturn = True
        Me.txtExportPath.BackColor = System.Drawing.SystemColors.Window
        Me.txtExportPath.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtExportPath.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtExportPath.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtExportPath.Location = New System.Drawing.Point(116, 74)
        Me.txtExportPath.MaxLength = 0
        Me.txtExportPath.Name = "txtExportPath"
        Me.txtExportPath.ReadOnly = True
        Me.txtExportPath.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtExportPath.Size = New System.Drawing.Size(263, 21)
        Me.txtExportPath.TabIndex = 18
        '
        'CmdBrowse
        '
        Me.CmdBrowse.BackColor = System.Drawing.SystemColors.Control
        Me.CmdBrowse.Cursor = System.Windows.Forms.Cursors.Default
        Me.CmdBrowse.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdBrowse.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CmdBrowse.Location = New System.Drawing.Point(388, 74)
        Me.CmdBrowse.Name = "CmdBrowse"
        Me.CmdBrowse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CmdBrowse.Size = New System.Drawing.Size(28, 21)
        Me.CmdBrowse.TabIndex = 19
        Me.CmdBrowse.Text = "..."
        Me.CmdBrowse.UseVisualStyleBackColor = True
        '
        'lblPrinter
        '
        Me.lblPrinter.AutoSize = True
        Me.lblPrinter.BackColor = System.Drawing.SystemColors.Control
        Me.lblPrinter.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPrinter.Enabled = False
        Me.lblPrinter.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPrinter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPrinter.Location = New System.Drawing.Point(34, 201)
        Me.lblPrinter.Name = "lblPrinter"
        Me.lblPrinter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPrinter.Size = New System.Drawing.Size(76, 13)
        Me.lblPrinter.TabIndex = 27
        Me.lblPrinter.Text = "Printer Name: "
        Me.lblPrinter.Visible = False
        '
        'fraExportSettings
        '
        Me.fraExportSettings.BackColor = System.Drawing.SystemColors.Control
        Me.fraExportSettings.Controls.Add(Me.StatusLabel)
        Me.fraExportSettings.Controls.Add(Me.TaskComboBox)
        Me.fraExportSettings.Controls.Add(Me.ScheduleLabel)
        Me.fraExportSettings.Controls.Add(Me.DescriptionBox)
        Me.fraExportSettings.Controls.Add(Me.BrowseButton)
        Me.fraExportSettings.Controls.Add(Me.RemoveButton)
        Me.fraExportSettings.Controls.Add(Me.EnableCheckBox)
        Me.fraExportSettings.Controls.Add(Me.IntervalComboBox)
        Me.fraExportSettings.Controls.Add(Me.HintLabel)
        Me.fraExportSettings.Controls.Add(Me.ServerReportLabel)
        Me.fraExportSettings.Controls.Add(Me.ActiveCheckBox)
        Me.fraExportSettings.Controls.Add(Me.ChkPrint)
        Me.fraExportSettings.Controls.Add(Me.ChkExport)
        Me.fraExportSettings.Controls.Add(Me.cboPrinters)
        Me.fraExportSettings.Controls.Add(Me.txtExportPath)
        Me.fraExportSettings.Controls.Add(Me.CmdBrowse)
        Me.fraExportSettings.Controls.Add(Me.lblPrinter)
        Me.fraExportSettings.Controls.Add(Me.lblExportPath)
        Me.fraExportSettings.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraExportSettings.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraExportSettings.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraExportSettings.Location = New System.Drawing.Point(1, 83)
        Me.fraExportSettings.Name = "fraExportSettings"
        Me.fraExportSettings.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraExportSettings.Size = New System.Drawing.Size(610, 315)
        Me.fraExportSettings.TabIndex = 141
        '
        'lblExportPath
        '
        Me.lblExportPath.AutoSize = True
        Me.lblExportPath.BackColor = System.Drawing.SystemColors.Control
        Me.lblExportPath.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblExportPath.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExportPath.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblExportPath.Location = New System.Drawing.Point(41, 75)
        Me.lblExportPath.Name = "lblExportPath"
        Me.lblExportPath.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblExportPath.Size = New System.Drawing.Size(74, 13)
        Me.lblExportPath.TabIndex = 117
        Me.lblExportPath.Text = "Export Path : "
        Me.lblExportPath.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblEvery
        '
        Me.lblEvery.AutoSize = True
        Me.lblEvery.BackColor = System.Drawing.Color.Transparent
        Me.lblEvery.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblEvery.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEvery.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblEvery.Location = New System.Drawing.Point(16, 30)
        Me.lblEvery.Name = "lblEvery"
        Me.lblEvery.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblEvery.Size = New System.Drawing.Size(35, 13)
        Me.lblEvery.TabIndex = 106
        Me.lblEvery.Text = "&Every"
        '
        'fraUserListSelection
        '
        Me.fraUserListSelection.BackColor = System.Drawing.SystemColors.Control
        Me.fraUserListSelection.Controls.Add(Me.UpButton)
        Me.fraUserListSelection.Controls.Add(Me.UserCountLabel)
        Me.fraUserListSelection.Controls.Add(Me.AccountCountLabel)
        Me.fraUserListSelection.Controls.Add(Me.GroupCountLabel)
        Me.fraUserListSelection.Controls.Add(Me.InfoButton)
        Me.fraUserListSelection.Controls.Add(Me.ReportTypeComboBox)
        Me.fraUserListSelection.Controls.Add(Me.AddServerButton)
        Me.fraUserListSelection.Controls.Add(Me.RemoveServerButton)
        Me.fraUserListSelection.Controls.Add(Me.ApplyButton)
        Me.fraUserListSelection.Controls.Add(Me.ReportTitleTextBox)
        Me.fraUserListSelection.Controls.Add(Me.cmdAddAccntToList)
        Me.fraUserListSelection.Controls.Add(Me.cmdRemoveAccntFromList)
        Me.fraUserListSelection.Controls.Add(Me.txtPermissionsReportTitle1)
        Me.fraUserListSelection.Controls.Add(Me.lvwSelectedAccounts)
        Me.fraUserListSelection.Controls.Add(Me.lvwAccountsList)
        Me.fraUserListSelection.Controls.Add(Me.Label26)
        Me.fraUserListSelection.Controls.Add(Me.Label23)
        Me.fraUserListSelection.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraUserListSelection.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraUserListSelection.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraUserListSelection.Location = New System.Drawing.Point(1, 83)
        Me.fraUserListSelection.Name = "fraUserListSelection"
        Me.fraUserListSelection.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraUserListSelection.Size = New System.Drawing.Size(610, 315)
        Me.fraUserListSelection.TabIndex = 154
        '
        'UpButton
        '
        Me.UpButton.AutoSize = True
        Me.UpButton.BackColor = System.Drawing.SystemColors.Control
        Me.UpButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.UpButton.FlatAppearance.BorderSize = 0
        Me.UpButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.UpButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.UpButton.Image = CType(resources.GetObject("cmdInfotip.Image"), System.Drawing.Image)
        Me.UpButton.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.UpButton.Location = New System.Drawing.Point(439, 84)
        Me.UpButton.Name = "cmdInfotip"
        Me.UpButton.Size = New System.Drawing.Size(22, 22)
        Me.UpButton.TabIndex = 172
        Me.UpButton.UseVisualStyleBackColor = False
        '
        'UserCountLabel
        '
        Me.UserCountLabel.AutoSize = True
        Me.UserCountLabel.Location = New System.Drawing.Point(92, 58)
        Me.UserCountLabel.Name = "Label22"
        Me.UserCountLabel.Size = New System.Drawing.Size(154, 14)
        Me.UserCountLabel.TabIndex = 171
        Me.UserCountLabel.Text = "Accounts from domain\server:"
        '
        'AccountCountLabel
        '
        Me.AccountCountLabel.AutoSize = True
        Me.AccountCountLabel.Location = New System.Drawing.Point(125, 25)
        Me.AccountCountLabel.Name = "Label28"
        Me.AccountCountLabel.Size = New System.Drawing.Size(109, 14)
        Me.AccountCountLabel.TabIndex = 170
        Me.AccountCountLabel.Text = "Enter account name :"
        '
        'GroupCountLabel
        '
        Me.GroupCountLabel.AutoSize = True
        Me.GroupCountLabel.Location = New System.Drawing.Point(21, 88)
        Me.GroupCountLabel.Name = "lblSpecifyAccountName"
        Me.GroupCountLabel.Size = New System.Drawing.Size(228, 14)
        Me.GroupCountLabel.TabIndex = 169
        Me.GroupCountLabel.Text = "Accounts from Scan Profiles (Users/Groups):"
        '
        'InfoButton
        '
        Me.InfoButton.Location = New System.Drawing.Point(516, 170)
        Me.InfoButton.Name = "cmdReset"
        Me.InfoButton.Size = New System.Drawing.Size(90, 23)
        Me.InfoButton.TabIndex = 168
        Me.InfoButton.Text = "Re&set"
        Me.InfoButton.UseVisualStyleBackColor = True
        '
        'ReportTypeComboBox
        '
        Me.ReportTypeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ReportTypeComboBox.FormattingEnabled = True
        Me.ReportTypeComboBox.Location = New System.Drawing.Point(252, 83)
        Me.ReportTypeComboBox.Name = "cboSavedUserProfiiles"
        Me.ReportTypeComboBox.Size = New System.Drawing.Size(181, 22)
        Me.ReportTypeComboBox.TabIndex = 158
        '
        'AddServerButton
        '
        Me.AddServerButton.Location = New System.Drawing.Point(252, 54)
        Me.AddServerButton.Name = "cmdBrowseAccounts"
        Me.AddServerButton.Size = New System.Drawing.Size(181, 23)
        Me.AddServerButton.TabIndex = 153
        Me.AddServerButton.Text = "B&rowse and Select"
        Me.AddServerButton.UseVisualStyleBackColor = True
        '
        'RemoveServerButton
        '
        Me.RemoveServerButton.AutoSize = True
        Me.RemoveServerButton.BackColor = System.Drawing.SystemColors.Control
        Me.RemoveServerButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.RemoveServerButton.FlatAppearance.BorderSize = 0
        Me.RemoveServerButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.RemoveServerButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RemoveServerButton.Image = CType(resources.GetObject("cmdInfoHelp.Image"), System.Drawing.Image)
        Me.RemoveServerButton.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.RemoveServerButton.Location = New System.Drawing.Point(531, 23)
        Me.RemoveServerButton.Name = "cmdInfoHelp"
        Me.RemoveServerButton.Size = New System.Drawing.Size(22, 22)
        Me.RemoveServerButton.TabIndex = 152
        Me.RemoveServerButton.UseVisualStyleBackColor = False
        '
        'ReportTitleTextBox
        '
        Me.ReportTitleTextBox.Location = New System.Drawing.Point(252, 23)
        Me.ReportTitleTextBox.Name = "txtSpecifyAccountName"
        Me.ReportTitleTextBox.Size = New System.Drawing.Size(181, 20)
        Me.ReportTitleTextBox.TabIndex = 150
        '
        'cmdAddAccntToList
        '
        Me.cmdAddAccntToList.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddAccntToList.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddAccntToList.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddAccntToList.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddAccntToList.Location = New System.Drawing.Point(597, 158)
        Me.cmdAddAccntToList.Name = "cmdAddAccntToList"
        Me.cmdAddAccntToList.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddAccntToList.Size = New System.Drawing.Size(10, 10)
        Me.cmdAddAccntToList.TabIndex = 59
        Me.cmdAddAccntToList.Text = "Ad&d ->"
        Me.cmdAddAccntToList.UseVisualStyleBackColor = False
        Me.cmdAddAccntToList.Visible = False
        '
        'cmdRemoveAccntFromList
        '
        Me.cmdRemoveAccntFromList.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemoveAccntFromList.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemoveAccntFromList.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemoveAccntFromList.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemoveAccntFromList.Location = New System.Drawing.Point(514, 135)
        Me.cmdRemoveAccntFromList.Name = "cmdRemoveAccntFromList"
        Me.cmdRemoveAccntFromList.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemoveAccntFromList.Size = New System.Drawing.Size(91, 23)
        Me.cmdRemoveAccntFromList.TabIndex = 61
        Me.cmdRemoveAccntFromList.Text = "Re&move"
        Me.cmdRemoveAccntFromList.UseVisualStyleBackColor = True
        '
        'txtPermissionsReportTitle1
        '
        Me.txtPermissionsReportTitle1.AcceptsReturn = True
        Me.txtPermissionsReportTitle1.BackColor = System.Drawing.SystemColors.Control
        Me.txtPermissionsReportTitle1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPermissionsReportTitle1.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPermissionsReportTitle1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPermissionsReportTitle1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPermissionsReportTitle1.Location = New System.Drawing.Point(97, 4)
        Me.txtPermissionsReportTitle1.MaxLength = 0
        Me.txtPermissionsReportTitle1.Name = "txtPermissionsReportTitle1"
        Me.txtPermissionsReportTitle1.ReadOnly = True
        Me.txtPermissionsReportTitle1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPermissionsReportTitle1.Size = New System.Drawing.Size(503, 14)
        Me.txtPermissionsReportTitle1.TabIndex = 132
        Me.txtPermissionsReportTitle1.TabStop = False
        '
        'lvwSelectedAccounts
        '
        Me.lvwSelectedAccounts.BackColor = System.Drawing.SystemColors.Window
        Me.lvwSelectedAccounts.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwSelectedAccounts.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lvwSelectedAccounts.LabelEdit = True
        Me.lvwSelectedAccounts.Location = New System.Drawing.Point(24, 126)
        Me.lvwSelectedAccounts.Name = "lvwSelectedAccounts"
        Me.lvwSelectedAccounts.Size = New System.Drawing.Size(490, 177)
        Me.lvwSelectedAccounts.TabIndex = 60
        Me.lvwSelectedAccounts.UseCompatibleStateImageBehavior = False
        '
        'lvwAccountsList
        '
        Me.lvwAccountsList.BackColor = System.Drawing.SystemColors.Window
        Me.lvwAccountsList.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwAccountsList.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lvwAccountsList.LabelEdit = True
        Me.lvwAccountsList.Location = New System.Drawing.Point(302, 119)
        Me.lvwAccountsList.Name = "lvwAccountsList"
        Me.lvwAccountsList.Size = New System.Drawing.Size(10, 10)
        Me.lvwAccountsList.TabIndex = 58
        Me.lvwAccountsList.UseCompatibleStateImageBehavior = False
        Me.lvwAccountsList.Visible = False
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.BackColor = System.Drawing.SystemColors.Control
        Me.Label26.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label26.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label26.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label26.Location = New System.Drawing.Point(20, 4)
        Me.Label26.Name = "Label26"
        Me.Label26.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label26.Size = New System.Drawing.Size(74, 13)
        Me.Label26.TabIndex = 141
        Me.Label26.Text = "Report Name:"
        '
        'Label23
        '
        Me.Label23.BackColor = System.Drawing.SystemColors.Control
        Me.Label23.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label23.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label23.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label23.Location = New System.Drawing.Point(21, 108)
        Me.Label23.Name = "Label23"
        Me.Label23.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label23.Size = New System.Drawing.Size(207, 15)
        Me.Label23.TabIndex = 135
        Me.Label23.Text = "Selected Accounts"
        '
        'UDDay
        '
        Me.UDDay.Cursor = System.Windows.Forms.Cursors.Default
        Me.UDDay.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UDDay.Location = New System.Drawing.Point(50, 28)
        Me.UDDay.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.UDDay.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.UDDay.Name = "UDDay"
        Me.UDDay.Size = New System.Drawing.Size(64, 21)
        Me.UDDay.TabIndex = 34
        Me.UDDay.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'ExecuteButton
        '
        Me.ExecuteButton.Image = CType(resources.GetObject("cmdAddDomain.Image"), System.Drawing.Image)
        Me.ExecuteButton.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ExecuteButton.Location = New System.Drawing.Point(335, 43)
        Me.ExecuteButton.Name = "cmdAddDomain"
        Me.ExecuteButton.Size = New System.Drawing.Size(103, 25)
        Me.ExecuteButton.TabIndex = 157
        Me.ExecuteButton.Text = "Add Domains"
        Me.ExecuteButton.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ExecuteButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ExecuteButton.UseVisualStyleBackColor = True
        '
        'ReportTreeView
        '
        Me.ReportTreeView.CheckBoxes = True
        Me.ReportTreeView.Location = New System.Drawing.Point(47, 43)
        Me.ReportTreeView.Name = "tvwUserListServers"
        Me.ReportTreeView.Size = New System.Drawing.Size(282, 115)
        Me.ReportTreeView.TabIndex = 156
        '
        'StatusLabel2
        '
        Me.StatusLabel2.AutoSize = True
        Me.StatusLabel2.Location = New System.Drawing.Point(44, 240)
        Me.StatusLabel2.Name = "Label20"
        Me.StatusLabel2.Size = New System.Drawing.Size(70, 14)
        Me.StatusLabel2.TabIndex = 155
        Me.StatusLabel2.Text = "Profile Name:"
        '
        'DailyOptionRadio
        '
        Me.DailyOptionRadio.AutoSize = True
        Me.DailyOptionRadio.Location = New System.Drawing.Point(24, 216)
        Me.DailyOptionRadio.Name = "optProfUserGroup"
        Me.DailyOptionRadio.Size = New System.Drawing.Size(210, 18)
        Me.DailyOptionRadio.TabIndex = 151
        Me.DailyOptionRadio.TabStop = True
        Me.DailyOptionRadio.Text = "Select a Scan Profile (Users / Groups)"
        Me.DailyOptionRadio.UseVisualStyleBackColor = True
        '
        'FrequencyComboBox
        '
        Me.FrequencyComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.FrequencyComboBox.FormattingEnabled = True
        Me.FrequencyComboBox.Location = New System.Drawing.Point(122, 237)
        Me.FrequencyComboBox.Name = "cboSavedAccProfile"
        Me.FrequencyComboBox.Size = New System.Drawing.Size(213, 22)
        Me.FrequencyComboBox.TabIndex = 152
        '
        'Picture1
        '
        Me.Picture1.BackColor = System.Drawing.Color.White
        Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Picture1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Picture1.Image = CType(resources.GetObject("Picture1.Image"), System.Drawing.Image)
        Me.Picture1.Location = New System.Drawing.Point(574, 28)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(32, 32)
        Me.Picture1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.Picture1.TabIndex = 92
        Me.Picture1.TabStop = False
        '
        'ImgListTvw
        '
        Me.ImgListTvw.ImageStream = CType(resources.GetObject("ImgListTvw.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgListTvw.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ImgListTvw.Images.SetKeyName(0, "SiteConnector")
        Me.ImgListTvw.Images.SetKeyName(1, "Contact")
        Me.ImgListTvw.Images.SetKeyName(2, "Mailbox")
        Me.ImgListTvw.Images.SetKeyName(3, "MEGroup")
        Me.ImgListTvw.Images.SetKeyName(4, "Report")
        Me.ImgListTvw.Images.SetKeyName(5, "unchecked")
        Me.ImgListTvw.Images.SetKeyName(6, "checked")
        Me.ImgListTvw.Images.SetKeyName(7, "Favorites")
        Me.ImgListTvw.Images.SetKeyName(8, "PrivateIS")
        Me.ImgListTvw.Images.SetKeyName(9, "PublicIS")
        Me.ImgListTvw.Images.SetKeyName(10, "SA")
        Me.ImgListTvw.Images.SetKeyName(11, "MTA")
        Me.ImgListTvw.Images.SetKeyName(12, "Organization")
        Me.ImgListTvw.Images.SetKeyName(13, "Connections")
        Me.ImgListTvw.Images.SetKeyName(14, "Connector")
        Me.ImgListTvw.Images.SetKeyName(15, "CR")
        Me.ImgListTvw.Images.SetKeyName(16, "DL")
        Me.ImgListTvw.Images.SetKeyName(17, "MB")
        Me.ImgListTvw.Images.SetKeyName(18, "Newsfeed")
        Me.ImgListTvw.Images.SetKeyName(19, "PF")
        Me.ImgListTvw.Images.SetKeyName(20, "Protocols")
        Me.ImgListTvw.Images.SetKeyName(21, "Recipients")
        Me.ImgListTvw.Images.SetKeyName(22, "Server")
        Me.ImgListTvw.Images.SetKeyName(23, "Servers")
        Me.ImgListTvw.Images.SetKeyName(24, "Site")
        Me.ImgListTvw.Images.SetKeyName(25, "Configuration")
        '
        'fraServerSelForUserList
        '
        Me.fraServerSelForUserList.BackColor = System.Drawing.SystemColors.Control
        Me.fraServerSelForUserList.Controls.Add(Me.ExecuteButton)
        Me.fraServerSelForUserList.Controls.Add(Me.ReportTreeView)
        Me.fraServerSelForUserList.Controls.Add(Me.StatusLabel2)
        Me.fraServerSelForUserList.Controls.Add(Me.AddButton)
        Me.fraServerSelForUserList.Controls.Add(Me.RefreshButton)
        Me.fraServerSelForUserList.Controls.Add(Me.FrequencyComboBox)
        Me.fraServerSelForUserList.Controls.Add(Me.DailyOptionRadio)
        Me.fraServerSelForUserList.Controls.Add(Me.UnitLabel)
        Me.fraServerSelForUserList.Controls.Add(Me.EditButton)
        Me.fraServerSelForUserList.Controls.Add(Me.DeleteButton)
        Me.fraServerSelForUserList.Controls.Add(Me.IntervalComboBox2)
        Me.fraServerSelForUserList.Controls.Add(Me.WeeklyOptionRadio)
        Me.fraServerSelForUserList.Controls.Add(Me.MonthlyOptionRadio)
        Me.fraServerSelForUserList.Controls.Add(Me.txtPermissionsReportTitle0)
        Me.fraServerSelForUserList.Controls.Add(Me.Label27)
        Me.fraServerSelForUserList.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraServerSelForUserList.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraServerSelForUserList.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraServerSelForUserList.Location = New System.Drawing.Point(1, 83)
        Me.fraServerSelForUserList.Name = "fraServerSelForUserList"
        Me.fraServerSelForUserList.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraServerSelForUserList.Size = New System.Drawing.Size(610, 315)
        Me.fraServerSelForUserList.TabIndex = 153
        '
        'UnitLabel
        '
        Me.UnitLabel.AutoSize = True
        Me.UnitLabel.Location = New System.Drawing.Point(44, 196)
        Me.UnitLabel.Name = "lblProfileName"
        Me.UnitLabel.Size = New System.Drawing.Size(70, 14)
        Me.UnitLabel.TabIndex = 150
        Me.UnitLabel.Text = "Profile Name:"
        '
        'IntervalComboBox2
        '
        Me.IntervalComboBox2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.IntervalComboBox2.FormattingEnabled = True
        Me.IntervalComboBox2.Location = New System.Drawing.Point(122, 193)
        Me.IntervalComboBox2.Name = "cboSavedProfiles"
        Me.IntervalComboBox2.Size = New System.Drawing.Size(210, 22)
        Me.IntervalComboBox2.TabIndex = 145
        '
        'WeeklyOptionRadio
        '
        Me.WeeklyOptionRadio.AutoSize = True
        Me.WeeklyOptionRadio.Location = New System.Drawing.Point(23, 169)
        Me.WeeklyOptionRadio.Name = "optSelectScanProfile"
        Me.WeeklyOptionRadio.Size = New System.Drawing.Size(188, 18)
        Me.WeeklyOptionRadio.TabIndex = 144
        Me.WeeklyOptionRadio.Text = "S&elect a Scan Profile (Computers)"
        Me.WeeklyOptionRadio.UseVisualStyleBackColor = True
        '
        'MonthlyOptionRadio
        '
        Me.MonthlyOptionRadio.AutoSize = True
        Me.MonthlyOptionRadio.Checked = True
        Me.MonthlyOptionRadio.Location = New System.Drawing.Point(24, 23)
        Me.MonthlyOptionRadio.Name = "optSelectServer"
        Me.MonthlyOptionRadio.Size = New System.Drawing.Size(100, 18)
        Me.MonthlyOptionRadio.TabIndex = 143
        Me.MonthlyOptionRadio.TabStop = True
        Me.MonthlyOptionRadio.Text = "&Select a Server"
        Me.MonthlyOptionRadio.UseVisualStyleBackColor = True
        '
        'txtPermissionsReportTitle0
        '
        Me.txtPermissionsReportTitle0.AcceptsReturn = True
        Me.txtPermissionsReportTitle0.BackColor = System.Drawing.SystemColors.Control
        Me.txtPermissionsReportTitle0.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPermissionsReportTitle0.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPermissionsReportTitle0.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPermissionsReportTitle0.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPermissionsReportTitle0.Location = New System.Drawing.Point(90, 4)
        Me.txtPermissionsReportTitle0.MaxLength = 0
        Me.txtPermissionsReportTitle0.Name = "txtPermissionsReportTitle0"
        Me.txtPermissionsReportTitle0.ReadOnly = True
        Me.txtPermissionsReportTitle0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPermissionsReportTitle0.Size = New System.Drawing.Size(435, 13)
        Me.txtPermissionsReportTitle0.TabIndex = 129
        Me.txtPermissionsReportTitle0.TabStop = False
        '
        'Label27
        '
        Me.Label27.BackColor = System.Drawing.SystemColors.Control
        Me.Label27.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label27.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label27.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label27.Location = New System.Drawing.Point(20, 4)
        Me.Label27.Name = "Label27"
        Me.Label27.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label27.Size = New System.Drawing.Size(97, 21)
        Me.Label27.TabIndex = 142
        Me.Label27.Text = "Report Name:"
        '
        'lblDescription
        '
        Me.lblDescription.BackColor = System.Drawing.Color.Transparent
        Me.lblDescription.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDescription.Location = New System.Drawing.Point(19, 23)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDescription.Size = New System.Drawing.Size(551, 56)
        Me.lblDescription.TabIndex = 80
        Me.lblDescription.Text = "Descriptive text"
        '
        'lblAction
        '
        Me.lblAction.AutoSize = True
        Me.lblAction.BackColor = System.Drawing.Color.Transparent
        Me.lblAction.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblAction.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAction.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblAction.Location = New System.Drawing.Point(106, 4)
        Me.lblAction.Name = "lblAction"
        Me.lblAction.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblAction.Size = New System.Drawing.Size(102, 16)
        Me.lblAction.TabIndex = 79
        Me.lblAction.Text = "Select &Report: "
        '
        'lblInfo
        '
        Me.lblInfo.AutoSize = True
        Me.lblInfo.BackColor = System.Drawing.Color.Transparent
        Me.lblInfo.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblInfo.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInfo.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblInfo.Location = New System.Drawing.Point(6, 4)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblInfo.Size = New System.Drawing.Size(102, 16)
        Me.lblInfo.TabIndex = 78
        Me.lblInfo.Text = "Select &Report: "
        '
        'cboReports
        '
        Me.cboReports.BackColor = System.Drawing.SystemColors.Window
        Me.cboReports.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboReports.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboReports.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboReports.Location = New System.Drawing.Point(49, 352)
        Me.cboReports.Name = "cboReports"
        Me.cboReports.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboReports.Size = New System.Drawing.Size(10, 21)
        Me.cboReports.TabIndex = 152
        Me.cboReports.Text = "Combo1"
        Me.cboReports.Visible = False
        '
        'Frame3
        '
        Me.Frame3.BackColor = System.Drawing.SystemColors.Control
        Me.Frame3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame3.Location = New System.Drawing.Point(1, 81)
        Me.Frame3.Name = "Frame3"
        Me.Frame3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame3.Size = New System.Drawing.Size(614, 2)
        Me.Frame3.TabIndex = 149
        Me.Frame3.TabStop = False
        '
        'FraBottomsep
        '
        Me.FraBottomsep.BackColor = System.Drawing.SystemColors.Control
        Me.FraBottomsep.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FraBottomsep.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FraBottomsep.Location = New System.Drawing.Point(1, 403)
        Me.FraBottomsep.Name = "FraBottomsep"
        Me.FraBottomsep.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FraBottomsep.Size = New System.Drawing.Size(614, 2)
        Me.FraBottomsep.TabIndex = 150
        Me.FraBottomsep.TabStop = False
        '
        'fraBanner
        '
        Me.fraBanner.BackColor = System.Drawing.Color.White
        Me.fraBanner.Controls.Add(Me.Picture1)
        Me.fraBanner.Controls.Add(Me.lblDescription)
        Me.fraBanner.Controls.Add(Me.lblAction)
        Me.fraBanner.Controls.Add(Me.lblInfo)
        Me.fraBanner.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraBanner.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraBanner.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraBanner.Location = New System.Drawing.Point(1, 1)
        Me.fraBanner.Name = "fraBanner"
        Me.fraBanner.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraBanner.Size = New System.Drawing.Size(610, 87)
        Me.fraBanner.TabIndex = 147
        '
        'cmdBack
        '
        Me.cmdBack.BackColor = System.Drawing.SystemColors.Control
        Me.cmdBack.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdBack.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBack.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdBack.Location = New System.Drawing.Point(382, 407)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdBack.Size = New System.Drawing.Size(71, 23)
        Me.cmdBack.TabIndex = 143
        Me.cmdBack.Text = "&OK"
        Me.cmdBack.UseVisualStyleBackColor = True
        '
        'cmdNext
        '
        Me.cmdNext.BackColor = System.Drawing.SystemColors.Control
        Me.cmdNext.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdNext.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdNext.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdNext.Location = New System.Drawing.Point(461, 408)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdNext.Size = New System.Drawing.Size(71, 23)
        Me.cmdNext.TabIndex = 144
        Me.cmdNext.Text = "&Cancel"
        Me.cmdNext.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClose.Location = New System.Drawing.Point(538, 408)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClose.Size = New System.Drawing.Size(71, 23)
        Me.cmdClose.TabIndex = 145
        Me.cmdClose.Text = "C&lose"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'chkIncludeErrorDetails
        '
        Me.chkIncludeErrorDetails.AutoSize = True
        Me.chkIncludeErrorDetails.BackColor = System.Drawing.SystemColors.Control
        Me.chkIncludeErrorDetails.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkIncludeErrorDetails.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkIncludeErrorDetails.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkIncludeErrorDetails.Location = New System.Drawing.Point(148, 262)
        Me.chkIncludeErrorDetails.Name = "chkIncludeErrorDetails"
        Me.chkIncludeErrorDetails.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkIncludeErrorDetails.Size = New System.Drawing.Size(123, 17)
        Me.chkIncludeErrorDetails.TabIndex = 174
        Me.chkIncludeErrorDetails.Text = "Incl&ude Error Details"
        Me.chkIncludeErrorDetails.UseVisualStyleBackColor = False
        '
        'ErrorDetailsButton
        '
        Me.ErrorDetailsButton.Location = New System.Drawing.Point(447, 291)
        Me.ErrorDetailsButton.Name = "ValidationEmailDetails"
        Me.ErrorDetailsButton.Size = New System.Drawing.Size(93, 22)
        Me.ErrorDetailsButton.TabIndex = 173
        Me.ErrorDetailsButton.Text = " E-mail Se&ttings"
        Me.ErrorDetailsButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ErrorDetailsButton.UseVisualStyleBackColor = True
        '
        'DefaultOptionRadio
        '
        Me.DefaultOptionRadio.AutoSize = True
        Me.DefaultOptionRadio.Location = New System.Drawing.Point(43, 296)
        Me.DefaultOptionRadio.Name = "optSkipDataCollection"
        Me.DefaultOptionRadio.Size = New System.Drawing.Size(403, 18)
        Me.DefaultOptionRadio.TabIndex = 171
        Me.DefaultOptionRadio.Text = "Generate report only if no errors were found. Send error report through e-mail"
        Me.DefaultOptionRadio.UseVisualStyleBackColor = True
        '
        'CustomOptionRadio
        '
        Me.CustomOptionRadio.AutoSize = True
        Me.CustomOptionRadio.Checked = True
        Me.CustomOptionRadio.Location = New System.Drawing.Point(43, 279)
        Me.CustomOptionRadio.Name = "optCollectData"
        Me.CustomOptionRadio.Size = New System.Drawing.Size(228, 18)
        Me.CustomOptionRadio.TabIndex = 170
        Me.CustomOptionRadio.TabStop = True
        Me.CustomOptionRadio.Text = "Generate report ignoring any errors found"
        Me.CustomOptionRadio.UseVisualStyleBackColor = True
        '
        'chkValidateError
        '
        Me.chkValidateError.AutoSize = True
        Me.chkValidateError.BackColor = System.Drawing.SystemColors.Control
        Me.chkValidateError.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkValidateError.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkValidateError.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkValidateError.Location = New System.Drawing.Point(19, 262)
        Me.chkValidateError.Name = "chkValidateError"
        Me.chkValidateError.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkValidateError.Size = New System.Drawing.Size(116, 17)
        Me.chkValidateError.TabIndex = 169
        Me.chkValidateError.Text = "&Validate for Errors "
        Me.chkValidateError.UseVisualStyleBackColor = False
        '
        'SaveButton
        '
        Me.SaveButton.AutoSize = True
        Me.SaveButton.BackColor = System.Drawing.SystemColors.Control
        Me.SaveButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.SaveButton.FlatAppearance.BorderSize = 0
        Me.SaveButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.SaveButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SaveButton.Image = CType(resources.GetObject("cmdShareProfileInfo.Image"), System.Drawing.Image)
        Me.SaveButton.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.SaveButton.Location = New System.Drawing.Point(383, 54)
        Me.SaveButton.Name = "cmdShareProfileInfo"
        Me.SaveButton.Size = New System.Drawing.Size(22, 22)
        Me.SaveButton.TabIndex = 168
        Me.SaveButton.UseVisualStyleBackColor = False
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.BackColor = System.Drawing.SystemColors.Control
        Me.Label29.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label29.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label29.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label29.Location = New System.Drawing.Point(21, 55)
        Me.Label29.Name = "Label29"
        Me.Label29.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label29.Size = New System.Drawing.Size(111, 13)
        Me.Label29.TabIndex = 167
        Me.Label29.Text = "Scan Profile (Shares):"
        '
        'ReportFormatComboBox
        '
        Me.ReportFormatComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ReportFormatComboBox.FormattingEnabled = True
        Me.ReportFormatComboBox.Location = New System.Drawing.Point(138, 52)
        Me.ReportFormatComboBox.Name = "cboSavedShareProfiles"
        Me.ReportFormatComboBox.Size = New System.Drawing.Size(238, 22)
        Me.ReportFormatComboBox.TabIndex = 166
        '
        'ResetButton
        '
        Me.ResetButton.Location = New System.Drawing.Point(527, 141)
        Me.ResetButton.Name = "cmdRemove"
        Me.ResetButton.Size = New System.Drawing.Size(80, 23)
        Me.ResetButton.TabIndex = 143
        Me.ResetButton.Text = "Re&move"
        Me.ResetButton.UseVisualStyleBackColor = True
        '
        'chkIncludeMembership
        '
        Me.chkIncludeMembership.AutoSize = True
        Me.chkIncludeMembership.BackColor = System.Drawing.SystemColors.Control
        Me.chkIncludeMembership.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkIncludeMembership.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkIncludeMembership.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkIncludeMembership.Location = New System.Drawing.Point(18, 239)
        Me.chkIncludeMembership.Name = "chkIncludeMembership"
        Me.chkIncludeMembership.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkIncludeMembership.Size = New System.Drawing.Size(209, 17)
        Me.chkIncludeMembership.TabIndex = 142
        Me.chkIncludeMembership.Text = "Include &group membership information"
        Me.chkIncludeMembership.UseVisualStyleBackColor = False
        '
        'DtpOnce
        '
        Me.DtpOnce.CalendarFont = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DtpOnce.Location = New System.Drawing.Point(78, 23)
        Me.DtpOnce.Name = "DtpOnce"
        Me.DtpOnce.Size = New System.Drawing.Size(198, 21)
        Me.DtpOnce.TabIndex = 33
        '
        'lblScheduledTask
        '
        Me.lblScheduledTask.AutoSize = True
        Me.lblScheduledTask.BackColor = System.Drawing.Color.Transparent
        Me.lblScheduledTask.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblScheduledTask.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblScheduledTask.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblScheduledTask.Location = New System.Drawing.Point(24, 120)
        Me.lblScheduledTask.Name = "lblScheduledTask"
        Me.lblScheduledTask.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblScheduledTask.Size = New System.Drawing.Size(79, 13)
        Me.lblScheduledTask.TabIndex = 110
        Me.lblScheduledTask.Text = "&Schedule Task:"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.BackColor = System.Drawing.Color.Transparent
        Me.Label15.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label15.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label15.Location = New System.Drawing.Point(18, 26)
        Me.Label15.Name = "Label15"
        Me.Label15.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label15.Size = New System.Drawing.Size(45, 13)
        Me.Label15.TabIndex = 107
        Me.Label15.Text = "&Run on:"
        '
        'FrmScheduleInfo3
        '
        Me.FrmScheduleInfo3.BackColor = System.Drawing.SystemColors.Control
        Me.FrmScheduleInfo3.Controls.Add(Me.DtpOnce)
        Me.FrmScheduleInfo3.Controls.Add(Me.Label15)
        Me.FrmScheduleInfo3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FrmScheduleInfo3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FrmScheduleInfo3.Location = New System.Drawing.Point(24, 146)
        Me.FrmScheduleInfo3.Name = "FrmScheduleInfo3"
        Me.FrmScheduleInfo3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FrmScheduleInfo3.Size = New System.Drawing.Size(375, 97)
        Me.FrmScheduleInfo3.TabIndex = 32
        Me.FrmScheduleInfo3.TabStop = False
        Me.FrmScheduleInfo3.Visible = False
        '
        'chkIncludeSid
        '
        Me.chkIncludeSid.AutoSize = True
        Me.chkIncludeSid.BackColor = System.Drawing.SystemColors.Control
        Me.chkIncludeSid.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkIncludeSid.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkIncludeSid.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkIncludeSid.Location = New System.Drawing.Point(248, 239)
        Me.chkIncludeSid.Name = "chkIncludeSid"
        Me.chkIncludeSid.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkIncludeSid.Size = New System.Drawing.Size(81, 17)
        Me.chkIncludeSid.TabIndex = 141
        Me.chkIncludeSid.Text = "Include &SID"
        Me.chkIncludeSid.UseVisualStyleBackColor = False
        '
        'FrmScheduleInfo0
        '
        Me.FrmScheduleInfo0.BackColor = System.Drawing.SystemColors.Control
        Me.FrmScheduleInfo0.Controls.Add(Me.UDDay)
        Me.FrmScheduleInfo0.Controls.Add(Me.lblEvery)
        Me.FrmScheduleInfo0.Controls.Add(Me.lblDays)
        Me.FrmScheduleInfo0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FrmScheduleInfo0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FrmScheduleInfo0.Location = New System.Drawing.Point(24, 146)
        Me.FrmScheduleInfo0.Name = "FrmScheduleInfo0"
        Me.FrmScheduleInfo0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FrmScheduleInfo0.Size = New System.Drawing.Size(375, 97)
        Me.FrmScheduleInfo0.TabIndex = 104
        Me.FrmScheduleInfo0.TabStop = False
        Me.FrmScheduleInfo0.Text = "Schedule Task Daily"
        '
        'FrmScheduleInfo1
        '
        Me.FrmScheduleInfo1.BackColor = System.Drawing.SystemColors.Control
        Me.FrmScheduleInfo1.Controls.Add(Me.WeekIntervalUpDown)
        Me.FrmScheduleInfo1.Controls.Add(Me.chkday1)
        Me.FrmScheduleInfo1.Controls.Add(Me.chkday2)
        Me.FrmScheduleInfo1.Controls.Add(Me.chkday3)
        Me.FrmScheduleInfo1.Controls.Add(Me.chkday4)
        Me.FrmScheduleInfo1.Controls.Add(Me.chkday5)
        Me.FrmScheduleInfo1.Controls.Add(Me.chkday6)
        Me.FrmScheduleInfo1.Controls.Add(Me.chkday0)
        Me.FrmScheduleInfo1.Controls.Add(Me.Label6)
        Me.FrmScheduleInfo1.Controls.Add(Me.Label11)
        Me.FrmScheduleInfo1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FrmScheduleInfo1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FrmScheduleInfo1.Location = New System.Drawing.Point(24, 146)
        Me.FrmScheduleInfo1.Name = "FrmScheduleInfo1"
        Me.FrmScheduleInfo1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FrmScheduleInfo1.Size = New System.Drawing.Size(375, 97)
        Me.FrmScheduleInfo1.TabIndex = 101
        Me.FrmScheduleInfo1.TabStop = False
        Me.FrmScheduleInfo1.Text = "Schedule Task Weekly"
        Me.FrmScheduleInfo1.Visible = False
        '
        'FrmScheduleInfo4
        '
        Me.FrmScheduleInfo4.BackColor = System.Drawing.SystemColors.Control
        Me.FrmScheduleInfo4.Controls.Add(Me.UDMin)
        Me.FrmScheduleInfo4.Controls.Add(Me.Label12)
        Me.FrmScheduleInfo4.Controls.Add(Me.Label13)
        Me.FrmScheduleInfo4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FrmScheduleInfo4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FrmScheduleInfo4.Location = New System.Drawing.Point(24, 146)
        Me.FrmScheduleInfo4.Name = "FrmScheduleInfo4"
        Me.FrmScheduleInfo4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FrmScheduleInfo4.Size = New System.Drawing.Size(375, 97)
        Me.FrmScheduleInfo4.TabIndex = 98
        Me.FrmScheduleInfo4.TabStop = False
        Me.FrmScheduleInfo4.Text = "Schedule Task When Idle"
        Me.FrmScheduleInfo4.Visible = False
        '
        'FrmScheduleInfo2
        '
        Me.FrmScheduleInfo2.BackColor = System.Drawing.SystemColors.Control
        Me.FrmScheduleInfo2.Controls.Add(Me.UDMonthDay)
        Me.FrmScheduleInfo2.Controls.Add(Me.cmdMonths)
        Me.FrmScheduleInfo2.Controls.Add(Me.OptDay)
        Me.FrmScheduleInfo2.Controls.Add(Me.OptThe)
        Me.FrmScheduleInfo2.Controls.Add(Me.WeekOrdinalCombo)
        Me.FrmScheduleInfo2.Controls.Add(Me.cboday)
        Me.FrmScheduleInfo2.Controls.Add(Me.Label5)
        Me.FrmScheduleInfo2.Controls.Add(Me.Label7)
        Me.FrmScheduleInfo2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FrmScheduleInfo2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FrmScheduleInfo2.Location = New System.Drawing.Point(24, 146)
        Me.FrmScheduleInfo2.Name = "FrmScheduleInfo2"
        Me.FrmScheduleInfo2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FrmScheduleInfo2.Size = New System.Drawing.Size(375, 97)
        Me.FrmScheduleInfo2.TabIndex = 93
        Me.FrmScheduleInfo2.TabStop = False
        Me.FrmScheduleInfo2.Text = "Schedule Task Monthly"
        Me.FrmScheduleInfo2.Visible = False
        '
        'fraScheduleSettings
        '
        Me.fraScheduleSettings.BackColor = System.Drawing.SystemColors.Control
        Me.fraScheduleSettings.Controls.Add(Me.optGenReport0)
        Me.fraScheduleSettings.Controls.Add(Me.dtpStartTime)
        Me.fraScheduleSettings.Controls.Add(Me.Frame10)
        Me.fraScheduleSettings.Controls.Add(Me.cmdAdvanced)
        Me.fraScheduleSettings.Controls.Add(Me.TxtTaskName)
        Me.fraScheduleSettings.Controls.Add(Me.optGenReport1)
        Me.fraScheduleSettings.Controls.Add(Me.cmdSetpassword)
        Me.fraScheduleSettings.Controls.Add(Me.txtRunas)
        Me.fraScheduleSettings.Controls.Add(Me.cboScheduleTask)
        Me.fraScheduleSettings.Controls.Add(Me.lblStartTime)
        Me.fraScheduleSettings.Controls.Add(Me.Label9)
        Me.fraScheduleSettings.Controls.Add(Me.Label4)
        Me.fraScheduleSettings.Controls.Add(Me.Label3)
        Me.fraScheduleSettings.Controls.Add(Me.lblScheduledTask)
        Me.fraScheduleSettings.Controls.Add(Me.FrmScheduleInfo3)
        Me.fraScheduleSettings.Controls.Add(Me.FrmScheduleInfo0)
        Me.fraScheduleSettings.Controls.Add(Me.FrmScheduleInfo1)
        Me.fraScheduleSettings.Controls.Add(Me.FrmScheduleInfo4)
        Me.fraScheduleSettings.Controls.Add(Me.FrmScheduleInfo2)
        Me.fraScheduleSettings.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraScheduleSettings.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraScheduleSettings.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraScheduleSettings.Location = New System.Drawing.Point(1, 83)
        Me.fraScheduleSettings.Name = "fraScheduleSettings"
        Me.fraScheduleSettings.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraScheduleSettings.Size = New System.Drawing.Size(610, 315)
        Me.fraScheduleSettings.TabIndex = 142
        '
        'cmdImportFolderUNCPathFromFile
        '
        Me.cmdImportFolderUNCPathFromFile.BackColor = System.Drawing.SystemColors.Control
        Me.cmdImportFolderUNCPathFromFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdImportFolderUNCPathFromFile.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdImportFolderUNCPathFromFile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdImportFolderUNCPathFromFile.Location = New System.Drawing.Point(527, 110)
        Me.cmdImportFolderUNCPathFromFile.Name = "cmdImportFolderUNCPathFromFile"
        Me.cmdImportFolderUNCPathFromFile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdImportFolderUNCPathFromFile.Size = New System.Drawing.Size(80, 25)
        Me.cmdImportFolderUNCPathFromFile.TabIndex = 66
        Me.cmdImportFolderUNCPathFromFile.Text = "&Import"
        Me.cmdImportFolderUNCPathFromFile.UseVisualStyleBackColor = True
        '
        'fraServerSelForShareList
        '
        Me.fraServerSelForShareList.BackColor = System.Drawing.SystemColors.Control
        Me.fraServerSelForShareList.Controls.Add(Me.chkIncludeErrorDetails)
        Me.fraServerSelForShareList.Controls.Add(Me.ErrorDetailsButton)
        Me.fraServerSelForShareList.Controls.Add(Me.DefaultOptionRadio)
        Me.fraServerSelForShareList.Controls.Add(Me.CustomOptionRadio)
        Me.fraServerSelForShareList.Controls.Add(Me.chkValidateError)
        Me.fraServerSelForShareList.Controls.Add(Me.SaveButton)
        Me.fraServerSelForShareList.Controls.Add(Me.Label29)
        Me.fraServerSelForShareList.Controls.Add(Me.ReportFormatComboBox)
        Me.fraServerSelForShareList.Controls.Add(Me.ResetButton)
        Me.fraServerSelForShareList.Controls.Add(Me.chkIncludeMembership)
        Me.fraServerSelForShareList.Controls.Add(Me.chkIncludeSid)
        Me.fraServerSelForShareList.Controls.Add(Me.cmdImportFolderUNCPathFromFile)
        Me.fraServerSelForShareList.Controls.Add(Me.chkHideIdenticalPermissions)
        Me.fraServerSelForShareList.Controls.Add(Me.chkSelectAllFolders)
        Me.fraServerSelForShareList.Controls.Add(Me.txtPermissionsReportTitle2)
        Me.fraServerSelForShareList.Controls.Add(Me.cmdAddFolder)
        Me.fraServerSelForShareList.Controls.Add(Me.txtFolderPath)
        Me.fraServerSelForShareList.Controls.Add(Me.cmdEditFolderSettings)
        Me.fraServerSelForShareList.Controls.Add(Me.cmdDomainList3)
        Me.fraServerSelForShareList.Controls.Add(Me.lvwFolders)
        Me.fraServerSelForShareList.Controls.Add(Me.lblHideIdenticalPerm)
        Me.fraServerSelForShareList.Controls.Add(Me.Label25)
        Me.fraServerSelForShareList.Controls.Add(Me.Label21)
        Me.fraServerSelForShareList.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraServerSelForShareList.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraServerSelForShareList.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraServerSelForShareList.Location = New System.Drawing.Point(1, 84)
        Me.fraServerSelForShareList.Name = "fraServerSelForShareList"
        Me.fraServerSelForShareList.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraServerSelForShareList.Size = New System.Drawing.Size(608, 315)
        Me.fraServerSelForShareList.TabIndex = 156
        '
        'chkHideIdenticalPermissions
        '
        Me.chkHideIdenticalPermissions.AutoSize = True
        Me.chkHideIdenticalPermissions.BackColor = System.Drawing.SystemColors.Control
        Me.chkHideIdenticalPermissions.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkHideIdenticalPermissions.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkHideIdenticalPermissions.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkHideIdenticalPermissions.Location = New System.Drawing.Point(19, 212)
        Me.chkHideIdenticalPermissions.Name = "chkHideIdenticalPermissions"
        Me.chkHideIdenticalPermissions.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkHideIdenticalPermissions.Size = New System.Drawing.Size(15, 14)
        Me.chkHideIdenticalPermissions.TabIndex = 69
        Me.chkHideIdenticalPermissions.UseVisualStyleBackColor = False
        '
        'chkSelectAllFolders
        '
        Me.chkSelectAllFolders.BackColor = System.Drawing.SystemColors.Control
        Me.chkSelectAllFolders.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkSelectAllFolders.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSelectAllFolders.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkSelectAllFolders.Location = New System.Drawing.Point(589, 231)
        Me.chkSelectAllFolders.Name = "chkSelectAllFolders"
        Me.chkSelectAllFolders.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkSelectAllFolders.Size = New System.Drawing.Size(10, 10)
        Me.chkSelectAllFolders.TabIndex = 67
        Me.chkSelectAllFolders.Text = "&Select All"
        Me.chkSelectAllFolders.UseVisualStyleBackColor = False
        Me.chkSelectAllFolders.Visible = False
        '
        'txtPermissionsReportTitle2
        '
        Me.txtPermissionsReportTitle2.AcceptsReturn = True
        Me.txtPermissionsReportTitle2.BackColor = System.Drawing.SystemColors.Control
        Me.txtPermissionsReportTitle2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPermissionsReportTitle2.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPermissionsReportTitle2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPermissionsReportTitle2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPermissionsReportTitle2.Location = New System.Drawing.Point(97, 5)
        Me.txtPermissionsReportTitle2.MaxLength = 0
        Me.txtPermissionsReportTitle2.Name = "txtPermissionsReportTitle2"
        Me.txtPermissionsReportTitle2.ReadOnly = True
        Me.txtPermissionsReportTitle2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPermissionsReportTitle2.Size = New System.Drawing.Size(457, 13)
        Me.txtPermissionsReportTitle2.TabIndex = 139
        Me.txtPermissionsReportTitle2.TabStop = False
        '
        'cmdAddFolder
        '
        Me.cmdAddFolder.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddFolder.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddFolder.Location = New System.Drawing.Point(474, 26)
        Me.cmdAddFolder.Name = "cmdAddFolder"
        Me.cmdAddFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddFolder.Size = New System.Drawing.Size(53, 21)
        Me.cmdAddFolder.TabIndex = 63
        Me.cmdAddFolder.Text = "Ad&d"
        Me.cmdAddFolder.UseVisualStyleBackColor = True
        '
        'txtFolderPath
        '
        Me.txtFolderPath.AcceptsReturn = True
        Me.txtFolderPath.BackColor = System.Drawing.SystemColors.Window
        Me.txtFolderPath.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtFolderPath.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFolderPath.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtFolderPath.Location = New System.Drawing.Point(86, 26)
        Me.txtFolderPath.MaxLength = 0
        Me.txtFolderPath.Name = "txtFolderPath"
        Me.txtFolderPath.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtFolderPath.Size = New System.Drawing.Size(383, 21)
        Me.txtFolderPath.TabIndex = 62
        '
        'cmdEditFolderSettings
        '
        Me.cmdEditFolderSettings.BackColor = System.Drawing.SystemColors.Control
        Me.cmdEditFolderSettings.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdEditFolderSettings.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEditFolderSettings.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdEditFolderSettings.Location = New System.Drawing.Point(411, 211)
        Me.cmdEditFolderSettings.Name = "cmdEditFolderSettings"
        Me.cmdEditFolderSettings.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdEditFolderSettings.Size = New System.Drawing.Size(118, 23)
        Me.cmdEditFolderSettings.TabIndex = 70
        Me.cmdEditFolderSettings.Text = "&Edit Folder Options..."
        Me.cmdEditFolderSettings.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        Me.cmdEditFolderSettings.UseVisualStyleBackColor = True
        '
        'cmdDomainList3
        '
        Me.cmdDomainList3.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDomainList3.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDomainList3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDomainList3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDomainList3.Location = New System.Drawing.Point(527, 80)
        Me.cmdDomainList3.Name = "cmdDomainList3"
        Me.cmdDomainList3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDomainList3.Size = New System.Drawing.Size(80, 24)
        Me.cmdDomainList3.TabIndex = 65
        Me.cmdDomainList3.Text = "&Add From..."
        Me.cmdDomainList3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdDomainList3.UseVisualStyleBackColor = True
        '
        'lvwFolders
        '
        Me.lvwFolders.BackColor = System.Drawing.SystemColors.Window
        Me.lvwFolders.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwFolders.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lvwFolders.HideSelection = False
        Me.lvwFolders.LabelEdit = True
        Me.lvwFolders.Location = New System.Drawing.Point(20, 80)
        Me.lvwFolders.Name = "lvwFolders"
        Me.lvwFolders.Size = New System.Drawing.Size(505, 126)
        Me.lvwFolders.TabIndex = 64
        Me.lvwFolders.UseCompatibleStateImageBehavior = False
        '
        'lblHideIdenticalPerm
        '
        Me.lblHideIdenticalPerm.BackColor = System.Drawing.SystemColors.Control
        Me.lblHideIdenticalPerm.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblHideIdenticalPerm.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHideIdenticalPerm.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblHideIdenticalPerm.Location = New System.Drawing.Point(35, 211)
        Me.lblHideIdenticalPerm.Name = "lblHideIdenticalPerm"
        Me.lblHideIdenticalPerm.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblHideIdenticalPerm.Size = New System.Drawing.Size(359, 27)
        Me.lblHideIdenticalPerm.TabIndex = 68
        Me.lblHideIdenticalPerm.Text = "&Do not display folders that have the same permissions as the parent " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "folder"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.BackColor = System.Drawing.SystemColors.Control
        Me.Label25.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label25.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label25.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label25.Location = New System.Drawing.Point(20, 4)
        Me.Label25.Name = "Label25"
        Me.Label25.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label25.Size = New System.Drawing.Size(74, 13)
        Me.Label25.TabIndex = 140
        Me.Label25.Text = "Report Name:"
        '
        'Label21
        '
        Me.Label21.BackColor = System.Drawing.SystemColors.Control
        Me.Label21.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label21.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label21.Location = New System.Drawing.Point(21, 29)
        Me.Label21.Name = "Label21"
        Me.Label21.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label21.Size = New System.Drawing.Size(64, 16)
        Me.Label21.TabIndex = 137
        Me.Label21.Text = "UNC Path:"
        '
        'Frame12
        '
        Me.Frame12.BackColor = System.Drawing.SystemColors.Control
        Me.Frame12.Controls.Add(Me.chkGlobalGroup)
        Me.Frame12.Controls.Add(Me.chkLocalGroup)
        Me.Frame12.Controls.Add(Me.chkUser)
        Me.Frame12.Controls.Add(Me.cmdShowAccounts)
        Me.Frame12.Controls.Add(Me.ChkReportOption)
        Me.Frame12.Controls.Add(Me.Label24)
        Me.Frame12.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame12.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame12.Location = New System.Drawing.Point(11, 363)
        Me.Frame12.Name = "Frame12"
        Me.Frame12.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame12.Size = New System.Drawing.Size(15, 10)
        Me.Frame12.TabIndex = 155
        Me.Frame12.TabStop = False
        Me.Frame12.Visible = False
        '
        'chkGlobalGroup
        '
        Me.chkGlobalGroup.AutoSize = True
        Me.chkGlobalGroup.BackColor = System.Drawing.SystemColors.Control
        Me.chkGlobalGroup.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkGlobalGroup.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkGlobalGroup.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkGlobalGroup.Location = New System.Drawing.Point(264, 13)
        Me.chkGlobalGroup.Name = "chkGlobalGroup"
        Me.chkGlobalGroup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkGlobalGroup.Size = New System.Drawing.Size(87, 17)
        Me.chkGlobalGroup.TabIndex = 56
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
        Me.chkLocalGroup.Location = New System.Drawing.Point(185, 14)
        Me.chkLocalGroup.Name = "chkLocalGroup"
        Me.chkLocalGroup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkLocalGroup.Size = New System.Drawing.Size(82, 17)
        Me.chkLocalGroup.TabIndex = 55
        Me.chkLocalGroup.Text = "Local Group"
        Me.chkLocalGroup.UseVisualStyleBackColor = False
        '
        'chkUser
        '
        Me.chkUser.AutoSize = True
        Me.chkUser.BackColor = System.Drawing.SystemColors.Control
        Me.chkUser.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUser.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkUser.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUser.Location = New System.Drawing.Point(98, 14)
        Me.chkUser.Name = "chkUser"
        Me.chkUser.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUser.Size = New System.Drawing.Size(90, 17)
        Me.chkUser.TabIndex = 54
        Me.chkUser.Text = "User Account"
        Me.chkUser.UseVisualStyleBackColor = False
        '
        'cmdShowAccounts
        '
        Me.cmdShowAccounts.BackColor = System.Drawing.SystemColors.Control
        Me.cmdShowAccounts.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdShowAccounts.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdShowAccounts.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdShowAccounts.Location = New System.Drawing.Point(353, 11)
        Me.cmdShowAccounts.Name = "cmdShowAccounts"
        Me.cmdShowAccounts.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdShowAccounts.Size = New System.Drawing.Size(110, 23)
        Me.cmdShowAccounts.TabIndex = 57
        Me.cmdShowAccounts.Text = "Re&fresh Accounts"
        Me.cmdShowAccounts.UseVisualStyleBackColor = False
        '
        'ChkReportOption
        '
        Me.ChkReportOption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkReportOption.Location = New System.Drawing.Point(-1, 7)
        Me.ChkReportOption.Name = "chkUsethisEnum"
        Me.ChkReportOption.Size = New System.Drawing.Size(10, 14)
        Me.ChkReportOption.TabIndex = 149
        Me.ChkReportOption.Text = "&Use this enumeration for future use"
        Me.ChkReportOption.UseVisualStyleBackColor = False
        Me.ChkReportOption.Visible = False
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.BackColor = System.Drawing.SystemColors.Control
        Me.Label24.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label24.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label24.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label24.Location = New System.Drawing.Point(8, 14)
        Me.Label24.Name = "Label24"
        Me.Label24.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label24.Size = New System.Drawing.Size(77, 13)
        Me.Label24.TabIndex = 138
        Me.Label24.Text = "Account Type:"
        '
        'PowerExportForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(5.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(611, 433)
        Me.Controls.Add(Me.fraServerSelForShareList)
        Me.Controls.Add(Me.fraReports)
        Me.Controls.Add(Me.fraDomainReport)
        Me.Controls.Add(Me.fraReportType)
        Me.Controls.Add(Me.lblSelected)
        Me.Controls.Add(Me.fraSummary)
        Me.Controls.Add(Me.fraCriteria)
        Me.Controls.Add(Me.fraServerReport)
        Me.Controls.Add(Me.fraExportSettings)
        Me.Controls.Add(Me.fraUserListSelection)
        Me.Controls.Add(Me.fraServerSelForUserList)
        Me.Controls.Add(Me.cboReports)
        Me.Controls.Add(Me.Frame3)
        Me.Controls.Add(Me.FraBottomsep)
        Me.Controls.Add(Me.fraBanner)
        Me.Controls.Add(Me.cmdBack)
        Me.Controls.Add(Me.cmdNext)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.fraScheduleSettings)
        Me.Controls.Add(Me.Frame12)
        Me.Font = New System.Drawing.Font("Arial Narrow", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPowerExport"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Power Export"
        Me.fraReports.ResumeLayout(False)
        CType(Me.WeekIntervalUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdDomains, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraDomainReport.ResumeLayout(False)
        Me.fraReportType.ResumeLayout(False)
        CType(Me.UDMonthDay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UDMin, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdSummary, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraSummary.ResumeLayout(False)
        Me.fraSummary.PerformLayout()
        Me.fraCriteria.ResumeLayout(False)
        Me.fraCriteria.PerformLayout()
        Me.fraServerReport.ResumeLayout(False)
        CType(Me.grdServers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraExportSettings.ResumeLayout(False)
        Me.fraExportSettings.PerformLayout()
        Me.fraUserListSelection.ResumeLayout(False)
        Me.fraUserListSelection.PerformLayout()
        CType(Me.UDDay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Picture1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraServerSelForUserList.ResumeLayout(False)
        Me.fraServerSelForUserList.PerformLayout()
        Me.fraBanner.ResumeLayout(False)
        Me.fraBanner.PerformLayout()
        Me.FrmScheduleInfo3.ResumeLayout(False)
        Me.FrmScheduleInfo3.PerformLayout()
        Me.FrmScheduleInfo0.ResumeLayout(False)
        Me.FrmScheduleInfo0.PerformLayout()
        Me.FrmScheduleInfo1.ResumeLayout(False)
        Me.FrmScheduleInfo1.PerformLayout()
        Me.FrmScheduleInfo4.ResumeLayout(False)
        Me.FrmScheduleInfo4.PerformLayout()
        Me.FrmScheduleInfo2.ResumeLayout(False)
        Me.FrmScheduleInfo2.PerformLayout()
        Me.fraScheduleSettings.ResumeLayout(False)
        Me.fraScheduleSettings.PerformLayout()
        Me.fraServerSelForShareList.ResumeLayout(False)
        Me.fraServerSelForShareList.PerformLayout()
        Me.Frame12.ResumeLayout(False)
        Me.Frame12.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
End Namespace
