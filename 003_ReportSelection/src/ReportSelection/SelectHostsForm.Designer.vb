Namespace ReportSelection
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectHostsForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SelectHostsForm))
        Me.WorkstationsCheck = New System.Windows.Forms.CheckBox()
        Me.ServersCheck = New System.Windows.Forms.CheckBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdEditProfile = New System.Windows.Forms.Button()
        Me.cmdNewProfile = New System.Windows.Forms.Button()
        Me.DomainControllersCheck = New System.Windows.Forms.CheckBox()
        Me.InfoButton = New System.Windows.Forms.Button()
        Me.cboScanProfiles = New System.Windows.Forms.ComboBox()
        Me.optScanOption2 = New System.Windows.Forms.RadioButton()
        Me.optScanOption0 = New System.Windows.Forms.RadioButton()
        Me.optScanOption1 = New System.Windows.Forms.RadioButton()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.lstFavourites = New System.Windows.Forms.ListBox()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.txtComputer = New System.Windows.Forms.TextBox()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.cmdRemove = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lblNote = New System.Windows.Forms.Label()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.Line1 = New System.Windows.Forms.Label()
        Me.Line2 = New System.Windows.Forms.Label()
        Me.info = New System.Windows.Forms.ToolTip(Me.components)
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'WorkstationsCheck
        '
        Me.WorkstationsCheck.AutoSize = True
        Me.WorkstationsCheck.Location = New System.Drawing.Point(224, 67)
        Me.WorkstationsCheck.Name = "chkComp"
        Me.WorkstationsCheck.Size = New System.Drawing.Size(89, 18)
        Me.WorkstationsCheck.TabIndex = 110
        Me.WorkstationsCheck.Text = "&Workstations"
        Me.WorkstationsCheck.UseVisualStyleBackColor = True
        '
        'ServersCheck
        '
        Me.ServersCheck.AutoSize = True
        Me.ServersCheck.Location = New System.Drawing.Point(151, 67)
        Me.ServersCheck.Name = "chkServers"
        Me.ServersCheck.Size = New System.Drawing.Size(65, 18)
        Me.ServersCheck.TabIndex = 109
        Me.ServersCheck.Text = "Ser&vers"
        Me.ServersCheck.UseVisualStyleBackColor = True
        '
        'cmdEditProfile
        '
        Me.cmdEditProfile.BackColor = System.Drawing.SystemColors.Control
        Me.cmdEditProfile.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdEditProfile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEditProfile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdEditProfile.Image = CType(resources.GetObject("cmdEditProfile.Image"), System.Drawing.Image)
        Me.cmdEditProfile.Location = New System.Drawing.Point(152, 352)
        Me.cmdEditProfile.Name = "cmdEditProfile"
        Me.cmdEditProfile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdEditProfile.Size = New System.Drawing.Size(27, 23)
        Me.cmdEditProfile.TabIndex = 13
        Me.cmdEditProfile.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip1.SetToolTip(Me.cmdEditProfile, "Edit Profile")
        Me.cmdEditProfile.UseVisualStyleBackColor = True
        Me.cmdEditProfile.Visible = False
        '
        'cmdNewProfile
        '
        Me.cmdNewProfile.BackColor = System.Drawing.SystemColors.Control
        Me.cmdNewProfile.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdNewProfile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdNewProfile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdNewProfile.Image = CType(resources.GetObject("cmdNewProfile.Image"), System.Drawing.Image)
        Me.cmdNewProfile.Location = New System.Drawing.Point(122, 352)
        Me.cmdNewProfile.Name = "cmdNewProfile"
        Me.cmdNewProfile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdNewProfile.Size = New System.Drawing.Size(27, 23)
        Me.cmdNewProfile.TabIndex = 12
        Me.cmdNewProfile.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip1.SetToolTip(Me.cmdNewProfile, "New Profile")
        Me.cmdNewProfile.UseVisualStyleBackColor = True
        Me.cmdNewProfile.Visible = False
        '
        'DomainControllersCheck
        '
        Me.DomainControllersCheck.AutoSize = True
        Me.DomainControllersCheck.Location = New System.Drawing.Point(25, 67)
        Me.DomainControllersCheck.Name = "chkDC"
        Me.DomainControllersCheck.Size = New System.Drawing.Size(116, 18)
        Me.DomainControllersCheck.TabIndex = 108
        Me.DomainControllersCheck.Text = "&Domain Controllers"
        Me.DomainControllersCheck.UseVisualStyleBackColor = True
        '
        'InfoButton
        '
        Me.InfoButton.BackColor = System.Drawing.Color.Transparent
        Me.InfoButton.Image = CType(resources.GetObject("cmdInfo.Image"), System.Drawing.Image)
        Me.InfoButton.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.InfoButton.Location = New System.Drawing.Point(284, 313)
        Me.InfoButton.Name = "cmdInfo"
        Me.InfoButton.Size = New System.Drawing.Size(27, 23)
        Me.InfoButton.TabIndex = 107
        Me.InfoButton.UseVisualStyleBackColor = False
        '
        'cboScanProfiles
        '
        Me.cboScanProfiles.BackColor = System.Drawing.SystemColors.Window
        Me.cboScanProfiles.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboScanProfiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboScanProfiles.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboScanProfiles.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboScanProfiles.Location = New System.Drawing.Point(122, 313)
        Me.cboScanProfiles.Name = "cboScanProfiles"
        Me.cboScanProfiles.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboScanProfiles.Size = New System.Drawing.Size(155, 21)
        Me.cboScanProfiles.TabIndex = 11
        '
        'optScanOption2
        '
        Me.optScanOption2.AutoSize = True
        Me.optScanOption2.BackColor = System.Drawing.SystemColors.Control
        Me.optScanOption2.Cursor = System.Windows.Forms.Cursors.Default
        Me.optScanOption2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optScanOption2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optScanOption2.Location = New System.Drawing.Point(4, 316)
        Me.optScanOption2.Name = "optScanOption2"
        Me.optScanOption2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optScanOption2.Size = New System.Drawing.Size(117, 17)
        Me.optScanOption2.TabIndex = 10
        Me.optScanOption2.TabStop = True
        Me.optScanOption2.Text = "Select Scan &Profile:"
        Me.optScanOption2.UseVisualStyleBackColor = False
        '
        'optScanOption0
        '
        Me.optScanOption0.AutoSize = True
        Me.optScanOption0.BackColor = System.Drawing.SystemColors.Control
        Me.optScanOption0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optScanOption0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optScanOption0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optScanOption0.Location = New System.Drawing.Point(4, 13)
        Me.optScanOption0.Name = "optScanOption0"
        Me.optScanOption0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optScanOption0.Size = New System.Drawing.Size(117, 17)
        Me.optScanOption0.TabIndex = 1
        Me.optScanOption0.TabStop = True
        Me.optScanOption0.Text = "Scan &Entire Domain"
        Me.optScanOption0.UseVisualStyleBackColor = False
        '
        'optScanOption1
        '
        Me.optScanOption1.AutoSize = True
        Me.optScanOption1.BackColor = System.Drawing.SystemColors.Control
        Me.optScanOption1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optScanOption1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optScanOption1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optScanOption1.Location = New System.Drawing.Point(4, 93)
        Me.optScanOption1.Name = "optScanOption1"
        Me.optScanOption1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optScanOption1.Size = New System.Drawing.Size(189, 17)
        Me.optScanOption1.TabIndex = 3
        Me.optScanOption1.TabStop = True
        Me.optScanOption1.Text = "Scan &Selected Server(s) in Domain"
        Me.optScanOption1.UseVisualStyleBackColor = False
        '
        'cmdAdd
        '
        Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAdd.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAdd.Location = New System.Drawing.Point(214, 128)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAdd.Size = New System.Drawing.Size(63, 21)
        Me.cmdAdd.TabIndex = 6
        Me.cmdAdd.Text = "A&dd"
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'lstFavourites
        '
        Me.lstFavourites.BackColor = System.Drawing.SystemColors.Window
        Me.lstFavourites.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstFavourites.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstFavourites.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstFavourites.IntegralHeight = False
        Me.lstFavourites.Location = New System.Drawing.Point(22, 156)
        Me.lstFavourites.Name = "lstFavourites"
        Me.lstFavourites.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstFavourites.Size = New System.Drawing.Size(253, 150)
        Me.lstFavourites.Sorted = True
        Me.lstFavourites.TabIndex = 7
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.WorkstationsCheck)
        Me.Frame1.Controls.Add(Me.ServersCheck)
        Me.Frame1.Controls.Add(Me.DomainControllersCheck)
        Me.Frame1.Controls.Add(Me.InfoButton)
        Me.Frame1.Controls.Add(Me.cmdEditProfile)
        Me.Frame1.Controls.Add(Me.cmdNewProfile)
        Me.Frame1.Controls.Add(Me.cboScanProfiles)
        Me.Frame1.Controls.Add(Me.optScanOption2)
        Me.Frame1.Controls.Add(Me.optScanOption0)
        Me.Frame1.Controls.Add(Me.optScanOption1)
        Me.Frame1.Controls.Add(Me.txtComputer)
        Me.Frame1.Controls.Add(Me.cmdAdd)
        Me.Frame1.Controls.Add(Me.lstFavourites)
        Me.Frame1.Controls.Add(Me.cmdBrowse)
        Me.Frame1.Controls.Add(Me.cmdRemove)
        Me.Frame1.Controls.Add(Me.cmdOK)
        Me.Frame1.Controls.Add(Me.cmdCancel)
        Me.Frame1.Controls.Add(Me.lblNote)
        Me.Frame1.Controls.Add(Me.lblCaption)
        Me.Frame1.Controls.Add(Me.Line1)
        Me.Frame1.Controls.Add(Me.Line2)
        Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(1, 1)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(345, 374)
        Me.Frame1.TabIndex = 1
        Me.Frame1.TabStop = False
        '
        'txtComputer
        '
        Me.txtComputer.AcceptsReturn = True
        Me.txtComputer.BackColor = System.Drawing.SystemColors.Window
        Me.txtComputer.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtComputer.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtComputer.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtComputer.Location = New System.Drawing.Point(22, 128)
        Me.txtComputer.MaxLength = 0
        Me.txtComputer.Name = "txtComputer"
        Me.txtComputer.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtComputer.Size = New System.Drawing.Size(188, 21)
        Me.txtComputer.TabIndex = 5
        '
        'cmdBrowse
        '
        Me.cmdBrowse.BackColor = System.Drawing.SystemColors.Control
        Me.cmdBrowse.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdBrowse.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBrowse.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdBrowse.Location = New System.Drawing.Point(278, 156)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdBrowse.Size = New System.Drawing.Size(66, 21)
        Me.cmdBrowse.TabIndex = 8
        Me.cmdBrowse.Text = "Add &From"
        Me.cmdBrowse.UseVisualStyleBackColor = True
        '
        'cmdRemove
        '
        Me.cmdRemove.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemove.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemove.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemove.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemove.Location = New System.Drawing.Point(278, 183)
        Me.cmdRemove.Name = "cmdRemove"
        Me.cmdRemove.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemove.Size = New System.Drawing.Size(66, 21)
        Me.cmdRemove.TabIndex = 9
        Me.cmdRemove.Text = "&Remove"
        Me.cmdRemove.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(212, 352)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(63, 23)
        Me.cmdOK.TabIndex = 14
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
        Me.cmdCancel.Location = New System.Drawing.Point(280, 352)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(63, 23)
        Me.cmdCancel.TabIndex = 15
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lblNote
        '
        Me.lblNote.BackColor = System.Drawing.SystemColors.Control
        Me.lblNote.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNote.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNote.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNote.Location = New System.Drawing.Point(22, 31)
        Me.lblNote.Name = "lblNote"
        Me.lblNote.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNote.Size = New System.Drawing.Size(314, 31)
        Me.lblNote.TabIndex = 2
        Me.lblNote.Text = "Selecting this option may take significant amount of time to complete depending o" & _
    "n the size of the domain."
        '
        'lblCaption
        '
        Me.lblCaption.AutoSize = True
        Me.lblCaption.BackColor = System.Drawing.SystemColors.Control
        Me.lblCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaption.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCaption.Location = New System.Drawing.Point(22, 111)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCaption.Size = New System.Drawing.Size(113, 13)
        Me.lblCaption.TabIndex = 4
        Me.lblCaption.Text = "Enter Computer &Name"
        '
        'Line1
        '
        Me.Line1.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Line1.Location = New System.Drawing.Point(2, 345)
        Me.Line1.Name = "Line1"
        Me.Line1.Size = New System.Drawing.Size(349, 1)
        Me.Line1.TabIndex = 16
        '
        'Line2
        '
        Me.Line2.BackColor = System.Drawing.Color.White
        Me.Line2.Location = New System.Drawing.Point(2, 348)
        Me.Line2.Name = "Line2"
        Me.Line2.Size = New System.Drawing.Size(349, 1)
        Me.Line2.TabIndex = 17
        '
        'SelectHostsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(5.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(346, 376)
        Me.Controls.Add(Me.Frame1)
        Me.Font = New System.Drawing.Font("Arial Narrow", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSelectHosts"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Scan Option"
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents WorkstationsCheck As System.Windows.Forms.CheckBox
    Friend WithEvents ServersCheck As System.Windows.Forms.CheckBox
    Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents cmdEditProfile As System.Windows.Forms.Button
    Public WithEvents cmdNewProfile As System.Windows.Forms.Button
    Friend WithEvents DomainControllersCheck As System.Windows.Forms.CheckBox
    Friend WithEvents InfoButton As System.Windows.Forms.Button
    Public WithEvents cboScanProfiles As System.Windows.Forms.ComboBox
    Public WithEvents optScanOption2 As System.Windows.Forms.RadioButton
    Public WithEvents optScanOption0 As System.Windows.Forms.RadioButton
    Public WithEvents optScanOption1 As System.Windows.Forms.RadioButton
    Public WithEvents cmdAdd As System.Windows.Forms.Button
    Public WithEvents lstFavourites As System.Windows.Forms.ListBox
    Public WithEvents Frame1 As System.Windows.Forms.GroupBox
    Public WithEvents txtComputer As System.Windows.Forms.TextBox
    Public WithEvents cmdBrowse As System.Windows.Forms.Button
    Public WithEvents cmdRemove As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents lblNote As System.Windows.Forms.Label
    Public WithEvents lblCaption As System.Windows.Forms.Label
    Public WithEvents Line1 As System.Windows.Forms.Label
    Public WithEvents Line2 As System.Windows.Forms.Label
    Friend WithEvents info As System.Windows.Forms.ToolTip
End Class
End Namespace
