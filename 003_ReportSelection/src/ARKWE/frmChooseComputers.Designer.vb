Namespace ARKWE
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChooseComputers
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
				If Not components Is Nothing Then
					components.Dispose()
				End If
			End If
		Finally
			MyBase.Dispose(Disposing)
		End Try
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChooseComputers))
		Me.tvSel = New System.Windows.Forms.TreeView
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.cbnOK = New System.Windows.Forms.Button
		Me.cbnCancel = New System.Windows.Forms.Button
		Me.tvwEnterprise = New System.Windows.Forms.TreeView
		Me.iml16by16 = New System.Windows.Forms.ImageList(Me.components)
		Me.SuspendLayout()
		'
		'tvSel
		'
		Me.tvSel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvSel.Indent = 30
		Me.tvSel.Location = New System.Drawing.Point(151, 61)
		Me.tvSel.Name = "tvSel"
		Me.tvSel.Size = New System.Drawing.Size(109, 90)
		Me.tvSel.TabIndex = 7
		Me.tvSel.Visible = False
		'
		'cbnOK
		'
		Me.cbnOK.BackColor = System.Drawing.SystemColors.Control
		Me.cbnOK.Cursor = System.Windows.Forms.Cursors.Default
		Me.cbnOK.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cbnOK.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cbnOK.Location = New System.Drawing.Point(151, 261)
		Me.cbnOK.Name = "cbnOK"
		Me.cbnOK.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cbnOK.Size = New System.Drawing.Size(74, 24)
		Me.cbnOK.TabIndex = 5
		Me.cbnOK.Text = "&OK"
		Me.cbnOK.UseVisualStyleBackColor = True
		'
		'cbnCancel
		'
		Me.cbnCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cbnCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cbnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cbnCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cbnCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cbnCancel.Location = New System.Drawing.Point(227, 261)
		Me.cbnCancel.Name = "cbnCancel"
		Me.cbnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cbnCancel.Size = New System.Drawing.Size(74, 24)
		Me.cbnCancel.TabIndex = 6
		Me.cbnCancel.Text = "&Cancel"
		Me.cbnCancel.UseVisualStyleBackColor = True
		'
		'tvwEnterprise
		'
		Me.tvwEnterprise.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tvwEnterprise.HideSelection = False
		Me.tvwEnterprise.Indent = 30
		Me.tvwEnterprise.Location = New System.Drawing.Point(1, 1)
		Me.tvwEnterprise.Name = "tvwEnterprise"
		Me.tvwEnterprise.Size = New System.Drawing.Size(299, 258)
		Me.tvwEnterprise.TabIndex = 4
		'
		'iml16by16
		'
		Me.iml16by16.ImageStream = CType(resources.GetObject("iml16by16.ImageStream"), System.Windows.Forms.ImageListStreamer)
		Me.iml16by16.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.iml16by16.Images.SetKeyName(0, "computers")
		Me.iml16by16.Images.SetKeyName(1, "net")
		Me.iml16by16.Images.SetKeyName(2, "plain")
		Me.iml16by16.Images.SetKeyName(3, "done")
		'
		'frmChooseComputers
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(5.0!, 15.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(301, 286)
		Me.Controls.Add(Me.tvSel)
		Me.Controls.Add(Me.cbnOK)
		Me.Controls.Add(Me.cbnCancel)
		Me.Controls.Add(Me.tvwEnterprise)
		Me.Font = New System.Drawing.Font("Arial Narrow", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Location = New System.Drawing.Point(3, 22)
		Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmChooseComputers"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Choose Computers"
		Me.ResumeLayout(False)

	End Sub
	Public WithEvents tvSel As System.Windows.Forms.TreeView
	Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cbnOK As System.Windows.Forms.Button
	Public WithEvents cbnCancel As System.Windows.Forms.Button
	Public WithEvents tvwEnterprise As System.Windows.Forms.TreeView
    Public WithEvents iml16by16 As System.Windows.Forms.ImageList
#End Region 
End Class
End Namespace
