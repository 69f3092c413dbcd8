Namespace ARKWE
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmEnterpriseWithShares
	Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
	Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		Try
			If Disposing Then
				If Not _components Is Nothing Then
					_components.Dispose()
				End If
			End If
		Finally
			MyBase.Dispose(Disposing)
		End Try
	End Sub
	'Required by the Windows Form Designer
	Private _components As System.ComponentModel.IContainer
	Public WithEvents optScanOption1 As System.Windows.Forms.RadioButton
	Public WithEvents cboScanProfiles As System.Windows.Forms.ComboBox
	Public WithEvents tvwEnterprise As System.Windows.Forms.TreeView
	Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdEditProfile As System.Windows.Forms.Button
	Public WithEvents cmdNewProfile As System.Windows.Forms.Button
	Public WithEvents optScanOption0 As System.Windows.Forms.RadioButton
	Public WithEvents Frame2 As System.Windows.Forms.GroupBox
	Public WithEvents cmdApplyTo As System.Windows.Forms.Button
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents FraSeparator As System.Windows.Forms.GroupBox
	Public WithEvents tvwSelected As System.Windows.Forms.TreeView
	Friend WithEvents AddDomainsButton As System.Windows.Forms.ToolStripButton
	Friend WithEvents tsbmnuScanProfile As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents tvwApplyToReports As System.Windows.Forms.TreeView
	Public WithEvents lblDescription As System.Windows.Forms.Label
	Public WithEvents addstrip As System.Windows.Forms.ToolStrip
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me._components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEnterpriseWithShares))
		Me.optScanOption1 = New System.Windows.Forms.RadioButton
		Me.cboScanProfiles = New System.Windows.Forms.ComboBox
		Me.tvwEnterprise = New System.Windows.Forms.TreeView
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me._components)
		Me.cmdEditProfile = New System.Windows.Forms.Button
		Me.cmdNewProfile = New System.Windows.Forms.Button
		Me.optScanOption0 = New System.Windows.Forms.RadioButton
		Me.Frame2 = New System.Windows.Forms.GroupBox
		Me.cmdApplyTo = New System.Windows.Forms.Button
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.cmdOK = New System.Windows.Forms.Button
		Me.FraSeparator = New System.Windows.Forms.GroupBox
		Me.tvwSelected = New System.Windows.Forms.TreeView
		Me.AddDomainsButton = New System.Windows.Forms.ToolStripButton
		Me.tsbmnuScanProfile = New System.Windows.Forms.ToolStripMenuItem
		Me.tvwApplyToReports = New System.Windows.Forms.TreeView
		Me.lblDescription = New System.Windows.Forms.Label
		Me.addstrip = New System.Windows.Forms.ToolStrip
		Me.addstrip.SuspendLayout()
		Me.SuspendLayout()
		'
		'optScanOption1
		'
		Me.optScanOption1.BackColor = System.Drawing.SystemColors.Control
		Me.optScanOption1.Cursor = System.Windows.Forms.Cursors.Default
		Me.optScanOption1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.optScanOption1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.optScanOption1.Location = New System.Drawing.Point(2, 360)
		Me.optScanOption1.Name = "optScanOption1"
		Me.optScanOption1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.optScanOption1.Size = New System.Drawing.Size(18, 10)
		Me.optScanOption1.TabIndex = 18
		Me.optScanOption1.Text = "Select Scan &Profile:"
		Me.optScanOption1.UseVisualStyleBackColor = False
		Me.optScanOption1.Visible = False
		'
		'cboScanProfiles
		'
		Me.cboScanProfiles.BackColor = System.Drawing.SystemColors.Window
		Me.cboScanProfiles.Cursor = System.Windows.Forms.Cursors.Default
		Me.cboScanProfiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboScanProfiles.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cboScanProfiles.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cboScanProfiles.Location = New System.Drawing.Point(120, 356)
		Me.cboScanProfiles.Name = "cboScanProfiles"
		Me.cboScanProfiles.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cboScanProfiles.Size = New System.Drawing.Size(10, 21)
		Me.cboScanProfiles.TabIndex = 19
		Me.cboScanProfiles.Visible = False
		'
		'tvwEnterprise
		'
		Me.tvwEnterprise.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvwEnterprise.Indent = 20
		Me.tvwEnterprise.ItemHeight = 20
		Me.tvwEnterprise.Location = New System.Drawing.Point(2, 61)
		Me.tvwEnterprise.Name = "tvwEnterprise"
		Me.tvwEnterprise.Size = New System.Drawing.Size(440, 280)
		Me.tvwEnterprise.TabIndex = 17
		'
		'cmdEditProfile
		'
		Me.cmdEditProfile.BackColor = System.Drawing.SystemColors.Control
		Me.cmdEditProfile.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdEditProfile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdEditProfile.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdEditProfile.Image = CType(resources.GetObject("cmdEditProfile.Image"), System.Drawing.Image)
		Me.cmdEditProfile.Location = New System.Drawing.Point(139, 368)
		Me.cmdEditProfile.Name = "cmdEditProfile"
		Me.cmdEditProfile.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdEditProfile.Size = New System.Drawing.Size(10, 10)
		Me.cmdEditProfile.TabIndex = 21
		Me.cmdEditProfile.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.ToolTip1.SetToolTip(Me.cmdEditProfile, "Edit Profile")
		Me.cmdEditProfile.UseVisualStyleBackColor = False
		Me.cmdEditProfile.Visible = False
		'
		'cmdNewProfile
		'
		Me.cmdNewProfile.BackColor = System.Drawing.SystemColors.Control
		Me.cmdNewProfile.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdNewProfile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdNewProfile.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdNewProfile.Image = CType(resources.GetObject("cmdNewProfile.Image"), System.Drawing.Image)
		Me.cmdNewProfile.Location = New System.Drawing.Point(109, 368)
		Me.cmdNewProfile.Name = "cmdNewProfile"
		Me.cmdNewProfile.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdNewProfile.Size = New System.Drawing.Size(10, 10)
		Me.cmdNewProfile.TabIndex = 20
		Me.cmdNewProfile.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me.ToolTip1.SetToolTip(Me.cmdNewProfile, "New Profile")
		Me.cmdNewProfile.UseVisualStyleBackColor = False
		Me.cmdNewProfile.Visible = False
		'
		'optScanOption0
		'
		Me.optScanOption0.BackColor = System.Drawing.SystemColors.Control
		Me.optScanOption0.Checked = True
		Me.optScanOption0.Cursor = System.Windows.Forms.Cursors.Default
		Me.optScanOption0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.optScanOption0.ForeColor = System.Drawing.SystemColors.ControlText
		Me.optScanOption0.Location = New System.Drawing.Point(22, 366)
		Me.optScanOption0.Name = "optScanOption0"
		Me.optScanOption0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.optScanOption0.Size = New System.Drawing.Size(111, 10)
		Me.optScanOption0.TabIndex = 16
		Me.optScanOption0.TabStop = True
		Me.optScanOption0.Text = "&Select Domain/Server"
		Me.optScanOption0.UseVisualStyleBackColor = False
		Me.optScanOption0.Visible = False
		'
		'Frame2
		'
		Me.Frame2.BackColor = System.Drawing.SystemColors.Control
		Me.Frame2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame2.Location = New System.Drawing.Point(-2, 35)
		Me.Frame2.Name = "Frame2"
		Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame2.Size = New System.Drawing.Size(443, 2)
		Me.Frame2.TabIndex = 29
		Me.Frame2.TabStop = False
		'
		'cmdApplyTo
		'
		Me.cmdApplyTo.BackColor = System.Drawing.SystemColors.Control
		Me.cmdApplyTo.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdApplyTo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdApplyTo.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdApplyTo.Location = New System.Drawing.Point(2, 368)
		Me.cmdApplyTo.Name = "cmdApplyTo"
		Me.cmdApplyTo.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdApplyTo.Size = New System.Drawing.Size(10, 10)
		Me.cmdApplyTo.TabIndex = 22
		Me.cmdApplyTo.Text = "&Apply to Reports..."
		Me.cmdApplyTo.UseVisualStyleBackColor = True
		Me.cmdApplyTo.Visible = False
		'
		'cmdCancel
		'
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Location = New System.Drawing.Point(367, 354)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCancel.Size = New System.Drawing.Size(71, 23)
		Me.cmdCancel.TabIndex = 24
		Me.cmdCancel.Text = "&Cancel"
		Me.cmdCancel.UseVisualStyleBackColor = True
		'
		'cmdOK
		'
		Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
		Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdOK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdOK.Location = New System.Drawing.Point(292, 354)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdOK.Size = New System.Drawing.Size(71, 23)
		Me.cmdOK.TabIndex = 23
		Me.cmdOK.Text = "&OK"
		Me.cmdOK.UseVisualStyleBackColor = True
		'
		'FraSeparator
		'
		Me.FraSeparator.BackColor = System.Drawing.SystemColors.Control
		Me.FraSeparator.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FraSeparator.ForeColor = System.Drawing.SystemColors.ControlText
		Me.FraSeparator.Location = New System.Drawing.Point(-1, 347)
		Me.FraSeparator.Name = "FraSeparator"
		Me.FraSeparator.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.FraSeparator.Size = New System.Drawing.Size(450, 2)
		Me.FraSeparator.TabIndex = 25
		Me.FraSeparator.TabStop = False
		'
		'tvwSelected
		'
		Me.tvwSelected.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvwSelected.Indent = 20
		Me.tvwSelected.ItemHeight = 20
		Me.tvwSelected.Location = New System.Drawing.Point(5, 122)
		Me.tvwSelected.Name = "tvwSelected"
		Me.tvwSelected.Size = New System.Drawing.Size(333, 171)
		Me.tvwSelected.TabIndex = 26
		Me.tvwSelected.Visible = False
		'
		'AddDomainsButton
		'
		Me.AddDomainsButton.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
		Me.AddDomainsButton.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.AddDomainsButton.Name = "ToolStripButton1"
		Me.AddDomainsButton.Size = New System.Drawing.Size(99, 20)
		Me.AddDomainsButton.Text = "&Add Domains"
		'
		'tsbmnuScanProfile
		'
		Me.tsbmnuScanProfile.Name = "tsbmnuScanProfile"
		Me.tsbmnuScanProfile.Text = "Scan &Profile"
		'
		'tvwApplyToReports
		'
		Me.tvwApplyToReports.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvwApplyToReports.Indent = 24
		Me.tvwApplyToReports.Location = New System.Drawing.Point(5, 122)
		Me.tvwApplyToReports.Name = "tvwApplyToReports"
		Me.tvwApplyToReports.Size = New System.Drawing.Size(329, 177)
		Me.tvwApplyToReports.TabIndex = 27
		Me.tvwApplyToReports.Visible = False
		'
		'lblDescription
		'
		Me.lblDescription.BackColor = System.Drawing.SystemColors.Window
		Me.lblDescription.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblDescription.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblDescription.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblDescription.Location = New System.Drawing.Point(-1, 0)
		Me.lblDescription.Name = "lblDescription"
		Me.lblDescription.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblDescription.Size = New System.Drawing.Size(443, 30)
		Me.lblDescription.TabIndex = 28
		Me.lblDescription.Text = resources.GetString("lblDescription.Text")
		'
		'addstrip
		'
		Me.addstrip.AutoSize = False
		Me.addstrip.CanOverflow = False
		Me.addstrip.Dock = System.Windows.Forms.DockStyle.None
		Me.addstrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddDomainsButton, Me.tsbmnuScanProfile})
		Me.addstrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
		Me.addstrip.Location = New System.Drawing.Point(343, 39)
		Me.addstrip.Name = "addstrip"
		Me.addstrip.Size = New System.Drawing.Size(93, 19)
		Me.addstrip.TabIndex = 30
		Me.addstrip.Text = "ToolStrip1"
		'
		'frmEnterpriseWithShares
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(444, 381)
		Me.Controls.Add(Me.optScanOption1)
		Me.Controls.Add(Me.cboScanProfiles)
		Me.Controls.Add(Me.tvwEnterprise)
		Me.Controls.Add(Me.cmdEditProfile)
		Me.Controls.Add(Me.cmdNewProfile)
		Me.Controls.Add(Me.optScanOption0)
		Me.Controls.Add(Me.Frame2)
		Me.Controls.Add(Me.cmdApplyTo)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdOK)
		Me.Controls.Add(Me.FraSeparator)
		Me.Controls.Add(Me.tvwSelected)
		Me.Controls.Add(Me.tvwApplyToReports)
		Me.Controls.Add(Me.lblDescription)
		Me.Controls.Add(Me.addstrip)
		Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmEnterpriseWithShares"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Tag = "enterprise"
		Me.Text = "Select Shares "
		Me.addstrip.ResumeLayout(False)
		Me.addstrip.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
#End Region

#Region "Constants"
	Private Const HelpKey As String = "ARKWE-Main-frmEnterpriseWithShare"
	Private Const ApplyToHint As String = "Select one or more domains. Click on the Apply To button in order to apply the same list of domains for all the selected Reports."
	Private Const ScanScopeHint As String = "To generate the report for all servers in a domain, select the domain, or select a set of servers to restrict the domain scan. Or you may select a Scan Profile."
	Private Const ServerSelectionHint As String = "Select a server to view available users and groups."
	Private Const SharedFolderDescription As String = "View and select Shares and Folders available from computers displayed below."
#End Region

#Region "Variables"
	Private _formActivated As Boolean
	Private _isRightButtonDown As Boolean
	Private _selectingShares As Boolean
	Private _applyToMode As Boolean
	Private _profileChanging As Boolean
	Private _checkedNodeCount As Short
	Private _domainTrustAcknowledged As Boolean
	Private _domainTrustPending As Boolean
	Public gobjReportInfo As SearchInfo
	Private _allowDomainSelection As Boolean
	Private _dirty As Boolean
	Private _hostInputOption As ReportSelection.AppConstants.HostInputOption2
	Private _scanProfileName As String
	Private _hostInputSource As ReportSelection.AppConstants.ScanProfileType2
	Public colSharedFoldersInfo As Microsoft.VisualBasic.Collection
	Private _initialized As Boolean = False
	Private _searchInfo As SearchInfo = New SearchInfo
	Private _currentDomain As String = String.Empty
	Private _currentServer As String = String.Empty
	Private _suppressEvents As Boolean = False
	Private _currentSharedFolderInfo As ARKWECommon.SharedFolderInfo
	Private _sharesListView As System.Windows.Forms.ListView
#End Region
End Class
End Namespace
