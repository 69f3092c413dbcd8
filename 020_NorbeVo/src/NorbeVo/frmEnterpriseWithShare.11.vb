' Builds tree views of network items for this form: the first method lists saved scan profiles
' with their domains and computers, and the second fills domains through one of two enumeration
' routes. Both methods wrap their work the same way. They show a wait cursor, suspend redraw of
' the owning form with LockWindowUpdate, and hold mGlob.Processing True until the fill ends. Every
' profile node hangs under the root key "SCANROOTSlash", so that root must exist before any lookup
' through it.
Imports SELLETOCommon

Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Nodes are keyed by their own names and each Add is guarded by ContainsKey. A call without
	''' AB_Forced therefore only adds missing nodes and never duplicates existing ones.
	''' </summary>
	Public Sub FillTreeWithScanProfileComputersWithDomains(ByRef ATTreeView As TreeView, _
							 ByRef ABOnlyDomains As Boolean, _
							 Optional ByRef ABWithRoot As Boolean = True, _
							 Optional ByRef AStr_SelPict As String = "computers", _
							 Optional ByRef AB_Forced As Boolean = False, _
							 Optional ByRef ShowLine As Boolean = False)
		Dim lViewNodeScanServer As System.Windows.Forms.TreeNode
		Dim lViewNode As System.Windows.Forms.TreeNode
		Dim i As Short

		Dim lStr_DomainName As String
		Dim lArr_ScanProfiles As Object
		Dim lArr_LstProfiles As Object
		Dim lArr_PTypeProfiles As Object
		Dim lArr_DomainsForProfile As Object
		Dim lArr_PisSharedProfiles As Object
		Dim ln As Integer
		Dim lStr_str As String
		Dim lTNode_NewTreeNode1 As System.Windows.Forms.TreeNode

		lViewNodeScanServer = New System.Windows.Forms.TreeNode

		lViewNode = New System.Windows.Forms.TreeNode

		' The wait cursor and the redraw lock set here are undone in the Finally block, so they
		' are restored even if loading throws.
		System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
		ATTreeView.Refresh()
		LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
		Try

		' Clear the former contents
		lArr_ScanProfiles = Nothing
		mGlob.Processing = True
		' Only a forced call clears the tree; otherwise the existing nodes are kept and merged
		' with the new ones.
		If AB_Forced = True Then
			ATTreeView.Nodes.Clear()
		End If

		ATTreeView.ImageList = img16by16

		' The root is created whenever it is absent, whatever ShowLine says, because the profile
		' and placeholder code below indexes Nodes("SCANROOTSlash") directly.
		If ShowLine = True OrElse ATTreeView.Nodes.ContainsKey("SCANROOTSlash") = False Then
			If ATTreeView.Nodes.ContainsKey("SCANROOTSlash") = False Then
				ATTreeView.Nodes.Add("SCANROOTSlash", "Scan Profiles (Computers)")
				ATTreeView.Nodes("SCANROOTSlash").ImageKey = "dots"
				ATTreeView.Nodes("SCANROOTSlash").SelectedImageKey = "dots"
				ATTreeView.Nodes("SCANROOTSlash").NodeFont = New System.Drawing.Font("Tahoma", 8, FontStyle.Bold)
				ATTreeView.Nodes("SCANROOTSlash").Text &= ""
			End If
		End If

		Dim lStr_ErrorLogFilePath As String = CurrentPath("SELLETOErrorLog.Log", True)

		' If no profile array comes back, whether the call returns True or False, a single
		' "SCANROOTempty" placeholder is shown, added only once.
		If GetSavedProfiles(lArr_ScanProfiles, lStr_ErrorLogFilePath, CurrentPathNew("", True)) = True Then
			If lArr_ScanProfiles Is Nothing Then
				If ATTreeView.Nodes("SCANROOTSlash").Nodes.ContainsKey("SCANROOTempty") = False Then
					ATTreeView.Nodes("SCANROOTSlash").Nodes.Add("SCANROOTempty", "<No Profile found. Configure using Scan Profiles Manager.>")
					ATTreeView.Nodes("SCANROOTSlash").Nodes("SCANROOTempty").ImageKey = "dots"
					ATTreeView.Nodes("SCANROOTSlash").Nodes("SCANROOTempty").SelectedImageKey = "dots"
				End If
			Else
				' The nesting is profile, then domain, then computer. For example, profile "P1"
				' with domains "D1" and "D2", where D1 lists "C1" and "C2", gives the paths
				' P1/D1/C1 and P1/D1/C2, plus whatever D2 returns.
				For i = 0 To UBound(lArr_ScanProfiles)
					lArr_LstProfiles = Nothing
					lArr_DomainsForProfile = Nothing
					lArr_PTypeProfiles = Nothing
					lArr_PisSharedProfiles = Nothing
					lStr_DomainName = String.Empty

					lStr_DomainName = lArr_ScanProfiles(i)

					If GetDomainListForScanProfile(lStr_DomainName, lArr_DomainsForProfile, lArr_PTypeProfiles) = True Then
						If Not IsNothing(lArr_DomainsForProfile) Then
							For ln = 0 To UBound(lArr_DomainsForProfile)
								' A fresh list is made for each domain so computers from one
								' domain are not carried into the next.
								lArr_LstProfiles = New List(Of String)
								If GetComputerListForScanProfile(lStr_DomainName, lArr_DomainsForProfile(ln), lArr_LstProfiles, lArr_PisSharedProfiles) = True Then
									If Not IsNothing(lArr_LstProfiles) Then
										For Each lStr_str In lArr_LstProfiles
											' Profile, domain and computer nodes are only added
											' when ABWithRoot is False; with True the loops run
											' but add nothing.
											If ABWithRoot = False Then
												If ATTreeView.Nodes("SCANROOTSlash").Nodes.ContainsKey(lArr_ScanProfiles(i)) = False Then
													lTNode_NewTreeNode1 = ATTreeView.Nodes("SCANROOTSlash").Nodes.Add(lArr_ScanProfiles(i), lArr_ScanProfiles(i), AStr_SelPict, AStr_SelPict)
												End If
												If Not ATTreeView.Nodes("SCANROOTSlash").Nodes.Item(lArr_ScanProfiles(i)).Nodes.ContainsKey(lArr_DomainsForProfile(ln)) Then
													ATTreeView.Nodes("SCANROOTSlash").Nodes.Item(lArr_ScanProfiles(i)).Nodes.add(lArr_DomainsForProfile(ln), lArr_DomainsForProfile(ln))
												End If

												If Not ATTreeView.Nodes("SCANROOTSlash").Nodes.Item(lArr_ScanProfiles(i)).Nodes(lArr_DomainsForProfile(ln)).Nodes.ContainsKey(lStr_str) Then
													lTNode_NewTreeNode1 = New System.Windows.Forms.TreeNode
													lTNode_NewTreeNode1 = ATTreeView.Nodes("SCANROOTSlash").Nodes.Item(lArr_ScanProfiles(i)).Nodes(lArr_DomainsForProfile(ln)).Nodes.Add(lStr_str, lStr_str)
													lTNode_NewTreeNode1.Tag = "scanserver"
													' The placeholder child gives each new computer node
													' an expand glyph before any users are known. Its
													' key and Tag "#USER_NAME#", and the parent's Tag
													' "scanserver", let other handlers recognise these
													' nodes.
													lTNode_NewTreeNode1.Nodes.Add("#USER_NAME#", "Searching for users.....")
													lTNode_NewTreeNode1.Nodes("#USER_NAME#").Tag = "#USER_NAME#"
												End If
											End If
										Next
										lArr_LstProfiles = Nothing
									End If
								End If
							Next
						End If
					End If
				Next i
			End If
		Else
			If lArr_ScanProfiles Is Nothing Then
				If ATTreeView.Nodes("SCANROOTSlash").Nodes.ContainsKey("SCANROOTempty") = False Then
					ATTreeView.Nodes("SCANROOTSlash").Nodes.Add("SCANROOTempty", "<No Profile found. Configure using Scan Profiles Manager.>")
					ATTreeView.Nodes("SCANROOTSlash").Nodes("SCANROOTempty").ImageKey = "dots"
					ATTreeView.Nodes("SCANROOTSlash").Nodes("SCANROOTempty").SelectedImageKey = "dots"
				End If
			End If
		End If

		' With ABWithRoot False the profile root is expanded so the loaded profiles are visible at
		' once.
		If ABWithRoot = True Then
			If lViewNodeScanServer Is Nothing = False Then
				lViewNodeScanServer.Expand()
				ATTreeView.SelectedNode = lViewNodeScanServer
			End If
		Else
			If ATTreeView.Nodes.ContainsKey("SCANROOTSlash") = True Then ATTreeView.Nodes("SCANROOTSlash").Expand()
		End If
		Finally
		' Clearing the processing flag and releasing the window lock are done last, in this order,
		' on every exit path.
		mGlob.Processing = False

		LockWindowUpdate(0)
		System.Windows.Forms.Cursor.Current = Cursors.Default
		End Try
	End Sub

	''' <summary>
	''' Wraps the domain fill in the same cursor, redraw-lock and processing-flag setup, then passes
	''' every argument to the fill routine chosen by the enumeration mode.
	''' </summary>
	Public Sub FillTreeWithDomainsEXWithSeperator(ByRef ATTreeView As TreeView,
												  ByRef ABOnlyDomains As Boolean,
												  Optional ByRef ABWithRoot As Boolean = True,
												  Optional ByRef AStr_SelPict As String = "computers",
												  Optional ByRef AB_Forced As Boolean = False)
		Dim lViewNodeScanServer As System.Windows.Forms.TreeNode

		lViewNodeScanServer = Nothing

		System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
		ATTreeView.Refresh()
		LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)

		' Clear the former contents
		mGlob.Processing = True
		If AB_Forced = True Then
			ATTreeView.Nodes.Clear()
		End If

		ATTreeView.ImageList = img16by16

		' Mode 0 uses this form's FillTreeWithDomainsEX and mode 1 uses ADConnectionManager. Any
		' other mode adds no domains, leaving only the optional clear and the image list change.
		If ADConnectionManager.EnumerationMode = 0 Then
			FillTreeWithDomainsEX(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
		ElseIf ADConnectionManager.EnumerationMode = 1 Then
			ADConnectionManager.GetADDomainsEXWithSeperator(ATTreeView, ABOnlyDomains, ABWithRoot, AStr_SelPict, AB_Forced)
		End If

		If ABWithRoot = True Then
			If lViewNodeScanServer Is Nothing = False Then
				lViewNodeScanServer.Expand()
				ATTreeView.SelectedNode = lViewNodeScanServer
			End If
		End If
		' The flag, redraw lock and cursor are reset only after the chosen fill returns.
		mGlob.Processing = False

		LockWindowUpdate(0)
		System.Windows.Forms.Cursor.Current = Cursors.Default
	End Sub

End Class
End Namespace
