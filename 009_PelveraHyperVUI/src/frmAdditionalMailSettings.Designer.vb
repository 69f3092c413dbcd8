<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAdditionalMailSettings
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblMailserver = New System.Windows.Forms.Label()
        Me.txtMailserver = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.lblFromAddress = New System.Windows.Forms.Label()
        Me.txtFromAddress = New System.Windows.Forms.TextBox()
        Me.lblSubject = New System.Windows.Forms.Label()
        Me.txtSubject = New System.Windows.Forms.TextBox()
        Me.RichTextMailbody = New System.Windows.Forms.RichTextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.lblMailserver.Location = New System.Drawing.Point(12, 15)
        Me.lblMailserver.Size = New System.Drawing.Size(90, 20)
        Me.lblMailserver.Text = "SMTP server"
        Me.txtMailserver.Location = New System.Drawing.Point(108, 12)
        Me.txtMailserver.Size = New System.Drawing.Size(200, 20)
        Me.lblPort.Location = New System.Drawing.Point(314, 15)
        Me.lblPort.Size = New System.Drawing.Size(30, 20)
        Me.lblPort.Text = "Port"
        Me.txtPort.Location = New System.Drawing.Point(350, 12)
        Me.txtPort.Size = New System.Drawing.Size(50, 20)
        Me.txtPort.Text = "25"
        Me.lblFromAddress.Location = New System.Drawing.Point(12, 41)
        Me.lblFromAddress.Size = New System.Drawing.Size(90, 20)
        Me.lblFromAddress.Text = "From"
        Me.txtFromAddress.Location = New System.Drawing.Point(108, 38)
        Me.txtFromAddress.Size = New System.Drawing.Size(292, 20)
        Me.lblSubject.Location = New System.Drawing.Point(12, 67)
        Me.lblSubject.Size = New System.Drawing.Size(90, 20)
        Me.lblSubject.Text = "Subject"
        Me.txtSubject.Location = New System.Drawing.Point(108, 64)
        Me.txtSubject.Size = New System.Drawing.Size(292, 20)
        Me.RichTextMailbody.Location = New System.Drawing.Point(12, 92)
        Me.RichTextMailbody.Size = New System.Drawing.Size(388, 120)
        Me.btnOK.Location = New System.Drawing.Point(244, 222)
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.Text = "OK"
        Me.btnCancel.Location = New System.Drawing.Point(325, 222)
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.Text = "Cancel"
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(412, 257)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblMailserver, Me.txtMailserver, Me.lblPort, Me.txtPort, Me.lblFromAddress, Me.txtFromAddress, Me.lblSubject, Me.txtSubject, Me.RichTextMailbody, Me.btnOK, Me.btnCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "E-mail Settings"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblMailserver As System.Windows.Forms.Label
    Friend WithEvents txtMailserver As System.Windows.Forms.TextBox
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents lblFromAddress As System.Windows.Forms.Label
    Friend WithEvents txtFromAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblSubject As System.Windows.Forms.Label
    Friend WithEvents txtSubject As System.Windows.Forms.TextBox
    Friend WithEvents RichTextMailbody As System.Windows.Forms.RichTextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
