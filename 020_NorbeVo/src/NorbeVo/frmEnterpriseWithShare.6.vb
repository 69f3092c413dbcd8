' Fills a Windows Forms TreeView with the servers and workstations recorded for one domain,
' reading rows of a tblADServers table from either an Access database or a SQL database, depending
' on BackEndDatabase. Each row becomes a host node with the "unchecked1" image. When a domain node
' is given, hosts are grouped under "Domain Controllers" or "Servers/Workstations" folder nodes;
' otherwise they go at the tree root. Host nodes placed in a group get a "Searching for shares"
' child. The connection and recordset are opened, read from the first row to the last, and closed
' within the same call.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory

Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.mGlob

Imports Microsoft.VisualBasic.Compatibility


Imports ARKWECommon.mGlob.CursorLocationEnum
Imports ARKWECommon.mGlob.LockTypeEnum
Imports ARKWECommon.mGlob.CursorTypeEnum

Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form

#Region "Methods"
#Region "Add Nodes"

    ''' <summary>
    ''' With ABWithRoot True and a domain node passed in, the caller's domain node is expected to
    ''' hold a placeholder as its first child, and that child is replaced by the results. In any
    ''' other case the whole tree is cleared and rebuilt. ABWithSelectedPicture decides whether new
    ''' host nodes in a group get the "greencomputersel" selected image.
    ''' </summary>
    Public Sub AddNodesForShares(ByRef ATree As System.Windows.Forms.TreeView, ByRef ANodeDomain As Windows.Forms.TreeNode, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        Dim lcon As Object = Nothing
        Dim lrs As Object = Nothing
        Dim lnew As New Object
        Dim lbCon, lbRS As Boolean
        Dim lnodeOU, lNode As Windows.Forms.TreeNode
        Dim lstrDomain As String = String.Empty
        lbCon = False
        lbRS = False
        Try
            ' The domain to query comes from the node's text when a rooted node is given, so a
            ' node showing "CORP" queries DomainName='CORP'. Otherwise AStr_DomainName is used.
            If ABWithRoot And Not (ANodeDomain Is Nothing) Then
                lstrDomain = ANodeDomain.Text
            Else
                lstrDomain = AStr_DomainName
            End If
            ' The Access path builds late-bound ADODB objects and opens the database located
            ' through CurrentPath("ARKMain.lst", True). The SQL path leaves creating the
            ' connection and recordset to OpenDBConnectionEx and OpenRecordsetEx.
            If BackEndDatabase = DBTYPE.ACCESS Then
                lcon = CreateObject("ADODB.Connection")
                lrs = CreateObject("ADODB.Recordset")
                lbCon = OpenConnection(lcon, CurrentPath("ARKMain.lst", True))
            Else
                lbCon = OpenDBConnectionEx(lcon, GetSQLDBName)
            End If
            If lbCon = True Then
                If BackEndDatabase = DBTYPE.ACCESS Then
                    ' Single quotes in the domain name are doubled so the value stays one SQL
                    ' string literal; for example, O'Brien becomes O''Brien. The SQL variant puts
                    ' the GetSQLTablesName() prefix in front of the table name inside brackets.
                    lbRS = OpenRecordSet(lrs, "Select distinct * from tblADServers where DomainName='" & Replace(lstrDomain, "'", "''") & "'", lcon, adOpenForwardOnly, adLockReadOnly, adUseClient)
                Else
                    lbRS = OpenRecordsetEx(lcon, lrs, "Select distinct * from [" & GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(lstrDomain, "'", "''") & "'")
                End If
                If lbRS = True Then
                    Dim AStr_ServType As String
                    Dim SC, WC As Boolean
                    Dim h As Short
                    h = 0
                    If ABWithRoot And Not (ANodeDomain Is Nothing) Then
                        ' An empty result reuses the existing placeholder child as the message
                        ' node and switches both icons to the error images. A domain node with no
                        ' children makes FirstNode Nothing, and the catch block ends the load
                        ' without a message.
                        If lrs.EOF Then
                            ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                            ANodeDomain.ImageKey = "domainerror"
                            ANodeDomain.FirstNode.ImageKey = "computererror"
                            ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                        Else
                            ' The placeholder at index 0 is removed before any folder or host
                            ' nodes are added, so it never sits beside real results.
                            ANodeDomain.Nodes.Item(0).Remove()
                            Do While Not (lrs.EOF)
                                AStr_ServType = lrs("Server Type").value.ToString
                                ' Only a Server Type of exactly "DC" goes to the domain controller
                                ' folder. Every other value, including an empty one, goes to the
                                ' Servers/Workstations folder.
                                If AStr_ServType = "DC" Then
                                    If Not ANodeDomain Is Nothing Then
                                        ' Folder nodes are created the first time a row of that
                                        ' type appears. A domain with no DC rows therefore gets no
                                        ' Domain Controllers folder.
                                        If Not ANodeDomain.Nodes.ContainsKey("DC") Then
                                            lnodeOU = ANodeDomain.Nodes.Add("DC", "Domain Controllers")
                                            lnodeOU.Tag = "DC"
                                        End If
                                        ' Host keys are "D" + domain node text + "\" + host name;
                                        ' for example, domain CORP and host SRV1 give
                                        ' "DCORP\SRV1". The ContainsKey check means a host
                                        ' returned in several rows is added only once.
                                        If Not ANodeDomain Is Nothing And Not ANodeDomain.Nodes.Item("DC").Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & lrs("Host Name").value) Then
                                            lNode = ANodeDomain.Nodes.Item("DC").Nodes.Add("D" & ANodeDomain.Text & "\" & lrs("Host Name").value, lrs("Host Name").value, "unchecked1", "unchecked1")
                                            lNode.Tag = "server"
                                            If Not lNode.Nodes.ContainsKey("#SHARE#") Then
                                                ' The child's key, Tag and ImageKey are all
                                                ' "#SHARE#", so code that handles the tree can tell
                                                ' the placeholder apart from a real share node.
                                                lNode.Nodes.Add("#SHARE#", "Searching for shares").Tag = "#SHARE#"
                                                lNode.Nodes.Item("#SHARE#").ImageKey = "#SHARE#"
                                            End If
                                            If ABWithSelectedPicture Then
                                                lNode.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & lstrDomain & "\" & lrs("Host Name").value, lrs("Host Name").value, "unchecked1", "unchecked1").Tag = "server"
                                    End If
                                Else
                                    If Not (ANodeDomain Is Nothing) Then
                                        If Not ANodeDomain.Nodes.ContainsKey("WKC") Then
                                            lnodeOU = ANodeDomain.Nodes.Add("WKC", "Servers/Workstations")
                                            lnodeOU.Tag = "WKC"
                                        End If
                                        If Not ANodeDomain.Nodes.Item("WKC").Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & lrs("Host Name").value) Then
                                            lNode = ANodeDomain.Nodes.Item("WKC").Nodes.Add("D" & ANodeDomain.Text & "\" & lrs("Host Name").value, lrs("Host Name").value, "unchecked1", "unchecked1")
                                            lNode.Tag = "server"
                                            If Not lNode.Nodes.ContainsKey("#SHARE#") Then
                                                lNode.Nodes.Add("#SHARE#", "Searching for shares").Tag = "#SHARE#"
                                                lNode.Nodes.Item("#SHARE#").ImageKey = "#SHARE#"
                                            End If
                                            If ABWithSelectedPicture Then
                                                lNode.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & lstrDomain & "\" & lrs("Host Name").value, lrs("Host Name").value, "unchecked1", "unchecked1").Tag = "server"
                                    End If
                                End If
                                ' The recordset is read once in order. Skipping MoveNext would
                                ' loop forever on the same row.
                                lrs.MoveNext()
                            Loop
                        End If
                    Else
                        ' This branch first removes every node from the tree, including nodes that
                        ' did not come from this domain. An empty result leaves a single root node
                        ' with the "domainerror" image.
                        ATree.Nodes.Clear()
                        If lrs.EOF Then
                            ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
                        Else
                            Do While Not lrs.EOF
                                AStr_ServType = lrs("Server Type").value.ToString
                                If AStr_ServType = "DC" Then
                                    ' When a domain node is still passed without ABWithRoot,
                                    ' grouping works as in the rooted branch. The folders are
                                    ' added to that node even though it may no longer be in the
                                    ' cleared tree.
                                    If Not (ANodeDomain Is Nothing) Then
                                        If Not ANodeDomain.Nodes.ContainsKey("DC") Then
                                            lnodeOU = ANodeDomain.Nodes.Add("DC", "Domain Controllers")
                                            lnodeOU.Tag = "DC"
                                        End If
                                        If Not ANodeDomain.Nodes("DC").Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & lrs("Host Name").value) Then
                                            lNode = ANodeDomain.Nodes("DC").Nodes.Add("D" & ANodeDomain.Text & "\" & lrs("Host Name").value, lrs("Host Name").value, "unchecked1", "unchecked1")
                                            lNode.Tag = "server"
                                            If Not lNode.Nodes.ContainsKey("#SHARE#") Then
                                                lNode.Nodes.Add("#SHARE#", "Searching for shares").Tag = "#SHARE#"
                                                lNode.Nodes.Item("#SHARE#").ImageKey = "#SHARE#"
                                            End If
                                            If ABWithSelectedPicture Then
                                                lNode.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ' With no domain node, hosts go flat at the root, keyed
                                        ' from lstrDomain. They get no share placeholder and no
                                        ' selected image.
                                        ATree.Nodes.Add("D" & lstrDomain & "\" & lrs("Host Name").value, lrs("Host Name").value, "unchecked1", "unchecked1").Tag = "server"
                                    End If
                                Else
                                    If Not (ANodeDomain Is Nothing) Then
                                        If Not ANodeDomain.Nodes.ContainsKey("WKC") Then
                                            lnodeOU = ANodeDomain.Nodes.Add("WKC", "Servers/Workstations")
                                            lnodeOU.Tag = "WKC"
                                        End If
                                        If Not ANodeDomain.Nodes("WKC").Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & lrs("Host Name").value) Then
                                            lNode = ANodeDomain.Nodes("WKC").Nodes.Add("D" & ANodeDomain.Text & "\" & lrs("Host Name").value, lrs("Host Name").value, "unchecked1", "unchecked1")
                                            lNode.Tag = "server"
                                            If Not lNode.Nodes.ContainsKey("#SHARE#") Then
                                                lNode.Nodes.Add("#SHARE#", "Searching for shares").Tag = "#SHARE#"
                                                lNode.Nodes.Item("#SHARE#").ImageKey = "#SHARE#"
                                            End If
                                            If ABWithSelectedPicture Then
                                                lNode.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & lstrDomain & "\" & lrs("Host Name").value, lrs("Host Name").value, "unchecked1", "unchecked1").Tag = "server"
                                    End If
                                End If
                                ' Advances to the next row; the loop ends at EOF.
                                lrs.MoveNext()
                            Loop
                        End If
                    End If
                End If
                ' The recordset is closed with the helper that matches the backend it was opened
                ' with. This runs only when the connection opened.
                If BackEndDatabase = DBTYPE.ACCESS Then
                    CloseRecordset(lrs, True)
                Else
                    CloseRecordsetEx(lrs)
                End If
            End If
            ' The connection is closed on both success and failure to open, again through the
            ' helper for the active backend.
            If BackEndDatabase = DBTYPE.ACCESS Then
                CloseConnection(lcon)
            Else
                CloseDBConnectionEx(lcon)
            End If
        Catch ex As Exception
            ' Any error ends the load without a message, and nodes added before the error stay in
            ' the tree. The recordset and connection are closed here before the references are
            ' dropped.
            If BackEndDatabase = DBTYPE.ACCESS Then
                CloseRecordset(lrs, True)
                CloseConnection(lcon)
            Else
                CloseRecordsetEx(lrs)
                CloseDBConnectionEx(lcon)
            End If
            If Not lcon Is Nothing Then
                lcon = Nothing
            End If
            If Not lrs Is Nothing Then
                lrs = Nothing
            End If
        Finally
        End Try
    End Sub

#End Region 'Add Nodes
#End Region 'Methods

End Class 'frmEnterpriseWithShare
End Namespace
