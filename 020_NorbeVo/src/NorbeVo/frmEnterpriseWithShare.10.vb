' Fills a domain tree view with that domain's computers, read from a servers table, and looks up
' the stored credentials for a domain. AddDomainComputersToTree builds its query for the active
' back end: 0 reads a local list file through late-bound ADODB, and 1 reads a SQL database whose
' table name carries a configured prefix. If the table has no rows for the domain, the shared
' library is asked to gather the domain's computers first. The rows then become child nodes,
' grouped into domain controllers and other computers. GetComputerDomainNameUserNamePasswordList
' packs a server name, a domain and that domain's credentials into one object; both methods log
' failures instead of raising them.
Imports ARKWECommon

Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
Inherits System.Windows.Forms.Form

	''' <summary>
	''' The return value is set to True once the query text is built, and nothing sets it back. So
	''' an error raised before that point leaves the default False, while any later error still
	''' returns True after logging.
	''' </summary>
	Private Function AddDomainComputersToTree(ByRef tvwComputers As System.Windows.Forms.TreeView, ByRef nodDomain As System.Windows.Forms.TreeNode, ByRef blnSelected As Boolean, ByRef strImageKey As String, Optional ByRef strDomainName As String = "", Optional ByRef blnUseNodeText As Boolean = True) As Boolean
		On Error GoTo ErrHandler
		Dim blnFound As Boolean
		Dim objConnection As Object = Nothing
		Dim nodServer As TreeNode
		Dim nodGroup As TreeNode
		Dim objRecordset As Object = Nothing
		Dim objValue1, objValue2 As Object
		Dim blnDone As Boolean
		Dim strDomain As String
		' The domain comes from the node text only when blnUseNodeText is set and a node is
		' passed; otherwise strDomainName is used.
		If blnUseNodeText And Not nodDomain Is Nothing Then
			strDomain = nodDomain.Text
		Else
			strDomain = strDomainName
		End If
		Dim strQuery As String = String.Empty
		objValue1 = Nothing
		objValue2 = Nothing
		blnFound = False
		blnDone = False
		If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
			strQuery = "Select * from [tblServers]"
		ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
			strQuery = "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
		End If

		AddDomainComputersToTree = True
		Dim strServerType As String
		Dim strServerTypeEx As String
		' Doubling single quotes keeps a name such as O'Neil valid inside the SQL literal
		' ('O''Neil'). When no rows exist for the domain, GetComputersInDomain is run first so the
		' query below has something to read.
		If Not ARKWECommon.mGlob.HasData(strQuery & " where DomainName='" & Replace(strDomain, "'", "''") & "'", IIf(ARKWECommon.ADConnectionManager.BackEndDatabase = 0, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True), ARKWECommon.ADConnectionManager.GetSQLDBName())) Then
			ARKWECommon.Utilities.GetComputersInDomain(strDomain, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True))
		End If
		If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
			' The local back end uses a forward-only, read-only, client-side recordset, which is
			' enough for the single pass made over the rows below.
			objConnection = CreateObject("ADODB.Connection")
			objRecordset = CreateObject("ADODB.Recordset")
			ARKWECommon.mGlob.OpenConnection(objConnection, ARKWECommon.mGlob.CurrentPath("ARKMain.lst", True))
			ARKWECommon.mGlob.OpenRecordSet(objRecordset, "Select * from tblServers where DomainName='" & Replace(strDomain, "'", "''") & "'", objConnection, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
		ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
			If ARKWECommon.mGlob.OpenDBConnectionEx(objConnection, ARKWECommon.ADConnectionManager.GetSQLDBName()) Then
				ARKWECommon.mGlob.OpenRecordsetEx(objConnection, objRecordset, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & Replace(strDomain, "'", "''") & "'")
			End If
		End If

		' Two modes follow. Expanding an existing domain node works in place on its children.
		' Otherwise the whole tree view is cleared and rebuilt.
		If blnUseNodeText And Not nodDomain Is Nothing Then
			' An empty result keeps the node's first child, presumably a placeholder added when
			' the node was created. That child is relabelled and given error icons instead of
			' being removed.
			If objRecordset.EOF Then
				nodDomain.FirstNode.Text = "No Servers/Workstations found"
				nodDomain.ImageKey = "domainerror"
				nodDomain.FirstNode.ImageKey = "computererror"
				nodDomain.FirstNode.SelectedImageKey = "computererror"
			Else
				' The first child is removed before real hosts are added, so it never sits among
				' them.
				nodDomain.Nodes.Item(0).Remove()
				While Not objRecordset.EOF
					strServerType = objRecordset("Server Type").Value.ToString()
					' Rows whose Server Type is exactly "DC" go under a "DC" group node created on
					' first use. Every other value goes under the "WKC" group.
					If strServerType = "DC" Then
						If Not nodDomain Is Nothing Then
							If Not nodDomain.Nodes.ContainsKey("DC") Then
								nodGroup = nodDomain.Nodes.Add("DC", "Domain Controllers")
								nodGroup.Tag = "DC"
							End If
							' Child keys are "D" + domain text + "\" + host name; for example,
							' domain CORP and host SRV1 give "DCORP\SRV1". The ContainsKey check
							' means that expanding the same domain again adds no duplicate host
							' nodes.
							If Not nodDomain.Nodes.Item("DC").Nodes.ContainsKey("D" & nodDomain.Text & "\" & objRecordset("Host Name").Value) Then
								nodServer = nodDomain.Nodes.Item("DC").Nodes.Add("D" & nodDomain.Text & "\" & objRecordset("Host Name").Value, objRecordset("Host Name").Value, strImageKey, strImageKey)
								' The check box follows the image key: a node is ticked only when
								' strImageKey is "checked".
								nodServer.Checked = (strImageKey = "checked")
								nodServer.Tag = "server"
								If blnSelected Then nodServer.SelectedImageKey = "greencomputersel"
							End If
						Else
							tvwComputers.Nodes.Add("D" & strDomain & "\" & objRecordset("Host Name").Value, objRecordset("Host Name").Value, strImageKey, strImageKey).Tag = "server"
						End If
					Else
						If Not nodDomain Is Nothing Then
							If Not nodDomain.Nodes.ContainsKey("WKC") Then
								nodGroup = nodDomain.Nodes.Add("WKC", "Servers/Workstations")
								nodGroup.Tag = "WKC"
							End If
							If Not nodDomain.Nodes.Item("WKC").Nodes.ContainsKey("D" & nodDomain.Text & "\" & objRecordset("Host Name").Value) Then
								nodServer = nodDomain.Nodes.Item("WKC").Nodes.Add("D" & nodDomain.Text & "\" & objRecordset("Host Name").Value, objRecordset("Host Name").Value, strImageKey, strImageKey)
								nodServer.Checked = (strImageKey = "checked")
								nodServer.Tag = "server"
								If blnSelected Then nodServer.SelectedImageKey = "greencomputersel"
							End If
						Else
							tvwComputers.Nodes.Add("D" & strDomain & "\" & objRecordset("Host Name").Value, objRecordset("Host Name").Value, strImageKey, strImageKey).Tag = "server"
						End If
					End If
					objRecordset.MoveNext()
				End While
			End If
		Else
			' In this mode the tree is emptied first. When nodDomain is Nothing, each host becomes
			' a top-level node keyed from strDomain rather than from node text.
			tvwComputers.Nodes.Clear()
			If objRecordset.EOF Then
				' An empty result leaves a single message node with an empty key and the domain
				' error icon.
				tvwComputers.Nodes.Add("", "No Servers/Workstations found", "domainerror")
			Else
				While Not objRecordset.EOF
					strServerTypeEx = objRecordset("Server Type").Value.ToString()
					If strServerTypeEx = "DC" Then
						If Not nodDomain Is Nothing Then
							If Not nodDomain.Nodes.ContainsKey("DC") Then
								nodGroup = nodDomain.Nodes.Add("DC", "Domain Controllers")
								nodGroup.Tag = "DC"
							End If
							If Not nodDomain.Nodes.Item("DC").Nodes.ContainsKey("D" & nodDomain.Text & "\" & objRecordset("Host Name").Value) Then
								nodServer = nodDomain.Nodes.Item("DC").Nodes.Add("D" & nodDomain.Text & "\" & objRecordset("Host Name").Value, objRecordset("Host Name").Value, strImageKey, strImageKey)
								nodServer.Tag = "server"
								nodServer.Checked = (strImageKey = "checked")
								If blnSelected Then nodServer.SelectedImageKey = "greencomputersel"
							End If
						Else
							tvwComputers.Nodes.Add("D" & strDomain & "\" & objRecordset("Host Name").Value, objRecordset("Host Name").Value, strImageKey, strImageKey).Tag = "server"
						End If
					Else
						If Not nodDomain Is Nothing Then
							If Not nodDomain.Nodes.ContainsKey("WKC") Then
								nodGroup = nodDomain.Nodes.Add("WKC", "Servers/Workstations")
								nodGroup.Tag = "WKC"
							End If
							If Not nodDomain.Nodes.Item("WKC").Nodes.ContainsKey("D" & nodDomain.Text & "\" & objRecordset("Host Name").Value) Then
								nodServer = nodDomain.Nodes.Item("WKC").Nodes.Add("D" & nodDomain.Text & "\" & objRecordset("Host Name").Value, objRecordset("Host Name").Value, strImageKey, strImageKey)
								nodServer.Tag = "server"
								nodServer.Checked = (strImageKey = "checked")
								If blnSelected Then nodServer.SelectedImageKey = "greencomputersel"
							End If
						Else
							tvwComputers.Nodes.Add("D" & strDomain & "\" & objRecordset("Host Name").Value, objRecordset("Host Name").Value, strImageKey, strImageKey).Tag = "server"
						End If
					End If
					objRecordset.MoveNext()
				End While
			End If
		End If
' Both the normal path and the error handler (through Resume Cleanup) arrive here. The recordset
' and connection are then closed with the helper pair that matches the back end used to open them.
Cleanup:
		If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
			ARKWECommon.mGlob.CloseRecordset(objRecordset, True)
			ARKWECommon.mGlob.CloseConnection(objConnection)
		Else
			ARKWECommon.mGlob.CloseRecordsetEx(objRecordset)
			ARKWECommon.mGlob.CloseDBConnectionEx(objConnection)
		End If
		Exit Function
ErrHandler:
		' The error number and description are logged, and control resumes at Cleanup, so callers
		' never see the exception.
		ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomainex")
		Resume Cleanup
	End Function

	''' <summary>
	''' Returns a credential object for the given server and domain. The user name and password are
	''' filled by ADConnectionManager, which writes back through its ByRef arguments. If the lookup
	''' throws, the object still comes back, holding whatever was set before the failure.
	''' </summary>
	Public Function GetComputerDomainNameUserNamePasswordList(ByVal ServerName As String, ByVal Handle As Integer, ByVal strDomainName As String) As ARKWECommon.DomainUserNameandPasswordInfo
		Dim strLocation, strClass As String
		strLocation = String.Empty
		strClass = String.Empty
		Dim ownDomainUserNamePassword As New DomainUserNameandPasswordInfo
		Try
			ownDomainUserNamePassword.ServerName = ServerName
			ownDomainUserNamePassword.DomainName = strDomainName
			ARKWECommon.ADConnectionManager.GetUserNamePasswordForDomain(ownDomainUserNamePassword.DomainName, ownDomainUserNamePassword.UserName, ownDomainUserNamePassword.Password)
		Catch ex As Exception
			' Only the logging happens here. The function still falls through and returns the
			' object, so callers must check for empty credentials themselves.
			ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "GetComputerDomainNameUserNamePasswordList")
		End Try
		GetComputerDomainNameUserNamePasswordList = ownDomainUserNamePassword
	End Function

End Class 'frmEnterpriseWithShare
End Namespace
