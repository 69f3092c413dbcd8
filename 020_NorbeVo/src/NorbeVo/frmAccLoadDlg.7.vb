' Fills a Windows Forms tree view with the servers and workstations recorded for one domain,
' reading them from an Access or a SQL Server back end chosen by
' ADConnectionManager.BackEndDatabase. GetComputersInDomainexForShares first checks whether the
' domain already has rows, asks a shared utility to resolve the domain's computers when it has
' none, then opens a recordset and turns each row into a node keyed by domain and host name. Each
' new computer node gets a placeholder child for its shares. ListItemPresent is a separate lookup
' that reports whether a list view already holds an item keyed by a lower-cased account name.
Option Strict Off
Option Explicit On

Imports SELLETOCommon
Namespace NorbeVo
Partial Public Class frmAccLoadDlg
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Works in two modes: with bUseNode set and a parent node, rows are merged under that node;
    ''' otherwise the tree view is cleared and refilled. Errors are logged and then jump to CleanUp,
    ''' which closes the recordset and connection.
    ''' </summary>
    Private Function GetComputersInDomainexForShares(ByRef tvTreeView As System.Windows.Forms.TreeView, ByRef objParentnode As System.Windows.Forms.TreeNode, ByRef boolcheck As Boolean, ByRef checkstate As String, Optional ByRef strDomainName As String = "", Optional ByRef bUseNode As Boolean = True) As Boolean
        On Error GoTo ErrHandler
        Dim objcon As Object = Nothing
        Dim objRS As Object = Nothing
        Dim objscrollnode As TreeNode
        Dim objnewnode As TreeNode
        Dim strTempDomain As String
        Dim strComputerName As String
        Dim strMainDBConnectString As String

        ' The domain comes from the parent node's text when bUseNode is set and a parent exists;
        ' otherwise it comes from strDomainName, which defaults to an empty string.
        If bUseNode And Not objParentnode Is Nothing Then
            strTempDomain = objParentnode.Text
        Else
            strTempDomain = strDomainName
        End If

        ' Doubling single quotes lets the name sit inside a quoted SQL literal, so a'b is sent as
        ' a''b. The unchanged strTempDomain is still used for node keys and the resolver call.
        Dim strSafeDomain As String = Replace(strTempDomain, "'", "''")

        Dim strServerType As String
        Dim strNodeId As String

        strMainDBConnectString = String.Empty

        Dim objDCTag As Object = Nothing
        Dim objWKTag As Object = Nothing
        Dim blnNodeAdded As Boolean = False
        Dim blnGotData As Boolean = False

        ' Only the SELECT prefix is built here, and the WHERE clause is appended in the HasData
        ' call. If the back end is neither type, the prefix stays empty.
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
            strMainDBConnectString = "Select * from [tblServers]"
        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
            strMainDBConnectString = "Select * from [" + ADConnectionManager.GetSQLTablesName + "MainDBtblServers]"
        End If

        ' Because the result is set here, an error raised later still returns True after logging.
        ' Only an error before this point leaves the default False.
        GetComputersInDomainexForShares = True

        ' The second argument is the Access list file path for Access, or the SQL database name
        ' for SQL Server.
        blnGotData = mGlob.HasData(strMainDBConnectString + " where DomainName='" & strSafeDomain & "'", IIf(ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access, mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName())) 'Returns true if server records are found in the database

        If blnGotData = False Then 'if no records were found using the function mGlob.HasData, then resolve computers in domain for that server
            ARKWECommon.Utilities.GetComputersInDomain(strTempDomain, mGlob.CurrentPath("ARKMain.lst", True))
        End If

        ' Access opens a forward-only, read-only, client-side recordset. SQL Server opens the
        ' recordset only when OpenDBConnectionEx reports success.
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
            objcon = CreateObject("ADODB.Connection")
            objRS = CreateObject("ADODB.Recordset")
            mGlob.OpenConnection(objcon, mGlob.CurrentPath("ARKMain.lst", True))
            mGlob.OpenRecordSet(objRS, "Select * from tblServers where DomainName='" & strSafeDomain & "'", objcon, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
            If mGlob.OpenDBConnectionEx(objcon, ADConnectionManager.GetSQLDBName()) Then
                mGlob.OpenRecordsetEx(objcon, objRS, "Select * from [" + ADConnectionManager.GetSQLTablesName() + "MainDBtblServers] where DomainName='" & strSafeDomain & "'")
            End If
        End If


        If bUseNode And Not objParentnode Is Nothing Then

            ' An empty result reuses the parent's first child as the message node and swaps in
            ' error icons, so the caller must have added at least one child beforehand.
            If objRS.EOF Then
                objParentnode.FirstNode.Text = "No Servers/Workstations found"
                objParentnode.ImageKey = "domainerror"
                objParentnode.FirstNode.ImageKey = "computererror"
                objParentnode.FirstNode.SelectedImageKey = "computererror"
            Else
                ' Removing child 0 discards that first child before the real group and computer
                ' nodes are added.
                objParentnode.Nodes.Item(0).Remove()

                Do While Not objRS.EOF

                    ' Rows whose Server Type equals DC_KEY go under a DC_KEY group node, and every
                    ' other row goes under a WK_KEY group node. Each group is created on first
                    ' use.
                    strServerType = objRS.Fields("Server Type").Value.ToString()

                    If strServerType = DC_KEY Then

                        If Not objParentnode Is Nothing Then

                            If Not objParentnode.Nodes.ContainsKey(DC_KEY) Then
                                objnewnode = objParentnode.Nodes.Add(DC_KEY, DC_TEXT)
                                objnewnode.Tag = DC_KEY
                            End If

                            ' Node keys are "D" plus domain plus "\" plus host, so domain CORP and
                            ' host PC1 give "DCORP\PC1". A host repeated in the recordset, or on a
                            ' later call, is added only once.
                            If Not objParentnode.Nodes(DC_KEY).Nodes.ContainsKey("D" & objParentnode.Text & "\" & objRS.Fields("Host Name").Value) Then
                                objscrollnode = objParentnode.Nodes(DC_KEY).Nodes.Add("D" & objParentnode.Text & "\" & objRS.Fields("Host Name").Value, objRS.Fields("Host Name").Value, "unchecked1", "unchecked1")
                                ' The second "=" compares, so Checked is True only when checkstate
                                ' is exactly "checked". Any other value, including an empty
                                ' string, leaves the node unchecked.
                                objscrollnode.Checked = checkstate = "checked"
                                objscrollnode.Tag = "server"


                                ' The "Searching for shares" child keyed SHARE_TAG gives the
                                ' computer node an expand button before any shares are loaded for
                                ' it.
                                If Not objscrollnode.Nodes.ContainsKey(SHARE_TAG) Then
                                    objscrollnode.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                    objscrollnode.Nodes(SHARE_TAG).ImageKey = SHARE_TAG
                                End If

                                ' boolcheck changes only the selected image; the normal image
                                ' stays "unchecked1".
                                If boolcheck Then
                                    objscrollnode.SelectedImageKey = "greencomputersel"
                                End If

                            End If
                        Else

                            tvTreeView.Nodes.Add("D" & strTempDomain & "\" & objRS.Fields("Host Name").Value, objRS.Fields("Host Name").Value, "unchecked1", "unchecked1").Tag = "server"

                        End If
                    Else

                        ' Non-DC rows follow the same steps under the WK_KEY group, including the
                        ' duplicate check, check state, share placeholder and selected image.
                        If Not objParentnode Is Nothing Then
                            If Not objParentnode.Nodes.ContainsKey(WK_KEY) Then
                                objnewnode = objParentnode.Nodes.Add(WK_KEY, WK_TEXT)
                                objnewnode.Tag = WK_KEY
                            End If

                            If Not objParentnode.Nodes(WK_KEY).Nodes.ContainsKey("D" & objParentnode.Text & "\" & objRS.Fields("Host Name").Value) Then
                                objscrollnode = objParentnode.Nodes(WK_KEY).Nodes.Add("D" & objParentnode.Text & "\" & objRS.Fields("Host Name").Value, objRS.Fields("Host Name").Value, "unchecked1", "unchecked1")
                                objscrollnode.Checked = checkstate = "checked"
                                objscrollnode.Tag = "server"

                                If Not objscrollnode.Nodes.ContainsKey(SHARE_TAG) Then
                                    objscrollnode.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                    objscrollnode.Nodes(SHARE_TAG).ImageKey = SHARE_TAG
                                End If

                                If boolcheck Then
                                    objscrollnode.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else

                            tvTreeView.Nodes.Add("D" & strTempDomain & "\" & objRS.Fields("Host Name").Value, objRS.Fields("Host Name").Value, "unchecked1", "unchecked1").Tag = "server"
                        End If

                    End If

                    objRS.MoveNext()
                Loop
            End If
        Else
            ' Clearing first means this mode never merges with earlier results. An empty recordset
            ' leaves a single top-level node with an empty key and the domainerror image.
            tvTreeView.Nodes.Clear()

            If objRS.EOF Then
                tvTreeView.Nodes.Add("", "No Servers/Workstations found", "domainerror")
            Else

                Do While Not objRS.EOF

                    strServerType = objRS.Fields("Server Type").Value.ToString()

                    ' When bUseNode is False but a parent node is passed, rows are still added
                    ' under that parent. With no parent, each host becomes a top-level node tagged
                    ' "server" with no share placeholder.
                    If strServerType = DC_KEY Then

                        If Not objParentnode Is Nothing Then

                            If Not objParentnode.Nodes.ContainsKey(DC_KEY) Then
                                objnewnode = objParentnode.Nodes.Add(DC_KEY, DC_TEXT)
                                objnewnode.Tag = DC_KEY
                            End If

                            If Not objParentnode.Nodes(DC_KEY).Nodes.ContainsKey("D" & objParentnode.Text & "\" & objRS.Fields("Host Name").Value) Then
                                objscrollnode = objParentnode.Nodes(DC_KEY).Nodes.Add("D" & objParentnode.Text & "\" & objRS.Fields("Host Name").Value, objRS.Fields("Host Name").Value, "unchecked1", "unchecked1")
                                objscrollnode.Tag = "server"
                                objscrollnode.Checked = checkstate = "checked"

                                If Not objscrollnode.Nodes.ContainsKey(SHARE_TAG) Then
                                    objscrollnode.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                    objscrollnode.Nodes(SHARE_TAG).ImageKey = SHARE_TAG
                                End If

                                If boolcheck Then
                                    objscrollnode.SelectedImageKey = "greencomputersel"
                                End If

                            End If
                        Else
                            tvTreeView.Nodes.Add("D" & strTempDomain & "\" & objRS.Fields("Host Name").Value, objRS.Fields("Host Name").Value, "unchecked1", "unchecked1").Tag = "server"

                        End If
                    Else

                        If Not objParentnode Is Nothing Then

                            If Not objParentnode.Nodes.ContainsKey(WK_KEY) Then
                                objnewnode = objParentnode.Nodes.Add(WK_KEY, WK_TEXT)
                                objnewnode.Tag = WK_KEY
                            End If

                            If Not objParentnode.Nodes(WK_KEY).Nodes.ContainsKey("D" & objParentnode.Text & "\" & objRS.Fields("Host Name").Value) Then
                                objscrollnode = objParentnode.Nodes(WK_KEY).Nodes.Add("D" & objParentnode.Text & "\" & objRS.Fields("Host Name").Value, objRS.Fields("Host Name").Value, "unchecked1", "unchecked1")
                                objscrollnode.Tag = "server"
                                objscrollnode.Checked = checkstate = "checked"

                                If Not objscrollnode.Nodes.ContainsKey(SHARE_TAG) Then
                                    objscrollnode.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                    objscrollnode.Nodes(SHARE_TAG).ImageKey = SHARE_TAG
                                End If

                                If boolcheck Then
                                    objscrollnode.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            tvTreeView.Nodes.Add("D" & strTempDomain & "\" & objRS.Fields("Host Name").Value, objRS.Fields("Host Name").Value, "unchecked1", "unchecked1").Tag = "server"

                        End If

                    End If

                    objRS.MoveNext()
                Loop
            End If
        End If

' CleanUp is reached both by falling through and by Resume from ErrHandler. Each back end closes
' its recordset and connection with its own pair of helpers before exiting.
CleanUp:
        If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
            mGlob.CloseRecordset(objRS, True)
            mGlob.CloseConnection(objcon)
            Exit Function
        End If

        mGlob.CloseRecordsetEx(objRS)
        mGlob.CloseDBConnectionEx(objcon)
        Exit Function

ErrHandler:
        ' The error number and description are logged under the names "mGlob" and
        ' "GetComputersInDomainexForShares". Resume CleanUp then continues with the cleanup, so
        ' the error is not raised to the caller.
        mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomainexForShares")
        Resume CleanUp
    End Function
    ''' <summary>
    ''' Returns False by default. It returns True only when the lookup raised no error and found an
    ''' item, so an empty name or a failed lookup both give False.
    ''' </summary>
    Function ListItemPresent(ByRef objListView As System.Windows.Forms.ListView, ByRef strAccountName As String) As Boolean
        On Error Resume Next
        Dim objListItem As System.Windows.Forms.ListViewItem
        ' Check to see if the account already exists
        If (Not (ISEmpty(strAccountName))) Then
            Err.Clear()
            ' The string indexer finds an item by its key, and the name is lower-cased first. On
            ' Error Resume Next turns any failure into a non-zero Err.Number, which is checked on
            ' the next line.
            objListItem = objListView.Items(LCase((strAccountName)))
            If Err.Number = 0 And (Not objListItem Is Nothing) Then ListItemPresent = True
        End If
    End Function
End Class
End Namespace
