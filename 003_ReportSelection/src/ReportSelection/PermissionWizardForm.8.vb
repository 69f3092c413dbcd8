' Collects the permission wizard's selections from a share tree into two lists: checked folders go
' to the folder list, and checked accounts go to the selected-accounts list. SearchSharesSubNodes
' and SearchSharesSubNodesUsers walk the tree depth-first and pass each checked node whose Tag
' starts with the marker prefix to AddSharedFolderItem or AddUserToSelectedAccounts.
' CollectSelectedUsers starts the account walk at the tree's root nodes. Folders are keyed by
' their lowercased text in FolderSelections and in the list view, and accounts are checked with
' ListItemPresent before adding, so walking the tree again adds no duplicates. The remaining
' handlers remove list rows, step the wizard back, open folder options, import UNC paths from a
' text file and load saved account or share profiles, and most of them write any error to the log.
Imports System
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Management
Imports System.Management.Instrumentation
Imports System.Security.Cryptography
Imports VssLic
Imports ARKWECommon.mGlob
Imports ARKWECommon
Imports System.Timers
Imports System.Windows.Threading
Imports System.ComponentModel
Imports PelveraTaskScheduler
Imports Microsoft.Win32.Registry

Imports NorbeVo


Namespace ReportSelection
Partial Friend Class PermissionWizardForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles PresentNode first and then each child. The children are examined here and again when
    ''' each one becomes PresentNode in the recursive call, and the key checks in FolderSelections
    ''' and AddSharedFolderItem keep those second visits from adding anything twice.
    ''' </summary>
    Public Sub SearchSharesSubNodes(ByRef PresentNode As System.Windows.Forms.TreeNode, ByVal blnIsCancelled As Boolean, ByVal blnCollect As Boolean)

        Dim strTag As String = String.Empty

        Dim Sharedfold As SharedFolderInfo

        Dim Accname As String = String.Empty

        Dim blnIncludeSubfolder As Boolean = False
        Dim intSubFolderlevel As Integer = 0

        Try
            Dim trvNode As TreeNode
            ' A node counts only if its image key is "checked1" and its Tag is neither "server"
            ' nor "scanserver", so checked server nodes are never collected as folders.
            If Not PresentNode Is Nothing And PresentNode.ImageKey = "checked1" And Not (PresentNode.Tag = "server" Or PresentNode.Tag = "scanserver") Then
                strTag = PresentNode.Tag
                If blnCollect Then
                    If Not String.IsNullOrEmpty(strTag) Then
                        ' Only a Tag that starts with the marker prefix marks a shared folder, and
                        ' any other checked node is passed over here.
                        If strTag.StartsWith("*$^&@") Then
                            Sharedfold = New SharedFolderInfo
                            Sharedfold.SharedFolderName = PresentNode.Text
                            blnIncludeSubfolder = Sharedfold.IncludeSubFolders
                            intSubFolderlevel = Sharedfold.SubFolderLevel
                            ' The collection key is the lowercased node text, so "\\Srv\Data" and
                            ' "\\srv\data" share one entry and the first one added wins.
                            If Not FolderSelections.Contains(LCase(PresentNode.Text)) Then
                                FolderSelections.Add(Sharedfold, LCase(PresentNode.Text))
                            End If
                            Sharedfold = Nothing
                        End If

                    End If
                End If
            End If

            ' Repeats the checked test for the listing step below, which runs whether or not
            ' blnCollect is set.
            If PresentNode.ImageKey = "checked1" And Not (PresentNode.Tag = "server" Or PresentNode.Tag = "scanserver") Then
                Accname = PresentNode.Tag
            End If

            If blnIsCancelled = False Then
                If Not String.IsNullOrEmpty(Accname) Then

                    If Accname.StartsWith("*$^&@") Then
                        ' The server group name sits at a different depth depending on the tree
                        ' layout. If the grandparent is tagged "WKC" or "DC", the
                        ' great-grandparent's text is used. If the grandparent's text is
                        ' "Domains", the parent's text is used. Otherwise the grandparent's text
                        ' is used.
                        If PresentNode.Parent.Parent.Tag = "WKC" Or PresentNode.Parent.Parent.Tag = "DC" Then
                            AddSharedFolderItem(lvwFolders, PresentNode.Text, PresentNode.Parent.Parent.Parent.Text)
                        ElseIf PresentNode.Parent.Parent.Text = "Domains" Then
                            AddSharedFolderItem(lvwFolders, PresentNode.Text, PresentNode.Parent.Text)
                        Else
                            AddSharedFolderItem(lvwFolders, PresentNode.Text, PresentNode.Parent.Parent.Text)
                        End If

                    End If
                End If
            End If


            If PresentNode.Nodes.Count > 0 Then
                For Each trvNode In PresentNode.Nodes
                    If Not trvNode Is Nothing Then
                        strTag = String.Empty
                        strTag = trvNode.Tag
                        If blnCollect Then
                            If Not String.IsNullOrEmpty(strTag) Then
                                If strTag.StartsWith("*$^&@") Then
                                    Sharedfold = New SharedFolderInfo
                                    Sharedfold.SharedFolderName = trvNode.Text
                                    blnIncludeSubfolder = Sharedfold.IncludeSubFolders
                                    intSubFolderlevel = Sharedfold.SubFolderLevel
                                    If Not FolderSelections.Contains(LCase(trvNode.Text)) Then
                                        FolderSelections.Add(Sharedfold, LCase(trvNode.Text))
                                    End If
                                    Sharedfold = Nothing
                                End If
                            End If
                        End If

                        ' Cleared for each child so that an unchecked child never keeps the Tag of
                        ' the child before it.
                        Accname = String.Empty
                        If trvNode.ImageKey = "checked1" And Not (trvNode.Tag = "server" Or trvNode.Tag = "scanserver") Then
                            Accname = trvNode.Tag
                            If blnIsCancelled = False Then
                                If Not String.IsNullOrEmpty(Accname) Then

                                    If Accname.StartsWith("*$^&@") Then
                                        If trvNode.Parent.Parent.Tag = "WKC" Or trvNode.Parent.Parent.Tag = "DC" Then
                                            AddSharedFolderItem(lvwFolders, trvNode.Text, trvNode.Parent.Parent.Parent.Text)
                                        ElseIf trvNode.Parent.Parent.Text = "Domains" Then
                                            AddSharedFolderItem(lvwFolders, trvNode.Text, trvNode.Parent.Text)
                                        Else
                                            AddSharedFolderItem(lvwFolders, trvNode.Text, trvNode.Parent.Parent.Text)
                                        End If


                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Recurses into every child whether or not it is checked, so checked folders
                    ' below unchecked nodes are still found.
                    SearchSharesSubNodes(trvNode, blnIsCancelled, blnCollect)
                Next
            End If
        Catch ex As Exception
            ' An exception ends the loop at this level only, and the caller's loop continues with
            ' its next node.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "SearchSharesSubNodes")
        End Try
    End Sub

    ''' <summary>
    ''' Adds one checked row for a folder if none exists yet. The key is the lowercased path and the
    ''' text is the path as given. strServerGroup is passed as the row's image key and is also
    ''' stored in Tag. Columns 1 and 2 take their values from a fresh SharedFolderInfo.
    ''' </summary>
    Private Sub AddSharedFolderItem(ByRef lvw As System.Windows.Forms.ListView,
                                ByRef strSharedFolder As String, ByVal strServerGroup As String)
        Dim lvwItem As System.Windows.Forms.ListViewItem
        Dim Sharefold As SharedFolderInfo
        Dim blnIncludesubfoldter As Boolean
        Dim intSubfolderLevel As Int16
        Try
            If Not lvw Is Nothing Then
                Err.Clear()
                ' The key lookup returns Nothing when there is no match, so a folder that is
                ' already listed is left as it is.
                lvwItem = lvw.Items.Item(LCase(strSharedFolder))
                If lvwItem Is Nothing Then
                    lvwItem = lvw.Items.Add(LCase(strSharedFolder), strSharedFolder, strServerGroup)
                    lvwItem.Tag = strServerGroup

                    Err.Clear()
                    ' A new SharedFolderInfo supplies the default subfolder settings shown in the
                    ' columns. The settings held in FolderSelections are not read here.
                    Sharefold = New SharedFolderInfo
                    Sharefold.SharedFolderName = strSharedFolder
                    blnIncludesubfoldter = Sharefold.IncludeSubFolders
                    intSubfolderLevel = Sharefold.SubFolderLevel
                    Sharefold = Nothing
                    ' A new row holds only its main subitem, so the Insert branch is the one that
                    ' runs and adds column 1 holding the boolean as text.
                    If lvwItem.SubItems.Count > 1 Then
                        lvwItem.SubItems(0).Text = blnIncludesubfoldter
                    Else
                        lvwItem.SubItems.Insert(1, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, blnIncludesubfoldter))
                    End If

                    ' A level of 0 is shown as "All" and any other level as its number, so a level
                    ' of 3 shows "3".
                    If intSubfolderLevel = 0 Then
                        If lvwItem.SubItems.Count > 2 Then
                            lvwItem.SubItems(1).Text = "All"
                        Else
                            lvwItem.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "All"))
                        End If
                    Else
                        If lvwItem.SubItems.Count > 2 Then
                            lvwItem.SubItems(1).Text = intSubfolderLevel
                        Else
                            lvwItem.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, intSubfolderLevel))
                        End If

                    End If

                    lvwItem.Checked = True

                End If

            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "AddCollectedSharedFolderToListview")
        End Try

    End Sub
    ''' <summary>
    ''' Examines each root node of the tree and then walks its descendants through
    ''' SearchSharesSubNodesUsers. Accounts go to lvwSelectedAccounts.
    ''' </summary>
    Public Sub CollectSelectedUsers(ByRef trvShareFolder As System.Windows.Forms.TreeView, ByVal blnIsCanelled As Boolean, ByVal blnCollect As Boolean)

        Dim strTag As String = String.Empty

        Dim Accname As String = String.Empty
        Dim sharename As String

        Dim blnIncludeSubfolder As Boolean = False
        Dim intSubFolderlevel As Integer = 0

        Dim trvNode As TreeNode

        Try

            For Each trvNode In trvShareFolder.Nodes

                If Not trvNode Is Nothing And trvNode.ImageKey = "checked1" And Not (trvNode.Tag = "server" Or trvNode.Tag = "scanserver") Then
                    Accname = trvNode.Tag
                End If

                If trvNode.ImageKey = "checked1" And Not (trvNode.Tag = "server" Or trvNode.Tag = "scanserver") Then

                    strTag = trvNode.Tag
                    ' The share name is the Tag with the marker prefix removed and the result
                    ' trimmed, so a Tag of the prefix followed by " Data " gives "Data". A Nothing
                    ' Tag is turned into an empty string first.
                    sharename = If(strTag, String.Empty).Replace("*$^&@", "").Trim

                    If blnIsCanelled = False Then
                        If Not String.IsNullOrEmpty(strTag) Then

                            If strTag.StartsWith("*$^&@") Then
                                ' Root nodes have no parent, so the group argument is the empty
                                ' string for every node passed from this loop.
                                AddUserToSelectedAccounts(lvwFolders, trvNode.Text, sharename, If(trvNode.Parent Is Nothing, String.Empty, trvNode.Parent.Text))

                            End If
                        End If
                    End If
                End If

                ' Recurses under every root, checked or not, so checked accounts deeper in the
                ' tree are still reached.
                SearchSharesSubNodesUsers(trvNode, blnIsCanelled, blnCollect)
            Next
        Catch ex As Exception

            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "CollectSelectedUsers")
        End Try
    End Sub

    ''' <summary>
    ''' For the node itself only a "server" Tag is excluded, while the child test further down also
    ''' excludes "scanserver". Each child is handled inline and again as PresentNode in the
    ''' recursive call, and the ListItemPresent check keeps that from adding it twice.
    ''' </summary>
    Public Sub SearchSharesSubNodesUsers(ByRef PresentNode As System.Windows.Forms.TreeNode, ByVal blnIsCancelled As Boolean, ByVal blnCollect As Boolean)

        Dim strTag As String = String.Empty

        Dim Accname As String = String.Empty
        Dim sharename As String

        Dim blnIncludeSubfolder As Boolean = False
        Dim intSubFolderlevel As Integer = 0

        Try
            Dim trvNode As TreeNode

            If Not PresentNode Is Nothing And PresentNode.ImageKey = "checked1" And Not PresentNode.Tag = "server" Then
                Accname = PresentNode.Tag
            End If

            If PresentNode.ImageKey = "checked1" And Not PresentNode.Tag = "server" Then

                strTag = PresentNode.Tag
            End If
            ' Runs even when the node did not qualify, which gives an empty share name. The empty
            ' strTag then skips the add below.
            sharename = If(strTag, String.Empty).Replace("*$^&@", "").Trim

            If blnIsCancelled = False Then
                If Not String.IsNullOrEmpty(strTag) Then

                    If strTag.StartsWith("*$^&@") Then
                        AddUserToSelectedAccounts(lvwFolders, PresentNode.Text, sharename, If(PresentNode.Parent Is Nothing, String.Empty, PresentNode.Parent.Text))

                    End If
                End If
            End If

            If PresentNode.Nodes.Count > 0 Then
                For Each trvNode In PresentNode.Nodes
                    If Not trvNode Is Nothing Then
                        Accname = String.Empty
                        Accname = trvNode.Tag
                        ' Reset for each child so that only a qualifying child reaches the add.
                        strTag = String.Empty
                        If trvNode.ImageKey = "checked1" And Not (trvNode.Tag = "server" Or trvNode.Tag = "scanserver") Then
                            strTag = trvNode.Tag
                            sharename = If(strTag, String.Empty).Replace("*$^&@", "").Trim
                            If blnIsCancelled = False Then
                                If Not String.IsNullOrEmpty(strTag) Then
                                    If strTag.StartsWith("*$^&@") Then
                                        ' A child's Parent is PresentNode, so the parent's text is
                                        ' always available here.
                                        AddUserToSelectedAccounts(lvwFolders, trvNode.Text, sharename, trvNode.Parent.Text)

                                    End If
                                End If
                            End If
                        End If
                    End If
                    SearchSharesSubNodesUsers(trvNode, blnIsCancelled, blnCollect)
                Next
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "SearchSharesSubNodesUsers")
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as AddSharedFolderItem, keyed by the lowercased account name, but no Tag is set
    ''' on the new row.
    ''' </summary>
    Private Sub AddCollectedUserItem(ByRef lvw As System.Windows.Forms.ListView,
        ByRef strAccname As String,
        ByVal strServerGroupOu As String)
        Dim lvwItem As System.Windows.Forms.ListViewItem
        Dim Sharefold As SharedFolderInfo
        Dim blnIncludesubfoldter As Boolean
        Dim intSubfolderLevel As Int16
        Try
            If Not lvw Is Nothing Then

                Err.Clear()
                lvwItem = lvw.Items.Item(LCase(strAccname))
                If lvwItem Is Nothing Then
                    lvwItem = lvw.Items.Add(LCase(strAccname), strAccname, strServerGroupOu)
                    Err.Clear()
                    Sharefold = New SharedFolderInfo
                    Sharefold.SharedFolderName = strAccname
                    blnIncludesubfoldter = Sharefold.IncludeSubFolders
                    intSubfolderLevel = Sharefold.SubFolderLevel
                    Sharefold = Nothing
                    If lvwItem.SubItems.Count > 1 Then
                        lvwItem.SubItems(0).Text = blnIncludesubfoldter
                    Else
                        lvwItem.SubItems.Insert(1, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, blnIncludesubfoldter))
                    End If

                    If intSubfolderLevel = 0 Then
                        If lvwItem.SubItems.Count > 2 Then
                            lvwItem.SubItems(1).Text = "All"
                        Else
                            lvwItem.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "All"))
                        End If
                    Else
                        If lvwItem.SubItems.Count > 2 Then
                            lvwItem.SubItems(1).Text = intSubfolderLevel
                        Else
                            lvwItem.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, intSubfolderLevel))
                        End If

                    End If

                    lvwItem.Checked = True


                End If

            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "AddCollectedUsersToListview")
        End Try

    End Sub

    ''' <summary>
    ''' Adds the account to lvwSelectedAccounts only when ListItemPresent finds no matching item
    ''' there, then selects the last row of that list.
    ''' </summary>
    Private Sub AddUserToSelectedAccounts(ByRef lvw As System.Windows.Forms.ListView,
                                  ByRef strAccname As String, ByRef strSharedFolder As String,
                                  ByVal strServerGroupOu As String)
        Try
            If Not DomainTreeBuilder.ListItemPresent(lvwSelectedAccounts, strAccname) Then
                AddAccountItem(lvwSelectedAccounts, strAccname, strSharedFolder, strServerGroupOu)
                lvwSelectedAccounts.Items(lvwSelectedAccounts.Items.Count - 1).Selected = True
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "AddCollectedUsersToListview")
        End Try

    End Sub

    ''' <summary>
    ''' cmdCancel is the button whose text is set to "&amp;Next" when stepping back, and it stays
    ''' enabled only while at least one folder remains.
    ''' </summary>
    Private Sub OnRemoveFolderClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResetButton.Click
        Try
            RemoveListItem(lvwFolders)

            cmdCancel.Enabled = lvwFolders.Items.Count > 0
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "cmdRemove_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Removes every selected row and remembers the index of the last one removed, then selects a
    ''' neighbour. For example, with rows a, b, c and d, removing c (index 2) selects b (index 1),
    ''' and removing a (index 0) selects the new first row.
    ''' </summary>
    Public Sub RemoveListItem(ByRef lvFolder As ListView)
        Dim itemIndex As Integer = 0
        Dim lvItem As ListViewItem

        Try
            If lvFolder.SelectedItems.Count > 0 Then
                For Each lvItem In lvFolder.SelectedItems

                    itemIndex = lvItem.Index
                    lvFolder.Items.Remove(lvItem)

                Next
            End If

            If lvFolder.Items.Count > 0 Then
                If Not itemIndex = -1 Then
                    If itemIndex > lvFolder.Items.Count Then
                        lvFolder.Items(itemIndex).Selected = True
                    ElseIf itemIndex > 0 Then
                        lvFolder.Items(itemIndex - 1).Selected = True
                    ElseIf itemIndex = 0 Then
                        lvFolder.Items(0).Selected = True
                    Else
                        lvFolder.Items(lvFolder.Items.Count - 1).Selected = True
                    End If
                Else
                    lvFolder.Items(lvFolder.Items.Count - 1).Selected = True

                End If
            End If

            ' The button state follows lvwFolders whatever list was passed in.
            ResetButton.Enabled = lvwFolders.Items.Count > 0
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "RemoveListItem")
            ' If anything fails, the last remaining row is selected so that the list keeps a
            ' selection.
            If lvFolder.Items.Count > 0 Then
                lvFolder.Items(lvFolder.Items.Count - 1).Selected = True

            End If
        End Try


    End Sub

    ''' <summary>
    ''' Removes the selected rows without choosing a new selection.
    ''' </summary>
    Public Sub RemoveListItem_rt(ByRef lvFolder As ListView)
        Dim lvItem As ListViewItem
        Try
            If lvFolder.SelectedItems.Count > 0 Then
                For Each lvItem In lvFolder.SelectedItems
                    lvFolder.Items.Remove(lvItem)
                Next
            End If
            ResetButton.Enabled = lvwFolders.Items.Count > 0
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "RemoveListItem")
        End Try

    End Sub

    ''' <summary>
    ''' Button states are refreshed after the removal so they match the shortened account list.
    ''' </summary>
    Private Sub OnRemoveAccountClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRemoveAccntFromList.Click
        RemoveListItem_rt(lvwSelectedAccounts)
        UpdateRemoveButtonStates()
    End Sub

    ''' <summary>
    ''' Back: one step back, with Next again in place of Finish (as the report wizard steps back).
    ''' </summary>
    Private Sub GoToPreviousStep(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' When the wizard was opened from the action pane, both numbers on the label are shown one
        ' lower, so a CurrentStep of 3 with an InitialStep of 4 reads "Step 2 of 3".
        CurrentStep = CurrentStep - 1
        If IsInputFromActionPane Then
            lblInfo.Text = "Step " & CurrentStep - 1 & " of " & InitialStep - 1
        Else
            lblInfo.Text = "Step " & CurrentStep & " of " & InitialStep
        End If
        cmdCancel.Text = "&Next"
        cmdCancel.Enabled = True
        ' Runs after CurrentStep has been lowered, so it works from the new step.
        ToggleFrames()
    End Sub

    ''' <summary>
    ''' Edit Folder Options: the options dialog on the selected folder's settings, as Power Export
    ''' opens it; the dialog writes them back to the list and FolderSelections.
    ''' </summary>
    Private Sub OnEditFolderSettingsClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEditFolderSettings.Click
        If lvwFolders.SelectedItems.Count > 0 Then
            ' Only the first selected row is edited. The object is fetched from FolderSelections
            ' by that row's text, and the shared collection and the list view are attached so the
            ' dialog can write its changes back to them.
            Dim oFolder As SharedFolderInfo = FolderSelections.Item(lvwFolders.SelectedItems(0).Text)
            oFolder.SharedFoldersListCollection = FolderSelections
            oFolder.SourceSharedFoldersListview = lvwFolders
            ' The Using block disposes the dialog once ShowDialog returns.
            Using frmOptions As New FolderOptionsForm With {.gSharedFolderInfo = oFolder}
                frmOptions.ShowDialog(Me)
            End Using
        Else
            MessageBox.Show("Select a folder in the list", "ARKWE", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End If
    End Sub

    ''' <summary>
    ''' Import: adds the valid UNC paths of a text file (one a line) to the folder list, as Power
    ''' Export's import does.
    ''' </summary>
    Private Sub OnImportFromFileClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdImportFolderUNCPathFromFile.Click
        Try
            Using dlgOpen As New OpenFileDialog With {.Filter = "Text Files (*.txt)|*.txt|All Files (*.*)|*.*"}
                ' Cancelling the file dialog leaves the list unchanged.
                If dlgOpen.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                ImportFilePath = dlgOpen.FileName
            End Using
            For Each strFolderPath As String In IO.File.ReadAllLines(ImportFilePath)
                ' Each line is trimmed and has one trailing backslash removed, so "  \\srv\data\ "
                ' becomes "\\srv\data" and matches an entry already in the list.
                strFolderPath = Trim(strFolderPath)
                If strFolderPath.EndsWith("\") Then strFolderPath = strFolderPath.Substring(0, strFolderPath.Length - 1)
                ' Lines that are not valid UNC paths, or that are already listed, are skipped
                ' without any message.
                If IsValidUNCPath(strFolderPath) AndAlso Not ListItemPresent(lvwFolders, strFolderPath) Then
                    Dim strComputerName As String = "", strDomain As String = "", strSid As String = "", memErrorNum As Object = Nothing
                    GetComputerNameFromUncPath(strFolderPath, strComputerName)
                    GetComputerDomainName(strComputerName, Nothing, Nothing, True, Me.Handle.ToInt32, strDomain, strSid, memErrorNum)
                    ' The domain becomes the server group only when both the domain name and the
                    ' SID came back non-empty, and otherwise the group is "".
                    AddFolderToList(lvwFolders, strFolderPath, FolderSelections, IIf(ISEmpty(strDomain) Or ISEmpty(strSid), "", strDomain))
                    ' The new row is found by its lowercased path, which is the key form used for
                    ' folder rows throughout this file.
                    lvwFolders.Items(LCase(strFolderPath)).Checked = True
                End If
            Next
            UpdateActionButtonStates()
        Catch ex As Exception
            ' Unlike the other handlers, this one logs the exception's own message.
            mGlob.WriteToLog(Err.Number, ex.Message, "ARKWE-Main-frmBRWizardForPermission", "cmdImportFolderUNCPathFromFile_Click")
        End Try
    End Sub

    Private Sub OnSavedUserProfileSelected(ByVal sender As Object, ByVal e As System.EventArgs) Handles DomainCombo.SelectedIndexChanged
        Dim Actlist As New Dictionary(Of String, List(Of String))

        Try
            ' The placeholder entry and an empty text are ignored, so choosing "--Select a
            ' Profile--" loads nothing.
            If DomainCombo.Items.Count > 0 AndAlso (DomainCombo.Text.ToString <> "--Select a Profile--" And DomainCombo.Text.ToString <> "") Then

                ' Fills Actlist with the saved profile's accounts, grouped under string keys,
                ' before they are added to the list.
                DomainTreeBuilder.GetSavedUserAccounts(DomainCombo.Text, Actlist)
                AddAccountsFromProfile(lvwSelectedAccounts, Actlist)

            End If
            ' Runs whether or not a profile was loaded, so the button states always match the
            ' list.
            UpdateRemoveButtonStates()

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "cboSavedUserProfiiles")
        End Try

    End Sub

    Private Sub OnCreateProfileClick(ByVal sender As Object, ByVal e As System.EventArgs)
        DomainTreeBuilder.CreateAccountProfile(DomainCombo)
    End Sub

    Private Sub OnEditProfileClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim strProfilename As String = String.Empty
        Try
            ' Acts only when an entry is selected and that entry's item data is not -1.
            If DomainCombo.Items.Count > 0 AndAlso DomainCombo.SelectedIndex >= 0 AndAlso Support.GetItemData(DomainCombo, DomainCombo.SelectedIndex) <> -1 Then
                strProfilename = Support.GetItemString(DomainCombo, DomainCombo.SelectedIndex)
                DomainTreeBuilder.EditAccountProfile(strProfilename)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "cmdEditUserProf_Click")
        End Try

    End Sub

    ''' <summary>
    ''' Empties the selected accounts and puts the profile combo back on its placeholder text, but
    ''' leaves the folder list as it is.
    ''' </summary>
    Private Sub OnResetClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles RefreshButton.Click

        Try
            If lvwSelectedAccounts.Items.Count > 0 Then
                lvwSelectedAccounts.Items.Clear()
            End If

            DomainCombo.Text = "--Select a Profile--"

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "cmdReset_Click")
        End Try
    End Sub

    Private Sub OnShowUserProfileTip(ByVal sender As Object, ByVal e As EventArgs) Handles BrowseButton.Click
        ' Both tip handlers pass DomainCombo as the second argument and differ only in the third
        ' control.
        DomainTreeBuilder.ShowTipForUserProfile(ReportToolTip, DomainCombo, DomainCombo)
    End Sub

    Private Sub OnShowFolderProfileTip(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExportButton.Click

        DomainTreeBuilder.ShowTipForUserProfile(ReportToolTip, DomainCombo, ReportTypeCombo)
    End Sub

    Private Sub OnSavedShareProfileSelected(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReportTypeCombo.SelectedIndexChanged

        Dim ProShr As New List(Of ShareDomainWrapper)

        Try

            ' Same guard as the account profile handler: the placeholder and empty text load
            ' nothing.
            If ReportTypeCombo.Items.Count > 0 AndAlso ReportTypeCombo.Text.ToString <> "--Select a Profile--" AndAlso ReportTypeCombo.Text.ToString <> "" Then

                ' Fills ProShr with the saved share profile's entries, and AddSharesFromProfile
                ' then adds them to the folder list.
                DomainTreeBuilder.GetSavedShareFolders(ReportTypeCombo.Text, ProShr)
                AddSharesFromProfile(lvwFolders, ProShr)

            End If

            UpdateActionButtonStates()
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizardForPermission", "cboSavedUserProfiiles")
        End Try
    End Sub

End Class
End Namespace
