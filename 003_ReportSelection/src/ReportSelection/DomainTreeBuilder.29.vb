' Fills a TreeView with domain nodes read from the domain table of the back-end database, which is
' an Access MDB file or SQL Server depending on ADConnectionManager.BackEndDatabase. When the
' busy-node flag is set, the domain and server tables are emptied first. If the domain query then
' reports no data, GetDomainList is called before the recordset is opened. Each row creates or
' reuses a node, either under the first root node or at the top level, and in eager mode that node
' gets a "Searching computers..." placeholder child.
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Returns True unless an error reaches PROC_ERR. The ByRef parameters are only read, never
    ''' assigned. Domain names already in the tree reuse their node, so repeated calls do not add
    ''' the same domain twice.
    ''' </summary>
    Private Function LoadDomainTree(ByRef tvwObj As TreeView _
                                 , ByRef blnLazyLoad As Boolean _
                                 , ByRef boolShowServers As Boolean _
                                 , ByRef strFolderText As String _
                                 , ByRef boolShowBusyNode As Boolean _
                                 ) As Boolean

        ' Any runtime error is logged and execution resumes at PROC_EXIT, so the recordset and
        ' connection are closed on every path. The function returns False in that case.
        On Error GoTo PROC_ERR

        Dim objRS As Object, objADORS As Object, objDB As Object, objADODB As Object
        Dim blnOpenConnection As Boolean, blnOpenRecordSet As Boolean
        Dim strQuery As String
        ' Holds the node for the current row, so that later steps can add the placeholder and set
        ' its Name.
        Dim objNode As TreeNode = New TreeNode

        strQuery = String.Empty
        objRS = Nothing
        objADODB = Nothing
        blnOpenConnection = False
        blnOpenRecordSet = False
        LoadDomainTree = True

        ' With the busy-node flag set, both domain and server tables are cleared before the
        ' HasData check below, so that check runs against emptied tables.
        If boolShowBusyNode Then
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                Dim strDBPath As String = mGlob.CurrentPath("ARKMain.lst", True)
                Zap("tblDomains", mGlob.CurrentPath("ARKMain.lst", True), "")
                Zap("tblServers", mGlob.CurrentPath("ARKMain.lst", True), "")
                strQuery = ARKWE_MDB_DOMAIN_QUERY
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                ' SQL table names are the GetSQLTablesName prefix joined to a fixed suffix, in
                ' brackets; a prefix "X" gives [XMainDBtblDomains].
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName(), "")
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", ADConnectionManager.GetSQLDBName(), "")
                strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
            End If
        Else
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                strQuery = ARKWE_MDB_DOMAIN_QUERY
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
            End If
        End If

        ' strQuery is used only for this check. The second argument is the SQL database name on
        ' SQL, otherwise the MDB path. If the back end matches neither type, strQuery stays empty.
        If Not HasData(strQuery, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL, _
                                     ADConnectionManager.GetSQLDBName(), mGlob.CurrentPath("ARKMain.lst", True))) Then

            ' TreeLastRefreshed is stamped only when the folder image key is "greencomputer".
            If strFolderText = "greencomputer" Then
                TreeLastRefreshed = Now
            End If
            ' GetDomainList always receives the MDB path, even on the SQL back end.
            ARKWECommon.Utilities.GetDomainList(mGlob.CurrentPath("ARKMain.lst", True))
        End If

        objDB = CreateObject("ADODB.Connection")
        objADORS = CreateObject("ADODB.Recordset")

        ' The MDB recordset is forward-only and read-only, which suits the single Do
        ' While/MoveNext pass below.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            objDB = CreateObject("ADODB.Connection")
            objADORS = CreateObject("ADODB.Recordset")
            Dim db As String = mGlob.CurrentPath("ARKMain.lst", True)
            blnOpenConnection = mGlob.OpenConnection(objDB, mGlob.CurrentPath("ARKMain.lst", True))
            If blnOpenConnection Then
                blnOpenRecordSet = mGlob.OpenRecordSet(objADORS, ARKWE_MDB_DOMAIN_QUERY, objDB, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            End If
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            ' The SQL connection uses the database name from SingleSQLDbName("DomainList"), not
            ' GetSQLDBName as in the check above.
            blnOpenConnection = OpenDBConnectionEx(objDB, MainModule.GObj_DataHandler.SingleSQLDbName("DomainList"))
            If blnOpenConnection Then
                blnOpenRecordSet = mGlob.OpenRecordsetEx(objDB, objADORS, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]")
            End If
        End If

        ' If either open fails, the loop is skipped and the function still returns True with the
        ' tree unchanged.
        If blnOpenConnection Then
            If blnOpenRecordSet Then
                Do While Not objADORS.EOF
                    Dim strKey As String = CStr(objADORS("DomainName").Value)
                    ' On the chooser form in eager mode, the lookup key is "D" plus the name, so
                    ' "CORP" becomes "DCORP".
                    If Not blnLazyLoad AndAlso tvwObj.FindForm().Name = "frmChooseComputers" Then strKey = "D" & strKey
                    If boolShowServers Then
                        If boolShowServers Then
                            ' With servers shown, domains go under the first root node, so that
                            ' node must already exist. The domain name is the key (with the "D"
                            ' prefix on the chooser form), so a repeated row reuses its node.
                            If Not tvwObj.Nodes(0).Nodes.ContainsKey(strKey) Then
                                ' The new node is keyed by the plain domain name and uses
                                ' strFolderText for both images. The Name is set to the prefixed
                                ' form below, so later ContainsKey(strKey) lookups match it.
                                objNode = tvwObj.Nodes(0).Nodes.Add(objADORS("DomainName").Value, objADORS("DomainName").Value, strFolderText, strFolderText)
                            Else
                                objNode = tvwObj.Nodes(0).Nodes(strKey)
                            End If
                        Else
                            If Not tvwObj.Nodes.ContainsKey(objADORS("DomainName").Value) Then
                                objNode = tvwObj.Nodes.Add(objADORS("DomainName").Value, objADORS("DomainName").Value, strFolderText, strFolderText)
                            End If
                        End If
                    Else
                        ' Without servers, domains are top-level nodes, and an existing node is
                        ' reused.
                        If Not tvwObj.Nodes.ContainsKey(strKey) Then
                            objNode = tvwObj.Nodes.Add(objADORS("DomainName").Value, objADORS("DomainName").Value, strFolderText, strFolderText)
                        Else
                            objNode = tvwObj.Nodes(strKey)
                        End If
                    End If

                    ' In eager mode, the "torch" placeholder is added only once per domain, so
                    ' repeated rows or calls do not add a second one.
                    If Not blnLazyLoad Then
                        If Not objNode.Nodes.ContainsKey("Searching computers...") Then
                            objNode.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                        End If
                        If tvwObj.FindForm().Name = "frmChooseComputers" Then
                            objNode.Name = "D" & objNode.Text
                        End If
                    Else
                        ' In lazy mode, the Name is reset to the Text, which removes any "D"
                        ' prefix.
                        objNode.Name = objNode.Text
                    End If

                    ' Without MoveNext the loop would never reach EOF.
                    objADORS.MoveNext()
                Loop
            End If
        End If

PROC_EXIT:
        ' Cleanup is chosen by back end and also runs after an error, when the objects may never
        ' have been opened.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            mGlob.CloseRecordset(objADORS, True)
            mGlob.CloseConnection(objDB)
        Else
            CloseRecordsetEx(objADORS)
            CloseDBConnectionEx(objDB)
        End If

        Exit Function

PROC_ERR:
        ' The log entry names "mGlob" and "GetDomainEx" as its source.
        mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainEx")
        LoadDomainTree = False
        ' Resume clears the error state and jumps to the shared cleanup.
        Resume PROC_EXIT

    End Function
End Module
End Namespace
