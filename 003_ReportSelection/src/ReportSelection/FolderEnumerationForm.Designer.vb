Namespace ReportSelection
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FolderEnumerationForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.chkinclude = New System.Windows.Forms.CheckBox()
        Me.chkFileObj1 = New System.Windows.Forms.CheckBox()
        Me.Frame1 = New System.Windows.Forms.Panel()
        Me.SubFolderLevelUpDown = New System.Windows.Forms.NumericUpDown()
        Me.chkHideIdenticalPermissions = New System.Windows.Forms.CheckBox()
        Me.chkTraverse = New System.Windows.Forms.CheckBox()
        Me.Frame2 = New System.Windows.Forms.GroupBox()
        Me.Optlist0 = New System.Windows.Forms.RadioButton()
        Me.Optlist1 = New System.Windows.Forms.RadioButton()
        Me.Frame3 = New System.Windows.Forms.GroupBox()
        Me.chkFileObj2 = New System.Windows.Forms.CheckBox()
        Me.optSelectShare0 = New System.Windows.Forms.RadioButton()
        Me.optSelectShare1 = New System.Windows.Forms.RadioButton()
        Me.tvwShares = New System.Windows.Forms.TreeView()
        Me.lblLevel = New System.Windows.Forms.Label()
        Me.Line1 = New System.Windows.Forms.Label()
        Me.Line2 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Frame1.SuspendLayout()
        CType(Me.SubFolderLevelUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Frame2.SuspendLayout()
        Me.Frame3.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(203, 335)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(59, 21)
        Me.cmdOK.TabIndex = 9
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(263, 335)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(59, 21)
        Me.cmdCancel.TabIndex = 10
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'chkinclude
        '
        Me.chkinclude.AutoSize = True
        Me.chkinclude.BackColor = System.Drawing.SystemColors.Control
        Me.chkinclude.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkinclude.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkinclude.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkinclude.Location = New System.Drawing.Point(5, 246)
        Me.chkinclude.Name = "chkinclude"
        Me.chkinclude.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkinclude.Size = New System.Drawing.Size(118, 17)
        Me.chkinclude.TabIndex = 3
        Me.chkinclude.Text = "&Include sub-folders"
        Me.chkinclude.UseVisualStyleBackColor = False
        '
        'chkFileObj1
        '
        Me.chkFileObj1.BackColor = System.Drawing.SystemColors.Control
        Me.chkFileObj1.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkFileObj1.Enabled = False
        Me.chkFileObj1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkFileObj1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkFileObj1.Location = New System.Drawing.Point(12, 22)
        Me.chkFileObj1.Name = "chkFileObj1"
        Me.chkFileObj1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkFileObj1.Size = New System.Drawing.Size(121, 15)
        Me.chkFileObj1.TabIndex = 15
        Me.chkFileObj1.Text = "Fol&ders"
        Me.chkFileObj1.UseVisualStyleBackColor = False
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.SubFolderLevelUpDown)
        Me.Frame1.Controls.Add(Me.chkHideIdenticalPermissions)
        Me.Frame1.Controls.Add(Me.chkTraverse)
        Me.Frame1.Controls.Add(Me.Frame2)
        Me.Frame1.Controls.Add(Me.Frame3)
        Me.Frame1.Controls.Add(Me.cmdOK)
        Me.Frame1.Controls.Add(Me.cmdCancel)
        Me.Frame1.Controls.Add(Me.chkinclude)
        Me.Frame1.Controls.Add(Me.optSelectShare0)
        Me.Frame1.Controls.Add(Me.optSelectShare1)
        Me.Frame1.Controls.Add(Me.tvwShares)
        Me.Frame1.Controls.Add(Me.lblLevel)
        Me.Frame1.Controls.Add(Me.Line1)
        Me.Frame1.Controls.Add(Me.Line2)
        Me.Frame1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(2, 2)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(329, 361)
        Me.Frame1.TabIndex = 13
        '
        'SubFolderLevelUpDown
        '
        Me.SubFolderLevelUpDown.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SubFolderLevelUpDown.Location = New System.Drawing.Point(114, 269)
        Me.SubFolderLevelUpDown.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.SubFolderLevelUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.SubFolderLevelUpDown.Name = "UDLevel"
        Me.SubFolderLevelUpDown.Size = New System.Drawing.Size(44, 21)
        Me.SubFolderLevelUpDown.TabIndex = 5
        Me.SubFolderLevelUpDown.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'chkHideIdenticalPermissions
        '
        Me.chkHideIdenticalPermissions.BackColor = System.Drawing.SystemColors.Control
        Me.chkHideIdenticalPermissions.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkHideIdenticalPermissions.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkHideIdenticalPermissions.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkHideIdenticalPermissions.Location = New System.Drawing.Point(5, 292)
        Me.chkHideIdenticalPermissions.Name = "chkHideIdenticalPermissions"
        Me.chkHideIdenticalPermissions.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkHideIdenticalPermissions.Size = New System.Drawing.Size(318, 33)
        Me.chkHideIdenticalPermissions.TabIndex = 8
        Me.chkHideIdenticalPermissions.Text = "&Do not display files that have the same permissions as the parent folder"
        Me.chkHideIdenticalPermissions.UseVisualStyleBackColor = False
        '
        'chkTraverse
        '
        Me.chkTraverse.AutoSize = True
        Me.chkTraverse.BackColor = System.Drawing.SystemColors.Control
        Me.chkTraverse.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkTraverse.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkTraverse.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkTraverse.Location = New System.Drawing.Point(18, 270)
        Me.chkTraverse.Name = "chkTraverse"
        Me.chkTraverse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkTraverse.Size = New System.Drawing.Size(92, 17)
        Me.chkTraverse.TabIndex = 4
        Me.chkTraverse.Text = "&Traverse only"
        Me.chkTraverse.UseVisualStyleBackColor = False
        '
        'Frame2
        '
        Me.Frame2.BackColor = System.Drawing.SystemColors.Control
        Me.Frame2.Controls.Add(Me.Optlist0)
        Me.Frame2.Controls.Add(Me.Optlist1)
        Me.Frame2.Enabled = False
        Me.Frame2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(194, 90)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(23, 75)
        Me.Frame2.TabIndex = 16
        Me.Frame2.TabStop = False
        Me.Frame2.Visible = False
        '
        'Optlist0
        '
        Me.Optlist0.BackColor = System.Drawing.SystemColors.Control
        Me.Optlist0.Cursor = System.Windows.Forms.Cursors.Default
        Me.Optlist0.Enabled = False
        Me.Optlist0.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Optlist0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Optlist0.Location = New System.Drawing.Point(12, 22)
        Me.Optlist0.Name = "Optlist0"
        Me.Optlist0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Optlist0.Size = New System.Drawing.Size(127, 15)
        Me.Optlist0.TabIndex = 18
        Me.Optlist0.TabStop = True
        Me.Optlist0.Text = "List con&tents"
        Me.Optlist0.UseVisualStyleBackColor = False
        '
        'Optlist1
        '
        Me.Optlist1.BackColor = System.Drawing.SystemColors.Control
        Me.Optlist1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Optlist1.Enabled = False
        Me.Optlist1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Optlist1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Optlist1.Location = New System.Drawing.Point(12, 46)
        Me.Optlist1.Name = "Optlist1"
        Me.Optlist1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Optlist1.Size = New System.Drawing.Size(169, 15)
        Me.Optlist1.TabIndex = 17
        Me.Optlist1.TabStop = True
        Me.Optlist1.Text = "List contents with &permissions"
        Me.Optlist1.UseVisualStyleBackColor = False
        '
        'Frame3
        '
        Me.Frame3.BackColor = System.Drawing.SystemColors.Control
        Me.Frame3.Controls.Add(Me.chkFileObj1)
        Me.Frame3.Controls.Add(Me.chkFileObj2)
        Me.Frame3.Enabled = False
        Me.Frame3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame3.Location = New System.Drawing.Point(194, 150)
        Me.Frame3.Name = "Frame3"
        Me.Frame3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame3.Size = New System.Drawing.Size(21, 79)
        Me.Frame3.TabIndex = 13
        Me.Frame3.TabStop = False
        Me.Frame3.Visible = False
        '
        'chkFileObj2
        '
        Me.chkFileObj2.BackColor = System.Drawing.SystemColors.Control
        Me.chkFileObj2.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkFileObj2.Enabled = False
        Me.chkFileObj2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkFileObj2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkFileObj2.Location = New System.Drawing.Point(12, 48)
        Me.chkFileObj2.Name = "chkFileObj2"
        Me.chkFileObj2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkFileObj2.Size = New System.Drawing.Size(121, 15)
        Me.chkFileObj2.TabIndex = 14
        Me.chkFileObj2.Text = "Fi&les"
        Me.chkFileObj2.UseVisualStyleBackColor = False
        '
        'optSelectShare0
        '
        Me.optSelectShare0.AutoSize = True
        Me.optSelectShare0.BackColor = System.Drawing.SystemColors.Control
        Me.optSelectShare0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optSelectShare0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optSelectShare0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optSelectShare0.Location = New System.Drawing.Point(6, 12)
        Me.optSelectShare0.Name = "optSelectShare0"
        Me.optSelectShare0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optSelectShare0.Size = New System.Drawing.Size(71, 17)
        Me.optSelectShare0.TabIndex = 0
        Me.optSelectShare0.TabStop = True
        Me.optSelectShare0.Text = "&All shares"
        Me.optSelectShare0.UseVisualStyleBackColor = False
        '
        'optSelectShare1
        '
        Me.optSelectShare1.AutoSize = True
        Me.optSelectShare1.BackColor = System.Drawing.SystemColors.Control
        Me.optSelectShare1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optSelectShare1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optSelectShare1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optSelectShare1.Location = New System.Drawing.Point(6, 34)
        Me.optSelectShare1.Name = "optSelectShare1"
        Me.optSelectShare1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optSelectShare1.Size = New System.Drawing.Size(97, 17)
        Me.optSelectShare1.TabIndex = 1
        Me.optSelectShare1.TabStop = True
        Me.optSelectShare1.Text = "&Select share(s)"
        Me.optSelectShare1.UseVisualStyleBackColor = False
        '
        'tvwShares
        '
        Me.tvwShares.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwShares.Indent = 30
        Me.tvwShares.ItemHeight = 20
        Me.tvwShares.Location = New System.Drawing.Point(24, 54)
        Me.tvwShares.Name = "tvwShares"
        Me.tvwShares.Size = New System.Drawing.Size(297, 185)
        Me.tvwShares.TabIndex = 2
        '
        'lblLevel
        '
        Me.lblLevel.AutoSize = True
        Me.lblLevel.BackColor = System.Drawing.SystemColors.Control
        Me.lblLevel.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLevel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLevel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLevel.Location = New System.Drawing.Point(159, 273)
        Me.lblLevel.Name = "lblLevel"
        Me.lblLevel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLevel.Size = New System.Drawing.Size(167, 13)
        Me.lblLevel.TabIndex = 11
        Me.lblLevel.Text = "level(s) of sub-folder in the share"
        '
        'Line1
        '
        Me.Line1.BackColor = System.Drawing.SystemColors.Window
        Me.Line1.Location = New System.Drawing.Point(6, 330)
        Me.Line1.Name = "Line1"
        Me.Line1.Size = New System.Drawing.Size(320, 1)
        Me.Line1.TabIndex = 17
        '
        'Line2
        '
        Me.Line2.BackColor = System.Drawing.SystemColors.WindowText
        Me.Line2.Location = New System.Drawing.Point(3, 328)
        Me.Line2.Name = "Line2"
        Me.Line2.Size = New System.Drawing.Size(320, 1)
        Me.Line2.TabIndex = 18
        '
        'frmFolder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(5.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(334, 368)
        Me.Controls.Add(Me.Frame1)
        Me.Font = New System.Drawing.Font("Arial Narrow", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFolder"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Folders and Permissions"
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        CType(Me.SubFolderLevelUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Frame2.ResumeLayout(False)
        Me.Frame3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents chkinclude As System.Windows.Forms.CheckBox
    Public WithEvents chkFileObj1 As System.Windows.Forms.CheckBox
    Public WithEvents Frame1 As System.Windows.Forms.Panel
    Friend WithEvents SubFolderLevelUpDown As System.Windows.Forms.NumericUpDown
    Public WithEvents chkHideIdenticalPermissions As System.Windows.Forms.CheckBox
    Public WithEvents chkTraverse As System.Windows.Forms.CheckBox
    Public WithEvents Frame2 As System.Windows.Forms.GroupBox
    Public WithEvents Optlist0 As System.Windows.Forms.RadioButton
    Public WithEvents Optlist1 As System.Windows.Forms.RadioButton
    Public WithEvents Frame3 As System.Windows.Forms.GroupBox
    Public WithEvents chkFileObj2 As System.Windows.Forms.CheckBox
    Public WithEvents optSelectShare0 As System.Windows.Forms.RadioButton
    Public WithEvents optSelectShare1 As System.Windows.Forms.RadioButton
    Public WithEvents tvwShares As System.Windows.Forms.TreeView
    Public WithEvents lblLevel As System.Windows.Forms.Label
    Public WithEvents Line1 As System.Windows.Forms.Label
    Public WithEvents Line2 As System.Windows.Forms.Label
    Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
End Namespace
