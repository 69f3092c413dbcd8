' Replays a saved schedule onto the enterprise tree view. Given a report name, it reads the
' tblSchedules rows whose STab matches. For each row it finds or adds the matching tree node, sets
' its Checked state, and then calls tvwEnterprise_NodeMouseClick directly so the form reacts as if
' the node had been clicked. One method works from domains and the other from full host keys. Both
' open the TempScheduleInfo database either as an Access ADODB connection or through the other
' backend's Ex helpers, and both clear blnIgnoreNodeClicks before replaying rows. Each runs under
' a wait cursor between a LockWindowUpdate call on the form handle and LockWindowUpdate(0).
Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared by both methods, which set it to False once their schedule recordset opens and before
    ''' any node is toggled or any simulated click is sent.
    ''' </summary>
    Private blnIgnoreNodeClicks As Boolean

	''' <summary>
	''' This reads the tblSchedules rows whose STab equals strReportName and marks the matching domains and
	''' hosts in tvwEnterprise.
	''' </summary>
	Private Sub SelectScheduledDomains(ByRef objTreeView As Object, ByVal strReportName As String, ByVal blnUseDomainScanOption As Boolean)
		
		' A failing statement is skipped and execution continues with the next one, so an error
		' does not leave the method early and the cursor and window-update reset at the end still
		' run.
		On Error Resume Next
		
		Dim tmpDBConn As Boolean
		Dim nCount As Short
		Dim cnADO As Object = Nothing
		Dim rsADO As Object = Nothing
		Dim rsADO1 As Object = Nothing
		Dim bOpenRS, bOpenRS1 As Boolean
		Dim sFindNode As System.Windows.Forms.TreeNode = Nothing
		
		tmpDBConn = False
		bOpenRS = False
		bOpenRS1 = False
		
        Dim sSQL, sKey, ResTableName As String

        ' Stays empty on the Access backend, so table names there carry only the GetSQLTablesName
        ' prefix inside the brackets.
        ResTableName = String.Empty
		
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		' Paired with LockWindowUpdate(0) at the end of the method, where the cursor also goes
		' back to Default.
		mGlob.LockWindowUpdate(Handle.ToInt32)
		
        'Open the Connection
        If ARKWECommon.ADConnectionManager.BackEndDatabase = TargetDatabase.AccessDatabase Then
            cnADO = CreateObject("ADODB.Connection")
            tmpDBConn = ARKWECommon.mGlob.OpenConnection(cnADO, objDbHandler.DbName("TempScheduleInfo"))
        Else
            tmpDBConn = ARKWECommon.mGlob.OpenDBConnectionEx(cnADO, objDbHandler.SingleSQLDbName("TempScheduleInfo"))
            ResTableName = objDbHandler.GetTableResName("TempScheduleInfo")
        End If

        ' All queries and closes run only when the connection opened; otherwise the method just
        ' restores the cursor and window updating.
        If tmpDBConn = True Then

            'Get the recordset from the tblSchedules, depending upon the Source Table ID
            sSQL = "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & ResTableName & "tblSchedules] where [STab] = " & mGlob.Quotes(strReportName)
            ' Access gets a client-side, dynamic, pessimistically locked recordset; the other
            ' backend calls OpenRecordsetEx with no cursor options passed.
            If (ARKWECommon.ADConnectionManager.BackEndDatabase = TargetDatabase.AccessDatabase) Then
                rsADO = CreateObject("ADODB.Recordset")
                bOpenRS = ARKWECommon.mGlob.OpenRecordSet(rsADO, sSQL, cnADO, ARKWECommon.mGlob.CursorTypeEnum.adOpenDynamic, ARKWECommon.mGlob.LockTypeEnum.adLockPessimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
            Else
                bOpenRS = ARKWECommon.mGlob.OpenRecordsetEx(cnADO, rsADO, sSQL)
            End If

            If bOpenRS Then
                blnIgnoreNodeClicks = False
                ' Here we will loop thru the recordset

                If Not rsADO.EOF() Then
                    ' When blnUseDomainScanOption is False, GetDomainScanOption is not consulted and every row's Src
                    ' Name goes to FindOrAddDomainAndSelectNodeinTree with True.
                    If blnUseDomainScanOption = True Then
                        Do While Not rsADO.EOF()

                            ' A result of 0 passes the whole domain to FindOrAddDomainAndSelectNodeinTree. Any other value walks
                            ' that domain's hosts from tblDomainSummaryHostsList one by one.
                            nCount = GetDomainScanOption(rsADO("Src Name").value, strReportName, "", True)

                            Select Case nCount
                                Case 0
                                    FindOrAddDomainAndSelectNodeinTree(rsADO("Src Name").value, True)
                                Case Else
                                    'Here, we will look up the database Table tblDomainSummaryHostsList
                                    'for the Source Name and select the [Host Name] and Domain Name fields
                                    If (ARKWECommon.ADConnectionManager.BackEndDatabase = TargetDatabase.AccessDatabase) Then
                                        rsADO1 = CreateObject("ADODB.Recordset")
                                        ' On Access the host table is named directly, without the
                                        ' bracketed prefix and resource name that the other
                                        ' backend's query adds.
                                        bOpenRS1 = ARKWECommon.mGlob.OpenRecordSet(rsADO1, "Select DomainName, [Host Name] from tblDomainSummaryHostsList where DomainName = " & mGlob.Quotes(rsADO("Src Name").value), cnADO, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockReadOnly, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
                                    Else
                                        bOpenRS1 = ARKWECommon.mGlob.OpenRecordsetEx(cnADO, rsADO1, "Select DomainName, [Host Name] from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & ResTableName & "tblDomainSummaryHostsList] where DomainName = " & mGlob.Quotes(rsADO("Src Name").value))
                                    End If

                                    If bOpenRS1 Then

                                        'Here, we will Loop through the recordset till the eof
                                        Do While Not rsADO1.EOF()
                                            ' The host node key is "D", the domain, a backslash
                                            ' and the host name; for domain CORP and host PC1 this
                                            ' gives "DCORP\PC1".
                                            sKey = "D" & rsADO1("DomainName").value & "\" & rsADO1("Host Name").value

                                            'Here, we will loop through the treeview control and look for the treenode
                                            sFindNode = Nothing
                                            ' Find searches every tree level. When nothing
                                            ' matches, indexing the empty array raises an error
                                            ' that is skipped, so sFindNode keeps the Nothing set
                                            ' just before it rather than the previous host's node.
                                            sFindNode = objTreeView.Nodes.Find(sKey, True)(0)
                                            If sFindNode IsNot Nothing Then
                                                ' Cleared first so that the toggle below turns an
                                                ' existing host node on.
                                                sFindNode.Checked = False
                                            Else
                                                ' When the host key is not in the tree yet, the
                                                ' domain is found or added with False, unlike the
                                                ' whole-domain case, which passes True.
                                                Call FindOrAddDomainAndSelectNodeinTree(rsADO1("DomainName").value, False)
                                            End If

                                            ' change this domain's and domain name's checked status
                                            tvwEnterprise.Nodes.Find(sKey, True)(0).Checked = IIf(tvwEnterprise.Nodes.Find(sKey, True)(0).Checked = False, True, False)

                                            ' The line above inverts Checked on the tvwEnterprise
                                            ' node. The handler is then called directly with no
                                            ' mouse button, zero clicks and position (0,0), so it
                                            ' sees the new Checked value for this host.
                                            tvwEnterprise_NodeMouseClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.Nodes.Find(sKey, True)(0), System.Windows.Forms.MouseButtons.None, 0, 0, 0))


                                            rsADO1.MoveNext()
                                        Loop

                                        If (ARKWECommon.ADConnectionManager.BackEndDatabase = TargetDatabase.AccessDatabase) Then
                                            ARKWECommon.mGlob.CloseRecordset(rsADO1, True)
                                        Else
                                            ARKWECommon.mGlob.CloseRecordsetEx(rsADO1)
                                        End If
                                    End If
                            End Select

                            rsADO.MoveNext()
                        Loop
                    Else
                        Do While Not rsADO.EOF()

                            FindOrAddDomainAndSelectNodeinTree(rsADO("Src Name").value, True)

                            rsADO.MoveNext()
                        Loop
                    End If
                End If
                ARKWECommon.mGlob.CloseRecordset(rsADO, True)
            End If
            ARKWECommon.mGlob.CloseConnection(cnADO)
        End If
		mGlob.LockWindowUpdate(0)
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
	End Sub
	''' <summary>
	''' Uses the same connection and schedule query as SelectScheduledDomains, but each Src Name is
	''' a full host key of the form D&lt;domain&gt;\&lt;host&gt;. The domain part is cut out, that
	''' domain is found or added, and the host node's Checked state is inverted before a simulated
	''' click.
	''' </summary>
	Private Sub SelectScheduledHosts(ByRef objTreeView As Object, ByRef strReportName As String, ByRef blnUseDomainScanOption As Boolean)
		
		On Error Resume Next
		
		Dim tmpDBConn As Boolean
		Dim cnADO As Object = Nothing
		Dim rsADO As Object = Nothing
		Dim bOpenRS As Boolean
        Dim sSQL, ResTableName As String
		Dim nFindNode As System.Windows.Forms.TreeNode = Nothing
		
		tmpDBConn = False
		bOpenRS = False

        ResTableName = String.Empty
		
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		mGlob.LockWindowUpdate(Handle.ToInt32)
		
        'Open the Connection
        If ARKWECommon.ADConnectionManager.BackEndDatabase = TargetDatabase.AccessDatabase Then
            cnADO = CreateObject("ADODB.Connection")
            tmpDBConn = ARKWECommon.mGlob.OpenConnection(cnADO, objDbHandler.DbName("TempScheduleInfo"))
        Else
            tmpDBConn = ARKWECommon.mGlob.OpenDBConnectionEx(cnADO, objDbHandler.SingleSQLDbName("TempScheduleInfo"))
            ResTableName = objDbHandler.GetTableResName("TempScheduleInfo")
        End If

        If tmpDBConn = True Then
            'Get the recordset from the tblSchedules, depending upon the Source Table ID
            sSQL = "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & ResTableName & "tblSchedules] where [STab] = " & mGlob.Quotes(strReportName)
            If (ARKWECommon.ADConnectionManager.BackEndDatabase = TargetDatabase.AccessDatabase) Then
                rsADO = CreateObject("ADODB.Recordset")
                bOpenRS = ARKWECommon.mGlob.OpenRecordSet(rsADO, sSQL, cnADO, ARKWECommon.mGlob.CursorTypeEnum.adOpenDynamic, ARKWECommon.mGlob.LockTypeEnum.adLockPessimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
            Else
                bOpenRS = ARKWECommon.mGlob.OpenRecordsetEx(cnADO, rsADO, sSQL)
            End If

            If bOpenRS Then
                blnIgnoreNodeClicks = False
                ' Here we will loop thru the recordset

                If Not rsADO.EOF() Then
                    Do While Not rsADO.EOF()

                        If nFindNode IsNot Nothing Then
                            nFindNode.ImageKey = "unchecked"
                            nFindNode.SelectedImageKey = "unchecked"
                        Else
                            ' Takes the text between the leading character and the first
                            ' backslash. For "DCORP\PC1", InStr gives 6, so Mid starts at 2 with
                            ' length 4 and yields "CORP". With no backslash the length would be
                            ' -2; Mid then raises an error and the call is skipped.
                            Call FindOrAddDomainAndSelectNodeinTree(Mid(rsADO("Src Name").value, 2, InStr(rsADO("Src Name").value, "\") - 2), False)
                        End If
                        ' Inverts rather than forces the state, so a host already checked becomes
                        ' unchecked. The Src Name is trimmed before use as the node key. If no
                        ' node has that key, the index error is skipped, and the same happens for
                        ' the click on the next line.
                        tvwEnterprise.Nodes.Find(Trim(rsADO("Src Name").value), True)(0).Checked = IIf(tvwEnterprise.Nodes.Find(Trim(rsADO("Src Name").value), True)(0).Checked = True, False, True)
                        ' The click handler runs after the toggle, with the same synthetic
                        ' arguments as in the domain method, so it sees the updated Checked value.
                        tvwEnterprise_NodeMouseClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.Nodes.Find(Trim(rsADO("Src Name").value), True)(0), System.Windows.Forms.MouseButtons.None, 0, 0, 0))

                        rsADO.MoveNext()
                    Loop
                End If
                ' The recordset and the connection are each closed with the helper for the backend
                ' that opened them: the plain helpers for Access and the Ex helpers otherwise.
                If (ARKWECommon.ADConnectionManager.BackEndDatabase = TargetDatabase.AccessDatabase) Then
                    ARKWECommon.mGlob.CloseRecordset(rsADO, True)
                Else
                    ARKWECommon.mGlob.CloseRecordsetEx(rsADO)
                End If
            End If
            If (ARKWECommon.ADConnectionManager.BackEndDatabase = TargetDatabase.AccessDatabase) Then
                ARKWECommon.mGlob.CloseConnection(cnADO)
            Else
                ARKWECommon.mGlob.CloseDBConnectionEx(cnADO)
            End If
        End If
		mGlob.LockWindowUpdate(0)
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
	End Sub
End Class
End Namespace
