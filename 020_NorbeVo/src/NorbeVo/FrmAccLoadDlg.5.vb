' Fills tree views on the form in two ways. One builds a scan-profile tree under a fixed
' "SCANROOTSlash" root, nesting profile, domain and computer nodes, and gives each computer a
' placeholder child. The other fills a domain node with computers for shares, picking its route
' from the Active Directory enumeration mode. Both fill routines set the Processing flag and stop
' painting with LockWindowUpdate before they change nodes, then clear both when they finish.
' SetParentNodeChkImage pushes checkbox images up the ancestor chain, using GetChildchkImgCount to
' compare each parent's checked children with all of its children.
Imports SELLETOCommon

Namespace NorbeVo
Partial Public Class frmAccLoadDlg
    Inherits System.Windows.Forms.Form

#Region "Changes Made"

#Region "Fill Tree With Domains configured using SCAN PROFILES only - used in SCAN_PROFILE MODULE"
    Public Sub FillTreeWithScanProfileComputersWithDomains(ByRef ATTreeView As TreeView, ByRef ABOnlyDomains As Boolean, _
                                                                      Optional ByRef ABWithRoot As Boolean = True, _
                                                                      Optional ByRef AStr_SelPict As String = "computers", _
                                                                      Optional ByRef AB_Forced As Boolean = False, _
                                                                      Optional ByRef ShowLine As Boolean = False)
        ' Holds the computer node most recently added, so its Tag and placeholder child can be set
        ' right after it is created.
        Dim NodeComputer As TreeNode = New TreeNode()

        ' Starts as a detached node and is replaced by the profile node only when that profile
        ' node is first created in the ABWithRoot = False branch.
        Dim objSPNode As TreeNode = New TreeNode()
        Dim arrCompInDom As Object
        Dim vntProfiles As Object

        Dim strScanProfile As String
        Dim arrComp As List(Of String) = Nothing
        Dim arrDomains As Object = Nothing
        Dim vntComputers As Object
        Dim strComputer As String
        Dim lngInd As Integer
        Dim shtProfileInd As Short
        Try
            Cursor.Current = Cursors.WaitCursor
            ATTreeView.Refresh()
            ' Stops the whole form from repainting while many nodes are added; both the normal
            ' path and the Catch release it with LockWindowUpdate(0).
            LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)

            vntProfiles = Nothing

            Processing = True

            ' Without AB_Forced the existing nodes stay, and the ContainsKey checks below skip
            ' keys that are already present, so calling this again does not add duplicates.
            If AB_Forced = True Then ATTreeView.Nodes.Clear()
            ATTreeView.ImageList = Me.img16by16

            ' The root is created only when ShowLine is True, but later lines index
            ' "SCANROOTSlash" directly; if the root is missing, those lookups throw and the Catch
            ' ends the fill.
            If ShowLine = True Then
                If ATTreeView.Nodes.ContainsKey("SCANROOTSlash") = False Then
                    ATTreeView.Nodes.Add("SCANROOTSlash", "Scan Profiles (Computers)")
                    ATTreeView.Nodes.Item("SCANROOTSlash").ImageKey = "dots"
                    ATTreeView.Nodes.Item("SCANROOTSlash").SelectedImageKey = "dots"
                    ATTreeView.Nodes.Item("SCANROOTSlash").NodeFont = New Font("Tahoma", 8, FontStyle.Bold)
                    With ATTreeView.Nodes.Item("SCANROOTSlash")
                        ' Space(0) returns an empty string, so the node text is unchanged.
                        .Text = .Text + Space(0)
                    End With
                End If

            End If

            ' GetSavedProfiles fills vntProfiles by reference; both its True and False outcomes
            ' show the "No Profile found" placeholder when it leaves vntProfiles as Nothing.
            If NorbeVo.GetSavedProfiles(vntProfiles, mGlob.CurrentPath("SELLETOErrorLog.Log", True), RetrieveDataFromConfiguration) = True Then
                'no profiles found
                If vntProfiles Is Nothing Then
                    If ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.ContainsKey("SCANROOTempty") = False Then
                        ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.Add("SCANROOTempty", "<No Profile found. Configure using Scan Profiles Manager.>")
                        ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.Item("SCANROOTempty").ImageKey = "dots"
                        ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.Item("SCANROOTempty").SelectedImageKey = "dots"
                    End If
                End If


                ' When there are no profiles the upper bound becomes -1, so the loop does not run;
                ' with three profiles UBound is 2 and indices 0 to 2 are visited.
                For shtProfileInd = 0 To If(vntProfiles Is Nothing, -1, UBound(vntProfiles))

                    ' Reset for each profile so that values from the previous profile are not
                    ' reused when the lookups below leave their ByRef outputs unassigned.
                    arrComp = Nothing
                    arrDomains = Nothing
                    vntComputers = Nothing
                    arrCompInDom = Nothing
                    strScanProfile = String.Empty

                    strScanProfile = vntProfiles(shtProfileInd)

                    If NorbeVo.GetDomainListForScanProfile(strScanProfile, arrDomains, vntComputers, RetrieveDataFromConfiguration, mGlob.CurrentPath("SELLETOErrorLog.Log", True)) = True Then
                        If IsNothing(arrDomains) = False Then
                            For lngInd = 0 To UBound(arrDomains)
                                ' A new list is made for each domain, so computers from one domain
                                ' are never listed under another.
                                arrComp = New List(Of String)
                                If NorbeVo.GetComputerListForScanProfile(strScanProfile, arrDomains(lngInd), arrComp, arrCompInDom, RetrieveDataFromConfiguration, mGlob.CurrentPath("SELLETOErrorLog.Log", True)) = True Then

                                    If IsNothing(arrComp) = False Then

                                        For Each strComputer In arrComp
                                            ' Nodes are built only when ABWithRoot is False, as
                                            ' root, then profile (keyed by profile name), then
                                            ' domain (keyed by domain name), then computer (keyed
                                            ' by computer name). Each level is created the first
                                            ' time it is needed and reused after that.
                                            If ABWithRoot = False Then
                                                If ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.ContainsKey(vntProfiles(shtProfileInd)) = False Then
                                                    objSPNode = ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.Add(vntProfiles(shtProfileInd), vntProfiles(shtProfileInd), AStr_SelPict, AStr_SelPict)
                                                End If

                                                If ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.Item( _
                                                        vntProfiles(shtProfileInd)).Nodes.ContainsKey(arrDomains(lngInd)) = False Then
                                                    ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.Item( _
                                                        vntProfiles(shtProfileInd)).Nodes.Add(arrDomains(lngInd), arrDomains(lngInd))
                                                End If

                                                If ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.Item(vntProfiles(shtProfileInd)).Nodes.Item( _
                                                            arrDomains(lngInd)).Nodes.ContainsKey(strComputer) = False Then

                                                    NodeComputer = _
                                                        ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.Item( _
                                                            vntProfiles(shtProfileInd)).Nodes.Item(arrDomains(lngInd)).Nodes.Add(strComputer, strComputer)

                                                    ' The "scanserver" tag is one of the two tags
                                                    ' SetParentNodeChkImage updates when it recomputes
                                                    ' checkbox images.
                                                    NodeComputer.Tag = "scanserver"
                                                    ' The placeholder child, keyed and tagged with
                                                    ' USER_TAG, gives the computer node an expand button
                                                    ' before any users are listed.
                                                    NodeComputer.Nodes.Add(USER_TAG, "Searching for users.....")
                                                    NodeComputer.Nodes.Item(USER_TAG).Tag = USER_TAG
                                                End If
                                            End If
                                        Next

                                        arrComp = Nothing
                                    End If
                                End If

                            Next
                        End If
                    End If

                Next
            Else
                ' Reached when GetSavedProfiles returns False; the empty placeholder is still
                ' shown if no profiles were returned.
                If vntProfiles Is Nothing Then
                    If ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.ContainsKey("SCANROOTempty") = False Then
                        ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.Add("SCANROOTempty", "<No Profile found. Configure using Scan Profiles Manager.>")
                        ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.Item("SCANROOTempty").ImageKey = "dots"
                        ATTreeView.Nodes.Item("SCANROOTSlash").Nodes.Item("SCANROOTempty").SelectedImageKey = "dots"
                    End If
                End If
            End If
            ' With ABWithRoot True the profile node is expanded and selected; otherwise the whole
            ' "SCANROOTSlash" root is expanded, if it exists.
            If ABWithRoot = True Then
                If objSPNode Is Nothing = False Then
                    objSPNode.Expand()
                    ATTreeView.SelectedNode = objSPNode
                End If
            Else
                If ATTreeView.Nodes.ContainsKey("SCANROOTSlash") = True Then ATTreeView.Nodes.Item("SCANROOTSlash").Expand()
            End If


            Processing = False

            LockWindowUpdate(0)

        Catch ex As Exception
            Processing = False
            LockWindowUpdate(0)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

#End Region


#Region "--Setting the Parent's CheckBox Image certain action performed "
    ''' <summary>
    ''' Walks from the node's parent up to the top. An ancestor tagged "server" or "scanserver" gets
    ''' "checked1" when every direct child shows "checked1", otherwise "unchecked1". For example, 3
    ''' children with 3 checked gives checked1, and 2 checked gives unchecked1. Ancestors with other
    ''' tags keep their image, but the walk still continues above them.
    ''' </summary>
    Public Sub SetParentNodeChkImage(ByRef ANode As TreeNode)
        Dim nodParent As TreeNode


        If ANode.Parent Is Nothing = True Then Exit Sub
        If ANode.ImageKey = "checked1" And ANode.ImageKey = "checked1" = False Then Exit Sub

        nodParent = ANode.Parent
        Do Until nodParent Is Nothing
            ' GetNodeCount(False) counts only direct children, which matches the sibling walk in
            ' GetChildchkImgCount.
            If nodParent.GetNodeCount(False) = GetChildchkImgCount(nodParent) Then
                If nodParent.Tag = "server" Or nodParent.Tag = "scanserver" Then nodParent.ImageKey = "checked1"
            Else
                If nodParent.Tag = "server" Or nodParent.Tag = "scanserver" Then nodParent.ImageKey = "unchecked1"
            End If
            nodParent = nodParent.Parent
        Loop

    End Sub
#End Region

#Region "--Count of Child Nodes with a checked Image attached to Parent node"
    ''' <summary>
    ''' Counts the direct children whose ImageKey is "checked1" by following FirstNode and then
    ''' NextNode. The node must have at least one child, because with none FirstNode is Nothing and
    ''' reading its ImageKey throws; callers passing a node's parent always meet this.
    ''' </summary>
    Public Function GetChildchkImgCount(ByRef ANode As TreeNode) As Short
        Dim ShCount As Short
        Dim FNode As TreeNode

        FNode = ANode.FirstNode

        ' The test sits at the bottom of the loop, so the first child is read before any Nothing
        ' check.
        Do
            If FNode.ImageKey = "checked1" Then ShCount = ShCount + 1
            FNode = FNode.NextNode
        Loop Until FNode Is Nothing
        GetChildchkImgCount = ShCount
    End Function
#End Region

#Region "--FILL TREE WITH COMPUTERS with new code"
    ''' <summary>
    ''' Picks one of three routes from ADConnectionManager.EnumerationMode. A failed enumeration
    ''' uses GetComputersInDomainexForShares. Workgroup mode binds with stored credentials and
    ''' enumerates. Any other mode calls AddNodesForShares directly. isWorkGroup is set to True by
    ''' reference only when the workgroup enumeration times out.
    ''' </summary>
    Public Sub FillTreeWithComputersEXForShares(ByRef ATTreeView As TreeView, ByRef ANodeDomain As TreeNode, ByRef isWorkGroup As Boolean, _
                                                Optional ByRef ABWithSelectedPicture As Boolean = True, _
                                                Optional ByRef AStr_SelPict As String = "greencomputer", _
                                                Optional ByRef AStr_DomainName As String = "", _
                                                Optional ByRef ABWithRoot As Boolean = True)

        Cursor.Current = Cursors.WaitCursor
        ATTreeView.Refresh()
        LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)

        Processing = True

        Dim blnTimeOutError As Boolean = False

        If ADConnectionManager.EnumerationMode = ADsEnumErrorCodes.SELLETO_AD_Server_Enumeration_Failed Then
            ' if failed use normal method
            GetComputersInDomainexForShares(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
        ElseIf ADConnectionManager.EnumerationMode = ADsEnumErrorCodes.SELLETO_AD_Server_Enumeration_AsWG Then
            Dim wgEnum As String
            wgEnum = String.Empty
            ' The target name comes from the domain node's text when the root is shown and the
            ' node exists, and from AStr_DomainName otherwise.
            If ABWithRoot = True And Not ANodeDomain Is Nothing Then
                wgEnum = ANodeDomain.Text
            Else
                wgEnum = AStr_DomainName
            End If

            If ADConnectionManager.GetBindingOptions(wgEnum, False, Nothing) = True Then
                ' Cleared before GetBindingCredentials so that credentials from an earlier domain
                ' are not reused if the call does not set them.
                ADConnectionManager.ServerEnumUserName = String.Empty
                ADConnectionManager.ServerEnumPassword = String.Empty
                Dim bB As Boolean = False
                ' bB receives the local-binding flag by reference and is then copied to
                ' IsLocalBinding.
                ADConnectionManager.GetBindingCredentials(wgEnum, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, bB)
                ADConnectionManager.IsLocalBinding = bB
                ' Runs the "enumerateex" enumeration with the bound credentials; blnTimeOutError
                ' reports a timeout by reference.
                ADConnectionManager.ShowStatusEnumeration1("enumerateex", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, _
                                    ADConnectionManager.IsLocalBinding, ATTreeView, ANodeDomain, _
                                                           ABWithSelectedPicture, AStr_SelPict, wgEnum, ABWithRoot, blnTimeOutError)
                ' On a timeout the domain node's first child is removed, and the domain node
                ' becomes a checkable node tagged "server", so SetParentNodeChkImage treats it
                ' like a server. The node must have at least one child here.
                If blnTimeOutError = True Then
                    ANodeDomain.Nodes.Item(0).Remove()
                    ANodeDomain.ImageKey = "unchecked1"
                    ANodeDomain.SelectedImageKey = "unchecked1"
                    ANodeDomain.Tag = "server"
                    isWorkGroup = True
                Else
                    AddNodesForShares(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                End If

            Else
                'Remove all Computers beneath domain
                Zap("tblADServers", CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(wgEnum))
                ' With no binding options, the node is rebuilt from AddNodesForShares after the
                ' stored server rows for this domain are cleared.
                AddNodesForShares(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                ' A "domainerror" image means nothing was found; the node must then have a first
                ' child, which is relabelled and given the error icon.
                If ANodeDomain.ImageKey = "domainerror" Then
                    ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                    ANodeDomain.ImageKey = "domainerror"
                    ANodeDomain.FirstNode.ImageKey = "computererror"
                    ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                End If
            End If
        Else
            AddNodesForShares(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            If ANodeDomain.ImageKey = "domainerror" Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            End If

        End If
        ' These resets run only when the calls above return normally, since this method has no Try
        ' block.
        ATTreeView.FindForm().Enabled = True
        Processing = False
        LockWindowUpdate(0)
        Cursor.Current = Cursors.Default


    End Sub
#End Region

#End Region
End Class
End Namespace
