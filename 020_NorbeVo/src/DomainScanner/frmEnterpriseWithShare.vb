' Lets a user pick shared folders on domain servers from a tree. Server nodes tagged "scanserver"
' are walked, and each server is enumerated through a WelraTor Enumerator when its share status is
' missing. The shares are then read back from the Enumerator database into child nodes of that
' server node. The tree nodes and the shared colSharedFoldersInfo collection are filled from the
' same database rows, and the OK button tracks whether any share is selected.
' ADConnectionManager.BackEndDatabase 0 goes through ADODB with the plain database name, and 1
' goes through the Ex helpers with prefixed SQL table names.
Imports SELLETOCommon
Imports WelraTor

Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Scratch holder for the SharedFolderInfo being built in AddSharestoRespectiveDomain; it is
    ''' reset to Nothing after each share is stored, so it holds nothing between calls.
    ''' </summary>
    Dim GObj_SharesInfo As SELLETOCommon.SharedFolderInfo
    ''' <summary>
    ''' Shared by the enumeration and loading steps for database names, table resource names and the
    ''' resource/tab settings; it must be assigned before ProcessManualUserServerInput runs, since
    ''' every path there dereferences it.
    ''' </summary>
    Dim GObj_DataHandler As WelraTor.DataHandler


    ''' <summary>
    ''' Depth-first walk of the subtree under PresentNode that hands each checked node it meets to
    ''' AddSelecetedPermisisonstoDictionary, all calls filling the one SelectedComputers dictionary.
    ''' Any exception is logged and ends the walk, leaving whatever was already added.
    ''' </summary>
    Public Sub SearchSubNodes(ByRef PresentNode As System.Windows.Forms.TreeNode, ByRef SelectedComputers As Dictionary(Of String, String))
        Dim ChildNode As System.Windows.Forms.TreeNode
        Try
            If PresentNode.Checked = True Then
                AddSelecetedPermisisonstoDictionary(PresentNode, SelectedComputers)
            End If

            If PresentNode.Nodes.Count > 0 Then
                For Each ChildNode In PresentNode.Nodes
                    If ChildNode.Checked = True Then
                        AddSelecetedPermisisonstoDictionary(ChildNode, SelectedComputers)
                    End If
                    ' Recursion runs on every child, checked or not, so checked nodes deeper down
                    ' are still reached under an unchecked parent.
                    SearchSubNodes(ChildNode, SelectedComputers)
                Next ChildNode
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "SearchSubNodes")
        End Try

    End Sub
    ''' <summary>
    ''' Runs the whole pipeline for one "DOMAIN\SERVER" name: decide whether enumeration is needed,
    ''' enumerate and store into the database, then rebuild ReferenceNode's share children from the
    ''' database and refresh the OK button.
    ''' </summary>
    Public Sub ProcessManualUserServerInput(ByVal strServerName As String, ByVal blnIsRefresh As Boolean, ByVal ReferenceNode As TreeNode, ByVal ISProfile As Boolean) 'ISProfile added for control Key Policy

        ' Creating the collection here gives AddSharestoRespectiveDomain somewhere to add even if
        ' LoadSharesToTreeView does not replace it.
        If colSharedFoldersInfo Is Nothing Then colSharedFoldersInfo = New Collection
        Dim shTempStr As Short
        Dim StrTemp As String
        ' Stripping "Report" from the literal leaves "255"; CShort gives 255, which is above 220,
        ' so the block below runs.
        StrTemp = Replace("Report255", "Report", "")
        shTempStr = CShort(StrTemp)
        If shTempStr > 220 Then
            Dim colServers As New List(Of String)
            Dim strServer As String
            Dim colSrvShares As Dictionary(Of String, String) = New Dictionary(Of String, String)

            strServer = strServerName
            ' The list holds a single server but keeps the List form the helper methods take.
            If Not colServers.Contains(strServer) Then colServers.Add(strServer)

            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            If blnIsRefresh = False Then
                ' IIf evaluates both branches, so DbName and SingleSQLDbName are each called
                ' whatever the back end and only the chosen result is passed. Without refresh,
                ' enumeration runs only when Validations finds a server with no stored status for
                ' this report.
                If Validations(colServers, "Reports-Enumeration-Shares", IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Enumerator"), GObj_DataHandler.SingleSQLDbName("Enumerator")), GObj_DataHandler.GetTableResName("Enumerator")) = True Then
                    EnumerateServersAndStoreInfo(colServers, False)
                End If
            Else
                ' A refresh skips the status check and always re-enumerates.
                EnumerateServersAndStoreInfo(colServers, True)
            End If


            ' Loading reads from the database even when no enumeration ran, so previously stored
            ' shares are shown. Its True argument reaches AddSharestoRespectiveDomain as
            ' blnRemoveFirstName.
            LoadSharesToTreeView(colServers, ReferenceNode, IIf(ADConnectionManager.BackEndDatabase = 0, GObj_DataHandler.DbName("Enumerator"), GObj_DataHandler.SingleSQLDbName("Enumerator")), GObj_DataHandler.GetTableResName("Enumerator"), True, ISProfile)
            ' OK stays enabled only while some share in tvwEnterprise is selected.
            cmdOK.Enabled = IsAnySharedFolderSelectedInTreeview(tvwEnterprise)

            System.Windows.Forms.Cursor.Current = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Returns True as soon as one server has no tblStatus row for this report, meaning at least
    ''' one server still needs enumerating; an empty list returns False.
    ''' </summary>
    Private Function Validations(ByRef Servers As List(Of String), ByRef TblName As String, ByRef strDbName As String, ByVal strResName As String) As Boolean
        Dim strSQL As String = String.Empty
        Dim blnTempExistFlag As Boolean
        blnTempExistFlag = False

        Dim strTemp As String
        ' Keeps the text after the first hyphen: "Reports-Enumeration-Shares" gives
        ' "Enumeration-Shares", the value matched against ReportName.
        strTemp = Mid(TblName, InStr(TblName, "-") + 1)
        If Servers.Count > 0 Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' For back end 0 the status table name carries no resource prefix; strResName is
                ' ByVal, so the caller's value is untouched.
                strResName = String.Empty
            End If

            For Each Element In Servers
                Dim strTempServerName As String
                If InStr(Element, "\") <> 0 Then
                    ' "CORP\SRV1" yields "SRV1"; the query compares against the UNC form "\\SRV1".
                    strTempServerName = Mid(Element, InStr(Element, "\") + 1)
                Else
                    strTempServerName = Mid(Element, 2)
                End If
                'Include the report type also.
                strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & strResName & "tblStatus]where [Src] = " & Quotes("\\" & strTempServerName) & "  And [ReportName] = " & Quotes(strTemp)
                If HasData(strSQL, strDbName) = False Then
                    blnTempExistFlag = True
                    ' One missing row is enough, so the remaining servers are not queried.
                    Exit For
                End If
            Next
        End If
        Return blnTempExistFlag
    End Function
    ''' <summary>
    ''' Builds one credential record per server and makes sure the Enumerator tables exist for the
    ''' active back end. It then hands all records to a single CollectFolderWithDictionary call,
    ''' which does the enumeration and storage.
    ''' </summary>
    Private Sub EnumerateServersAndStoreInfo(ByVal acolServers As List(Of String), ByVal blnIsRefresh As Boolean)

        Dim arrServerNames() As String = Nothing
        Dim colServerNameAndAccountInfo As New List(Of SELLETOCommon.DomainUserNameandPasswordInfo)
        Dim objSELLETOEnum As WelraTor.Enumerator
        Dim objAccountInfo As DomainUserNameandPasswordInfo

        ' Resource and tab are set on the shared data handler before the Enumerator receives it,
        ' so it works against the shares report tables.
        GObj_DataHandler.GStr_Resource = "Reports"
        GObj_DataHandler.GStr_Tab = "Reports-Enumeration-Shares"
        objSELLETOEnum = New Enumerator
        objSELLETOEnum.GObj_DataHandler = GObj_DataHandler

        If acolServers IsNot Nothing Then

            If acolServers.Count > 0 Then
                ' With an empty list the array stays Nothing, but the loop below then runs zero
                ' times and never indexes it.
                ReDim arrServerNames(acolServers.Count - 1)
            End If

            For index As Integer = 0 To acolServers.Count - 1

                Dim strServerName As String = String.Empty
                strServerName = acolServers.Item(index).ToString
                Dim strFullServerName As String = String.Empty
                strFullServerName = strServerName
                objAccountInfo = New DomainUserNameandPasswordInfo
                If InStr(strServerName, "\") <> 0 Then
                    strServerName = Mid(strServerName, InStr(strServerName, "\") + 1)
                End If
                arrServerNames(index) = strServerName

                Dim strDomainName As String = String.Empty
                If InStr(strFullServerName, "\") <> 0 Then
                    ' Text before the backslash is the domain; a bare server name leaves the
                    ' domain empty.
                    strDomainName = Mid(strFullServerName, 1, InStr(strFullServerName, "\") - 1)
                End If
                Dim blnIsIwindowHandle As Boolean = False
                ADConnectionManager.GetBindingOptions(strDomainName, blnIsIwindowHandle, Nothing)
                ' Credentials are looked up per server using the bare server name and the domain
                ' split off above, and each lookup adds one entry to the list.
                objAccountInfo = GetComputerDomainNameUserNamePasswordList(strServerName, Me.Handle.ToInt32, strDomainName)

                colServerNameAndAccountInfo.Add(objAccountInfo)

            Next
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' Back end 0 checks the Enumerator database and 1 checks its SQL tables; any other
                ' value checks neither before collecting.
                GObj_DataHandler.CheckDb("Enumerator")
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                GObj_DataHandler.CheckSQLDBTables("Enumerator")
            End If
            objSELLETOEnum.CollectFolderWithDictionary(colServerNameAndAccountInfo, blnIsRefresh)
        End If

        objSELLETOEnum = Nothing
        arrServerNames = Nothing

    End Sub
    ''' <summary>
    ''' Adds one share as a child of TNode unless a child with the same key exists, and records a
    ''' matching SharedFolderInfo in colSharedFoldersInfo under the lowercased share name. The node
    ''' tag carries the domain after GetDomianName processing.
    ''' </summary>
    Private Sub AddSharestoRespectiveDomain(ByVal strDomainname As String, ByVal strServerName As String, ByVal strSharename As String, ByRef TNode As System.Windows.Forms.TreeNode, ByVal blnRemoveFirstName As Boolean, ByVal blnRefresh As Boolean)
        Dim strDomainNameOnly As String = String.Empty
        Dim strServerNameWithoutDoubleQuotes As String = String.Empty
        'Added for Control Key Policy
        Dim blnIncludeSubFolders As Boolean = False
        Dim intSubFolderLevel As Integer = 0

        Try

            strDomainNameOnly = GetDomianName(strDomainname, blnRemoveFirstName)

            'Remove the leading backslashes from strServerName.
            If strServerName.StartsWith("\\") Then
                strServerNameWithoutDoubleQuotes = strServerName.Remove(0, 2)
            End If

            ' Node keys are the prefix "*$^&@" plus the share name, and TreeNodeCollection key
            ' lookups ignore case, so "Data" and "DATA" count as one share.
            If Not TNode.Nodes.ContainsKey("*$^&@" & strSharename) Then
                TNode.Nodes.Add("*$^&@" & strSharename, strSharename, "unchecked1", "unchecked1")
                ' The tag uses the same prefix followed by the domain; for "CORP\SRV1" with the
                ' first character removed, that is the prefix plus "ORP".
                TNode.Nodes("*$^&@" & strSharename).Tag = "*$^&@" & strDomainNameOnly

                GObj_SharesInfo = New SELLETOCommon.SharedFolderInfo

                GObj_SharesInfo.SharedFolderName = strSharename
                'Added for Control Key Policy
                blnIncludeSubFolders = GObj_SharesInfo.IncludeSubFolders
                intSubFolderLevel = GObj_SharesInfo.SubFolderLevel

                ' Collection.Add throws on a duplicate key; that exception lands in the Catch
                ' below and is only logged, after the tree node was already added.
                colSharedFoldersInfo.Add(GObj_SharesInfo, LCase(strSharename))
                GObj_SharesInfo = Nothing

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "AddSharestoRespectiveDomain")
        End Try
    End Sub
    ''' <summary>
    ''' Retrieves the domain name out of the formatted name, if blnRemoveFirstname is true 
    ''' then it will remove the first character from the retrieved domainname (use in case
    ''' of dictionary non domain member).
    ''' </summary>
    ''' <param name="strFormattedName"></param>
    ''' <param name="blnRemoveFirstName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDomianName(ByVal strFormattedName As String, ByVal blnRemoveFirstName As Boolean) As String
        ' "CORP\SRV1" gives "CORP", and with blnRemoveFirstName it gives "ORP"; input without a
        ' backslash is used whole. An empty input makes Remove throw, and the Catch logs it and
        ' returns the empty string assigned first.
        Dim strDomainNameOnly As String = String.Empty
        Try
            strDomainNameOnly = strFormattedName
            If InStr(strDomainNameOnly, "\") <> 0 Then
                strDomainNameOnly = Mid(strDomainNameOnly, 1, InStr(strDomainNameOnly, "\") - 1)
            End If

            If (blnRemoveFirstName = True) Then
                strDomainNameOnly = strDomainNameOnly.Remove(0, 1)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "GetDomianName")
        End Try

        Return strDomainNameOnly
    End Function

    ''' <summary>
    ''' Builds one SQL IN list from every server, resets colSharedFoldersInfo, then reads the
    ''' matching tblShares rows and feeds each to AddSharestoRespectiveDomain under ReportNode.
    ''' Errors are logged, not raised.
    ''' </summary>
    Private Function LoadSharesToTreeView(ByVal acolServerCollection As List(Of String), ByVal ReportNode As System.Windows.Forms.TreeNode, ByVal DbName As String, ByVal AStrTableName As String, ByVal blnIsRefresh As Boolean, ByVal ISProfile As Boolean) As Boolean
        Dim StrOtherSrvName As String
        Dim StrTemp As String = String.Empty
        Dim StrServerNames As String = String.Empty
        Dim blnIsAscending As Boolean = False
        Dim blnRetVal As Boolean = False
        Dim blnUseDyna As Boolean = False

        Dim oCNS As Object = Nothing
        Dim oRSS As Object = Nothing

        Try
            If Not acolServerCollection Is Nothing Then
                If acolServerCollection.Count > 0 Then
                    For Each StrOtherSrvName In acolServerCollection
                        StrTemp = StrOtherSrvName
                        If InStr(StrTemp, "\") <> 0 Then
                            StrTemp = Mid(StrTemp, InStr(StrTemp, "\") + 1)
                        End If
                        ' {"CORP\SRV1","SRV2"} becomes Quotes("\\SRV1") and Quotes("\\SRV2"), each
                        ' followed by a comma; the trailing comma is removed below.
                        StrServerNames = StrServerNames & Quotes("\\" & StrTemp) & ","
                    Next 'end-for
                End If
            End If


            ' Len of a non-empty string is non-zero and so reads as True; with no servers nothing
            ' is queried and colSharedFoldersInfo keeps its contents.
            If Len(StrServerNames) Then
                If StrServerNames.EndsWith(",") Then
                    StrServerNames = StrServerNames.Remove(StrServerNames.Length - 1, 1)
                End If
                ' Each load starts a fresh collection, so entries from an earlier server are
                ' dropped when another server is loaded.
                colSharedFoldersInfo = New Collection
                If ADConnectionManager.BackEndDatabase = 0 Then
                    oCNS = CreateObject("ADODB.Connection")
                    If OpenConnection(oCNS, DbName) Then
                        oRSS = CreateObject("ADODB.Recordset")
                        ' A forward-only, read-only client cursor means rows are read once, in
                        ' order.
                        If OpenRecordSet(oRSS, "Select * from [tblShares] where [Server Name] in (" & StrServerNames & ")", oCNS, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                            Do While Not oRSS.EOF
                                ' Arguments are positional: blnIsRefresh fills blnRemoveFirstName
                                ' and ISProfile fills blnRefresh.
                                AddSharestoRespectiveDomain(oRSS("DomainName").Value, oRSS("Server Name").Value, oRSS("Share Path").Value, ReportNode, blnIsRefresh, ISProfile)
                                oRSS.MoveNext()
                            Loop

                            ' The recordset is closed before the connection; if the recordset
                            ' fails to open, only the connection is closed.
                            CloseRecordset(oRSS)
                        End If
                        CloseConnection(oCNS)
                    End If

                ElseIf ADConnectionManager.BackEndDatabase = 1 Then

                    If OpenDBConnectionEx(oCNS, DbName) Then

                        ' On the SQL back end the table name is the GetSQLTablesName prefix, then
                        ' the resource name, then "tblShares".
                        If OpenRecordsetEx(oCNS, oRSS, "Select * from [" & ADConnectionManager.GetSQLTablesName() & AStrTableName & "tblShares] where [Server Name] in (" & StrServerNames & ")") Then
                            Do While Not oRSS.EOF
                                AddSharestoRespectiveDomain(oRSS("DomainName").Value, oRSS("Server Name").Value, oRSS("Share Path").Value, ReportNode, blnIsRefresh, ISProfile)
                                oRSS.MoveNext()
                            Loop

                            CloseRecordsetEx(oRSS)
                        End If
                        CloseDBConnectionEx(oCNS)
                    End If
                End If

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "LoadSharesToTreeView")
        End Try

        Return blnRetVal

    End Function

    ''' <summary>
    ''' This subroutine will traverse each server node and enumerate thier folders
    ''' </summary>
    ''' <param name="RootNode">Root node</param>
    ''' <remarks></remarks>
    Public Sub TraverseEachServerNodeAndEnumerateShares(ByRef RootNode As System.Windows.Forms.TreeNode)
        ' Processes each direct child of RootNode tagged "scanserver", then hands every child to
        ' TraverseSubNodeAndEnumerateShares to reach nested server nodes.
        Dim ServNode As System.Windows.Forms.TreeNode

        Try
            If RootNode.Nodes.Count > 0 Then
                For Each ServNode In RootNode.Nodes

                    If ServNode.Tag = "scanserver" Then
                        ' Placeholder children keyed "#SHARE#" and "#USER_NAME#" are removed
                        ' before the real share nodes are added.
                        If ServNode.Nodes.ContainsKey("#SHARE#") Then ServNode.Nodes("#SHARE#").Remove()
                        If ServNode.Nodes.ContainsKey("#USER_NAME#") Then ServNode.Nodes("#USER_NAME#").Remove()

                        ' The server name is parent text plus a backslash plus node text, the
                        ' "DOMAIN\SERVER" form that the pipeline splits.
                        ProcessManualUserServerInput(ServNode.Parent.Text & "\" & ServNode.Text, False, ServNode, True)

                        'following code is to avoid unresponsiveness of the UI.
                        System.Windows.Forms.Application.DoEvents()
                    End If
                    TraverseSubNodeAndEnumerateShares(ServNode)

                Next ServNode
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "LoadSharesToTreeView")
        End Try
    End Sub
    ''' <summary>
    ''' This subroutine will traverse each server node and enumerate thier folders
    ''' </summary>
    ''' <param name="SubNode">SubNode Node to be traversed </param>
    ''' <remarks></remarks>
    Public Sub TraverseSubNodeAndEnumerateShares(ByRef SubNode As System.Windows.Forms.TreeNode)
        ' Recursive form of the server walk: the node itself is processed when tagged
        ' "scanserver", then every child is visited, so server nodes at any depth are enumerated.
        Dim ChildNode As System.Windows.Forms.TreeNode

        If SubNode.Tag = "scanserver" Then
            If SubNode.Nodes.ContainsKey("#SHARE#") Then SubNode.Nodes("#SHARE#").Remove()
            If SubNode.Nodes.ContainsKey("#USER_NAME#") Then SubNode.Nodes("#USER_NAME#").Remove()

            ProcessManualUserServerInput(SubNode.Parent.Text & "\" & SubNode.Text, False, SubNode, True)
            System.Windows.Forms.Application.DoEvents()
        End If
        If SubNode.Nodes.Count > 0 Then
            For Each ChildNode In SubNode.Nodes
                TraverseSubNodeAndEnumerateShares(ChildNode)
            Next ChildNode
        End If

    End Sub

    ''' <summary>
    ''' Fill Tree With Computers , optionaly including root , specify picture key of root,domain and computers
    ''' or let it default ,and domain node placed under ANode . If under ANode no computers of that domains
    ''' exist in database the domain is ''' added ,but the computers child node is not added ,or the domain node
    ''' is not added .if domain name argument is empty (default value) then all domains are added.
    ''' Function is same as FillTreeWithComputersex function, except this one also adds the user rights
    ''' information from the tblrights table
    ''' </summary>
    ''' <param name="ATTreeView"></param>
    ''' <param name="ANodeDomain"></param>
    ''' <param name="ABWithSelectedPicture"></param>
    ''' <param name="AStr_SelPict"></param>
    ''' <param name="AStr_DomainName"></param>
    ''' <param name="ABWithRoot"></param>
    ''' <remarks></remarks>
    Public Sub FillTreeWithComputersEX(ByRef ATTreeView As TreeView, ByRef ANodeDomain As TreeNode, _
    Optional ByRef ABWithSelectedPicture As Boolean = True, Optional ByRef AStr_SelPict As String = "greencomputer", _
    Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        ' Chooses how to fill the tree by ADConnectionManager.EnumerationMode. For ServerEnuM it
        ' resolves binding credentials first, or clears the stored servers for the domain when
        ' binding options are unavailable.
        Dim StrDomain As String
        Dim StrServer As String
        Dim blnIsDomainLst As Boolean

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ATTreeView.Refresh()
        ' Window updates stay locked and mGlob.Processing stays True until the bottom of the
        ' method, where every branch ends and both are cleared.
        LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32())
        mGlob.Processing = True

        If ADConnectionManager.EnumerationMode = ADEnumerationMode.WinNTNetEnumeration Then
            AddDomainComputersToTree(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

        ElseIf ADConnectionManager.EnumerationMode = ADEnumerationMode.ServerEnuM Then
            StrDomain = String.Empty

            If ABWithRoot = True And Not ANodeDomain Is Nothing Then
                ' With a root and a domain node, the node text names the domain; otherwise the
                ' explicit domain argument is used.
                StrDomain = ANodeDomain.Text
            Else
                StrDomain = AStr_DomainName
            End If
            blnIsDomainLst = False

            If ADConnectionManager.GetBindingOptions(StrDomain, blnIsDomainLst, Nothing) = True Then
                ADConnectionManager.ServerEnumUserName = String.Empty
                ADConnectionManager.ServerEnumPassword = String.Empty

                Dim blnIsLocalBinding As Boolean = False

                ' ServerEnumUserName and ServerEnumPassword are properties passed ByRef, so VB
                ' copies the filled values back into them after the call.
                ADConnectionManager.GetBindingCredentials(StrDomain, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, blnIsLocalBinding)

                ADConnectionManager.IsLocalBinding = blnIsLocalBinding

                ADConnectionManager.ShowStatusEnumeration1("enumerateex", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, _
                            ADConnectionManager.IsLocalBinding, ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

                AddNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

            Else
                ' Without binding options, the domain's rows in tblADServers of ARKMain.lst are
                ' deleted before AddNodes fills the tree.
                Zap("tblADServers", CurrentPath("ARKMain.lst", True), "DomainName=" & Quotes(StrDomain))
                AddNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                ' When AddNodes marks the domain with "domainerror", its first child is relabelled
                ' as an error; this relies on the domain node having at least one child.
                If ANodeDomain.ImageKey = "domainerror" Then
                    ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                    ANodeDomain.ImageKey = "domainerror"
                    ANodeDomain.FirstNode.ImageKey = "computererror"
                    ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                End If
            End If


        Else
            AddNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

            If ANodeDomain.ImageKey = "domainerror" Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            End If
        End If

        ATTreeView.FindForm.Enabled = True
        mGlob.Processing = False
        LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = Cursors.Default

    End Sub

    ''' <summary>
    ''' This function check/uncheck all child nodes. 
    ''' </summary>
    ''' <param name="ANode">the parent node</param>
    ''' <param name="blnCheck">the true/false flag to crresponding treenode checkbox property</param>
    ''' <returns>Short value returnin number of childnodes which haschanged</returns>
    ''' <remarks></remarks>
    Public Function SetChildNodes(ByRef ANode As TreeNode, ByRef blnCheck As Boolean) As Short
        ' Sets up to three levels below ANode (children, grandchildren, great-grandchildren) to
        ' blnCheck and counts how many actually changed; deeper nodes are left alone. For example,
        ' two children with one already checked and blnCheck True gives 1.
        Dim n As TreeNode
        Dim N1 As TreeNode
        Dim N2 As TreeNode
        Dim shRetVal As Short

        Try
            N1 = ANode.FirstNode()
            Do While Not N1 Is Nothing
                ' A child that has children of its own is set, then each grandchild and, where
                ' present, each great-grandchild.
                If N1.GetNodeCount(False) > 0 Then
                    If N1.Checked Or Not N1.Checked Then
                        ' A node is counted only when its state differs from the target, so nodes
                        ' already in that state add nothing.
                        If (N1.Checked <> IIf(blnCheck = True, True, False)) Then shRetVal = shRetVal + 1
                        ' Setting Checked raises the TreeView's BeforeCheck and AfterCheck events,
                        ' so any handlers run for each node assigned.
                        N1.Checked = IIf(blnCheck = True, True, False)
                    End If

                    N2 = N1.FirstNode()
                    Do While Not N2 Is Nothing
                        If N2.Checked Or Not N2.Checked Then
                            If (N2.Checked <> IIf(blnCheck = True, True, False)) Then shRetVal = shRetVal + 1
                            N2.Checked = IIf(blnCheck = True, True, False)
                        End If

                        If N2.GetNodeCount(False) > 0 Then
                            n = N2.FirstNode()
                            Do While Not n Is Nothing
                                If n.Checked Or Not n.Checked Then
                                    If (n.Checked <> IIf(blnCheck = True, True, False)) Then shRetVal = shRetVal + 1
                                    n.Checked = IIf(blnCheck = True, True, False)
                                End If
                                n = n.NextNode
                            Loop
                        Else
                            If N2.Checked Or Not N2.Checked Then
                                If (N2.Checked <> IIf(blnCheck = True, True, False)) Then shRetVal = shRetVal + 1
                                N2.Checked = IIf(blnCheck = True, True, False)
                            End If
                        End If
                        N2 = N2.NextNode
                    Loop
                Else
                    If N1.Checked Or Not N1.Checked Then
                        If (N1.Checked <> IIf(blnCheck = True, True, False)) Then shRetVal = shRetVal + 1
                        N1.Checked = IIf(blnCheck = True, True, False)
                    End If
                End If
                N1 = N1.NextNode
            Loop

            Return shRetVal

        Catch ex As Exception
            ' Any exception, including an OverflowException once the Short count passes 32767,
            ' returns 0 instead of the partial count.
            Return 0
        End Try

    End Function


End Class
End Namespace
