Namespace ARKWECommon
    ''' <summary>
    ''' Asks how an on-screen report is exported: the format (HTML, CSV, Excel, or SQL Server when
    ''' the report supports it), the Excel version and the folder. OK writes the choices into the
    ''' ExportSettingsInfo that InteractiveExportProcess then exports with.
    ''' </summary>
    Public Class ExportOptions
        Inherits System.Windows.Forms.Form

        Private ReadOnly _settings As ExportSettingsInfo
        Friend WithEvents cboFormat As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(110, 12), .Width = 200}
        Friend WithEvents cboXlsVersion As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(110, 42), .Width = 200}
        Friend WithEvents txtFolder As New TextBox With {.Location = New Point(110, 72), .Width = 200}
        Friend WithEvents cmdBrowse As New Button With {.Text = "...", .Location = New Point(316, 71), .Width = 30}
        Friend WithEvents cmdOK As New Button With {.Text = "&OK", .Location = New Point(190, 110)}
        Friend WithEvents cmdCancel As New Button With {.Text = "&Cancel", .Location = New Point(271, 110), .DialogResult = DialogResult.Cancel}

        Public Sub New(ByVal objExportSettings As ExportSettingsInfo)
            _settings = objExportSettings
            Controls.AddRange(New Control() {New Label With {.Text = "Format:", .Location = New Point(12, 15), .AutoSize = True}, New Label With {.Text = "Excel version:", .Location = New Point(12, 45), .AutoSize = True}, New Label With {.Text = "Folder:", .Location = New Point(12, 75), .AutoSize = True}, cboFormat, cboXlsVersion, txtFolder, cmdBrowse, cmdOK, cmdCancel})
            cboFormat.Items.AddRange(New Object() {"HTML", "CSV", "XLS"})
            If objExportSettings.IsSQLExportSupported Then cboFormat.Items.Add("SQL")
            cboFormat.SelectedItem = If(cboFormat.Items.Contains(objExportSettings.ExportFormat), objExportSettings.ExportFormat, "HTML")
            cboXlsVersion.Items.AddRange(New Object() {"2007", "2010", "2013"})
            cboXlsVersion.SelectedIndex = 0
            txtFolder.Text = objExportSettings.ApplicationDirectoryPath
            AcceptButton = cmdOK : CancelButton = cmdCancel
            ClientSize = New Size(360, 144)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False : MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            Name = "ExportOptions" : Text = "Export - " & objExportSettings.ReportName
        End Sub

        Private Sub cboFormat_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboFormat.SelectedIndexChanged
            cboXlsVersion.Enabled = (cboFormat.Text = "XLS")
            txtFolder.Enabled = (cboFormat.Text <> "SQL") : cmdBrowse.Enabled = txtFolder.Enabled
        End Sub

        Private Sub cmdBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBrowse.Click
            Using dlg As New FolderBrowserDialog With {.SelectedPath = txtFolder.Text}
                If dlg.ShowDialog(Me) = DialogResult.OK Then txtFolder.Text = dlg.SelectedPath
            End Using
        End Sub

        Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
            If cboFormat.Text <> "SQL" AndAlso Not System.IO.Directory.Exists(txtFolder.Text) Then
                MsgBox("Select an existing folder.", MsgBoxStyle.Exclamation, "ARKWE")
                Exit Sub
            End If
            _settings.ExportFormat = cboFormat.Text
            _settings.XLSVersion = cboXlsVersion.Text
            If cboFormat.Text <> "SQL" Then _settings.ApplicationDirectoryPath = txtFolder.Text
            DialogResult = DialogResult.OK
            Close()
        End Sub
    End Class
End Namespace
