Namespace ReportSelection
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProgressDialog
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        Try
            If Disposing Then
                If Not _componentContainer Is Nothing Then
                    _componentContainer.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(Disposing)
        End Try
    End Sub
    'Required by the Windows Form Designer
    Private _componentContainer As System.ComponentModel.IContainer
    Public WithEvents Picture1 As System.Windows.Forms.PictureBox
    Public WithEvents txtCurrentProcessDescription As System.Windows.Forms.RichTextBox
    Friend WithEvents _txtOverallProcessDescription As System.Windows.Forms.RichTextBox
    Friend WithEvents _txtHidden As System.Windows.Forms.TextBox
    Friend WithEvents OverallProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents OverallDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents CurrentDescriptionLabel As System.Windows.Forms.Label
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ProgressDialog))
        Me.Picture1 = New System.Windows.Forms.PictureBox
        Me.txtCurrentProcessDescription = New System.Windows.Forms.RichTextBox
        Me._txtOverallProcessDescription = New System.Windows.Forms.RichTextBox
        Me._txtHidden = New System.Windows.Forms.TextBox
        Me.OverallProgressBar = New System.Windows.Forms.ProgressBar
        Me.OverallDescriptionLabel = New System.Windows.Forms.Label
        Me.CurrentDescriptionLabel = New System.Windows.Forms.Label
        Me.CancelButton = New System.Windows.Forms.Button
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
        Me.Picture1.Location = New System.Drawing.Point(3, 12)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(33, 31)
        Me.Picture1.TabIndex = 17
        Me.Picture1.TabStop = False
        '
        'txtCurrentProcessDescription
        '
        Me.txtCurrentProcessDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCurrentProcessDescription.Location = New System.Drawing.Point(36, 71)
        Me.txtCurrentProcessDescription.Name = "txtCurrentProcessDescription"
        Me.txtCurrentProcessDescription.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.txtCurrentProcessDescription.Size = New System.Drawing.Size(19, 29)
        Me.txtCurrentProcessDescription.TabIndex = 16
        Me.txtCurrentProcessDescription.Text = ""
        '
        'txtOverallProcessDescription
        '
        Me._txtOverallProcessDescription.Location = New System.Drawing.Point(42, 13)
        Me._txtOverallProcessDescription.Name = "txtOverallProcessDescription"
        Me._txtOverallProcessDescription.Size = New System.Drawing.Size(290, 31)
        Me._txtOverallProcessDescription.TabIndex = 15
        Me._txtOverallProcessDescription.Text = ""
        '
        'txtHidden
        '
        Me._txtHidden.Location = New System.Drawing.Point(1, 120)
        Me._txtHidden.Multiline = True
        Me._txtHidden.Name = "txtHidden"
        Me._txtHidden.Size = New System.Drawing.Size(75, 21)
        Me._txtHidden.TabIndex = 13
        Me._txtHidden.Visible = False
        '
        'pbrProgress
        '
        Me.OverallProgressBar.Location = New System.Drawing.Point(13, 88)
        Me.OverallProgressBar.Name = "pbrProgress"
        Me.OverallProgressBar.Size = New System.Drawing.Size(306, 20)
        Me.OverallProgressBar.TabIndex = 14
        '
        'lblOverallProcessDescription
        '
        Me.OverallDescriptionLabel.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OverallDescriptionLabel.Location = New System.Drawing.Point(39, 3)
        Me.OverallDescriptionLabel.Name = "lblOverallProcessDescription"
        Me.OverallDescriptionLabel.Size = New System.Drawing.Size(225, 51)
        Me.OverallDescriptionLabel.TabIndex = 11
        '
        'lblCurrentProcessDescription
        '
        Me.CurrentDescriptionLabel.Location = New System.Drawing.Point(11, 65)
        Me.CurrentDescriptionLabel.Name = "lblCurrentProcessDescription"
        Me.CurrentDescriptionLabel.Size = New System.Drawing.Size(321, 20)
        Me.CurrentDescriptionLabel.TabIndex = 12
        '
        'cmdCancel
        '
        Me.CancelButton.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CancelButton.Location = New System.Drawing.Point(134, 113)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(75, 25)
        Me.CancelButton.TabIndex = 10
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseMnemonic = False
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'frmProgressDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(5.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(344, 143)
        Me.ControlBox = False
        Me.Controls.Add(Me.Picture1)
        Me.Controls.Add(Me.txtCurrentProcessDescription)
        Me.Controls.Add(Me._txtOverallProcessDescription)
        Me.Controls.Add(Me._txtHidden)
        Me.Controls.Add(Me.OverallProgressBar)
        Me.Controls.Add(Me.OverallDescriptionLabel)
        Me.Controls.Add(Me.CurrentDescriptionLabel)
        Me.Controls.Add(Me.CancelButton)
        Me.Font = New System.Drawing.Font("Arial Narrow", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmProgressDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "0%"
        CType(Me.Picture1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region 
End Class
End Namespace
