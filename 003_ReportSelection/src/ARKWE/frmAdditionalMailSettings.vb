' Collects the SMTP server and the From and To address settings in a dialog that closes with OK
' only after the server and From fields pass validation. Otherwise it shows a balloon tip at the
' offending box. On load, server and From boxes that already hold text become read-only, and
' IsValidMailAddress supplies the format check used by OK.
Imports ARKWECommon.mGlob

Namespace ARKWE
Public Class frmAdditionalMailSettings
    Public Const MODULE_NAME = "ARKWE-Main-frmAdditionalMailSettings"

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        ' Checks run in order: server present, From present, then From format. Only the first
        ' failure gets a tip, and the dialog stays open.
        If Not SmtpServerBox.Text.Trim() = "" Then
            If Not FromAddressBox.Text.Trim() = "" Then
                If IsValidMailAddress(FromAddressBox.Text) Then
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                Else
                    ShowFormTip("Enter a valid From address in someone@example.com format.", FromAddressBox)
                    ShowFormTip("Enter a valid From address in someone@example.com format.", FromAddressBox)
                End If
            Else
                ShowFormTip("Enter a value for 'From' address.", FromAddressBox)
                ShowFormTip("Enter a value for 'From' address.", FromAddressBox)
                FromAddressBox.Focus()
            End If
        Else
            ShowFormTip("Enter SMTP server name.", SmtpServerBox)
            ShowFormTip("Enter SMTP server name.", SmtpServerBox)
            SmtpServerBox.Focus()
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelActionButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Public Sub ShowFormTip(ByVal msg As String, ByVal wnd As System.Windows.Forms.IWin32Window)
        ' Styles the shared Infotip as an informational balloon titled E-mail before showing msg
        ' at the given control.
        With (Infotip)
            Call .GetToolTip(wnd)
            .ToolTipIcon = ToolTipIcon.Info
            .ToolTipTitle = "E-mail"
            .ShowAlways = False
            .IsBalloon = True
            Call .Show(msg, wnd)
        End With
    End Sub

    Private Sub frmAdditionalMailSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Prefilled server and From values are locked, while the To box stays editable and is
            ' only whitened when it has text.
            If Not SmtpServerBox.Text.Trim() = "" Then
                SmtpServerBox.ReadOnly = True
            Else
                SmtpServerBox.ReadOnly = False
            End If
            If Not FromAddressBox.Text.Trim() = "" Then
                FromAddressBox.ReadOnly = True
            Else
                FromAddressBox.ReadOnly = False
            End If
            If Not ToAddressBox.Text.Trim() = "" Then
                ToAddressBox.BackColor = Color.White
            Else
                ToAddressBox.ReadOnly = False
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmAdditionalMailSettings_Load")
        End Try
    End Sub

    'Validates the e-mail address.
    Public Function IsValidMailAddress(ByVal EmailAddress As String) As Boolean
        Dim Result As Boolean = False
        Dim EmailArray As String() = {}

        Try
            ' Null or empty input leaves Result False, and each Exit Try below also skips to
            ' Finally with Result still False.
            If Not String.IsNullOrEmpty(EmailAddress) Then
                EmailAddress = EmailAddress.Trim()

                If EmailAddress.Contains("@") = False Then Exit Try
                If EmailAddress.StartsWith(".") = True Then Exit Try
                If EmailAddress.EndsWith(".") = True Then Exit Try
                If EmailAddress.Contains("..") = True Then Exit Try
                If EmailAddress.StartsWith("@") = True Then Exit Try
                If EmailAddress.EndsWith("@") = True Then Exit Try

                EmailArray = EmailAddress.Split("@"c)

                If EmailArray.GetUpperBound(0) > 1 Then Exit Try
                If EmailArray(1).Contains(".") = False Then Exit Try
                If EmailArray(1).StartsWith("-") = True Then Exit Try
                If EmailArray(0).EndsWith(".") = True Then Exit Try

                Result = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsValidMailAddress")
            Result = False
        Finally
            ' Assigning the return value here covers every path, including a caught exception.
            IsValidMailAddress = Result
        End Try
    End Function
End Class
End Namespace
