' Builds and maintains a tree of domains and their computers, with checkbox state kept on the
' nodes. FillTreeWithComputersForEnterPrise is the entry point. It locks repainting of the form
' and sets the module-wide Processing flag. It then uses ADConnectionManager.EnumerationMode to
' choose between live enumeration, a credentialed enumeration and saved hosts, and
' AddNodesForEnterprise turns rows of tblADServers for one domain into nodes. The check helpers
' work on the same tree: SetChildNodeschkImage pushes a checked or unchecked state downward and
' reports how many nodes changed, while GetChildchkImgCount counts children carrying the
' "checked1" image.
Imports ARKWECommon
Imports ARKWECommon.mGlob
Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Walks from the node's parent up to the root, comparing each ancestor's direct child count
    ''' with the number of those children showing the checked1 image, and telling server or
    ''' scanserver ancestors apart from the rest.
    ''' </summary>
    Sub SetParentNodeChkImage(ByRef ANode As System.Windows.Forms.TreeNode)

        Dim nodeP As System.Windows.Forms.TreeNode
        ' A top-level node has no ancestor to inspect, so there is nothing to walk.
        If ANode.Parent Is Nothing Then
            Exit Sub
        End If

        If ANode.ImageKey = "checked1" And ANode.ImageKey <> "checked1" Then
            Exit Sub
        End If

        nodeP = ANode.Parent
        While Not nodeP Is Nothing
            ' GetNodeCount(0) counts only direct children, the same level GetChildchkImgCount
            ' looks at, so equality means every direct child shows checked1.
            If nodeP.GetNodeCount(0) = GetChildchkImgCount(nodeP) Then
                If nodeP.Tag = "server" Or nodeP.Tag = "scanserver" Then
                Else
                End If
            ElseIf nodeP.Tag = "server" Or nodeP.Tag = "scanserver" Then
            End If
            nodeP = nodeP.Parent    ' goes to upper level node
        End While
    End Sub

    ''' <summary>
    ''' Counts direct children of ANode whose ImageKey is checked1, without visiting grandchildren.
    ''' For example, children with images checked1, unchecked1 and checked1 give 2. The loop reads
    ''' the first child before any Nothing test, so ANode must have at least one child.
    ''' </summary>
    Function GetChildchkImgCount(ByRef ANode As System.Windows.Forms.TreeNode) As Short
        Dim nodecnt As System.Windows.Forms.TreeNode
        Dim iret As Short
        nodecnt = ANode.FirstNode ' take first child of given node
        Do

            If nodecnt.ImageKey = "checked1" Then
                iret = iret + 1 ' increment ret if child node has checkimage
            End If
            nodecnt = nodecnt.NextNode
        Loop While Not nodecnt Is Nothing
        GetChildchkImgCount = iret ' function return checked image count
    End Function


    ''' <summary>
    ''' Sets every node up to three levels below ANode to the state in blnCheck and returns how many
    ''' nodes actually changed. First-level nodes that have children carry their state in ImageKey
    ''' (checked1 or unchecked1), while first-level leaves and the two deeper levels use the Checked
    ''' property. For example, with blnCheck True and three leaf children of which one is already
    ''' checked, the result is 2.
    ''' </summary>
    Function SetChildNodeschkImage(ByRef ANode As System.Windows.Forms.TreeNode, ByRef blnCheck As Boolean) As Short
        Dim nodeA As System.Windows.Forms.TreeNode
        Dim nodeB As System.Windows.Forms.TreeNode
        Dim nodeC As System.Windows.Forms.TreeNode
        Dim count As Short
        nodeA = ANode.FirstNode
        While Not nodeA Is Nothing
            If nodeA.GetNodeCount(0) > 0 Then
                'property
                If nodeA.ImageKey = "checked1" Or nodeA.Checked = False Then
                    ' The comparison runs before the assignment, so a node already in the target
                    ' state adds nothing to count.
                    If nodeA.ImageKey <> (IIf(blnCheck, "checked1", "unchecked1")) Then
                        count = count + 1
                    End If
                    nodeA.ImageKey = IIf(blnCheck, "checked1", "unchecked1")
                End If

                nodeB = nodeA.FirstNode
                While Not nodeB Is Nothing
                    If nodeB.Checked Or nodeB.Checked = False Then
                        If nodeB.Checked <> (IIf(blnCheck, True, False)) Then
                            count = count + 1
                        End If
                        nodeB.Checked = IIf(blnCheck, True, False)
                    End If
                    ' Third-level nodes are set here; nodes deeper than that keep their state.
                    If nodeB.GetNodeCount(0) > 0 Then
                        nodeC = nodeB.FirstNode
                        While Not nodeC Is Nothing
                            If nodeC.Checked Or nodeC.Checked = False Then
                                If nodeC.Checked <> (IIf(blnCheck, True, False)) Then
                                    count = count + 1
                                End If
                                nodeC.Checked = IIf(blnCheck, True, False)
                            End If
                            nodeC = nodeC.NextNode

                        End While
                    Else
                        If nodeB.Checked Or nodeB.Checked = False Then
                            If nodeB.Checked <> (IIf(blnCheck, True, False)) Then
                                count = count + 1
                            End If
                            nodeB.Checked = IIf(blnCheck, True, False)
                        End If
                    End If
                    nodeB = nodeB.NextNode
                End While

            Else
                If nodeA.Checked Or nodeA.Checked = False Then
                    If nodeA.Checked <> (IIf(blnCheck, True, False)) Then
                        count = count + 1
                    End If
                    nodeA.Checked = IIf(blnCheck, True, False)
                End If

            End If
            nodeA = nodeA.NextNode
        End While
        SetChildNodeschkImage = count
    End Function

    ''' <summary>
    ''' Fills ATTreeView with the computers of one domain, either under ANodeDomain (ABWithRoot True
    ''' and a node given) or as the tree's top level. The wait cursor, window lock and Processing
    ''' flag set at the start are undone only by the closing statements, so every branch has to
    ''' reach the end of the method.
    ''' </summary>
    Public Sub FillTreeWithComputersForEnterPrise(ByRef ATTreeView As System.Windows.Forms.TreeView, ByRef ANodeDomain As System.Windows.Forms.TreeNode, Optional ByRef ABWithSelectedPicture As Boolean = True, Optional ByRef AStr_SelPict As String = "greencomputer", Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        Dim lBSuccess As Boolean

        Cursor.Current = Cursors.WaitCursor

        ' Image keys assigned to nodes later, such as greencomputer, domainerror and
        ' computererror, are looked up in this list.
        ATTreeView.ImageList = My.Forms.frmImageList.img16by16
        ATTreeView.Refresh()

        ' Stops the form from redrawing while nodes are added; LockWindowUpdate(0) at the end
        ' releases it.
        LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
        Processing = True

        ' Mode 0 enumerates live, mode 1 first tries an enumeration with stored binding
        ' credentials, and any other value shows only hosts already stored in tblADServers.
        If ADConnectionManager.EnumerationMode = 0 Then

            GetComputersInDomainForEnterPrise(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

        ElseIf ADConnectionManager.EnumerationMode = 1 Then ' Entry from Database

            Dim lStrName As String = String.Empty
            Dim lStrDBName As String = String.Empty

            ' The domain name is the node's text when filling under a root node, otherwise the
            ' name passed in.
            If ABWithRoot And (Not ANodeDomain Is Nothing) Then
                lStrName = ANodeDomain.Text
            Else
                lStrName = AStr_DomainName
            End If

            ' Only the SQL back end (value 1) uses the MainDB table prefix; otherwise lStrDBName
            ' stays empty.
            If ADConnectionManager.BackEndDatabase = 1 Then
                lStrDBName = "MainDB"
            End If


            ' If binding options exist for the domain, a fresh enumeration runs with its
            ' credentials; if not, stored hosts for the domain are deleted and the tree is rebuilt
            ' from the table.
            If ADConnectionManager.GetBindingOptions(lStrName, False, Nothing) Then

                ' The fields are blanked, then GetBindingCredentials receives them and the
                ' local-binding flag by reference.
                ADConnectionManager.ServerEnumUserName = String.Empty
                ADConnectionManager.ServerEnumPassword = String.Empty
                Dim lBLocalBinding As Boolean = False

                ADConnectionManager.GetBindingCredentials(lStrName, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, lBLocalBinding)
                ADConnectionManager.IsLocalBinding = lBLocalBinding

                Dim lBError As Boolean = False

                ' lBError is passed by reference and reports whether the enumeration failed.
                ADConnectionManager.ShowStatusEnumeration1("enumerate", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot, lBError)

                If lBError Then ' if error occured get the DomainName or Domain Controller  or Forest on which the server exists on back Thread

                    ' Drops the domain node's first child, the placeholder that
                    ' AddNodesForEnterprise otherwise replaces or relabels.
                    ANodeDomain.Nodes(0).Remove()

                    Dim lStrNetBiosDomain As String = ""
                    Dim lStrServerPingDetails As String = String.Empty
                    Dim lStrServerPingHostNameDetails As String = String.Empty
                    Dim lOVarDetail As Object = Nothing

                    ' The node's Name, not its Text, is pinged and used for the NetBIOS lookup.
                    If My.Computer.Network.Ping(ANodeDomain.Name) Then

                        If ARKWECommon.Utilities.GetNetBiosDomainName(ANodeDomain.Name, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, lStrNetBiosDomain, True, lOVarDetail, lStrServerPingDetails) Then
                            If Not ISEmpty(lStrNetBiosDomain) Then
                                lBSuccess = True
                                ' The resolved NetBIOS domain name is stored in the node's Tag.
                                ANodeDomain.Tag = lStrNetBiosDomain
                            Else
                                lBSuccess = False
                                MsgBox("Unable to determine the domain to which the computer belongs.", MsgBoxStyle.Exclamation, "ARKWE")
                            End If
                        Else
                            lBSuccess = False
                            lStrServerPingHostNameDetails = "An unknown error occurred."
                            ' When detail was returned, its element at index 1 replaces the
                            ' generic message.
                            If Not IsNothing(lOVarDetail) Then
                                lStrServerPingHostNameDetails = lOVarDetail(1)
                                lOVarDetail = Nothing
                            End If
                            MsgBox("Unable to determine domain name to which the computer belongs." & vbNewLine & vbNewLine & "The following error occurred while connecting to " & Trim(ANodeDomain.Name) & ":" & _
                                vbNewLine & lStrServerPingHostNameDetails, MsgBoxStyle.Exclamation, "ARKWE")
                        End If

                    Else
                        lBSuccess = False
                        MsgBox("The specified file server does not exist. Specify a valid file server name.", MsgBoxStyle.Exclamation, "ARKWE")
                    End If
                Else
                    AddNodesForEnterprise(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                End If

            Else
                ' Delete computers from tblADServers that belong to the selected domain

                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' The file back end deletes from tblADServers in ARKMain.lst. The SQL back end
                    ' builds the table name from GetSQLTablesName plus lStrDBName. Both filter on
                    ' DomainName equal to the quoted domain name.
                    Zap("tblADServers", CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(lStrName))
                Else
                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & lStrDBName & "tblADServers]", ADConnectionManager.GetSQLDBName, "DomainName=" & Quotes(lStrName))
                End If

                'Add to Treeview
                AddNodesForEnterprise(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

                ' After the delete, the reload normally finds no rows for this domain and sets
                ' domainerror; this then restates the empty-state text and error images on the
                ' first child.
                If Not ANodeDomain Is Nothing AndAlso ANodeDomain.ImageKey = "domainerror" Then
                    ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                    ANodeDomain.ImageKey = "domainerror"
                    ANodeDomain.FirstNode.ImageKey = "computererror"
                    ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                End If

            End If

        Else
            ' Same empty-domain handling as above, but no stored rows are deleted first.
            AddNodesForEnterprise(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

            If Not ANodeDomain Is Nothing AndAlso ANodeDomain.ImageKey = "domainerror" Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            End If
        End If

        ' Undoes the setup from the start of the method: the form is enabled, Processing is
        ' cleared, drawing is unlocked and the cursor is restored.
        ATTreeView.FindForm.Enabled = True
        Processing = False

        LockWindowUpdate(0)
        Cursor.Current = Cursors.Default

    End Sub

    ''' <summary>
    ''' Loads the hosts stored in tblADServers for one domain into the tree, using the Access file
    ''' ARKMain.lst or the SQL database depending on BackEndDatabase. With a root node, the hosts
    ''' become children of ANodeDomain; otherwise the whole tree is replaced by them. An empty
    ''' result is shown as a "No Servers/Workstations found" node.
    ''' </summary>
    Public Sub AddNodesForEnterprise(ByRef ATree As System.Windows.Forms.TreeView, ByRef ANodeDomain As System.Windows.Forms.TreeNode, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)

        Dim lObjConn As Object
        Dim lObjRs As Object

        Dim lNodNew As System.Windows.Forms.TreeNode
        Dim lBRecordsetExist As Boolean
        Dim lblnConnectionExist As Boolean
        Dim lStrName As String = String.Empty

        lBRecordsetExist = False
        lblnConnectionExist = False

        lObjConn = Nothing
        lObjRs = Nothing

        Try
            If ABWithRoot And (Not ANodeDomain Is Nothing) Then

                lStrName = ANodeDomain.Text
            Else

                lStrName = AStr_DomainName
            End If

            ' The file back end creates late-bound ADODB objects here; the SQL path gets its
            ' connection and recordset from OpenDBConnectionEx and OpenRecordsetEx.
            If ADConnectionManager.BackEndDatabase = 0 Then
                lObjConn = CreateObject("ADODB.Connection")
                lObjRs = CreateObject("ADODB.Recordset")

                lblnConnectionExist = OpenConnection(lObjConn, CurrentPath("ARKMain.lst", True))
            Else
                lblnConnectionExist = OpenDBConnectionEx(lObjConn, ADConnectionManager.GetSQLDBName)
            End If


            If lblnConnectionExist Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' Single quotes in the domain name are doubled for the SQL literal; for
                    ' example O'Neil becomes 'O''Neil'.
                    lBRecordsetExist = OpenRecordSet(lObjRs, "Select * from tblADServers where DomainName='" & Replace(lStrName, "'", "''") & "'", lObjConn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
                Else
                    lBRecordsetExist = OpenRecordsetEx(lObjConn, lObjRs, "Select * from [" & ADConnectionManager.GetSQLTablesName & _
                                         "MainDBtblADServers] where DomainName='" & Replace(lStrName, "'", "''") & "'")
                End If

                Dim lIintIcount As Short = 0

                If lBRecordsetExist Then

                    If ABWithRoot And (Not ANodeDomain Is Nothing) Then ' With root option sub root  else parent node
                        ' An empty result relabels the existing first child instead of adding a
                        ' node, so ANodeDomain must already have a child here.
                        If lObjRs.EOF Then

                            ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                            ANodeDomain.ImageKey = "domainerror"
                            ANodeDomain.FirstNode.ImageKey = "computererror"
                            ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                        Else
                            ' The placeholder child is removed before real hosts are added.
                            ANodeDomain.Nodes(0).Remove()

                            While Not lObjRs.EOF
                                ' Each node key is "D", the domain text, a backslash and the host
                                ' name, e.g. domain CORP and host PC01 give DCORP\PC01; the text
                                ' is the host name alone.
                                lNodNew = ANodeDomain.Nodes.Add("D" & ANodeDomain.Text & "\" & lObjRs("Host Name").value, lObjRs("Host Name").value, AStr_SelPict, AStr_SelPict)

                                If ABWithSelectedPicture Then
                                    lNodNew.SelectedImageKey = "greencomputersel"
                                End If

                                lObjRs.MoveNext()
                            End While

                        End If
                    Else ' treeview not in root
                        ' Without a root, the whole tree is cleared and the hosts become top-level
                        ' nodes.
                        ATree.Nodes.Clear()
                        If (lObjRs.EOF) Then
                            ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
                        Else

                            While Not lObjRs.EOF

                                lNodNew = ATree.Nodes.Add("D" & lStrName & "\" & lObjRs("Host Name").Value, lObjRs("Host Name").Value, AStr_SelPict, AStr_SelPict)

                                If ABWithSelectedPicture Then
                                    lNodNew.SelectedImageKey = "greencomputersel"
                                End If

                                lObjRs.MoveNext()
                            End While

                        End If

                    End If

                End If

                ' The recordset is closed only inside the connection branch, because it is opened
                ' only when the connection succeeded.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(lObjRs, True)
                Else
                    CloseRecordsetEx(lObjRs)
                End If

            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(lObjConn)
            Else
                CloseDBConnectionEx(lObjConn)
            End If


        Catch ex As Exception

            ' The two flags make sure only objects that were actually opened get closed. The
            ' exception is handled here and not rethrown, so the caller sees a partly filled or
            ' unchanged tree.
            If lBRecordsetExist Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(lObjRs, True)
                Else
                    CloseRecordsetEx(lObjRs)
                End If
            End If

            If lblnConnectionExist Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(lObjConn)
                Else
                    CloseDBConnectionEx(lObjConn)
                End If
            End If

            If Not lObjConn Is Nothing Then
                lObjConn = Nothing
            End If

            If Not lObjRs Is Nothing Then
                lObjRs = Nothing
            End If
        Finally

        End Try

    End Sub

End Module
End Namespace
