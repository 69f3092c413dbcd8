' Gathers the hosts and servers a user picked in the wizard's tree views and reports whether a
' host selection can go ahead. A node counts as picked when its check box is ticked or, in trees
' without check boxes, when its image key is "checked". CollectSelectedEvalServers and
' GetSelectedServersInTreeView each start a recursive walk that fills a caller-owned dictionary
' keyed by node text, so a repeated key is skipped rather than added twice. Every routine logs its
' error through WriteToLog instead of passing it on. The remaining handlers refresh the domain
' tree, show a profile tooltip and enable Cancel.
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.mGlob
Namespace ReportSelection
Partial Friend Class ReportWizardForm
    Inherits System.Windows.Forms.Form

    Private Sub AddDomainClick2(ByVal e As System.Object, ByVal o As System.EventArgs)
        Try
            Dim sDomainControllerName As String = ""
            Dim blnResult As Boolean = False
            ' The binding options are read before the tree is filled, so this order is kept.
            Call GetBindingOptions(sDomainControllerName, blnResult, Nothing)
            ' Reloads tvwDomServers with the domain list; any failure in either call is logged and
            ' the tree is left as it was.
            Call DomainTreeBuilder.FillTreeWithDomainsEX(tvwDomServers, False, False, "unchecked", False)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "cmdAddDomain_Click")
        End Try
    End Sub

    Public Function EnumerateAndValidateHostSelection(ByRef objTreeview As TreeView, ByRef blnHasRootNode As Boolean) As Boolean
        'This function checks whether hosts are selected in the treeview
        Dim blnDomainNodesPresent As Boolean
        Dim blnIsok As Boolean
        On Error GoTo ErrHandler
        Dim blnIsNodeChecked As Boolean = False
        Dim blnIsOneNodeSelected As Boolean = False

        Dim hostlist As New Dictionary(Of String, String)
        Dim objPresentDomainNode As Windows.Forms.TreeNode 'A variable of domail tree node,which bears the node for domain
        Dim objNextDomainNode As Windows.Forms.TreeNode ' This basically represents the childnode under the Domain node
        Dim servername As String = String.Empty
        Dim domainname As String

        ' If the tree is Nothing or empty, blnIsok keeps its default and the function returns
        ' False.
        If Not (objTreeview Is Nothing) Then
            If objTreeview.Nodes.Count > 0 Then
                If blnHasRootNode = True Then
                    ' With a root node, the walk starts at the first child of the second top-level
                    ' node, so the tree needs at least two top-level nodes; otherwise the error is
                    ' logged and False is returned.
                    objPresentDomainNode = objTreeview.Nodes(1).FirstNode
                Else
                    objPresentDomainNode = objTreeview.Nodes(0)
                End If
                If Not objPresentDomainNode Is Nothing Then
                    ' Walks the domain nodes at one level through NextNode and looks at each
                    ' domain's direct children.
                    Do While Not objPresentDomainNode Is Nothing
                        objNextDomainNode = objPresentDomainNode.FirstNode
                        'Loop till the available node is not equal to nothing
                        If objNextDomainNode.ImageKey <> "torch" Then
                            Do While Not objNextDomainNode Is Nothing

                                blnIsNodeChecked = False

                                If objTreeview.CheckBoxes = True Then
                                    blnIsNodeChecked = objNextDomainNode.Checked
                                Else
                                    blnIsNodeChecked = IIf(objNextDomainNode.ImageKey = "checked", True, False)
                                End If
                                If blnIsNodeChecked = True Then

                                    If Not objNextDomainNode.Parent Is Nothing Then
                                        domainname = objNextDomainNode.Parent.Text
                                        servername = objNextDomainNode.Text
                                    End If
                                End If

                                objNextDomainNode = objNextDomainNode.NextNode
                            Loop
                        End If
                        blnIsOneNodeSelected = False

                        If objTreeview.CheckBoxes = True Then
                            blnIsOneNodeSelected = objPresentDomainNode.Checked
                        Else
                            blnIsOneNodeSelected = IIf(objPresentDomainNode.ImageKey = "checked", True, False)
                        End If
                        If blnIsOneNodeSelected = True Then
                            domainname = objPresentDomainNode.Text
                        End If

                        objPresentDomainNode = objPresentDomainNode.NextNode
                    Loop
                    ' blnDomainNodesPresent is not assigned anywhere above, so once the walk
                    ' finishes the function returns True.
                    If blnDomainNodesPresent = False Then
                        blnIsok = True
                    Else
                        blnIsok = False
                    End If

                End If
            End If
        End If
        Return blnIsok
' After the error is logged, control leaves the function without a Return, so the caller gets
' False.
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "EnumerateAndValidateHostSelection")
    End Function

    Public Sub CollectSelectedEvalServers(ByRef tvwItems As TreeView, ByRef SelectedComputers As Dictionary(Of String, String))
        'This function gets all the servers that have been checked by the user and stores the values in a dictionary
        Try
            Dim ParentNode As TreeNode

            ' Each top-level node is added here and added again by SearchSubNodes; the ContainsKey
            ' check inside AddSelecetedPermisisonstoDictionary keeps only one entry.
            For Each ParentNode In tvwItems.Nodes
                If (ParentNode.Checked) Then
                    AddSelecetedPermisisonstoDictionary(ParentNode, SelectedComputers)
                End If
                SearchSubNodes(ParentNode, SelectedComputers)
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "CollectSelectedEvalServers")
        End Try
    End Sub

    Public Sub AddSelecetedPermisisonstoDictionary(ByVal CurrentNode As TreeNode, ByRef SelectedComputers As Dictionary(Of String, String))
        'This function adds the selected servers to the dictionary 
        Dim CurrentNodetext As String = String.Empty
        Dim CurrentNodeImage As String = String.Empty
        Dim ParentText As String = String.Empty

        Try
            CurrentNodeImage = CurrentNode.SelectedImageKey
            ' Only nodes whose selected image is "greencomputer", in any letter case, are
            ' collected; other checked nodes are ignored.
            If String.Equals("greencomputer", CurrentNodeImage, StringComparison.InvariantCultureIgnoreCase) Then
                CurrentNodetext = CurrentNode.Text
                If CurrentNode.Parent IsNot Nothing Then
                    ' A top-level node has no parent, so its value stays an empty string.
                    ParentText = CurrentNode.Parent.Text
                End If
                ' The first node seen with a given text wins, so two computers with the same name
                ' under different parents give one entry.
                If Not SelectedComputers.ContainsKey(CurrentNodetext) Then
                    SelectedComputers.Add(CurrentNodetext, ParentText)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "AddSelecetedPermisisonstoDictionary")
        End Try

    End Sub
    Public Sub SearchSubNodes(ByRef PresentNode As TreeNode, ByRef SelectedComputers As Dictionary(Of String, String))
        'This function searches the child nodes of the selected computers and adds them to the dictionary
        Dim ChildNode As TreeNode
        Try
            If (PresentNode.Checked) Then
                AddSelecetedPermisisonstoDictionary(PresentNode, SelectedComputers)
            End If
            If PresentNode.Nodes.Count > 0 Then

                ' A checked child is added here and again at the start of its own recursive call;
                ' the duplicate check makes the second add do nothing.
                For Each ChildNode In PresentNode.Nodes
                    If (ChildNode.Checked) Then
                        AddSelecetedPermisisonstoDictionary(ChildNode, SelectedComputers)
                    End If
                    SearchSubNodes(ChildNode, SelectedComputers)
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "SearchSubNodes")
        End Try
    End Sub


    Public Sub GetSelectedServersInTreeView(ByRef tvwReference As TreeNode, ByRef varServer As Dictionary(Of String, String))
        'this function loops through the treenode in treeview 'tvwARKWERefer to find the servers selected
        Dim vtvwNode As TreeNode
        Try
            If tvwReference.Nodes.Count > 0 Then
                ' Only the direct children of tvwReference are tested against both "server" and
                ' "DC" tags; the deeper levels are handled by GetSelectedServerinSubNodes.
                For Each vtvwNode In tvwReference.Nodes
                    ' This means the node is checked and its image is not "domainerror".
                    If Not (vtvwNode.Checked = False) And Not (vtvwNode.ImageKey = "domainerror") Then
                        If (vtvwNode.Tag = "server" Or vtvwNode.Tag = "DC") Then
                            If Not varServer.ContainsKey("\\" & vtvwNode.Text) Then
                                ' The key gets a leading "\\" and the value is the grandparent's
                                ' text. For example, SRV01 under a group node under DomainA gives
                                ' "\\SRV01" mapped to "DomainA". If tvwReference has no parent,
                                ' this throws, and the rest of the walk is skipped after logging.
                                varServer.Add("\\" & vtvwNode.Text, vtvwNode.Parent.Parent.Text)
                            End If
                        End If

                    End If
                    ' Recursion happens whether or not this node was taken, so checked servers
                    ' below an unchecked group are still found.
                    GetSelectedServerinSubNodes(vtvwNode, varServer)
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "GetSelectedServersInTreeView")
        End Try

    End Sub

    Public Sub GetSelectedServerinSubNodes(ByRef tvwChildReference As TreeNode, ByRef varServer As Dictionary(Of String, String))
        'this function loops through all the child nodes of the node selected
        Dim vtvwNode As TreeNode
        Try
            ' Below the first level only the "server" tag is accepted, so a node tagged "DC" is
            ' picked up only when it is a direct child of the starting node.
            If Not (tvwChildReference.Checked = False) And Not (tvwChildReference.ImageKey = "domainerror") Then
                If tvwChildReference.Tag = "server" Then
                    If Not varServer.ContainsKey("\\" & tvwChildReference.Text) Then
                        ' Uses the same key and value rules as GetSelectedServersInTreeView. A
                        ' node with fewer than two ancestors raises an error, which ends this
                        ' branch after logging.
                        varServer.Add("\\" & tvwChildReference.Text, tvwChildReference.Parent.Parent.Text)
                    End If
                End If


            End If

            ' Visits every descendant depth-first; there is no depth limit.
            If tvwChildReference.Nodes.Count > 0 Then
                For Each vtvwNode In tvwChildReference.Nodes
                    GetSelectedServerinSubNodes(vtvwNode, varServer)
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmBRWizard", "GetSelectedServerinSubNodes")
        End Try
    End Sub

    Private Sub ShowComputerProfileTip(ByVal e As System.Object, ByVal o As System.EventArgs) Handles RefreshButton.Click
        ' SavedProfilesComboBox is passed as both the tooltip's control and its source.
        DomainTreeBuilder.ShowTipForComputerProfile(FieldToolTip, SavedProfilesComboBox, SavedProfilesComboBox)

    End Sub

    Private Sub EnableCancelButton(ByVal e As System.Object, ByVal o As System.EventArgs) Handles DefaultOption.CheckedChanged
        ' Any change to the default option makes Cancel available.
        cmdCancel.Enabled = True


    End Sub

    Private Sub EnableCancelOnClick(ByVal e As System.Object, ByVal o As System.EventArgs) Handles CriteriaOption.CheckedChanged
        ' A change to the criteria option does the same, so either radio choice enables Cancel.
        cmdCancel.Enabled = True

    End Sub
End Class
End Namespace
