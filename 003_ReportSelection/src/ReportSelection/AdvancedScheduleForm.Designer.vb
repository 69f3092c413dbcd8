Namespace ReportSelection
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AdvancedScheduleForm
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
        Me.UpDownMinute = New System.Windows.Forms.NumericUpDown()
        Me.UpDownHour = New System.Windows.Forms.NumericUpDown()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.UpDownEvery = New System.Windows.Forms.NumericUpDown()
        Me.chkTask = New System.Windows.Forms.CheckBox()
        Me.ChkRepeatTask = New System.Windows.Forms.CheckBox()
        Me.DtpStartDate = New System.Windows.Forms.DateTimePicker()
        Me.ChkEndDate = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboEvery = New System.Windows.Forms.ComboBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.OptDuration = New System.Windows.Forms.RadioButton()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.FrameRepeatTask = New System.Windows.Forms.GroupBox()
        Me.LblUntil = New System.Windows.Forms.Label()
        Me.LblEvery = New System.Windows.Forms.Label()
        Me.LblHours = New System.Windows.Forms.Label()
        Me.LblMinutes = New System.Windows.Forms.Label()
        Me.dtpEndDate = New System.Windows.Forms.DateTimePicker()
        CType(Me.UpDownMinute, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDownHour, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UpDownEvery, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FrameRepeatTask.SuspendLayout()
        Me.SuspendLayout()
        '
        'UpDownMinute
        '
        Me.UpDownMinute.Cursor = System.Windows.Forms.Cursors.Default
        Me.UpDownMinute.Enabled = False
        Me.UpDownMinute.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UpDownMinute.Location = New System.Drawing.Point(222, 64)
        Me.UpDownMinute.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.UpDownMinute.Name = "UpDownMinute"
        Me.UpDownMinute.Size = New System.Drawing.Size(51, 20)
        Me.UpDownMinute.TabIndex = 20
        '
        'UpDownHour
        '
        Me.UpDownHour.Cursor = System.Windows.Forms.Cursors.Default
        Me.UpDownHour.Enabled = False
        Me.UpDownHour.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UpDownHour.Location = New System.Drawing.Point(115, 64)
        Me.UpDownHour.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.UpDownHour.Name = "UpDownHour"
        Me.UpDownHour.Size = New System.Drawing.Size(51, 20)
        Me.UpDownHour.TabIndex = 19
        '
        'UpDownEvery
        '
        Me.UpDownEvery.Cursor = System.Windows.Forms.Cursors.Default
        Me.UpDownEvery.Enabled = False
        Me.UpDownEvery.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UpDownEvery.Location = New System.Drawing.Point(51, 26)
        Me.UpDownEvery.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.UpDownEvery.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.UpDownEvery.Name = "UpDownEvery"
        Me.UpDownEvery.Size = New System.Drawing.Size(51, 20)
        Me.UpDownEvery.TabIndex = 18
        Me.UpDownEvery.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'chkTask
        '
        Me.chkTask.AutoSize = True
        Me.chkTask.BackColor = System.Drawing.SystemColors.Control
        Me.chkTask.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkTask.Enabled = False
        Me.chkTask.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkTask.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkTask.Location = New System.Drawing.Point(54, 94)
        Me.chkTask.Name = "chkTask"
        Me.chkTask.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkTask.Size = New System.Drawing.Size(233, 18)
        Me.chkTask.TabIndex = 17
        Me.chkTask.Text = "If the task is &still running, stop it at this time."
        Me.chkTask.UseVisualStyleBackColor = False
        '
        'ChkRepeatTask
        '
        Me.ChkRepeatTask.BackColor = System.Drawing.SystemColors.Control
        Me.ChkRepeatTask.Cursor = System.Windows.Forms.Cursors.Default
        Me.ChkRepeatTask.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkRepeatTask.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ChkRepeatTask.Location = New System.Drawing.Point(9, 0)
        Me.ChkRepeatTask.Name = "ChkRepeatTask"
        Me.ChkRepeatTask.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ChkRepeatTask.Size = New System.Drawing.Size(81, 17)
        Me.ChkRepeatTask.TabIndex = 4
        Me.ChkRepeatTask.Text = "Re&peat task"
        Me.ChkRepeatTask.UseVisualStyleBackColor = False
        '
        'DtpStartDate
        '
        Me.DtpStartDate.CalendarFont = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DtpStartDate.Location = New System.Drawing.Point(108, 5)
        Me.DtpStartDate.Name = "DtpStartDate"
        Me.DtpStartDate.Size = New System.Drawing.Size(197, 20)
        Me.DtpStartDate.TabIndex = 22
        '
        'ChkEndDate
        '
        Me.ChkEndDate.AutoSize = True
        Me.ChkEndDate.BackColor = System.Drawing.SystemColors.Control
        Me.ChkEndDate.Cursor = System.Windows.Forms.Cursors.Default
        Me.ChkEndDate.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkEndDate.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ChkEndDate.Location = New System.Drawing.Point(7, 29)
        Me.ChkEndDate.Name = "ChkEndDate"
        Me.ChkEndDate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ChkEndDate.Size = New System.Drawing.Size(69, 18)
        Me.ChkEndDate.TabIndex = 23
        Me.ChkEndDate.Text = "&End Date"
        Me.ChkEndDate.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(7, 5)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(55, 14)
        Me.Label2.TabIndex = 21
        Me.Label2.Text = "St&art Date"
        '
        'cboEvery
        '
        Me.cboEvery.BackColor = System.Drawing.SystemColors.Window
        Me.cboEvery.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboEvery.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEvery.Enabled = False
        Me.cboEvery.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboEvery.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboEvery.Items.AddRange(New Object() {"Minutes", "Hours"})
        Me.cboEvery.Location = New System.Drawing.Point(108, 24)
        Me.cboEvery.Name = "cboEvery"
        Me.cboEvery.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboEvery.Size = New System.Drawing.Size(97, 22)
        Me.cboEvery.TabIndex = 8
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(257, 190)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(73, 21)
        Me.cmdCancel.TabIndex = 26
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'OptDuration
        '
        Me.OptDuration.AutoSize = True
        Me.OptDuration.BackColor = System.Drawing.SystemColors.Control
        Me.OptDuration.Checked = True
        Me.OptDuration.Cursor = System.Windows.Forms.Cursors.Default
        Me.OptDuration.Enabled = False
        Me.OptDuration.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OptDuration.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OptDuration.Location = New System.Drawing.Point(52, 64)
        Me.OptDuration.Name = "OptDuration"
        Me.OptDuration.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OptDuration.Size = New System.Drawing.Size(65, 18)
        Me.OptDuration.TabIndex = 10
        Me.OptDuration.TabStop = True
        Me.OptDuration.Text = "&Duration"
        Me.OptDuration.UseVisualStyleBackColor = False
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(180, 190)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(73, 21)
        Me.cmdOk.TabIndex = 25
        Me.cmdOk.Text = "OK"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'FrameRepeatTask
        '
        Me.FrameRepeatTask.BackColor = System.Drawing.SystemColors.Control
        Me.FrameRepeatTask.Controls.Add(Me.UpDownMinute)
        Me.FrameRepeatTask.Controls.Add(Me.UpDownHour)
        Me.FrameRepeatTask.Controls.Add(Me.UpDownEvery)
        Me.FrameRepeatTask.Controls.Add(Me.chkTask)
        Me.FrameRepeatTask.Controls.Add(Me.ChkRepeatTask)
        Me.FrameRepeatTask.Controls.Add(Me.cboEvery)
        Me.FrameRepeatTask.Controls.Add(Me.OptDuration)
        Me.FrameRepeatTask.Controls.Add(Me.LblUntil)
        Me.FrameRepeatTask.Controls.Add(Me.LblEvery)
        Me.FrameRepeatTask.Controls.Add(Me.LblHours)
        Me.FrameRepeatTask.Controls.Add(Me.LblMinutes)
        Me.FrameRepeatTask.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FrameRepeatTask.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FrameRepeatTask.Location = New System.Drawing.Point(-1, 57)
        Me.FrameRepeatTask.Name = "FrameRepeatTask"
        Me.FrameRepeatTask.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FrameRepeatTask.Size = New System.Drawing.Size(334, 129)
        Me.FrameRepeatTask.TabIndex = 27
        Me.FrameRepeatTask.TabStop = False
        Me.FrameRepeatTask.Text = "                         "
        '
        'LblUntil
        '
        Me.LblUntil.AutoSize = True
        Me.LblUntil.BackColor = System.Drawing.SystemColors.Control
        Me.LblUntil.Cursor = System.Windows.Forms.Cursors.Default
        Me.LblUntil.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblUntil.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblUntil.Location = New System.Drawing.Point(18, 64)
        Me.LblUntil.Name = "LblUntil"
        Me.LblUntil.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LblUntil.Size = New System.Drawing.Size(36, 14)
        Me.LblUntil.TabIndex = 9
        Me.LblUntil.Text = "&Until : "
        '
        'LblEvery
        '
        Me.LblEvery.AutoSize = True
        Me.LblEvery.BackColor = System.Drawing.SystemColors.Control
        Me.LblEvery.Cursor = System.Windows.Forms.Cursors.Default
        Me.LblEvery.Enabled = False
        Me.LblEvery.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblEvery.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblEvery.Location = New System.Drawing.Point(14, 28)
        Me.LblEvery.Name = "LblEvery"
        Me.LblEvery.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LblEvery.Size = New System.Drawing.Size(44, 14)
        Me.LblEvery.TabIndex = 5
        Me.LblEvery.Text = "E&very : "
        '
        'LblHours
        '
        Me.LblHours.AutoSize = True
        Me.LblHours.BackColor = System.Drawing.SystemColors.Control
        Me.LblHours.Cursor = System.Windows.Forms.Cursors.Default
        Me.LblHours.Enabled = False
        Me.LblHours.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblHours.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblHours.Location = New System.Drawing.Point(172, 66)
        Me.LblHours.Name = "LblHours"
        Me.LblHours.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LblHours.Size = New System.Drawing.Size(44, 14)
        Me.LblHours.TabIndex = 13
        Me.LblHours.Text = "H&our(s)"
        '
        'LblMinutes
        '
        Me.LblMinutes.AutoSize = True
        Me.LblMinutes.BackColor = System.Drawing.SystemColors.Control
        Me.LblMinutes.Cursor = System.Windows.Forms.Cursors.Default
        Me.LblMinutes.Enabled = False
        Me.LblMinutes.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblMinutes.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblMinutes.Location = New System.Drawing.Point(279, 66)
        Me.LblMinutes.Name = "LblMinutes"
        Me.LblMinutes.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LblMinutes.Size = New System.Drawing.Size(52, 14)
        Me.LblMinutes.TabIndex = 16
        Me.LblMinutes.Text = "M&inute(s)"
        '
        'dtpEndDate
        '
        Me.dtpEndDate.CalendarFont = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpEndDate.Location = New System.Drawing.Point(108, 31)
        Me.dtpEndDate.Name = "dtpEndDate"
        Me.dtpEndDate.Size = New System.Drawing.Size(196, 20)
        Me.dtpEndDate.TabIndex = 24
        '
        'AdvancedScheduleForm
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(333, 212)
        Me.Controls.Add(Me.DtpStartDate)
        Me.Controls.Add(Me.ChkEndDate)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.FrameRepeatTask)
        Me.Controls.Add(Me.dtpEndDate)
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAdvanced"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Advanced Schedule Options"
        CType(Me.UpDownMinute, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDownHour, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UpDownEvery, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FrameRepeatTask.ResumeLayout(False)
        Me.FrameRepeatTask.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents UpDownMinute As System.Windows.Forms.NumericUpDown
    Public WithEvents UpDownHour As System.Windows.Forms.NumericUpDown
    Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents UpDownEvery As System.Windows.Forms.NumericUpDown
    Public WithEvents chkTask As System.Windows.Forms.CheckBox
    Public WithEvents ChkRepeatTask As System.Windows.Forms.CheckBox
    Public WithEvents DtpStartDate As System.Windows.Forms.DateTimePicker
    Public WithEvents ChkEndDate As System.Windows.Forms.CheckBox
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents cboEvery As System.Windows.Forms.ComboBox
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents OptDuration As System.Windows.Forms.RadioButton
    Public WithEvents cmdOk As System.Windows.Forms.Button
    Public WithEvents FrameRepeatTask As System.Windows.Forms.GroupBox
    Public WithEvents LblUntil As System.Windows.Forms.Label
    Public WithEvents LblEvery As System.Windows.Forms.Label
    Public WithEvents LblHours As System.Windows.Forms.Label
    Public WithEvents LblMinutes As System.Windows.Forms.Label
    Public WithEvents dtpEndDate As System.Windows.Forms.DateTimePicker
End Class
End Namespace
