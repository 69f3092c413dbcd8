Namespace ReportSelection
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FolderOptionsForm
#Region "Windows Form designer generated code "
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
	Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ApplyThisOptionCheckBox = New System.Windows.Forms.CheckBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.UDLevel = New System.Windows.Forms.NumericUpDown
        Me.lvwApplyToFolders = New System.Windows.Forms.ListView
        Me.cmdApplyTo = New System.Windows.Forms.Button
        Me.chkTraverse = New System.Windows.Forms.CheckBox
        Me.Frame11 = New System.Windows.Forms.GroupBox
        Me.Frame10 = New System.Windows.Forms.GroupBox
        Me.chkinclude = New System.Windows.Forms.CheckBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.txtFolderPath = New System.Windows.Forms.TextBox
        Me.lblLevel = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        CType(Me.UDLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkApplyThisoption
        '
        Me.ApplyThisOptionCheckBox.Location = New System.Drawing.Point(5, 134)
        Me.ApplyThisOptionCheckBox.Name = "chkApplyThisoption"
        Me.ApplyThisOptionCheckBox.Size = New System.Drawing.Size(212, 24)
        Me.ApplyThisOptionCheckBox.TabIndex = 26
        Me.ApplyThisOptionCheckBox.Text = "Apply this setting to all folders in list"
        Me.ApplyThisOptionCheckBox.UseVisualStyleBackColor = True
        '
        'UDLevel
        '
        Me.UDLevel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UDLevel.Location = New System.Drawing.Point(104, 90)
        Me.UDLevel.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.UDLevel.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.UDLevel.Name = "UDLevel"
        Me.UDLevel.Size = New System.Drawing.Size(46, 21)
        Me.UDLevel.TabIndex = 19
        Me.UDLevel.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lvwApplyToFolders
        '
        Me.lvwApplyToFolders.BackColor = System.Drawing.SystemColors.Window
        Me.lvwApplyToFolders.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwApplyToFolders.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lvwApplyToFolders.LabelEdit = True
        Me.lvwApplyToFolders.Location = New System.Drawing.Point(191, 150)
        Me.lvwApplyToFolders.Name = "lvwApplyToFolders"
        Me.lvwApplyToFolders.Size = New System.Drawing.Size(10, 10)
        Me.lvwApplyToFolders.TabIndex = 25
        Me.lvwApplyToFolders.UseCompatibleStateImageBehavior = False
        Me.lvwApplyToFolders.Visible = False
        '
        'cmdApplyTo
        '
        Me.cmdApplyTo.BackColor = System.Drawing.SystemColors.Control
        Me.cmdApplyTo.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdApplyTo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdApplyTo.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdApplyTo.Location = New System.Drawing.Point(159, 148)
        Me.cmdApplyTo.Name = "cmdApplyTo"
        Me.cmdApplyTo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdApplyTo.Size = New System.Drawing.Size(11, 11)
        Me.cmdApplyTo.TabIndex = 22
        Me.cmdApplyTo.Text = "&Apply to Folders..."
        Me.cmdApplyTo.UseVisualStyleBackColor = True
        Me.cmdApplyTo.Visible = False
        '
        'chkTraverse
        '
        Me.chkTraverse.AutoSize = True
        Me.chkTraverse.BackColor = System.Drawing.SystemColors.Control
        Me.chkTraverse.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkTraverse.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkTraverse.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkTraverse.Location = New System.Drawing.Point(18, 90)
        Me.chkTraverse.Name = "chkTraverse"
        Me.chkTraverse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkTraverse.Size = New System.Drawing.Size(92, 17)
        Me.chkTraverse.TabIndex = 18
        Me.chkTraverse.Text = "&Traverse only"
        Me.chkTraverse.UseVisualStyleBackColor = False
        '
        'Frame11
        '
        Me.Frame11.BackColor = System.Drawing.SystemColors.Control
        Me.Frame11.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame11.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame11.Location = New System.Drawing.Point(-2, 121)
        Me.Frame11.Name = "Frame11"
        Me.Frame11.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame11.Size = New System.Drawing.Size(569, 2)
        Me.Frame11.TabIndex = 21
        Me.Frame11.TabStop = False
        '
        'Frame10
        '
        Me.Frame10.BackColor = System.Drawing.SystemColors.Control
        Me.Frame10.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame10.Location = New System.Drawing.Point(-2, 39)
        Me.Frame10.Name = "Frame10"
        Me.Frame10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame10.Size = New System.Drawing.Size(569, 2)
        Me.Frame10.TabIndex = 16
        Me.Frame10.TabStop = False
        '
        'chkinclude
        '
        Me.chkinclude.AutoSize = True
        Me.chkinclude.BackColor = System.Drawing.SystemColors.Control
        Me.chkinclude.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkinclude.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkinclude.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkinclude.Location = New System.Drawing.Point(4, 60)
        Me.chkinclude.Name = "chkinclude"
        Me.chkinclude.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkinclude.Size = New System.Drawing.Size(118, 17)
        Me.chkinclude.TabIndex = 17
        Me.chkinclude.Text = "&Include sub-folders"
        Me.chkinclude.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(297, 132)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(68, 27)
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
        Me.cmdOK.Location = New System.Drawing.Point(225, 133)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(66, 26)
        Me.cmdOK.TabIndex = 23
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'txtFolderPath
        '
        Me.txtFolderPath.AcceptsReturn = True
        Me.txtFolderPath.BackColor = System.Drawing.SystemColors.Control
        Me.txtFolderPath.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtFolderPath.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFolderPath.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtFolderPath.Location = New System.Drawing.Point(69, 6)
        Me.txtFolderPath.MaxLength = 0
        Me.txtFolderPath.Name = "txtFolderPath"
        Me.txtFolderPath.ReadOnly = True
        Me.txtFolderPath.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtFolderPath.Size = New System.Drawing.Size(297, 21)
        Me.txtFolderPath.TabIndex = 15
        '
        'lblLevel
        '
        Me.lblLevel.AutoSize = True
        Me.lblLevel.BackColor = System.Drawing.SystemColors.Control
        Me.lblLevel.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLevel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLevel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLevel.Location = New System.Drawing.Point(156, 93)
        Me.lblLevel.Name = "lblLevel"
        Me.lblLevel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLevel.Size = New System.Drawing.Size(204, 13)
        Me.lblLevel.TabIndex = 20
        Me.lblLevel.Text = "level(s) of sub-folder in the shared folder"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(4, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(66, 13)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "Folder Path:"
        '
        'frmFolderOptions
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(369, 166)
        Me.Controls.Add(Me.ApplyThisOptionCheckBox)
        Me.Controls.Add(Me.UDLevel)
        Me.Controls.Add(Me.lvwApplyToFolders)
        Me.Controls.Add(Me.cmdApplyTo)
        Me.Controls.Add(Me.chkTraverse)
        Me.Controls.Add(Me.Frame11)
        Me.Controls.Add(Me.Frame10)
        Me.Controls.Add(Me.chkinclude)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.txtFolderPath)
        Me.Controls.Add(Me.lblLevel)
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFolderOptions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Folder Options"
        CType(Me.UDLevel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ApplyThisOptionCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents UDLevel As System.Windows.Forms.NumericUpDown
    Public WithEvents lvwApplyToFolders As System.Windows.Forms.ListView
	Public WithEvents cmdApplyTo As System.Windows.Forms.Button
	Public WithEvents chkTraverse As System.Windows.Forms.CheckBox
	Public WithEvents Frame11 As System.Windows.Forms.GroupBox
	Public WithEvents Frame10 As System.Windows.Forms.GroupBox
	Public WithEvents chkinclude As System.Windows.Forms.CheckBox
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOK As System.Windows.Forms.Button
	Public WithEvents txtFolderPath As System.Windows.Forms.TextBox
	Public WithEvents lblLevel As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
#End Region 
End Class
End Namespace
