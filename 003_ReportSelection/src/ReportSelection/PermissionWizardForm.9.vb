' Adds each share from a saved profile to a list view, tracking them in the form's
' FolderSelections collection, and fills the report type combo with saved profiles on load.
Imports ARKWECommon

Namespace ReportSelection
Partial Friend Class PermissionWizardForm
    Inherits System.Windows.Forms.Form

    Public Sub AddSharesFromProfile(ByRef objListView As System.Windows.Forms.ListView, ByVal dctUserAccounts As System.Collections.Generic.List(Of ARKWECommon.ShareDomainWrapper))
        Try
            If dctUserAccounts.Count > 0 Then
                For Each obj As ARKWECommon.ShareDomainWrapper In dctUserAccounts
                    ' Created lazily inside the loop, so an empty list leaves FolderSelections
                    ' unset.
                    If FolderSelections Is Nothing Then FolderSelections = New Collection

                    AddFolderToList(objListView, obj.SharePath, FolderSelections, obj.DomainName)
                Next
            End If
        Catch ex As Exception
            ' Errors are logged, not rethrown; shares added before the failure stay listed.
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "AddSharesFromProfile")
        End Try
    End Sub

    Protected Overrides Sub OnLoad(e As System.EventArgs)

        ' Runs before MyBase.OnLoad so Load event handlers see the combo already filled.
        DomainTreeBuilder.LoadSavedShareProfiles(ReportTypeCombo)

        MyBase.OnLoad(e)

    End Sub

End Class
End Namespace
