' Looks up stored options for scheduled or folder-permission reports in a database and provides
' small helpers for report-selection trees, lists and grids. Both database routines follow the
' same path: open a connection, open a recordset from a built SQL string, copy values from the
' first row into ByRef outputs, then close the recordset and the connection. BackEndDatabase picks
' the helpers each time: when it is 0 they are the mGlob OpenConnection/OpenRecordSet/Close ones,
' otherwise the Ex variants with a table prefix from GetSQLTablesName plus strResName.
Namespace ReportSelection
Partial Module DomainTreeBuilder
    ''' <summary>
    ''' Reads a task's scheduled reports and reports the category of the first report, plus whether
    ''' that report needs a users list or a shares list. The optional outputs are set only when the
    ''' caller passes a value that is not Nothing, so passing any placeholder asks for that result.
    ''' If the task has no rows, every output keeps its incoming value.
    ''' </summary>
    Public Sub GetScheduledReportUserAndShareListSelectionProperties(ByRef strTaskName As String, ByRef strDBName As String, _
                                                                    ByVal strResName As String, _
                                                                      Optional ByRef vScheduledReportCategory As Object = Nothing, _
                                                              Optional ByRef vReportRequiresUsersListSelection As Object = Nothing, Optional ByRef vReportRequiresSharesListSelection As Object = Nothing)

        Dim objConnection As Object = Nothing, rsReportsMap As Object = Nothing, xReports As Object = Nothing
        Dim blnOpenConnection As Boolean = False, blnOpenRecordset As Boolean = False
        Dim enumReportCategory As PowerExportForm.ReportCategory

        ' The same BackEndDatabase test is repeated before every open and close, so both paths
        ' stay paired for the life of the call.
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
            objConnection = CreateObject("ADODB.Connection")
            blnOpenConnection = ARKWECommon.mGlob.OpenConnection(objConnection, strDBName)
        Else
            blnOpenConnection = OpenDBConnectionEx(objConnection, strDBName)
        End If
        If blnOpenConnection = True Then
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                rsReportsMap = CreateObject("ADODB.Recordset")
                blnOpenRecordset = ARKWECommon.mGlob.OpenRecordSet(rsReportsMap, "Select [TaskName], [Report Name], [Export], [Export Path], [Export Format], [Print], [Printer] from [tblScheduledReports] where taskname=" & _
                                        Quotes(strTaskName) & " order by [Report Name]", _
                                         objConnection)
            Else
                blnOpenRecordset = ARKWECommon.mGlob.OpenRecordsetEx(objConnection, rsReportsMap, "Select [TaskName], [Report Name], [Export], [Export Path], [Export Format], [Print], [Printer] from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & strResName & "tblScheduledReports] where taskname=" & _
                                           Quotes(strTaskName) & " order by [Report Name]")
            End If
            If blnOpenRecordset = True Then
                ' Only the first row is read; rows are sorted by [Report Name], so for a task with
                ' reports "A" and "B" the category comes from "A".
                If Not rsReportsMap.EOF Then
                    xReports = New WelraTor.Reports()
                    enumReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_Unknown
                    ' The value set on the line above is replaced at once by the lookup; it is
                    ' only a starting value.
                    enumReportCategory = xReports.GetReportCategoryIDForReport(rsReportsMap.Fields("Report Name").Value)
                    If Not IsNothing(vScheduledReportCategory) Then vScheduledReportCategory = enumReportCategory

                    ' Unknown and domain user resource categories never need list selection, so
                    ' both flags are forced to False without asking Reports.
                    If enumReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_Unknown Or _
                            enumReportCategory = PowerExportForm.ReportCategory.BuiltinReportCategory_DOMAIN_USER_RESOURCE_REPORTS Then
                        If Not IsNothing(vReportRequiresUsersListSelection) Then vReportRequiresUsersListSelection = False
                        If Not IsNothing(vReportRequiresSharesListSelection) Then vReportRequiresSharesListSelection = False
                    Else
                        If Not IsNothing(vReportRequiresUsersListSelection) Then
                            ' The flag is cleared first and then overwritten by the Reports lookup
                            ' for the same report name.
                            vReportRequiresUsersListSelection = False
                            vReportRequiresUsersListSelection = xReports.IsUsersListSelectionRequired(rsReportsMap.Fields("Report Name").Value)
                        End If
                        If Not IsNothing(vReportRequiresSharesListSelection) Then
                            vReportRequiresSharesListSelection = False
                            vReportRequiresSharesListSelection = xReports.IsSharesListSelectionRequired(rsReportsMap.Fields("Report Name").Value)
                        End If
                    End If
                    xReports = Nothing
                End If
                ' The recordset is closed inside the success branch, and the connection just after
                ' it.
                If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                    ARKWECommon.mGlob.CloseRecordset(rsReportsMap)
                Else
                    CloseRecordsetEx(rsReportsMap)
                End If
            End If
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                ARKWECommon.mGlob.CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If
        ' These close calls run whether or not the earlier opens succeeded, so the close helpers
        ' receive objects that may be Nothing or already closed.
        xReports = Nothing
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
            ARKWECommon.mGlob.CloseRecordset(rsReportsMap)
        Else
            CloseRecordsetEx(rsReportsMap)
        End If
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
            ARKWECommon.mGlob.CloseConnection(objConnection)
        Else
            CloseDBConnectionEx(objConnection)
        End If
    End Sub
    ''' <summary>
    ''' Empties RootNode's children and leaves RootNode itself in place; a Nothing root does
    ''' nothing.
    ''' </summary>
    Public Sub ClearChildNodes(ByRef objTreeview As System.Windows.Forms.TreeView, ByRef RootNode As System.Windows.Forms.TreeNode)

        If RootNode Is Nothing Then Exit Sub

        ' The count check guards the Do loop, whose body always runs at least once. Each pass
        ' removes the current first child, and the loop ends when RootNode.FirstNode is Nothing.
        If RootNode.GetNodeCount(False) > 0 Then
            Do
                objTreeview.Nodes.Remove(RootNode.Nodes(0))
            Loop While RootNode.FirstNode IsNot Nothing
        End If
    End Sub
    ''' <summary>
    ''' Returns True as soon as the ListView holds at least one item, whatever that item's selection
    ''' or check state is. An empty list leaves the result at its default False.
    ''' </summary>
    Public Function IsAnySharedFolderSelectedInListview(ByVal objListView As System.Windows.Forms.ListView) As Boolean
        Dim j As Int16

        For j = 0 To objListView.Items.Count - 1
            IsAnySharedFolderSelectedInListview = True
            Exit For
        Next j

    End Function
    ''' <summary>
    ''' Only the top-level nodes of the TreeView are checked; a checked child under an unchecked
    ''' parent is not counted. The first checked node ends the loop with True.
    ''' </summary>
    Public Function IsAnySharedFolderSelectedInTreeview(ByVal objListView As System.Windows.Forms.TreeView) As Boolean
        Dim j As Int16

        For j = 0 To objListView.Nodes.Count - 1
            If objListView.Nodes(j).Checked = True Then
                IsAnySharedFolderSelectedInTreeview = True
                Exit For
            End If
        Next j

    End Function
    ''' <summary>
    ''' Returns the zero-based index of the first column whose header, wrapped in square brackets,
    ''' equals strFieldName, or -1 if none matches. The caller must pass the bracketed form: a
    ''' header "Owner" matches "[Owner]" but not "Owner".
    ''' </summary>
    Public Function IsFieldPresentInGrid(ByRef objGrid As Object, ByVal strFieldName As String) As Int16
        Dim j As Int16
        IsFieldPresentInGrid = -1
        For j = 0 To objGrid.ColumnCount - 1
            If "[" & objGrid.Columns(j).HeaderText & "]" = strFieldName Then
                IsFieldPresentInGrid = j
                Exit For
            End If
        Next j
    End Function
    ''' <summary>
    ''' Loads the stored level options for a folder permission report, found by report ID, task name
    ''' or both, into the ByRef outputs. Only blnHideIdenticalPermissions is reset up front. The
    ''' other outputs are written only when a matching row exists, and keep the caller's values
    ''' otherwise.
    ''' </summary>
    Public Sub GetFolderPermBuiltinReportLevelOptions(ByVal strDBFullPath As String, ByVal strReportID As String, _
                            ByRef blnHideIdenticalPermissions As Boolean, _
                            ByVal strResName As String, _
                            ByRef blnIncludeMembership As Boolean, ByRef blnIncludeSid As String, _
                            ByRef strValidateFolders As String, ByRef strSkip As String, ByRef strValdSMTpServer As String, _
                            ByRef strValdMailBody As String, ByRef strValdMailSubject As String, ByRef strValdFromAddress As String, _
                            ByRef strValdToaddress As String, _
                            Optional ByVal strTaskName As String = "")
' Any runtime error jumps to L1, which logs it and resumes at the cleanup in L0.
On Error GoTo L1
        Dim objConnection As Object = Nothing, rsFolderMembership As Object = Nothing
        Dim blnOpenConnection As Boolean = False, blnOpenRecordset As Boolean = False
        Dim strCriteria As String, strSQL As String

        blnHideIdenticalPermissions = False
        ' With both the report ID and the task name empty, no query runs and only the hide flag is
        ' changed.
        If Not ISEmpty(strReportID) Or Not ISEmpty(strTaskName) Then
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                objConnection = CreateObject("ADODB.Connection")
                blnOpenConnection = ARKWECommon.mGlob.OpenConnection(objConnection, strDBFullPath)
                ' On this path the table name is used without the strResName prefix, so it is
                ' cleared before the SQL is built.
                strResName = ""
            Else
                blnOpenConnection = OpenDBConnectionEx(objConnection, strDBFullPath)
            End If

            If blnOpenConnection Then
                strCriteria = vbNullString
                ' The trailing space lets the WHERE clause be appended directly.
                strSQL = "SELECT * FROM [" & ARKWECommon.ADConnectionManager.GetSQLTablesName() & strResName & "tblFolderPermReportLevelOptions] "
                If Not ISEmpty(strReportID) Then
                    strCriteria = "WHERE [ReportID] = " & Quotes(strReportID)
                End If
                ' The criteria join with AND when both keys are given. For example, report "R1"
                ' and task "T" give WHERE [ReportID] = (quoted R1) AND [TaskName] = (quoted T);
                ' task alone gives WHERE [TaskName] = (quoted T).
                If Not ISEmpty(strTaskName) Then
                    If Not ISEmpty(strCriteria) Then
                        strCriteria = strCriteria & " AND [TaskName] = " & Quotes(strTaskName)
                    Else
                        strCriteria = " WHERE [TaskName] = " & Quotes(strTaskName)
                    End If
                End If
                strSQL = strSQL & strCriteria
                If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                    rsFolderMembership = CreateObject("ADODB.Recordset")
                    blnOpenRecordset = ARKWECommon.mGlob.OpenRecordSet(rsFolderMembership, strSQL, objConnection)
                Else
                    blnOpenRecordset = ARKWECommon.mGlob.OpenRecordsetEx(objConnection, rsFolderMembership, strSQL)
                End If
                If blnOpenRecordset = True Then
                    If Not rsFolderMembership.EOF Then
                        ' Yes/no columns are stored as text; only the exact value "Y" gives True,
                        ' and any other value gives False.
                        blnHideIdenticalPermissions = IIf(rsFolderMembership.Fields("Hide Identical Permissions").Value = "Y", True, False)
                        blnIncludeMembership = IIf(rsFolderMembership.Fields("Include Membership").Value = "Y", True, False)
                        blnIncludeSid = IIf(rsFolderMembership.Fields("Include SID").Value = "Y", True, False)
                        ' The text fields are read with ToString and copied as stored, without any
                        ' checks.
                        strValidateFolders = rsFolderMembership.Fields("CanValidate").Value.ToString
                        strSkip = rsFolderMembership.Fields("SkipCollection").Value.ToString
                        strValdSMTpServer = rsFolderMembership.Fields("ValdSMTPServer").Value.ToString
                        strValdMailBody = rsFolderMembership.Fields("ValdMailBody").Value.ToString
                        strValdMailSubject = rsFolderMembership.Fields("ValdMailSubject").Value.ToString
                        strValdFromAddress = rsFolderMembership.Fields("ValdFromAddress").Value.ToString
                        strValdToaddress = rsFolderMembership.Fields("ValdToAddress").Value.ToString
                    End If

                    If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                        ARKWECommon.mGlob.CloseRecordset(rsFolderMembership)
                    Else
                        CloseRecordsetEx(rsFolderMembership)
                    End If
                End If
                If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                    ARKWECommon.mGlob.CloseConnection(objConnection)
                Else
                    CloseDBConnectionEx(objConnection)
                End If
            End If
        End If

' The normal path also falls through to L0, so these checks run after the earlier closes as well
' as after an error. Each object that is still not Nothing is closed again through the helper that
' matches the back end.
L0:
        If rsFolderMembership IsNot Nothing Then
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                ARKWECommon.mGlob.CloseRecordset(rsFolderMembership)
            Else
                CloseRecordsetEx(rsFolderMembership)
            End If
        End If
        If objConnection IsNot Nothing Then
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                ARKWECommon.mGlob.CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If
        Exit Sub
L1:
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetFolderPermBuiltinReportLevelOptions")
        ' Resume L0 clears the error state and continues at the cleanup, so the caller never sees
        ' the error and only the log records it.
        Resume L0
    End Sub
End Module
End Namespace
