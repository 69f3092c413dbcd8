' Collects and stores the mail settings used to send validation errors from the power export form,
' using the shared _backupSettings dialog as the editor. The button handler and
' SetVisbiltyForValidationEmailOption act only when chkValidateError and DefaultOptionRadio are
' both checked. They load the stored Validation* values into the dialog, show it, and copy the
' edited values back only on OK. Two helpers convert twips to pixels at the screen's DPI.
Imports ARKWECommon
Imports IxtaVik
Imports Reporting

Namespace ReportSelection
Partial Friend Class PowerExportForm
    Inherits System.Windows.Forms.Form

    Private Sub OnValidationEmailDetails(ByVal sender As System.Object, ByVal e As EventArgs) Handles ErrorDetailsButton.Click
        Try
            If chkValidateError.Checked = True AndAlso DefaultOptionRadio.Checked Then
                _backupSettings.ToAddressBox.Text = ValidationToAddress
                _backupSettings.SmtpServerBox.Text = ValidationMailServer
                _backupSettings.FromAddressBox.Text = ValidationFromAddress
                ' Subject and body are copied in only when they hold text, so an empty stored
                ' value leaves whatever the dialog already shows.
                If Not String.IsNullOrEmpty(ValidationMailSubject) Then
                    _backupSettings.MailSubjectBox.Text = ValidationMailSubject
                End If
                If Not String.IsNullOrEmpty(ValidationMailBody) Then
                    _backupSettings.MailBodyBox.Text = ValidationMailBody
                End If

                ' Cancelling discards the edits, because the stored values change only on OK, and
                ' then all five are read back together.
                If _backupSettings.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    ValidationToAddress = _backupSettings.ToAddressBox.Text
                    ValidationMailServer = _backupSettings.SmtpServerBox.Text
                    ValidationMailSubject = _backupSettings.MailSubjectBox.Text
                    ValidationFromAddress = _backupSettings.FromAddressBox.Text
                    ValidationMailBody = _backupSettings.MailBodyBox.Text
                End If
            End If
        Catch ex As Exception
            ' Failures are logged under this form and handler name and are not shown to the user.
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "ValidationEmailDetails")
        End Try

    End Sub
    ''' <summary>
    ''' Returns True when no validation email is needed, when server, from and to addresses are
    ''' already set, or when the user confirms the dialog with OK. Returns False if the dialog is
    ''' cancelled or an exception is logged.
    ''' </summary>
    Public Function SetVisbiltyForValidationEmailOption() As Boolean
        Dim mValidationEmailEntered As Boolean = False

        Try
            If chkValidateError.Checked = True AndAlso DefaultOptionRadio.Checked Then
                _backupSettings.ToAddressBox.Text = ValidationToAddress
                _backupSettings.SmtpServerBox.Text = ValidationMailServer
                _backupSettings.FromAddressBox.Text = ValidationFromAddress

                ' The dialog opens only if one of these three required fields is null or empty.
                ' Subject and body are optional and are neither checked nor preloaded here.
                If String.IsNullOrEmpty(ValidationMailServer) OrElse String.IsNullOrEmpty(ValidationFromAddress) OrElse String.IsNullOrEmpty(ValidationToAddress) Then

                    If _backupSettings.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        ValidationToAddress = _backupSettings.ToAddressBox.Text
                        ValidationMailServer = _backupSettings.SmtpServerBox.Text
                        ValidationMailSubject = _backupSettings.MailSubjectBox.Text
                        ValidationFromAddress = _backupSettings.FromAddressBox.Text
                        ValidationMailBody = _backupSettings.MailBodyBox.Text
                        mValidationEmailEntered = True
                    End If
                Else
                    mValidationEmailEntered = True
                End If

            Else
                mValidationEmailEntered = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "SetVisbiltyForValidationEmailOption")
        End Try

        Return mValidationEmailEntered

    End Function

    Private Sub SyncEnabledWithCheckBox(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DefaultOptionRadio.CheckedChanged
        ' The details button can be used only while the default option radio is selected.
        ErrorDetailsButton.Enabled = CBool(IIf(DefaultOptionRadio.Checked, True, False))
    End Sub

    Private Function ConvertTwipsToPixelsY(ByVal y As Double) As Double
        Dim NumPixels As Double
        Dim TempGraphics As Graphics
        NumPixels = 0
        TempGraphics = CreateGraphics()
        ' A twip is 1/1440 inch, so at 96 DPI, 1440 twips give 96 pixels and 720 twips give 48.
        NumPixels = y * TempGraphics.DpiY() / 1440
        TempGraphics.Dispose()
        ConvertTwipsToPixelsY = NumPixels
    End Function

    Private Function ConvertTwipsToPixelsX(ByVal x As Double) As Double
        Dim NumPixels As Double
        Dim TempGraphics As Graphics
        NumPixels = 0
        TempGraphics = CreateGraphics()
        ' This is the same conversion using the horizontal DPI, which can differ from the vertical
        ' one.
        NumPixels = x * TempGraphics.DpiX() / 1440
        TempGraphics.Dispose()
        ConvertTwipsToPixelsX = NumPixels
    End Function

#Region "Enumerations"
    Public Enum ReportCategory As Integer
        BuiltinReportCategory_Unknown = 0
        BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS = 1
        BuiltinReportCategory_PERMISSIONS_REPORTS = 2
    End Enum

#End Region

End Class
End Namespace
