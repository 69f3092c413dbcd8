<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmProgressDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgressDialog))
        Me.Picture1 = New System.Windows.Forms.PictureBox()
        Me.txtCurrentProcessDescription = New System.Windows.Forms.RichTextBox()
        Me.txtOverallProcessDescription = New System.Windows.Forms.RichTextBox()
        Me.txtHidden = New System.Windows.Forms.TextBox()
        Me.pbrProgress = New System.Windows.Forms.ProgressBar()
        Me.lblOverallProcessDescription = New System.Windows.Forms.Label()
        Me.lblCurrentProcessDescription = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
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
        Me.Picture1.Location = New System.Drawing.Point(3, 5)
        Me.Picture1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(40, 35)
        Me.Picture1.TabIndex = 17
        Me.Picture1.TabStop = False
        '
        'txtCurrentProcessDescription
        '
        Me.txtCurrentProcessDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCurrentProcessDescription.Location = New System.Drawing.Point(50, 68)
        Me.txtCurrentProcessDescription.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtCurrentProcessDescription.Name = "txtCurrentProcessDescription"
        Me.txtCurrentProcessDescription.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.txtCurrentProcessDescription.Size = New System.Drawing.Size(22, 27)
        Me.txtCurrentProcessDescription.TabIndex = 16
        Me.txtCurrentProcessDescription.Text = ""
        '
        'txtOverallProcessDescription
        '
        Me.txtOverallProcessDescription.Location = New System.Drawing.Point(50, 12)
        Me.txtOverallProcessDescription.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtOverallProcessDescription.Name = "txtOverallProcessDescription"
        Me.txtOverallProcessDescription.Size = New System.Drawing.Size(286, 29)
        Me.txtOverallProcessDescription.TabIndex = 15
        Me.txtOverallProcessDescription.Text = ""
        '
        'txtHidden
        '
        Me.txtHidden.Location = New System.Drawing.Point(10, 116)
        Me.txtHidden.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.txtHidden.Multiline = True
        Me.txtHidden.Name = "txtHidden"
        Me.txtHidden.Size = New System.Drawing.Size(75, 21)
        Me.txtHidden.TabIndex = 13
        Me.txtHidden.Visible = False
        '
        'pbrProgress
        '
        Me.pbrProgress.Location = New System.Drawing.Point(7, 90)
        Me.pbrProgress.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.pbrProgress.Name = "pbrProgress"
        Me.pbrProgress.Size = New System.Drawing.Size(329, 22)
        Me.pbrProgress.TabIndex = 14
        '
        'lblOverallProcessDescription
        '
        Me.lblOverallProcessDescription.Location = New System.Drawing.Point(46, 4)
        Me.lblOverallProcessDescription.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblOverallProcessDescription.Name = "lblOverallProcessDescription"
        Me.lblOverallProcessDescription.Size = New System.Drawing.Size(225, 51)
        Me.lblOverallProcessDescription.TabIndex = 11
        '
        'lblCurrentProcessDescription
        '
        Me.lblCurrentProcessDescription.Location = New System.Drawing.Point(7, 61)
        Me.lblCurrentProcessDescription.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCurrentProcessDescription.Name = "lblCurrentProcessDescription"
        Me.lblCurrentProcessDescription.Size = New System.Drawing.Size(329, 34)
        Me.lblCurrentProcessDescription.TabIndex = 12
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(140, 114)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 18
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmProgressDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.ClientSize = New System.Drawing.Size(349, 141)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.Picture1)
        Me.Controls.Add(Me.txtCurrentProcessDescription)
        Me.Controls.Add(Me.txtOverallProcessDescription)
        Me.Controls.Add(Me.txtHidden)
        Me.Controls.Add(Me.pbrProgress)
        Me.Controls.Add(Me.lblOverallProcessDescription)
        Me.Controls.Add(Me.lblCurrentProcessDescription)
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmProgressDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "0% "
        CType(Me.Picture1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents Picture1 As System.Windows.Forms.PictureBox
    Public WithEvents txtCurrentProcessDescription As System.Windows.Forms.RichTextBox
    Friend WithEvents txtOverallProcessDescription As System.Windows.Forms.RichTextBox
    Friend WithEvents txtHidden As System.Windows.Forms.TextBox
    Friend WithEvents pbrProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents lblOverallProcessDescription As System.Windows.Forms.Label
    Friend WithEvents lblCurrentProcessDescription As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button

End Class
