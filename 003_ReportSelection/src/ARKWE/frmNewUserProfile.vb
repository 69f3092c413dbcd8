' Dialog that collects a user name, password and password confirmation, and closes with an OK
' result only when the input passes every check. OkButton first calls ValidateInput, then checks
' the trimmed name with IsValidProfileName using a backslash separator. Outside edit mode it also
' rejects a name that ProfileManagment.IsProfileExists already reports. IsEdit must be set before
' OK is pressed, because it decides whether that existence check runs.
Option Strict Off
Option Explicit On
Namespace ARKWE
Public Class frmNewUserProfile
    Public Const MODULE_NAME As String = "ARKWE-Main-frmNewUserProfile"
    Public Const DESCRIPTION As String = "Create a new user profile and store it in windows stored usernames and passwords applet."
    ''' <summary>
    ''' Backing value for IsEdit; False by default, so the dialog starts in create mode unless a
    ''' caller sets it.
    ''' </summary>
    Private _IsEdit As Boolean

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Try
            If ValidateInput() Then
                ' Checks run in order: empty fields and password match first, then name format,
                ' then duplicates. On any failure the dialog stays open and a tip or message
                ' points at the problem.
                If ReportSelection.DomainTreeBuilder.IsValidProfileName(txtUserName.Text.Trim().ToString, "\") Then
                    If IsEdit = True Then
                        Me.DialogResult = System.Windows.Forms.DialogResult.OK
                        Me.Close()
                    Else
                        ' Edit mode skips this lookup, so an existing name is accepted when
                        ' editing but rejected when creating.
                        If ARKWECommon.ProfileManagment.IsProfileExists(txtUserName.Text.Trim().ToString) = False Then
                            Me.DialogResult = System.Windows.Forms.DialogResult.OK
                            Me.Close()
                        Else
                            MessageBox.Show("'" + txtUserName.Text.Trim().ToString + "'" + Space(1) + "already exists.", "New Profile", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    End If
                Else
                    ReportSelection.DomainTreeBuilder.ShowTip(HelpToolTip, "Please retype your user name in one of the following formats:" + vbCrLf + " domain\username (or workgroup\username or computername\username)", txtUserName, "Stored User Names and Passwords", ToolTipIcon.Info)
                    ReportSelection.DomainTreeBuilder.ShowTip(HelpToolTip, "Please retype your user name in one of the following formats:" + vbCrLf + " domain\username (or workgroup\username or computername\username)", txtUserName, "Stored User Names and Passwords", ToolTipIcon.Info)
                End If
            End If
        Catch ex As Exception
            ' The exception is logged and not rethrown, so the form stays open with no
            ' DialogResult set.
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OK_Button_Click")
        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        ' Cancel lets the caller tell a dismissed dialog from a confirmed one.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub txtDescription_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDescription.TextChanged

    End Sub

    ''' <summary>
    ''' Returns True only when all three fields are non-blank and the two passwords match. Any
    ''' exception is logged and the function ends without reaching a Return, so it yields the
    ''' Boolean default, False.
    ''' </summary>
    Public Function ValidateInput() As Boolean
        Dim blnValid As Boolean = False
        Try
            ' Emptiness is tested on trimmed text, so a field holding only spaces counts as empty.
            If Not String.IsNullOrEmpty(txtUserName.Text.Trim().ToString()) Then
                If Not String.IsNullOrEmpty(txtPassword.Text.Trim().ToString()) Then
                    If Not String.IsNullOrEmpty(txtxConfirmPassword.Text.Trim().ToString()) Then
                        ' The match uses untrimmed text with an ordinal, case-sensitive
                        ' comparison, so "abc " and "abc" do not match even though both pass the
                        ' emptiness checks.
                        If String.Equals(txtPassword.Text.ToString(), txtxConfirmPassword.Text.ToString()) Then
                            blnValid = True
                        Else
                            ReportSelection.DomainTreeBuilder.ShowTip(HelpToolTip, "Password and confirm password must be same.", txtPassword, "ARKWE", ToolTipIcon.Info)
                            ReportSelection.DomainTreeBuilder.ShowTip(HelpToolTip, "Password and confirm password must be same.", txtPassword, "ARKWE", ToolTipIcon.Info)
                        End If
                    Else
                        ReportSelection.DomainTreeBuilder.ShowTip(HelpToolTip, "Enter password.", txtxConfirmPassword, "ARKWE", ToolTipIcon.Info)
                        ReportSelection.DomainTreeBuilder.ShowTip(HelpToolTip, "Enter password.", txtxConfirmPassword, "ARKWE", ToolTipIcon.Info)
                    End If
                Else
                    ReportSelection.DomainTreeBuilder.ShowTip(HelpToolTip, "Enter password.", txtPassword, "ARKWE", ToolTipIcon.Info)
                    ReportSelection.DomainTreeBuilder.ShowTip(HelpToolTip, "Enter password.", txtPassword, "ARKWE", ToolTipIcon.Info)
                End If
            Else
                ReportSelection.DomainTreeBuilder.ShowTip(HelpToolTip, "Please retype your user name in one of the following formats:" + vbCrLf + " domain\username (or workgroup\username or computername\username)", txtUserName, "ARKWE", ToolTipIcon.Info)
                ReportSelection.DomainTreeBuilder.ShowTip(HelpToolTip, "Please retype your user name in one of the following formats:" + vbCrLf + " domain\username (or workgroup\username or computername\username)", txtUserName, "ARKWE", ToolTipIcon.Info)
            End If
            Return blnValid
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateInput")
        End Try
    End Function
    ''' <summary>
    ''' Read by OK_Button_Click to choose between edit and create validation.
    ''' </summary>
    Public Property IsEdit() As Boolean
        Get
            Return _IsEdit
        End Get
        Set(ByVal value As Boolean)
            _IsEdit = value
        End Set
    End Property
End Class
End Namespace
