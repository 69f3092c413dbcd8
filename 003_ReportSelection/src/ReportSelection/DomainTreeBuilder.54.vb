' Fills a WinForms TreeView with the servers and workstations recorded for one domain, reading
' them from a database file when ARKWECommon.ADConnectionManager.BackEndDatabase is 0 or from a
' SQL table when it is 1. If no rows exist yet for the domain, the domain is enumerated through
' ARKWECommon.Utilities.GetComputersInDomain before the rows are read. Under a given domain node,
' machines are grouped into domain-controller and workstation group nodes, and each machine gets a
' share-search placeholder child. Otherwise the tree is cleared and machines become top-level
' nodes. Errors are logged and reported as a False result.
Option Strict Off
Option Explicit On

Namespace ReportSelection
Partial Module DomainTreeBuilder


    ''' <summary>
    ''' The domain comes from parentNode.Text when useNodeText is True and a parent is given,
    ''' otherwise from domainName. The same test later chooses between nesting under the parent and
    ''' rebuilding the whole tree. stateKey serves as the image key, the selected image key and the
    ''' check state.
    ''' </summary>
    Private Function PopulateComputerNodes(ByRef tree As TreeView, ByRef parentNode As TreeNode, ByRef highlightSelection As Boolean, ByRef stateKey As String, Optional ByRef domainName As String = "", Optional ByRef useNodeText As Boolean = True) As Boolean
        On Error GoTo L1
        Dim conn As Object = Nothing
        Dim node As TreeNode
        Dim groupNode As TreeNode
        Dim rs As Object = Nothing
        Dim serverType As String
        Dim domainText As String

        If useNodeText And Not parentNode Is Nothing Then
            domainText = parentNode.Text
        Else
            domainText = domainName
        End If
        ' Doubles single quotes so the domain can sit inside the quoted SQL literals below; a
        ' domain a'b becomes a''b.
        Dim sqlDomain As String = Replace(domainText, "'", "''")

        Dim baseQuery As String = String.Empty
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
            baseQuery = ARKWE_MDB_COMPUTER_QUERY
        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
            baseQuery = "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
        End If
        ' The result is set to True before any data access; an error raised after this point
        ' sets it back to False once it has been logged.
        PopulateComputerNodes = True

        ' HasData looks for any row for this domain in the backend's database. If there is none,
        ' the domain is enumerated first so that the query below finds machines. The enumeration
        ' is given the ARKMain.lst path for either backend.
        If Not HasData(baseQuery & " where DomainName='" & sqlDomain & "'", CStr(IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True), ARKWECommon.ADConnectionManager.GetSQLDBName()))) Then
            ARKWECommon.Utilities.GetComputersInDomain(domainText, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True))
        End If

        ' For backend 0 the recordset is opened forward-only, read-only and client-side. For
        ' backend 1 it is opened only if OpenDBConnectionEx reports success.
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
            conn = CreateObject("ADODB.Connection", "")
            rs = CreateObject("ADODB.Recordset", "")
            ARKWECommon.mGlob.OpenConnection(conn, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True))
            ARKWECommon.mGlob.OpenRecordSet(rs, "Select * from tblServers where DomainName='" & sqlDomain & "'", conn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
            If OpenDBConnectionEx(conn, ARKWECommon.ADConnectionManager.GetSQLDBName()) Then
                ARKWECommon.mGlob.OpenRecordsetEx(conn, rs, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & sqlDomain & "'")
            End If
        End If

        If useNodeText And Not parentNode Is Nothing Then
            ' An empty result marks the domain as failed by relabelling the parent's first child
            ' and giving it error images, so the parent must already have at least one child here.
            If CBool(rs.EOF) Then
                parentNode.FirstNode.Text = "No Servers/Workstations found"
                parentNode.ImageKey = "domainerror"
                parentNode.FirstNode.ImageKey = "computererror"
                parentNode.FirstNode.SelectedImageKey = "computererror"
            Else
                ' Removes the first child before real entries arrive unless it is already a group
                ' node, so a repeated call keeps an existing DC or workstation group.
                If parentNode.Nodes.Count > 0 AndAlso parentNode.Nodes(0).Name <> DC_KEY AndAlso parentNode.Nodes(0).Name <> WK_KEY Then
                    parentNode.Nodes(0).Remove()
                End If
                Do While Not rs.EOF
                    serverType = rs("Server Type").value.ToString()
                    ' A Server Type equal to DC_KEY goes under the domain-controller group; any
                    ' other type goes under the workstation group.
                    If serverType = DC_KEY Then
                        If parentNode IsNot Nothing Then
                            ' Group nodes are created on the first matching row and found again by
                            ' key for later rows.
                            If Not parentNode.Nodes.ContainsKey(DC_KEY) Then
                                groupNode = parentNode.Nodes.Add(DC_KEY, DC_TEXT)
                                groupNode.Tag = DC_KEY
                            End If
                            ' Keys are "D" + domain text + "\" + host name, so domain CORP and
                            ' host SRV1 give DCORP\SRV1. The key check skips hosts that are
                            ' already present, so refreshing a domain adds only new machines.
                            If Not parentNode.Nodes(DC_KEY).Nodes.ContainsKey(CStr("D" & parentNode.Text & "\" & rs("Host Name").value)) Then
                                node = parentNode.Nodes(DC_KEY).Nodes.Add(CStr("D" & parentNode.Text & "\" & rs("Host Name").value), CStr(rs("Host Name").value), stateKey, stateKey)
                                ' Only the exact stateKey "checked" ticks the box; any other key
                                ' leaves it unchecked.
                                node.Checked = (stateKey = "checked")
                                node.Tag = "server"
                                ' The SHARE_TAG child makes the server expandable and shows its
                                ' text while shares are looked up.
                                If Not node.Nodes.ContainsKey(SHARE_TAG) Then
                                    node.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                    node.Nodes(SHARE_TAG).ImageKey = SHARE_TAG
                                End If
                                ' With highlighting on, a selected server shows the green image
                                ' instead of stateKey.
                                If highlightSelection Then
                                    node.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            tree.Nodes.Add(CStr("D" & domainText & "\" & rs("Host Name").value), CStr(rs("Host Name").value), stateKey, stateKey).Tag = "server"
                        End If
                    ElseIf parentNode IsNot Nothing Then
                        If Not parentNode.Nodes.ContainsKey(WK_KEY) Then
                            groupNode = parentNode.Nodes.Add(WK_KEY, WK_TEXT)
                            groupNode.Tag = WK_KEY
                        End If
                        If Not parentNode.Nodes(WK_KEY).Nodes.ContainsKey(CStr("D" & parentNode.Text & "\" & rs("Host Name").value)) Then
                            node = parentNode.Nodes(WK_KEY).Nodes.Add(CStr("D" & parentNode.Text & "\" & rs("Host Name").value), CStr(rs("Host Name").value), stateKey, stateKey)
                            node.Checked = (stateKey = "checked")
                            node.Tag = "server"
                            If Not node.Nodes.ContainsKey(SHARE_TAG) Then
                                node.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                node.Nodes(SHARE_TAG).ImageKey = SHARE_TAG
                            End If
                            If highlightSelection Then
                                node.SelectedImageKey = "greencomputersel"
                            End If
                        End If
                    Else
                        tree.Nodes.Add(CStr("D" & domainText & "\" & rs("Host Name").value), CStr(rs("Host Name").value), stateKey, stateKey).Tag = "server"
                    End If
                    ' Advances the forward-only cursor; without this step the loop would never
                    ' end.
                    rs.MoveNext()
                Loop
            End If
        Else
            ' Without a usable parent the whole tree is rebuilt, so earlier nodes are discarded
            ' even when the query returns nothing.
            tree.Nodes.Clear()
            If CBool(rs.EOF) Then
                ' The empty-result marker has an empty key and uses domainerror as its image.
                tree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
            Else
                Do While Not rs.EOF
                    serverType = rs("Server Type").value.ToString()
                    If serverType = DC_KEY Then
                        If useNodeText And parentNode IsNot Nothing Then
                            If Not parentNode.Nodes.ContainsKey(DC_KEY) Then
                                groupNode = parentNode.Nodes.Add(DC_KEY, DC_TEXT)
                                groupNode.Tag = DC_KEY
                            End If
                            If Not parentNode.Nodes(DC_KEY).Nodes.ContainsKey(CStr("D" & parentNode.Text & "\" & rs("Host Name").value)) Then
                                node = parentNode.Nodes(DC_KEY).Nodes.Add(CStr("D" & parentNode.Text & "\" & rs("Host Name").value), CStr(rs("Host Name").value), stateKey, stateKey)
                                node.Tag = "server"
                                node.Checked = (stateKey = "checked")
                                If Not node.Nodes.ContainsKey(SHARE_TAG) Then
                                    node.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                    node.Nodes(SHARE_TAG).ImageKey = SHARE_TAG
                                End If
                                If highlightSelection Then
                                    node.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            tree.Nodes.Add(CStr("D" & domainText & "\" & rs("Host Name").value), CStr(rs("Host Name").value), stateKey, stateKey).Tag = "server"
                        End If
                    ElseIf useNodeText And parentNode IsNot Nothing Then
                        If Not parentNode.Nodes.ContainsKey(WK_KEY) Then
                            groupNode = parentNode.Nodes.Add(WK_KEY, WK_TEXT)
                            groupNode.Tag = WK_KEY
                        End If
                        If Not parentNode.Nodes(WK_KEY).Nodes.ContainsKey(CStr("D" & parentNode.Text & "\" & rs("Host Name").value)) Then
                            node = parentNode.Nodes(WK_KEY).Nodes.Add(CStr("D" & parentNode.Text & "\" & rs("Host Name").value), CStr(rs("Host Name").value), stateKey, stateKey)
                            node.Tag = "server"
                            node.Checked = (stateKey = "checked")
                            If Not node.Nodes.ContainsKey(SHARE_TAG) Then
                                node.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                node.Nodes(SHARE_TAG).ImageKey = SHARE_TAG
                            End If
                            If highlightSelection Then
                                node.SelectedImageKey = "greencomputersel"
                            End If
                        End If
                    Else
                        tree.Nodes.Add(CStr("D" & domainText & "\" & rs("Host Name").value), CStr(rs("Host Name").value), stateKey, stateKey).Tag = "server"
                    End If
                    rs.MoveNext()
                Loop
            End If
        End If

L0:
        ' Reached after success and after a handled error; the backend flag picks the close
        ' helpers that match the open helpers used above.
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
            ARKWECommon.mGlob.CloseRecordset(rs, True)
            ARKWECommon.mGlob.CloseConnection(conn)
        Else
            CloseRecordsetEx(rs)
            CloseDBConnectionEx(conn)
        End If
        Exit Function
L1:
        ' A runtime error in the body lands here and is logged with its number and description.
        ' The result then becomes False, and execution resumes at the cleanup label so the
        ' recordset and connection are still closed.
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomainexForShares")
        PopulateComputerNodes = False
        Resume L0
    End Function

End Module
End Namespace
