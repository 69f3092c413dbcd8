' Reads and writes report, host-input and domain-scan settings, and keeps tree checkbox images in
' step with node check states. Each database routine picks a data source from the back end: Access
' uses DbName, and the SQL back end uses SingleSQLDbName plus a GetTableResName prefix folded into
' the table name. Each routine then opens a connection and recordset and always closes both at a
' shared exit label, which error handlers also resume to. SavePermissionReportHostInputOption
' clears old settings rows and only then calls SetPermissionReportHostInputOption to write a fresh
' one. The tree helpers count and set "checked1"/"unchecked1" image keys and Checked flags across
' parent and child nodes.
Imports WelraTor
Imports SELLETOCommon.mVariables
Imports SELLETOCommon

Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Deletes every tblReportHostInputSettings row for the report, or for the task when
    ''' IsSearchReport is set. For the SetPermissionForHostInput option it then writes one new row
    ''' through SetPermissionReportHostInputOption. For any other option the method ends with the
    ''' rows removed, so no settings remain for that report or task.
    ''' </summary>
    Public Sub SavePermissionReportHostInputOption(ByRef strReportName As String, ByRef ReportHostInputOption As ReportHostInputOptionEnum, ByRef strProfileName As String, ByRef ScanProfileType As ScanProfileTypeEnum, ByVal Stepno As Integer, Optional ByVal IsSearchReport As Boolean = False, Optional ByVal strSearchReportName As String = Nothing)
        Dim strDbDataSource As String
        Dim strResName As String = String.Empty
        ' A search report keeps its rows in the TempScheduleInfo store; a normal report keeps them
        ' in Reports. strResName stays empty on Access, so only the SQL back end gets the extra
        ' table prefix.
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            If IsSearchReport = False Then
                strDbDataSource = objDbHandler.DbName("Reports")
            Else
                strDbDataSource = objDbHandler.DbName("TempScheduleInfo")
            End If
        Else
            If IsSearchReport = False Then
                strDbDataSource = objDbHandler.SingleSQLDbName("Reports")
                strResName = objDbHandler.GetTableResName("Reports")
            Else
                strDbDataSource = objDbHandler.SingleSQLDbName("TempScheduleInfo")
                strResName = objDbHandler.GetTableResName("TempScheduleInfo")
            End If


        End If

        ' The table name is built as "[" & GetSQLTablesName() & strResName &
        ' "tblReportHostInputSettings]", so the whole composed name is bracketed as one
        ' identifier.
        Dim strTableName As String = "[" + ADConnectionManager.GetSQLTablesName() + strResName + "tblReportHostInputSettings]"
        Dim strSql As String = Nothing

        ' Search reports are keyed by TaskName using strSearchReportName; normal reports are keyed
        ' by Report Name.
        If IsSearchReport = False Then
            strSql = "[Report Name] = " & Quotes(strReportName)
        Else
            strSql = "[TaskName] = " & Quotes(strSearchReportName)
        End If
        strSql = strSql
        ' Zap and ZapSQLTable each receive the table, data source and filter, one for each back
        ' end.
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            Call Zap(strTableName, strDbDataSource, strSql)
        Else
            Call ZapSQLTable(strTableName, strDbDataSource, strSql)
        End If
        ' SetPermissionReportHostInputOption always targets the Reports data source and filters by
        ' Report Name, whatever IsSearchReport was.
        If ReportHostInputOption = ReportHostInputOptionEnum.SetPermissionForHostInput Then

            SetPermissionReportHostInputOption(strReportName, ReportHostInputOption, strProfileName, ScanProfileType, strSearchReportName)

        End If
    End Sub
    ''' <summary>
    ''' Replaces the settings row for a report: it deletes rows with that Report Name and then
    ''' inserts one row holding the option, profile name and profile type. strSearchReportName is
    ''' accepted but not used in the body. Any runtime error is logged, and control resumes at
    ''' Err_Exit so the objects still get closed.
    ''' </summary>
    Public Sub SetPermissionReportHostInputOption(ByVal strReportName As String, ByVal HostInputOption As ReportHostInputOptionEnum, ByVal strProfileName As String, ByVal ProfileType As ScanProfileTypeEnum, ByVal strSearchReportName As String)
        On Error GoTo Err_Handler
        Dim oConnection As Object = Nothing
        Dim oRecordset As Object = Nothing
        Dim isConnectionOpen As Boolean = False
        Dim isRecordsetOpen As Boolean = False
        Dim sSQL, strDbDataSource As String
        Dim strResName As String = String.Empty
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            strDbDataSource = objDbHandler.DbName("Reports")
        Else
            strDbDataSource = objDbHandler.SingleSQLDbName("Reports")
            strResName = objDbHandler.GetTableResName("Reports")

        End If
        Dim strTableName As String = "[" + ADConnectionManager.GetSQLTablesName() + strResName + "tblReportHostInputSettings]"
        ' The delete runs on the same connection just before the insert. Without it, a second save
        ' for the same report would leave the old row next to the new one.
        sSQL = "Delete from " & strTableName & " WHERE [Report Name] = " & Quotes(strReportName)

        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            oConnection = CreateObject("ADODB.Connection")
            isConnectionOpen = OpenConnection(oConnection, strDbDataSource)
        Else

            isConnectionOpen = OpenDBConnectionEx(oConnection, strDbDataSource)
        End If

        ' A failed open skips both the delete and the insert, and jumps straight to the cleanup
        ' block.
        If isConnectionOpen = False Then
            GoTo Err_Exit
        End If
        ' adExecuteNoRecords tells ADO the command returns no rows, so no recordset is built for
        ' the delete.
        oConnection.Execute(sSQL, , adExecuteNoRecords)
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            oRecordset = CreateObject("ADODB.Recordset")
            ' "WHERE 1=2" matches no rows, so the recordset holds the table's columns but no data.
            ' AddNew can then append a row without fetching existing ones. The Access path asks
            ' for an optimistic lock so the recordset can be updated.
            isRecordsetOpen = OpenRecordSet(oRecordset, "SELECT * FROM " & strTableName & " WHERE 1=2", oConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
        Else
            isRecordsetOpen = OpenRecordsetEx(oConnection, oRecordset, "SELECT * FROM " & strTableName & " WHERE 1=2")
        End If
        If isRecordsetOpen = False Then
            GoTo Err_Exit
        End If
        ' The four fields are set and Update commits the new row. Fields not assigned here take
        ' whatever default the table defines.
        With oRecordset
            .AddNew()
            'set report name
            .Fields.Item("Report Name").Value = strReportName

            .Fields.Item("Host Input Option").Value = HostInputOption

            .Fields.Item("Profile Name").Value = strProfileName

            .Fields.Item("Profile Type").Value = ProfileType

            .Update()
        End With

' Cleanup is reached in three ways: normal completion, an early GoTo after a failed open, and
' Resume from the error handler. The recordset is closed before the connection it depends on.
Err_Exit:
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            Call CloseRecordset(oRecordset, True)
        Else
            Call CloseRecordsetEx(oRecordset)
        End If
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            Call CloseConnection(oConnection)
        Else
            Call CloseDBConnectionEx(oConnection)
        End If
        Exit Sub
' The log entry uses the module label "mGlob" and this method's name, then execution resumes at
' the cleanup label.
Err_Handler:
        Call WriteToLog(Err.Number, Err.Description, "mGlob", "SetPermissionReportHostInputOption")
        Resume Err_Exit
    End Sub

    ''' <summary>
    ''' Sets the parent's image to "checked1" only when every direct child of the parent shows
    ''' "checked1"; otherwise the parent gets "unchecked1". Example: with three children of which
    ''' two are "checked1", 2 &lt;&gt; 3, so the parent becomes "unchecked1".
    ''' </summary>
    Public Sub SetParentNodeChkImage(ByRef ANode As TreeNode)
        Dim iChildCount As Integer = 0
        Dim iNodeCount As Integer = 0
        Dim objParentNode As TreeNode
        ' Root nodes have no parent image to update, so the method returns at once.
        If ANode.Parent Is Nothing Then Exit Sub
        If ANode.ImageKey = "checked1" And Not ANode.ImageKey = "checked1" Then Exit Sub
        objParentNode = ANode.Parent
        If Not objParentNode Is Nothing Then
            ' The count compares image keys, while GetNodeCount(False) counts only direct
            ' children, not deeper descendants.
            iChildCount = GetChildchkImgCount(objParentNode)
            iNodeCount = objParentNode.GetNodeCount(False)
            If iChildCount = iNodeCount Then
                objParentNode.ImageKey = "checked1"
            Else
                objParentNode.ImageKey = "unchecked1"
            End If
        End If


    End Sub
    ''' <summary>
    ''' Counts the direct children whose ImageKey is "checked1". The Do...Loop Until reads FirstNode
    ''' before any test, so the node must have at least one child. SetParentNodeChkImage meets this
    ''' because it passes the parent of an existing node.
    ''' </summary>
    Public Function GetChildchkImgCount(ByRef ANode As TreeNode) As Int16
        Dim objChildNode As TreeNode
        Dim iCHildCount As Int16
        objChildNode = ANode.FirstNode
        Do
            If objChildNode.ImageKey = "checked1" Then iCHildCount = iCHildCount + 1
            objChildNode = objChildNode.NextNode
        Loop Until objChildNode Is Nothing
        GetChildchkImgCount = iCHildCount


    End Function

    ''' <summary>
    ''' Sets the check state of the nodes under ANode, three levels deep, to blnCheck. It returns
    ''' how many nodes actually changed. Example: with blnCheck True and two leaf children, one
    ''' already checked, only one Checked value flips, so the result is 1.
    ''' </summary>
    Public Function SetChildNodeschkImage(ByRef ANode As TreeNode, ByRef blnCheck As Boolean) As Short
        Dim objFirstNode, objchildNode, objchildrenNode As TreeNode
        Dim iNodecount As Short
        objFirstNode = ANode.FirstNode
        Do While Not objFirstNode Is Nothing
            ' Children that have their own children are branch nodes; their image key is updated
            ' here, and their children are walked below.
            If objFirstNode.GetNodeCount(False) > 0 Then
                ' The image key is rewritten only when it is already "checked1" or the node is
                ' unchecked. A checked node showing some other image keeps its key. The count
                ' rises only when the key actually differs from the target.
                If objFirstNode.ImageKey = "checked1" Or objFirstNode.Checked = False Then
                    If objFirstNode.ImageKey <> IIf(blnCheck, "checked1", "unchecked1") Then
                        iNodecount = iNodecount + 1
                    End If
                    objFirstNode.ImageKey = IIf(blnCheck, "checked1", "unchecked1")
                End If
                ' Each grandchild gets Checked set first. If it has children, those
                ' great-grandchildren are set too; nodes deeper than that are not visited.
                objchildNode = objFirstNode.FirstNode
                Do While Not objchildNode Is Nothing
                    If objchildNode.Checked = True Or objchildNode.Checked = False Then
                        If objchildNode.Checked <> IIf(blnCheck, True, False) Then iNodecount = iNodecount + 1
                        objchildNode.Checked = IIf(blnCheck, True, False)
                    End If
                    If objchildNode.GetNodeCount(False) > 0 Then
                        'Node has subnodes
                        objchildrenNode = objchildNode.FirstNode
                        Do While Not objchildrenNode Is Nothing
                            If objchildrenNode.Checked = True Or objchildrenNode.Checked = False Then
                                If objchildrenNode.Checked <> IIf(blnCheck, True, False) Then iNodecount = iNodecount + 1

                                objchildrenNode.Checked = IIf(blnCheck, True, False)
                            End If
                            objchildrenNode = objchildrenNode.NextNode
                        Loop
                    Else
                        ' For a leaf grandchild the earlier block has already applied the target
                        ' state. This second assignment therefore changes nothing and adds nothing
                        ' to the count.
                        If objchildNode.Checked = True Or objchildNode.Checked = False Then
                            If objchildNode.Checked <> IIf(blnCheck, True, False) Then iNodecount = iNodecount + 1

                            objchildNode.Checked = IIf(blnCheck, True, False)
                        End If
                    End If

                    objchildNode = objchildNode.NextNode
                Loop
            Else
                ' For a first-level leaf only the Checked flag is set; its image key is left as it
                ' was.
                If objFirstNode.Checked = True Or objFirstNode.Checked = False Then
                    If objFirstNode.Checked <> IIf(blnCheck, True, False) Then iNodecount = iNodecount + 1

                    objFirstNode.Checked = IIf(blnCheck, True, False)
                End If
            End If
            objFirstNode = objFirstNode.NextNode
        Loop
        ' The count is a Short, so a tree with more than 32767 changes would overflow it.
        SetChildNodeschkImage = iNodecount
    End Function
    ''' <summary>
    ''' Selects strProfileName in the combo box when the list contains it. A blank or
    ''' whitespace-only name leaves the combo box unchanged. A non-blank name that is not found
    ''' shows a warning message.
    ''' </summary>
    Public Sub LoadSelectedScanProfile(ByVal strProfileName As String, ByRef ScanProfilesComboBox As ComboBox)
        On Error GoTo errhandler
        Dim matchIndex As Short
        ' Trim means a name of only spaces is treated as empty, and no warning is shown for it.
        If ISEmpty(Trim(strProfileName)) = False Then
            If IsItemPresentInList(ScanProfilesComboBox, strProfileName, matchIndex) Then
                ' IsItemPresentInList fills matchIndex; the text is set only when the returned
                ' index is non-negative.
                If matchIndex >= 0 Then ScanProfilesComboBox.Text = strProfileName
            Else
                MsgBox("The Profile " & Quotes(strProfileName) & " was not found.", MsgBoxStyle.Exclamation, "SELLETO")

            End If
        End If
exitroutine:
        Exit Sub
' Errors are logged under this form's source label, and the method then exits without any further
' change.
errhandler:
        WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "LoadSelectedScanProfile")
        Resume exitroutine
    End Sub

    ''' <summary>
    ''' Returns True as soon as any top-level node is checked. Child nodes are not examined, and an
    ''' empty tree returns False.
    ''' </summary>
    Public Function IsAnySharedFolderSelectedInTreeview(ByVal objListView As TreeView) As Boolean
        Dim iLoopCount As Integer = 0
        Dim blnFlag As Boolean
        Dim iIndex As Short
        ' iLoopCount is always 0 here, so the loop covers indexes 0 to Count - 1.
        For iIndex = iLoopCount To objListView.Nodes.Count - 1
            If objListView.Nodes(iIndex).Checked Then
                blnFlag = True
                Exit For
            End If
        Next
        IsAnySharedFolderSelectedInTreeview = blnFlag

    End Function
    ''' <summary>
    ''' Reads the host-input option, profile name and profile type for a report, optionally narrowed
    ''' to one task. It returns the option as a Short, or 0 when no row matches or anything fails.
    ''' blnFromSchedule picks TempScheduleInfo; otherwise it reads the Schedule store, not Reports.
    ''' </summary>
    Public Function GetReportHostInputOption(ByVal strReportName As String, ByVal strTaskName As String, ByVal blnFromSchedule As Boolean, ByRef strProfileName As String, ByRef ProfileType As ScanProfileTypeEnum) As Short
        On Error GoTo Err_Handler
        Dim oConnection As Object = Nothing
        Dim oRecordset As Object = Nothing
        Dim isConnectionOpen As Boolean = False
        Dim isRecordsetOpen As Boolean = False
        Dim strSql As String
        Dim strDbDataSource As String
        Dim strResName As String = String.Empty
        Dim iRetDbValue As Int16 = 0
        ' The output parameters are reset first, so a caller that gets 0 back also sees Nothing
        ' and ScanProfileTypeEnum.None rather than stale values.
        strProfileName = Nothing
        ProfileType = ScanProfileTypeEnum.None

        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            If blnFromSchedule Then
                strDbDataSource = objDbHandler.DbName("TempScheduleInfo")
            Else
                strDbDataSource = objDbHandler.DbName("Schedule")
            End If

        Else
            If blnFromSchedule Then
                strDbDataSource = objDbHandler.SingleSQLDbName("TempScheduleInfo")
                strResName = objDbHandler.GetTableResName("TempScheduleInfo")
            Else
                strDbDataSource = objDbHandler.SingleSQLDbName("Schedule")
                strResName = objDbHandler.GetTableResName("Schedule")
            End If

        End If
        Dim strTableName As String = "[" + ADConnectionManager.GetSQLTablesName() + strResName + "tblReportHostInputSettings]"
        ' TaskName is added to the filter only when strTaskName is not empty. Example: report "R1"
        ' with an empty task matches every R1 row, and only the first row returned is read.
        strSql = " WHERE [Report Name] = " & Quotes(strReportName)
        If ISEmpty(strTaskName) = False Then
            strSql = strSql & " And [TaskName] = " & Quotes(strTaskName)
        End If

        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            oConnection = CreateObject("ADODB.Connection")
            isConnectionOpen = OpenConnection(oConnection, strDbDataSource)
            ' The recordset is opened only after the connection succeeds. The checks below then
            ' route either failure to cleanup with the default return value.
            If isConnectionOpen Then
                oRecordset = CreateObject("ADODB.Recordset")
                isRecordsetOpen = OpenRecordSet(oRecordset, "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & strTableName & strSql, oConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            End If
        Else
            isConnectionOpen = OpenDBConnectionEx(oConnection, strDbDataSource)
            If isConnectionOpen Then
                isRecordsetOpen = OpenRecordsetEx(oConnection, oRecordset, "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & strTableName & strSql)

            End If
        End If

        If isConnectionOpen = False Then
            GoTo Err_Exit
        End If
        If isRecordsetOpen = False Then GoTo Err_Exit
        ' Only the first matching row is used; any further matching rows are ignored.
        If Not oRecordset.EOF Then
            'get report host input option.
            iRetDbValue = oRecordset.Fields.Item("Host Input Option").Value
            'get profile name.
            strProfileName = oRecordset.Fields.Item("Profile Name").Value
            'get profile type here.
            ProfileType = oRecordset.Fields.Item("Profile Type").Value
        End If
Err_Exit:

        ' The return value is assigned before cleanup. A path that jumps here early therefore
        ' returns the initial 0.
        GetReportHostInputOption = iRetDbValue
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            Call CloseRecordset(oRecordset, True)
        Else
            Call CloseRecordsetEx(oRecordset)
        End If

        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            Call CloseConnection(oConnection)
        Else
            Call CloseDBConnectionEx(oConnection)
        End If

        Exit Function

Err_Handler:
        Call WriteToLog(Err.Number, Err.Description, "mGlob", "GetReportHostInputOption")
        Resume Err_Exit
    End Function
    ''' <summary>
    ''' Works like GetReportHostInputOption, but it always reads the Reports store and filters by
    ''' Report Name alone, with no task or schedule choice. It returns 0 and leaves the outputs at
    ''' Nothing/None when no row matches.
    ''' </summary>
    Public Function GetPermissionReportHostInputOption(ByVal strReportName As String, ByRef strProfileName As String, ByRef ProfileType As ScanProfileTypeEnum) As Short
        On Error GoTo Err_Handler
        Dim oConnection As Object = Nothing
        Dim oRecordset As Object = Nothing
        Dim isConnectionOpen As Boolean = False
        Dim isRecordsetOpen As Boolean = False
        Dim strSql, strDbDataSource As String

        Dim iRetDbValue As Int16 = 0
        ' Defaults are set before any database work, so every exit path, including the error
        ' handler, leaves well-defined outputs.
        strProfileName = Nothing
        ProfileType = ScanProfileTypeEnum.None
        Dim strResName As String = String.Empty

        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            strDbDataSource = objDbHandler.DbName("Reports")
        Else
            strDbDataSource = objDbHandler.SingleSQLDbName("Reports")
            strResName = objDbHandler.GetTableResName("Reports")
        End If
        Dim strTableName As String = "[" + ADConnectionManager.GetSQLTablesName() + strResName + "tblReportHostInputSettings]"
        strSql = " WHERE [Report Name] = " & Quotes(strReportName)
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            oConnection = CreateObject("ADODB.Connection")
            isConnectionOpen = OpenConnection(oConnection, strDbDataSource)
        Else
            isConnectionOpen = OpenDBConnectionEx(oConnection, strDbDataSource)
        End If
        If isConnectionOpen = False Then
            GoTo Err_Exit
        End If
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            oRecordset = CreateObject("ADODB.Recordset")
            isRecordsetOpen = OpenRecordSet(oRecordset, "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & strTableName & strSql, oConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else
            isRecordsetOpen = OpenRecordsetEx(oConnection, oRecordset, "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & strTableName & strSql)
        End If
        If isRecordsetOpen = False Then
            GoTo Err_Exit
        End If
        If Not oRecordset.EOF Then
            'get report host input option.
            iRetDbValue = oRecordset.Fields.Item("Host Input Option").Value
            'get profile name.
            strProfileName = oRecordset.Fields.Item("Profile Name").Value
            'get profile type here.
            ProfileType = oRecordset.Fields.Item("Profile Type").Value
        End If
Err_Exit:
        ' This assignment is reached by normal flow, early GoTo and Resume from the handler alike,
        ' so the function always returns the value read so far.
        GetPermissionReportHostInputOption = iRetDbValue
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            Call CloseRecordset(oRecordset, True)
        Else
            Call CloseRecordsetEx(oRecordset)
        End If
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            Call CloseConnection(oConnection)
        Else
            Call CloseDBConnectionEx(oConnection)
        End If

        Exit Function

Err_Handler:
        Call WriteToLog(Err.Number, Err.Description, "mGlob", "GetPermissionReportHostInputOption")
        Resume Err_Exit
    End Function
    ''' <summary>
    ''' Returns the "Scan Option" value stored for a domain, or 0 when no row matches or an error
    ''' occurs. Filters on TaskName and Report Name are added only for non-empty arguments.
    ''' strReport is ByRef but only read.
    ''' </summary>
    Public Function GetDomainScanOption(ByRef strDomainName As String, Optional ByRef strReport As String = "", Optional ByVal strTaskName As String = "", Optional ByVal blnFromSchedule As Boolean = False) As Short
        On Error GoTo Err_Handler
        Dim oConnection As Object = Nothing
        Dim oRecordset As Object = Nothing
        Dim isConnectionOpen As Boolean = False
        Dim isRecordsetOpen As Boolean = False
        Dim strSql, strDbDataSource As String
        Dim iRetDbValue As Int16 = 0
        Dim strResName As String = String.Empty
        Dim strTableName As String
        ' Both Access branches use the same plain table name and differ only in the database file.
        ' The SQL branches add brackets, the shared prefix and the store-specific resource name.
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            If blnFromSchedule Then
                strTableName = "tblDomainScanOption"
                strDbDataSource = objDbHandler.DbName("TempScheduleInfo")
            Else
                strTableName = "tblDomainScanOption"
                strDbDataSource = objDbHandler.DbName("Schedule")
            End If
        Else
            If blnFromSchedule Then
                strResName = objDbHandler.GetTableResName("TempScheduleInfo")
                strTableName = "[" + ADConnectionManager.GetSQLTablesName() + strResName + "tblDomainScanOption]"
                strDbDataSource = objDbHandler.SingleSQLDbName("TempScheduleInfo")
            Else
                strResName = objDbHandler.GetTableResName("Schedule")
                strTableName = "[" + ADConnectionManager.GetSQLTablesName() + strResName + "tblDomainScanOption]"
                strDbDataSource = objDbHandler.SingleSQLDbName("Schedule")
            End If
        End If
        ' DomainName is always part of the filter. Example: domain "D", task "T" and an empty
        ' report give " where DomainName = ... And [TaskName] = ...", with each value wrapped by
        ' Quotes.
        strSql = " where DomainName = " & Quotes(strDomainName)
        If ISEmpty(strTaskName) = False Then
            strSql = strSql & " And [TaskName] = " & Quotes(strTaskName)
        End If
        ' An empty report name leaves the report out of the filter, so any report's row for the
        ' domain can match.
        If ISEmpty(strReport) = False Then strSql = strSql & " And [Report Name] = " & Quotes(strReport)

        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            oConnection = CreateObject("ADODB.Connection")
            isConnectionOpen = OpenConnection(oConnection, strDbDataSource)
            If isConnectionOpen Then
                oRecordset = CreateObject("ADODB.Recordset")
                isRecordsetOpen = OpenRecordSet(oRecordset, "Select * from " & strTableName & strSql, oConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            End If
        Else
            isConnectionOpen = OpenDBConnectionEx(oConnection, strDbDataSource)
            If isConnectionOpen Then
                isRecordsetOpen = OpenRecordsetEx(oConnection, oRecordset, "Select * from " & strTableName & strSql)
            End If
        End If
        If isConnectionOpen = False Then
            GoTo Err_Exit

        End If
        If isRecordsetOpen = False Then GoTo Err_Exit
        ' Only the first matching row's "Scan Option" is returned; no ordering is requested, so
        ' which row comes first is up to the database.
        If Not oRecordset.EOF Then
            iRetDbValue = oRecordset.Fields.Item("Scan Option").Value
        End If
Err_Exit:
        ' The cleanup block closes the recordset before the connection, matching the order used by
        ' the other data routines.
        GetDomainScanOption = iRetDbValue
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            Call CloseRecordset(oRecordset, True)
        Else
            Call CloseRecordsetEx(oRecordset)
        End If
        If ADConnectionManager.BackEndDatabase = BackEndDatabaseTypeEnum.Access Then
            Call CloseConnection(oConnection)
        Else
            Call CloseDBConnectionEx(oConnection)
        End If

        Exit Function

Err_Handler:
        Call WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainScanOption")
        Resume Err_Exit
    End Function

End Class
End Namespace
