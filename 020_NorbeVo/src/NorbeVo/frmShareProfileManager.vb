Namespace NorbeVo
''' <summary>
''' The share profile manager: the saved share profiles of the store in ShareProfileInfo, each
''' opened in frmShareProfile to change it, or a new one created.
''' </summary>
Public Class frmShareProfileManager
    Inherits System.Windows.Forms.Form

    Private ReadOnly mobjInfo As ShareProfileInfo
    Friend lstProfiles As New ListBox With {.Left = 12, .Top = 12, .Width = 250, .Height = 200}
    Friend WithEvents cmdNew As New Button With {.Text = "&New...", .Left = 272, .Top = 12, .Width = 80}
    Friend WithEvents cmdEdit As New Button With {.Text = "&Edit...", .Left = 272, .Top = 42, .Width = 80}
    Friend cmdClose As New Button With {.Text = "&Close", .Left = 272, .Top = 188, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New(ByVal objInfo As ShareProfileInfo)
        mobjInfo = objInfo
        Text = "Share Profiles"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(364, 224)
        CancelButton = cmdClose
        Controls.AddRange(New Control() {lstProfiles, cmdNew, cmdEdit, cmdClose})
        ReloadList()
    End Sub

    Friend Sub ReloadList()
        Dim lstNames As New List(Of String)
        Helpers.CommonFunctions.GetShareSavedProfileListFromDB(mobjInfo.DatabasePath, lstNames, mobjInfo.ErrorLogFile)
        lstProfiles.Items.Clear()
        lstProfiles.Items.AddRange(lstNames.ToArray())
    End Sub

    ''' <summary>The profile dialog in create mode, or in modify mode on the saved shares of strProfileName.</summary>
    Friend Function OpenProfile(ByVal strProfileName As String) As frmShareProfile
        mobjInfo.ProfileName = strProfileName
        If strProfileName = String.Empty Then
            mobjInfo.OperationMode = BuildReports.OperationType.NewProfile
        Else
            mobjInfo.OperationMode = BuildReports.OperationType.ModifyProfile
            mobjInfo.ShareDomWrapper = Helpers.CommonFunctions.GetShareProfileSavedShares(strProfileName, mobjInfo.DatabasePath)
        End If
        Return New frmShareProfile(mobjInfo)
    End Function

    Private Sub cmdNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdNew.Click
        OpenProfile(String.Empty).ShowDialog(Me)
        ReloadList()
    End Sub

    Private Sub cmdEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEdit.Click
        If lstProfiles.SelectedIndex < 0 Then Exit Sub
        OpenProfile(lstProfiles.Text).ShowDialog(Me)
        ReloadList()
    End Sub
End Class
End Namespace
