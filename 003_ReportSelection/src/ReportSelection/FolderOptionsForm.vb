' Lets the user edit one shared folder's sub-folder options and copy them onto other folders. Load
' shows the settings from gSharedFolderInfo in the check boxes and the level up-down, then runs
' the chkinclude handler so the enabled states agree. OK checks the level, writes the controls
' back through SaveFolderInfo, and then ApplyToListItems updates the matching rows of the source
' list view and the entries of the folder collection. The isLoading flag is raised while settings
' are shown so that the traverse handler does not move focus.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Namespace ReportSelection
Friend Class FolderOptionsForm
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Carries the settings being edited and also the source list view and collection that OK
    ''' updates; Load, OK and the apply-option check box all read it.
    ''' </summary>
    Public gSharedFolderInfo As SELLETOCommon.SharedFolderInfo
    ''' <summary>
    ''' True only while ShowFolderInfo sets chkTraverse, so that chkTraverse_CheckStateChanged does
    ''' not take focus during loading.
    ''' </summary>
    Dim isLoading As Boolean
    Private Sub chkinclude_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkinclude.CheckStateChanged
        ' With Option Strict Off, CheckState converts to Boolean: Unchecked gives False, and
        ' Checked or Indeterminate give True. UDLevel is enabled only when both chkinclude and
        ' chkTraverse are set, and Load runs this handler last.
        chkTraverse.Enabled = chkinclude.CheckState
        lblLevel.Enabled = chkinclude.CheckState
        UDLevel.Enabled = CBool(chkinclude.CheckState) AndAlso CBool(chkTraverse.CheckState)
        ' IIf returns Object, so both colours go through OLE values: the Window colour when
        ' enabled and the Control colour when disabled.
        UDLevel.BackColor = System.Drawing.ColorTranslator.FromOle(IIf(UDLevel.Enabled, System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control)))
    End Sub
    Private Sub chkTraverse_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkTraverse.CheckStateChanged
        ' Only chkTraverse is looked at here, so checking it enables UDLevel whatever chkinclude
        ' is.
        UDLevel.Enabled = chkTraverse.CheckState
        UDLevel.BackColor = System.Drawing.ColorTranslator.FromOle(IIf(UDLevel.Enabled, System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control)))
        ' Focus moves to the level box only when the user checks the box, not when ShowFolderInfo
        ' sets it during load.
        If Not Me.isLoading Then
            If UDLevel.Enabled = True Then
                UDLevel.Focus()
            End If
        End If
    End Sub
    Private Sub ShowFolderInfo(ByRef folderInfo As SELLETOCommon.SharedFolderInfo)
        txtFolderPath.Text = folderInfo.SharedFolderName
        If folderInfo.IncludeSubFolders = True Then
            chkinclude.CheckState = System.Windows.Forms.CheckState.Checked
        Else
            chkinclude.CheckState = System.Windows.Forms.CheckState.Unchecked
        End If
        ' The chkTraverse state set here is replaced below: SubFolderLevel decides the final
        ' state. For example, a level of 3 checks it and shows 3, and a level of 0 unchecks it and
        ' shows 1.
        If folderInfo.TraverseFolders = True Then
            chkTraverse.CheckState = System.Windows.Forms.CheckState.Checked
        Else
            chkTraverse.CheckState = System.Windows.Forms.CheckState.Unchecked
        End If
        If folderInfo.SubFolderLevel > 0 Then
            Me.isLoading = True
            chkTraverse.CheckState = System.Windows.Forms.CheckState.Checked
            UDLevel.Value = folderInfo.SubFolderLevel
            Me.isLoading = False
        Else
            chkTraverse.CheckState = System.Windows.Forms.CheckState.Unchecked
            UDLevel.Value = 1
        End If
    End Sub
    Private Sub SaveFolderInfo(ByRef folderInfo As SELLETOCommon.SharedFolderInfo)
        If chkinclude.CheckState = System.Windows.Forms.CheckState.Checked Then
            folderInfo.IncludeSubFolders = True
        Else
            folderInfo.IncludeSubFolders = False
        End If
        If chkTraverse.CheckState = System.Windows.Forms.CheckState.Checked Then
            folderInfo.TraverseFolders = True
            ' A zero or negative level leaves SubFolderLevel unchanged. cmdOK rejects such values
            ' before this runs.
            If UDLevel.Value > 0 Then
                folderInfo.SubFolderLevel = CShort(UDLevel.Value)
            End If
        Else
            ' Clearing traverse stores level 0. ApplyToListItem shows 0 as "All" when sub-folders
            ' are included.
            folderInfo.TraverseFolders = False
            folderInfo.SubFolderLevel = 0
        End If
        ' Marked dirty on every save, even when nothing changed.
        folderInfo.IsDirty = True
    End Sub

    Private Sub cmdApplyTo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdApplyTo.Click
    End Sub
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        ' Unload the form.
        Me.Close()
    End Sub
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        ' CheckState is non-zero for Checked and Indeterminate. An invalid level is reset to 1 and
        ' the form stays open without saving.
        If chkTraverse.CheckState Then
            If UDLevel.Value <= 0 Then
                UDLevel.Value = 1
                MsgBox("The sub-folder level value must be at least 1.", MsgBoxStyle.Exclamation, "SELLETO")
                Exit Sub
            End If
        End If
        ' With no target chosen, the edited folder itself is added, keyed by its lower-cased name,
        ' so OK still updates that folder's row.
        If lvwApplyToFolders.Items.Count = 0 Then
            lvwApplyToFolders.Items.Add(VB.LCase(Me.gSharedFolderInfo.SharedFolderName), Me.gSharedFolderInfo.SharedFolderName, "")
        End If

        Call SaveFolderInfo(Me.gSharedFolderInfo)
        ' Uses the values that SaveFolderInfo has just stored, not the controls.
        ApplyToListItems(Me.gSharedFolderInfo.IncludeSubFolders, Me.gSharedFolderInfo.SubFolderLevel, lvwApplyToFolders, Me.gSharedFolderInfo.SourceSharedFoldersListview, Me.gSharedFolderInfo.SharedFoldersListCollection)

        Me.Close()
    End Sub
    Private Sub FolderOptionsForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Me.isLoading = False

        Call ShowFolderInfo(Me.gSharedFolderInfo)
        ' Run last so the enabled state of chkTraverse, lblLevel and UDLevel follows both check
        ' boxes once the values are loaded.
        chkinclude_CheckStateChanged(Me.chkinclude, New System.EventArgs())
    End Sub

    Private Sub ApplyToListItems(ByRef includeSubFolders As Boolean, ByRef subFolderLevel As Short, ByRef applyToList As System.Windows.Forms.ListView, ByRef sourceList As System.Windows.Forms.ListView, ByRef folderCollection As Collection)
        ' Purpose : Sets the properties of the list items in the apply to list.
        On Error Resume Next

        If applyToList Is Nothing Then Exit Sub
        If sourceList Is Nothing Then Exit Sub
        If folderCollection Is Nothing Then Exit Sub

        Dim index As Short
        Dim listItem As System.Windows.Forms.ListViewItem
        Dim itemKey As String

        ' Stops the source list from redrawing during the updates. Passing 0 below lets it redraw
        ' again.
        DomainTreeBuilder.LockWindowUpdate((sourceList.Handle.ToInt32()))
        For index = 0 To (applyToList.Items.Count - 1)
            ' Get key.
            itemKey = applyToList.Items(index).Name
            listItem = Nothing
            ' Find the corresponding item in the source list.
            listItem = sourceList.Items(itemKey)
            If (Not (listItem Is Nothing)) Then
                ApplyToListItem(listItem, itemKey, includeSubFolders, subFolderLevel, folderCollection)
            End If
        Next
        DomainTreeBuilder.LockWindowUpdate(0)
    End Sub

    Private Sub ApplyToListItem(ByRef listItem As System.Windows.Forms.ListViewItem, ByRef itemKey As String, ByRef includeSubFolders As Boolean, ByRef subFolderLevel As Short, ByRef folderCollection As Collection)
        ' Purpose : Applies the properties to the item in the apply to list.
        If (Not (listItem Is Nothing)) Then
            Dim folderInfo As SELLETOCommon.SharedFolderInfo
            ' Collection keys are lower case, matching the LCase key used when cmdOK adds the
            ' default item.
            folderInfo = folderCollection.Item(VB.LCase(itemKey))

            ' Include Sub Folders Column.
            If listItem.SubItems.Count > 1 Then
                ' Column 1 gets the Boolean as text, "True" or "False". The sub-item is inserted
                ' when the row has none yet.
                listItem.SubItems.Item(1).Text = includeSubFolders
            Else
                listItem.SubItems.Insert(1, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, includeSubFolders))
            End If
            If includeSubFolders = True Then
                ' Sub Level Column.
                If subFolderLevel > 0 Then
                    If listItem.SubItems.Count > 2 Then
                        listItem.SubItems.Item(2).Text = subFolderLevel
                    Else
                        listItem.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, subFolderLevel))
                    End If
                    folderInfo.SubFolderLevel = subFolderLevel
                ElseIf subFolderLevel = 0 Then
                    If listItem.SubItems.Count > 2 Then
                        listItem.SubItems.Item(2).Text = "All"
                    Else
                        listItem.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "All"))
                    End If
                    folderInfo.SubFolderLevel = 0
                End If

            ElseIf includeSubFolders = False Then
                ' When sub-folders are excluded, column 2 reads "Not Applicable" and the stored
                ' SubFolderLevel is not changed.
                If listItem.SubItems.Count > 2 Then
                    listItem.SubItems.Item(2).Text = "Not Applicable"
                Else
                    listItem.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "Not Applicable"))
                End If
            End If
            folderInfo.IncludeSubFolders = includeSubFolders
        End If
    End Sub
    Private Sub ApplyThisOptionCheckBox_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ApplyThisOptionCheckBox.CheckedChanged
        ' Unchecking does nothing. Checking hands lvwApplyToFolders over through
        ' ApplyToSharedFoldersListview, and that is the list cmdOK later reads.
        If ApplyThisOptionCheckBox.Checked Then
            Me.gSharedFolderInfo.ApplyToSharedFoldersListview = lvwApplyToFolders
            My.Forms.frmApplyFolderOptions.gSharedFolderInfo = Me.gSharedFolderInfo
            My.Forms.frmApplyFolderOptions.ShowDialog()
            ' Clearing the default instance makes the next access create a new form.
            My.Forms.frmApplyFolderOptions = Nothing
        End If
    End Sub
End Class
End Namespace
