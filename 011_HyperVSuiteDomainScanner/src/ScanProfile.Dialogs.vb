Imports System.Windows.Forms

''' <summary>
''' The dialogs of the scan profiles: one profile (its name and hosts, one a line) and the profile
''' manager (the saved profiles, with New and Edit). Flags is the profile type new profiles are
''' saved with; ProfileDialogButtons chooses the manager's buttons.
''' </summary>
Partial Public Class ScanProfile

    Public Enum ScanProfileDialogResultEnum
        spdrOkButtonPressed = 1
        spdrCancelButtonPressed = 2
        spdrCloseButtonPressed = 3
    End Enum

    Public Enum ScanProfileDialogStyleEnum
        spDialogStyleApplyCancel = 0
        spDialogStyleOKCancel = 1
        spDialogStyleClose = 2
    End Enum

    Public Property ProfileDialogButtons As ScanProfileDialogStyleEnum = ScanProfileDialogStyleEnum.spDialogStyleOKCancel
    Public Property Flags As Integer = ScanProfileTypeEnum.HyperV

    ''' <summary>
    ''' Creates (CreateNew) or edits (CreateAlways) the profile strProfileName; on OK it is saved and
    ''' varProfileInfo is its ProfileInfo, marked dirty.
    ''' </summary>
    Public Function InvokeDialog(ByVal eDisposition As ScanProfileCreationDispositionEnum, ByVal strProfileName As String, ByRef varProfileInfo As Object) As ScanProfileDialogResultEnum
        Dim frm As New Form With {.Text = "Scan Profile", .Width = 360, .Height = 360, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False}
        Dim txtName As New TextBox With {.Left = 10, .Top = 10, .Width = 320, .Text = strProfileName, .ReadOnly = (eDisposition <> ScanProfileCreationDispositionEnum.CreateNew)}
        Dim txtHosts As New TextBox With {.Left = 10, .Top = 40, .Width = 320, .Height = 230, .Multiline = True, .ScrollBars = ScrollBars.Vertical}
        Dim cmdOK As New Button With {.Text = "OK", .Left = 170, .Top = 285, .DialogResult = DialogResult.None}
        Dim cmdCancel As New Button With {.Text = "Cancel", .Left = 255, .Top = 285, .DialogResult = DialogResult.Cancel}
        Dim varHosts As Object = Nothing
        If eDisposition <> ScanProfileCreationDispositionEnum.CreateNew AndAlso GetProfileComputerList(strProfileName, Nothing, varHosts, Nothing) Then
            txtHosts.Lines = DirectCast(varHosts, List(Of String)).ToArray()
        End If
        AddHandler cmdOK.Click, Sub()
                                    Dim arrHosts = txtHosts.Lines.Select(Function(s) Trim(s)).Where(Function(s) s <> "").ToList()
                                    If CreateProfileFromComputerList(Trim(txtName.Text), Flags, eDisposition, arrHosts) Then
                                        frm.DialogResult = DialogResult.OK
                                    Else
                                        MessageBox.Show("The profile could not be saved: give it a name that is not in use.", frm.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    End If
                                End Sub
        frm.Controls.AddRange(New Control() {txtName, txtHosts, cmdOK, cmdCancel})
        frm.CancelButton = cmdCancel
        If frm.ShowDialog() <> DialogResult.OK Then Return ScanProfileDialogResultEnum.spdrCancelButtonPressed
        varProfileInfo = New ProfileInfo With {.ProfileName = Trim(txtName.Text), .ProfileType = Flags, .IsDirty = True}
        Return ScanProfileDialogResultEnum.spdrOkButtonPressed
    End Function

    ''' <summary>
    ''' The profile manager. On OK/Apply varProfileInfo is the selected profile, dirty when a profile
    ''' was created or edited in the dialog.
    ''' </summary>
    Public Function ShowProfileMgrDialog(ByRef varProfileInfo As Object) As ScanProfileDialogResultEnum
        Dim frm As New Form With {.Text = "Scan Profile Manager", .Width = 360, .Height = 360, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False}
        Dim lstProfiles As New ListBox With {.Left = 10, .Top = 10, .Width = 230, .Height = 260}
        Dim cmdNew As New Button With {.Text = "New...", .Left = 250, .Top = 10}
        Dim cmdEdit As New Button With {.Text = "Edit...", .Left = 250, .Top = 40}
        Dim cmdAccept As New Button With {.Text = IIf(ProfileDialogButtons = ScanProfileDialogStyleEnum.spDialogStyleApplyCancel, "Apply", "OK"), .Left = 170, .Top = 285, .DialogResult = DialogResult.OK}
        Dim cmdCancel As New Button With {.Text = IIf(ProfileDialogButtons = ScanProfileDialogStyleEnum.spDialogStyleClose, "Close", "Cancel"), .Left = 255, .Top = 285, .DialogResult = DialogResult.Cancel}
        Dim blnDirty As Boolean = False
        Dim objInfo As Object = Nothing
        Dim Reload = Sub(strSelect As String)
                         Dim varProfiles As Object = Nothing
                         lstProfiles.Items.Clear()
                         If GetSavedProfiles(varProfiles) Then lstProfiles.Items.AddRange(DirectCast(varProfiles, List(Of String)).ToArray())
                         lstProfiles.SelectedItem = strSelect
                     End Sub
        AddHandler cmdNew.Click, Sub()
                                     If InvokeDialog(ScanProfileCreationDispositionEnum.CreateNew, "", objInfo) = ScanProfileDialogResultEnum.spdrOkButtonPressed Then
                                         blnDirty = True
                                         Reload(objInfo.ProfileName)
                                     End If
                                 End Sub
        AddHandler cmdEdit.Click, Sub()
                                      If lstProfiles.SelectedItem IsNot Nothing AndAlso InvokeDialog(ScanProfileCreationDispositionEnum.CreateAlways, lstProfiles.SelectedItem, objInfo) = ScanProfileDialogResultEnum.spdrOkButtonPressed Then
                                          blnDirty = True
                                      End If
                                  End Sub
        Reload(Nothing)
        frm.Controls.AddRange(New Control() {lstProfiles, cmdNew, cmdEdit, cmdCancel})
        If ProfileDialogButtons <> ScanProfileDialogStyleEnum.spDialogStyleClose Then frm.Controls.Add(cmdAccept)
        frm.CancelButton = cmdCancel
        If frm.ShowDialog() <> DialogResult.OK Then
            Return IIf(ProfileDialogButtons = ScanProfileDialogStyleEnum.spDialogStyleClose, ScanProfileDialogResultEnum.spdrCloseButtonPressed, ScanProfileDialogResultEnum.spdrCancelButtonPressed)
        End If
        Dim eType As ScanProfileTypeEnum = ScanProfileTypeEnum.None
        If lstProfiles.SelectedItem IsNot Nothing Then GetProfileType(lstProfiles.SelectedItem, eType)
        varProfileInfo = New ProfileInfo With {.ProfileName = CStr(lstProfiles.SelectedItem), .ProfileType = eType, .IsDirty = blnDirty}
        Return ScanProfileDialogResultEnum.spdrOkButtonPressed
    End Function
End Class
