' Walks the share-folder tree views of the export form and turns selected nodes into two outputs:
' SharedFolderInfo entries in _collectedFolders, keyed by lower-cased node text, and checked rows
' in the lvwFolders list view. A node counts as selected when its ImageKey is "checked1", or in
' CollectSelectedUsers1 when its Checked box is set. Its Tag decides what happens to it: "#SHARE#"
' marks a collectable root, a "*$^&@" prefix marks folders and accounts, and the non-23 variants
' skip "server" and "scanserver" tags. Each Collect entry point scans the root nodes itself and
' then passes every root to a recursive search that descends through all children. blnCollect
' gates filling _collectedFolders, and a False blnIsCanelled gates adding list-view rows, so one
' walk can fill either output or both.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports ARKWECommon
Namespace ReportSelection
Partial Friend Class PowerExportForm
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Scans only the root nodes itself and then passes each root to SearchSharesSubNodes, which
    ''' examines that root again, so a selected root can reach both add steps twice. The second pass
    ''' adds nothing because of the duplicate checks in each step. Any exception ends the whole scan
    ''' and is logged through WriteToLog with the VB Err number and description.
    ''' </summary>
    Public Sub CollectSelectedShares(ByRef trvShareFolder As System.Windows.Forms.TreeView, ByVal blnIsCanelled As Boolean, ByVal blnCollect As Boolean)
        Dim blnIncludeSubFolders As Boolean
        Dim Level As Integer
        Dim objShareInfo As SharedFolderInfo
        Dim strNodeTag As String
        Dim objTreeNode As System.Windows.Forms.TreeNode

        strNodeTag = String.Empty
        Dim tempInfo As String
        tempInfo = String.Empty
        blnIncludeSubFolders = False
        Level = 0
        Try
            For Each objTreeNode In trvShareFolder.Nodes
                ' A root is handled only when its image is "checked1" and its Tag is neither
                ' "server" nor "scanserver". With Option Strict Off, the Tag object is compared to
                ' these strings by late binding and later assigned straight to a String.
                If Not objTreeNode Is Nothing And objTreeNode.ImageKey = "checked1" And Not (objTreeNode.Tag = "server" Or objTreeNode.Tag = "scanserver") Then
                    tempInfo = objTreeNode.Tag
                    ' At root level, only a Tag exactly equal to "#SHARE#" is collected, unlike
                    ' the "*$^&@" prefix test that SearchSharesSubNodes applies below the roots.
                    If blnCollect = True And Not String.IsNullOrEmpty(tempInfo) AndAlso tempInfo = "#SHARE#" Then
                        objShareInfo = New SharedFolderInfo()
                        ' Only the folder name is set before the entry is stored, so its other
                        ' properties keep whatever SharedFolderInfo itself provides.
                        objShareInfo.SharedFolderName = objTreeNode.Text
                        blnIncludeSubFolders = objShareInfo.IncludeSubFolders
                        Level = objShareInfo.SubFolderLevel
                        ' The key is the lower-cased node text, so "Docs" and "DOCS" share one key
                        ' and the first node seen keeps it. The Contains test keeps Add from
                        ' meeting a key that is already present.
                        If Not _collectedFolders.Contains(LCase(objTreeNode.Text)) Then
                            _collectedFolders.Add(objShareInfo, LCase(objTreeNode.Text))
                        End If
                        objShareInfo = Nothing
                    End If
                End If
                If objTreeNode.ImageKey = "checked1" And Not (objTreeNode.Tag = "server" Or objTreeNode.Tag = "scanserver") Then
                    strNodeTag = objTreeNode.Tag
                    ' A "*$^&@" prefix marks nodes that become list-view rows. Passing True for
                    ' blnIsCanelled suppresses the rows but still lets the collection step above
                    ' run.
                    If blnIsCanelled = False And Not String.IsNullOrEmpty(strNodeTag) AndAlso strNodeTag.StartsWith("*$^&@") Then
                        Dim tvNode As String
                        tvNode = strNodeTag.Replace("*$^&@", "").Trim()
                        ' The computer text for the row comes from the grandparent, or from one
                        ' level higher when the grandparent is tagged "WKC" or "DC". For Root > A
                        ' > B > Share, Root's text is used if A is tagged "DC", and A's text
                        ' otherwise. The node must therefore have at least two ancestors.
                        If objTreeNode.Parent.Parent.Tag = "WKC" OrElse objTreeNode.Parent.Parent.Tag = "DC" Then
                            AddSharedFolderToListView(Me.lvwFolders, objTreeNode.Text, objTreeNode.Parent.Parent.Parent.Text)
                        Else
                            AddSharedFolderToListView(Me.lvwFolders, objTreeNode.Text, objTreeNode.Parent.Parent.Text)
                        End If
                    End If ' If blnIsCanelled = False
                End If
                ' Recursion runs for every root, checked or not, so checked descendants of an
                ' unchecked root are still found.
                Call SearchSharesSubNodes(objTreeNode, blnIsCanelled, blnCollect)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "CollectSelectedShares")
        End Try
    End Sub
    ''' <summary>
    ''' Handles PresentNode, then handles each direct child inline, then recurses into that child,
    ''' so every descendant is examined both by its parent's loop and by its own call. The duplicate
    ''' checks on _collectedFolders and in AddSharedFolderToListView keep the repeat from adding
    ''' anything. Below the roots, collection uses the "*$^&amp;@" prefix instead of "#SHARE#". An
    ''' exception ends only the rest of this call; it is logged here, and the caller's loop carries
    ''' on.
    ''' </summary>
    Public Sub SearchSharesSubNodes(ByRef PresentNode As System.Windows.Forms.TreeNode, ByVal blnIsCancelled As Boolean, ByVal blnCollect As Boolean)
        Dim blnIncludeSubFolders As Boolean
        Dim Level As Integer
        Dim objShareInfo As SharedFolderInfo
        Dim tempInfo As String
        Dim strNodeTag As String
        strNodeTag = String.Empty
        tempInfo = String.Empty
        blnIncludeSubFolders = False
        Level = 0
        Try
            ' Uses the same selection rule as the root scan: the image must be "checked1" and the
            ' Tag must not be "server" or "scanserver".
            If Not PresentNode Is Nothing And PresentNode.ImageKey = "checked1" And Not (PresentNode.Tag = "server" Or PresentNode.Tag = "scanserver") Then
                tempInfo = PresentNode.Tag
                If blnCollect = True And Not String.IsNullOrEmpty(tempInfo) AndAlso tempInfo.StartsWith("*$^&@") Then
                    objShareInfo = New SharedFolderInfo()
                    objShareInfo.SharedFolderName = PresentNode.Text
                    blnIncludeSubFolders = objShareInfo.IncludeSubFolders
                    Level = objShareInfo.SubFolderLevel
                    If Not _collectedFolders.Contains(LCase(PresentNode.Text)) Then
                        _collectedFolders.Add(objShareInfo, LCase(PresentNode.Text))
                    End If
                    objShareInfo = Nothing
                End If
            End If
            ' strNodeTag stays empty unless the node is selected, so the list-view test below
            ' cannot fire for an unchecked node.
            If PresentNode.ImageKey = "checked1" And Not (PresentNode.Tag = "server" Or PresentNode.Tag = "scanserver") Then
                strNodeTag = PresentNode.Tag
            End If

            If blnIsCancelled = False And Not String.IsNullOrEmpty(strNodeTag) AndAlso strNodeTag.StartsWith("*$^&@") Then
                If PresentNode.Parent.Parent.Tag = "WKC" OrElse PresentNode.Parent.Parent.Tag = "DC" Then
                    AddSharedFolderToListView(Me.lvwFolders, PresentNode.Text, PresentNode.Parent.Parent.Parent.Text)
                Else
                    AddSharedFolderToListView(Me.lvwFolders, PresentNode.Text, PresentNode.Parent.Parent.Text)
                End If
            End If
            If PresentNode.Nodes.Count > 0 Then
                Dim objSubNode As System.Windows.Forms.TreeNode

                For Each objSubNode In PresentNode.Nodes
                    If Not objSubNode Is Nothing Then
                        tempInfo = String.Empty
                        tempInfo = objSubNode.Tag
                        ' This child test has no server/scanserver exclusion, but a Tag starting
                        ' with "*$^&@" can never equal either of those, so the result is the same.
                        If blnCollect = True And objSubNode.ImageKey = "checked1" And Not String.IsNullOrEmpty(tempInfo) AndAlso tempInfo.StartsWith("*$^&@") Then
                            objShareInfo = New SharedFolderInfo()
                            objShareInfo.SharedFolderName = objSubNode.Text
                            blnIncludeSubFolders = objShareInfo.IncludeSubFolders
                            Level = objShareInfo.SubFolderLevel
                            If Not _collectedFolders.Contains(LCase(objSubNode.Text)) Then
                                _collectedFolders.Add(objShareInfo, LCase(objSubNode.Text))
                            End If
                            objShareInfo = Nothing
                        End If
                        ' Reset for each child so that a previous sibling's tag cannot carry into
                        ' this child's list-view test.
                        strNodeTag = String.Empty
                        If objSubNode.ImageKey = "checked1" And Not (objSubNode.Tag = "server" Or objSubNode.Tag = "scanserver") Then
                            strNodeTag = objSubNode.Tag
                            If blnIsCancelled = False And Not String.IsNullOrEmpty(strNodeTag) AndAlso strNodeTag.StartsWith("*$^&@") Then
                                If objSubNode.Parent.Parent.Tag = "WKC" OrElse objSubNode.Parent.Parent.Tag = "DC" Then
                                    AddSharedFolderToListView(Me.lvwFolders, objSubNode.Text, objSubNode.Parent.Parent.Parent.Text)
                                Else
                                    AddSharedFolderToListView(Me.lvwFolders, objSubNode.Text, objSubNode.Parent.Parent.Text)
                                End If
                            End If ' If blnIsCanelled = False
                        End If
                    End If
                    ' Recursion follows every child, selected or not, so the whole subtree is
                    ' searched, and the call depth grows with the tree's depth.
                    Call SearchSharesSubNodes(objSubNode, blnIsCancelled, blnCollect)
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "SearchSharesSubNodes")
        End Try

    End Sub

    ''' <summary>
    ''' Runs the same root scan as CollectSelectedShares but without the "server"/"scanserver"
    ''' exclusion. A root tagged that way still fails both tag tests, because neither tag equals
    ''' "#SHARE#" or starts with "*$^&amp;@", so the outputs match. Roots are passed to
    ''' SearchSharesSubNodes, not SearchSharesSubNodes23, and errors are logged under the
    ''' CollectSelectedShares name.
    ''' </summary>
    Public Sub CollectSelectedShares23(ByRef trvShareFolder As System.Windows.Forms.TreeView, ByVal blnIsCanelled As Boolean, ByVal blnCollect As Boolean)
        Dim blnIncludeSubFolders As Boolean
        Dim Level As Integer
        Dim objShareInfo As SharedFolderInfo
        Dim strNodeTag As String
        Dim objTreeNode As System.Windows.Forms.TreeNode

        strNodeTag = String.Empty
        Dim tempInfo As String
        tempInfo = String.Empty
        blnIncludeSubFolders = False
        Level = 0
        Try
            For Each objTreeNode In trvShareFolder.Nodes
                If Not objTreeNode Is Nothing And objTreeNode.ImageKey = "checked1" Then
                    tempInfo = objTreeNode.Tag
                    If blnCollect = True And Not String.IsNullOrEmpty(tempInfo) AndAlso tempInfo = "#SHARE#" Then
                        objShareInfo = New SharedFolderInfo()
                        objShareInfo.SharedFolderName = objTreeNode.Text
                        blnIncludeSubFolders = objShareInfo.IncludeSubFolders
                        Level = objShareInfo.SubFolderLevel
                        If Not _collectedFolders.Contains(LCase(objTreeNode.Text)) Then
                            _collectedFolders.Add(objShareInfo, LCase(objTreeNode.Text))
                        End If
                        objShareInfo = Nothing
                    End If
                End If
                If objTreeNode.ImageKey = "checked1" Then
                    strNodeTag = objTreeNode.Tag
                    If blnIsCanelled = False And Not String.IsNullOrEmpty(strNodeTag) AndAlso strNodeTag.StartsWith("*$^&@") Then
                        Dim tvNode As String
                        tvNode = strNodeTag.Replace("*$^&@", "").Trim()
                        If objTreeNode.Parent.Parent.Tag = "WKC" OrElse objTreeNode.Parent.Parent.Tag = "DC" Then
                            AddSharedFolderToListView(Me.lvwFolders, objTreeNode.Text, objTreeNode.Parent.Parent.Parent.Text)
                        Else
                            AddSharedFolderToListView(Me.lvwFolders, objTreeNode.Text, objTreeNode.Parent.Parent.Text)
                        End If
                    End If ' If blnIsCanelled = False
                End If
                Call SearchSharesSubNodes(objTreeNode, blnIsCanelled, blnCollect)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "CollectSelectedShares")
        End Try
    End Sub
    ''' <summary>
    ''' Handles PresentNode and its direct children without the server/scanserver exclusion. Each
    ''' child is then recursed through SearchSharesSubNodes, so the exclusion applies again from the
    ''' grandchildren down. Because the excluded tags never start with "*$^&amp;@", the entries and
    ''' rows produced are the same as with the non-23 method.
    ''' </summary>
    Public Sub SearchSharesSubNodes23(ByRef PresentNode As System.Windows.Forms.TreeNode, ByVal blnIsCancelled As Boolean, ByVal blnCollect As Boolean)
        Dim blnIncludeSubFolders As Boolean
        Dim Level As Integer
        Dim objShareInfo As SharedFolderInfo
        Dim tempInfo As String
        Dim strNodeTag As String
        strNodeTag = String.Empty
        tempInfo = String.Empty
        blnIncludeSubFolders = False
        Level = 0
        Try
            If Not PresentNode Is Nothing And PresentNode.ImageKey = "checked1" Then
                tempInfo = PresentNode.Tag
                If blnCollect = True And Not String.IsNullOrEmpty(tempInfo) AndAlso tempInfo.StartsWith("*$^&@") Then
                    objShareInfo = New SharedFolderInfo()
                    objShareInfo.SharedFolderName = PresentNode.Text
                    blnIncludeSubFolders = objShareInfo.IncludeSubFolders
                    Level = objShareInfo.SubFolderLevel
                    If Not _collectedFolders.Contains(LCase(PresentNode.Text)) Then
                        _collectedFolders.Add(objShareInfo, LCase(PresentNode.Text))
                    End If
                    objShareInfo = Nothing
                End If
            End If
            If PresentNode.ImageKey = "checked1" Then
                strNodeTag = PresentNode.Tag
            End If

            If blnIsCancelled = False And Not String.IsNullOrEmpty(strNodeTag) AndAlso strNodeTag.StartsWith("*$^&@") Then
                If PresentNode.Parent.Parent.Tag = "WKC" OrElse PresentNode.Parent.Parent.Tag = "DC" Then
                    AddSharedFolderToListView(Me.lvwFolders, PresentNode.Text, PresentNode.Parent.Parent.Parent.Text)
                Else
                    AddSharedFolderToListView(Me.lvwFolders, PresentNode.Text, PresentNode.Parent.Parent.Text)
                End If
            End If
            If PresentNode.Nodes.Count > 0 Then
                Dim objSubNode As System.Windows.Forms.TreeNode

                For Each objSubNode In PresentNode.Nodes
                    If Not objSubNode Is Nothing Then
                        tempInfo = String.Empty
                        tempInfo = objSubNode.Tag
                        If blnCollect = True And objSubNode.ImageKey = "checked1" And Not String.IsNullOrEmpty(tempInfo) AndAlso tempInfo.StartsWith("*$^&@") Then
                            objShareInfo = New SharedFolderInfo()
                            objShareInfo.SharedFolderName = objSubNode.Text
                            blnIncludeSubFolders = objShareInfo.IncludeSubFolders
                            Level = objShareInfo.SubFolderLevel
                            If Not _collectedFolders.Contains(LCase(objSubNode.Text)) Then
                                _collectedFolders.Add(objShareInfo, LCase(objSubNode.Text))
                            End If
                            objShareInfo = Nothing
                        End If
                        strNodeTag = String.Empty
                        If objSubNode.ImageKey = "checked1" Then
                            strNodeTag = objSubNode.Tag
                            If blnIsCancelled = False And Not String.IsNullOrEmpty(strNodeTag) AndAlso strNodeTag.StartsWith("*$^&@") Then
                                If objSubNode.Parent.Parent.Tag = "WKC" OrElse objSubNode.Parent.Parent.Tag = "DC" Then
                                    AddSharedFolderToListView(Me.lvwFolders, objSubNode.Text, objSubNode.Parent.Parent.Parent.Text)
                                Else
                                    AddSharedFolderToListView(Me.lvwFolders, objSubNode.Text, objSubNode.Parent.Parent.Text)
                                End If
                            End If ' If blnIsCanelled = False
                        End If
                    End If
                    Call SearchSharesSubNodes(objSubNode, blnIsCancelled, blnCollect)
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "SearchSharesSubNodes")
        End Try

    End Sub

    ''' <summary>
    ''' Adds at most one checked row per share name, keyed by the lower-cased name. If a name
    ''' already exists, from any computer and in any case, the row is left untouched, so the first
    ''' computer seen wins. mComputer goes in as the third argument of Items.Add, which is the
    ''' image-key overload, and is also stored in Tag. When objLvw is Nothing, nothing happens.
    ''' </summary>
    Private Sub AddSharedFolderToListView(ByRef objLvw As System.Windows.Forms.ListView, ByRef objListItem As String, ByVal mComputer As String)
        Try
            Dim temObjDef As System.Windows.Forms.ListViewItem
            Dim objShareInfo As SharedFolderInfo
            Dim itemKey As String = String.Empty
            If Not objLvw Is Nothing Then
                Err.Clear()
                ' The string indexer returns Nothing for a missing key, and that is what triggers
                ' creating the row.
                temObjDef = objLvw.Items.Item(LCase(objListItem))
                If temObjDef Is Nothing Then
                    temObjDef = objLvw.Items.Add(LCase(objListItem), objListItem, mComputer)
                    temObjDef.Tag = mComputer
                    Err.Clear()

                    ' A temporary SharedFolderInfo for this name supplies the include-subfolders
                    ' flag and the level shown in the second and third columns.
                    objShareInfo = New SharedFolderInfo
                    objShareInfo.SharedFolderName = objListItem
                    Dim incSubFol As Boolean = objShareInfo.IncludeSubFolders
                    Dim subFoldLevel As Short = objShareInfo.SubFolderLevel
                    objShareInfo = Nothing

                    ' A freshly added item holds one subitem, its own text at index 0. So the
                    ' Insert branches run, placing the flag at index 1 and the level at index 2.
                    If temObjDef.SubItems.Count > 1 Then
                        temObjDef.SubItems(0).Text = CStr(incSubFol)
                    Else
                        temObjDef.SubItems.Insert(1, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, CStr(incSubFol)))
                    End If

                    ' A level of 0 is shown as "All", and any other level as its number; a level
                    ' of 2, for example, shows "2".
                    If subFoldLevel = 0 Then
                        If temObjDef.SubItems.Count > 2 Then
                            temObjDef.SubItems(1).Text = "All"
                        Else
                            temObjDef.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "All"))
                        End If
                    Else
                        If temObjDef.SubItems.Count > 2 Then
                            temObjDef.SubItems(1).Text = CStr(subFoldLevel)
                        Else
                            temObjDef.SubItems.Insert(2, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, CStr(subFoldLevel)))
                        End If
                    End If
                    temObjDef.Checked = True
                End If 'If temObjDef Is Nothing Then
            End If ' If Not objLvw Is Nothing Then

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "AddCollectedSharedFolderToListview")
        End Try
    End Sub

    ''' <summary>
    ''' Scans only the roots, picking nodes by their Checked box rather than the "checked1" image. A
    ''' checked root whose tag starts with "*$^&amp;@" is added through AddSharedFolderToListView
    ''' with its grandparent's text. Every root is then passed to SearchSharesSubNodesUsers with
    ''' blnCollect, which this method does not otherwise read.
    ''' </summary>
    Public Sub CollectSelectedUsers1(ByRef trvShareFolder As System.Windows.Forms.TreeView, ByVal blnIsCanelled As Boolean, ByVal blnCollect As Boolean)
        Dim blnFound As Boolean
        Dim Level As Integer
        Dim strNodeTag As String
        Dim objTreeNode As System.Windows.Forms.TreeNode

        strNodeTag = String.Empty
        Dim tempInfo As String
        tempInfo = String.Empty
        blnFound = False
        Level = 0
        Try
            For Each objTreeNode In trvShareFolder.Nodes
                If Not objTreeNode Is Nothing And objTreeNode.ImageKey = "checked1" Then
                    strNodeTag = objTreeNode.Tag
                End If

                If (objTreeNode.Checked = True) Then
                    tempInfo = objTreeNode.Tag
                    If blnIsCanelled = False And Not String.IsNullOrEmpty(tempInfo) AndAlso tempInfo.StartsWith("*$^&@") Then
                        AddSharedFolderToListView(Me.lvwFolders, objTreeNode.Text, objTreeNode.Parent.Parent.Text)
                    End If
                End If
                Call SearchSharesSubNodesUsers(objTreeNode, blnIsCanelled, blnCollect)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "CollectSelectedUsers")
        End Try
    End Sub

    ''' <summary>
    ''' A root with the "checked1" image and no "server" or "scanserver" tag goes to
    ''' AddAccountIfMissing with its text, its tag without the "*$^&amp;@" prefix, and its parent's
    ''' text. Every root is then passed to SearchSharesSubNodesUsers. Exceptions end the scan and
    ''' are logged.
    ''' </summary>
    Public Sub CollectSelectedUsers(ByRef trvShareFolder As System.Windows.Forms.TreeView, ByVal blnIsCanelled As Boolean, ByVal blnCollect As Boolean)
        Dim blnFound As Boolean
        Dim Level As Integer
        Dim strNodeTag As String
        Dim objTreeNode As System.Windows.Forms.TreeNode
        Dim tvNode As String
        strNodeTag = String.Empty
        Dim tempInfo As String
        tempInfo = String.Empty
        blnFound = False
        Level = 0
        Try
            For Each objTreeNode In trvShareFolder.Nodes
                If Not objTreeNode Is Nothing And objTreeNode.ImageKey = "checked1" And Not (objTreeNode.Tag = "server" Or objTreeNode.Tag = "scanserver") Then
                    strNodeTag = objTreeNode.Tag
                End If
                If objTreeNode.ImageKey = "checked1" And Not (objTreeNode.Tag = "server" Or objTreeNode.Tag = "scanserver") Then
                    tempInfo = objTreeNode.Tag
                    ' If() turns a Nothing tag into an empty string before Replace and Trim are
                    ' applied. For example, a tag "*$^&@ abc " becomes "abc".
                    tvNode = If(tempInfo, String.Empty).Replace("*$^&@", "").Trim()
                    If blnIsCanelled = False And Not String.IsNullOrEmpty(tempInfo) AndAlso tempInfo.StartsWith("*$^&@") Then
                        ' A root has no parent, so an empty string is passed in place of a parent
                        ' name instead of reading Parent.Text.
                        AddAccountIfMissing(Me.lvwFolders, objTreeNode.Text, tvNode, If(objTreeNode.Parent Is Nothing, "", objTreeNode.Parent.Text))
                    End If
                End If
                Call SearchSharesSubNodesUsers(objTreeNode, blnIsCanelled, blnCollect)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmPowerExport", "CollectSelectedUsers")
        End Try
    End Sub


End Class
End Namespace
