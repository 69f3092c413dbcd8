' Rebuilds rows of the tblSchedules table in the TempScheduleInfo database from two tree views,
' and checks whether the enterprise tree holds a checked scannable node. Both rebuild routines
' follow one pattern. They open an ADO connection suited to the Access or SQL back end. For each
' report node in the first tree they delete its old rows, save its host input option, open an
' empty recordset and append one row per usable source node from the second tree, then close
' recordset and connection in a Finally block. The check walks tvwEnterprise depth first, with
' getCheckedNodes sharing a ByRef flag that stops the walk at the first match.
Imports Microsoft.VisualBasic.Compatibility
Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Replaces the schedule rows of each report node in tvw with one row per usable node in
    ''' DeleteICONS. Rows for the "Domains-Trust" report are only deleted and re-added when
    ''' AddDomains allows it, while the host input option is saved for every report either way. With
    ''' AllServers a row records the report level and host input option; otherwise it is marked as a
    ''' selected report.
    ''' </summary>
    Private Sub DeleteSelectedReports(ByRef tvw As Object, ByRef DeleteICONS As Object, ByRef AllServers As Boolean, ByRef reportHostInputOpt As SELLETOCommon.mVariables.ReportHostInputOptionEnum, Optional ByVal szProfileName As String = "", Optional ByVal iScanProfType As SELLETOCommon.mVariables.ScanProfileTypeEnum = 0)
		Dim cnt As Short
		Dim cnt1 As Short
		Dim rs As Object
		Dim cn As Object
		Dim inICON As Boolean
		Dim bDelReportsAllowed As Boolean
		Dim recordsEffected As Boolean
		Dim strReportName As String
		Dim strTempReportName As String
		Dim reportTable As String = String.Empty
		Dim success As Boolean
		rs = Nothing
		cn = Nothing
		success = False
		recordsEffected = False
        ' AddDomains runs before any connection is opened, and its result gates only the
        ' "Domains-Trust" report below.
        bDelReportsAllowed = AddDomains(tvwApplyToReports, gobjReportInfo.IsDomainReport)

		' Only the SQL back end fetches a table name part from GetTableResName; with Access,
		' reportTable stays empty.
		If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.ACCESS Then
			cn = CreateObject("ADODB.Connection")
			success = SELLETOCommon.mGlob.OpenConnection(cn, objDbHandler.DbName("TempScheduleInfo"))
		ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.SQLCONNECTIONOBJECT Then
			success = SELLETOCommon.mGlob.OpenDBConnectionEx(cn, objDbHandler.SingleSQLDbName("TempScheduleInfo"))
            reportTable = objDbHandler.GetTableResName("TempScheduleInfo")
		End If

		' Any other back end value leaves success False, so nothing is deleted or written.
		If Not success Then Exit Sub

		Try
		For cnt = 0 To tvw.Nodes.Count - 1
			strReportName = tvw.Nodes(cnt).Name
			inICON = True
			If strReportName = "Domains-Trust" Then
				inICON = bDelReportsAllowed
			End If
			' Old rows for this report are removed before new ones are appended, so a report's
			' rows are replaced rather than added to; the name is passed through mGlob.Quotes
			' before it is joined into the SQL text.
			If inICON Then cn.Execute("Delete from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & reportTable & "tblSchedules] where [STab] = " & mGlob.Quotes(strReportName), , adExecuteNoRecords)
            ' Called for every report, including a "Domains-Trust" report whose rows were left
            ' alone.
            SaveReportHostInputOption(strReportName, Nothing, True, reportHostInputOpt, szProfileName, iScanProfType)
			'set recordset object for tblSchedules table
			If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.ACCESS Then
				rs = CreateObject("ADODB.Recordset")
				' The 1=2 condition matches no rows, so the recordset carries only the table's
				' columns and serves as the target for AddNew.
				recordsEffected = SELLETOCommon.mGlob.OpenRecordSet(rs, "Select * from tblSchedules where 1=2", cn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly, SELLETOCommon.mGlob.LockTypeEnum.adLockOptimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
			ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.SQLCONNECTIONOBJECT Then
                recordsEffected = SELLETOCommon.mGlob.OpenRecordsetEx(cn, rs, "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & reportTable & "tblSchedules] where 1=2")
			End If

			If recordsEffected Then
				For cnt1 = 0 To DeleteICONS.Nodes.Count - 1
					' A name without a backslash falls back to the node text. Otherwise the
					' characters from the second position up to the first backslash are used:
					' "xHOST\abc" has the backslash at 6, so Mid(name, 2, 4) gives "HOST".
					If InStr(DeleteICONS.Nodes(cnt1).Name, "\") = 0 Then
						strTempReportName = DeleteICONS.Nodes(cnt1).Text
					Else
						strTempReportName = Mid(DeleteICONS.Nodes(cnt1).Name, 2, InStr(DeleteICONS.Nodes(cnt1).Name, "\") - 2)
					End If
					If inICON Then
						' Empty names and the "No Servers/Workstations found" placeholder node,
						' compared case-insensitively, produce no row.
						If Not mGlob.ISEmpty(strTempReportName) And Not (strTempReportName.ToLower = "No Servers/Workstations found".ToLower) Then
							rs.AddNew()
							If AllServers Then
								rs("Src Name") = strTempReportName
								' RLevel is the part of the report name before its first hyphen:
								' "Domains-Trust" has the hyphen at 8, so Mid(name, 1, 7) gives
								' "Domains".
								rs("RLevel") = Mid(strReportName, 1, InStr(strReportName, "-") - 1)
								rs("STab") = strReportName
								rs("Host Input Option") = reportHostInputOpt
							Else
								rs("Src Name") = strTempReportName
								rs("RLevel") = "Reports"
								rs("STab") = strReportName
								rs("Option") = "Selected"
							End If
							rs.Update()
						End If
					End If
				Next
				' The recordset is closed once per report; the Finally block closes the last one
				' again along with the connection, also when an exception leaves the loop.
				If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.ACCESS Then
					SELLETOCommon.mGlob.CloseRecordset(rs, True)
				Else
					SELLETOCommon.mGlob.CloseRecordsetEx(rs)
				End If
			End If
		Next

		Finally
		If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.ACCESS Then
			SELLETOCommon.mGlob.CloseRecordset(rs, True)
		Else
			SELLETOCommon.mGlob.CloseRecordsetEx(rs)
		End If
		If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.ACCESS Then
			SELLETOCommon.mGlob.CloseConnection(cn)
		Else
			SELLETOCommon.mGlob.CloseDBConnectionEx(cn)
		End If
		End Try
	End Sub

    ''' <summary>
    ''' When domain selection is allowed, returns True if any node in tvwEnterprise, at any depth,
    ''' has the "checked1" image and a server, scanserver or rootscan tag or a tag starting with the
    ''' prefix tested below. When domain selection is off, returns True only if miCheckedDomain is
    ''' 1; otherwise the function's default False is returned.
    ''' </summary>
    Private Function IsEnterpriseNodeSelected() As Boolean
        Dim oNode As TreeNode
        Dim strTag As String
        If mbAllowDomainSelection Then
            For Each oNode In tvwEnterprise.Nodes()
                strTag = CType(oNode.Tag, System.String)
                If oNode.ImageKey = "checked1" AndAlso (oNode.Tag = "server" Or oNode.Tag = "scanserver" Or oNode.Tag = "rootscan" Or strTag.StartsWith("*$^&@")) Then
                    Return True
                Else
                    ' The function's own return value is passed ByRef, so a match found deep in a
                    ' subtree sets it and ends the loop at once.
                    Call getCheckedNodes(oNode, IsEnterpriseNodeSelected)
                    If IsEnterpriseNodeSelected = True Then Exit Function
                End If
            Next
        ElseIf miCheckedDomain = 1 Then
            IsEnterpriseNodeSelected = True
            Exit Function
        End If
        Return IsEnterpriseNodeSelected
    End Function

    ''' <summary>
    ''' Depth-first search that sets isNodeChecked to True on the first matching node and never
    ''' resets it. Once the flag is set, each level of the recursion returns immediately, and the
    ''' children of a matching node are not visited.
    ''' </summary>
    Private Sub getCheckedNodes(ByVal oEnterpriseNode As TreeNode, ByRef isNodeChecked As Boolean)
        Dim oNode As TreeNode
        Dim strNodeTag As String = CType(oEnterpriseNode.Tag, System.String)
        If oEnterpriseNode.ImageKey = "checked1" AndAlso (oEnterpriseNode.Tag = "server" Or oEnterpriseNode.Tag = "scanserver" Or _
                    oEnterpriseNode.Tag = "rootscan" Or strNodeTag.StartsWith("*$^&@")) Then
            isNodeChecked = True
            Exit Sub
        Else
            For Each oNode In oEnterpriseNode.Nodes
                getCheckedNodes(oNode, isNodeChecked)
                If isNodeChecked = True Then Exit Sub
            Next
        End If
    End Sub

    		''' <summary>
    		''' Performs the same delete-and-append pass as DeleteSelectedReports, but every report
    		''' in tvw is cleared and refilled without the AddDomains check. Each row's source name
    		''' is the full Name of the DeleteICONS node, not a part of it.
    		''' </summary>
    		Private Sub DeleteSelectedProReports(ByRef tvw As Object, ByRef DeleteICONS As Object, ByRef AllServers As Boolean, ByRef reportHostInputOpt As SELLETOCommon.mVariables.ReportHostInputOptionEnum, Optional ByVal szProfileName As String = "", Optional ByVal iScanProfType As SELLETOCommon.mVariables.ScanProfileTypeEnum = 0)
        Dim cnt As Short
        Dim cnt1 As Short
        Dim rs As Object
        Dim cn As Object
        Dim recordsEffected As Boolean
        Dim rptLevel As String
        Dim strReportName As String
        Dim strTempReportName As String
        Dim reportTable As String = String.Empty

        rs = Nothing
        cn = Nothing
        Dim success As Boolean = False
        recordsEffected = False

        If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.ACCESS Then
            cn = CreateObject("ADODB.Connection")
            success = SELLETOCommon.mGlob.OpenConnection(cn, objDbHandler.DbName("TempScheduleInfo"))
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.SQLCONNECTIONOBJECT Then
            success = SELLETOCommon.mGlob.OpenDBConnectionEx(cn, objDbHandler.SingleSQLDbName("TempScheduleInfo"))
            reportTable = objDbHandler.GetTableResName("TempScheduleInfo")
        End If
        If Not success Then Exit Sub

        Try
        For cnt = 0 To tvw.Nodes.Count - 1
            strReportName = tvw.Nodes(cnt).Name
            ' The delete is unconditional here, since no report is gated.
            cn.Execute("Delete from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & reportTable & "tblSchedules] where [STab] = " & mGlob.Quotes(strReportName), , adExecuteNoRecords)
            SaveReportHostInputOption(strReportName, Nothing, True, reportHostInputOpt, szProfileName, iScanProfType)
            'set recordset object for tblSchedules table
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.ACCESS Then
                rs = CreateObject("ADODB.Recordset")
                recordsEffected = SELLETOCommon.mGlob.OpenRecordSet(rs, "Select * from tblSchedules where 1=2", cn, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly, SELLETOCommon.mGlob.LockTypeEnum.adLockOptimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
            ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.SQLCONNECTIONOBJECT Then
                recordsEffected = SELLETOCommon.mGlob.OpenRecordsetEx(cn, rs, "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & reportTable & "tblSchedules] where 1=2")
            End If

            If recordsEffected Then

                For cnt1 = 0 To DeleteICONS.Nodes.Count - 1
                    rptLevel = Nothing
                    strTempReportName = DeleteICONS.Nodes(cnt1).Name
                    rptLevel = Mid(strTempReportName, InStr(strTempReportName, "\") + 1)

                    ' Same filter as in DeleteSelectedReports, applied to the full node name.
                    If Not mGlob.ISEmpty(strTempReportName) And Not (strTempReportName.ToLower = "No Servers/Workstations found".ToLower) Then
                        rs.AddNew()
                        If AllServers Then
                            rs("Src Name") = strTempReportName
                            ' As above, "Domains-Trust" yields the level "Domains", the text
                            ' before the first hyphen.
                            rs("RLevel") = Mid(strReportName, 1, InStr(strReportName, "-") - 1)
                            rs("STab") = strReportName
                            rs("Host Input Option") = reportHostInputOpt
                        Else
                            rs("Src Name") = strTempReportName
                            rs("RLevel") = "Reports"
                            rs("STab") = strReportName
                            rs("Option") = "Selected"
                        End If
                        rs.Update()
                    End If
                Next
                ' Closes this report's recordset before the next report opens a new one.
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.ACCESS Then
                    SELLETOCommon.mGlob.CloseRecordset(rs, True)
                Else
                    SELLETOCommon.mGlob.CloseRecordsetEx(rs)
                End If
            End If
        Next
        Finally
        ' Runs even when an exception escapes the loop; rs may already have been closed inside the
        ' loop.
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.ACCESS Then
            SELLETOCommon.mGlob.CloseRecordset(rs, True)
        Else
            SELLETOCommon.mGlob.CloseRecordsetEx(rs)
        End If
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = SELLETOCommon.mVariables.ADODBConnDB.ACCESS Then
            SELLETOCommon.mGlob.CloseConnection(cn)
        Else
            SELLETOCommon.mGlob.CloseDBConnectionEx(cn)
        End If
        End Try
    End Sub

End Class
End Namespace
