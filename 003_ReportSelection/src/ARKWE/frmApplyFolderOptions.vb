' A dialog lets the user pick which folders, from the source folder list held in
' gSharedFolderInfo, options are applied to. Load sets up the columns. The first Activated copies
' every source folder into lvwFolders and pre-checks those already in the apply-to list. OK writes
' only the checked folders back into that shared apply-to list view.
Namespace ARKWE
Public Class frmApplyFolderOptions

    ''' <summary>
    ''' Must be set before the form is shown, because its list views are read on first activation
    ''' and again on OK.
    ''' </summary>
    Public gSharedFolderInfo As ARKWECommon.SharedFolderInfo

    ''' <summary>
    ''' Activated fires every time the form regains focus, so this flag keeps the list from being
    ''' rebuilt and the user's checks from being reset.
    ''' </summary>
    Private mbFormInitialized As Boolean

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdClearAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClearAll.Click
        ReportSelection.DomainTreeBuilder.ModifyListItemCheckState(lvwFolders, False)
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

        ' Returning here leaves the apply-to list untouched and the dialog open.
        If Not ReportSelection.DomainTreeBuilder.IsAnySharedFolderSelectedInListview(lvwFolders) Then
            MsgBox("Select at least one folder.", MsgBoxStyle.Exclamation, "ARKWE")
            Exit Sub
        End If

        ' Replaces the whole apply-to list with the checked folders.
        UpdateApplyFoldersListview(gSharedFolderInfo.ApplyToSharedFoldersListview)
        Me.Close()
    End Sub

    Private Sub cmdSelectAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelectAll.Click
        ReportSelection.DomainTreeBuilder.ModifyListItemCheckState(lvwFolders, True)
    End Sub

    Private Sub frmApplyFolderOptions_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        If mbFormInitialized Then Exit Sub
        mbFormInitialized = True
        PopulateTargetFoldersListview(gSharedFolderInfo.SourceSharedFoldersListview)
        ' Must follow population, since checking looks up the items just added by key.
        SelectApplyFoldersInNewListView(gSharedFolderInfo.ApplyToSharedFoldersListview)
    End Sub

    Private Sub frmApplyFolderOptions_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        InitializeTargetFoldersListview(lvwFolders)
        mbFormInitialized = False
    End Sub
    Private Sub InitializeTargetFoldersListview(ByRef eControl As System.Windows.Forms.ListView)

        eControl.LabelEdit = False
        eControl.FullRowSelect = True
        eControl.CheckBoxes = True
        eControl.HideSelection = False
        eControl.View = System.Windows.Forms.View.Details
        eControl.Items.Clear()
        eControl.Columns.Clear()
        eControl.Columns.Add("Folder Path")
        ' The single column takes 90% of the control's width, e.g. 400 px gives 360.
        eControl.Columns(0).Width = CInt(eControl.Width * 0.9)
    End Sub
    Private Sub PopulateTargetFoldersListview(ByRef eControl As System.Windows.Forms.ListView)
        If eControl Is Nothing Then Exit Sub
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Dim index As Short
        Dim strText As String
        lvwFolders.Items.Clear()
        For index = 0 To eControl.Items.Count - 1
            strText = eControl.Items(index).Text
            ' The key is the lowercased path, e.g. "C:\Data" gets key "c:\data", which is what the
            ' key lookup on activation matches against.
            lvwFolders.Items.Add(LCase(strText), strText, "")
        Next index
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub
    Private Sub UpdateApplyFoldersListview(ByRef eControl As System.Windows.Forms.ListView)
        If eControl Is Nothing Then Exit Sub
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        eControl.Items.Clear()
        Dim iIndex As Short
        Dim strText As String
        For iIndex = 0 To lvwFolders.Items.Count - 1
            If lvwFolders.Items(iIndex).Checked Then
                strText = lvwFolders.Items(iIndex).Text
                ' Uses the same lowercased key, so the next time the dialog opens it can find and
                ' re-check these items.
                eControl.Items.Add(LCase(strText), strText, "")
            End If
        Next iIndex
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub
    Private Sub SelectApplyFoldersInNewListView(ByRef eControl As System.Windows.Forms.ListView)
        ' A key with no match in lvwFolders makes the Checked assignment fail, and that error is
        ' skipped so the remaining items are still checked.
        On Error Resume Next
        If eControl Is Nothing Then Exit Sub

        Dim iIndex As Integer
        Dim strKey As String
        For iIndex = 0 To eControl.Items.Count - 1
            strKey = eControl.Items(iIndex).Name
            lvwFolders.Items(strKey).Checked = True
        Next


    End Sub
End Class
End Namespace
