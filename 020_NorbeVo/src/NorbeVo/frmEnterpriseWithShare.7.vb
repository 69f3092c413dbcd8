' Lists the computers of one domain from the servers table of the configured back end (an Access
' list file or SQL Server) and adds them to a TreeView for share browsing. If the table has no
' rows for the domain, GetComputersInDomain is called with the domain and the list file path
' before the table is read. Each row becomes a checkable node under a "Domain Controllers" or
' "Servers/Workstations" group beneath the domain node, with a "#SHARE#" child holding the text
' "Searching for shares". The recordset and connection are closed through one Cleanup label on
' both the normal and the error path.
Imports ARKWECommon
Imports Microsoft.VisualBasic.Compatibility
Imports System.IO

Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Returns False only if an error is raised before the return value is set to True; any later
	''' error is logged and the function still returns True.
	''' </summary>
	Private Function GetComputersInDomainexForShares(ByRef oTree As TreeView, ByRef DomainNode As TreeNode, ByRef bSelectedImage As Boolean, ByRef sChkCompuModifier As String, Optional ByRef Domain As String = "", Optional ByRef bStartFromSerial As Boolean = True) As Boolean
		On Error GoTo ErrorHandler
		
		Dim bFound As Boolean
		Dim cn As Object = Nothing
		Dim DCNode, ServerNode As TreeNode
		Dim rs As Object = Nothing
		Dim Value As Object
		Dim rsZ As Object
		Dim i As Boolean
		Dim domainModified As String
		Dim sDomainFilter As String
		Dim sQuery As String
		' The domain comes from the node text when starting from a domain node, otherwise from the
		' Domain argument.
		If bStartFromSerial And Not DomainNode Is Nothing Then
			domainModified = DomainNode.Text
		Else
			domainModified = Domain
		End If
		' Doubling quotes keeps the name inside the SQL literal, so O'Reilly becomes O''Reilly.
		sDomainFilter = Replace(domainModified, "'", "''")
		sQuery = ""
		rsZ = Nothing
		Value = Nothing
		bFound = False
		i = False
		If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
			sQuery = "Select * from [tblServers]"
		ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then 
			sQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
		End If
		GetComputersInDomainexForShares = True
		
		' The existence check uses the list file path for Access or the SQL database name
		' otherwise, matching the back end that is read below.
		If Not HasData(sQuery & " where DomainName='" & sDomainFilter & "'", IIf(ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access, mGlob.CurrentPath("ARKMain.lst", True), ADConnectionManager.GetSQLDBName())) Then
			ARKWECommon.Utilities.GetComputersInDomain(domainModified, mGlob.CurrentPath("ARKMain.lst", True))
		End If
		
		If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
			cn = CreateObject("ADODB.Connection")
			rs = CreateObject("ADODB.Recordset")
			OpenConnection(cn, mGlob.CurrentPath("ARKMain.lst", True))
			OpenRecordSet(rs, "Select * from tblServers where DomainName='" & sDomainFilter & "'", cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
		ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then 
			If OpenDBConnectionEx(cn, ADConnectionManager.GetSQLDBName()) Then
				OpenRecordsetEx(cn, rs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where DomainName='" & sDomainFilter & "'")
			End If
		End If
		
		' This branch expects the domain node to already have a first child, which becomes the
		' "not found" message or is removed before real nodes are added.
		If bStartFromSerial And Not DomainNode Is Nothing Then
			If rs.EOF Then
				DomainNode.FirstNode.Text = "No Servers/Workstations found"
				DomainNode.ImageKey = "domainerror"
				DomainNode.FirstNode.ImageKey = "computererror"
				DomainNode.FirstNode.SelectedImageKey = "computererror"
			Else
				DomainNode.Nodes(0).Remove()
				Do While Not rs.EOF
					' Only the exact value "DC" goes to the controller group; every other type,
					' including an empty one, goes to the workstation group.
					Select Case rs("Server Type").value.ToString
						Case "DC"
							If Not DomainNode Is Nothing Then
								If Not DomainNode.Nodes.ContainsKey("DC") Then
									DCNode = DomainNode.Nodes.Add("DC", "Domain Controllers")
									DCNode.Tag = "DC"
								End If
								' Keys are "D" + domain text + "\" + host name, so host SRV1 in
								' domain CORP gets "DCORP\SRV1"; the check stops a repeated call
								' from adding the same computer twice.
								If Not DomainNode.Nodes("DC").Nodes.ContainsKey("D" & DomainNode.Text & "\" & rs("Host Name").value) Then
									ServerNode = DomainNode.Nodes("DC").Nodes.Add("D" & DomainNode.Text & "\" & rs("Host Name").value, rs("Host Name").value, "unchecked1", "unchecked1")
									' The node starts checked only when the modifier is exactly
									' "checked", and unchecked for any other text.
									ServerNode.Checked = (sChkCompuModifier = "checked")
									ServerNode.Tag = "server"
									' Each new computer node gets one child keyed "#SHARE#", which
									' also gives it an expand button.
									If Not ServerNode.Nodes.ContainsKey("#SHARE#") Then
										ServerNode.Nodes.Add("#SHARE#", "Searching for shares").Tag = "#SHARE#"
										ServerNode.Nodes("#SHARE#").ImageKey = "#SHARE#"
									End If
									' The green selected image is set only when the caller asks
									' for it; otherwise the node keeps "unchecked1" as its
									' selected image.
									If bSelectedImage Then
										ServerNode.SelectedImageKey = "greencomputersel"
									End If
								End If
							Else
								oTree.Nodes.Add("D" & domainModified & "\" & rs("Host Name").value, rs("Host Name").value, "unchecked1", "unchecked1").Tag = "server"
							End If
						Case Else
							If Not DomainNode Is Nothing Then
								If Not DomainNode.Nodes.ContainsKey("WKC") Then
									DCNode = DomainNode.Nodes.Add("WKC", "Servers/Workstations")
									DCNode.Tag = "WKC"
								End If
								If Not DomainNode.Nodes("WKC").Nodes.ContainsKey("D" & DomainNode.Text & "\" & rs("Host Name").value) Then
									ServerNode = DomainNode.Nodes("WKC").Nodes.Add("D" & DomainNode.Text & "\" & rs("Host Name").value, rs("Host Name").value, "unchecked1", "unchecked1")
									ServerNode.Checked = (sChkCompuModifier = "checked")
									ServerNode.Tag = "server"
									If Not ServerNode.Nodes.ContainsKey("#SHARE#") Then
										ServerNode.Nodes.Add("#SHARE#", "Searching for shares").Tag = "#SHARE#"
										ServerNode.Nodes("#SHARE#").ImageKey = "#SHARE#"
									End If
									If bSelectedImage Then
										ServerNode.SelectedImageKey = "greencomputersel"
									End If
								End If
							Else
								oTree.Nodes.Add("D" & domainModified & "\" & rs("Host Name").value, rs("Host Name").value, "unchecked1", "unchecked1").Tag = "server"
							End If
					End Select
					rs.MoveNext()
				Loop 
			End If
		Else
			' Without a starting domain node the whole tree is emptied first, so an empty result
			' leaves a single "No Servers/Workstations found" entry at the root.
			oTree.Nodes.Clear()
			If rs.EOF Then
				oTree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
			Else
				Do While Not rs.EOF
					Select Case rs("Server Type").value.ToString
						' The grouping here repeats the domain-node branch, except that Tag is set
						' before Checked.
						Case "DC"
							If Not DomainNode Is Nothing Then
								If Not DomainNode.Nodes.ContainsKey("DC") Then
									DCNode = DomainNode.Nodes.Add("DC", "Domain Controllers")
									DCNode.Tag = "DC"
								End If
								If Not DomainNode.Nodes("DC").Nodes.ContainsKey("D" & DomainNode.Text & "\" & rs("Host Name").value) Then
									ServerNode = DomainNode.Nodes("DC").Nodes.Add("D" & DomainNode.Text & "\" & rs("Host Name").value, rs("Host Name").value, "unchecked1", "unchecked1")
									ServerNode.Tag = "server"
									ServerNode.Checked = (sChkCompuModifier = "checked")
									If Not ServerNode.Nodes.ContainsKey("#SHARE#") Then
										ServerNode.Nodes.Add("#SHARE#", "Searching for shares").Tag = "#SHARE#"
										ServerNode.Nodes("#SHARE#").ImageKey = "#SHARE#"
									End If
									If bSelectedImage Then
										ServerNode.SelectedImageKey = "greencomputersel"
									End If
								End If
							Else
								' Root-level computer nodes use domainModified in their key and
								' are added without a duplicate-key check.
								oTree.Nodes.Add("D" & domainModified & "\" & rs("Host Name").value, rs("Host Name").value, "unchecked1", "unchecked1").Tag = "server"
							End If
						Case Else
							If Not DomainNode Is Nothing Then
								If Not DomainNode.Nodes.ContainsKey("WKC") Then
									DCNode = DomainNode.Nodes.Add("WKC", "Servers/Workstations")
									DCNode.Tag = "WKC"
								End If
								If Not DomainNode.Nodes("WKC").Nodes.ContainsKey("D" & DomainNode.Text & "\" & rs("Host Name").value) Then
									ServerNode = DomainNode.Nodes("WKC").Nodes.Add("D" & DomainNode.Text & "\" & rs("Host Name").value, rs("Host Name").value, "unchecked1", "unchecked1")
									ServerNode.Tag = "server"
									ServerNode.Checked = (sChkCompuModifier = "checked")
									If Not ServerNode.Nodes.ContainsKey("#SHARE#") Then
										ServerNode.Nodes.Add("#SHARE#", "Searching for shares").Tag = "#SHARE#"
										ServerNode.Nodes("#SHARE#").ImageKey = "#SHARE#"
									End If
									If bSelectedImage Then
										ServerNode.SelectedImageKey = "greencomputersel"
									End If
								End If
							Else
								oTree.Nodes.Add("D" & domainModified & "\" & rs("Host Name").value, rs("Host Name").value, "unchecked1", "unchecked1").Tag = "server"
							End If
					End Select
					rs.MoveNext()
				Loop 
			End If
		End If
' Reached after the loop ends and, through Resume, after any logged error, so the recordset and
' connection are released either way.
Cleanup: 
		' The close calls are chosen by back end to match how the connection and recordset were
		' opened.
		If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
			CloseRecordset(rs, True)
			CloseConnection(cn)
		Else
			CloseRecordsetEx(rs)
			CloseDBConnectionEx(cn)
		End If
		Exit Function
		
ErrorHandler: 
		' The error is logged under the module name "mGlob" with this function's name.
		WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomainexForShares")
		Resume Cleanup
	End Function
End Class
End Namespace
