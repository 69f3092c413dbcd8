''' <summary>
''' The settings' stored profiles page: lists the credentials profiles kept for later use.
''' </summary>
Partial Public Class pgProfileManager
    Inherits System.Windows.Controls.Page

    Public Sub LoadExistingProfiles()
        lstProfiles.Items.Clear()
        For Each strProfile As String In ARKWECommon.ProfileManagment.GetProfiles()
            lstProfiles.Items.Add(strProfile)
        Next
    End Sub
End Class
