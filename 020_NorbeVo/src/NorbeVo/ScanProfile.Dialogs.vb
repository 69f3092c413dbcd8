Namespace NorbeVo
''' <summary>
''' The dialogs of the scan profiles: one profile (its name asked, its computers picked in the host
''' picker) and the profile manager (the saved profiles, with New, Edit and Preview). Flags is the
''' profile type new profiles are saved with; ProfileDialogButtons chooses the manager's buttons.
''' After a dialog, ProfileName is the chosen profile and IsDirty tells that one was saved.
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
    Public Property Flags As Integer = ARKWECommon.mVariables.ScanProfileTypeEnum.PROFILE_TYPE_HOST_BASED
    Public Property ProfileName As String = String.Empty
    Public Property IsDirty As Boolean

    ''' <summary>
    ''' Creates a scan profile, or edits the one named strProfileName: asks for its name, lets the
    ''' computers be picked in the host picker and saves them. On OK varProfileInfo is this object,
    ''' with ProfileName the saved name.
    ''' </summary>
    Public Function InvokeDialog(ByVal eDisposition As ScanProfileCreationDispositionEnum, ByVal strProfileName As String, ByRef varProfileInfo As Object) As ScanProfileDialogResultEnum
        Try
            Dim strName As String = Trim(InputBox("Scan profile name:", "Scan Profile", strProfileName))
            If strName = String.Empty Then Return ScanProfileDialogResultEnum.spdrCancelButtonPressed
            Dim objPicker As New NorbeVo.frmEnterpriseWithShare
            objPicker.gobjReportInfo = New ARKWECommon.SearchInfo With {.ReportName = strName, .TempReportName = strName, .AllowDomainSelection = True, .MaximumServerSelection = -1, .IsSearchReport = True}
            If objPicker.ShowDialog() <> DialogResult.OK Then Return ScanProfileDialogResultEnum.spdrCancelButtonPressed
            ' Server nodes are keyed "D" & domain & "\" & host; the profile keeps "domain\host".
            Dim lstComputers As New List(Of String)
            AddCheckedServers(objPicker.tvwEnterprise.Nodes, lstComputers)
            If Not CreateProfileFromComputerList(strName, Flags, ScanProfileCreationDispositionEnum.SCAN_PROFILE_CREATION_DISPOSITION_OVERWRITE_EXISTING, lstComputers) Then Return ScanProfileDialogResultEnum.spdrCancelButtonPressed
            ProfileName = strName
            IsDirty = True
            varProfileInfo = Me
            Return ScanProfileDialogResultEnum.spdrOkButtonPressed
        Catch ex As Exception
            Log(ex, "InvokeDialog")
            Return ScanProfileDialogResultEnum.spdrCancelButtonPressed
        End Try
    End Function

    ''' <summary>
    ''' The profile manager. On OK/Apply varProfileInfo is this object with ProfileName the selected
    ''' profile, IsDirty when a profile was created or edited in the dialog.
    ''' </summary>
    Public Function ShowProfileMgrDialog(ByRef varProfileInfo As Object) As ScanProfileDialogResultEnum
        Dim frm As New Form With {.Text = "Scan Profile Manager", .Width = 360, .Height = 360, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False}
        Dim lstProfiles As New ListBox With {.Name = "lstProfiles", .Left = 10, .Top = 10, .Width = 230, .Height = 260}
        Dim cmdNew As New Button With {.Text = "New...", .Left = 250, .Top = 10}
        Dim cmdEdit As New Button With {.Text = "Edit...", .Left = 250, .Top = 40}
        Dim cmdPreview As New Button With {.Text = "Preview...", .Left = 250, .Top = 70}
        Dim cmdAccept As New Button With {.Name = "cmdAccept", .Text = IIf(ProfileDialogButtons = ScanProfileDialogStyleEnum.spDialogStyleApplyCancel, "Apply", "OK"), .Left = 170, .Top = 285, .DialogResult = DialogResult.OK}
        Dim cmdCancel As New Button With {.Text = IIf(ProfileDialogButtons = ScanProfileDialogStyleEnum.spDialogStyleClose, "Close", "Cancel"), .Left = 255, .Top = 285, .DialogResult = DialogResult.Cancel}
        Dim blnDirty As Boolean = False
        Dim objInfo As Object = Nothing
        Dim Reload = Sub(strSelect As String)
                         Dim varProfiles As Object = Nothing
                         lstProfiles.Items.Clear()
                         If GetSavedProfiles(varProfiles) AndAlso varProfiles IsNot Nothing Then lstProfiles.Items.AddRange(varProfiles)
                         lstProfiles.SelectedItem = strSelect
                     End Sub
        AddHandler cmdNew.Click, Sub()
                                     If InvokeDialog(ScanProfileCreationDispositionEnum.CREATE_NEW_SCAN_PROFILE, "", objInfo) = ScanProfileDialogResultEnum.spdrOkButtonPressed Then
                                         blnDirty = True
                                         Reload(ProfileName)
                                     End If
                                 End Sub
        AddHandler cmdEdit.Click, Sub()
                                      If lstProfiles.SelectedItem IsNot Nothing AndAlso InvokeDialog(ScanProfileCreationDispositionEnum.OPEN_SCAN_PROFILE_DIALOG, lstProfiles.SelectedItem, objInfo) = ScanProfileDialogResultEnum.spdrOkButtonPressed Then
                                          blnDirty = True
                                          Reload(ProfileName)
                                      End If
                                  End Sub
        AddHandler cmdPreview.Click, Sub()
                                         If lstProfiles.SelectedItem IsNot Nothing Then ShowPreview(lstProfiles.SelectedItem)
                                     End Sub
        Reload(Nothing)
        frm.Controls.AddRange(New Control() {lstProfiles, cmdNew, cmdEdit, cmdPreview, cmdCancel})
        If ProfileDialogButtons <> ScanProfileDialogStyleEnum.spDialogStyleClose Then frm.Controls.Add(cmdAccept)
        frm.CancelButton = cmdCancel
        If frm.ShowDialog() <> DialogResult.OK Then
            Return IIf(ProfileDialogButtons = ScanProfileDialogStyleEnum.spDialogStyleClose, ScanProfileDialogResultEnum.spdrCloseButtonPressed, ScanProfileDialogResultEnum.spdrCancelButtonPressed)
        End If
        ProfileName = CStr(lstProfiles.SelectedItem)
        IsDirty = blnDirty
        varProfileInfo = Me
        Return ScanProfileDialogResultEnum.spdrOkButtonPressed
    End Function

    ''' <summary>Shows the computers of the profile, one "DOMAIN\host" a line.</summary>
    Public Sub ShowPreview(ByVal strProfileName As String)
        Dim frm As New Form With {.Text = "Scan Profile - " & strProfileName, .Width = 360, .Height = 360, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False}
        Dim lstComputers As New ListBox With {.Name = "lstComputers", .Left = 10, .Top = 10, .Width = 320, .Height = 260}
        Dim cmdClose As New Button With {.Text = "Close", .Left = 255, .Top = 285, .DialogResult = DialogResult.Cancel}
        Dim varDomains As Object = Nothing
        Dim varComputers As Object = Nothing
        If GetProfileDomainList(strProfileName, varDomains, Nothing) AndAlso varDomains IsNot Nothing Then
            For Each strDomain As String In varDomains
                If GetProfileComputerList(strProfileName, strDomain, varComputers, Nothing) AndAlso varComputers IsNot Nothing Then
                    For Each strComputer As String In varComputers
                        lstComputers.Items.Add(IIf(strDomain = "", strComputer, strDomain & "\" & strComputer))
                    Next
                End If
            Next
        End If
        frm.Controls.AddRange(New Control() {lstComputers, cmdClose})
        frm.CancelButton = cmdClose
        frm.ShowDialog()
    End Sub

    Private Shared Sub AddCheckedServers(ByVal objNodes As TreeNodeCollection, ByVal lstComputers As List(Of String))
        For Each objNode As TreeNode In objNodes
            If CStr(objNode.Tag) = "server" AndAlso (objNode.Checked OrElse objNode.ImageKey = "checked1") AndAlso Not lstComputers.Contains(Mid(objNode.Name, 2)) Then
                lstComputers.Add(Mid(objNode.Name, 2))
            End If
            AddCheckedServers(objNode.Nodes, lstComputers)
        Next
    End Sub
End Class
End Namespace
