Namespace ARKWE
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAccLoadDlg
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAccLoadDlg))
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.AddDomainsButton = New System.Windows.Forms.Button()
        Me.ClearButton = New System.Windows.Forms.Button()
        Me.FindButton = New System.Windows.Forms.Button()
        Me.SearchTextBox = New System.Windows.Forms.TextBox()
        Me.FindLabel = New System.Windows.Forms.Label()
        Me.TopGroupBox = New System.Windows.Forms.GroupBox()
        Me.BottomGroupBox = New System.Windows.Forms.GroupBox()
        Me.DescriptionPanel = New System.Windows.Forms.Panel()
        Me.DescriptionHintLabel = New System.Windows.Forms.Label()
        Me.tvwUserListServers = New System.Windows.Forms.TreeView()
        Me.DescriptionPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(403, 320)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(65, 23)
        Me.CancelButton.TabIndex = 123
        Me.CancelButton.Text = "&Cancel"
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.Location = New System.Drawing.Point(4, 5)
        Me.DescriptionLabel.Name = "Label2"
        Me.DescriptionLabel.Size = New System.Drawing.Size(461, 21)
        Me.DescriptionLabel.TabIndex = 1
        Me.DescriptionLabel.Text = "View and Select Accounts (Users/Groups) available from computers displayed below." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'OkButton
        '
        Me.OkButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OkButton.Location = New System.Drawing.Point(332, 320)
        Me.OkButton.Name = "cmdOK"
        Me.OkButton.Size = New System.Drawing.Size(64, 23)
        Me.OkButton.TabIndex = 122
        Me.OkButton.Text = "&OK"
        '
        'AddDomainsButton
        '
        Me.AddDomainsButton.Image = CType(resources.GetObject("tsAdd.Image"), System.Drawing.Image)
        Me.AddDomainsButton.Location = New System.Drawing.Point(369, 47)
        Me.AddDomainsButton.Name = "tsAdd"
        Me.AddDomainsButton.Size = New System.Drawing.Size(100, 23)
        Me.AddDomainsButton.TabIndex = 133
        Me.AddDomainsButton.Text = "Add &Domains"
        Me.AddDomainsButton.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.AddDomainsButton.UseVisualStyleBackColor = True
        '
        'ClearButton
        '
        Me.ClearButton.Location = New System.Drawing.Point(240, 315)
        Me.ClearButton.Name = "cmdClear"
        Me.ClearButton.Size = New System.Drawing.Size(44, 23)
        Me.ClearButton.TabIndex = 132
        Me.ClearButton.Text = "Cl&ear"
        Me.ClearButton.UseVisualStyleBackColor = True
        '
        'FindButton
        '
        Me.FindButton.Image = CType(resources.GetObject("cmdFind.Image"), System.Drawing.Image)
        Me.FindButton.Location = New System.Drawing.Point(203, 312)
        Me.FindButton.Name = "cmdFind"
        Me.FindButton.Size = New System.Drawing.Size(32, 29)
        Me.FindButton.TabIndex = 131
        Me.FindButton.UseVisualStyleBackColor = True
        '
        'SearchTextBox
        '
        Me.SearchTextBox.Location = New System.Drawing.Point(43, 317)
        Me.SearchTextBox.Name = "txtSearch"
        Me.SearchTextBox.Size = New System.Drawing.Size(154, 20)
        Me.SearchTextBox.TabIndex = 130
        '
        'FindLabel
        '
        Me.FindLabel.AutoSize = True
        Me.FindLabel.Location = New System.Drawing.Point(7, 320)
        Me.FindLabel.Name = "Label1"
        Me.FindLabel.Size = New System.Drawing.Size(30, 13)
        Me.FindLabel.TabIndex = 129
        Me.FindLabel.Text = "Find:"
        '
        'TopGroupBox
        '
        Me.TopGroupBox.Location = New System.Drawing.Point(-8, 304)
        Me.TopGroupBox.Name = "GroupBox1"
        Me.TopGroupBox.Size = New System.Drawing.Size(555, 3)
        Me.TopGroupBox.TabIndex = 128
        Me.TopGroupBox.TabStop = False
        Me.TopGroupBox.Text = "GroupBox1"
        '
        'BottomGroupBox
        '
        Me.BottomGroupBox.Location = New System.Drawing.Point(-8, 40)
        Me.BottomGroupBox.Name = "GroupBox2"
        Me.BottomGroupBox.Size = New System.Drawing.Size(555, 3)
        Me.BottomGroupBox.TabIndex = 127
        Me.BottomGroupBox.TabStop = False
        Me.BottomGroupBox.Text = "GroupBox2"
        '
        'DescriptionPanel
        '
        Me.DescriptionPanel.BackColor = System.Drawing.SystemColors.Window
        Me.DescriptionPanel.Controls.Add(Me.DescriptionLabel)
        Me.DescriptionPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.DescriptionPanel.Location = New System.Drawing.Point(0, 0)
        Me.DescriptionPanel.Name = "pnldescription"
        Me.DescriptionPanel.Size = New System.Drawing.Size(471, 38)
        Me.DescriptionPanel.TabIndex = 126
        '
        'DescriptionHintLabel
        '
        Me.DescriptionHintLabel.AutoSize = True
        Me.DescriptionHintLabel.Location = New System.Drawing.Point(4, 37)
        Me.DescriptionHintLabel.Name = "Label5"
        Me.DescriptionHintLabel.Size = New System.Drawing.Size(0, 13)
        Me.DescriptionHintLabel.TabIndex = 125
        '
        'tvwUserListServers
        '
        Me.tvwUserListServers.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwUserListServers.HideSelection = False
        Me.tvwUserListServers.Indent = 24
        Me.tvwUserListServers.ItemHeight = 20
        Me.tvwUserListServers.Location = New System.Drawing.Point(1, 73)
        Me.tvwUserListServers.Name = "tvwUserListServers"
        Me.tvwUserListServers.Size = New System.Drawing.Size(470, 226)
        Me.tvwUserListServers.TabIndex = 124
        '
        'frmAccLoadDlg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(471, 346)
        MyBase.CancelButton = Me.CancelButton
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.AddDomainsButton)
        Me.Controls.Add(Me.ClearButton)
        Me.Controls.Add(Me.FindButton)
        Me.Controls.Add(Me.SearchTextBox)
        Me.Controls.Add(Me.FindLabel)
        Me.Controls.Add(Me.TopGroupBox)
        Me.Controls.Add(Me.BottomGroupBox)
        Me.Controls.Add(Me.DescriptionPanel)
        Me.Controls.Add(Me.DescriptionHintLabel)
        Me.Controls.Add(Me.tvwUserListServers)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAccLoadDlg"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Accounts"
        Me.DescriptionPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents AddDomainsButton As System.Windows.Forms.Button
    Friend WithEvents ClearButton As System.Windows.Forms.Button
    Friend WithEvents FindButton As System.Windows.Forms.Button
    Friend WithEvents SearchTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FindLabel As System.Windows.Forms.Label
    Friend WithEvents TopGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents BottomGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents DescriptionPanel As System.Windows.Forms.Panel
    Friend WithEvents DescriptionHintLabel As System.Windows.Forms.Label
    Public WithEvents tvwUserListServers As System.Windows.Forms.TreeView
End Class
End Namespace
