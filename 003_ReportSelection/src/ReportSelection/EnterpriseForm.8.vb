' Fills the enterprise tree of sites, domains and computers, reads its check state to find
' selected hosts, and copies checked server nodes into the selected-servers tree and the domain
' summary. Both tree loads call DomainTreeBuilder.FillTreeWithDomainsEX, with a mode string chosen
' by gobjReportInfo.AllowDomainSelection. The validation functions walk the site nodes and their
' second-level children. A node counts as checked either from its checkbox or from a "checked"
' image key. Selected servers are gathered by recursive descents (SearchSubNodes or
' SearchSubNodesForComputers) that act only on nodes tagged "server" and keep each server once.
' The code shares gobjReportInfo, the form's trees and the _childNodeSelected flag, which these
' routines only ever set to True.
Imports ARKWECommon

Namespace ReportSelection
Partial Friend Class EnterpriseForm
    Inherits Form

    ''' <summary>
    ''' Fills tvwEnterprise in one of two modes. When domain selection is allowed, the tree is
    ''' loaded in "unchecked" mode and cmdOK becomes the accept button, so Enter confirms. Otherwise
    ''' it is loaded in "computers" mode and the accept button is left as it was.
    ''' </summary>
    Private Sub InitializeEnterpriseTree(ByVal sender As Object, ByVal e As System.EventArgs)
        If (gobjReportInfo.AllowDomainSelection = True) Then
            ' Load trees with selection of all sites, domains and computers in each node
            DomainTreeBuilder.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False)
            Me.AcceptButton = cmdOK
        Else
            DomainTreeBuilder.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", False)
        End If
    End Sub
    ''' <summary>
    ''' Reloads the tree the same way as InitializeEnterpriseTree when AddDomainsButton is clicked,
    ''' after first reading the binding options from ADConnectionManager into the two locals.
    ''' </summary>
    Private Sub LoadBindingAndEnterpriseTree(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddDomainsButton.Click
        Dim blnUseRandomCreds As String = ""
        Dim blnBindingOption As Boolean = False
        ADConnectionManager.GetBindingOptions(blnUseRandomCreds, blnBindingOption, Nothing)
        If (gobjReportInfo.AllowDomainSelection = True) Then
            'Load trees with selection of all sites, domains and computers in each node
            DomainTreeBuilder.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False)
            Me.AcceptButton = cmdOK
        Else
            DomainTreeBuilder.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", False)
        End If
    End Sub
    ''' <summary>
    ''' Walks the site level of the tree and returns True once the walk finishes. If no first site
    ''' node is found, the result stays at its default False. Any runtime error jumps to
    ''' ErrorHandler, which logs it and also leaves False. Unlike EnumerateAndValidateHostSelection,
    ''' a checked site here also has its computers loaded and all its children checked before
    ''' selected servers are collected.
    ''' </summary>
    Public Function EnumerateAndValidateHostSelection_RT(ByRef objTreeview As TreeView, ByRef blnHasRootNode As Boolean) As Boolean
        On Error GoTo ErrorHandler
        Dim blnChecked As Boolean = False
        Dim blnSiteChecked As Boolean = False
        Dim blnTick As Boolean = False
        Dim strSiteName As String
        Dim strDomainName As String = String.Empty
        Dim dicSelectedServers As New Dictionary(Of String, String)
        If (objTreeview Is Nothing = False) Then
            If (objTreeview.Nodes.Count > 0) Then
                Dim objfirstSiteNode As TreeNode
                ' With a root node, the sites are the children of the second top-level node (index
                ' 1), so the tree needs at least two top-level nodes or the access raises and the
                ' handler returns False. Without one, the sites start at the first top-level node.
                If blnHasRootNode = True Then
                    objfirstSiteNode = objTreeview.Nodes.Item(1).FirstNode
                Else
                    objfirstSiteNode = objTreeview.Nodes.Item(0)
                End If
                If (Not objfirstSiteNode Is Nothing) Then
                    Do While Not objfirstSiteNode Is Nothing
                        Dim obj2ndLvlNode As TreeNode = objfirstSiteNode.FirstNode
                        ' A site whose first child has the "torch" image key has its children
                        ' skipped here. A site with no children has FirstNode set to Nothing, so
                        ' reading ImageKey raises and control goes to the error handler.
                        If (obj2ndLvlNode.ImageKey <> "torch") Then
                            Do While Not obj2ndLvlNode Is Nothing
                                blnChecked = False
                                ' When the tree shows checkboxes, check state comes from the
                                ' checkbox. Otherwise it comes from an image key of exactly
                                ' "checked", and any other key counts as unchecked.
                                If objTreeview.CheckBoxes = True Then
                                    blnChecked = obj2ndLvlNode.Checked
                                Else
                                    blnChecked = IIf(obj2ndLvlNode.ImageKey = "checked", True, False)
                                End If
                                If blnChecked = True Then
                                    If (obj2ndLvlNode.Parent Is Nothing) = False Then
                                        strSiteName = obj2ndLvlNode.Parent.Text
                                        strDomainName = obj2ndLvlNode.Text
                                    End If
                                End If
                                obj2ndLvlNode = obj2ndLvlNode.NextNode
                            Loop
                        End If
                        blnSiteChecked = False
                        If objTreeview.CheckBoxes = True Then
                            blnSiteChecked = objfirstSiteNode.Checked
                        Else
                            blnSiteChecked = IIf(objfirstSiteNode.ImageKey = "checked", True, False)
                        End If
                        If blnSiteChecked = True Then
                            strSiteName = objfirstSiteNode.Text
                            ' If the site still holds its "torch" child, its computers are filled
                            ' in with the "greencomputer" image first. SetChildNodes then marks
                            ' all its children checked, so the collection step below sees them.
                            If objfirstSiteNode.FirstNode.ImageKey = "torch" Then
                                DomainTreeBuilder.FillTreeWithComputersForEnterPrise(tvwEnterprise, objfirstSiteNode, False, "greencomputer", "", True)
                            End If
                            DomainTreeBuilder.SetChildNodes(objfirstSiteNode, True)
                            ' Collects from the whole tvwEnterprise tree rather than from
                            ' objTreeview, so every checked server anywhere in that tree is
                            ' gathered again for each checked site.
                            Me.CollectSelectedEvalServers(tvwEnterprise, dicSelectedServers)
                        End If
                        objfirstSiteNode = objfirstSiteNode.NextNode
                    Loop
                    ' blnTick is only ever False here, so reaching this point yields True.
                    If Not blnTick Then
                        EnumerateAndValidateHostSelection_RT = True
                    Else
                        EnumerateAndValidateHostSelection_RT = False
                    End If
                End If
            End If
        End If
        Exit Function
ErrorHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterprise", "EnumerateAndValidateHostSelection")
    End Function
    ''' <summary>
    ''' Uses the same walk as EnumerateAndValidateHostSelection_RT, with the same root-node rule,
    ''' checkbox or image-key test and error handling. Here a checked site only has its name read:
    ''' nothing is loaded, checked or collected.
    ''' </summary>
    Public Function EnumerateAndValidateHostSelection(ByRef objTreeview As TreeView, ByRef blnHasRootNode As Boolean) As Boolean
        On Error GoTo ErrorHandler
        Dim blnChecked As Boolean = False
        Dim blnSiteChecked As Boolean = False
        Dim blnTick As Boolean = False
        Dim strSiteName As String
        Dim strDomainName As String = String.Empty
        Dim dicSelectedServers As New Dictionary(Of String, String)
        If (objTreeview Is Nothing = False) Then
            If (objTreeview.Nodes.Count > 0) Then
                Dim objfirstSiteNode As TreeNode
                If blnHasRootNode = True Then
                    objfirstSiteNode = objTreeview.Nodes.Item(1).FirstNode
                Else
                    objfirstSiteNode = objTreeview.Nodes.Item(0)
                End If
                If (Not objfirstSiteNode Is Nothing) Then
                    Do While Not objfirstSiteNode Is Nothing
                        Dim obj2ndLvlNode As TreeNode = objfirstSiteNode.FirstNode
                        If (obj2ndLvlNode.ImageKey <> "torch") Then
                            Do While Not obj2ndLvlNode Is Nothing
                                blnChecked = False
                                If objTreeview.CheckBoxes = True Then
                                    blnChecked = obj2ndLvlNode.Checked
                                Else
                                    blnChecked = IIf(obj2ndLvlNode.ImageKey = "checked", True, False)
                                End If
                                If blnChecked = True Then
                                    If (obj2ndLvlNode.Parent Is Nothing) = False Then
                                        strSiteName = obj2ndLvlNode.Parent.Text
                                        strDomainName = obj2ndLvlNode.Text
                                    End If
                                End If
                                obj2ndLvlNode = obj2ndLvlNode.NextNode
                            Loop
                        End If
                        blnSiteChecked = False
                        If objTreeview.CheckBoxes = True Then
                            blnSiteChecked = objfirstSiteNode.Checked
                        Else
                            blnSiteChecked = IIf(objfirstSiteNode.ImageKey = "checked", True, False)
                        End If
                        If blnSiteChecked = True Then
                            strSiteName = objfirstSiteNode.Text
                        End If
                        objfirstSiteNode = objfirstSiteNode.NextNode
                    Loop
                    ' As in the _RT version, reaching this point yields True. A missing first site
                    ' node or an error leaves the default False.
                    If Not blnTick Then
                        EnumerateAndValidateHostSelection = True
                    Else
                        EnumerateAndValidateHostSelection = False
                    End If
                End If
            End If
        End If
        Exit Function
ErrorHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterprise", "EnumerateAndValidateHostSelection")
    End Function
    ''' <summary>
    ''' Adds every checked top-level node, then descends into each one. SearchSubNodes tests the
    ''' same node again as PresentNode, and the ContainsKey check in
    ''' AddSelecetedPermisisonstoDictionary stops that second visit from adding a repeat. An
    ''' exception stops the walk and is logged, and entries already added stay in the dictionary.
    ''' </summary>
    Public Sub CollectSelectedEvalServers(ByRef tvwItems As TreeView, ByRef SelectedComputers As Dictionary(Of String, String))
        Try
            For Each obj As TreeNode In tvwItems.Nodes
                If obj.Checked = True Then
                    AddSelecetedPermisisonstoDictionary(obj, SelectedComputers)
                End If
                SearchSubNodes(obj, SelectedComputers)
            Next
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterprise", "CollectSelectedEvalServers")
        End Try
    End Sub
    ''' <summary>
    ''' Adds a node only if its Tag equals "server", ignoring case; a Nothing tag fails the test.
    ''' The key is the node text. The value is the parent's text, or an empty string for a top-level
    ''' node. The first entry for a computer name wins: SRV01 found first under "CORP" and later
    ''' under "LAB" stays mapped to "CORP".
    ''' </summary>
    Public Sub AddSelecetedPermisisonstoDictionary(ByVal CurrentNode As TreeNode, ByRef SelectedComputers As Dictionary(Of String, String))
        Dim ComputerName As String = String.Empty
        Dim strNodeTag As String = String.Empty
        Dim strparentNode As String = String.Empty
        Try
            strNodeTag = CurrentNode.Tag
            If String.Equals("server", strNodeTag, StringComparison.InvariantCultureIgnoreCase) Then
                ComputerName = CurrentNode.Text
                If CurrentNode.Parent Is Nothing = False Then
                    strparentNode = CurrentNode.Parent.Text
                End If
                If SelectedComputers.ContainsKey(ComputerName) = False Then
                    SelectedComputers.Add(ComputerName, strparentNode)
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterprise", "AddSelecetedPermisisonstoList")
        End Try
    End Sub
    ''' <summary>
    ''' Depth-first walk in which each checked child is offered here and again as PresentNode one
    ''' level down, so a checked node is offered up to twice. The dictionary key check drops the
    ''' repeat. An exception in a subtree is logged inside that call, and the caller's loop goes on
    ''' with the next sibling.
    ''' </summary>
    Public Sub SearchSubNodes(ByRef PresentNode As TreeNode, ByRef SelectedComputers As Dictionary(Of String, String))
        Dim childNode As TreeNode
        Try
            If (PresentNode.Checked = True) Then
                AddSelecetedPermisisonstoDictionary(PresentNode, SelectedComputers)
            End If
            If PresentNode.Nodes.Count > 0 Then
                For Each childNode In PresentNode.Nodes
                    If childNode.Checked = True Then
                        AddSelecetedPermisisonstoDictionary(childNode, SelectedComputers)
                    End If
                    SearchSubNodes(childNode, SelectedComputers)
                Next
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterprise", "SearchSubNodes")
        End Try
    End Sub
    ''' <summary>
    ''' In a standard domain report, only the first checked server goes into tvwSelected, while
    ''' every checked server's name feeds collServerDomains. In other reports every checked server
    ''' is added to tvwSelected. The tag test here uses =, unlike the case-insensitive test in
    ''' AddSelecetedPermisisonstoDictionary. Any checked child, server or not, sets
    ''' _childNodeSelected.
    ''' </summary>
    Private Sub AddSelectedServersToTree(ByRef objParentNode As System.Windows.Forms.TreeNode, ByRef blnStandardReport As Boolean)
        Dim blnDomainCollected As Boolean
        Dim objChildNode As TreeNode
        Dim collServerDomains As New Collection
        Dim objtempnodeAdvTag As TreeNode
        ' The single pass starts at the first child and runs through all of its later siblings, so
        ' each child is visited once.
        For Each objtempnodeAdvTag In objParentNode.Nodes
            objChildNode = objtempnodeAdvTag
            blnDomainCollected = False
            Do While objChildNode Is Nothing = False
                If objChildNode.Checked = True Then
                    _childNodeSelected = True
                    If gobjReportInfo.IsDomainReport And blnStandardReport = True Then
                        If blnDomainCollected = False Then
                            If objChildNode.Tag = "server" Then
                                tvwSelected.Nodes.Add(objChildNode.Name, objChildNode.Text)
                                blnDomainCollected = True
                            End If
                        End If
                    Else
                        If objChildNode.Tag = "server" Then
                            tvwSelected.Nodes.Add(objChildNode.Name, objChildNode.Text)
                        End If
                    End If
                    If objChildNode.Tag = "server" Then
                        ' The stored name is the text after the first backslash: "CORP\SRV01"
                        ' gives InStr 5 and Mid from 6, which is "SRV01". A name without a
                        ' backslash gives InStr 0, so the whole name is kept. The same string is
                        ' used as both item and key, so Contains finds repeats.
                        If collServerDomains.Contains(Mid(objChildNode.Name, InStr(objChildNode.Name, "\") + 1)) = False Then 'check to see if the domain node is already there. 
                            collServerDomains.Add(Mid(objChildNode.Name, InStr(objChildNode.Name, "\") + 1), Mid(objChildNode.Name, InStr(objChildNode.Name, "\") + 1))
                        End If
                    End If
                End If
                objChildNode = objChildNode.NextNode
            Loop
            Exit For
        Next objtempnodeAdvTag
        ' Domain summary hosts and a scan option for this parent are written only for a standard
        ' domain report with at least one checked server. In every other case nothing is saved.
        If blnStandardReport = True And gobjReportInfo.IsDomainReport = True Then
            If collServerDomains.Count > 0 Then
                SaveDomainSummaryHosts(objParentNode.Text, collServerDomains)
                AddDomainScanOptions(tvwApplyToReports, objParentNode.Text, 1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Recursively collects checked servers. The name after the first backslash goes into
    ''' colServers without repeats, and server nodes go into tvwSelected keyed by node Name.
    ''' DomainNodecollected is local and starts False in each call, so its one-server limit holds
    ''' only within a single call. A checked server skipped in its parent's child loop is still
    ''' added once the recursion reaches it as PresentNode.
    ''' </summary>
    Public Sub SearchSubNodesForComputers(ByRef PresentNode As TreeNode, ByRef colServers As List(Of String), ByRef blnStandardReport As Boolean)
        Dim DomainNodecollected As Boolean
        Try
            If (PresentNode.Checked = True) Then
                _childNodeSelected = True
                'Get a selected computer
                If gobjReportInfo.IsDomainReport And blnStandardReport = True Then
                    If DomainNodecollected = False Then
                        If PresentNode.Tag = "server" Then
                            If tvwSelected.Nodes.ContainsKey(PresentNode.Name) = False Then tvwSelected.Nodes.Add(PresentNode.Name, PresentNode.Text)
                            DomainNodecollected = True
                        End If
                    End If
                Else
                    If PresentNode.Tag = "server" Then
                        If tvwSelected.Nodes.ContainsKey(PresentNode.Name) = False Then tvwSelected.Nodes.Add(PresentNode.Name, PresentNode.Text)
                    End If
                End If
                If PresentNode.Tag = "server" Then
                    ' Uses the same after-backslash name as AddSelectedServersToTree.
                    ' List.Contains is case-sensitive, so "SRV01" and "srv01" would be kept as two
                    ' entries.
                    If colServers.Contains(Mid(PresentNode.Name, InStr(PresentNode.Name, "\") + 1)) = False Then
                        colServers.Add(Mid(PresentNode.Name, InStr(PresentNode.Name, "\") + 1))
                    End If
                End If
            End If
            If PresentNode.Nodes.Count > 0 Then
                Dim childNode As TreeNode

                For Each childNode In PresentNode.Nodes
                    ' A checked child is handled here and handled again as PresentNode in the
                    ' recursive call below; the Contains checks keep colServers and tvwSelected
                    ' free of repeats.
                    If childNode.Checked = True Then
                        ' Any checked child sets the flag, whether or not it is tagged "server".
                        _childNodeSelected = True
                        'Get a selected computer
                        If gobjReportInfo.IsDomainReport And blnStandardReport = True Then
                            If DomainNodecollected = False Then
                                If childNode.Tag = "server" Then
                                    tvwSelected.Nodes.Add(childNode.Name, childNode.Text)
                                    DomainNodecollected = True
                                End If
                            End If
                        Else
                            If childNode.Tag = "server" Then
                                tvwSelected.Nodes.Add(childNode.Name, childNode.Text)
                            End If
                        End If

                        If childNode.Tag = "server" Then
                            If colServers.Contains(Mid(childNode.Name, InStr(childNode.Name, "\") + 1)) = False Then
                                colServers.Add(Mid(childNode.Name, InStr(childNode.Name, "\") + 1))
                            End If
                        End If
                    End If
                    SearchSubNodesForComputers(childNode, colServers, blnStandardReport)
                Next
            End If
        Catch ex As Exception
            ' The exception ends this call only; servers already added to colServers and
            ' tvwSelected stay, and a recursive caller carries on with its next child.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterprise", "SearchSubNodesForComputers")
        End Try
    End Sub
    ''' <summary>
    ''' Shows the tip for the chosen scan profile, passing cboScanProfiles for both of its control
    ''' arguments.
    ''' </summary>
    Private Sub ShowScanProfileTip(ByVal sender As Object, ByVal e As System.EventArgs) Handles InfoButton.Click
        DomainTreeBuilder.ShowTipForComputerProfile(InfoToolTip, cboScanProfiles, cboScanProfiles)
    End Sub
End Class
End Namespace
