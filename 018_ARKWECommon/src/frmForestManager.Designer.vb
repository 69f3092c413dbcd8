<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmForestManager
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmForestManager))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.EditForest = New System.Windows.Forms.ToolStripButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.CmdOK = New System.Windows.Forms.Button()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.NewForest = New System.Windows.Forms.ToolStripButton()
        Me.DeleteForest = New System.Windows.Forms.ToolStripButton()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ConnectForest = New System.Windows.Forms.ToolStripButton()
        Me.OptionsStrip = New System.Windows.Forms.ToolStrip()
        Me.Connect = New System.Windows.Forms.ToolStripButton()
        Me.forestConnectionStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.forestPassword = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.dgConnectEntries = New System.Windows.Forms.DataGridView()
        Me.forestDCName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.forestUserName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.GroupBox1.SuspendLayout()
        Me.OptionsStrip.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.dgConnectEntries, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'EditForest
        '
        Me.EditForest.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.EditForest.Image = CType(resources.GetObject("EditForest.Image"), System.Drawing.Image)
        Me.EditForest.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.EditForest.Name = "EditForest"
        Me.EditForest.Size = New System.Drawing.Size(21, 20)
        Me.EditForest.Tag = "editforest"
        Me.EditForest.Text = "ToolStripButton2"
        Me.EditForest.ToolTipText = "Edit Connection"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdCancel)
        Me.GroupBox1.Controls.Add(Me.CmdOK)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.GroupBox1.Location = New System.Drawing.Point(0, 315)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(540, 42)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(465, 12)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 24)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "&Close"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'CmdOK
        '
        Me.CmdOK.Location = New System.Drawing.Point(384, 13)
        Me.CmdOK.Name = "CmdOK"
        Me.CmdOK.Size = New System.Drawing.Size(75, 24)
        Me.CmdOK.TabIndex = 0
        Me.CmdOK.Text = "C&onnect"
        Me.CmdOK.UseVisualStyleBackColor = True
        Me.CmdOK.Visible = False
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(21, 6)
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(21, 6)
        '
        'NewForest
        '
        Me.NewForest.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NewForest.Image = CType(resources.GetObject("NewForest.Image"), System.Drawing.Image)
        Me.NewForest.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.NewForest.Name = "NewForest"
        Me.NewForest.Size = New System.Drawing.Size(21, 20)
        Me.NewForest.Tag = "newforest"
        Me.NewForest.Text = "ToolStripButton1"
        Me.NewForest.ToolTipText = "New Connection"
        '
        'DeleteForest
        '
        Me.DeleteForest.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DeleteForest.Image = CType(resources.GetObject("DeleteForest.Image"), System.Drawing.Image)
        Me.DeleteForest.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.DeleteForest.Name = "DeleteForest"
        Me.DeleteForest.Size = New System.Drawing.Size(21, 20)
        Me.DeleteForest.Tag = "deleteforest"
        Me.DeleteForest.ToolTipText = "Delete Connection"
        '
        'TabControl1
        '
        Me.TabControl1.Location = New System.Drawing.Point(4, 5)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(30, 120)
        Me.TabControl1.TabIndex = 3
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(21, 6)
        '
        'ConnectForest
        '
        Me.ConnectForest.Image = CType(resources.GetObject("ConnectForest.Image"), System.Drawing.Image)
        Me.ConnectForest.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.ConnectForest.Name = "ConnectForest"
        Me.ConnectForest.Size = New System.Drawing.Size(21, 20)
        Me.ConnectForest.Tag = "Connect"
        Me.ConnectForest.Text = "Connect"
        '
        'OptionsStrip
        '
        Me.OptionsStrip.AutoSize = False
        Me.OptionsStrip.CanOverflow = False
        Me.OptionsStrip.Dock = System.Windows.Forms.DockStyle.None
        Me.OptionsStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.OptionsStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewForest, Me.ToolStripSeparator4, Me.EditForest, Me.ToolStripSeparator1, Me.DeleteForest, Me.ToolStripSeparator2, Me.Connect, Me.ConnectForest})
        Me.OptionsStrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.VerticalStackWithOverflow
        Me.OptionsStrip.Location = New System.Drawing.Point(7, 9)
        Me.OptionsStrip.Name = "OptionsStrip"
        Me.OptionsStrip.Size = New System.Drawing.Size(23, 112)
        Me.OptionsStrip.TabIndex = 0
        Me.OptionsStrip.Text = "ToolStrip1"
        '
        'Connect
        '
        Me.Connect.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.Connect.Image = CType(resources.GetObject("Connect.Image"), System.Drawing.Image)
        Me.Connect.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Connect.Name = "Connect"
        Me.Connect.Size = New System.Drawing.Size(21, 20)
        '
        'forestConnectionStatus
        '
        Me.forestConnectionStatus.HeaderText = "Status"
        Me.forestConnectionStatus.Name = "forestConnectionStatus"
        Me.forestConnectionStatus.ReadOnly = True
        '
        'forestPassword
        '
        Me.forestPassword.HeaderText = "Password"
        Me.forestPassword.Name = "forestPassword"
        Me.forestPassword.ReadOnly = True
        Me.forestPassword.Visible = False
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.IsSplitterFixed = True
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.PictureBox1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Size = New System.Drawing.Size(540, 315)
        Me.SplitContainer1.SplitterDistance = 41
        Me.SplitContainer1.TabIndex = 4
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Window
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Location = New System.Drawing.Point(37, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(503, 41)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Use the Domain Enumeration Manager to manage forest through the application.Click Add to add a new forest.Select a forest in the list to Edit/Delete and Connect to the forest."
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.SystemColors.Window
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Left
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(37, 41)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.PictureBox1.TabIndex = 1
        Me.PictureBox1.TabStop = False
        '
        'SplitContainer2
        '
        Me.SplitContainer2.IsSplitterFixed = True
        Me.SplitContainer2.Location = New System.Drawing.Point(6, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.AutoScroll = True
        Me.SplitContainer2.Panel1.Controls.Add(Me.dgConnectEntries)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.OptionsStrip)
        Me.SplitContainer2.Panel2.Controls.Add(Me.TabControl1)
        Me.SplitContainer2.Size = New System.Drawing.Size(532, 270)
        Me.SplitContainer2.SplitterDistance = 493
        Me.SplitContainer2.SplitterWidth = 1
        Me.SplitContainer2.TabIndex = 0
        '
        'dgConnectEntries
        '
        Me.dgConnectEntries.AllowUserToAddRows = False
        Me.dgConnectEntries.AllowUserToDeleteRows = False
        Me.dgConnectEntries.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgConnectEntries.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        Me.dgConnectEntries.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgConnectEntries.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.forestDCName, Me.forestUserName, Me.forestPassword, Me.forestConnectionStatus})
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgConnectEntries.DefaultCellStyle = DataGridViewCellStyle1
        Me.dgConnectEntries.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgConnectEntries.Location = New System.Drawing.Point(0, 0)
        Me.dgConnectEntries.MultiSelect = False
        Me.dgConnectEntries.Name = "dgConnectEntries"
        Me.dgConnectEntries.ReadOnly = True
        Me.dgConnectEntries.RowHeadersVisible = False
        Me.dgConnectEntries.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders
        Me.dgConnectEntries.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgConnectEntries.Size = New System.Drawing.Size(493, 270)
        Me.dgConnectEntries.StandardTab = True
        Me.dgConnectEntries.TabIndex = 0
        '
        'forestDCName
        '
        Me.forestDCName.HeaderText = "DC Name"
        Me.forestDCName.Name = "forestDCName"
        Me.forestDCName.ReadOnly = True
        '
        'forestUserName
        '
        Me.forestUserName.HeaderText = "User Name"
        Me.forestUserName.Name = "forestUserName"
        Me.forestUserName.ReadOnly = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "t")
        '
        'frmForestManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(540, 357)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmForestManager"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Domain Enumeration Manager"
        Me.GroupBox1.ResumeLayout(False)
        Me.OptionsStrip.ResumeLayout(False)
        Me.OptionsStrip.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        CType(Me.dgConnectEntries, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents EditForest As System.Windows.Forms.ToolStripButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents CmdOK As System.Windows.Forms.Button
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents NewForest As System.Windows.Forms.ToolStripButton
    Friend WithEvents DeleteForest As System.Windows.Forms.ToolStripButton
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ConnectForest As System.Windows.Forms.ToolStripButton
    Public WithEvents OptionsStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents Connect As System.Windows.Forms.ToolStripButton
    Friend WithEvents forestConnectionStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents forestPassword As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents dgConnectEntries As System.Windows.Forms.DataGridView
    Friend WithEvents forestDCName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents forestUserName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
End Class
