' Collects checked server nodes from tree views into a dictionary and, for servers entered by hand
' or tagged for rescanning, runs share enumeration and loads the enumerated shares from the
' Enumerator database as child nodes. ProcessManualUserServerInput drives the share path.
' AnyStatusMissing decides whether a request without refresh needs enumeration,
' EnumerateServerShares gathers credentials and runs the enumerator, and LoadSharesFromDatabase
' queries tblShares and passes each row to AddShareNode. Share nodes and the form-level
' colSharedFoldersInfo collection are filled together, both keyed by share text. The two Traverse
' methods walk a tree and refresh each node tagged "scanserver" through that same path.
Option Strict Off
Option Explicit On

Imports ReportSelection

Namespace ARKWE
Partial Public Class frmEnterpriseWithShares
    Inherits System.Windows.Forms.Form

#Region "Variable declarations "
#End Region


#Region "Method to Select the Evaluation Servers that are selected "

    ''This method is to enumerate and validate whether any servers are selected in tvwSelected treeview. In case
    ''if the user does not select any servers in trveSelected treeview then also the control need to be passed to
    ''the Main form 
    Function EnumerateAndValidateHostSelection(ByRef objTreeview As TreeView, ByRef blnHasRootNode As Boolean) As Boolean
        ' Any runtime error jumps to ErrHandler, which logs it and leaves the function with its
        ' default result.
        On Error GoTo ErrHandler
        Dim blnChecked As Boolean = False
        Dim blnCheck As Boolean = False
        Dim SelectedComputers As New Dictionary(Of String, String)
        Dim IsValid As Boolean
        Dim strAdapter As String = String.Empty
        Dim strPort As String = String.Empty
        Dim currentNode As TreeNode
        Dim nextnode As TreeNode

        If (Not objTreeview Is Nothing) AndAlso (objTreeview.Nodes.Count > 0) Then

            ' With blnHasRootNode set, the walk starts at the first child of the second top-level
            ' node, so the tree must then hold at least two top-level nodes; otherwise it starts
            ' at the first top-level node and walks its siblings.
            If blnHasRootNode Then
                currentNode = objTreeview.Nodes(1).FirstNode
            Else
                currentNode = objTreeview.Nodes(0)
            End If

            If (Not currentNode Is Nothing) Then

                ' The outer loop walks sibling nodes of one level; for each one, the inner loop
                ' walks its children unless the first child has the "torch" image key.
                Do
                    nextnode = currentNode.FirstNode
                    If (nextnode.ImageKey <> "torch") Then

                        Do
                            blnChecked = False
                            ' Check state comes from the Checked property when the tree shows
                            ' check boxes, otherwise from an image key of "checked", so both
                            ' display styles are read the same way.
                            If (objTreeview.CheckBoxes) Then
                                blnChecked = nextnode.Checked
                            Else
                                blnChecked = IIf(nextnode.ImageKey = "checked", True, False)
                            End If
                            If (blnChecked = True) Then
                                If (Not nextnode.Parent Is Nothing) Then
                                    strAdapter = nextnode.Parent.Text
                                    strPort = nextnode.Text
                                End If
                            End If

                            nextnode = nextnode.NextNode
                        Loop While Not nextnode Is Nothing
                    End If

                    blnCheck = False
                    If (objTreeview.CheckBoxes) Then
                        blnCheck = currentNode.Checked
                    Else
                        blnCheck = IIf(currentNode.ImageKey = "checked", True, False)
                    End If
                    If blnCheck Then strAdapter = currentNode.Text

                    currentNode = currentNode.NextNode
                Loop While Not currentNode Is Nothing

                If (Not IsValid) Then
                    EnumerateAndValidateHostSelection = True
                Else
                    EnumerateAndValidateHostSelection = False
                End If
            End If
        End If

        If (Not IsValid) Then
            EnumerateAndValidateHostSelection = True
        Else
            EnumerateAndValidateHostSelection = False
        End If

        Exit Function
ErrHandler:
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "EnumerateAndValidateHostSelection")
    End Function


    ''' <summary>
    ''' Visits every top-level node and its whole subtree; each checked node tagged "server" ends up
    ''' in SelectedComputers as its text mapped to its parent's text.
    ''' </summary>
    Public Sub CollectSelectedEvalServers(ByRef tvwItems As TreeView, ByRef SelectedComputers As Dictionary(Of String, String))
        Try
            For Each node As TreeNode In tvwItems.Nodes
                If node.Checked Then
                    AddSelecetedPermisisonstoDictionary(node, SelectedComputers)
                End If
                ' SearchSubNodes tests the node itself again, so a checked top-level node is
                ' offered twice; the ContainsKey guard in AddSelecetedPermisisonstoDictionary
                ' keeps a single entry.
                SearchSubNodes(node, SelectedComputers)
            Next
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "CollectSelectedEvalServers")
        End Try
    End Sub

    Public Sub AddSelecetedPermisisonstoDictionary(ByVal CurrentNode As TreeNode, ByRef SelectedComputers As Dictionary(Of String, String))
        Dim strName As String = String.Empty
        Dim strParentText As String = String.Empty
        Dim strTag As String = String.Empty

        Try

            strTag = CurrentNode.Tag
            ' Only nodes whose Tag equals "server", ignoring case, are recorded; a node with no
            ' tag or any other tag is passed over.
            If (String.Equals("server", strTag, StringComparison.InvariantCultureIgnoreCase)) Then
                strName = CurrentNode.Text
                If (Not CurrentNode.Parent Is Nothing) Then strParentText = CurrentNode.Parent.Text
                ' The first node met with a given text wins: two checked "FS01" nodes under "CORP"
                ' and "LAB" leave only the one visited first, with its parent text.
                If (SelectedComputers.ContainsKey(strName) = False) Then
                    SelectedComputers.Add(strName, strParentText)
                End If
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "AddSelecetedPermisisonstoDictionary")
        End Try
    End Sub

    Public Sub SearchSubNodes(ByRef PresentNode As TreeNode, ByRef SelectedComputers As Dictionary(Of String, String))
        Try
            ' Each child is tested in the loop and again at the start of its own recursive call;
            ' the dictionary guard absorbs the repeat.
            If PresentNode.Checked Then AddSelecetedPermisisonstoDictionary(PresentNode, SelectedComputers)
            If PresentNode.Nodes.Count > 0 Then
                For Each node As TreeNode In PresentNode.Nodes
                    If node.Checked Then AddSelecetedPermisisonstoDictionary(node, SelectedComputers)
                    SearchSubNodes(node, SelectedComputers)
                Next
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "SearchSubNodes")
        End Try
    End Sub

    Public Sub ProcessManualUserServerInput(ByVal strServerName As String, ByVal blnIsRefresh As Boolean, ByVal ReferenceNode As TreeNode, ByVal ISProfile As Boolean)
        Dim ReportIDNumber As Short
        ' The collection is created on first use so AddShareNode can add entries to it.
        If colSharedFoldersInfo Is Nothing Then
            colSharedFoldersInfo = New Collection
        End If

        ' REPORT_ID has "Report" removed and the rest converted to a Short, e.g. "Report225" gives
        ' 225; any other leftover non-digit text makes CShort throw, and this method has no
        ' handler.
        ReportIDNumber = CShort(Replace(DomainTreeBuilder.REPORT_ID, "Report", ""))

        ' Everything below runs only when that number is above 220; otherwise the call does
        ' nothing beyond creating the collection.
        If ReportIDNumber > 220 Then
            Dim lstComputer As New List(Of String)
            Dim SelectedComputers As New Dictionary(Of String, String)
            If Not lstComputer.Contains(strServerName) Then
                lstComputer.Add(strServerName)
            End If
            Cursor.Current = Cursors.WaitCursor
            ' Without refresh, enumeration runs only if some server lacks a status row for this
            ' report; with refresh it always runs.
            If Not blnIsRefresh Then
                '''"Reports-Enumeration-Shares" is the object name for the enterprise shares enumeration.
                If AnyStatusMissing(lstComputer, "Reports-Enumeration-Shares", IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), MainModule.GObj_DataHandler.GetTableResName("Enumerator")) Then
                    EnumerateServerShares(lstComputer, False)
                End If
            Else
                EnumerateServerShares(lstComputer, True)
            End If

            ' The database name depends on the back end (0 uses DbName, otherwise SingleSQLDbName)
            ' and goes in as LoadSharesFromDatabase's strApplicationName, with the table prefix as
            ' TableName. IncludeSubfolder is passed as True, so AddShareNode drops the first
            ' character of the domain text.
            LoadSharesFromDatabase(lstComputer, ReferenceNode, IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), MainModule.GObj_DataHandler.GetTableResName("Enumerator"), True, ISProfile)
            ' The OK button follows whether any shared folder is selected in tvwEnterprise once
            ' the new nodes are in place.
            cmdOK.Enabled = DomainTreeBuilder.IsAnySharedFolderSelectedInTreeview(tvwEnterprise)
            Cursor.Current = Cursors.Default
        End If
    End Sub


    Private Function AnyStatusMissing(ByRef SelServers As List(Of String), ByRef strApplicationName As String, ByRef DBName As String, ByVal TableName As String) As Boolean
        Dim blnServerExists As Boolean = False
        Dim strTempname As String
        Dim strQuery As String = String.Empty

        ' The report name is everything after the first hyphen: "Reports-Enumeration-Shares"
        ' becomes "Enumeration-Shares"; with no hyphen InStr gives 0 and Mid keeps the whole
        ' string.
        Dim strReportName As String = Mid(strApplicationName, InStr(strApplicationName, "-") + 1)

        If SelServers.Count > 0 Then
            ' For the file-based back end (0) the table prefix is cleared, leaving only the
            ' GetSQLTablesName text before tblStatus.
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                TableName = ""
            End If
            For Each strNameOfTheServer As String In SelServers

                ' "CORP\FS01" gives "FS01", the text after the first backslash; a name without a
                ' backslash loses its first character instead. The result is matched as "\\FS01"
                ' against the Src column.
                If InStr(strNameOfTheServer, "\") Then
                    strTempname = Mid(strNameOfTheServer, InStr(strNameOfTheServer, "\") + 1)
                Else
                    strTempname = Mid(strNameOfTheServer, 2)
                End If

                'application name and server name validated
                strQuery = "Select * from [" + ARKWECommon.ADConnectionManager.GetSQLTablesName + TableName + "tblStatus]where [Src] = " & mGlob.Quotes("\\" & strTempname) & "  And [ReportName] = " & mGlob.Quotes(strReportName)
                ' Returns True at the first server with no matching status row; an empty list, or
                ' rows present for every server, gives False.
                If Not mGlob.HasData(strQuery, DBName) Then
                    blnServerExists = True
                    Exit For
                End If
            Next
        End If
        AnyStatusMissing = blnServerExists
        Exit Function

    End Function

    Private Sub EnumerateServerShares(ByVal SelComp As List(Of String), ByVal blnIsRefresh As Boolean)
        Dim objENUM As WelraTor.Enumerator
        Dim objUserCreds As New List(Of ARKWECommon.DomainUserNameandPasswordInfo)
        Dim SelectedComputerName() As String = Nothing

        ' Resource and tab names are set on the shared data handler before the enumerator is given
        ' that handler.
        MainModule.GObj_DataHandler.GStr_Resource = "Reports"
        MainModule.GObj_DataHandler.GStr_Tab = "Reports-Enumeration-Shares"

        objENUM = New WelraTor.Enumerator
        objENUM.GObj_DataHandler = MainModule.GObj_DataHandler
        If Not SelComp Is Nothing Then
            ' The array is sized only for a non-empty list; for an empty list the loop body never
            ' runs and the enumerator still gets an empty credential list.
            If SelComp.Count > 0 Then ReDim SelectedComputerName(SelComp.Count - 1)

            For in1 As Integer = 0 To SelComp.Count - 1
                Dim strComputerName As String = String.Empty
                strComputerName = SelComp(in1).ToString
                Dim strComputerNameWithBackSlash As String = String.Empty
                strComputerNameWithBackSlash = strComputerName

                Dim objUserNamePasswordInfo As New ARKWECommon.DomainUserNameandPasswordInfo
                ' The computer name is the text after the first backslash and the domain the text
                ' before it: "CORP\FS01" gives computer "FS01" and domain "CORP"; without a
                ' backslash the domain stays empty and the whole text is the computer name.
                If InStr(strComputerName, "\") Then
                    strComputerName = Mid(strComputerName, InStr(strComputerName, "\") + 1)
                End If

                SelectedComputerName(in1) = strComputerName

                Dim strDomainName As String = String.Empty
                If InStr(strComputerNameWithBackSlash, "\") Then
                    strDomainName = Mid(strComputerNameWithBackSlash, 1, InStr(strComputerNameWithBackSlash, "\") - 1)
                End If

                Dim strDomain As String = strDomainName
                Dim blnIsLocal As Boolean = False
                ARKWECommon.ADConnectionManager.GetBindingOptions(strDomain, blnIsLocal, Nothing)

                ' Credentials for each computer come from DomainTreeBuilder, using this form's
                ' window handle, and are added in list order.
                objUserNamePasswordInfo = DomainTreeBuilder.GetComputerDomainNameUserNamePasswordList(strComputerName, Handle.ToInt32, strDomainName)

                objUserCreds.Add(objUserNamePasswordInfo)
            Next

            ' The Enumerator database (back end 0) or SQL tables (back end 1) are checked before
            ' enumeration; any other BackEndDatabase value skips this check.
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                MainModule.GObj_DataHandler.CheckDb("Enumerator")
            ElseIf (ARKWECommon.ADConnectionManager.BackEndDatabase = 1) Then
                MainModule.GObj_DataHandler.CheckSQLDBTables("Enumerator")
            End If
            ' blnIsRefresh carries the refresh flag through to the enumerator.
            objENUM.CollectFolderWithDictionary(objUserCreds, blnIsRefresh)
        End If
        objENUM = Nothing
        SelectedComputerName = Nothing

    End Sub


    ''To update the shared folder information obtained to every server node in the treeview
    Private Sub AddShareNode(ByVal strServerName As String, ByVal strSharePath As String, ByVal strShareName As String, ByRef ServerNode As TreeNode, ByVal IncludeSubfolder As Boolean, ByVal ISProfile As Boolean)

        Dim blnIncludeSubFolders As Boolean = False
        Dim intSubFolderLevel As Integer = 0
        Dim strDomainName As String = String.Empty
        Dim strComputerName As String = String.Empty

        Try
            ' The first parameter receives the DomainName column from LoadSharesFromDatabase; with
            ' IncludeSubfolder True, GetDomianName drops its first character.
            strDomainName = GetDomianName(strServerName, IncludeSubfolder)
            If (strSharePath.StartsWith("\\") = True) Then
                strComputerName = strSharePath.Remove(0, 2)
            End If


            ' A share whose key already exists under ServerNode is left alone, so loading the same
            ' row again adds neither a node nor a collection entry. The key is the fixed prefix
            ' plus the share text, and the tag is that same prefix plus the domain name.
            If (ServerNode.Nodes.ContainsKey("*$^&@" + strShareName) = False) Then
                ServerNode.Nodes.Add("*$^&@" + strShareName, strShareName, "unchecked1", "unchecked1")
                ServerNode.Nodes.Item("*$^&@" + strShareName).Tag = "*$^&@" & strDomainName

                'Entry in the shared folder information collection
                _currentSharedFolderInfo = New ARKWECommon.SharedFolderInfo
                _currentSharedFolderInfo.SharedFolderName = strShareName
                blnIncludeSubFolders = _currentSharedFolderInfo.IncludeSubFolders
                intSubFolderLevel = _currentSharedFolderInfo.SubFolderLevel
                ' The collection key is the lowercased share text; Collection.Add throws on a key
                ' already present, e.g. the same share text under another server node, and the
                ' Catch logs it after the tree node was already added.
                colSharedFoldersInfo.Add(_currentSharedFolderInfo, LCase(strShareName))
                _currentSharedFolderInfo = Nothing

            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "AddSharestoRespectiveDomain")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text before the first backslash (the whole string if none), then drops its first
    ''' character when blnRemoveFirstName is set: "XCORP\FS01" gives "CORP" with removal and "XCORP"
    ''' without. An empty string makes Remove throw; the error is logged and the empty text is
    ''' returned.
    ''' </summary>
    Public Function GetDomianName(strFormattedName As String, ByVal blnRemoveFirstName As Boolean) As String
        Dim strDomain As String = String.Empty

        Try
            strDomain = strFormattedName
            If InStr(strDomain, "\") Then
                strDomain = Mid(strDomain, 1, InStr(strDomain, "\") - 1)
            End If

            If blnRemoveFirstName Then strDomain = strDomain.Remove(0, 1)

        Catch ex As Exception
            '''Error occurred while getting the domain name from
            '''the formated server string
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "GetDomianName")
        End Try
        Return strDomain
    End Function

    ''' <summary>
    ''' Builds one IN list from all selected servers, reads the matching tblShares rows through ADO
    ''' on the chosen back end, and adds a share node under DomianNode for each row.
    ''' </summary>
    Private Function LoadSharesFromDatabase(ByVal SelServers As List(Of String), _
                                        ByVal DomianNode As TreeNode, _
                                        ByVal strApplicationName As String, _
                                        ByVal TableName As String, _
                                        ByVal IncludeSubfolder As Boolean, _
                                        ByVal ISProfile As Boolean) As Boolean

        Dim ConnectionOpen As Boolean = False
        Dim IfRecordsetOpen As Boolean = False
        Dim rstSelect As Object
        Dim cnADO As Object
        Dim bRead As Boolean = False
        cnADO = Nothing
        rstSelect = Nothing

        Dim strServername As String = String.Empty
        Dim strQueryTemp As String = String.Empty
        Dim strTempQueryList As String = String.Empty

        Try
            '''"Selected" treeview will be populated only if user has
            '''selected some servers from the avalilable treeview

            If Not (SelServers Is Nothing) Then

                If SelServers.Count > 0 Then
                    ' Each entry is cut to the text after its first backslash and quoted as a UNC
                    ' name: "CORP\FS01" and "CORP\FS02" give the two quoted "\\FS01" and "\\FS02"
                    ' values joined by commas.
                    For Each strServer As String In SelServers
                        strServername = strServer
                        If InStr(strServername, "\") Then
                            strServername = Mid(strServername, InStr(strServername, "\") + 1)
                        End If
                        strTempQueryList = strTempQueryList + mGlob.Quotes("\\" & strServername) & ","
                    Next
                End If

            End If

            '''Query has to be formated depending on the number of computers
            '''selected . Based on this query we are going to return the details
            '''of the shared folders present in the servers we have selected 

            If Len(strTempQueryList) Then
                ' The trailing comma is removed so the IN clause is valid; with no servers the
                ' list stays empty, Len gives 0, and no query runs.
                If strTempQueryList.EndsWith(",") Then strTempQueryList = strTempQueryList.Remove(Len(strTempQueryList) - 1, 1)
                ' The collection is kept across loads, so shares whose nodes are already in the
                ' tree (a rescan) keep their entries.
                If colSharedFoldersInfo Is Nothing Then colSharedFoldersInfo = New Collection
                ' Back end 0 uses a late-bound ADODB connection and a forward-only, read-only,
                ' client-side recordset on tblShares with no prefix; back end 1 uses the mGlob Ex
                ' helpers with the SQL prefix plus TableName. Any other value loads nothing.
                If (ARKWECommon.ADConnectionManager.BackEndDatabase = 0) Then
                    'Old file based database support
                    cnADO = CreateObject("ADODB.Connection")
                    If ARKWECommon.mGlob.OpenConnection(cnADO, strApplicationName) = True Then
                        rstSelect = CreateObject("ADODB.Recordset")
                        If ARKWECommon.mGlob.OpenRecordSet(rstSelect, "Select * from [" & "tblShares]" & " where [Server Name] in (" & strTempQueryList & ")", cnADO, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient) = True Then
                            Do While Not rstSelect.EOF
                                ' Columns go in as DomainName, Server Name, Share Path, filling
                                ' AddShareNode's first three parameters in that order.
                                AddShareNode(rstSelect("DomainName").Value, rstSelect("Server Name").Value, rstSelect("Share Path").Value, DomianNode, IncludeSubfolder, ISProfile)
                                rstSelect.MoveNext()
                            Loop
                            ' The recordset is closed before its connection.
                            ARKWECommon.mGlob.CloseRecordset(rstSelect, True)
                        End If
                        ARKWECommon.mGlob.CloseConnection(cnADO)
                    End If

                ElseIf (ARKWECommon.ADConnectionManager.BackEndDatabase = 1) Then
                    'SQL Server database support
                    If (mGlob.OpenDBConnectionEx(cnADO, strApplicationName) = True) Then
                        If (ARKWECommon.mGlob.OpenRecordsetEx(cnADO, rstSelect, "Select * from [" + ARKWECommon.ADConnectionManager.GetSQLTablesName + TableName + "tblShares] where [Server Name] in (" + strTempQueryList + ")") = True) Then
                            Do While Not rstSelect.EOF
                                AddShareNode(rstSelect("DomainName").Value, rstSelect("Server Name").Value, rstSelect("Share Path").Value, DomianNode, IncludeSubfolder, ISProfile)
                                rstSelect.MoveNext()
                            Loop
                            mGlob.CloseRecordsetEx(rstSelect)
                        End If
                        mGlob.CloseDBConnectionEx(cnADO)
                    End If
                End If
            End If

        Catch ex As Exception
            '''Error occurred while trying to load the shares enumerated to the treeview
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "LoadSharesToTreeView")
        End Try
        Return LoadSharesFromDatabase
    End Function

    ''To traverse through all the server nodes and enumerate the shared folders in each server
    Public Sub TraverseEachServerNodeAndEnumerateShares(ByRef RootNode As TreeNode)
        Try
            ' Direct children tagged "scanserver" lose their "#SHARE#" and "#USER_NAME#" children
            ' and are re-enumerated as "ParentText\NodeText" with refresh on: "FS01" under "CORP"
            ' becomes "CORP\FS01", which skips the status check, enumerates, then loads shares
            ' under that node.
            If RootNode.Nodes.Count > 0 Then
                '''Each server node below the domain node will be scanned for shared folders and user names
                For Each ServerNode As TreeNode In RootNode.Nodes
                    If ServerNode.Tag = "scanserver" Then
                        '''If the server is rescanned the existing shares and user name should get deleted
                        If ServerNode.Nodes.ContainsKey("#SHARE#") = True Then
                            ServerNode.Nodes("#SHARE#").Remove()
                        End If
                        If ServerNode.Nodes.ContainsKey("#USER_NAME#") = True Then
                            ServerNode.Nodes("#USER_NAME#").Remove()
                        End If
                        ProcessManualUserServerInput(ServerNode.Parent.Text & "\" & ServerNode.Text, True, ServerNode, True)
                        ' DoEvents lets the form repaint and handle input between servers.
                        System.Windows.Forms.Application.DoEvents()
                    End If
                    ' Each child's whole subtree is then walked by the recursive helper.
                    TraverseSubNodeAndEnumerateShares(ServerNode)
                Next
            End If
        Catch ex As Exception
            ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "LoadSharesToTreeView")
        End Try
    End Sub


    ''' <summary>
    ''' Has no handler of its own; errors go to the caller, so from
    ''' TraverseEachServerNodeAndEnumerateShares they reach its Catch and are logged.
    ''' </summary>
    Public Sub TraverseSubNodeAndEnumerateShares(ByRef SubNode As TreeNode)

        If SubNode.Tag = "scanserver" Then
            If SubNode.Nodes.ContainsKey("#SHARE#") = True Then
                SubNode.Nodes("#SHARE#").Remove()
            End If
            If SubNode.Nodes.ContainsKey("#USER_NAME#") = True Then
                SubNode.Nodes("#USER_NAME#").Remove()
            End If
            ProcessManualUserServerInput(SubNode.Parent.Text & "\" & SubNode.Text, True, SubNode, True)
            System.Windows.Forms.Application.DoEvents()
        End If

        ' Recursion runs after the scan, so share nodes just added are visited too; their tags
        ' begin with the share-key prefix instead of "scanserver", so they are not scanned again.
        If SubNode.Nodes.Count > 0 Then
            For Each Node As TreeNode In SubNode.Nodes
                TraverseSubNodeAndEnumerateShares(Node)
            Next
        End If
    End Sub

#End Region

End Class
End Namespace
