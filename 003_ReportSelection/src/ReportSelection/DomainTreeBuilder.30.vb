' Fills a Windows Forms TreeView with the computers stored for one domain, read from the
' ARKMain.lst file or a SQL Server table depending on ADConnectionManager.BackEndDatabase.
' PopulateDomainNodes first checks whether any rows exist for the domain and calls
' GetComputersInDomain when none do. It then opens a recordset over the rows and either groups
' each host under folder nodes beneath a domain node or lists the hosts flat in the container. On
' every path the recordset and connection are closed at the shared MOVEON label.
' CollectionCancelled exposes the module's isReportCancelled flag for reading and setting.
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder


#Region " Constants "
#End Region

    ''' <summary>
    ''' The domain comes from tvwMainNode.Text when HasChild is True and a main node is passed, and
    ''' from domain otherwise. In the grouped mode tvwMainNode must already hold at least one child,
    ''' because that first child is reused or removed below. The result is set to True once the
    ''' query text is built, so an error before that point leaves it False.
    ''' </summary>
    Private Function PopulateDomainNodes(ByRef tvwContainer As TreeView, ByRef tvwMainNode As TreeNode, ByRef isvisible As Boolean, ByRef nodeimagekey As String, Optional ByRef domain As String = "", Optional ByRef HasChild As Boolean = True) As Boolean
        On Error GoTo ErrorHandler
        Dim ServerType As String
        Dim ptrTrustConnectionADO As Object = Nothing, ptrTrustRecordSetADO As Object = Nothing
        Dim tvwDCTempNode As TreeNode, tvwWKTempNode As TreeNode
        Dim strDomainName As String
        If HasChild And Not tvwMainNode Is Nothing Then
            strDomainName = tvwMainNode.Text
        Else
            strDomainName = domain
        End If
        Dim strQuery As String = String.Empty

        ' Only the MDB and SQL backends set a query; for any other value strQuery stays empty and
        ' only the where clause is appended.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            strQuery = ARKWE_MDB_COMPUTER_QUERY
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]"
        End If
        PopulateDomainNodes = True
        Dim strLocalQuery As String
        ' Single quotes are doubled so a domain name such as O'Brien becomes 'O''Brien' inside the
        ' literal rather than ending it.
        strLocalQuery = strQuery & " where DomainName='" & Replace(strDomainName, "'", "''") & "'"

        ' For MDB the target passed is the ARKMain.lst path, and for SQL it is the SQL database
        ' name. When no row matches, GetComputersInDomain is called for the domain before the rows
        ' are read below.
        If Not HasData(strLocalQuery, CStr(IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName))) Then
            ARKWECommon.Utilities.GetComputersInDomain(strDomainName, mGlob.CurrentPath("ARKMain.lst", True))
        End If

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            ptrTrustConnectionADO = CreateObject("ADODB.Connection")
            ptrTrustRecordSetADO = CreateObject("ADODB.Recordset")
            mGlob.OpenConnection(ptrTrustConnectionADO, mGlob.CurrentPath("ARKMain.lst", True))
            ' The recordset is opened forward-only and read-only with a client cursor, so the
            ' loops below can only step forward with MoveNext.
            mGlob.OpenRecordSet(ptrTrustRecordSetADO, "Select * from tblServers where DomainName='" & Replace(strDomainName, "'", "''") & "'", ptrTrustConnectionADO, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            ' If the SQL connection does not open, the recordset stays Nothing. Reading its EOF
            ' below then raises an error, which the handler logs before cleanup runs.
            If OpenDBConnectionEx(ptrTrustConnectionADO, ADConnectionManager.GetSQLDBName) Then
                mGlob.OpenRecordsetEx(ptrTrustConnectionADO, ptrTrustRecordSetADO, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'")
            End If
        End If
        ' Grouped mode places hosts under folder nodes inside tvwMainNode. Otherwise the container
        ' is cleared and the hosts are listed at its top level.
        If HasChild And Not tvwMainNode Is Nothing Then

            ' On an empty result, the existing first child is reused as the message node and both
            ' nodes get error images.
            If CBool(ptrTrustRecordSetADO.EOF) Then
                tvwMainNode.FirstNode.Text = "No Servers/Workstations found"
                tvwMainNode.ImageKey = "domainerror"
                tvwMainNode.FirstNode.ImageKey = "computererror"
                tvwMainNode.FirstNode.SelectedImageKey = "computererror"
                GoTo MOVEON
            Else
                ' At least one row exists, so the first child is dropped before the real hosts are
                ' added.
                tvwMainNode.Nodes(0).Remove()
            End If
            Do Until ptrTrustRecordSetADO.EOF
                ServerType = ptrTrustRecordSetADO("Server Type").value.ToString
                ' Rows are split three ways by the Server Type column: DC_KEY rows, rows equal to
                ' "Server", and everything else, which goes to the WK_KEY folder.
                If ServerType = DC_KEY Then
                    'this case means that it is inside the domain controllers folder
                    If Not tvwMainNode Is Nothing Then
                        ' Each folder node is created only the first time a row of its type
                        ' appears, so a domain with no servers gets no Servers folder.
                        If Not tvwMainNode.Nodes.ContainsKey(DC_KEY) Then
                            tvwDCTempNode = tvwMainNode.Nodes.Add(DC_KEY, DC_TEXT)
                            tvwDCTempNode.Tag = DC_KEY
                        End If
                        ' Host keys are "D", the domain text, a backslash and the host name, so
                        ' domain CORP and host PC1 give DCORP\PC1. A host that repeats within a
                        ' folder is skipped.
                        If Not tvwMainNode.Nodes(DC_KEY).Nodes.ContainsKey("D" & tvwMainNode.Text & "\" & ptrTrustRecordSetADO("Host Name").value) Then
                            With tvwMainNode.Nodes(DC_KEY).Nodes.Add("D" & tvwMainNode.Text & "\" & ptrTrustRecordSetADO("Host Name").value, ptrTrustRecordSetADO("Host Name").value, nodeimagekey, nodeimagekey)
                                ' A host starts checked only when nodeimagekey is exactly
                                ' "checked". If isvisible is True, it shows the greencomputersel
                                ' image when selected.
                                .Checked = (nodeimagekey = "checked")
                                .Tag = "server"
                                If isvisible Then .SelectedImageKey = "greencomputersel"
                            End With
                        End If
                    Else
                        ' Nodes added straight to the container get only the key, text, images and
                        ' "server" tag, with no checked state or selected image set.
                        tvwContainer.Nodes.Add("D" & strDomainName & "\" & ptrTrustRecordSetADO("Host Name").value, ptrTrustRecordSetADO("Host Name").value, nodeimagekey, nodeimagekey).Tag = "server"
                    End If
                ElseIf ServerType = "Server" Then
                    If Not tvwMainNode Is Nothing Then
                        If Not tvwMainNode.Nodes.ContainsKey("Servers") Then
                            tvwDCTempNode = tvwMainNode.Nodes.Add("Servers", "Servers")
                            tvwDCTempNode.Tag = "Servers"
                        End If
                        If Not tvwMainNode.Nodes("Servers").Nodes.ContainsKey("D" & tvwMainNode.Text & "\" & ptrTrustRecordSetADO("Host Name").value) Then
                            With tvwMainNode.Nodes("Servers").Nodes.Add("D" & tvwMainNode.Text & "\" & ptrTrustRecordSetADO("Host Name").value, ptrTrustRecordSetADO("Host Name").value, nodeimagekey, nodeimagekey)
                                .Checked = (nodeimagekey = "checked")
                                .Tag = "server"
                                If isvisible Then .SelectedImageKey = "greencomputersel"
                            End With
                        End If
                    Else
                        tvwContainer.Nodes.Add("D" & strDomainName & "\" & ptrTrustRecordSetADO("Host Name").value, ptrTrustRecordSetADO("Host Name").value, nodeimagekey, nodeimagekey).Tag = "server"
                    End If
                Else
                    If Not tvwMainNode Is Nothing Then
                        If Not tvwMainNode.Nodes.ContainsKey(WK_KEY) Then
                            tvwWKTempNode = tvwMainNode.Nodes.Add(WK_KEY, WK_TEXT)
                            tvwWKTempNode.Tag = WK_KEY
                        End If
                        If Not tvwMainNode.Nodes(WK_KEY).Nodes.ContainsKey("D" & tvwMainNode.Text & "\" & ptrTrustRecordSetADO("Host Name").value) Then
                            With tvwMainNode.Nodes(WK_KEY).Nodes.Add("D" & tvwMainNode.Text & "\" & ptrTrustRecordSetADO("Host Name").value, ptrTrustRecordSetADO("Host Name").value, nodeimagekey, nodeimagekey)
                                .Checked = (nodeimagekey = "checked")
                                .Tag = "server"
                                If isvisible Then .SelectedImageKey = "greencomputersel"
                            End With
                        End If
                    Else
                        tvwContainer.Nodes.Add("D" & strDomainName & "\" & ptrTrustRecordSetADO("Host Name").value, ptrTrustRecordSetADO("Host Name").value, nodeimagekey, nodeimagekey).Tag = "server"
                    End If
                End If
                ' Each iteration must advance the recordset, otherwise the EOF test never becomes
                ' True.
                ptrTrustRecordSetADO.MoveNext()
            Loop
        Else
            'remove all the computer from the treeview
            tvwContainer.Nodes.Clear()
            ' The message node uses an empty key and the domainerror image for both states.
            If CBool(ptrTrustRecordSetADO.EOF) Then tvwContainer.Nodes.Add("", "No Servers/Workstations found", "domainerror")
            Do Until ptrTrustRecordSetADO.EOF
                ServerType = ptrTrustRecordSetADO("Server Type").value.ToString
                If ServerType = DC_KEY Then
                    'this case means that it is inside the domain controllers folder
                    If HasChild And Not tvwMainNode Is Nothing Then
                        If Not tvwMainNode.Nodes.ContainsKey(DC_KEY) Then
                            tvwDCTempNode = tvwMainNode.Nodes.Add(DC_KEY, DC_TEXT)
                            tvwDCTempNode.Tag = DC_KEY
                        End If
                        If Not tvwMainNode.Nodes(DC_KEY).Nodes.ContainsKey("D" & tvwMainNode.Text & "\" & ptrTrustRecordSetADO("Host Name").value) Then
                            With tvwMainNode.Nodes(DC_KEY).Nodes.Add("D" & tvwMainNode.Text & "\" & ptrTrustRecordSetADO("Host Name").value, ptrTrustRecordSetADO("Host Name").value, nodeimagekey, nodeimagekey)
                                .Tag = "server"
                                .Checked = (nodeimagekey = "checked")
                                If isvisible Then .SelectedImageKey = "greencomputersel"
                            End With
                        End If
                    Else
                        ' Unlike the grouped path, no key check is made before adding here, so a
                        ' repeated host name yields a second node with the same key.
                        tvwContainer.Nodes.Add("D" & strDomainName & "\" & ptrTrustRecordSetADO("Host Name").value, ptrTrustRecordSetADO("Host Name").value, nodeimagekey, nodeimagekey).Tag = "server"
                    End If
                ElseIf ServerType = "Server" Then
                    If HasChild And Not tvwMainNode Is Nothing Then
                        If Not tvwMainNode.Nodes.ContainsKey("Servers") Then
                            tvwDCTempNode = tvwMainNode.Nodes.Add("Servers", "Servers")
                            tvwDCTempNode.Tag = "Servers"
                        End If
                        If Not tvwMainNode.Nodes("Servers").Nodes.ContainsKey("D" & tvwMainNode.Text & "\" & ptrTrustRecordSetADO("Host Name").value) Then
                            With tvwMainNode.Nodes("Servers").Nodes.Add("D" & tvwMainNode.Text & "\" & ptrTrustRecordSetADO("Host Name").value, ptrTrustRecordSetADO("Host Name").value, nodeimagekey, nodeimagekey)
                                .Checked = (nodeimagekey = "checked")
                                .Tag = "server"
                                If isvisible Then .SelectedImageKey = "greencomputersel"
                            End With
                        End If
                    Else
                        tvwContainer.Nodes.Add("D" & strDomainName & "\" & ptrTrustRecordSetADO("Host Name").value, ptrTrustRecordSetADO("Host Name").value, nodeimagekey, nodeimagekey).Tag = "server"
                    End If
                Else
                    If HasChild And Not tvwMainNode Is Nothing Then
                        If Not tvwMainNode.Nodes.ContainsKey(WK_KEY) Then
                            tvwWKTempNode = tvwMainNode.Nodes.Add(WK_KEY, WK_TEXT)
                            tvwWKTempNode.Tag = WK_KEY
                        End If
                        If Not tvwMainNode.Nodes(WK_KEY).Nodes.ContainsKey("D" & tvwMainNode.Text & "\" & ptrTrustRecordSetADO("Host Name").value) Then
                            With tvwMainNode.Nodes(WK_KEY).Nodes.Add("D" & tvwMainNode.Text & "\" & ptrTrustRecordSetADO("Host Name").value, ptrTrustRecordSetADO("Host Name").value, nodeimagekey, nodeimagekey)
                                .Tag = "server"
                                .Checked = (nodeimagekey = "checked")
                                If isvisible Then .SelectedImageKey = "greencomputersel"
                            End With
                        End If
                    Else
                        tvwContainer.Nodes.Add("D" & strDomainName & "\" & ptrTrustRecordSetADO("Host Name").value, ptrTrustRecordSetADO("Host Name").value, nodeimagekey, nodeimagekey).Tag = "server"
                    End If
                End If
                ptrTrustRecordSetADO.MoveNext()
            Loop
        End If

' Normal completion, the empty-result jump and the error handler all reach this label, so cleanup
' runs once on each path. The close calls are chosen to match how the objects were opened for each
' backend.
MOVEON:
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            Call mGlob.CloseRecordset(ptrTrustRecordSetADO, True)
            Call mGlob.CloseConnection(ptrTrustConnectionADO)
        Else
            Call CloseRecordsetEx(ptrTrustRecordSetADO)
            Call CloseDBConnectionEx(ptrTrustConnectionADO)
        End If

        Exit Function
ErrorHandler:
        ' Only the error number and description are logged, with fixed source names. Execution
        ' then resumes at MOVEON, so the caller sees no exception.
        Call mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomainex")
        Resume MOVEON
    End Function
    ''' <summary>
    ''' Other code can set this flag to True to mark a collection as cancelled and read it back
    ''' through the same property.
    ''' </summary>
    Public Property CollectionCancelled() As Boolean
        Get
            Return isReportCancelled
        End Get
        Set(ByVal Value As Boolean)
            isReportCancelled = Value
        End Set
    End Property
End Module
End Namespace
