Namespace ReportSelection
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CriteriaForm
	Inherits System.Windows.Forms.Form

	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.txtReportName = New System.Windows.Forms.TextBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.fraCriteria2 = New System.Windows.Forms.Panel()
        Me.tvwCriteria2 = New System.Windows.Forms.TreeView()
        Me.fraGroupsList = New System.Windows.Forms.Panel()
        Me.tvwAccounts = New System.Windows.Forms.TreeView()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.cmdRemove = New System.Windows.Forms.Button()
        Me.fraCriteria1 = New System.Windows.Forms.Panel()
        Me.AllGroupsOption = New System.Windows.Forms.RadioButton()
        Me.AdminGroupsOption = New System.Windows.Forms.RadioButton()
        Me.tvwCriteria1 = New System.Windows.Forms.TreeView()
        Me.lblCriteria2 = New System.Windows.Forms.Label()
        Me.lblCriteria1 = New System.Windows.Forms.Label()
        Me.Line4 = New System.Windows.Forms.Label()
        Me.Line3 = New System.Windows.Forms.Label()
        Me.Line1 = New System.Windows.Forms.Label()
        Me.Line2 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblCriteria = New System.Windows.Forms.Label()
        Me.fraCriteria2.SuspendLayout()
        Me.fraGroupsList.SuspendLayout()
        Me.fraCriteria1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtReportName
        '
        Me.txtReportName.AcceptsReturn = True
        Me.txtReportName.BackColor = System.Drawing.SystemColors.Control
        Me.txtReportName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtReportName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtReportName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtReportName.Location = New System.Drawing.Point(58, 5)
        Me.txtReportName.MaxLength = 0
        Me.txtReportName.Name = "txtReportName"
        Me.txtReportName.ReadOnly = True
        Me.txtReportName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtReportName.Size = New System.Drawing.Size(311, 21)
        Me.txtReportName.TabIndex = 28
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(300, 256)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(71, 23)
        Me.cmdCancel.TabIndex = 24
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(229, 256)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(71, 23)
        Me.cmdOK.TabIndex = 23
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'fraCriteria2
        '
        Me.fraCriteria2.BackColor = System.Drawing.SystemColors.Control
        Me.fraCriteria2.Controls.Add(Me.tvwCriteria2)
        Me.fraCriteria2.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraCriteria2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraCriteria2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraCriteria2.Location = New System.Drawing.Point(188, 65)
        Me.fraCriteria2.Name = "fraCriteria2"
        Me.fraCriteria2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraCriteria2.Size = New System.Drawing.Size(183, 185)
        Me.fraCriteria2.TabIndex = 19
        Me.fraCriteria2.Text = "Input Settings"
        Me.fraCriteria2.Visible = False
        '
        'tvwCriteria2
        '
        Me.tvwCriteria2.CheckBoxes = True
        Me.tvwCriteria2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwCriteria2.Location = New System.Drawing.Point(6, 1)
        Me.tvwCriteria2.Name = "tvwCriteria2"
        Me.tvwCriteria2.Size = New System.Drawing.Size(177, 183)
        Me.tvwCriteria2.TabIndex = 1
        '
        'fraGroupsList
        '
        Me.fraGroupsList.BackColor = System.Drawing.SystemColors.Control
        Me.fraGroupsList.Controls.Add(Me.tvwAccounts)
        Me.fraGroupsList.Controls.Add(Me.cmdAdd)
        Me.fraGroupsList.Controls.Add(Me.cmdRemove)
        Me.fraGroupsList.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraGroupsList.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraGroupsList.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraGroupsList.Location = New System.Drawing.Point(188, 65)
        Me.fraGroupsList.Name = "fraGroupsList"
        Me.fraGroupsList.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraGroupsList.Size = New System.Drawing.Size(183, 182)
        Me.fraGroupsList.TabIndex = 27
        Me.fraGroupsList.Text = "Input Settings"
        '
        'tvwAccounts
        '
        Me.tvwAccounts.CheckBoxes = True
        Me.tvwAccounts.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwAccounts.Location = New System.Drawing.Point(6, 1)
        Me.tvwAccounts.Name = "tvwAccounts"
        Me.tvwAccounts.Size = New System.Drawing.Size(177, 151)
        Me.tvwAccounts.TabIndex = 13
        '
        'cmdAdd
        '
        Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAdd.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAdd.Location = New System.Drawing.Point(34, 156)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAdd.Size = New System.Drawing.Size(67, 21)
        Me.cmdAdd.TabIndex = 12
        Me.cmdAdd.Text = "&Add to list"
        Me.cmdAdd.UseVisualStyleBackColor = False
        '
        'cmdRemove
        '
        Me.cmdRemove.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemove.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemove.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemove.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemove.Location = New System.Drawing.Point(111, 156)
        Me.cmdRemove.Name = "cmdRemove"
        Me.cmdRemove.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemove.Size = New System.Drawing.Size(67, 22)
        Me.cmdRemove.TabIndex = 11
        Me.cmdRemove.Text = "&Remove"
        Me.cmdRemove.UseVisualStyleBackColor = False
        '
        'fraCriteria1
        '
        Me.fraCriteria1.BackColor = System.Drawing.SystemColors.Control
        Me.fraCriteria1.Controls.Add(Me.AllGroupsOption)
        Me.fraCriteria1.Controls.Add(Me.AdminGroupsOption)
        Me.fraCriteria1.Controls.Add(Me.tvwCriteria1)
        Me.fraCriteria1.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraCriteria1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraCriteria1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraCriteria1.Location = New System.Drawing.Point(1, 64)
        Me.fraCriteria1.Name = "fraCriteria1"
        Me.fraCriteria1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraCriteria1.Size = New System.Drawing.Size(183, 185)
        Me.fraCriteria1.TabIndex = 20
        Me.fraCriteria1.Text = "Frame2"
        '
        'AllGroupsOption
        '
        Me.AllGroupsOption.AutoSize = True
        Me.AllGroupsOption.BackColor = System.Drawing.SystemColors.Window
        Me.AllGroupsOption.Location = New System.Drawing.Point(16, 33)
        Me.AllGroupsOption.Name = "optAllGrp"
        Me.AllGroupsOption.Size = New System.Drawing.Size(74, 18)
        Me.AllGroupsOption.TabIndex = 57
        Me.AllGroupsOption.Text = "All groups"
        Me.AllGroupsOption.UseVisualStyleBackColor = False
        '
        'AdminGroupsOption
        '
        Me.AdminGroupsOption.AutoSize = True
        Me.AdminGroupsOption.BackColor = System.Drawing.SystemColors.Window
        Me.AdminGroupsOption.Checked = True
        Me.AdminGroupsOption.Location = New System.Drawing.Point(16, 9)
        Me.AdminGroupsOption.Name = "optAdminGrp"
        Me.AdminGroupsOption.Size = New System.Drawing.Size(95, 18)
        Me.AdminGroupsOption.TabIndex = 56
        Me.AdminGroupsOption.TabStop = True
        Me.AdminGroupsOption.Text = "Administrators"
        Me.AdminGroupsOption.UseVisualStyleBackColor = False
        '
        'tvwCriteria1
        '
        Me.tvwCriteria1.CheckBoxes = True
        Me.tvwCriteria1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwCriteria1.Location = New System.Drawing.Point(0, 1)
        Me.tvwCriteria1.Name = "tvwCriteria1"
        Me.tvwCriteria1.Size = New System.Drawing.Size(181, 183)
        Me.tvwCriteria1.TabIndex = 3
        '
        'lblCriteria2
        '
        Me.lblCriteria2.BackColor = System.Drawing.SystemColors.Control
        Me.lblCriteria2.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCriteria2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCriteria2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCriteria2.Location = New System.Drawing.Point(195, 40)
        Me.lblCriteria2.Name = "lblCriteria2"
        Me.lblCriteria2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCriteria2.Size = New System.Drawing.Size(179, 19)
        Me.lblCriteria2.TabIndex = 26
        Me.lblCriteria2.Text = "Label2"
        '
        'lblCriteria1
        '
        Me.lblCriteria1.BackColor = System.Drawing.SystemColors.Control
        Me.lblCriteria1.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCriteria1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCriteria1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCriteria1.Location = New System.Drawing.Point(5, 40)
        Me.lblCriteria1.Name = "lblCriteria1"
        Me.lblCriteria1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCriteria1.Size = New System.Drawing.Size(177, 19)
        Me.lblCriteria1.TabIndex = 25
        Me.lblCriteria1.Text = "Label2"
        '
        'Line4
        '
        Me.Line4.BackColor = System.Drawing.Color.White
        Me.Line4.Location = New System.Drawing.Point(-9, 37)
        Me.Line4.Name = "Line4"
        Me.Line4.Size = New System.Drawing.Size(496, 1)
        Me.Line4.TabIndex = 29
        '
        'Line3
        '
        Me.Line3.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Line3.Location = New System.Drawing.Point(-9, 33)
        Me.Line3.Name = "Line3"
        Me.Line3.Size = New System.Drawing.Size(496, 1)
        Me.Line3.TabIndex = 30
        '
        'Line1
        '
        Me.Line1.BackColor = System.Drawing.Color.White
        Me.Line1.Location = New System.Drawing.Point(-7, 254)
        Me.Line1.Name = "Line1"
        Me.Line1.Size = New System.Drawing.Size(492, 1)
        Me.Line1.TabIndex = 31
        '
        'Line2
        '
        Me.Line2.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Line2.Location = New System.Drawing.Point(-9, 252)
        Me.Line2.Name = "Line2"
        Me.Line2.Size = New System.Drawing.Size(500, 1)
        Me.Line2.TabIndex = 32
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label8.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(1, 4)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(59, 28)
        Me.Label8.TabIndex = 22
        Me.Label8.Text = "Report Title:"
        '
        'lblCriteria
        '
        Me.lblCriteria.AutoSize = True
        Me.lblCriteria.BackColor = System.Drawing.SystemColors.Control
        Me.lblCriteria.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCriteria.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCriteria.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCriteria.Location = New System.Drawing.Point(-87, 98)
        Me.lblCriteria.Name = "lblCriteria"
        Me.lblCriteria.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCriteria.Size = New System.Drawing.Size(278, 16)
        Me.lblCriteria.TabIndex = 21
        Me.lblCriteria.Text = "Criteria settings do not apply to this report."
        Me.lblCriteria.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblCriteria.Visible = False
        '
        'frmCriteria
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(374, 282)
        Me.Controls.Add(Me.txtReportName)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.fraCriteria2)
        Me.Controls.Add(Me.fraGroupsList)
        Me.Controls.Add(Me.fraCriteria1)
        Me.Controls.Add(Me.lblCriteria2)
        Me.Controls.Add(Me.lblCriteria1)
        Me.Controls.Add(Me.Line4)
        Me.Controls.Add(Me.Line3)
        Me.Controls.Add(Me.Line1)
        Me.Controls.Add(Me.Line2)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.lblCriteria)
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCriteria"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Criteria Settings"
        Me.fraCriteria2.ResumeLayout(False)
        Me.fraGroupsList.ResumeLayout(False)
        Me.fraCriteria1.ResumeLayout(False)
        Me.fraCriteria1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents txtReportName As System.Windows.Forms.TextBox
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents fraCriteria2 As System.Windows.Forms.Panel
    Public WithEvents tvwCriteria2 As System.Windows.Forms.TreeView
    Public WithEvents fraGroupsList As System.Windows.Forms.Panel
    Public WithEvents tvwAccounts As System.Windows.Forms.TreeView
    Public WithEvents cmdAdd As System.Windows.Forms.Button
    Public WithEvents cmdRemove As System.Windows.Forms.Button
    Public WithEvents fraCriteria1 As System.Windows.Forms.Panel
    Friend WithEvents AllGroupsOption As System.Windows.Forms.RadioButton
    Friend WithEvents AdminGroupsOption As System.Windows.Forms.RadioButton
    Public WithEvents tvwCriteria1 As System.Windows.Forms.TreeView
    Public WithEvents lblCriteria2 As System.Windows.Forms.Label
    Public WithEvents lblCriteria1 As System.Windows.Forms.Label
    Public WithEvents Line4 As System.Windows.Forms.Label
    Public WithEvents Line3 As System.Windows.Forms.Label
    Public WithEvents Line1 As System.Windows.Forms.Label
    Public WithEvents Line2 As System.Windows.Forms.Label
    Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents Label8 As System.Windows.Forms.Label
    Public WithEvents lblCriteria As System.Windows.Forms.Label
End Class
End Namespace
