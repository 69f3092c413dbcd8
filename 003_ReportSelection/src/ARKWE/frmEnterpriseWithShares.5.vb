' Re-applies a saved schedule's selections to the enterprise tree. Both routines read the
' tblSchedules rows whose STab matches the given tab from the TempScheduleInfo database, using
' ADODB when BackEndDatabase is 0 and the Ex helpers otherwise. SyncScheduleNodes starts from
' domain names in Src Name: it either selects the domain node by text or, when checking domains
' and the domain's scan option is nonzero, expands it to its host rows. SyncScheduleHostNodes
' starts from host keys directly. Host nodes have their check state flipped and are then passed to
' ProcessNodeClick as a synthetic click, and each routine suspends tree redraw for its whole run.
Imports ARKWECommon
Imports ReportSelection

Namespace ARKWE
Partial Public Class frmEnterpriseWithShares
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Connects to the schedule store, reads the rows for strSTab and updates tree selection from
    ''' their Src Name values; objTree is searched for host nodes, while flips and clicks go to
    ''' tvwEnterprise.
    ''' </summary>
    Private Sub SyncScheduleNodes(ByRef objTree As Object, ByVal strSTab As String, ByVal blnCheckDomains As Boolean)
        ' With On Error Resume Next, a failed open, lookup or index skips only the failing
        ' statement, so LockWindowUpdate(0) and the cursor reset at the end still run.
        On Error Resume Next
        Dim blnConnected As Boolean
        Dim intScanOption As Short
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim objHostRS As Object = Nothing
        Dim blnRSOpened As Boolean, blnHostRSOpened As Boolean
        Dim objNode As TreeNode = Nothing
        blnConnected = False
        blnRSOpened = False
        blnHostRSOpened = False
        Dim strHostPath As String, strSQL As String
        Dim strTableRes As String = String.Empty

        Cursor.Current = Cursors.WaitCursor
        Dim hWnd As IntPtr = Me.Handle
        ' Suspends painting of the form until LockWindowUpdate(0) at the end, so the many node
        ' changes redraw once.
        DomainTreeBuilder.LockWindowUpdate(hWnd.ToInt32())

        ' BackEndDatabase 0 uses a plain ADODB connection and unprefixed table names; any other
        ' value uses the Ex helpers, and strTableRes is prepended to table names.
        If ADConnectionManager.BackEndDatabase = 0 Then
            objConn = CreateObject("ADODB.Connection")
            blnConnected = mGlob.OpenConnection(objConn, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
        Else
            blnConnected = mGlob.OpenDBConnectionEx(objConn, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            strTableRes = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If

        If blnConnected Then
            ' The table name is the SQL tables prefix, then strTableRes (empty on backend 0), then
            ' tblSchedules; strSTab passes through mGlob.Quotes before it is joined in.
            strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTableRes & "tblSchedules] where [STab] = " & mGlob.Quotes(strSTab)
            If ADConnectionManager.BackEndDatabase = 0 Then
                objRS = CreateObject("ADODB.Recordset")
                blnRSOpened = mGlob.OpenRecordSet(objRS, strSQL, objConn, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnRSOpened = mGlob.OpenRecordsetEx(objConn, objRS, strSQL)
            End If

            If blnRSOpened Then
                ' Cleared before the synthetic node clicks below are sent to ProcessNodeClick.
                _isRightButtonDown = False
                If Not objRS.EOF Then
                    If blnCheckDomains Then
                        Do While Not objRS.EOF
                            intScanOption = DomainTreeBuilder.GetDomainScanOption(objRS("Src Name").value, strSTab, "", True)
                            ' A scan option of 0 means the domain row is applied as a whole by its
                            ' text; any other value expands it to the hosts listed in
                            ' tblDomainSummaryHostsList.
                            If intScanOption = 0 Then
                                SelectNodeByText(objRS("Src Name").value, True)
                            Else
                                If ADConnectionManager.BackEndDatabase = 0 Then
                                    objHostRS = CreateObject("ADODB.Recordset")
                                    blnHostRSOpened = mGlob.OpenRecordSet(objHostRS, "Select DomainName, [Host Name] from tblDomainSummaryHostsList where DomainName = " & mGlob.Quotes(objRS("Src Name").value), objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                                Else
                                    blnHostRSOpened = mGlob.OpenRecordsetEx(objConn, objHostRS, "Select DomainName, [Host Name] from [" & ADConnectionManager.GetSQLTablesName() & strTableRes & "tblDomainSummaryHostsList] where DomainName = " & mGlob.Quotes(objRS("Src Name").value))
                                End If

                                If blnHostRSOpened Then
                                    Do While Not objHostRS.EOF
                                        ' Keys have the form "D" + domain + "\" + host; for
                                        ' example, domain CORP and host PC01 give "DCORP\PC01".
                                        strHostPath = "D" & objHostRS("DomainName").value & "\" & objHostRS("Host Name").value
                                        ' Reset first because when Find returns an empty array,
                                        ' the (0) index raises an error that is skipped, so
                                        ' objNode keeps this Nothing and the Else branch runs.
                                        objNode = Nothing
                                        objNode = objTree.Nodes.Find(strHostPath, True)(0)
                                        If objNode IsNot Nothing Then
                                            objNode.Checked = False
                                        Else
                                            SelectNodeByText(objHostRS("DomainName").value, False)
                                        End If
                                        ' Flips the node's Checked state; when objTree is
                                        ' tvwEnterprise, the node was just cleared, so the flip
                                        ' leaves it checked.
                                        tvwEnterprise.Nodes.Find(strHostPath, True)(0).Checked = IIf(Not tvwEnterprise.Nodes.Find(strHostPath, True)(0).Checked, True, False)
                                        ' A click with MouseButtons.None lets ProcessNodeClick
                                        ' apply the new check state as though the user had clicked
                                        ' the node.
                                        ProcessNodeClick(tvwEnterprise, New TreeNodeMouseClickEventArgs(tvwEnterprise.Nodes.Find(strHostPath, True)(0), Windows.Forms.MouseButtons.None, 0, 0, 0))
                                        objHostRS.MoveNext()
                                    Loop
                                    If ADConnectionManager.BackEndDatabase = 0 Then
                                        mGlob.CloseRecordset(objHostRS, True)
                                    Else
                                        mGlob.CloseRecordsetEx(objHostRS)
                                    End If
                                End If
                            End If
                            objRS.MoveNext()
                        Loop
                    Else
                        Do While Not objRS.EOF
                            SelectNodeByText(objRS("Src Name").value, True)
                            objRS.MoveNext()
                        Loop
                    End If
                End If
                ' This recordset is closed with CloseRecordset on both backends, and the
                ' connection with CloseConnection.
                mGlob.CloseRecordset(objRS, True)
            End If
            mGlob.CloseConnection(objConn)
        End If

        DomainTreeBuilder.LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Follows the same flow as SyncScheduleNodes, but takes each Src Name as a full host key and
    ''' flips it directly, with no domain scan check.
    ''' </summary>
    Private Sub SyncScheduleHostNodes(ByRef objTree As Object, ByRef strSTab As String, ByRef blnCheckDomains As Boolean)
        On Error Resume Next
        Dim blnConnected As Boolean
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim blnRSOpened As Boolean
        Dim objNode As TreeNode = Nothing
        blnConnected = False
        blnRSOpened = False
        Dim strSQL As String
        Dim strTableRes As String = String.Empty

        Cursor.Current = Cursors.WaitCursor
        Dim hWnd As IntPtr = Me.Handle
        DomainTreeBuilder.LockWindowUpdate(hWnd.ToInt32())

        If ADConnectionManager.BackEndDatabase = 0 Then
            objConn = CreateObject("ADODB.Connection")
            blnConnected = mGlob.OpenConnection(objConn, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
        Else
            blnConnected = mGlob.OpenDBConnectionEx(objConn, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            strTableRes = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If

        If blnConnected Then
            strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTableRes & "tblSchedules] where [STab] = " & mGlob.Quotes(strSTab)
            If ADConnectionManager.BackEndDatabase = 0 Then
                objRS = CreateObject("ADODB.Recordset")
                blnRSOpened = mGlob.OpenRecordSet(objRS, strSQL, objConn, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnRSOpened = mGlob.OpenRecordsetEx(objConn, objRS, strSQL)
            End If

            If blnRSOpened Then
                _isRightButtonDown = False
                Dim strDomainName As String
                If Not objRS.EOF Then
                    Do While Not objRS.EOF
                        ' objNode is never assigned in this routine, so every row takes the Else
                        ' branch.
                        If objNode IsNot Nothing Then
                            objNode.ImageKey = "unchecked"
                            objNode.SelectedImageKey = "unchecked"
                        Else
                            ' Takes the text between the first character and the first backslash:
                            ' "DCORP\PC01" has "\" at position 6, so Mid(s, 2, 4) gives "CORP".
                            ' Without a backslash the length is negative, Mid raises an error that
                            ' is skipped, and strDomainName keeps its previous value.
                            strDomainName = Mid(objRS("Src Name").value, 2, InStr(objRS("Src Name").value, "\") - 2)
                            SelectNodeByText(strDomainName, False)
                        End If
                        ' Flips the Checked state of the node keyed by the trimmed Src Name before
                        ' the synthetic click below.
                        tvwEnterprise.Nodes.Find(Trim(objRS("Src Name").value), True)(0).Checked = IIf(tvwEnterprise.Nodes.Find(Trim(objRS("Src Name").value), True)(0).Checked, False, True)
                        ProcessNodeClick(tvwEnterprise, New TreeNodeMouseClickEventArgs(tvwEnterprise.Nodes.Find(Trim(objRS("Src Name").value), True)(0), Windows.Forms.MouseButtons.None, 0, 0, 0))
                        objRS.MoveNext()
                    Loop
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.CloseRecordset(objRS, True)
                Else
                    mGlob.CloseRecordsetEx(objRS)
                End If
            End If

            ' Unlike SyncScheduleNodes, the recordset and connection here are closed through the
            ' helpers for the active backend.
            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseConnection(objConn)
            Else
                mGlob.CloseDBConnectionEx(objConn)
            End If
        End If

        ' Releases the redraw lock taken at the start; this line is reached even after errors
        ' because of Resume Next.
        DomainTreeBuilder.LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub

End Class
End Namespace
