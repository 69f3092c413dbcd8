Imports Pelvera.Hyper_V.UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSplash
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
       
            If Disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            MyBase.Dispose(Disposing)
       
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSplash))
        Me.Lbldbcheck = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.imgLogo = New System.Windows.Forms.ImageList(Me.components)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Lbldbcheck
        '
        Me.Lbldbcheck.BackColor = System.Drawing.Color.Transparent
        Me.Lbldbcheck.Cursor = System.Windows.Forms.Cursors.Default
        Me.Lbldbcheck.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Lbldbcheck.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Lbldbcheck.Location = New System.Drawing.Point(22, 196)
        Me.Lbldbcheck.Name = "Lbldbcheck"
        Me.Lbldbcheck.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Lbldbcheck.Size = New System.Drawing.Size(432, 18)
        Me.Lbldbcheck.TabIndex = 4
        '
        'PictureBox1
        '
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(474, 314)
        Me.PictureBox1.TabIndex = 5
        Me.PictureBox1.TabStop = False
        '
        'imgLogo
        '
        Me.imgLogo.ImageStream = CType(resources.GetObject("imgLogo.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgLogo.TransparentColor = System.Drawing.Color.Transparent
        Me.imgLogo.Images.SetKeyName(0, "Hyper-V-png.png")
        Me.imgLogo.Images.SetKeyName(1, "hyperVIcon.png")
        '
        'frmSplash
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(474, 314)
        Me.ControlBox = False
        Me.Controls.Add(Me.Lbldbcheck)
        Me.Controls.Add(Me.PictureBox1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSplash"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents imgLogo As System.Windows.Forms.ImageList
    Private WithEvents Lbldbcheck As System.Windows.Forms.Label
End Class
