' Builds the domain branch of a WinForms TreeView used to pick computers whose shares will be
' listed. It also writes the database settings file that those lookups depend on. SetConfigOptions
' checks or creates SQLServerDetails.xml in the Settings folder, using the connection manager's
' current state. FillTreeWithComputersEXForShares is the entry point for a domain node: depending
' on the enumeration mode it either hands off to PopulateComputerNodes or runs an enumeration with
' binding credentials, then calls AddNodesForShares. AddNodesForShares reads the stored server
' rows for the domain from the MDB list or the SQL backend and turns them into domain-controller
' and workstation nodes. Both tree methods expect the domain node to carry a first child that is
' either removed or relabelled as the error entry.
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Data
Imports OleDb
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices


Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Chooses which database name to write. When the settings file is missing, the call is built
    ''' around MDB_DATABASE and strdatabase is ignored; when the file exists, strdatabase is passed
    ''' instead. The remaining arguments are read from the connection manager at call time: Windows
    ''' authentication as a Boolean, server and user names, enumeration mode, and whether SQL
    ''' database creation is set to multiple databases.
    ''' </summary>
    Public Sub SetConfigOptions(ByVal strdatabase As String)
        ' Any error jumps to the handler below, which logs it under this method's name and returns
        ' without rethrowing, so the caller cannot tell whether the settings were written.
        On Error GoTo Err_Handler
        ' The same combined path is rebuilt in each branch, so a change to the file name or folder
        ' must be made in all three places.
        If Not File.Exists(System.IO.Path.Combine(ARKWECommon.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml")) Then
            ARKWECommon.mGlob.CheckandCreateDatabaseSettings(System.IO.Path.Combine(ARKWECommon.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), MDB_DATABASE, IIf(ARKWECommon.ADConnectionManager.CurrentAuthMode = ARKWECommon.mGlob.AuthenticationMode.WindowsAuthentication, True, False), ARKWECommon.ADConnectionManager.SQLServerName, ARKWECommon.ADConnectionManager.SQLServerUserName, ARKWECommon.ADConnectionManager.EnumerationMode, ARKWECommon.ADConnectionManager.SQLDatabaseCreation = ARKWECommon.mGlob.SQLDatabaseCreation.MultipleDB)
        Else
            ARKWECommon.mGlob.CheckandCreateDatabaseSettings(System.IO.Path.Combine(ARKWECommon.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), strdatabase, IIf(ARKWECommon.ADConnectionManager.CurrentAuthMode = ARKWECommon.mGlob.AuthenticationMode.WindowsAuthentication, True, False), ARKWECommon.ADConnectionManager.SQLServerName, ARKWECommon.ADConnectionManager.SQLServerUserName, ARKWECommon.ADConnectionManager.EnumerationMode, ARKWECommon.ADConnectionManager.SQLDatabaseCreation = ARKWECommon.mGlob.SQLDatabaseCreation.MultipleDB)
        End If
        ' Without this exit, the success path would fall into the handler and log an error from an
        ' empty Err object.
        Exit Sub
Err_Handler:
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "SetConfigOptions")
    End Sub

    '//////////////added to fill TreeView with Shares
    Public Sub FillTreeWithComputersEXForShares(ByRef ATTreeView As TreeView, ByRef ANodeDomain As TreeNode, ByRef isWorkGroup As Boolean, Optional ByRef ABWithSelectedPicture As Boolean = True, Optional ByRef AStr_SelPict As String = "greencomputer", Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        '/////////////this function is used only in shares part to display only the group icon/
        '///////////there is no need of the computer/servers in the group/
        Dim blneror As Boolean
        Dim sGroupname As String
        Dim stext As String
        Dim blnProcessing As Boolean

        '////////////////////////body of the function////////////////
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ATTreeView.Refresh()

        ' Freezes painting of the whole owning form while nodes are added. The Finally block
        ' undoes it with LockWindowUpdate(0), so every exit path releases it, including one taken
        ' by an exception; this API locks only one window at a time.
        LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
        Try
        blnProcessing = True
        ' The shared Processing flag stays True for the whole run and is cleared only in the
        ' Finally block.
        Processing = True
        Dim blnOK As Boolean
        blnOK = False

        ' EnumerationMode selects the source. 0 hands all the work to PopulateComputerNodes, 1 may
        ' run a live enumeration before reading stored rows, and any other value only reads rows
        ' already stored for the domain.
        If ARKWECommon.ADConnectionManager.EnumerationMode = 0 Then
            PopulateComputerNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
        ElseIf ARKWECommon.ADConnectionManager.EnumerationMode = 1 Then
            '///////get the groups from the domain and finally add the group icon with out the computers in the group///
            sGroupname = String.Empty
            ' With a root node the domain name is the node's text, otherwise the caller's
            ' AStr_DomainName; a node labelled CORP yields CORP whatever AStr_DomainName holds.
            If ABWithRoot And Not ANodeDomain Is Nothing Then
                sGroupname = ANodeDomain.Text
            Else
                sGroupname = AStr_DomainName
            End If

            stext = sGroupname
            blnProcessing = False
            ' The True branch asks for credentials and enumerates. The False branch skips
            ' enumeration, calls Zap for the domain and then reads the stored rows.
            If ARKWECommon.ADConnectionManager.GetBindingOptions(stext, blnProcessing, Nothing) Then
                ' Stored enumeration credentials are emptied before GetBindingCredentials so
                ' values from an earlier domain are not carried over. blnOK is reset because that
                ' call reports through it, and the result becomes IsLocalBinding.
                ARKWECommon.ADConnectionManager.ServerEnumUserName = String.Empty
                ARKWECommon.ADConnectionManager.ServerEnumPassword = String.Empty
                blnOK = False
                ' If these are empty, get from user
                ARKWECommon.ADConnectionManager.GetBindingCredentials(stext, ARKWECommon.ADConnectionManager.ServerEnumUserName, ARKWECommon.ADConnectionManager.ServerEnumPassword, blnOK)
                ' Execute the Server enum stuff checking for only the selected computer
                ARKWECommon.ADConnectionManager.IsLocalBinding = blnOK
                ' Receives the tree, domain node and display options and reports failure through
                ' blneror, which picks the branch below.
                ARKWECommon.ADConnectionManager.ShowStatusEnumeration1("enumerateex", ARKWECommon.ADConnectionManager.ServerEnumUserName, ARKWECommon.ADConnectionManager.ServerEnumPassword, ARKWECommon.ADConnectionManager.IsLocalBinding, ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, sGroupname, ABWithRoot, blneror)

                ' On failure the first child of the domain node is removed and isWorkGroup, passed
                ' ByRef, is set True for the caller; no stored rows are read on this path. The
                ' node must have a child here, or Item(0) throws out of the method after Finally
                ' runs.
                If blneror Then
                    ANodeDomain.Nodes.Item(0).Remove()
                    isWorkGroup = True
                Else
                    AddNodesForShares(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                End If

            Else
                ' The filter is DomainName= followed by the domain name passed through Quotes,
                ' applied to tblADServers in ARKMain.lst under the current path.
                Zap("tblADServers", ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(sGroupname))
                AddNodesForShares(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                ' AddNodesForShares sets the domain node's ImageKey to domainerror when it finds
                ' no rows for a rooted domain, and it leaves the first child in place on that
                ' path. This check relabels that child as the empty entry.
                If Not ANodeDomain Is Nothing AndAlso ANodeDomain.ImageKey = "domainerror" Then
                    ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                    ANodeDomain.ImageKey = "domainerror"
                    ANodeDomain.FirstNode.ImageKey = "computererror"
                    ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                End If
            End If
        Else

            ' Modes other than 0 and 1 read only the stored rows, with the same empty-domain
            ' relabelling.
            AddNodesForShares(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            If Not ANodeDomain Is Nothing AndAlso ANodeDomain.ImageKey = "domainerror" Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            End If
        End If
        Finally
        ' Runs on every exit: it re-enables the owning form, clears both processing flags,
        ' releases the redraw lock and restores the cursor.
        ATTreeView.FindForm.Enabled = True
        Processing = False
        blnProcessing = False
        LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Reads the stored server rows for one domain into the tree. With a root (ABWithRoot set and
    ''' ANodeDomain not Nothing), rows become children of a domain-controller group or a workstation
    ''' group under the domain node. Without one, the tree is cleared and hosts are added flat at
    ''' its root. The ByRef parameters are read but never assigned.
    ''' </summary>
    Public Sub AddNodesForShares(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode, ByRef ABWithSelectedPicture As Boolean, _
                             ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", _
                             Optional ByRef ABWithRoot As Boolean = True)
        ' Late-bound Objects let the same variables hold ADODB objects for MDB or whatever the Ex
        ' helpers return for SQL; members such as rs.EOF resolve at run time.
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim ntmp As TreeNode
        Dim plcnt As Short
        Dim txt As String
        Dim strDomain As String
        Dim blnAvailable As Boolean
        Dim blnOK As Boolean
        Dim stext As String
        Dim blnProcessing As Boolean

        stext = String.Empty
        blnOK = False
        blnProcessing = False
        Try
            If ABWithRoot And Not ANodeDomain Is Nothing Then
                strDomain = ANodeDomain.Text
            Else
                strDomain = AStr_DomainName
            End If
            ' The backend is rechecked at each open, query and close, so MDB objects are handled
            ' only by the mGlob helpers and SQL objects only by the Ex helpers.
            If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                ' For MDB, ADODB objects are created through COM, and the connection opens
                ' ARKMain.lst from the current path.
                cn = CreateObject("ADODB.Connection")
                rs = CreateObject("ADODB.Recordset")
                blnOK = ARKWECommon.mGlob.OpenConnection(cn, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True))
            Else
                blnOK = OpenDBConnectionEx(cn, ARKWECommon.ADConnectionManager.GetSQLDBName())
            End If
            If blnOK Then
                If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ' Single quotes in the domain are doubled before it goes into the literal;
                    ' CO'RP becomes 'CO''RP'. The recordset is forward-only and read-only, which
                    ' fits the single pass below.
                    blnAvailable = ARKWECommon.mGlob.OpenRecordSet(rs, "Select distinct * from tblADServers where DomainName='" & Replace(strDomain, "'", "''") & "'", cn, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
                Else
                    ' The table name is the GetSQLTablesName prefix followed by
                    ' MainDBtblADServers, in brackets; with prefix X the query reads
                    ' [XMainDBtblADServers].
                    blnAvailable = ARKWECommon.mGlob.OpenRecordsetEx(cn, rs, "Select distinct * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(strDomain, "'", "''") & "'")
                End If
                ' If the query cannot be opened, nothing is added and the tree stays as it was;
                ' the connection is still closed below.
                If blnAvailable Then
                    plcnt = 0
                    If ABWithRoot And Not ANodeDomain Is Nothing Then
                        ' An empty result keeps the existing first child and relabels it as the
                        ' error entry, and the domain node gets the domainerror image that the
                        ' caller tests afterwards. FirstNode must exist here.
                        If rs.EOF Then
                            ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                            ANodeDomain.ImageKey = "domainerror"
                            ANodeDomain.FirstNode.ImageKey = "computererror"
                            ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                        Else
                            ' Otherwise the placeholder child is removed first, so only the DC and
                            ' workstation groups end up under the domain node.
                            ANodeDomain.Nodes.Item(0).Remove()
                            While Not rs.EOF
                                txt = rs("Server Type").value.ToString
                                ' Rows whose Server Type equals DC_KEY go to the DC_KEY group.
                                ' Every other value, including an empty one, goes to the WK_KEY
                                ' group.
                                If txt = DC_KEY Then
                                    '////////////////////adding the domain controllers under the DC/
                                    If Not ANodeDomain Is Nothing Then
                                        ' The group node is created on the first matching row and
                                        ' reused for later rows; its Tag equals its key.
                                        If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                            ntmp = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            ntmp.Tag = DC_KEY
                                        End If
                                        ' Computer keys are D, the domain node text, a backslash
                                        ' and the host name; domain CORP with host SRV1 gives
                                        ' DCORP\SRV1. DISTINCT works on whole rows, so one host
                                        ' can still come back in several rows, and ContainsKey
                                        ' adds it only once per group.
                                        If Not ANodeDomain Is Nothing And Not ANodeDomain.Nodes.Item(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & rs("Host Name").value) Then
                                            ntmp = ANodeDomain.Nodes.Item(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            ntmp.Tag = "server"
                                            ' Each new computer gets one SHARE_TAG child labelled
                                            ' Searching for shares, so the TreeView draws an
                                            ' expand glyph before any share is known.
                                            If Not ntmp.Nodes.ContainsKey(SHARE_TAG) Then
                                                ntmp.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                                ntmp.Nodes.Item(SHARE_TAG).ImageKey = SHARE_TAG
                                            End If
                                            ' The selected image switches to greencomputersel only
                                            ' when ABWithSelectedPicture is set; otherwise both
                                            ' images stay AStr_SelPict.
                                            If ABWithSelectedPicture Then
                                                ntmp.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ntmp = ATree.Nodes.Add("D" & strDomain & "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                        ntmp.Tag = "server"
                                    End If
                                Else
                                    '/////////////////////////adding other than domain controllers under wks/
                                    If Not ANodeDomain Is Nothing Then
                                        ' The workstation group follows the same create-once rule
                                        ' as the DC group and is keyed and tagged WK_KEY.
                                        If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                            ntmp = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            ntmp.Tag = WK_KEY
                                        End If
                                        If Not ANodeDomain.Nodes.Item(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & rs("Host Name").value) Then
                                            ntmp = ANodeDomain.Nodes.Item(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            ntmp.Tag = "server"
                                            If Not ntmp.Nodes.ContainsKey(SHARE_TAG) Then
                                                ntmp.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                                ntmp.Nodes.Item(SHARE_TAG).ImageKey = SHARE_TAG
                                            End If
                                            If ABWithSelectedPicture Then
                                                ntmp.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ntmp = ATree.Nodes.Add("D" & strDomain & "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                        ntmp.Tag = "server"
                                    End If
                                End If
                                ' MoveNext has to run for every row, whichever branch handled it,
                                ' or the loop never reaches EOF.
                                rs.MoveNext()
                            End While
                        End If
                    Else
                        '////two different methods for enumerating machines /////////

                        '''////////////////////////This method loads all the machines in the tree which includes the DC,WK,Other and also adds the domain controller icon for all the DCs returned from the dabase////////////////
                        ATree.Nodes.Clear()
                        ' An empty result leaves a single root node with an empty key, the error
                        ' text and the domainerror image. Any nodes from an earlier domain are
                        ' already gone because the tree was cleared.
                        If rs.EOF Then
                            ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
                        Else
                            While Not rs.EOF
                                txt = rs("Server Type").value.ToString
                                If txt = DC_KEY Then
                                    '////////////////////adding the domain controllers under the DC/
                                    If ABWithRoot And Not ANodeDomain Is Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                            ntmp = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            ntmp.Tag = DC_KEY
                                        End If
                                        If Not ANodeDomain Is Nothing And Not ANodeDomain.Nodes.Item(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & rs("Host Name").value) Then
                                            ntmp = ANodeDomain.Nodes.Item(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            ntmp.Tag = "server"
                                            If Not ntmp.Nodes.ContainsKey(SHARE_TAG) Then
                                                ntmp.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                                ntmp.Nodes.Item(SHARE_TAG).ImageKey = SHARE_TAG
                                            End If
                                            If ABWithSelectedPicture Then
                                                ntmp.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ' Without a root, computers are added flat at the tree
                                        ' root without a share placeholder.
                                        ntmp = ATree.Nodes.Add("D" & strDomain & "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                        ntmp.Tag = "server"
                                    End If
                                Else
                                    '/////////////////////////adding other than domain controllers under wks/

                                    If ABWithRoot And Not ANodeDomain Is Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                            ntmp = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            ntmp.Tag = WK_KEY
                                        End If
                                        If Not ANodeDomain.Nodes.Item(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & rs("Host Name").value) Then
                                            ntmp = ANodeDomain.Nodes.Item(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            ntmp.Tag = "server"
                                            If Not ntmp.Nodes.ContainsKey(SHARE_TAG) Then
                                                ntmp.Nodes.Add(SHARE_TAG, "Searching for shares").Tag = SHARE_TAG
                                                ntmp.Nodes.Item(SHARE_TAG).ImageKey = SHARE_TAG
                                            End If
                                            If ABWithSelectedPicture Then
                                                ntmp.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ' Non-DC hosts are added at the root in the same flat
                                        ' form. TreeNodeCollection.Add does not reject repeated
                                        ' keys, so a host returned in two rows appears twice.
                                        ntmp = ATree.Nodes.Add("D" & strDomain & "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                        ntmp.Tag = "server"
                                    End If
                                End If
                                rs.MoveNext()
                            End While
                        End If
                    End If
                End If
                ' The recordset is closed only when the connection opened, since rs is filled only
                ' on that path.
                If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    ARKWECommon.mGlob.CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If
            ' The connection is closed whether or not the open succeeded.
            If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                ARKWECommon.mGlob.CloseConnection(cn)
            Else
                CloseDBConnectionEx(cn)
            End If
        Catch ex As Exception
            ' Any failure is logged here and not rethrown. The caller gets no signal, and the
            ' tree keeps whatever nodes were added before the failure.
            ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, "ARKWE-Main-mGlob", "AddNodesForShares")
            ' On an exception both objects are closed with the helpers for the current backend,
            ' and the local references are then dropped. The helpers may receive an unopened
            ' object or Nothing here, depending on where the failure happened.
            If ARKWECommon.ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                ARKWECommon.mGlob.CloseRecordset(rs, True)
                ARKWECommon.mGlob.CloseConnection(cn)
            Else
                CloseRecordsetEx(rs)
                CloseDBConnectionEx(cn)
            End If
            If Not cn Is Nothing Then cn = Nothing
            If Not rs Is Nothing Then rs = Nothing
        Finally
        End Try
    End Sub

End Module
End Namespace
