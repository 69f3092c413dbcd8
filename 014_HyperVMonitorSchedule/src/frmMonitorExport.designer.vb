<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMonitorExport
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMonitorExport))
        Me.HYPERVMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.HideMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LblStatus = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.HYPERVMNotification = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.vssProgBar = New System.Windows.Forms.ProgressBar()
        Me.HYPERVMenuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'SELLETOMenuStrip
        '
        Me.HYPERVMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HideMenuItem, Me.ShowMenuItem})
        Me.HYPERVMenuStrip.Name = "SELLETOMenuStrip"
        Me.HYPERVMenuStrip.Size = New System.Drawing.Size(104, 48)
        '
        'HideMenuItem
        '
        Me.HideMenuItem.Name = "HideMenuItem"
        Me.HideMenuItem.Size = New System.Drawing.Size(103, 22)
        Me.HideMenuItem.Text = "Hide"
        '
        'ShowMenuItem
        '
        Me.ShowMenuItem.Name = "ShowMenuItem"
        Me.ShowMenuItem.Size = New System.Drawing.Size(103, 22)
        Me.ShowMenuItem.Text = "Show"
        '
        'LblStatus
        '
        Me.LblStatus.BackColor = System.Drawing.SystemColors.Control
        Me.LblStatus.Cursor = System.Windows.Forms.Cursors.Default
        Me.LblStatus.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblStatus.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LblStatus.Location = New System.Drawing.Point(7, 5)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LblStatus.Size = New System.Drawing.Size(305, 47)
        Me.LblStatus.TabIndex = 14
        Me.LblStatus.Text = "Status : "
        '
        'HYPERVMNotification
        '
        Me.HYPERVMNotification.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.HYPERVMNotification.BalloonTipText = "HYPERV Monitor Scheduler"
        Me.HYPERVMNotification.BalloonTipTitle = "HYPERV"
        Me.HYPERVMNotification.ContextMenuStrip = Me.HYPERVMenuStrip
        Me.HYPERVMNotification.Icon = CType(resources.GetObject("HYPERVMNotification.Icon"), System.Drawing.Icon)
        Me.HYPERVMNotification.Text = "HYPERV Monitor Scheduler"
        Me.HYPERVMNotification.Visible = True
        '
        'vssProgBar
        '
        Me.vssProgBar.Location = New System.Drawing.Point(8, 64)
        Me.vssProgBar.Name = "vssProgBar"
        Me.vssProgBar.Size = New System.Drawing.Size(323, 19)
        Me.vssProgBar.TabIndex = 15
        '
        'frmMonitorExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(336, 93)
        Me.Controls.Add(Me.LblStatus)
        Me.Controls.Add(Me.vssProgBar)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmMonitorExport"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Data Collector"
        Me.HYPERVMenuStrip.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents HYPERVMenuStrip As System.Windows.Forms.ContextMenuStrip
    Public WithEvents HideMenuItem As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents ShowMenuItem As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents LblStatus As System.Windows.Forms.Label
    Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents HYPERVMNotification As System.Windows.Forms.NotifyIcon
    Friend WithEvents vssProgBar As System.Windows.Forms.ProgressBar
End Class
