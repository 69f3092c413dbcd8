' Fills a Windows Forms tree with the computers of one domain, read from either an Access list
' file or a SQL Server table depending on BackEndDatabase. Before reading, it checks whether the
' computer table has any rows and, if not, calls Utilities.GetComputersInDomain with the domain
' name and the ARKMain.lst path. It then opens a connection and recordset filtered by domain and
' walks the recordset forward once. With a domain node it groups each host under a
' domain-controller, Servers or workstation node; without one it adds hosts flat to the tree root.
' Errors are logged, and the connection and recordset are always closed on the way out.
Option Explicit On

Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.Utilities
Imports ARKWECommon.mGlob

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' ATree is only used in the flat mode, while ANodeDomain is filled in place in the rooted
    ''' mode. The result is set to True before any database work and nothing later sets it to False,
    ''' so errors show up only in the log.
    ''' </summary>
    Public Function GetComputersInDomain1(ByRef ATree As System.Windows.Forms.TreeView, ByRef ANodeDomain As System.Windows.Forms.TreeNode, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True) As Boolean
        On Error GoTo errHandle
        Dim objRS_Computer As Object = Nothing
        Dim lo_Computer As TreeNode
        Dim lo_ServerName As TreeNode
        Dim lo_WorkstationName As TreeNode
        Dim lstr_SQL As String = String.Empty
        Dim lobj_DB_Computer As Object = Nothing
        Dim lobj_DB_Server As Object = Nothing
        Dim lb_Ret As Boolean = False
        Dim lb_Result As Boolean = False
        Dim lstr_domain As String

        lobj_DB_Computer = Nothing
        lobj_DB_Server = Nothing

        lb_Ret = False
        ' The domain name comes from the node text only when ABWithRoot is set and a node is
        ' given; for example ABWithRoot False with a node labelled CORP still uses
        ' AStr_DomainName.
        If ABWithRoot And Not ANodeDomain Is Nothing Then
            lstr_domain = ANodeDomain.Text
        Else
            lstr_domain = AStr_DomainName
        End If
        GetComputersInDomain1 = True
        lstr_SQL = String.Empty
        ' The probe query depends on the backend: the MDB query constant, or the prefixed
        ' MainDBtblServers table on SQL Server. With any other BackEndDatabase value the query
        ' stays empty.
        If BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            lstr_SQL = ARKWE_MDB_COMPUTER_QUERY
        ElseIf BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            lstr_SQL = "Select * from [" & GetSQLTablesName() & "MainDBtblServers]"
        End If
        ' An empty table triggers a refresh for this domain before the filtered read below.
        ' Otherwise the existing rows are used as they are.
        If Not HasData(lstr_SQL, IIf(BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, mGlob.CurrentPath("ARKMain.lst", True), GetSQLDBName())) Then
            ARKWECommon.Utilities.GetComputersInDomain(lstr_domain, mGlob.CurrentPath("ARKMain.lst", True))
        End If

        If BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            lobj_DB_Computer = CreateObject("ADODB.Connection")
            objRS_Computer = CreateObject("ADODB.Recordset")
            mGlob.OpenConnection(lobj_DB_Computer, mGlob.CurrentPath("ARKMain.lst", True))
            ' Single quotes in the domain name are doubled, so a name such as O'Neil becomes
            ' O''Neil and stays inside the quoted SQL literal.
            mGlob.OpenRecordSet(objRS_Computer, "Select * from tblServers where DomainName='" & Replace(lstr_domain, "'", "''") & "'", lobj_DB_Computer, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
        ElseIf BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            ' If the SQL connection cannot be opened, the recordset stays Nothing. The EOF test
            ' below then raises an error, which the handler logs before cleanup runs.
            If OpenDBConnectionEx(lobj_DB_Computer, GetSQLDBName) Then
                OpenRecordsetEx(lobj_DB_Computer, objRS_Computer, "Select * from [" & GetSQLTablesName() & "MainDBtblServers] where DomainName='" & Replace(lstr_domain, "'", "''") & "'")
            End If
        End If
        Dim lint_i As Short = 0
        ' Rooted mode fills the given domain node in place. The other branch rebuilds the whole
        ' tree.
        If ABWithRoot And Not ANodeDomain Is Nothing Then
            ' An empty result reuses the domain node's first child, expected to be a placeholder,
            ' as the message node and marks both nodes with error images. If the domain node has
            ' no child, FirstNode is Nothing and the error goes to the handler.
            If objRS_Computer.EOF Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            Else
                Dim lstr_MyValue As String
                ' The placeholder child at index 0 is removed before any group nodes are added, so
                ' it is not left beside the real entries.
                ANodeDomain.Nodes(0).Remove()
                While Not objRS_Computer.EOF
                    ' The Server Type column picks the group: DC_KEY goes to the domain-controller
                    ' group, the literal "Server" goes to Servers, and every other value,
                    ' including an empty one, goes to the workstation group.
                    lstr_MyValue = objRS_Computer("Server Type").value.ToString()

                    If lstr_MyValue = DC_KEY Then
                        If Not ANodeDomain Is Nothing Then
                            ' Group nodes are created lazily on the first matching row and keyed
                            ' by DC_KEY, so later rows find the same group through ContainsKey.
                            If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                lo_WorkstationName = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                lo_WorkstationName.Tag = DC_KEY
                            End If
                            ' Each host node's key is "D" + domain text + "\" + host name, for
                            ' example DCORP\SRV1. The ContainsKey check means duplicate rows for a
                            ' host add only one node.
                            If Not ANodeDomain.Nodes.Item(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRS_Computer("Host Name").Value) Then
                                lo_Computer = ANodeDomain.Nodes.Item(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & objRS_Computer("Host Name").Value, objRS_Computer("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                ' In rooted mode domain-controller hosts are tagged DC_KEY, while
                                ' server and workstation hosts are tagged "server".
                                lo_Computer.Tag = DC_KEY
                                ' The caller's picture is used for both normal and selected images
                                ' unless ABWithSelectedPicture asks for the green selected icon.
                                If ABWithSelectedPicture Then
                                    lo_Computer.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            ATree.Nodes.Add("D" & lstr_domain & "\" & objRS_Computer("Host Name").Value, objRS_Computer("Host Name").Value, AStr_SelPict, AStr_SelPict)
                            ATree.Nodes.Item("D" & lstr_domain & "\" & objRS_Computer("Host Name").Value).Tag = "server"
                        End If
                    ElseIf lstr_MyValue = "Server" Then
                        If Not ANodeDomain Is Nothing Then
                            If Not ANodeDomain.Nodes.ContainsKey("Servers") Then
                                lo_ServerName = ANodeDomain.Nodes.Add("Servers", "Servers")
                                lo_ServerName.Tag = "Servers"
                            End If
                            If Not ANodeDomain.Nodes.Item("Servers").Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRS_Computer("Host Name").Value) Then
                                lo_Computer = ANodeDomain.Nodes.Item("Servers").Nodes.Add("D" & ANodeDomain.Text & "\" & objRS_Computer("Host Name").Value, objRS_Computer("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                lo_Computer.Tag = "server"
                                If ABWithSelectedPicture Then
                                    lo_Computer.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            ATree.Nodes.Add("D" & lstr_domain & "\" & objRS_Computer("Host Name").Value, objRS_Computer("Host Name").Value, AStr_SelPict, AStr_SelPict)
                            ATree.Nodes.Item("D" & lstr_domain & "\" & objRS_Computer("Host Name").Value).Tag = "server"
                        End If
                    Else
                        If Not ANodeDomain Is Nothing Then
                            If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                lo_WorkstationName = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                lo_WorkstationName.Tag = WK_KEY
                            End If

                            If Not ANodeDomain.Nodes.Item(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRS_Computer("Host Name").Value) Then
                                lo_Computer = ANodeDomain.Nodes.Item(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & objRS_Computer("Host Name").Value, objRS_Computer("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                lo_Computer.Tag = "server"
                                If ABWithSelectedPicture Then
                                    lo_Computer.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            ATree.Nodes.Add("D" & lstr_domain & "\" & objRS_Computer("Host Name").Value, objRS_Computer("Host Name").Value, AStr_SelPict, AStr_SelPict)
                            ATree.Nodes.Item("D" & lstr_domain & "\" & objRS_Computer("Host Name").Value).Tag = "server"
                        End If
                    End If
                    ' The recordset is forward-only, so each row is visited exactly once.
                    objRS_Computer.MoveNext()
                End While
            End If
        Else
            ' Flat mode clears every existing root node first, so each call replaces what an
            ' earlier call put in the tree.
            ATree.Nodes.Clear()
            If objRS_Computer.EOF Then
                ' An empty result leaves a single message node with an empty key and the domain
                ' error image.
                ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
            Else
                Dim lstr_MyValue As String
                While Not objRS_Computer.EOF
                    lstr_MyValue = objRS_Computer("Server Type").value.ToString()
                    If lstr_MyValue = DC_KEY Then
                        ' If a domain node is still passed while ABWithRoot is False, rows are
                        ' grouped under that node as in rooted mode. Only when it is Nothing are
                        ' hosts added straight to the tree root.
                        If Not ANodeDomain Is Nothing Then
                            If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                lo_WorkstationName = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                lo_WorkstationName.Tag = DC_KEY
                            End If
                            If Not ANodeDomain.Nodes.Item(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRS_Computer("Host Name").Value) Then
                                lo_Computer = ANodeDomain.Nodes.Item(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & objRS_Computer("Host Name").Value, objRS_Computer("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                lo_Computer.Tag = "server"
                                If ABWithSelectedPicture Then
                                    lo_Computer.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            ' Root-level keys use lstr_domain, which in this mode is
                            ' AStr_DomainName rather than a node's text. Unlike the rooted
                            ' branches, this one applies the selected-picture option.
                            lo_Computer = ATree.Nodes.Add("D" & lstr_domain & "\" & objRS_Computer("Host Name").Value, objRS_Computer("Host Name").Value, AStr_SelPict, AStr_SelPict)
                            ATree.Nodes.Item("D" & lstr_domain & "\" & objRS_Computer("Host Name").Value).Tag = "server"
                            If ABWithSelectedPicture Then
                                lo_Computer.SelectedImageKey = "greencomputersel"
                            End If
                        End If
                    ElseIf lstr_MyValue = "Server" Then

                        If Not ANodeDomain Is Nothing Then
                            If Not ANodeDomain.Nodes.ContainsKey("Servers") Then
                                lo_ServerName = ANodeDomain.Nodes.Add("Servers", "Servers")
                                lo_ServerName.Tag = "Servers"
                            End If
                            If Not ANodeDomain.Nodes.Item("Servers").Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRS_Computer("Host Name").Value) Then
                                lo_Computer = ANodeDomain.Nodes.Item("Servers").Nodes.Add("D" & ANodeDomain.Text & "\" & objRS_Computer("Host Name").Value, objRS_Computer("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                lo_Computer.Tag = "server"
                                If ABWithSelectedPicture Then
                                    lo_Computer.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            ATree.Nodes.Add("D" & lstr_domain & "\" & objRS_Computer("Host Name").Value, objRS_Computer("Host Name").Value, AStr_SelPict, AStr_SelPict)
                            ATree.Nodes.Item("D" & lstr_domain & "\" & objRS_Computer("Host Name").Value).Tag = "server"
                        End If

                    Else
                        If Not ANodeDomain Is Nothing Then
                            If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                ' The workstation group here gets the literal text
                                ' "Workstation(s)" rather than WK_TEXT, but it uses the same
                                ' WK_KEY key.
                                lo_WorkstationName = ANodeDomain.Nodes.Add(WK_KEY, "Workstation(s)")
                                lo_WorkstationName.Tag = WK_KEY
                            End If
                            If Not ANodeDomain.Nodes.Item(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & objRS_Computer("Host Name").Value) Then
                                lo_Computer = ANodeDomain.Nodes.Item(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & objRS_Computer("Host Name").Value, objRS_Computer("Host Name").Value, AStr_SelPict, AStr_SelPict)
                                lo_Computer.Tag = "server"
                                If ABWithSelectedPicture Then
                                    lo_Computer.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            lo_Computer = ATree.Nodes.Add("D" & lstr_domain & "\" & objRS_Computer("Host Name").Value, objRS_Computer("Host Name").Value, AStr_SelPict, AStr_SelPict)
                            ATree.Nodes.Item("D" & lstr_domain & "\" & objRS_Computer("Host Name").Value).Tag = "server"
                            If ABWithSelectedPicture Then
                                lo_Computer.SelectedImageKey = "greencomputersel"
                            End If
                        End If
                    End If
                    objRS_Computer.MoveNext()
                End While
            End If
        End If

        ' On success, control jumps past the handler straight to cleanup.
        GoTo ExitHandle
errHandle:
        ' The error number and description are logged under the labels mGlob and
        ' GetComputersInDomain. Resume ExitHandle clears the error so the cleanup below still
        ' runs.
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomain")
        Resume ExitHandle
ExitHandle:
        ' Cleanup follows the same backend test used for opening, so each object is closed by the
        ' matching helper family, whether it was opened or is still Nothing.
        If BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            CloseRecordset(objRS_Computer, True)
            CloseConnection(lobj_DB_Computer)

        Else
            CloseRecordsetEx(objRS_Computer)
            CloseDBConnectionEx(lobj_DB_Computer)

        End If

    End Function

End Module
End Namespace
