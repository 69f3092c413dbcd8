' Fills a TreeView with one node per domain, read from the domain table of the configured backend
' (Access file or SQL Server). A refresh first empties the domain and server tables, so the
' emptiness check then rebuilds the domain list. Records are read through a late-bound ADODB
' connection and recordset. Each domain goes under a bold "Domains" group node, keyed "Slash",
' whose placement depends on DoComputers. Node names are then adjusted for the host form and
' ReturnNode, so a later call finds existing nodes and skips them instead of duplicating them.
Imports SELLETOCommon

Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The result is set to True at the start and is not changed later, so callers get True even
    ''' when an error has been logged. DomainNameField is used as the image key for both the group
    ''' node and the domain nodes.
    ''' </summary>
    Private Function GetDomainsEXWithSeperator(ByRef TheTreeview As TreeView, ByRef ReturnNode As Boolean, ByRef DoComputers As Boolean, ByRef DomainNameField As String, ByRef RefreshDomains As Boolean) As Boolean
        ' Any runtime error jumps to the handler, which logs it and resumes at Exiting so the
        ' recordset and connection are still closed.
        On Error GoTo GetDomainsEx_Error
        Dim DomainNode As New TreeNode
        Dim GroupNode As New TreeNode
        Dim sSQL As String = String.Empty
        Dim oConn = Nothing
        Dim oRs = Nothing
        Dim Opens As Boolean = False
        Dim RSOpens As Boolean = False
        GetDomainsEXWithSeperator = True

        '   Go to every domain and create a node for it
        '
        If RefreshDomains Then
            If ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MicrosoftAccess Then
                Zap("tblDomains", CurrentPath("ARKMain.lst", True), "")
                Zap("tblServers", CurrentPath("ARKMain.lst", True), "")
                sSQL = "Select * from [tblDomains]"
            ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.SQLServer Then
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName(), "")
                ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", ADConnectionManager.GetSQLDBName(), "")
                sSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
            End If
        ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MicrosoftAccess Then
            sSQL = "Select * from [tblDomains]"
        ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.SQLServer Then
            sSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
        End If
        ' An empty domain table, whether never filled or just emptied, is rebuilt by GetDomainList
        ' before reading. HasData is given the SQL database name or the Access path depending on
        ' the backend.
        If Not HasData(sSQL, IIf(ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.SQLServer, ADConnectionManager.GetSQLDBName(), CurrentPath("ARKMain.lst", True))) Then
            If DomainNameField = "greencomputer" Then
                TreeLastRefreshed = Now
            End If
            ARKWECommon.Utilities.GetDomainList(CurrentPath("ARKMain.lst", True))
        End If
        oConn = CreateObject("ADODB.Connection")
        oRs = CreateObject("ADODB.Recordset")


        If ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MicrosoftAccess Then
            oConn = CreateObject("ADODB.Connection")
            oRs = CreateObject("ADODB.Recordset")


            ' Access reads use a forward-only, read-only, client-side cursor. If the connection
            ' fails, RSOpens stays False and no nodes are added.
            Opens = OpenConnection(oConn, objDbHandler.DbName("DomainList"))
            If Opens Then
                RSOpens = OpenRecordSet(oRs, "Select * from [tblDomains]", oConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            End If

        ElseIf ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.SQLServer Then
            Opens = OpenDBConnectionEx(oConn, objDbHandler.SingleSQLDbName("DomainList"))
            If Opens Then
                RSOpens = OpenRecordsetEx(oConn, oRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]")
            End If
        End If
        If Opens Then
            If RSOpens Then
                Do While Not oRs.EOF
                    If DoComputers Then
                        If DoComputers Then
                            ' With DoComputers, the group and the domains hang beneath the tree's
                            ' first root node. That node must already exist, or Nodes(0) raises an
                            ' error that goes to the handler.
                            If Not TheTreeview.Nodes(0).Nodes.ContainsKey("Slash") Then
                                GroupNode = TheTreeview.Nodes(0).Nodes.Add("Slash", "Domains", DomainNameField, DomainNameField)
                                GroupNode.ImageKey = "dots"
                                GroupNode.SelectedImageKey = "dots"
                                GroupNode.NodeFont = New System.Drawing.Font("Tahoma", 8, FontStyle.Bold)
                                GroupNode.Text &= ""
                            End If
                            ' The key is prefixed with "D" when ReturnNode is False on
                            ' frmChooseComputers, to match the renaming further down. For example,
                            ' domain "CORP" is looked up as "DCORP".
                            If TheTreeview.Nodes(0).Nodes.ContainsKey(If(Not ReturnNode AndAlso TheTreeview.FindForm().Name = "frmChooseComputers", "D", "") & oRs("DomainName").Value) = False Then
                                DomainNode = TheTreeview.Nodes(0).Nodes.Add(oRs("DomainName").Value, oRs("DomainName").Value, DomainNameField, DomainNameField)
                            End If
                        Else
                            If Not TheTreeview.Nodes.ContainsKey("Slash") Then
                                GroupNode = TheTreeview.Nodes.Add("Slash", "Domains", DomainNameField, DomainNameField)
                                GroupNode.ImageKey = "dots"
                                GroupNode.SelectedImageKey = "dots"
                                GroupNode.NodeFont = New System.Drawing.Font("Tahoma", 8, FontStyle.Bold)
                                GroupNode.Text &= ""
                            End If
                            If TheTreeview.Nodes("Slash").Nodes.ContainsKey(oRs("DomainName").Value) = False Then
                                DomainNode = TheTreeview.Nodes("Slash").Nodes.Add("", oRs("DomainName").Value, DomainNameField, DomainNameField)
                            End If

                        End If
                    Else
                        ' Without DoComputers, the group is a top-level node and the domains are
                        ' its children.
                        If Not TheTreeview.Nodes.ContainsKey("Slash") Then
                            GroupNode = TheTreeview.Nodes.Add("Slash", "Domains", DomainNameField, DomainNameField)
                            GroupNode.ImageKey = "dots"
                            GroupNode.SelectedImageKey = "dots"
                            GroupNode.NodeFont = New System.Drawing.Font("Tahoma", 8, FontStyle.Bold)
                            GroupNode.Text &= ""
                        End If
                        If TheTreeview.Nodes("Slash").Nodes.ContainsKey(If(Not ReturnNode AndAlso TheTreeview.FindForm().Name = "frmChooseComputers", "D", "") & oRs("DomainName").Value) = False Then
                            DomainNode = TheTreeview.Nodes("Slash").Nodes.Add(oRs("DomainName").Value, oRs("DomainName").Value, DomainNameField, DomainNameField)
                        End If
                    End If

                    ' The placeholder child is added only once per domain node, and the
                    ' ContainsKey guard stops a repeated call from adding a second one.
                    If Not ReturnNode Then
                        If DomainNode.Nodes.ContainsKey("Searching computers...") = False Then
                            DomainNode.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                        End If
                        If TheTreeview.FindForm().Name = "frmChooseComputers" Then
                            ' Renaming to "D" plus the text makes the prefixed lookups above find
                            ' this node on later calls.
                            DomainNode.Name = "D" + DomainNode.Text
                        End If
                    Else
                        DomainNode.Name = DomainNode.Text
                    End If

                    ' Advancing is required, since the loop ends only when EOF is reached.
                    oRs.MoveNext()
                Loop
            End If
        End If
        ' Expanding the group shows the domain nodes beneath it.
        GroupNode.Expand()
' This block is reached both on normal completion and from the error handler, and it closes with
' the helpers that match the backend.
Exiting:
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseEnum.MicrosoftAccess Then
            CloseRecordset(oRs, True)
            CloseConnection(oConn)
        Else
            CloseRecordsetEx(oRs)
            CloseDBConnectionEx(oConn)
        End If

        Exit Function

GetDomainsEx_Error:

        WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainsEXWithSeperator")
        Resume Exiting

    End Function


End Class
End Namespace
