Namespace ReportSelection
Partial Class ReportWizardForm
	Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()>
 Private Sub InitializeComponent()
        Me._components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReportWizardForm))
        Me.HeaderPictureBox = New System.Windows.Forms.PictureBox()
        Me.CriteriaGroupBox = New System.Windows.Forms.GroupBox()
        Me.Frame2 = New System.Windows.Forms.Panel()
        Me.txtDomName = New System.Windows.Forms.TextBox()
        Me.optDom0 = New System.Windows.Forms.RadioButton()
        Me.optDom1 = New System.Windows.Forms.RadioButton()
        Me.lblName = New System.Windows.Forms.Label()
        Me.Frame3 = New System.Windows.Forms.GroupBox()
        Me.txtAcctName = New System.Windows.Forms.TextBox()
        Me.optAcctType2 = New System.Windows.Forms.RadioButton()
        Me.optAcctType1 = New System.Windows.Forms.RadioButton()
        Me.optAcctType0 = New System.Windows.Forms.RadioButton()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdRemove = New System.Windows.Forms.Button()
        Me.optInput1 = New System.Windows.Forms.RadioButton()
        Me.fraGroupsList = New System.Windows.Forms.Panel()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.tvwAccounts = New System.Windows.Forms.TreeView()
        Me.fraReportSelection = New System.Windows.Forms.Panel()
        Me.tvwBuiltinReports = New System.Windows.Forms.TreeView()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.HelpToolTip = New System.Windows.Forms.ToolTip(Me._components)
        Me.ReportButton = New System.Windows.Forms.Button()
        Me.FinishButton = New System.Windows.Forms.Button()
        Me.optInput2 = New System.Windows.Forms.RadioButton()
        Me.frCriteria2 = New System.Windows.Forms.GroupBox()
        Me.txtInput = New System.Windows.Forms.TextBox()
        Me.cboInput = New System.Windows.Forms.ComboBox()
        Me.optInput0 = New System.Windows.Forms.RadioButton()
        Me.tvwCriteria2 = New System.Windows.Forms.TreeView()
        Me.lblInput = New System.Windows.Forms.Label()
        Me.tvwCriteria1 = New System.Windows.Forms.TreeView()
        Me.fraServer = New System.Windows.Forms.Panel()
        Me.RefreshButton = New System.Windows.Forms.Button()
        Me.EnumerateButton = New System.Windows.Forms.Button()
        Me.SavedProfilesComboBox = New System.Windows.Forms.ComboBox()
        Me.optDomServers0 = New System.Windows.Forms.RadioButton()
        Me.optDomServers2 = New System.Windows.Forms.RadioButton()
        Me.optDomServers1 = New System.Windows.Forms.RadioButton()
        Me.tvwDomServers = New System.Windows.Forms.TreeView()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.ButtonsLayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.ContentLayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.FooterPictureBox = New System.Windows.Forms.PictureBox()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.DefaultOption = New System.Windows.Forms.RadioButton()
        Me.frCriteria1 = New System.Windows.Forms.GroupBox()
        Me.CriteriaOption = New System.Windows.Forms.RadioButton()
        Me.fraCriteria = New System.Windows.Forms.Panel()
        Me.FieldToolTip = New System.Windows.Forms.ToolTip(Me._components)
        CType(Me.HeaderPictureBox,System.ComponentModel.ISupportInitialize).BeginInit
        Me.CriteriaGroupBox.SuspendLayout
        Me.Frame3.SuspendLayout
        Me.fraGroupsList.SuspendLayout
        Me.fraReportSelection.SuspendLayout
        Me.frCriteria2.SuspendLayout
        Me.fraServer.SuspendLayout
        CType(Me.FooterPictureBox,System.ComponentModel.ISupportInitialize).BeginInit
        Me.frCriteria1.SuspendLayout
        Me.fraCriteria.SuspendLayout
        Me.SuspendLayout
        '
        'PictureBox1
        '
        Me.HeaderPictureBox.BackColor = System.Drawing.Color.White
        Me.HeaderPictureBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPictureBox.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPictureBox.Name = "PictureBox1"
        Me.HeaderPictureBox.Size = New System.Drawing.Size(612, 68)
        Me.HeaderPictureBox.TabIndex = 58
        Me.HeaderPictureBox.TabStop = false
        '
        'Frame_2
        '
        Me.CriteriaGroupBox.BackColor = System.Drawing.SystemColors.Control
        Me.CriteriaGroupBox.Controls.Add(Me.Frame2)
        Me.CriteriaGroupBox.Controls.Add(Me.txtDomName)
        Me.CriteriaGroupBox.Controls.Add(Me.optDom0)
        Me.CriteriaGroupBox.Controls.Add(Me.optDom1)
        Me.CriteriaGroupBox.Controls.Add(Me.lblName)
        Me.CriteriaGroupBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.CriteriaGroupBox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CriteriaGroupBox.Location = New System.Drawing.Point(8, 8)
        Me.CriteriaGroupBox.Name = "Frame_2"
        Me.CriteriaGroupBox.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CriteriaGroupBox.Size = New System.Drawing.Size(381, 61)
        Me.CriteriaGroupBox.TabIndex = 57
        Me.CriteriaGroupBox.TabStop = false
        Me.CriteriaGroupBox.Text = "Specify Domain/Server Name"
        '
        'Frame2
        '
        Me.Frame2.BackColor = System.Drawing.SystemColors.Control
        Me.Frame2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Frame2.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(134, 84)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(277, 13)
        Me.Frame2.TabIndex = 61
        '
        'txtDomName
        '
        Me.txtDomName.AcceptsReturn = true
        Me.txtDomName.BackColor = System.Drawing.SystemColors.Window
        Me.txtDomName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtDomName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtDomName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtDomName.Location = New System.Drawing.Point(136, 34)
        Me.txtDomName.MaxLength = 0
        Me.txtDomName.Name = "txtDomName"
        Me.txtDomName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDomName.Size = New System.Drawing.Size(239, 21)
        Me.txtDomName.TabIndex = 60
        '
        'optDom0
        '
        Me.optDom0.AutoSize = true
        Me.optDom0.BackColor = System.Drawing.SystemColors.Control
        Me.optDom0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDom0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.optDom0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optDom0.Location = New System.Drawing.Point(136, 16)
        Me.optDom0.Name = "optDom0"
        Me.optDom0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optDom0.Size = New System.Drawing.Size(60, 17)
        Me.optDom0.TabIndex = 58
        Me.optDom0.TabStop = true
        Me.optDom0.Text = "Doma&in"
        Me.optDom0.UseVisualStyleBackColor = false
        '
        'optDom1
        '
        Me.optDom1.AutoSize = true
        Me.optDom1.BackColor = System.Drawing.SystemColors.Control
        Me.optDom1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDom1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.optDom1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optDom1.Location = New System.Drawing.Point(238, 16)
        Me.optDom1.Name = "optDom1"
        Me.optDom1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optDom1.Size = New System.Drawing.Size(57, 17)
        Me.optDom1.TabIndex = 59
        Me.optDom1.TabStop = true
        Me.optDom1.Text = "Ser&ver"
        Me.optDom1.UseVisualStyleBackColor = false
        '
        'lblName
        '
        Me.lblName.AutoSize = true
        Me.lblName.BackColor = System.Drawing.SystemColors.Control
        Me.lblName.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblName.Location = New System.Drawing.Point(14, 34)
        Me.lblName.Name = "lblName"
        Me.lblName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblName.Size = New System.Drawing.Size(108, 13)
        Me.lblName.TabIndex = 63
        Me.lblName.Text = "Domain/Server Name"
        '
        'Frame3
        '
        Me.Frame3.BackColor = System.Drawing.SystemColors.Control
        Me.Frame3.Controls.Add(Me.txtAcctName)
        Me.Frame3.Controls.Add(Me.optAcctType2)
        Me.Frame3.Controls.Add(Me.optAcctType1)
        Me.Frame3.Controls.Add(Me.optAcctType0)
        Me.Frame3.Controls.Add(Me.Label4)
        Me.Frame3.Controls.Add(Me.Label2)
        Me.Frame3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Frame3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame3.Location = New System.Drawing.Point(8, 67)
        Me.Frame3.Name = "Frame3"
        Me.Frame3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame3.Size = New System.Drawing.Size(381, 68)
        Me.Frame3.TabIndex = 62
        Me.Frame3.TabStop = false
        Me.Frame3.Text = "Account Info."
        '
        'txtAcctName
        '
        Me.txtAcctName.AcceptsReturn = true
        Me.txtAcctName.BackColor = System.Drawing.SystemColors.Window
        Me.txtAcctName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtAcctName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtAcctName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtAcctName.Location = New System.Drawing.Point(138, 16)
        Me.txtAcctName.MaxLength = 0
        Me.txtAcctName.Name = "txtAcctName"
        Me.txtAcctName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtAcctName.Size = New System.Drawing.Size(237, 21)
        Me.txtAcctName.TabIndex = 64
        '
        'optAcctType2
        '
        Me.optAcctType2.BackColor = System.Drawing.SystemColors.Control
        Me.optAcctType2.Cursor = System.Windows.Forms.Cursors.Default
        Me.optAcctType2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.optAcctType2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optAcctType2.Location = New System.Drawing.Point(326, 44)
        Me.optAcctType2.Name = "optAcctType2"
        Me.optAcctType2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optAcctType2.Size = New System.Drawing.Size(53, 18)
        Me.optAcctType2.TabIndex = 67
        Me.optAcctType2.TabStop = true
        Me.optAcctType2.Text = "&User"
        Me.optAcctType2.UseVisualStyleBackColor = false
        Me.optAcctType2.Visible = false
        '
        'optAcctType1
        '
        Me.optAcctType1.BackColor = System.Drawing.SystemColors.Control
        Me.optAcctType1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optAcctType1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.optAcctType1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optAcctType1.Location = New System.Drawing.Point(238, 44)
        Me.optAcctType1.Name = "optAcctType1"
        Me.optAcctType1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optAcctType1.Size = New System.Drawing.Size(82, 17)
        Me.optAcctType1.TabIndex = 66
        Me.optAcctType1.TabStop = true
        Me.optAcctType1.Text = "Lo&cal Group"
        Me.optAcctType1.UseVisualStyleBackColor = false
        '
        'optAcctType0
        '
        Me.optAcctType0.BackColor = System.Drawing.SystemColors.Control
        Me.optAcctType0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optAcctType0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.optAcctType0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optAcctType0.Location = New System.Drawing.Point(136, 44)
        Me.optAcctType0.Name = "optAcctType0"
        Me.optAcctType0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optAcctType0.Size = New System.Drawing.Size(97, 18)
        Me.optAcctType0.TabIndex = 65
        Me.optAcctType0.TabStop = true
        Me.optAcctType0.Text = "Gl&obal Group"
        Me.optAcctType0.UseVisualStyleBackColor = false
        '
        'Label4
        '
        Me.Label4.AutoSize = true
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(12, 42)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(73, 13)
        Me.Label4.TabIndex = 56
        Me.Label4.Text = "Account Type"
        '
        'Label2
        '
        Me.Label2.AutoSize = true
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(12, 20)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(76, 13)
        Me.Label2.TabIndex = 55
        Me.Label2.Text = "Account Name"
        '
        'cmdRemove
        '
        Me.cmdRemove.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemove.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemove.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdRemove.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemove.Location = New System.Drawing.Point(395, 235)
        Me.cmdRemove.Name = "cmdRemove"
        Me.cmdRemove.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemove.Size = New System.Drawing.Size(67, 22)
        Me.cmdRemove.TabIndex = 70
        Me.cmdRemove.Text = "&Remove"
        Me.cmdRemove.UseVisualStyleBackColor = true
        '
        'optInput1
        '
        Me.optInput1.BackColor = System.Drawing.SystemColors.Control
        Me.optInput1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optInput1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.optInput1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optInput1.Location = New System.Drawing.Point(412, 48)
        Me.optInput1.Name = "optInput1"
        Me.optInput1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optInput1.Size = New System.Drawing.Size(97, 13)
        Me.optInput1.TabIndex = 48
        Me.optInput1.TabStop = true
        Me.optInput1.Text = "Disabled"
        Me.optInput1.UseVisualStyleBackColor = false
        '
        'fraGroupsList
        '
        Me.fraGroupsList.BackColor = System.Drawing.SystemColors.Control
        Me.fraGroupsList.Controls.Add(Me.cmdRemove)
        Me.fraGroupsList.Controls.Add(Me.CriteriaGroupBox)
        Me.fraGroupsList.Controls.Add(Me.Frame3)
        Me.fraGroupsList.Controls.Add(Me.cmdAdd)
        Me.fraGroupsList.Controls.Add(Me.tvwAccounts)
        Me.fraGroupsList.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraGroupsList.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.fraGroupsList.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraGroupsList.Location = New System.Drawing.Point(1, 70)
        Me.fraGroupsList.Name = "fraGroupsList"
        Me.fraGroupsList.Size = New System.Drawing.Size(609, 268)
        Me.fraGroupsList.TabIndex = 69
        '
        'cmdAdd
        '
        Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAdd.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAdd.Location = New System.Drawing.Point(395, 113)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAdd.Size = New System.Drawing.Size(67, 22)
        Me.cmdAdd.TabIndex = 68
        Me.cmdAdd.Text = "&Add to list"
        Me.cmdAdd.UseVisualStyleBackColor = true
        '
        'tvwAccounts
        '
        Me.tvwAccounts.CheckBoxes = true
        Me.tvwAccounts.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.tvwAccounts.HideSelection = false
        Me.tvwAccounts.Indent = 20
        Me.tvwAccounts.ItemHeight = 20
        Me.tvwAccounts.Location = New System.Drawing.Point(12, 141)
        Me.tvwAccounts.Name = "tvwAccounts"
        Me.tvwAccounts.Size = New System.Drawing.Size(381, 116)
        Me.tvwAccounts.TabIndex = 69
        '
        'fraReportSelection
        '
        Me.fraReportSelection.BackColor = System.Drawing.SystemColors.Control
        Me.fraReportSelection.Controls.Add(Me.tvwBuiltinReports)
        Me.fraReportSelection.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraReportSelection.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.fraReportSelection.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraReportSelection.Location = New System.Drawing.Point(1, 70)
        Me.fraReportSelection.Name = "fraReportSelection"
        Me.fraReportSelection.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraReportSelection.Size = New System.Drawing.Size(609, 268)
        Me.fraReportSelection.TabIndex = 71
        Me.fraReportSelection.Text = "Domains/Servers: "
        '
        'tvwBuiltinReports
        '
        Me.tvwBuiltinReports.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.tvwBuiltinReports.HideSelection = false
        Me.tvwBuiltinReports.Indent = 24
        Me.tvwBuiltinReports.ItemHeight = 20
        Me.tvwBuiltinReports.Location = New System.Drawing.Point(16, 8)
        Me.tvwBuiltinReports.Name = "tvwBuiltinReports"
        Me.tvwBuiltinReports.Size = New System.Drawing.Size(589, 249)
        Me.tvwBuiltinReports.TabIndex = 21
        '
        'lblInfo
        '
        Me.lblInfo.BackColor = System.Drawing.Color.White
        Me.lblInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblInfo.Location = New System.Drawing.Point(0, -3)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(68, 22)
        Me.lblInfo.TabIndex = 70
        Me.lblInfo.Text = "Step 2 of 3"
        Me.lblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'newprofile
        '
        Me.ReportButton.Image = CType(resources.GetObject("newprofile.Image"),System.Drawing.Image)
        Me.ReportButton.Location = New System.Drawing.Point(423, 149)
        Me.ReportButton.Name = "newprofile"
        Me.ReportButton.Size = New System.Drawing.Size(30, 22)
        Me.ReportButton.TabIndex = 24
        Me.HelpToolTip.SetToolTip(Me.ReportButton, "New Profile")
        Me.ReportButton.UseVisualStyleBackColor = true
        Me.ReportButton.Visible = false
        '
        'editprofile
        '
        Me.FinishButton.Image = CType(resources.GetObject("editprofile.Image"),System.Drawing.Image)
        Me.FinishButton.Location = New System.Drawing.Point(459, 149)
        Me.FinishButton.Name = "editprofile"
        Me.FinishButton.Size = New System.Drawing.Size(30, 22)
        Me.FinishButton.TabIndex = 23
        Me.HelpToolTip.SetToolTip(Me.FinishButton, "Edit Profile")
        Me.FinishButton.UseVisualStyleBackColor = true
        Me.FinishButton.Visible = false
        '
        'optInput2
        '
        Me.optInput2.BackColor = System.Drawing.SystemColors.Control
        Me.optInput2.Cursor = System.Windows.Forms.Cursors.Default
        Me.optInput2.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.optInput2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optInput2.Location = New System.Drawing.Point(412, 72)
        Me.optInput2.Name = "optInput2"
        Me.optInput2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optInput2.Size = New System.Drawing.Size(97, 13)
        Me.optInput2.TabIndex = 49
        Me.optInput2.TabStop = true
        Me.optInput2.Text = "All"
        Me.optInput2.UseVisualStyleBackColor = false
        '
        'frCriteria2
        '
        Me.frCriteria2.BackColor = System.Drawing.SystemColors.Control
        Me.frCriteria2.Controls.Add(Me.optInput2)
        Me.frCriteria2.Controls.Add(Me.optInput1)
        Me.frCriteria2.Controls.Add(Me.txtInput)
        Me.frCriteria2.Controls.Add(Me.cboInput)
        Me.frCriteria2.Controls.Add(Me.optInput0)
        Me.frCriteria2.Controls.Add(Me.tvwCriteria2)
        Me.frCriteria2.Controls.Add(Me.lblInput)
        Me.frCriteria2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.frCriteria2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frCriteria2.Location = New System.Drawing.Point(302, 4)
        Me.frCriteria2.Name = "frCriteria2"
        Me.frCriteria2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frCriteria2.Size = New System.Drawing.Size(264, 252)
        Me.frCriteria2.TabIndex = 44
        Me.frCriteria2.TabStop = false
        Me.frCriteria2.Text = "Input Settings"
        '
        'txtInput
        '
        Me.txtInput.AcceptsReturn = true
        Me.txtInput.BackColor = System.Drawing.SystemColors.Window
        Me.txtInput.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtInput.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.txtInput.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtInput.Location = New System.Drawing.Point(412, 147)
        Me.txtInput.MaxLength = 0
        Me.txtInput.Name = "txtInput"
        Me.txtInput.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtInput.Size = New System.Drawing.Size(121, 20)
        Me.txtInput.TabIndex = 47
        Me.txtInput.Text = "Text1"
        Me.txtInput.Visible = false
        '
        'cboInput
        '
        Me.cboInput.BackColor = System.Drawing.SystemColors.Window
        Me.cboInput.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInput.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cboInput.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboInput.Location = New System.Drawing.Point(409, 192)
        Me.cboInput.Name = "cboInput"
        Me.cboInput.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboInput.Size = New System.Drawing.Size(129, 22)
        Me.cboInput.TabIndex = 46
        Me.cboInput.Visible = false
        '
        'optInput0
        '
        Me.optInput0.BackColor = System.Drawing.SystemColors.Control
        Me.optInput0.Checked = true
        Me.optInput0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optInput0.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.optInput0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optInput0.Location = New System.Drawing.Point(412, 24)
        Me.optInput0.Name = "optInput0"
        Me.optInput0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optInput0.Size = New System.Drawing.Size(97, 13)
        Me.optInput0.TabIndex = 45
        Me.optInput0.TabStop = true
        Me.optInput0.Text = "Enabled"
        Me.optInput0.UseVisualStyleBackColor = false
        '
        'tvwCriteria2
        '
        Me.tvwCriteria2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tvwCriteria2.CheckBoxes = true
        Me.tvwCriteria2.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.tvwCriteria2.Indent = 20
        Me.tvwCriteria2.ItemHeight = 20
        Me.tvwCriteria2.Location = New System.Drawing.Point(12, 16)
        Me.tvwCriteria2.Name = "tvwCriteria2"
        Me.tvwCriteria2.Size = New System.Drawing.Size(245, 226)
        Me.tvwCriteria2.TabIndex = 50
        '
        'lblInput
        '
        Me.lblInput.AutoSize = true
        Me.lblInput.BackColor = System.Drawing.SystemColors.Control
        Me.lblInput.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblInput.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblInput.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblInput.Location = New System.Drawing.Point(348, 147)
        Me.lblInput.Name = "lblInput"
        Me.lblInput.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblInput.Size = New System.Drawing.Size(58, 14)
        Me.lblInput.TabIndex = 51
        Me.lblInput.Text = "&Path         :"
        Me.lblInput.Visible = false
        '
        'tvwCriteria1
        '
        Me.tvwCriteria1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tvwCriteria1.CheckBoxes = true
        Me.tvwCriteria1.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.tvwCriteria1.Indent = 20
        Me.tvwCriteria1.ItemHeight = 20
        Me.tvwCriteria1.Location = New System.Drawing.Point(12, 16)
        Me.tvwCriteria1.Name = "tvwCriteria1"
        Me.tvwCriteria1.Size = New System.Drawing.Size(265, 226)
        Me.tvwCriteria1.TabIndex = 53
        '
        'fraServer
        '
        Me.fraServer.BackColor = System.Drawing.SystemColors.Control
        Me.fraServer.Controls.Add(Me.RefreshButton)
        Me.fraServer.Controls.Add(Me.EnumerateButton)
        Me.fraServer.Controls.Add(Me.ReportButton)
        Me.fraServer.Controls.Add(Me.FinishButton)
        Me.fraServer.Controls.Add(Me.SavedProfilesComboBox)
        Me.fraServer.Controls.Add(Me.optDomServers0)
        Me.fraServer.Controls.Add(Me.optDomServers2)
        Me.fraServer.Controls.Add(Me.optDomServers1)
        Me.fraServer.Controls.Add(Me.tvwDomServers)
        Me.fraServer.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraServer.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.fraServer.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraServer.Location = New System.Drawing.Point(1, 70)
        Me.fraServer.Name = "fraServer"
        Me.fraServer.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraServer.Size = New System.Drawing.Size(609, 268)
        Me.fraServer.TabIndex = 67
        Me.fraServer.Text = "Domains/Servers: "
        '
        'cmdInfo
        '
        Me.RefreshButton.BackColor = System.Drawing.Color.Transparent
        Me.RefreshButton.Image = CType(resources.GetObject("cmdInfo.Image"),System.Drawing.Image)
        Me.RefreshButton.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.RefreshButton.Location = New System.Drawing.Point(319, 235)
        Me.RefreshButton.Name = "cmdInfo"
        Me.RefreshButton.Size = New System.Drawing.Size(27, 23)
        Me.RefreshButton.TabIndex = 106
        Me.RefreshButton.UseVisualStyleBackColor = false
        '
        'tsAdDomain
        '
        Me.EnumerateButton.Image = CType(resources.GetObject("tsAdDomain.Image"),System.Drawing.Image)
        Me.EnumerateButton.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.EnumerateButton.Location = New System.Drawing.Point(156, 42)
        Me.EnumerateButton.Name = "tsAdDomain"
        Me.EnumerateButton.Size = New System.Drawing.Size(102, 23)
        Me.EnumerateButton.TabIndex = 104
        Me.EnumerateButton.Text = "Add Domains"
        Me.EnumerateButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.EnumerateButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.EnumerateButton.UseVisualStyleBackColor = true
        Me.EnumerateButton.Visible = false
        '
        'cboProfilelist
        '
        Me.SavedProfilesComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SavedProfilesComboBox.FormattingEnabled = true
        Me.SavedProfilesComboBox.Location = New System.Drawing.Point(128, 235)
        Me.SavedProfilesComboBox.Name = "cboProfilelist"
        Me.SavedProfilesComboBox.Size = New System.Drawing.Size(181, 22)
        Me.SavedProfilesComboBox.TabIndex = 22
        '
        'optDomServers0
        '
        Me.optDomServers0.BackColor = System.Drawing.SystemColors.Control
        Me.optDomServers0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDomServers0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.optDomServers0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optDomServers0.Location = New System.Drawing.Point(7, 5)
        Me.optDomServers0.Name = "optDomServers0"
        Me.optDomServers0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optDomServers0.Size = New System.Drawing.Size(105, 21)
        Me.optDomServers0.TabIndex = 20
        Me.optDomServers0.TabStop = true
        Me.optDomServers0.Text = "&All Domains"
        Me.optDomServers0.UseVisualStyleBackColor = false
        '
        'optDomServers2
        '
        Me.optDomServers2.AutoSize = true
        Me.optDomServers2.BackColor = System.Drawing.SystemColors.Control
        Me.optDomServers2.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDomServers2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.optDomServers2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optDomServers2.Location = New System.Drawing.Point(7, 236)
        Me.optDomServers2.Name = "optDomServers2"
        Me.optDomServers2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optDomServers2.Size = New System.Drawing.Size(120, 17)
        Me.optDomServers2.TabIndex = 18
        Me.optDomServers2.TabStop = true
        Me.optDomServers2.Text = "Select Scan Profile: "
        Me.optDomServers2.UseVisualStyleBackColor = false
        '
        'optDomServers1
        '
        Me.optDomServers1.AutoSize = true
        Me.optDomServers1.BackColor = System.Drawing.SystemColors.Control
        Me.optDomServers1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDomServers1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.optDomServers1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optDomServers1.Location = New System.Drawing.Point(7, 34)
        Me.optDomServers1.Name = "optDomServers1"
        Me.optDomServers1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optDomServers1.Size = New System.Drawing.Size(130, 17)
        Me.optDomServers1.TabIndex = 17
        Me.optDomServers1.TabStop = true
        Me.optDomServers1.Text = "Servers in the Domain"
        Me.optDomServers1.UseVisualStyleBackColor = false
        '
        'tvwDomServers
        '
        Me.tvwDomServers.CheckBoxes = true
        Me.tvwDomServers.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.tvwDomServers.Indent = 24
        Me.tvwDomServers.ItemHeight = 20
        Me.tvwDomServers.Location = New System.Drawing.Point(25, 67)
        Me.tvwDomServers.Name = "tvwDomServers"
        Me.tvwDomServers.Size = New System.Drawing.Size(233, 159)
        Me.tvwDomServers.TabIndex = 21
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClose.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClose.Location = New System.Drawing.Point(525, 342)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClose.Size = New System.Drawing.Size(73, 25)
        Me.cmdClose.TabIndex = 66
        Me.cmdClose.Text = "C&lose"
        Me.cmdClose.UseVisualStyleBackColor = true
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(367, 342)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(73, 25)
        Me.cmdOK.TabIndex = 65
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = true
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(446, 342)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(73, 25)
        Me.cmdCancel.TabIndex = 64
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = true
        '
        'Sep2
        '
        Me.ButtonsLayoutPanel.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.OutsetPartial
        Me.ButtonsLayoutPanel.ColumnCount = 1
        Me.ButtonsLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.ButtonsLayoutPanel.Location = New System.Drawing.Point(-3, 337)
        Me.ButtonsLayoutPanel.Name = "Sep2"
        Me.ButtonsLayoutPanel.RowCount = 1
        Me.ButtonsLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.ButtonsLayoutPanel.Size = New System.Drawing.Size(617, 3)
        Me.ButtonsLayoutPanel.TabIndex = 63
        '
        'Sep1
        '
        Me.ContentLayoutPanel.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.OutsetPartial
        Me.ContentLayoutPanel.ColumnCount = 1
        Me.ContentLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.ContentLayoutPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ContentLayoutPanel.Location = New System.Drawing.Point(0, 68)
        Me.ContentLayoutPanel.Name = "Sep1"
        Me.ContentLayoutPanel.RowCount = 1
        Me.ContentLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50!))
        Me.ContentLayoutPanel.Size = New System.Drawing.Size(612, 3)
        Me.ContentLayoutPanel.TabIndex = 62
        '
        'PictureBox2
        '
        Me.FooterPictureBox.BackColor = System.Drawing.Color.White
        Me.FooterPictureBox.Image = CType(resources.GetObject("PictureBox2.Image"),System.Drawing.Image)
        Me.FooterPictureBox.Location = New System.Drawing.Point(553, 19)
        Me.FooterPictureBox.Name = "PictureBox2"
        Me.FooterPictureBox.Size = New System.Drawing.Size(41, 37)
        Me.FooterPictureBox.TabIndex = 61
        Me.FooterPictureBox.TabStop = false
        '
        'lblDescription
        '
        Me.lblDescription.BackColor = System.Drawing.Color.White
        Me.lblDescription.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblDescription.Location = New System.Drawing.Point(23, 17)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(518, 47)
        Me.lblDescription.TabIndex = 60
        Me.lblDescription.Text = "Label2"
        '
        'lblBanner
        '
        Me.TitleLabel.BackColor = System.Drawing.Color.White
        Me.TitleLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.TitleLabel.Location = New System.Drawing.Point(72, -3)
        Me.TitleLabel.Name = "lblBanner"
        Me.TitleLabel.Size = New System.Drawing.Size(410, 23)
        Me.TitleLabel.TabIndex = 59
        Me.TitleLabel.Text = "Label1"
        Me.TitleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'optAllGrp
        '
        Me.DefaultOption.AutoSize = true
        Me.DefaultOption.BackColor = System.Drawing.SystemColors.Window
        Me.DefaultOption.Location = New System.Drawing.Point(23, 48)
        Me.DefaultOption.Name = "optAllGrp"
        Me.DefaultOption.Size = New System.Drawing.Size(72, 17)
        Me.DefaultOption.TabIndex = 57
        Me.DefaultOption.Text = "All groups"
        Me.DefaultOption.UseVisualStyleBackColor = false
        '
        'frCriteria1
        '
        Me.frCriteria1.BackColor = System.Drawing.SystemColors.Control
        Me.frCriteria1.Controls.Add(Me.DefaultOption)
        Me.frCriteria1.Controls.Add(Me.CriteriaOption)
        Me.frCriteria1.Controls.Add(Me.tvwCriteria1)
        Me.frCriteria1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.frCriteria1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frCriteria1.Location = New System.Drawing.Point(4, 4)
        Me.frCriteria1.Name = "frCriteria1"
        Me.frCriteria1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frCriteria1.Size = New System.Drawing.Size(281, 252)
        Me.frCriteria1.TabIndex = 52
        Me.frCriteria1.TabStop = false
        Me.frCriteria1.Text = "Frame2"
        '
        'optAdminGrp
        '
        Me.CriteriaOption.AutoSize = true
        Me.CriteriaOption.BackColor = System.Drawing.SystemColors.Window
        Me.CriteriaOption.Checked = true
        Me.CriteriaOption.Location = New System.Drawing.Point(23, 25)
        Me.CriteriaOption.Name = "optAdminGrp"
        Me.CriteriaOption.Size = New System.Drawing.Size(94, 17)
        Me.CriteriaOption.TabIndex = 56
        Me.CriteriaOption.TabStop = true
        Me.CriteriaOption.Text = "Administrators"
        Me.CriteriaOption.UseVisualStyleBackColor = false
        '
        'fraCriteria
        '
        Me.fraCriteria.BackColor = System.Drawing.SystemColors.Control
        Me.fraCriteria.Controls.Add(Me.frCriteria1)
        Me.fraCriteria.Controls.Add(Me.frCriteria2)
        Me.fraCriteria.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraCriteria.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.fraCriteria.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraCriteria.Location = New System.Drawing.Point(1, 70)
        Me.fraCriteria.Name = "fraCriteria"
        Me.fraCriteria.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraCriteria.Size = New System.Drawing.Size(609, 268)
        Me.fraCriteria.TabIndex = 68
        Me.fraCriteria.Text = "Select the criteria"
        '
        'frmBRWizard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(612, 371)
        Me.Controls.Add(Me.fraServer)
        Me.Controls.Add(Me.fraCriteria)
        Me.Controls.Add(Me.fraReportSelection)
        Me.Controls.Add(Me.fraGroupsList)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.ButtonsLayoutPanel)
        Me.Controls.Add(Me.ContentLayoutPanel)
        Me.Controls.Add(Me.FooterPictureBox)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.TitleLabel)
        Me.Controls.Add(Me.HeaderPictureBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = false
        Me.MinimizeBox = false
        Me.Name = "frmBRWizard"
        Me.ShowInTaskbar = false
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmBRWizard"
        CType(Me.HeaderPictureBox,System.ComponentModel.ISupportInitialize).EndInit
        Me.CriteriaGroupBox.ResumeLayout(false)
        Me.CriteriaGroupBox.PerformLayout
        Me.Frame3.ResumeLayout(false)
        Me.Frame3.PerformLayout
        Me.fraGroupsList.ResumeLayout(false)
        Me.fraReportSelection.ResumeLayout(false)
        Me.frCriteria2.ResumeLayout(false)
        Me.frCriteria2.PerformLayout
        Me.fraServer.ResumeLayout(false)
        Me.fraServer.PerformLayout
        CType(Me.FooterPictureBox,System.ComponentModel.ISupportInitialize).EndInit
        Me.frCriteria1.ResumeLayout(false)
        Me.frCriteria1.PerformLayout
        Me.fraCriteria.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub
#End Region 
End Class
End Namespace
