' Lists the servers and workstations of one domain in a TreeView, reading host rows for that
' domain name from the AD servers table. The table lives either in a local ADODB database or on a
' SQL back end, chosen by ADConnectionManager.BackEndDatabase. With a root domain node, the rows
' replace that node's placeholder child and are sorted into a domain-controller group and a
' workstation group, and each host gets a placeholder child for its shares. Otherwise the whole
' TreeView is cleared first, and hosts are grouped under ANodeDomain if one was passed, or added
' flat at the tree root if not. The connection and recordset are opened and closed with the helper
' pair that matches the back end, on the normal path and in the error path.
Imports SELLETOCommon
Imports SELLETOCommon.mGlob

Namespace NorbeVo
Partial Public Class frmAccLoadDlg
    Inherits System.Windows.Forms.Form
#Region "Members"
#End Region
#Region "Procedure AddNodesForShares"
    ''' <summary>
    ''' Add nodes for shares.
    ''' </summary>
    ''' <param name="ATree">Active TreeView.</param>
    ''' <param name="ANodeDomain">Node Domain.</param>
    ''' <param name="ABWithSelectedPicture">Is selected picture.</param>
    ''' <param name="AStr_SelPict">Select picture.</param>
    ''' <param name="AStr_DomainName">The domain name.</param>
    ''' <param name="ABWithRoot">Node root.</param>
    Public Sub AddNodesForShares(ByRef ATree As TreeView, _
                               ByRef ANodeDomain As TreeNode, _
                               ByRef ABWithSelectedPicture As Boolean, _
                               ByRef AStr_SelPict As String, _
                               Optional ByRef AStr_DomainName As String = "", _
                               Optional ByRef ABWithRoot As Boolean = True)
        Dim AServerNode, ANode As TreeNode
        Dim oConn, oRS, oRS1 As Object
        Dim server_type_str As String
        Dim i As Short
        Dim s_DomainName As String = String.Empty
        Dim bOK, bOK2 As Boolean
        oRS1 = New Object
        ' oConn and oRS start as Nothing so the catch block can hand them to the close helpers
        ' even when the failure comes before they are created.
        oConn = Nothing
        oRS = Nothing
        bOK = False : bOK2 = False
        Try
            ' The domain node's text wins over AStr_DomainName only in root mode with a node
            ' present; in every other case the optional string is used, and it defaults to empty.
            If ABWithRoot And ANodeDomain IsNot Nothing Then s_DomainName = ANodeDomain.Text Else s_DomainName = AStr_DomainName
            ' Back end 0 means a local ADODB database opened from the file CurrentPath resolves
            ' for "ARKMain.lst"; any other value means the SQL database named by
            ' ADConnectionManager.
            If ADConnectionManager.BackEndDatabase = 0 Then
                oConn = CreateObject("ADODB.Connection")
                oRS = CreateObject("ADODB.Recordset")
                bOK = OpenConnection(oConn, CurrentPath("ARKMain.lst", True))
            Else
                bOK = OpenDBConnectionEx(oConn, ADConnectionManager.GetSQLDBName)
            End If
            If bOK Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' Single quotes in the domain name are doubled before it is placed in the
                    ' literal, so "O'Neil" becomes 'O''Neil'. The forward-only, read-only cursor
                    ' fits the single MoveNext pass below.
                    bOK2 = OpenRecordSet(oRS, "Select distinct * from tblADServers where DomainName='" & Replace(s_DomainName, "'", "''") & "'", oConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                Else
                    ' On the SQL back end the table name is the configured prefix joined to
                    ' "MainDBtblADServers", bracketed. The WHERE clause uses the same quote
                    ' doubling as the local query.
                    bOK2 = OpenRecordsetEx(oConn, oRS, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers] where DomainName='" & Replace(s_DomainName, "'", "''") & "'")
                End If
                If bOK2 Then
                    i = 0
                    If ABWithRoot And ANodeDomain IsNot Nothing Then
                        ' Root mode expects the domain node to already hold one placeholder child.
                        ' With no rows, that child is turned into an error entry. Without such a
                        ' child, FirstNode is Nothing, the access throws, and the catch block ends
                        ' the method.
                        If oRS.EOF Then
                            ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                            ANodeDomain.ImageKey = "domainerror"
                            ANodeDomain.FirstNode.ImageKey = "computererror"
                            ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                        Else
                            ' The placeholder is removed before any real children are added, so
                            ' index 0 still refers to it here.
                            ANodeDomain.Nodes(0).Remove()
                            Do Until oRS.EOF
                                ' A DBNull type converts to an empty string. So any type other
                                ' than DC_KEY, including a missing one, lands in the workstation
                                ' group.
                                server_type_str = oRS.Fields("Server Type").Value.ToString
                                If server_type_str = DC_KEY Then
                                    If ANodeDomain IsNot Nothing Then
                                        ' Group nodes are created the first time a row of that
                                        ' type appears, so a domain with no domain controllers
                                        ' shows no DC group at all.
                                        If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                            ANode = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            ANode.Tag = DC_KEY
                                        End If
                                        ' Host keys are "D" plus the domain text plus a backslash
                                        ' plus the host name. For domain CORP and host SRV1 that
                                        ' gives "DCORP\SRV1". The key check keeps one node per
                                        ' host within a group, even if several rows name the same
                                        ' host.
                                        If ANodeDomain IsNot Nothing And Not ANodeDomain.Nodes(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & oRS.Fields("Host Name").Value) Then
                                            AServerNode = ANodeDomain.Nodes(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & oRS.Fields("Host Name").Value, oRS.Fields("Host Name").Value, "unchecked1", "unchecked1")
                                            AServerNode.Tag = "server"
                                            If Not AServerNode.Nodes.ContainsKey(SHARE_TAG) Then
                                                ' The SHARE_TAG child gives each host an expand
                                                ' marker before any of its shares are known.
                                                AServerNode.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                                AServerNode.Nodes(SHARE_TAG).ImageKey = SHARE_TAG
                                            End If
                                            ' The green selected image is set only on request;
                                            ' otherwise the node keeps "unchecked1" as its
                                            ' selected image.
                                            If ABWithSelectedPicture Then AServerNode.SelectedImageKey = "greencomputersel"
                                        End If
                                    Else
                                        ' Flat hosts get only the "server" tag. They have no
                                        ' group, no share placeholder and no special selected
                                        ' image, and their key uses s_DomainName instead of a
                                        ' node's text.
                                        ATree.Nodes.Add("D" & s_DomainName & "\" & oRS.Fields("Host Name").Value, oRS.Fields("Host Name").Value, "unchecked1", "unchecked1").Tag = "server"
                                    End If
                                Else
                                    If ANodeDomain IsNot Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                            ANode = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            ANode.Tag = WK_KEY
                                        End If
                                        If Not ANodeDomain.Nodes(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & oRS.Fields("Host Name").Value) Then
                                            AServerNode = ANodeDomain.Nodes(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & oRS.Fields("Host Name").Value, oRS.Fields("Host Name").Value, "unchecked1", "unchecked1")
                                            AServerNode.Tag = "server"
                                            If Not AServerNode.Nodes.ContainsKey(SHARE_TAG) Then
                                                AServerNode.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                                AServerNode.Nodes(SHARE_TAG).ImageKey = SHARE_TAG
                                            End If
                                            If ABWithSelectedPicture Then AServerNode.SelectedImageKey = "greencomputersel"
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & s_DomainName & "\" & oRS.Fields("Host Name").Value, oRS.Fields("Host Name").Value, "unchecked1", "unchecked1").Tag = "server"
                                    End If
                                End If
                                oRS.MoveNext()
                            Loop
                        End If
                    Else
                        ' Outside root mode the tree is emptied first, so each call replaces the
                        ' previous listing instead of adding to it.
                        ATree.Nodes.Clear()
                        If oRS.EOF Then
                            ' The error entry has an empty key and the "domainerror" image, and it
                            ' is the tree's only node.
                            ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
                        Else
                            ' This loop repeats the root-mode grouping. The difference is that
                            ' ANodeDomain may be Nothing here, which sends every row to the flat
                            ' branches.
                            Do Until oRS.EOF
                                server_type_str = oRS.Fields("Server Type").Value.ToString
                                If server_type_str = DC_KEY Then
                                    If ANodeDomain IsNot Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                            ANode = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            ANode.Tag = DC_KEY
                                        End If
                                        If Not ANodeDomain.Nodes(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & oRS.Fields("Host Name").Value) Then
                                            AServerNode = ANodeDomain.Nodes(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & oRS.Fields("Host Name").Value, oRS.Fields("Host Name").Value, "unchecked1", "unchecked1")
                                            AServerNode.Tag = "server"
                                            If Not AServerNode.Nodes.ContainsKey(SHARE_TAG) Then
                                                AServerNode.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                                AServerNode.Nodes(SHARE_TAG).ImageKey = SHARE_TAG
                                            End If
                                            If ABWithSelectedPicture Then AServerNode.SelectedImageKey = "greencomputersel"
                                        End If
                                    Else
                                        ' With no domain node, each host goes straight to the tree
                                        ' root under the same key form, for example "DCORP\SRV1"
                                        ' for domain CORP.
                                        ATree.Nodes.Add("D" & s_DomainName & "\" & oRS.Fields("Host Name").Value, oRS.Fields("Host Name").Value, "unchecked1", "unchecked1").Tag = "server"
                                    End If
                                Else
                                    If ANodeDomain IsNot Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                            ANode = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            ANode.Tag = WK_KEY
                                        End If
                                        If Not ANodeDomain.Nodes(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & oRS.Fields("Host Name").Value) Then
                                            AServerNode = ANodeDomain.Nodes(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & oRS.Fields("Host Name").Value, oRS.Fields("Host Name").Value, "unchecked1", "unchecked1")
                                            AServerNode.Tag = "server"
                                            If Not AServerNode.Nodes.ContainsKey(SHARE_TAG) Then
                                                AServerNode.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                                AServerNode.Nodes(SHARE_TAG).ImageKey = SHARE_TAG
                                            End If
                                            If ABWithSelectedPicture Then AServerNode.SelectedImageKey = "greencomputersel"
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & s_DomainName & "\" & oRS.Fields("Host Name").Value, oRS.Fields("Host Name").Value, "unchecked1", "unchecked1").Tag = "server"
                                    End If
                                End If
                                oRS.MoveNext()
                            Loop
                        End If
                    End If
                End If
                ' The recordset is closed only when the connection opened, and with the helper
                ' matching the back end that created it.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(oRS, True)
                Else
                    CloseRecordsetEx(oRS)
                End If
            End If
            ' The connection is closed whether or not it opened, using the same back-end choice as
            ' when it was opened.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(oConn)
            Else
                CloseDBConnectionEx(oConn)
            End If
        Catch ex As Exception
            ' Any error ends the method quietly: nodes added before the failure stay in the tree
            ' and the caller gets no signal. The recordset and connection are still closed.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(oRS, True)
                CloseConnection(oConn)
            Else
                CloseRecordsetEx(oRS)
                CloseDBConnectionEx(oConn)
            End If
            ' Clearing the locals drops this method's references to the connection and recordset
            ' objects once the helpers have run.
            If oConn IsNot Nothing Then oConn = Nothing
            If oRS IsNot Nothing Then oRS = Nothing
        Finally
        End Try
    End Sub
#End Region
End Class
End Namespace
