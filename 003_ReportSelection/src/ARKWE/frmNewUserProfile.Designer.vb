Namespace ARKWE
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewUserProfile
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
        Me.HelpToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.OkButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.MandatoryNoteLabel = New System.Windows.Forms.Label()
        Me.CloseParenLabel = New System.Windows.Forms.Label()
        Me.OpenParenLabel = New System.Windows.Forms.Label()
        Me.UseInfoLabel = New System.Windows.Forms.Label()
        Me.BottomDividerGroupBox = New System.Windows.Forms.GroupBox()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.txtxConfirmPassword = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.ConfirmPasswordMarkLabel = New System.Windows.Forms.Label()
        Me.PasswordMarkLabel = New System.Windows.Forms.Label()
        Me.UserNameMarkLabel = New System.Windows.Forms.Label()
        Me.TopDividerGroupBox = New System.Windows.Forms.GroupBox()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.ConfirmPasswordLabel = New System.Windows.Forms.Label()
        Me.PasswordLabel = New System.Windows.Forms.Label()
        Me.UserNameLabel = New System.Windows.Forms.Label()
        Me.HeaderDescriptionLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'OkButton
        '
        Me.OkButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OkButton.Location = New System.Drawing.Point(249, 251)
        Me.OkButton.Name = "OK_Button"
        Me.OkButton.Size = New System.Drawing.Size(67, 23)
        Me.OkButton.TabIndex = 20
        Me.OkButton.Text = "&OK"
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(322, 251)
        Me.CancelButton.Name = "Cancel_Button"
        Me.CancelButton.Size = New System.Drawing.Size(67, 23)
        Me.CancelButton.TabIndex = 22
        Me.CancelButton.Text = "C&ancel"
        '
        'MandatoryNoteLabel
        '
        Me.MandatoryNoteLabel.AutoSize = True
        Me.MandatoryNoteLabel.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MandatoryNoteLabel.ForeColor = System.Drawing.Color.Red
        Me.MandatoryNoteLabel.Location = New System.Drawing.Point(10, 224)
        Me.MandatoryNoteLabel.Name = "Label6"
        Me.MandatoryNoteLabel.Size = New System.Drawing.Size(114, 13)
        Me.MandatoryNoteLabel.TabIndex = 39
        Me.MandatoryNoteLabel.Text = "* mandatory fields"
        '
        'CloseParenLabel
        '
        Me.CloseParenLabel.AutoSize = True
        Me.CloseParenLabel.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CloseParenLabel.Location = New System.Drawing.Point(120, 224)
        Me.CloseParenLabel.Name = "Label5"
        Me.CloseParenLabel.Size = New System.Drawing.Size(12, 13)
        Me.CloseParenLabel.TabIndex = 38
        Me.CloseParenLabel.Text = ")"
        '
        'OpenParenLabel
        '
        Me.OpenParenLabel.AutoSize = True
        Me.OpenParenLabel.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OpenParenLabel.Location = New System.Drawing.Point(4, 224)
        Me.OpenParenLabel.Name = "Label4"
        Me.OpenParenLabel.Size = New System.Drawing.Size(12, 13)
        Me.OpenParenLabel.TabIndex = 37
        Me.OpenParenLabel.Text = "("
        '
        'UseInfoLabel
        '
        Me.UseInfoLabel.AutoSize = True
        Me.UseInfoLabel.Location = New System.Drawing.Point(110, 67)
        Me.UseInfoLabel.Name = "lblUseInfo"
        Me.UseInfoLabel.Size = New System.Drawing.Size(119, 13)
        Me.UseInfoLabel.TabIndex = 36
        Me.UseInfoLabel.Text = "e.g. , domain\username"
        '
        'BottomDividerGroupBox
        '
        Me.BottomDividerGroupBox.Location = New System.Drawing.Point(-6, 242)
        Me.BottomDividerGroupBox.Name = "GroupBox2"
        Me.BottomDividerGroupBox.Size = New System.Drawing.Size(442, 2)
        Me.BottomDividerGroupBox.TabIndex = 35
        Me.BottomDividerGroupBox.TabStop = False
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(113, 144)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtDescription.Size = New System.Drawing.Size(275, 68)
        Me.txtDescription.TabIndex = 34
        '
        'txtxConfirmPassword
        '
        Me.txtxConfirmPassword.Location = New System.Drawing.Point(113, 114)
        Me.txtxConfirmPassword.Name = "txtxConfirmPassword"
        Me.txtxConfirmPassword.Size = New System.Drawing.Size(275, 20)
        Me.txtxConfirmPassword.TabIndex = 33
        Me.txtxConfirmPassword.UseSystemPasswordChar = True
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(113, 85)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(275, 20)
        Me.txtPassword.TabIndex = 32
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(113, 44)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(275, 20)
        Me.txtUserName.TabIndex = 31
        '
        'ConfirmPasswordMarkLabel
        '
        Me.ConfirmPasswordMarkLabel.AutoSize = True
        Me.ConfirmPasswordMarkLabel.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ConfirmPasswordMarkLabel.ForeColor = System.Drawing.Color.Red
        Me.ConfirmPasswordMarkLabel.Location = New System.Drawing.Point(92, 113)
        Me.ConfirmPasswordMarkLabel.Name = "Label3"
        Me.ConfirmPasswordMarkLabel.Size = New System.Drawing.Size(14, 13)
        Me.ConfirmPasswordMarkLabel.TabIndex = 30
        Me.ConfirmPasswordMarkLabel.Text = "*"
        '
        'PasswordMarkLabel
        '
        Me.PasswordMarkLabel.AutoSize = True
        Me.PasswordMarkLabel.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PasswordMarkLabel.ForeColor = System.Drawing.Color.Red
        Me.PasswordMarkLabel.Location = New System.Drawing.Point(55, 85)
        Me.PasswordMarkLabel.Name = "Label2"
        Me.PasswordMarkLabel.Size = New System.Drawing.Size(14, 13)
        Me.PasswordMarkLabel.TabIndex = 29
        Me.PasswordMarkLabel.Text = "*"
        '
        'UserNameMarkLabel
        '
        Me.UserNameMarkLabel.AutoSize = True
        Me.UserNameMarkLabel.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserNameMarkLabel.ForeColor = System.Drawing.Color.Red
        Me.UserNameMarkLabel.Location = New System.Drawing.Point(64, 44)
        Me.UserNameMarkLabel.Name = "Label1"
        Me.UserNameMarkLabel.Size = New System.Drawing.Size(14, 13)
        Me.UserNameMarkLabel.TabIndex = 28
        Me.UserNameMarkLabel.Text = "*"
        '
        'TopDividerGroupBox
        '
        Me.TopDividerGroupBox.Location = New System.Drawing.Point(-6, 31)
        Me.TopDividerGroupBox.Name = "GroupBox1"
        Me.TopDividerGroupBox.Size = New System.Drawing.Size(438, 2)
        Me.TopDividerGroupBox.TabIndex = 27
        Me.TopDividerGroupBox.TabStop = False
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.AutoSize = True
        Me.DescriptionLabel.Location = New System.Drawing.Point(3, 147)
        Me.DescriptionLabel.Name = "lblProfileDescription"
        Me.DescriptionLabel.Size = New System.Drawing.Size(63, 13)
        Me.DescriptionLabel.TabIndex = 26
        Me.DescriptionLabel.Text = "Description:"
        Me.DescriptionLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'ConfirmPasswordLabel
        '
        Me.ConfirmPasswordLabel.AutoSize = True
        Me.ConfirmPasswordLabel.Location = New System.Drawing.Point(3, 117)
        Me.ConfirmPasswordLabel.Name = "lblConfirmPassword"
        Me.ConfirmPasswordLabel.Size = New System.Drawing.Size(94, 13)
        Me.ConfirmPasswordLabel.TabIndex = 25
        Me.ConfirmPasswordLabel.Text = "Confirm Password:"
        Me.ConfirmPasswordLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'PasswordLabel
        '
        Me.PasswordLabel.AutoSize = True
        Me.PasswordLabel.Location = New System.Drawing.Point(3, 88)
        Me.PasswordLabel.Name = "lblPassword"
        Me.PasswordLabel.Size = New System.Drawing.Size(56, 13)
        Me.PasswordLabel.TabIndex = 24
        Me.PasswordLabel.Text = "Password:"
        Me.PasswordLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'UserNameLabel
        '
        Me.UserNameLabel.AutoSize = True
        Me.UserNameLabel.Location = New System.Drawing.Point(3, 47)
        Me.UserNameLabel.Name = "lblUsername"
        Me.UserNameLabel.Size = New System.Drawing.Size(63, 13)
        Me.UserNameLabel.TabIndex = 23
        Me.UserNameLabel.Text = "User Name:"
        Me.UserNameLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'HeaderDescriptionLabel
        '
        Me.HeaderDescriptionLabel.Location = New System.Drawing.Point(3, 2)
        Me.HeaderDescriptionLabel.Name = "lblHeaderDescription"
        Me.HeaderDescriptionLabel.Size = New System.Drawing.Size(385, 31)
        Me.HeaderDescriptionLabel.TabIndex = 21
        Me.HeaderDescriptionLabel.Text = "Create a new user profile and store it in windows stored usernames and passwords " & _
            "applet."
        '
        'frmNewUserProfile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(391, 276)
        MyBase.CancelButton = Me.CancelButton
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.MandatoryNoteLabel)
        Me.Controls.Add(Me.CloseParenLabel)
        Me.Controls.Add(Me.OpenParenLabel)
        Me.Controls.Add(Me.UseInfoLabel)
        Me.Controls.Add(Me.BottomDividerGroupBox)
        Me.Controls.Add(Me.txtDescription)
        Me.Controls.Add(Me.txtxConfirmPassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.ConfirmPasswordMarkLabel)
        Me.Controls.Add(Me.PasswordMarkLabel)
        Me.Controls.Add(Me.UserNameMarkLabel)
        Me.Controls.Add(Me.TopDividerGroupBox)
        Me.Controls.Add(Me.DescriptionLabel)
        Me.Controls.Add(Me.ConfirmPasswordLabel)
        Me.Controls.Add(Me.PasswordLabel)
        Me.Controls.Add(Me.UserNameLabel)
        Me.Controls.Add(Me.HeaderDescriptionLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmNewUserProfile"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "New User Profile"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents HelpToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents MandatoryNoteLabel As System.Windows.Forms.Label
    Friend WithEvents CloseParenLabel As System.Windows.Forms.Label
    Friend WithEvents OpenParenLabel As System.Windows.Forms.Label
    Friend WithEvents UseInfoLabel As System.Windows.Forms.Label
    Friend WithEvents BottomDividerGroupBox As System.Windows.Forms.GroupBox
    Public WithEvents txtDescription As System.Windows.Forms.TextBox
    Public WithEvents txtxConfirmPassword As System.Windows.Forms.TextBox
    Public WithEvents txtPassword As System.Windows.Forms.TextBox
    Public WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents ConfirmPasswordMarkLabel As System.Windows.Forms.Label
    Friend WithEvents PasswordMarkLabel As System.Windows.Forms.Label
    Friend WithEvents UserNameMarkLabel As System.Windows.Forms.Label
    Friend WithEvents TopDividerGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents ConfirmPasswordLabel As System.Windows.Forms.Label
    Friend WithEvents PasswordLabel As System.Windows.Forms.Label
    Friend WithEvents UserNameLabel As System.Windows.Forms.Label
    Friend WithEvents HeaderDescriptionLabel As System.Windows.Forms.Label

End Class
End Namespace
