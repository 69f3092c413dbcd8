' Fills report-selection tree views from stored data. LoadComputersIntoTree reads the server and
' workstation rows for one domain from either the file database at CurrentPath("ARKMain.lst") or a
' SQL database, as chosen by ADConnectionManager.BackEndDatabase. When the domain has no rows yet,
' it first has the NTFSSecurityAuditorSupport.ARKInfo COM component enumerate the domain, then
' queries the rows again and adds a node per host. FillTreeWithScanProfileUsers adds a node per
' saved account profile and per member under a fixed root key. It brackets its work with a wait
' cursor, a window update lock and the shared Processing flag. Nodes added under a parent are
' keyed by name, and ContainsKey checks stop a repeated call from adding the same child twice.
Imports ARKWECommon

Namespace ReportSelection
    Partial Module DomainTreeBuilder

#Region "Global Constants"

#End Region


        ''' <summary>
        ''' Returns True once a back end query is chosen and False only when the error handler runs.
        ''' The domain name is the root node's text when bWithRoot is set and a root is given,
        ''' otherwise ATVStr_DomainName. Host node keys are "D" &amp; domain &amp; "\" &amp; host,
        ''' so domain CORP and host PC1 give "DCORP\PC1". reEnumerate is used as both the image key
        ''' and the selected image key, and a host node is checked only when reEnumerate equals
        ''' "checked".
        ''' </summary>
        Private Function LoadComputersIntoTree(ByRef ATTreeView As TreeView, ByRef ATNod_Root As TreeNode, ByRef bOnlyDomainScan As Boolean, ByRef reEnumerate As String, Optional ByRef ATVStr_DomainName As String = "", Optional ByRef bWithRoot As Boolean = True) As Boolean
            On Error GoTo GetComputersindomainexErr
            Dim rc As Object = Nothing
            Dim cd As Object
            Dim csvstart As Object
            Dim objServerList As Object
            Dim database As Object = Nothing
            Dim serverNode As TreeNode
            Dim domainnode As TreeNode
            Dim strServerType As String
            Dim lval_DomainName As String

            If bWithRoot And Not ATNod_Root Is Nothing Then
                lval_DomainName = ATNod_Root.Text
            Else
                lval_DomainName = ATVStr_DomainName
            End If
            Dim strQuery As String = String.Empty

            LoadComputersIntoTree = False
            cd = Nothing
            csvstart = Nothing

            ' A value of 0 selects the file database and 1 selects the SQL database, whose table
            ' names carry the prefix from GetSQLTablesName.
            If ADConnectionManager.BackEndDatabase = 0 Then
                strQuery = ARKWE_MDB_COMPUTER_QUERY
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
            End If
            ' From here on the function returns True unless an error is logged.
            LoadComputersIntoTree = True

            ' Single quotes in the domain name are doubled before being put in the SQL text, so
            ' O'Brien becomes O''Brien. Enumeration runs only when HasData finds no rows for this
            ' domain, so later calls reuse the stored list.
            If HasData(strQuery & " where DomainName='" & Replace(lval_DomainName, "'", "''") & "'", IIf(ADConnectionManager.BackEndDatabase = 0, CurrentPath("ARKMain.lst"), ADConnectionManager.GetSQLDBName())) = False Then
                objServerList = CreateObject("NTFSSecurityAuditorSupport.ARKInfo")
                objServerList.ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log")
                If ADConnectionManager.BackEndDatabase = 0 Then
                    objServerList.IsMDB = True
                ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                    objServerList.IsMDB = False
                    ' The "where 1=2" filter opens a recordset with no rows, which is used only to
                    ' hand its connection to the component through rsSQLConnct. If it cannot be
                    ' opened, the function leaves here without enumerating.
                    If GetSQLRecordSet(cd, csvstart, ADConnectionManager.GetSQLDBName(), "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where 1=2") = False Then Exit Function
                    objServerList.rsSQLConnct = csvstart
                End If
                objServerList.GetComputersInDomain(lval_DomainName, CurrentPath("ARKMain.lst"), 0)
                ' The enumeration handles are set to Nothing after closing so the cleanup at
                ' Getout does not close them a second time.
                If ADConnectionManager.BackEndDatabase = 1 Then
                    CloseRecordsetEx(csvstart)
                    CloseDBConnectionEx(cd)
                    csvstart = Nothing
                    cd = Nothing
                End If
                objServerList = Nothing
            End If
            ' The rows are read again after any enumeration, so hosts the component just stored
            ' are included.
            If ADConnectionManager.BackEndDatabase = 0 Then
                database = CreateObject("ADODB.Connection")
                rc = CreateObject("ADODB.Recordset")
                OpenConnection(database, CurrentPath("ARKMain.lst"))
                OpenRecordSet(rc, "Select * from tblServers where DomainName='" & Replace(lval_DomainName, "'", "''") & "'", database, 0, 1, 3)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                If OpenDBConnectionEx(database, ADConnectionManager.GetSQLDBName()) = True Then
                    OpenRecordsetEx(database, rc, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & Replace(lval_DomainName, "'", "''") & "'")
                End If
            End If
            ' In root mode, the root's first child is treated as a placeholder node. It is
            ' relabelled as an error when there are no rows and removed before any hosts are
            ' added.
            If bWithRoot And Not ATNod_Root Is Nothing Then
                If rc.EOF Then
                    ATNod_Root.FirstNode.Text = "No Servers/Workstations found"
                    ATNod_Root.ImageKey = "domainerror"
                    ATNod_Root.FirstNode.ImageKey = "computererror"
                    ATNod_Root.FirstNode.SelectedImageKey = "computererror"
                Else
                    ATNod_Root.Nodes(0).Remove()
                    Do While Not rc.EOF
                        strServerType = rc("Server Type").value.ToString
                        ' Rows whose "Server Type" equals DC_KEY go under the domain controller
                        ' group, and every other type goes under the workstation group.
                        If strServerType = DC_KEY Then
                            If ATNod_Root IsNot Nothing Then
                                ' The group node is created only for the first host of its type,
                                ' under a fixed key so later rows find it.
                                If ATNod_Root.Nodes.ContainsKey(DC_KEY) = False Then
                                    domainnode = ATNod_Root.Nodes.Add(DC_KEY, DC_TEXT)
                                    domainnode.Tag = DC_KEY
                                End If
                                ' The ContainsKey check on the host key leaves an existing host
                                ' node untouched, including its checked state and children.
                                If ATNod_Root.Nodes(DC_KEY).Nodes.ContainsKey("D" & ATNod_Root.Text & "\" & rc("Host Name").value) = False Then
                                    serverNode = ATNod_Root.Nodes(DC_KEY).Nodes.Add("D" & ATNod_Root.Text & "\" & rc("Host Name").value, rc("Host Name").value, reEnumerate, reEnumerate)
                                    serverNode.Checked = (reEnumerate = "checked")
                                    serverNode.Tag = "server"
                                    ' Each new host gets a placeholder child keyed USER_TAG that
                                    ' reads "Searching for shares".
                                    serverNode.Nodes.Add(USER_TAG, "Searching for shares").Tag = USER_TAG
                                    serverNode.Nodes(USER_TAG).ImageKey = USER_TAG
                                    ' bOnlyDomainScan changes only the selected image of new host
                                    ' nodes.
                                    If bOnlyDomainScan Then
                                        serverNode.SelectedImageKey = "greencomputersel"
                                    End If
                                End If
                            Else
                                ATTreeView.Nodes.Add("D" & lval_DomainName & "\" & rc("Host Name").value, rc("Host Name").value, reEnumerate, reEnumerate).Tag = "server"
                            End If
                        Else
                            If ATNod_Root IsNot Nothing Then
                                If ATNod_Root.Nodes.ContainsKey(WK_KEY) = False Then
                                    domainnode = ATNod_Root.Nodes.Add(WK_KEY, WK_TEXT)
                                    domainnode.Tag = WK_KEY
                                End If
                                If ATNod_Root.Nodes(WK_KEY).Nodes.ContainsKey("D" & ATNod_Root.Text & "\" & rc("Host Name").value) = False Then
                                    serverNode = ATNod_Root.Nodes(WK_KEY).Nodes.Add("D" & ATNod_Root.Text & "\" & rc("Host Name").value, rc("Host Name").value, reEnumerate, reEnumerate)
                                    serverNode.Checked = (reEnumerate = "checked")
                                    serverNode.Tag = "server"
                                    serverNode.Nodes.Add(USER_TAG, "Searching for shares").Tag = USER_TAG
                                    serverNode.Nodes(USER_TAG).ImageKey = USER_TAG
                                    If bOnlyDomainScan Then
                                        serverNode.SelectedImageKey = "greencomputersel"
                                    End If
                                End If
                            Else
                                ATTreeView.Nodes.Add("D" & lval_DomainName & "\" & rc("Host Name").value, rc("Host Name").value, reEnumerate, reEnumerate).Tag = "server"
                            End If
                        End If
                        rc.MoveNext()
                    Loop
                End If
            Else
                ' Without root mode, the whole tree is cleared first. An empty result then leaves
                ' just one message node, which has an empty key.
                ATTreeView.Nodes.Clear()
                If rc.EOF Then
                    ATTreeView.Nodes.Add("", "No Servers/Workstations found", "domainerror")
                Else
                    Do While Not rc.EOF
                        strServerType = rc("Server Type").value.ToString
                        ' Hosts are grouped exactly as in root mode when a root node is still
                        ' passed in.
                        If strServerType = DC_KEY Then
                            If ATNod_Root IsNot Nothing Then
                                If ATNod_Root.Nodes.ContainsKey(DC_KEY) = False Then
                                    domainnode = ATNod_Root.Nodes.Add(DC_KEY, DC_TEXT)
                                    domainnode.Tag = DC_KEY
                                End If
                                If ATNod_Root.Nodes(DC_KEY).Nodes.ContainsKey("D" & ATNod_Root.Text & "\" & rc("Host Name").value) = False Then
                                    serverNode = ATNod_Root.Nodes(DC_KEY).Nodes.Add("D" & ATNod_Root.Text & "\" & rc("Host Name").value, rc("Host Name").value, reEnumerate, reEnumerate)
                                    serverNode.Tag = "server"
                                    serverNode.Checked = (reEnumerate = "checked")
                                    serverNode.Nodes.Add(USER_TAG, "Searching for shares").Tag = USER_TAG
                                    serverNode.Nodes(USER_TAG).ImageKey = USER_TAG
                                    If bOnlyDomainScan Then
                                        serverNode.SelectedImageKey = "greencomputersel"
                                    End If
                                End If
                            Else
                                ' With no root node, hosts are added at the top level, with only
                                ' their Tag set: no checked state and no placeholder child.
                                ATTreeView.Nodes.Add("D" & lval_DomainName & "\" & rc("Host Name").value, rc("Host Name").value, reEnumerate, reEnumerate).Tag = "server"
                            End If
                        Else
                            If ATNod_Root IsNot Nothing Then
                                If ATNod_Root.Nodes.ContainsKey(WK_KEY) = False Then
                                    domainnode = ATNod_Root.Nodes.Add(WK_KEY, WK_TEXT)
                                    domainnode.Tag = WK_KEY
                                End If
                                If ATNod_Root.Nodes(WK_KEY).Nodes.ContainsKey("D" & ATNod_Root.Text & "\" & rc("Host Name").value) = False Then
                                    serverNode = ATNod_Root.Nodes(WK_KEY).Nodes.Add("D" & ATNod_Root.Text & "\" & rc("Host Name").value, rc("Host Name").value, reEnumerate, reEnumerate)
                                    serverNode.Tag = "server"
                                    serverNode.Checked = (reEnumerate = "checked")
                                    serverNode.Nodes.Add(USER_TAG, "Searching for shares").Tag = USER_TAG
                                    serverNode.Nodes(USER_TAG).ImageKey = USER_TAG
                                    If bOnlyDomainScan Then
                                        serverNode.SelectedImageKey = "greencomputersel"
                                    End If
                                End If
                            Else
                                ATTreeView.Nodes.Add("D" & lval_DomainName & "\" & rc("Host Name").value, rc("Host Name").value, reEnumerate, reEnumerate).Tag = "server"
                            End If
                        End If
                        rc.MoveNext()
                    Loop
                End If
            End If
' Reached both after a normal run and through Resume from the error handler, so the handles opened
' for the chosen back end are closed either way.
Getout:
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(rc, True)
                CloseConnection(database)
                Exit Function
            Else
                CloseRecordsetEx(rc)
                CloseDBConnectionEx(database)
                ' csvstart and cd are still set here only if the enumeration step did not get as
                ' far as releasing them.
                If csvstart IsNot Nothing Then CloseRecordsetEx(csvstart)
                If cd IsNot Nothing Then CloseDBConnectionEx(cd)
            End If
            Exit Function
' Errors are logged, the result is set to False, and execution resumes at Getout.
GetComputersindomainexErr:
            ' The error number and description are written to the log under the labels "mGlob" and
            ' "GetComputersInDomainexForUsers".
            WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomainexForUsers")
            LoadComputersIntoTree = False
            Resume Getout


        End Function

        ''' <summary>
        ''' This function is to populate Scanprofile1 user accounts
        ''' </summary>
        ''' <param name="ATTreeView">Tree View object</param>
        ''' <param name="ABOnlyDomains">Including Only Domain accounts or not</param>
        ''' <param name="ABWithRoot">Populating tree nodes with or without root node</param>
        ''' <param name="AStr_SelPict">User image key for tree view icon</param>
        ''' <param name="AB_Forced">Construct the tree node everytime or at the first time</param>
        Public Sub FillTreeWithScanProfileUsers(ByRef ATTreeView As TreeView, ByRef ABOnlyDomains As Boolean, Optional ByRef ABWithRoot As Boolean = True, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)
            ' Profile nodes are keyed by profile name under SCANPROFILE_USER_ROOT, and member
            ' nodes are keyed by member name under their profile.
            Dim TNod_Enterprise As New TreeNode, lobj_Node As New TreeNode, lobj_SubNode As TreeNode
            Dim LStr_ScanProfiles As New List(Of String), lstr_profile As String
            Dim lstr_member As String
            Dim LDict_ScanProfileUsers As Dictionary(Of String, List(Of String))

            ' LockWindowUpdate stops the form from redrawing until LockWindowUpdate(0) at the end,
            ' so the nodes appear together.
            Cursor.Current = Cursors.WaitCursor
            ATTreeView.Refresh()
            LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)

            ' The shared Processing flag stays True until the tree has been filled.
            Processing = True

            ' Without AB_Forced, existing nodes are kept and the ContainsKey checks below skip
            ' anything already present.
            If AB_Forced Then ATTreeView.Nodes.Clear()

            ' In root mode, the root node added by AddRootTreeNode is shown bold in the highlight
            ' colour, and it is relabelled "Enterprise" on the frmChooseComputers form.
            If ABWithRoot AndAlso AddRootTreeNode(ATTreeView, GObj_DataHandler.GStr_Resource, TNod_Enterprise, "net") Then
                If ATTreeView.FindForm.Name = "frmChooseComputers" Then
                    TNod_Enterprise.Text = "Enterprise"
                End If
                TNod_Enterprise.ForeColor = SystemColors.Highlight
                TNod_Enterprise.NodeFont = New System.Drawing.Font(Control.DefaultFont, FontStyle.Bold)
                TNod_Enterprise.Text &= String.Empty
            End If

            DomainProfileName = String.Empty
            ' Fetch each account member which is under Scanprofile1 , if no accounts found fill nothing
            If GetSavedAccountProfiles(LStr_ScanProfiles) AndAlso LStr_ScanProfiles.Count > 0 Then
                For Each lstr_profile In LStr_ScanProfiles
                    LDict_ScanProfileUsers = New Dictionary(Of String, List(Of String))
                    ' Only the keys of the filled dictionary are used, each key becoming one
                    ' member node.
                    GetSavedUserAccounts(lstr_profile, LDict_ScanProfileUsers)

                    ' In root mode each profile is read but skipped, so the tree ends up holding
                    ' only the root node.
                    If ABWithRoot Then
                        Continue For
                    Else
                        ' The SCANPROFILE_USER_ROOT node and each profile node are created only
                        ' the first time they are needed.
                        If Not ATTreeView.Nodes.ContainsKey(SCANPROFILE_USER_ROOT) Then ATTreeView.Nodes.Add(SCANPROFILE_USER_ROOT, "Scan Profile (Users/Groups)")
                        If Not ATTreeView.Nodes(SCANPROFILE_USER_ROOT).Nodes.ContainsKey(lstr_profile) Then lobj_Node = ATTreeView.Nodes(SCANPROFILE_USER_ROOT).Nodes.Add(lstr_profile, lstr_profile, AStr_SelPict, AStr_SelPict)
                    End If

                    For Each lstr_member In LDict_ScanProfileUsers.Keys
                        If Not ATTreeView.Nodes(SCANPROFILE_USER_ROOT).Nodes(lstr_profile).Nodes.ContainsKey(lstr_member) Then
                            lobj_SubNode = New TreeNode
                            lobj_SubNode = ATTreeView.Nodes(SCANPROFILE_USER_ROOT).Nodes(lstr_profile).Nodes.Add(lstr_member, lstr_member)
                            ' Member nodes are marked by the SEPERATOR tag and start with the
                            ' "unchecked1" image.
                            lobj_SubNode.Tag = SEPERATOR
                            lobj_SubNode.ImageKey = "unchecked1"
                        End If
                    Next
                Next
            End If
            ' The root is expanded and selected so its children show once the window update lock
            ' is released.
            If ABWithRoot AndAlso TNod_Enterprise IsNot Nothing Then
                TNod_Enterprise.Expand()
                ATTreeView.SelectedNode = TNod_Enterprise
            End If
            Processing = False
            LockWindowUpdate(0)
            Cursor.Current = Cursors.Default
        End Sub

    End Module
End Namespace
