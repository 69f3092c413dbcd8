' Loads the servers and workstations recorded for one domain into a TreeView, reading rows from
' either an MDB list file or a SQL back end, as chosen by ADConnectionManager.BackEndDatabase.
' When a root domain node is in use, each row goes under a category child of that node (domain
' controllers, servers or workstations), and each category is created the first time it is needed.
' The root's placeholder first child is either relabelled as an error or removed. Otherwise the
' tree's top-level nodes are cleared, and hosts go under ANodeDomain's categories if that node is
' given, or at top level if not. The connection and recordset are closed with helpers that match
' the back end, after success and after an error.
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder
    ''' <summary>
    ''' AStr_SelPict is used as both the image key and the selected image key of every host node.
    ''' When ABWithSelectedPicture is True, the selected image of grouped hosts is replaced with
    ''' "greencomputersel".
    ''' </summary>
    Public Sub AddNodes1(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode, ByRef ABWithSelectedPicture As Boolean,
                         ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)

        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing, nodex As TreeNode, sTemp As String
        Dim NodeServerType As TreeNode, bOpen As Boolean, bOpenRs As Boolean, sDomainName = String.Empty
        ' bOpen gates the query and the recordset close below. bOpenRs gates all tree changes, so
        ' a failed query leaves the tree untouched.
        bOpen = False : bOpenRs = False
        Try
            ' With a root, the domain name is the root node's text. Otherwise it comes from
            ' AStr_DomainName, which defaults to an empty string when omitted.
            If ABWithRoot And Not ANodeDomain Is Nothing Then
                sDomainName = ANodeDomain.Text
            Else
                sDomainName = AStr_DomainName
            End If
            ' The MDB path creates late-bound ADODB COM objects and opens the list file found by
            ' CurrentPath. The SQL path opens the database named by GetSQLDBName.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objCn = CreateObject("ADODB.Connection")
                objRs = CreateObject("ADODB.Recordset")
                bOpen = OpenConnection(objCn, CurrentPath("ARKMain.lst", True))
            Else
                bOpen = OpenDBConnectionEx(objCn, ADConnectionManager.GetSQLDBName)
            End If
            If bOpen Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' Single quotes in the domain name are doubled so the name stays inside the
                    ' SQL string literal: for example, O'Hara becomes O''Hara.
                    bOpenRs = OpenRecordSet(objRs, "Select distinct * from tblADServers where DomainName='" & Replace(sDomainName, "'", "''") & "'", objCn,
                                            mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                Else
                    ' The SQL table name is the configured prefix from GetSQLTablesName followed
                    ' by MainDBtblADServers, wrapped in brackets.
                    bOpenRs = OpenRecordsetEx(objCn, objRs, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers] where DomainName='" & Replace(sDomainName, "'", "''") & "'")
                End If
                If bOpenRs Then
                    If ABWithRoot And Not ANodeDomain Is Nothing Then
                        ' With no rows, the root's first child is relabelled as a message, and the
                        ' root and that child get error images. This assumes the root already has
                        ' at least one child; without one, FirstNode is Nothing and the resulting
                        ' exception goes to the Catch block.
                        If objRs.EOF Then
                            ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                            ANodeDomain.ImageKey = "domainerror"
                            ANodeDomain.FirstNode.ImageKey = "computererror"
                            ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                        Else
                            ' The placeholder child at index 0 is removed before real nodes are
                            ' added, so it does not stay alongside the category nodes.
                            ANodeDomain.Nodes(0).Remove()
                            While Not objRs.EOF
                                ' The "Server Type" column picks the category. A value equal to
                                ' DC_KEY means domain controller, the exact text "Server" means
                                ' server, and any other value, including an empty one, falls to
                                ' the workstation category.
                                sTemp = objRs("Server Type").value.ToString
                                If sTemp = DC_KEY Then
                                    If Not ANodeDomain Is Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                            NodeServerType = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            NodeServerType.Tag = DC_KEY
                                        End If
                                        ' A host's key is "D" + root text + "\" + host name. For
                                        ' example, domain CORP and host PC01 give "DCORP\PC01".
                                        ' The ContainsKey check skips repeated host rows, so each
                                        ' host appears at most once per category.
                                        If Not ANodeDomain Is Nothing And Not ANodeDomain.Nodes(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRs("Host Name").value) Then
                                            nodex = ANodeDomain.Nodes(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & objRs("Host Name").value, objRs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            ' Domain controllers added in this loop are tagged
                                            ' DC_KEY. The same hosts added in the rootless loop
                                            ' below are tagged "server".
                                            nodex.Tag = DC_KEY
                                            If ABWithSelectedPicture Then nodex.SelectedImageKey = "greencomputersel"
                                        End If
                                    Else
                                        ' A top-level host uses sDomainName rather than a node's
                                        ' text in its key, and it gets no selected-picture
                                        ' override.
                                        nodex = ATree.Nodes.Add("D" & sDomainName & "\" & objRs("Host Name").value, objRs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                        nodex.Tag = "server"
                                    End If
                                ElseIf sTemp = "Server" Then
                                    If Not ANodeDomain Is Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey("Servers") Then
                                            ' The servers category uses the literal "Servers" as
                                            ' both its key and its text, and as its Tag.
                                            NodeServerType = ANodeDomain.Nodes.Add("Servers", "Servers")
                                            NodeServerType.Tag = "Servers"
                                        End If
                                        If Not ANodeDomain.Nodes("Servers").Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRs("Host Name").value) Then
                                            nodex = ANodeDomain.Nodes("Servers").Nodes.Add("D" & ANodeDomain.Text & "\" & objRs("Host Name").value, objRs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            nodex.Tag = "server"
                                            If ABWithSelectedPicture Then nodex.SelectedImageKey = "greencomputersel"
                                        End If
                                    Else
                                        nodex = ATree.Nodes.Add("D" & sDomainName & "\" & objRs("Host Name").value, objRs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                        nodex.Tag = "server"
                                    End If
                                Else
                                    If Not ANodeDomain Is Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                            ' The workstation category collects every row whose
                                            ' type is neither DC_KEY nor "Server".
                                            NodeServerType = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            NodeServerType.Tag = WK_KEY
                                        End If
                                        If Not ANodeDomain.Nodes(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRs("Host Name").value) Then
                                            nodex = ANodeDomain.Nodes(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & objRs("Host Name").value, objRs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            nodex.Tag = "server"
                                            If ABWithSelectedPicture Then nodex.SelectedImageKey = "greencomputersel"
                                        End If
                                    Else
                                        nodex = ATree.Nodes.Add("D" & sDomainName & "\" & objRs("Host Name").value, objRs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                        nodex.Tag = "server"
                                    End If
                                End If

                                ' Advancing here is what ends the loop at EOF. On the MDB path the
                                ' cursor is forward-only, so rows are read once, in the order
                                ' returned.
                                objRs.MoveNext()
                            End While
                        End If
                    Else
                        ' All top-level nodes are removed before any host is added, so this path
                        ' rebuilds the tree from scratch on every call.
                        ATree.Nodes.Clear()
                        If Not objRs.EOF Then
                            While Not objRs.EOF
                                sTemp = objRs("Server Type").value.ToString
                                If sTemp = DC_KEY Then
                                    ' This branch is reached with ANodeDomain set only when
                                    ' ABWithRoot is False. Hosts are then grouped under that
                                    ' node's categories, and no placeholder child is removed
                                    ' first.
                                    If Not ANodeDomain Is Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                            NodeServerType = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            NodeServerType.Tag = DC_KEY
                                        End If
                                        If Not ANodeDomain.Nodes(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRs("Host Name").value) Then
                                            nodex = ANodeDomain.Nodes(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & objRs("Host Name").value, objRs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            nodex.Tag = "server"
                                            If ABWithSelectedPicture Then nodex.SelectedImageKey = "greencomputersel"
                                        End If
                                    Else
                                        ' Without a domain node, every host is added flat at the
                                        ' top level, whatever its type.
                                        nodex = ATree.Nodes.Add("D" & sDomainName & "\" & objRs("Host Name").value, objRs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                        nodex.Tag = "server"
                                    End If
                                ElseIf sTemp = "Server" Then
                                    If Not ANodeDomain Is Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey("Servers") Then
                                            NodeServerType = ANodeDomain.Nodes.Add("Servers", "Servers")
                                            NodeServerType.Tag = "Servers"
                                        End If
                                        If Not ANodeDomain.Nodes("Servers").Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRs("Host Name").value) Then
                                            nodex = ANodeDomain.Nodes("Servers").Nodes.Add("D" & ANodeDomain.Text & "\" & objRs("Host Name").value, objRs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            nodex.Tag = "server"
                                            If ABWithSelectedPicture Then nodex.SelectedImageKey = "greencomputersel"
                                        End If
                                    Else
                                        nodex = ATree.Nodes.Add("D" & sDomainName & "\" & objRs("Host Name").value, objRs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                        nodex.Tag = "server"
                                    End If
                                Else
                                    If Not ANodeDomain Is Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                            NodeServerType = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            NodeServerType.Tag = WK_KEY
                                        End If
                                        If Not ANodeDomain.Nodes(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRs("Host Name").value) Then
                                            nodex = ANodeDomain.Nodes(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & objRs("Host Name").value, objRs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            nodex.Tag = "server"
                                            If ABWithSelectedPicture Then nodex.SelectedImageKey = "greencomputersel"
                                        End If
                                    Else
                                        nodex = ATree.Nodes.Add("D" & sDomainName & "\" & objRs("Host Name").value, objRs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                        nodex.Tag = "server"
                                    End If
                                End If
                                ' Moves to the next row so the rootless loop ends at EOF.
                                objRs.MoveNext()
                            End While
                        Else
                            ' With no rows and no root, a single top-level message node is added
                            ' with an empty key and the "domainerror" image.
                            ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
                        End If
                    End If
                End If
                ' The recordset is closed with the helper that matches the back end, and only when
                ' the connection opened.
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            ' The connection close runs even when opening failed, and uses the helper for the
            ' active back end.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                CloseConnection(objCn)
            Else
                CloseDBConnectionEx(objCn)
            End If
        Catch ex As Exception
            ' An exception is logged and the recordset and connection are closed. The tree may
            ' then be left partly filled.
            WriteToLog(Err.Number, ex.Message, "ARKWE-Main-mGlob", "AddNodes1")
            ' The same back-end choice picks the close helpers here. Both are called whether or
            ' not the connection or recordset had opened before the exception.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                CloseRecordset(objRs, True)
                CloseConnection(objCn)
            Else
                CloseRecordsetEx(objRs)
                CloseDBConnectionEx(objCn)
            End If
            ' Both local references are dropped after closing.
            If Not objCn Is Nothing Then objCn = Nothing
            If Not objRs Is Nothing Then objRs = Nothing
        Finally

        End Try
    End Sub
End Module
End Namespace
