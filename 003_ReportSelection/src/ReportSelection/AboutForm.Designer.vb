Namespace ReportSelection
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class AboutForm
    Inherits System.Windows.Forms.Form
	
	#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		Try
			If Disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(Disposing)
		End Try
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
    Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents txtApplicationFolder As System.Windows.Forms.TextBox
    Public WithEvents txtProgramFolder As System.Windows.Forms.TextBox
    Friend WithEvents _lblApplicationFolder As System.Windows.Forms.Label
    Friend WithEvents _lblProgramFolder As System.Windows.Forms.Label
    Public WithEvents txtLicenseInfo As System.Windows.Forms.RichTextBox
    Public WithEvents frSep0 As System.Windows.Forms.GroupBox
    Public WithEvents cmdPurchase As System.Windows.Forms.Button
    Public WithEvents cmdLicAgreement As System.Windows.Forms.Button
    Public WithEvents cmdActivate As System.Windows.Forms.Button
    Public WithEvents cmdClose As System.Windows.Forms.Button
    Public WithEvents frSep1 As System.Windows.Forms.GroupBox
    Public WithEvents pbLogo As System.Windows.Forms.PictureBox
    Public WithEvents lblCopyright As System.Windows.Forms.Label
    Public WithEvents lblProductName As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
Me.components = New System.ComponentModel.Container
Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AboutForm))
Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
Me.txtApplicationFolder = New System.Windows.Forms.TextBox
Me.txtProgramFolder = New System.Windows.Forms.TextBox
Me._lblApplicationFolder = New System.Windows.Forms.Label
Me._lblProgramFolder = New System.Windows.Forms.Label
Me.txtLicenseInfo = New System.Windows.Forms.RichTextBox
Me.frSep0 = New System.Windows.Forms.GroupBox
Me.cmdPurchase = New System.Windows.Forms.Button
Me.cmdLicAgreement = New System.Windows.Forms.Button
Me.cmdActivate = New System.Windows.Forms.Button
Me.cmdClose = New System.Windows.Forms.Button
Me.frSep1 = New System.Windows.Forms.GroupBox
Me.pbLogo = New System.Windows.Forms.PictureBox
Me.lblCopyright = New System.Windows.Forms.Label
Me.lblProductName = New System.Windows.Forms.Label
CType(Me.pbLogo, System.ComponentModel.ISupportInitialize).BeginInit()
Me.SuspendLayout()
'
'txtApplicationFolder
'
Me.txtApplicationFolder.BackColor = System.Drawing.SystemColors.Control
Me.txtApplicationFolder.BorderStyle = System.Windows.Forms.BorderStyle.None
Me.txtApplicationFolder.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.txtApplicationFolder.Location = New System.Drawing.Point(111, 67)
Me.txtApplicationFolder.Multiline = True
Me.txtApplicationFolder.Name = "txtApplicationFolder"
Me.txtApplicationFolder.ReadOnly = True
Me.txtApplicationFolder.Size = New System.Drawing.Size(347, 20)
Me.txtApplicationFolder.TabIndex = 41
Me.txtApplicationFolder.WordWrap = False
'
'txtProgramFolder
'
Me.txtProgramFolder.BackColor = System.Drawing.SystemColors.Control
Me.txtProgramFolder.BorderStyle = System.Windows.Forms.BorderStyle.None
Me.txtProgramFolder.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.txtProgramFolder.Location = New System.Drawing.Point(111, 45)
Me.txtProgramFolder.Name = "txtProgramFolder"
Me.txtProgramFolder.ReadOnly = True
Me.txtProgramFolder.Size = New System.Drawing.Size(347, 14)
Me.txtProgramFolder.TabIndex = 40
Me.txtProgramFolder.WordWrap = False
'
'lblApplicationFolder
'
Me._lblApplicationFolder.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me._lblApplicationFolder.Location = New System.Drawing.Point(-1, 64)
Me._lblApplicationFolder.Name = "lblApplicationFolder"
Me._lblApplicationFolder.Size = New System.Drawing.Size(106, 17)
Me._lblApplicationFolder.TabIndex = 39
Me._lblApplicationFolder.Text = "Application Data:"
Me._lblApplicationFolder.TextAlign = System.Drawing.ContentAlignment.MiddleRight
'
'lblProgramFolder
'
Me._lblProgramFolder.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me._lblProgramFolder.Location = New System.Drawing.Point(-1, 42)
Me._lblProgramFolder.Name = "lblProgramFolder"
Me._lblProgramFolder.Size = New System.Drawing.Size(106, 17)
Me._lblProgramFolder.TabIndex = 38
Me._lblProgramFolder.Text = "Program Folder:"
Me._lblProgramFolder.TextAlign = System.Drawing.ContentAlignment.MiddleRight
'
'txtLicenseInfo
'
Me.txtLicenseInfo.BackColor = System.Drawing.SystemColors.Control
Me.txtLicenseInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.txtLicenseInfo.Location = New System.Drawing.Point(76, 124)
Me.txtLicenseInfo.Name = "txtLicenseInfo"
Me.txtLicenseInfo.ReadOnly = True
Me.txtLicenseInfo.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
Me.txtLicenseInfo.Size = New System.Drawing.Size(382, 101)
Me.txtLicenseInfo.TabIndex = 37
Me.txtLicenseInfo.Text = ""
'
'frSep0
'
Me.frSep0.BackColor = System.Drawing.SystemColors.Control
Me.frSep0.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.frSep0.ForeColor = System.Drawing.SystemColors.ControlText
Me.frSep0.Location = New System.Drawing.Point(-6, 30)
Me.frSep0.Name = "frSep0"
Me.frSep0.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.frSep0.Size = New System.Drawing.Size(478, 9)
Me.frSep0.TabIndex = 36
Me.frSep0.TabStop = False
'
'cmdPurchase
'
Me.cmdPurchase.BackColor = System.Drawing.SystemColors.Control
Me.cmdPurchase.Cursor = System.Windows.Forms.Cursors.Default
Me.cmdPurchase.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.cmdPurchase.ForeColor = System.Drawing.SystemColors.ControlText
Me.cmdPurchase.Location = New System.Drawing.Point(-1, 272)
Me.cmdPurchase.Name = "cmdPurchase"
Me.cmdPurchase.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.cmdPurchase.Size = New System.Drawing.Size(113, 24)
Me.cmdPurchase.TabIndex = 35
Me.cmdPurchase.Text = "&Purchase..."
Me.cmdPurchase.UseVisualStyleBackColor = True
'
'cmdLicAgreement
'
Me.cmdLicAgreement.BackColor = System.Drawing.SystemColors.Control
Me.cmdLicAgreement.Cursor = System.Windows.Forms.Cursors.Default
Me.cmdLicAgreement.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.cmdLicAgreement.ForeColor = System.Drawing.SystemColors.ControlText
Me.cmdLicAgreement.Location = New System.Drawing.Point(324, 231)
Me.cmdLicAgreement.Name = "cmdLicAgreement"
Me.cmdLicAgreement.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.cmdLicAgreement.Size = New System.Drawing.Size(134, 26)
Me.cmdLicAgreement.TabIndex = 34
Me.cmdLicAgreement.Text = "&License Agreement..."
Me.cmdLicAgreement.UseVisualStyleBackColor = True
'
'cmdActivate
'
Me.cmdActivate.BackColor = System.Drawing.SystemColors.Control
Me.cmdActivate.Cursor = System.Windows.Forms.Cursors.Default
Me.cmdActivate.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.cmdActivate.ForeColor = System.Drawing.SystemColors.ControlText
Me.cmdActivate.Location = New System.Drawing.Point(118, 272)
Me.cmdActivate.Name = "cmdActivate"
Me.cmdActivate.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.cmdActivate.Size = New System.Drawing.Size(113, 24)
Me.cmdActivate.TabIndex = 33
Me.cmdActivate.Text = "&Activate..."
Me.cmdActivate.UseVisualStyleBackColor = True
'
'cmdClose
'
Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
Me.cmdClose.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
Me.cmdClose.Location = New System.Drawing.Point(383, 271)
Me.cmdClose.Name = "cmdClose"
Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.cmdClose.Size = New System.Drawing.Size(75, 25)
Me.cmdClose.TabIndex = 28
Me.cmdClose.Text = "Close"
Me.cmdClose.UseVisualStyleBackColor = True
'
'frSep1
'
Me.frSep1.BackColor = System.Drawing.SystemColors.Control
Me.frSep1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.frSep1.ForeColor = System.Drawing.SystemColors.ControlText
Me.frSep1.Location = New System.Drawing.Point(-6, 257)
Me.frSep1.Name = "frSep1"
Me.frSep1.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.frSep1.Size = New System.Drawing.Size(477, 9)
Me.frSep1.TabIndex = 32
Me.frSep1.TabStop = False
'
'pbLogo
'
Me.pbLogo.BackColor = System.Drawing.SystemColors.Control
Me.pbLogo.Cursor = System.Windows.Forms.Cursors.Default
Me.pbLogo.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.pbLogo.ForeColor = System.Drawing.SystemColors.WindowText
Me.pbLogo.Image = CType(resources.GetObject("pbLogo.Image"), System.Drawing.Image)
Me.pbLogo.Location = New System.Drawing.Point(2, 91)
Me.pbLogo.Name = "pbLogo"
Me.pbLogo.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.pbLogo.Size = New System.Drawing.Size(64, 64)
Me.pbLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
Me.pbLogo.TabIndex = 30
Me.pbLogo.TabStop = False
'
'lblCopyright
'
Me.lblCopyright.BackColor = System.Drawing.SystemColors.Control
Me.lblCopyright.Cursor = System.Windows.Forms.Cursors.Default
Me.lblCopyright.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lblCopyright.ForeColor = System.Drawing.SystemColors.ControlText
Me.lblCopyright.Location = New System.Drawing.Point(74, 91)
Me.lblCopyright.Name = "lblCopyright"
Me.lblCopyright.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.lblCopyright.Size = New System.Drawing.Size(384, 33)
Me.lblCopyright.TabIndex = 31
Me.lblCopyright.Text = "lblCopyright"
'
'lblProductName
'
Me.lblProductName.BackColor = System.Drawing.SystemColors.Control
Me.lblProductName.Cursor = System.Windows.Forms.Cursors.Default
Me.lblProductName.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lblProductName.ForeColor = System.Drawing.SystemColors.ControlText
Me.lblProductName.Location = New System.Drawing.Point(2, -2)
Me.lblProductName.Name = "lblProductName"
Me.lblProductName.RightToLeft = System.Windows.Forms.RightToLeft.No
Me.lblProductName.Size = New System.Drawing.Size(469, 34)
Me.lblProductName.TabIndex = 29
Me.lblProductName.Text = "ProductName"
'
'frmAbout
'
Me.AutoScaleDimensions = New System.Drawing.SizeF(10.0!, 19.0!)
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
Me.ClientSize = New System.Drawing.Size(466, 295)
Me.Controls.Add(Me.txtApplicationFolder)
Me.Controls.Add(Me.txtProgramFolder)
Me.Controls.Add(Me._lblApplicationFolder)
Me.Controls.Add(Me._lblProgramFolder)
Me.Controls.Add(Me.txtLicenseInfo)
Me.Controls.Add(Me.frSep0)
Me.Controls.Add(Me.cmdPurchase)
Me.Controls.Add(Me.cmdLicAgreement)
Me.Controls.Add(Me.cmdActivate)
Me.Controls.Add(Me.cmdClose)
Me.Controls.Add(Me.frSep1)
Me.Controls.Add(Me.pbLogo)
Me.Controls.Add(Me.lblCopyright)
Me.Controls.Add(Me.lblProductName)
Me.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
Me.Location = New System.Drawing.Point(3, 15)
Me.Margin = New System.Windows.Forms.Padding(5, 4, 5, 4)
Me.MaximizeBox = False
Me.MinimizeBox = False
Me.Name = "frmAbout"
Me.ShowInTaskbar = False
Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
Me.Text = "ARKIIS Readme"
CType(Me.pbLogo, System.ComponentModel.ISupportInitialize).EndInit()
Me.ResumeLayout(False)
Me.PerformLayout()

End Sub
#End Region 
End Class
End Namespace
