<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgressDialog1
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
	Public WithEvents Picture1 As System.Windows.Forms.PictureBox
	Public WithEvents txtCurrentProcessDescription As System.Windows.Forms.RichTextBox
	Friend WithEvents txtOverallProcessDescription As System.Windows.Forms.RichTextBox
	Friend WithEvents txtHidden As System.Windows.Forms.TextBox
	Friend WithEvents pbrProgress As System.Windows.Forms.ProgressBar
	Friend WithEvents lblOverallProcessDescription As System.Windows.Forms.Label
	Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
	Friend WithEvents lblCurrentProcessDescription As System.Windows.Forms.Label
	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgressDialog1))
		Me.Picture1 = New System.Windows.Forms.PictureBox()
		Me.txtCurrentProcessDescription = New System.Windows.Forms.RichTextBox()
		Me.txtOverallProcessDescription = New System.Windows.Forms.RichTextBox()
		Me.txtHidden = New System.Windows.Forms.TextBox()
		Me.pbrProgress = New System.Windows.Forms.ProgressBar()
		Me.lblOverallProcessDescription = New System.Windows.Forms.Label()
		Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
		Me.lblCurrentProcessDescription = New System.Windows.Forms.Label()
		Me.cmdCancel = New System.Windows.Forms.Button()
		CType(Me.Picture1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'Picture1
		'
		Me.Picture1.BackColor = System.Drawing.SystemColors.Control
		Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Picture1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Picture1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Picture1.Image = CType(resources.GetObject("Picture1.Image"), System.Drawing.Image)
		Me.Picture1.Location = New System.Drawing.Point(3, 2)
		Me.Picture1.Name = "Picture1"
		Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Picture1.Size = New System.Drawing.Size(33, 31)
		Me.Picture1.TabIndex = 17
		Me.Picture1.TabStop = False
		'
		'txtCurrentProcessDescription
		'
		Me.txtCurrentProcessDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtCurrentProcessDescription.Location = New System.Drawing.Point(40, 64)
		Me.txtCurrentProcessDescription.Name = "txtCurrentProcessDescription"
		Me.txtCurrentProcessDescription.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
		Me.txtCurrentProcessDescription.Size = New System.Drawing.Size(19, 29)
		Me.txtCurrentProcessDescription.TabIndex = 16
		Me.txtCurrentProcessDescription.Text = ""
		Me.txtCurrentProcessDescription.Visible = False
		'
		'txtOverallProcessDescription
		'
		Me.txtOverallProcessDescription.Location = New System.Drawing.Point(40, 8)
		Me.txtOverallProcessDescription.Name = "txtOverallProcessDescription"
		Me.txtOverallProcessDescription.Size = New System.Drawing.Size(207, 31)
		Me.txtOverallProcessDescription.TabIndex = 15
		Me.txtOverallProcessDescription.Text = ""
		Me.txtOverallProcessDescription.Visible = False
		'
		'txtHidden
		'
		Me.txtHidden.Location = New System.Drawing.Point(8, 126)
		Me.txtHidden.Multiline = True
		Me.txtHidden.Name = "txtHidden"
		Me.txtHidden.Size = New System.Drawing.Size(75, 21)
		Me.txtHidden.TabIndex = 13
		Me.txtHidden.Visible = False
		'
		'pbrProgress
		'
		Me.pbrProgress.Location = New System.Drawing.Point(7, 80)
		Me.pbrProgress.Name = "pbrProgress"
		Me.pbrProgress.Size = New System.Drawing.Size(255, 20)
		Me.pbrProgress.TabIndex = 14
		'
		'lblOverallProcessDescription
		'
		Me.lblOverallProcessDescription.Location = New System.Drawing.Point(40, 4)
		Me.lblOverallProcessDescription.Name = "lblOverallProcessDescription"
		Me.lblOverallProcessDescription.Size = New System.Drawing.Size(233, 59)
		Me.lblOverallProcessDescription.TabIndex = 11
		'
		'lblCurrentProcessDescription
		'
		Me.lblCurrentProcessDescription.Location = New System.Drawing.Point(11, 62)
		Me.lblCurrentProcessDescription.Name = "lblCurrentProcessDescription"
		Me.lblCurrentProcessDescription.Size = New System.Drawing.Size(271, 20)
		Me.lblCurrentProcessDescription.TabIndex = 12
		'
		'cmdCancel
		'
		Me.cmdCancel.Location = New System.Drawing.Point(104, 109)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.Size = New System.Drawing.Size(75, 25)
		Me.cmdCancel.TabIndex = 10
		Me.cmdCancel.Text = "Cancel"
		Me.cmdCancel.UseMnemonic = False
		Me.cmdCancel.UseVisualStyleBackColor = True
		'
		'frmProgressDialog1
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(270, 136)
		Me.ControlBox = False
		Me.Controls.Add(Me.Picture1)
		Me.Controls.Add(Me.txtCurrentProcessDescription)
		Me.Controls.Add(Me.txtOverallProcessDescription)
		Me.Controls.Add(Me.txtHidden)
		Me.Controls.Add(Me.pbrProgress)
		Me.Controls.Add(Me.lblOverallProcessDescription)
		Me.Controls.Add(Me.lblCurrentProcessDescription)
		Me.Controls.Add(Me.cmdCancel)
		Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmProgressDialog1"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "0%"
		CType(Me.Picture1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
#End Region 
End Class
