Namespace ReportSelection
    ''' <summary>
    ''' Sets the password of the account a scheduled task runs as (m_TaskPWD.m_strRunAs); the
    ''' password is typed twice and kept in m_TaskPWD.m_strPassword when both agree.
    ''' </summary>
    Friend Class PasswordForm
        Inherits System.Windows.Forms.Form

        Public m_TaskPWD As ScheduleSettings

        Friend WithEvents lblRunAs As New Label With {.Location = New Point(12, 12), .AutoSize = True}
        Friend WithEvents txtPassword As New TextBox With {.Location = New Point(130, 38), .Width = 180, .UseSystemPasswordChar = True}
        Friend WithEvents txtConfirm As New TextBox With {.Location = New Point(130, 66), .Width = 180, .UseSystemPasswordChar = True}
        Friend WithEvents cmdOK As New Button With {.Text = "&OK", .Location = New Point(154, 100)}
        Friend WithEvents cmdCancel As New Button With {.Text = "&Cancel", .Location = New Point(235, 100), .DialogResult = DialogResult.Cancel}

        Public Sub New()
            Controls.AddRange(New Control() {lblRunAs, New Label With {.Text = "Password:", .Location = New Point(12, 41), .AutoSize = True}, New Label With {.Text = "Confirm password:", .Location = New Point(12, 69), .AutoSize = True}, txtPassword, txtConfirm, cmdOK, cmdCancel})
            AcceptButton = cmdOK : CancelButton = cmdCancel
            ClientSize = New Size(322, 134)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False : MinimizeBox = False
            StartPosition = FormStartPosition.Manual
            Name = "frmPassword" : Text = "Set Password"
        End Sub

        Private Sub PasswordForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            If m_TaskPWD IsNot Nothing Then lblRunAs.Text = "Run as: " & m_TaskPWD.m_strRunAs
        End Sub

        Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
            If txtPassword.Text <> txtConfirm.Text Then
                MsgBox("The passwords do not match.", MsgBoxStyle.Exclamation, "ARKWE")
                txtConfirm.Focus()
                Exit Sub
            End If
            If m_TaskPWD IsNot Nothing Then m_TaskPWD.m_strPassword = txtPassword.Text
            DialogResult = DialogResult.OK
            Close()
        End Sub
    End Class

    ''' <summary>
    ''' Applies the hosts picked in a host-selection dialog to more reports: lists the reports of
    ''' the wizard's report tree (gSourceTree) with check boxes, and on OK puts the checked ones
    ''' into the dialog's apply-to tree (gApplyToReportsTree) as key and name.
    ''' </summary>
    Public Class frmApplyTo
        Inherits System.Windows.Forms.Form

        Public gApplyToReportsTree As TreeView
        Public gSourceTree As TreeView

        Friend WithEvents lstReports As New CheckedListBox With {.Location = New Point(12, 30), .Size = New Size(300, 220), .CheckOnClick = True}
        Friend WithEvents cmdOK As New Button With {.Text = "&OK", .Location = New Point(156, 260)}
        Friend WithEvents cmdCancel As New Button With {.Text = "&Cancel", .Location = New Point(237, 260), .DialogResult = DialogResult.Cancel}
        Private ReadOnly _reports As New List(Of TreeNode)

        Public Sub New()
            Controls.AddRange(New Control() {New Label With {.Text = "Apply the selection to these reports:", .Location = New Point(12, 10), .AutoSize = True}, lstReports, cmdOK, cmdCancel})
            AcceptButton = cmdOK : CancelButton = cmdCancel
            ClientSize = New Size(324, 294)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False : MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            Name = "frmApplyTo" : Text = "Apply To Reports"
        End Sub

        ' The reports are the leaf nodes of the source tree (categories hold reports).
        Private Sub AddReports(ByVal nodes As TreeNodeCollection)
            For Each node As TreeNode In nodes
                If node.Nodes.Count = 0 Then _reports.Add(node) Else AddReports(node.Nodes)
            Next
        End Sub

        Private Sub frmApplyTo_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            _reports.Clear() : lstReports.Items.Clear()
            If gSourceTree IsNot Nothing Then AddReports(gSourceTree.Nodes)
            For Each node As TreeNode In _reports
                lstReports.Items.Add(node.Text, gApplyToReportsTree IsNot Nothing AndAlso gApplyToReportsTree.Nodes.ContainsKey(node.Name))
            Next
        End Sub

        Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
            If gApplyToReportsTree IsNot Nothing Then
                gApplyToReportsTree.Nodes.Clear()
                For i As Integer = 0 To _reports.Count - 1
                    If lstReports.GetItemChecked(i) Then gApplyToReportsTree.Nodes.Add(_reports(i).Name, _reports(i).Text)
                Next
            End If
            DialogResult = DialogResult.OK
            Close()
        End Sub
    End Class

    ''' <summary>The licence agreement (License.txt in the program folder).</summary>
    Public Class frmLicense
        Inherits System.Windows.Forms.Form

        Friend WithEvents txtLicense As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Location = New Point(12, 12), .Size = New Size(460, 300)}
        Friend WithEvents cmdClose As New Button With {.Text = "&Close", .Location = New Point(397, 322), .DialogResult = DialogResult.Cancel}

        Public Sub New()
            Controls.AddRange(New Control() {txtLicense, cmdClose})
            CancelButton = cmdClose
            ClientSize = New Size(484, 356)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False : MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            Name = "frmLicense" : Text = "License Agreement"
        End Sub

        Private Sub frmLicense_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            Dim strFile As String = DomainTreeBuilder.ProgramFilePath("License.txt", True)
            If System.IO.File.Exists(strFile) Then txtLicense.Text = System.IO.File.ReadAllText(strFile)
        End Sub
    End Class
End Namespace
