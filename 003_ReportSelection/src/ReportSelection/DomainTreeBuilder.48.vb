' Fills a Windows Forms tree with the member computers of one domain, read from either an Access
' (MDB) or a SQL Server back end. It also shows an evaluation notice before printing and copies a
' DataGridView into a DataTable. FillTreeWithComputers_OnlyWORKSTATIONS locks painting, sets
' Processing and branches on ADConnectionManager.EnumerationMode. The browser-service branch calls
' GetComputersInDomain_OnlyWORKSTATIONS, which fills tblServers through a COM component when the
' domain has no stored rows and then reads them back. The other branches read tblADServers through
' AddNodes_OnlyWORKSTATIONS. Both node builders re-read ADConnectionManager.BackEndDatabase for
' each step and lay out nodes by the same rules, so a change to one layout should be made in both.
Imports Microsoft.Win32
Imports System.Net.Dns
Imports System.ServiceProcess
Imports Microsoft.VisualBasic.Compatibility
Imports Pelvera.Win32
Imports Pelvera.Win32.Permissions
Imports System.ComponentModel
Imports System.Reflection
Imports WindowsDomainScanner.IBM.Internet
Imports Pelvera.Security.NetPlwrd
Imports Pelvera.WindowsNT
Imports Pelvera.Win32.Management
Imports Pelvera.Net
Imports System.Net.Sockets
Imports VSSService
Imports VSSService.ServiceBuilder
Imports ARKWECommon

Namespace ReportSelection
Partial Module DomainTreeBuilder


#Region " GetComputersInDomain_OnlyWORKSTATIONS"
    ''' <summary>
    ''' Sets the result to True before any database work, so it returns True even when it leaves
    ''' early because the SQL computer table cannot be opened, and when an error is caught and
    ''' logged at Err1.
    ''' </summary>
    Public Function GetComputersInDomain_OnlyWORKSTATIONS(ByRef ATree As TreeView, _
                                                          ByRef ANodeDomain As TreeNode, _
                                                          ByRef ABWithSelectedPicture As Boolean, _
                                                          ByRef AStr_SelPict As String, _
                                                          Optional ByRef AStr_DomainName As String = "", _
                                                          Optional ByRef ABWithRoot As Boolean = True) As Boolean
        ' Any runtime error jumps to Err1, which logs it and resumes at cleanup so the recordset
        ' and connection are still closed.
        On Error GoTo Err1
        ' download the computers in the domain
        Dim objComputersADO As Object = Nothing ' Computers connection
        Dim mRS As Object = Nothing
        Dim nctr As Short

        Dim objTheComputer As Object
        Dim AST As TreeNode
        Dim rsSQLComputers As Object = Nothing
        Dim rsSQLComputersEx As Object = Nothing

        Dim strDomainName As String
        Dim bFlg As Boolean

        GetComputersInDomain_OnlyWORKSTATIONS = False
        bFlg = False

        ' A root node supplies the domain name through its text; otherwise AStr_DomainName is
        ' used, e.g. a node reading "CORP" makes strDomainName "CORP".
        If ABWithRoot And (Not ANodeDomain Is Nothing) Then
            strDomainName = ANodeDomain.Text
        Else
            strDomainName = AStr_DomainName
        End If

        ' by default lets enter into the give domain name
        GetComputersInDomain_OnlyWORKSTATIONS = True

        Dim strSQLQueryForComputers As String = String.Empty
        ' Picks the base SELECT for the back end; with a table prefix of "abc_" the SQL form is
        ' "Select * from [abc_MainDBtblServers]". Any other back-end value leaves it empty.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            strSQLQueryForComputers = ARKWE_MDB_COMPUTER_QUERY
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            strSQLQueryForComputers = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]"
        End If

        'Condition to check if the particular domain is scanned
        Dim SqlQueryToReadDomainItems As String = strSQLQueryForComputers & " where DomainName='" & Replace(strDomainName, "'", "''") & "'"
        ' HasData reports whether at least one row exists for the domain, against the MDB file
        ' path or the SQL database name. Single quotes are doubled, so O'Brien becomes O''Brien
        ' inside the literal.
        Dim IsDomainIsScanned As Boolean = HasData(SqlQueryToReadDomainItems, CStr(IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName())))

        ' check for the computers list in the database. If not found in the back-end, then enumerate it again
        If Not IsDomainIsScanned Then
            ' Runs the COM enumeration only when the domain has no stored rows, so a domain
            ' already in the back end is read from the table and not enumerated again.
            objTheComputer = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
            ' enumerate the computers and add them into the database
            objTheComputer.ErrorLogFileName = mGlob.CurrentPath("ARKWEErrorLog.Log", True)

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objTheComputer.IsMDB = True
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                objTheComputer.IsMDB = False

                ' open computer table
                If Not GetSQLRecordSet(rsSQLComputers, rsSQLComputersEx, ADConnectionManager.GetSQLDBName(), "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers] where 1=2") Then
                    ' Exit Function bypasses cleanup, leaves the tree unchanged and keeps the True
                    ' result set earlier.
                    Exit Function
                End If
                ' The "where 1=2" query returns no rows, so the recordset handed to the COM object
                ' carries only the table layout for the rows it adds.
                objTheComputer.rsSQLConnct = rsSQLComputersEx
            End If
            ' get the computers in the domain and return if there are no computers in the domain
            objTheComputer.GetComputersInDomain(strDomainName, mGlob.CurrentPath("ARKMain.lst", True), 0)
            ' Only the SQL branch opened a recordset and connection for the enumeration, so only
            ' it closes them here, before the read below opens new ones.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                CloseRecordsetEx(rsSQLComputersEx)
                CloseDBConnectionEx(rsSQLComputers)
            End If
            objTheComputer = Nothing
        End If

        ' Reads only rows whose Server Type is 'Member' for this domain. On MDB this uses a
        ' forward-only, read-only, client-side cursor.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            objComputersADO = CreateObject("ADODB.Connection")
            mRS = CreateObject("ADODB.Recordset")

            mGlob.OpenConnection(objComputersADO, mGlob.CurrentPath("ARKMain.lst", True))
            ' open recordset for that domain
            mGlob.OpenRecordSet(mRS, "Select * from tblServers where DomainName='" & Replace(strDomainName, "'", "''") & "' and [Server Type]='Member'", objComputersADO, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)

        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            'add into tblservers server table in SQL database
            If OpenDBConnectionEx(objComputersADO, ADConnectionManager.GetSQLDBName()) Then
                ' If the SQL connection fails to open, mRS stays Nothing, so the EOF test below
                ' raises an error that Err1 logs before cleanup runs.
                mGlob.OpenRecordsetEx(objComputersADO, mRS, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers] where DomainName='" & Replace(strDomainName, "'", "''") & "' and [Server Type]='Member'")
            End If
        End If
        ' have to iterate through all computers.

        nctr = 0
        ' Two layouts. With a root node, hosts go under that node. Otherwise the whole tree is
        ' rebuilt from top-level host nodes.
        If ABWithRoot And (Not ANodeDomain Is Nothing) Then
            ' An empty result turns the domain node's first child into the message node and marks
            ' both nodes with error images.
            If mRS.EOF Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            Else
                ' Drops the domain node's first child before adding hosts, so that node must
                ' already have at least one child.
                ANodeDomain.Nodes(0).Remove()
                Do While Not mRS.EOF
                    ' Each key is "D" + domain + "\" + host, e.g. domain CORP and host PC01 give
                    ' key "DCORP\PC01" and text "PC01". Both image keys start as AStr_SelPict.
                    AST = ANodeDomain.Nodes.Add("D" & ANodeDomain.Text & "\" & mRS("Host Name").value, mRS("Host Name").value, AStr_SelPict, AStr_SelPict)
                    If ABWithSelectedPicture Then
                        AST.SelectedImageKey = "greencomputersel"
                    End If
                    mRS.MoveNext()
                Loop
            End If

        Else

            ' Clears every existing node. An empty result then leaves a single top-level message
            ' node with an empty key and the domainerror image.
            ATree.Nodes.Clear()
            ' Loop through the records to get host name
            If mRS.EOF Then
                ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
            Else
                Do While Not mRS.EOF
                    ' Builds keys from strDomainName, which here comes from AStr_DomainName rather
                    ' than a node's text.
                    AST = ATree.Nodes.Add("D" & strDomainName & "\" & mRS("Host Name").Value, mRS("Host Name").Value, AStr_SelPict, AStr_SelPict)
                    If ABWithSelectedPicture Then
                        AST.SelectedImageKey = "greencomputersel"
                    End If
                    mRS.MoveNext()
                Loop
            End If
        End If

cleanup:
        ' Reached on the normal path and through Resume from Err1. The close routines are chosen
        ' by back end, matching how the objects were opened.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            mGlob.CloseRecordset(mRS, True)
            mGlob.CloseConnection(objComputersADO)
        Else
            CloseRecordsetEx(mRS)
            CloseDBConnectionEx(objComputersADO)
        End If
        Exit Function



Err1:
        ' Resume cleanup clears the error state and continues at the close calls.
        mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomain_OnlyWorkStations")
        Resume cleanup
    End Function
#End Region

#Region " FillTreeWithComputers_OnlyWORKSTATIONS"

    ' Creates nodes based on servers / workstations in the selected domain
    Public Sub FillTreeWithComputers_OnlyWORKSTATIONS(ByRef ATTreeView As TreeView, ByRef ANodeDomain As TreeNode, Optional ByRef ABWithSelectedPicture As Boolean = True, Optional ByRef AStr_SelPict As String = "greencomputer", Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        ' Shows the wait cursor and attaches the 16x16 image list before any nodes are built, so
        ' the image keys used below resolve.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ATTreeView.ImageList = frmImageList.img16by16
        ATTreeView.Refresh()

        ' Stops the form from repainting while nodes are added. The lock is released by
        ' LockWindowUpdate(0) near the end.
        LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)

        ' Processing stays True for the whole fill and is reset to False after the tree is built.
        Processing = True
        ' The browser-service mode goes through tblServers with on-demand COM enumeration. The
        ' Active Directory mode and any other mode go through tblADServers.
        If (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService) Then
            Call GetComputersInDomain_OnlyWORKSTATIONS(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
        ElseIf (ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory) Then

            Dim strDomain As String = String.Empty
            ' Uses the same rule as the node builders: root node text when a root is used,
            ' otherwise AStr_DomainName.
            If ABWithRoot And (Not ANodeDomain Is Nothing) Then
                strDomain = ANodeDomain.Text
            Else
                strDomain = AStr_DomainName
            End If

            ' set the prefix database
            Dim DBPrefix As String = String.Empty
            ' SQL tables carry a "MainDB" prefix after the configured table prefix. DBPrefix is
            ' used only when building the table name to clear.
            If (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL) Then
                DBPrefix = "MainDB"
            End If

            ' check on the password
            If (ADConnectionManager.GetBindingOptions(strDomain, False, Nothing)) Then

                ' initialize stuffs
                ADConnectionManager.ServerEnumUserName = String.Empty
                ' Both enumeration credentials are emptied before GetBindingCredentials is called
                ' with them for this domain.
                ADConnectionManager.ServerEnumPassword = String.Empty
                Dim bIsBindLocal As Boolean = False

                ' get the binding credential use this if machine is domain which have mannual credential set
                Call ADConnectionManager.GetBindingCredentials(strDomain, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, bIsBindLocal)
                ' Stores the local-binding flag returned by GetBindingCredentials so the
                ' enumeration call below receives it through ADConnectionManager.
                ADConnectionManager.IsLocalBinding = bIsBindLocal

                ' Runs the "enumerate" status call with the stored credentials and the tree
                ' arguments, then reads the domain's tblADServers rows into the tree.
                Call ADConnectionManager.ShowStatusEnumeration1("enumerate", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot, False)
                AddNodes_OnlyWORKSTATIONS(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            Else
                ' When GetBindingOptions returns False, the domain's stored tblADServers rows are
                ' deleted first, so the read below finds none and shows the empty-result message.
                If (ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB) Then
                    Call Zap("tblADServers", mGlob.CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(strDomain))
                Else
                    Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName & DBPrefix & "tblADServers" & "]", ADConnectionManager.GetSQLDBName(), "DomainName=" & Quotes(strDomain))
                End If

                AddNodes_OnlyWORKSTATIONS(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                ' Repeats the empty-result marking when AddNodes left the domain node in the error
                ' state. AndAlso keeps a missing root node from being dereferenced.
                If (Not ANodeDomain Is Nothing) AndAlso (ANodeDomain.ImageKey = "domainerror") Then
                    ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                    ANodeDomain.ImageKey = "domainerror"
                    ANodeDomain.FirstNode.ImageKey = "computererror"
                    ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                End If
            End If

        Else

            ' In any other enumeration mode, only the rows already stored in tblADServers are
            ' shown; nothing is enumerated.
            AddNodes_OnlyWORKSTATIONS(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            If (Not ANodeDomain Is Nothing) AndAlso (ANodeDomain.ImageKey = "domainerror") Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            End If

        End If

        ' Re-enables the form; this method does not disable it.
        ATTreeView.FindForm.Enabled = True
        Processing = False

        ' Passing 0 releases the painting lock taken at the start.
        LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub
#End Region

#Region " AddNodes_OnlyWORKSTATIONS"
    ''' <summary>
    ''' Fills the tree from tblADServers member rows using the same rules as
    ''' GetComputersInDomain_OnlyWORKSTATIONS. An exception here closes the recordset and
    ''' connection and is logged. It is not reported to the caller.
    ''' </summary>
    Public Sub AddNodes_OnlyWORKSTATIONS(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        '---CPP Inclusion of computers in domain list
        'Purpose: This procedure would be used to add all the computers present in the netowork
        '       : Done only for workstations
        Dim mRS As Object = Nothing

        Dim ctr As Short
        Dim AST As TreeNode
        Dim mCn As Object = Nothing
        Dim SQLQueryforComputers As String

        Dim bolOK As Boolean
        Dim strDomainName As String = String.Empty
        Dim bFlg As Boolean

        bolOK = False
        bFlg = False
        Try
            ' Picks the domain name by the same root-node rule as the other methods.
            If ABWithRoot And (Not ANodeDomain Is Nothing) Then
                strDomainName = ANodeDomain.Text
            Else
                strDomainName = AStr_DomainName
            End If

            ' On MDB both ADODB objects are created here. On SQL, mRS stays Nothing until
            ' OpenRecordsetEx fills it.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then

                mCn = CreateObject("ADODB.Connection")
                mRS = CreateObject("ADODB.Recordset")
                bolOK = mGlob.OpenConnection(mCn, mGlob.CurrentPath("ARKMain.lst", True))
            Else

                bolOK = OpenDBConnectionEx(mCn, ADConnectionManager.GetSQLDBName())

            End If

            ' Nodes are built only when the connection opened. The connection close below runs
            ' either way.
            If bolOK Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    SQLQueryforComputers = "Select * from tblADServers where DomainName='" & Replace(strDomainName, "'", "''") & "' and [Server Type]='Member'"
                    bFlg = mGlob.OpenRecordSet(mRS, SQLQueryforComputers, mCn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
                Else

                    ' Unlike the MDB query, the SQL query compares Server Type with lowercase
                    ' 'member'.
                    SQLQueryforComputers = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "' and [Server Type]='member'"
                    bFlg = mGlob.OpenRecordsetEx(mCn, mRS, SQLQueryforComputers)

                End If
                ' If the recordset fails to open, the tree is left unchanged.
                If bFlg = True Then
                    ctr = 0
                    If ABWithRoot And (Not ANodeDomain Is Nothing) Then
                        If mRS.EOF Then
                            ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                            ANodeDomain.ImageKey = "domainerror"
                            ANodeDomain.FirstNode.ImageKey = "computererror"
                            ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                        Else
                            ' Removes the domain node's first child before adding hosts, so the
                            ' domain node must already have a child.
                            ANodeDomain.Nodes(0).Remove()
                            Do While Not mRS.EOF
                                ' Key example: domain CORP and host PC01 give "DCORP\PC01", with
                                ' text "PC01" and AStr_SelPict as both images.
                                AST = ANodeDomain.Nodes.Add("D" & ANodeDomain.Text & "\" & mRS("Host Name").value, mRS("Host Name").value, AStr_SelPict, AStr_SelPict)

                                If ABWithSelectedPicture Then
                                    AST.SelectedImageKey = "greencomputersel"
                                End If
                                mRS.MoveNext()
                            Loop
                        End If
                    Else
                        ' Without a root node, the whole tree is cleared and hosts become
                        ' top-level nodes; an empty result leaves one message node.
                        ATree.Nodes.Clear()
                        ' Loop through the records to get host name
                        If mRS.EOF Then
                            ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
                        Else
                            Do While Not mRS.EOF

                                AST = ATree.Nodes.Add("D" & strDomainName & "\" & mRS("Host Name").Value, mRS("Host Name").Value, AStr_SelPict, AStr_SelPict)

                                If ABWithSelectedPicture Then
                                    AST.SelectedImageKey = "greencomputersel"
                                End If
                                mRS.MoveNext()

                            Loop
                        End If
                    End If
                End If

                ' The recordset is closed inside the bolOK block because it is opened only when
                ' the connection opened.
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseRecordset(mRS, True)
                Else
                    CloseRecordsetEx(mRS)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                mGlob.CloseConnection(mCn)
            Else
                CloseDBConnectionEx(mCn)
            End If

        Catch ex As System.Exception
            ' Closes whatever was opened, by back end, and sets each reference to Nothing. Callers
            ' see no error and get no status.
            Call mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodes_OnlyWORKSTATIONS")
            If Not mRS Is Nothing Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseRecordset(mRS, True)
                Else
                    CloseRecordsetEx(mRS)
                End If
                mRS = Nothing
            End If
            If Not mCn Is Nothing Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    mGlob.CloseConnection(mCn)
                Else
                    CloseDBConnectionEx(mCn)
                End If
                mCn = Nothing
            End If
        Finally

        End Try

    End Sub
#End Region

#Region " ShowEvalMessageForPrint"
    Public Sub ShowEvalMessageForPrint()
        Dim sMesg As String = String.Empty
        Try
            ' Only a non-full version shows the notice. It is GStr_EvalExpMesg followed by the
            ' ten-record limit line.
            If Not mGlob.GB_FullVersion Then
                sMesg = mGlob.GStr_EvalExpMesg & vbNewLine & "This evaluation version previews / prints only the first 10 records."
                MessageBox.Show(sMesg, "Print", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As System.Exception
            Call mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "ShowEvalMessageForPrint")
        End Try
    End Sub
#End Region

#Region " SavePermissionDataInTableForReportViwer"
    ''' <summary>
    ''' Adds one column per name from PrepareCommaSeparatedColumnsListFromGrid, then copies each
    ''' grid row cell by cell into ResultTable. Returns False when an exception is caught.
    ''' </summary>
    Public Function SavePermissionDataInTableForReportViwer(ByVal objGrid As DataGridView, ByRef ResultTable As DataTable) As Boolean

        Dim DataRow1 As DataRow
        Dim ColumnCount As Integer = 0
        Dim RowCount As Integer = 0
        Dim currentrow As Integer = 0
        Dim Sqlauditstring As String = String.Empty
        Dim Colname As String
        Dim Commaseperatedcolnames As String
        Dim bFlg As Boolean = False

        Try
            Commaseperatedcolnames = PrepareCommaSeparatedColumnsListFromGrid(objGrid, True)
            ' Splitting on commas means a column name that contains a comma becomes two columns. A
            ' name already present in ResultTable throws, which the Catch turns into False.
            For Each Colname In Commaseperatedcolnames.Split(",")
                ResultTable.Columns.Add(Colname)
            Next
            For currentrow = 0 To objGrid.RowCount - 1

                Err.Clear()
                DataRow1 = ResultTable.NewRow()

                For ColumnCount = 0 To objGrid.ColumnCount - 1
                    ' Cells are copied by index, so the table's columns must line up with the
                    ' grid's columns position by position.
                    DataRow1(ColumnCount) = objGrid.Rows(currentrow).Cells(ColumnCount).Value
                Next
                ResultTable.Rows.Add(DataRow1)
                If (Err.Number <> 0) Then
                    bFlg = False
                    Call mGlob.WriteToLog(Err.Number, Err.Description, "frmBuiltinReport", "SaveInsightDataInTableForReportViwer")
                    Exit For
                End If
            Next

            bFlg = True

        Catch ex As Exception
            Call mGlob.WriteToLog(Err.Number, Err.Description, "mglob", "SavePermissionDataInTableForReportViewer")
            bFlg = False
        Finally
            ' Finally assigns the result from bFlg on both the normal and exception paths.
            SavePermissionDataInTableForReportViwer = bFlg
        End Try

    End Function
#End Region
End Module
End Namespace
