' Fills Windows Forms tree views and tool-strip combo boxes from stored enumeration data.
' BackEndDatabase selects the store: 0 is an MDB file and 1 is SQL Server tables. The domain and
' computer fillers first call HasData; if the store has no rows, they ask ARKWECommon.Utilities to
' collect them, then read an ADO recordset and turn each row into a tree node.
' FillTreeWithDomainsEXWithSeperator locks redraw, optionally adds a root, and delegates to the
' database adapter or the AD manager according to EnumerationMode. Domain nodes may get a
' placeholder child, which GetComputersInDomainForEnterPrise later removes or relabels. The
' profile routines rebuild a combo box that starts with a dummy entry and can then reselect a
' newly created profile.
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports ARKWECommon
Imports NorbeVo

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ' /// <summary>
    ' /// Constant value contains DC key
    ' /// </summary>
    ' /// <remarks></remarks>

    Function GetComputersInDomainForEnterPrise(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True) As Boolean

        ' Any runtime error jumps to L1, which sets the result to False, logs the error and
        ' resumes at L0, so the recordset and connection are closed on both the normal and the
        ' error path.
        On Error GoTo L1

        '------------------------------------------------------------------------------
        ' Function    : GetComputersInDomainForEnterPrise
        ' Inputs      : ATree as TreeView,ANodeDomain as Treenode
        ' Outputs     : Boolean
        ' Procedure   : Gets the computers under the given domain and enterprise
        ' Written on  : 02-Mar-2007
        '------------------------------------------------------------------------------

        Dim Conn As Object = Nothing
        ' Declared as late-bound Object so the same variables can hold the ADODB objects created
        ' for MDB or whatever OpenDBConnectionEx opens for SQL, and one cleanup block handles
        ' both.
        Dim RS As Object = Nothing

        Dim objTreeNode As TreeNode
        Dim strComputerObjectClass As String
        Dim intCounter As Short
        Dim strDomainName As String
        'Sql query for Machine config
        Dim strComputerQuery As String = String.Empty
        Dim LoADCon As Object = Nothing
        Dim LoADRS As Object = Nothing
        Dim LbSucceed As Boolean = False

        Dim BoolTrans_Level As Boolean = False

        ' With a root and a domain node, the domain name is the node's text; otherwise, including
        ' when ABWithRoot is True but ANodeDomain is Nothing, AStr_DomainName is used. For
        ' example, a node with text CORP leads to the filter DomainName='CORP'.
        If ABWithRoot = True And Not ANodeDomain Is Nothing Then
            strDomainName = ANodeDomain.Text
        Else
            strDomainName = AStr_DomainName
        End If

        ' The result is set to True before any database work. Errors are logged, cleanup still
        ' runs, and the caller then sees False.
        GetComputersInDomainForEnterPrise = True
        ' Mode 0 uses the MDB query constant and mode 1 builds the SQL table name from the
        ' GetSQLTablesName prefix; any other value leaves the query empty.
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then 'MDB
            strComputerQuery = ARKWE_MDB_COMPUTER_QUERY
        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
            strComputerQuery = "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
        End If

        ' Doubling single quotes keeps the name inside the SQL literal, so O'Neil becomes
        ' 'O''Neil'.
        Dim lsSql As String = strComputerQuery & " where DomainName='" & Replace(strDomainName, "'", "''") & "'"

        ' HasData is given the MDB path in mode 0 and the SQL database name otherwise. When it
        ' reports no rows for this domain, GetComputersInDomain is asked to collect the domain's
        ' computers before the read below.
        If Not HasData(lsSql, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True), ARKWECommon.ADConnectionManager.GetSQLDBName())) Then
            ARKWECommon.Utilities.GetComputersInDomain(strDomainName, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True))
        End If

        ' MDB mode opens a forward-only, read-only, client-side recordset. SQL mode opens the
        ' recordset only after OpenDBConnectionEx succeeds; otherwise RS stays Nothing, the EOF
        ' test below raises an error, and control passes to L1.
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then 'MDB
            Conn = CreateObject("ADODB.Connection")
            RS = CreateObject("ADODB.Recordset")
            ARKWECommon.mGlob.OpenConnection(Conn, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True))
            ARKWECommon.mGlob.OpenRecordSet(RS, "Select * from tblServers where DomainName='" & Replace(strDomainName, "'", "''") & "'", Conn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
            If OpenDBConnectionEx(Conn, ARKWECommon.ADConnectionManager.GetSQLDBName()) Then
                ARKWECommon.mGlob.OpenRecordsetEx(Conn, RS, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'")
            End If
        End If

        intCounter = 0
        ' With a root and a domain node, computers are added under that node; otherwise the whole
        ' tree is cleared and computers become top-level nodes.
        If ABWithRoot = True And Not ANodeDomain Is Nothing Then

            ' An empty result does not remove the existing first child of the domain node; it
            ' relabels it as a message and gives it and the domain error images. This step expects
            ' the domain node to already have a child, because otherwise FirstNode is Nothing and
            ' the error handler runs.
            If RS.EOF = True Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            Else
                ' When rows exist, the first child is removed before the computer nodes are added,
                ' so a single placeholder created earlier is replaced by the real list.
                ANodeDomain.Nodes(0).Remove()
                While RS.EOF = False
                    strComputerObjectClass = RS("Server Type").value.ToString()
                    ' The key is "D", the domain node text, a backslash and the host name, so
                    ' domain CORP with host SRV1 gives "DCORP\SRV1". The host name is the visible
                    ' text, and AStr_SelPict serves as both the normal and the selected image.
                    objTreeNode = ANodeDomain.Nodes.Add("D" & ANodeDomain.Text & "\" & RS("Host Name").value, RS("Host Name").value, AStr_SelPict, AStr_SelPict)

                    ' Tag keeps the raw server type only when it equals DC_KEY; every other type
                    ' is tagged "server", so code that reads Tag can tell just these two cases
                    ' apart.
                    If strComputerObjectClass = DC_KEY Then
                        objTreeNode.Tag = strComputerObjectClass
                    Else
                        objTreeNode.Tag = "server"
                    End If
                    ' Only when requested does the selected image switch to "greencomputersel";
                    ' otherwise the node keeps AStr_SelPict for selection as well.
                    If ABWithSelectedPicture = True Then
                        objTreeNode.SelectedImageKey = "greencomputersel"
                    End If
                    RS.MoveNext()
                End While
            End If
        Else
            ' Without a domain node to hang children on, the tree is emptied and the computers, or
            ' the single message node, become its whole content.
            ATree.Nodes.Clear()
            If RS.EOF = True Then
                ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
            Else
                While RS.EOF = False
                    strComputerObjectClass = RS("Server Type").value.ToString()
                    ' Same key shape as the rooted branch, but the domain part comes from
                    ' strDomainName, which here was taken from AStr_DomainName.
                    objTreeNode = ATree.Nodes.Add("D" & strDomainName & "\" & RS("Host Name").Value, RS("Host Name").Value, AStr_SelPict, AStr_SelPict)
                    If strComputerObjectClass = DC_KEY Then
                        objTreeNode.Tag = strComputerObjectClass
                    Else
                        objTreeNode.Tag = "server"
                    End If
                    If ABWithSelectedPicture = True Then
                        objTreeNode.SelectedImageKey = "greencomputersel"
                    End If
                    RS.MoveNext()
                End While
            End If
        End If

' L0 is reached both after a normal run and through Resume L0, and it picks the close helpers that
' match the back end chosen above.
L0:     If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then 'MDB
            ARKWECommon.mGlob.CloseRecordset(RS, True)
            ARKWECommon.mGlob.CloseConnection(Conn)
        Else
            CloseRecordsetEx(RS)
            CloseDBConnectionEx(Conn)
        End If

        Exit Function


' The result is switched to False only here, so any error raised after the early True assignment
' reaches the caller as failure.
L1:     GetComputersInDomainForEnterPrise = False
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomainForEnterprise")
        Resume L0

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Procedure   : GetComputerDomainNameUserNamePasswordList
    ' Inputs      : ServerName(As String), Handle(As Integer), strDomainName(As String)
    ' Outputs     : DomainUserNameandPasswordInfo
    ' Procedure   : Get computer username,password, Enterprise and domain name
    ' Written on  : 22-JAN-2008
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Function GetComputerDomainNameUserNamePasswordList(ByVal ServerName As String, ByVal Handle As Integer, ByVal strDomainName As String) As DomainUserNameandPasswordInfo

        Dim strSQl As String = String.Empty
        Dim strServerType As String = String.Empty
        ' The result object is created before the Try, so the caller receives a non-Nothing object
        ' even when the credential lookup throws. In that case only ServerName and DomainName may
        ' be filled.
        GetComputerDomainNameUserNamePasswordList = New DomainUserNameandPasswordInfo

        Try
            GetComputerDomainNameUserNamePasswordList.ServerName = ServerName
            GetComputerDomainNameUserNamePasswordList.DomainName = strDomainName
            ' The domain name already stored on the result is the key for the credential lookup.
            ' If the callee takes UserName and Password ByRef, VB copies the values it sets back
            ' into these properties after the call returns.
            ARKWECommon.ADConnectionManager.GetUserNamePasswordForDomain(GetComputerDomainNameUserNamePasswordList.DomainName, GetComputerDomainNameUserNamePasswordList.UserName, GetComputerDomainNameUserNamePasswordList.Password)
        Catch ex As Exception
            ' Errors are only logged; the partly filled object is still returned through the
            ' function name.
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "GetComputerDomainNameUserNamePasswordList")
        End Try
    End Function


    Sub LoadSavedAccountProfilesToolStrip(ByRef objComboBox As ToolStripComboBox)

        '' *******************************************************************************
        '' Procedure	:	LoadSavedAccountProfiles
        '' Written On	:	22 NOV 2007
        '' Function		:	Adding profile name to combo box from xml file where it is stored
        '' Inputs		:	
        '' Outputs		:	
        '' *******************************************************************************
        Dim objAllSavedAccounts As List(Of String) = New List(Of String)
        Dim Loop_Renamed As Integer = 0
        Dim lngCount As Long = 0

        ' The wait cursor is shown while the list is rebuilt and is restored in Finally, even if
        ' loading throws.
        Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
        Try
            'Add a dummy item
            objComboBox.Items.Clear()
            ' The first entry is a ListBoxItem with value -1, while saved profiles are added below
            ' as plain strings. Code that reads SelectedItem therefore receives either type.
            objComboBox.Items.Add(New ListBoxItem("--Select a Profile--", -1))
            ' Profiles are appended only when GetSavedAccountProfiles reports success and returns
            ' at least one name; otherwise the combo holds just the dummy entry.
            If GetSavedAccountProfiles(objAllSavedAccounts) Then

                If objAllSavedAccounts.Count > 0 Then
                    For Each AccountProfile As String In objAllSavedAccounts
                        objComboBox.Items.Add(AccountProfile)
                    Next
                End If
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "LoadSavedAccountProfiles")
        Finally
            ' Index 0 is the dummy entry, so each reload ends with the "--Select a Profile--" item
            ' selected whenever the combo has any items.
            If objComboBox.Items.Count > 0 Then objComboBox.SelectedIndex = 0
            Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Creates a profile through UserProfile, rebuilds the combo, and then selects the new profile
    ''' by its exact name. Because the reload selects the dummy entry first, the combo stays on the
    ''' dummy if no name comes back or no item matches.
    ''' </summary>
    Sub CreateAccountProfileToolStrip(ByVal objCombo As ToolStripComboBox)

        '' *******************************************************************************
        '' Procedure	:	CreateAccountProfile
        '' Written On	:	5 OCT 2007
        '' Function		:	Creates account profile for the user
        '' Inputs		:	
        '' Outputs		:	
        '' *******************************************************************************
        Dim bSuccess As Boolean = False
        Dim AttemtObj As UserProfile
        Dim strLastAddedProfile As String = String.Empty
        Dim lngIndex As Long
        Try

            AttemtObj = New UserProfile
            ' The profile object receives the application folder and the error-log path before
            ' CreateNewAccountProfile runs.
            AttemtObj.AppPath = ARKWECommon.mGlob.CurrentPath("", False)
            '-- in case of web application e.g Admin Report kit

            AttemtObj.ErrorLogFileName = ARKWECommon.mGlob.CurrentPath("ARKWEErrorLog.Log", True)

            ' This call must run before the reload so the rebuilt list already contains the new
            ' profile, whose name comes back through strLastAddedProfile.
            AttemtObj.CreateNewAccountProfile(strLastAddedProfile)
            AttemtObj = Nothing
            LoadSavedAccountProfilesToolStrip(objCombo)
            If objCombo.Items.Count > 0 Then
                If Not String.IsNullOrEmpty(strLastAddedProfile) Then

                    ' FindStringExact returns -1 when no item matches, so the index is assigned
                    ' only when it is 0 or more.
                    lngIndex = objCombo.FindStringExact(strLastAddedProfile)
                    If lngIndex >= 0 Then objCombo.SelectedIndex = lngIndex
                End If

            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "CreateAccountProfile")
        End Try

    End Sub


    ''' <summary>
    ''' Fills a tree with the enterprise's domains. The method sets up the wait cursor, the redraw
    ''' lock and the image list, optionally adds a root, lets the source chosen by EnumerationMode
    ''' add the domains, and then expands and selects the root.
    ''' </summary>
    Sub FillTreeWithDomainsEXWithSeperator(ByRef ATTreeView As TreeView, ByRef ABOnlyDomains As Boolean, Optional ByRef ABWithRoot As Boolean = True, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)

        '------------------------------------------------------------------------------
        ' Sub         : FillTreeWithDomainsEX
        ' Inputs      : ATTreeView as TreeView,ABOnlyDomains as Boolean
        ' Outputs     : None
        ' Procedure   : This Sub routine gets the domains in the Enterprise
        ' Written on  : 02-Mar-2007
        '------------------------------------------------------------------------------

        Dim objRootNode As TreeNode = Nothing

        ' The wait cursor, the redraw lock and the Processing flag set here are undone at the end
        ' of the sub, after the domains have been added.
        Cursor.Current = Cursors.WaitCursor

        ATTreeView.Refresh()

        ' LockWindowUpdate suppresses painting of the form while many nodes are added; passing 0
        ' at the end releases the lock.
        LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
        ' Shared module flag that stays True for as long as the tree is being filled.
        Processing = True
        ' A forced fill starts from an empty tree; the database adapter also empties the domain
        ' and server tables in this case, so the data is collected again.
        If AB_Forced = True Then
            ATTreeView.Nodes.Clear()
        End If
        ' The 16-by-16 image list must be set before nodes are added so image keys such as "dots",
        ' "torch" and "domainerror" resolve.
        ATTreeView.ImageList = frmImageList.img16by16

        If ABWithRoot = True Then
            ' AddRootTreeNode returns the new root through objRootNode. On frmChooseComputers the
            ' root text is replaced with "Enterprise", and in every case the root is drawn bold in
            ' the highlight colour with trailing spaces appended.
            If AddRootTreeNode(ATTreeView, MainModule.GObj_DataHandler.GStr_Resource, objRootNode, "net") = True Then
                If ATTreeView.FindForm.Name = "frmChooseComputers" Then
                    objRootNode.Text = "Enterprise"
                End If
                objRootNode.ForeColor = SystemColors.Highlight
                objRootNode.NodeFont = New Font(Control.DefaultFont, FontStyle.Bold)
                objRootNode.Text = objRootNode.Text & "                 "
            End If
        End If

        ' EnumerationMode 0 reads domains from the database through the adapter below; 1 delegates
        ' to the AD connection manager; any other value adds no domains.
        If ARKWECommon.ADConnectionManager.EnumerationMode = 0 Then
            GetDomainsEXWithSeperatorForEnterpriseAdapter(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
        ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = 1 Then
            ARKWECommon.ADConnectionManager.GetADDomainsEXWithSeperator(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
        End If

        ' The root is expanded and selected only when AddRootTreeNode actually produced one.
        If ABWithRoot = True Then
            If Not objRootNode Is Nothing Then
                objRootNode.Expand()
                ATTreeView.SelectedNode = objRootNode
            End If
        End If

        Processing = False
        LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub

    '------------------------------------------------------------------------------
    ' Function    : GetDomainsEXWithSeperatorForEnterpriseAdapter
    ' Inputs      : ATTreeView as TreeView,ABOnlyDomains as Boolean
    ' Outputs     : Boolean
    ' Procedure   : Adds the domains from the database under a "Domains" node
    '------------------------------------------------------------------------------
    Private Function GetDomainsEXWithSeperatorForEnterpriseAdapter(ByRef ATTreeView As TreeView, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef AB_Forced As Boolean) As Boolean

        ' Errors are logged at L1 and execution resumes at L0 for cleanup. The function result
        ' stays True in every case because no path sets it to False.
        On Error GoTo L1

        Dim Conn As Object
        Dim RS As Object
        ' Both nodes start as detached objects, so the Expand call after the loop never works on
        ' Nothing, even when no group node is created on this call.
        Dim objDomainNode As TreeNode = New TreeNode
        Dim objSlashNode As TreeNode = New TreeNode
        Dim strDomainQuery As String = String.Empty
        Dim LoADCon As Object = Nothing
        Dim LoADRS As Object = Nothing
        Dim bConnected As Boolean = False
        Dim bRecordsetOpened As Boolean = False

        GetDomainsEXWithSeperatorForEnterpriseAdapter = True

        ' A forced refresh empties both the domain and the server tables. The HasData check below
        ' then finds no rows and asks for a new domain list, and later computer lookups also find
        ' no stored rows.
        If AB_Forced Then
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then 'MDB
                Zap("tblDomains", ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True), "")
                Zap("tblServers", ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True), "")
                strDomainQuery = ARKWE_MDB_DOMAIN_QUERY
            ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
                ZapSQLTable("[" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", ARKWECommon.ADConnectionManager.GetSQLDBName(), "")
                ZapSQLTable("[" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", ARKWECommon.ADConnectionManager.GetSQLDBName(), "")
                strDomainQuery = "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
            End If
        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then 'MDB
            strDomainQuery = ARKWE_MDB_DOMAIN_QUERY
        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
            strDomainQuery = "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
        End If

        ' The SQL database name is used in mode 1 and the MDB path otherwise. When the domain
        ' table is empty, GetDomainList collects the domains, and TreeLastRefreshed is stamped
        ' only for callers that pass the "greencomputer" image.
        If Not HasData(strDomainQuery, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 1, ARKWECommon.ADConnectionManager.GetSQLDBName(), ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True))) Then
            If AStr_SelPict = "greencomputer" Then
                TreeLastRefreshed = Now
            End If
            ARKWECommon.Utilities.GetDomainList(ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True))
        End If

        Conn = CreateObject("ADODB.Connection")
        RS = CreateObject("ADODB.Recordset")
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then 'MDB
            Conn = CreateObject("ADODB.Connection")
            RS = CreateObject("ADODB.Recordset")
            ' bConnected and bRecordsetOpened gate the loop, so a failure to open produces no
            ' domain nodes instead of raising an error on RS.
            bConnected = ARKWECommon.mGlob.OpenConnection(Conn, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True))
            If bConnected Then
                bRecordsetOpened = ARKWECommon.mGlob.OpenRecordSet(RS, ARKWE_MDB_DOMAIN_QUERY, Conn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
            End If
        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
            ' In SQL mode the connection targets the database that SingleSQLDbName returns for
            ' "DomainList".
            bConnected = OpenDBConnectionEx(Conn, MainModule.GObj_DataHandler.SingleSQLDbName("DomainList"))
            bConnected = OpenDBConnectionEx(Conn, MainModule.GObj_DataHandler.SingleSQLDbName("DomainList"))
            If bConnected Then
                bRecordsetOpened = ARKWECommon.mGlob.OpenRecordsetEx(Conn, RS, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]")
            End If
        End If

        If bConnected Then
            If bRecordsetOpened Then
                While Not RS.EOF
                    ' The lookup key is the domain name, prefixed with "D" when computers are
                    ' wanted and the form is frmChooseComputers. For example, CORP becomes
                    ' "DCORP", which matches the Name given to such nodes after the first fill.
                    Dim strKey As String = CStr(RS("DomainName").Value)
                    If Not ABOnlyDomains AndAlso ATTreeView.FindForm.Name = "frmChooseComputers" Then strKey = "D" & strKey
                    If ABWithRoot Then
                        If ABWithRoot Then
                            ' The "Domains" group node is created once under the root with the
                            ' fixed key "Slash", and it is drawn bold with the "dots" image.
                            If Not ATTreeView.Nodes(0).Nodes.ContainsKey("Slash") Then
                                objSlashNode = ATTreeView.Nodes(0).Nodes.Add("Slash", "Domains", AStr_SelPict, AStr_SelPict)
                                objSlashNode.ImageKey = "dots"
                                objSlashNode.SelectedImageKey = "dots"
                                objSlashNode.NodeFont = New Font("Tahoma", 8, FontStyle.Bold)
                                objSlashNode.Text = objSlashNode.Text & ""
                            End If
                            ' Domain nodes go directly under the root, as siblings of the group
                            ' node. A new node gets the plain domain name as its key; for example,
                            ' "CORP" is later renamed "DCORP" on frmChooseComputers, so a later
                            ' unforced fill finds it by strKey and reuses it instead of adding a
                            ' duplicate.
                            If Not ATTreeView.Nodes(0).Nodes.ContainsKey(strKey) Then
                                objDomainNode = ATTreeView.Nodes(0).Nodes.Add(RS("DomainName").Value, RS("DomainName").Value, AStr_SelPict, AStr_SelPict)
                            Else
                                objDomainNode = ATTreeView.Nodes(0).Nodes(strKey)
                            End If
                        Else
                            If Not ATTreeView.Nodes.ContainsKey("Slash") Then
                                objSlashNode = ATTreeView.Nodes.Add("Slash", "Domains", AStr_SelPict, AStr_SelPict)
                                objSlashNode.ImageKey = "dots"
                                objSlashNode.SelectedImageKey = "dots"
                                objSlashNode.NodeFont = New Font("Tahoma", 8, FontStyle.Bold)
                                objSlashNode.Text = objSlashNode.Text & ""
                            End If
                            If Not ATTreeView.Nodes("Slash").Nodes.ContainsKey(RS("DomainName").Value) Then
                                objDomainNode = ATTreeView.Nodes("Slash").Nodes.Add("", RS("DomainName").Value, AStr_SelPict, AStr_SelPict)
                            End If
                        End If
                    Else
                        ' Without a root, the group node sits at the top level and the domains
                        ' become its children. The same look-up-or-add rule prevents duplicates
                        ' when the tree is filled again without clearing.
                        If Not ATTreeView.Nodes.ContainsKey("Slash") Then
                            objSlashNode = ATTreeView.Nodes.Add("Slash", "Domains", AStr_SelPict, AStr_SelPict)
                            objSlashNode.ImageKey = "dots"
                            objSlashNode.SelectedImageKey = "dots"
                            objSlashNode.NodeFont = New Font("Tahoma", 8, FontStyle.Bold)
                            objSlashNode.Text = objSlashNode.Text & ""
                        End If
                        If Not ATTreeView.Nodes("Slash").Nodes.ContainsKey(strKey) Then
                            objDomainNode = ATTreeView.Nodes("Slash").Nodes.Add(RS("DomainName").Value, RS("DomainName").Value, AStr_SelPict, AStr_SelPict)
                        Else
                            objDomainNode = ATTreeView.Nodes("Slash").Nodes(strKey)
                        End If
                    End If
                    ' Unless only domains are wanted, each domain gets one "Searching
                    ' computers..." child, which is not added twice on a refill. On
                    ' frmChooseComputers the node Name gets the "D" prefix used by the computer
                    ' keys.
                    If Not ABOnlyDomains Then
                        If Not objDomainNode.Nodes.ContainsKey("Searching computers...") Then
                            objDomainNode.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                        End If
                        If ATTreeView.FindForm.Name = "frmChooseComputers" Then
                            objDomainNode.Name = "D" & objDomainNode.Text
                        End If
                    Else
                        ' When only domains are shown, Name equals the visible text, matching the
                        ' unprefixed strKey used for lookups.
                        objDomainNode.Name = objDomainNode.Text
                    End If
                    RS.MoveNext()
                End While
            End If
        End If
        objSlashNode.Expand()

' Cleanup runs after the loop and after any logged error, using the close helpers that match the
' back end.
L0:     If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then 'MDB
            ARKWECommon.mGlob.CloseRecordset(RS, True)
            ARKWECommon.mGlob.CloseConnection(Conn)
        Else
            CloseRecordsetEx(RS)
            CloseDBConnectionEx(Conn)
        End If

        Exit Function

L1:     ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainsEXWithSeperator")
        Resume L0

    End Function


    ''' <summary>
    ''' Shows the tip
    ''' </summary>
    ''' <param name="infotip"></param>
    ''' <param name="Control"></param>
    ''' <param name="cbo"></param>
    ''' <remarks></remarks>
    Public Sub ShowTipForComputerProfile(ByVal infotip As ToolTip, ByRef Control As IWin32Window, ByRef cbo As ComboBox)
        ' *******************************************************************************
        ' Procedure : ShowTipForComputerProfile
        ' Inputs    : -
        ' Outputs   : -
        ' Procedure : Show tip for Computer profile combobox
        ' Written on: 03-March-2010
        ' *******************************************************************************

        ShowTip(infotip, "To create/edit/delete a Scan Profile, click Scan Profiles Manager in the application toolbar.", Control, "Admin Report Kit for Windows Enterprise", ToolTipIcon.Info)
        ' Shows a fixed informational balloon through ShowTip, anchored at Control with an info
        ' icon, that points the user to the scan profile manager on the toolbar.
        ShowTip(infotip, "To create/edit/delete a Scan Profile, click Scan Profiles Manager in the application toolbar.", Control, "Admin Report Kit for Windows Enterprise", ToolTipIcon.Info)


    End Sub


    ''' <summary>
    ''' Shows the tip
    ''' </summary>
    ''' <param name="infotip"></param>
    ''' <param name="Control"></param>
    ''' <param name="cbo"></param>
    ''' <remarks></remarks>
    Public Sub ShowTipForUserProfile(ByVal infotip As ToolTip, ByRef Control As IWin32Window, ByRef cbo As ComboBox)
        ' *******************************************************************************
        ' Procedure : ShowTipForUserProfile
        ' Inputs    : -
        ' Outputs   : -
        ' Procedure : Show tip for User profile combobox
        ' Written on: 03-March-2010
        ' *******************************************************************************

        ShowTip(infotip, "To create/edit/delete a Scan Profile, click Scan Profiles Manager in the application toolbar.", Control, "Admin Report Kit for Windows Enterprise", ToolTipIcon.Info)
        ' Shows the same fixed balloon text, title and info icon through ShowTip for the user
        ' profile combo box, anchored at Control.
        ShowTip(infotip, "To create/edit/delete a Scan Profile, click Scan Profiles Manager in the application toolbar.", Control, "Admin Report Kit for Windows Enterprise", ToolTipIcon.Info)

    End Sub

End Module
End Namespace
