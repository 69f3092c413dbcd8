' Writes the hosts chosen in a host tree into a schedules table for every report in a report tree,
' tests whether anything in the enterprise tree is checked, and fills that tree when the form is
' first activated. Both save methods follow the same order: open a connection chosen by
' BackEndDatabase (0 native, 1 SQL with a table-name prefix), then for each report delete its old
' rows, store its host input option, open an empty recordset, append one row per usable host and
' close the recordset; the connection is closed once after all reports. HasCheckedServer relies on
' the recursive FindCheckedNode, and both read _isSaved, which OnFormActivate sets. OnFormActivate
' also briefly switches the shared BackEndDatabase setting around loading scan profiles.
Namespace ReportSelection
Partial Friend Class EnterpriseForm
    Inherits Form

    ''' <summary>
    ''' Differs from SaveNodeSchedulesFromTrees in two ways: the "Domains-Trust" report is only
    ''' rewritten when the trust check passes, and the stored server name is cut out of the node
    ''' Name when it holds a backslash, otherwise the node Text is used.
    ''' </summary>
    Private Sub SaveSelectedNodeSchedules(ByRef reportTree As Object, ByRef hostTree As Object, ByRef fromSubScope As Boolean, ByRef hostInputOption As AppConstants.HostInputOption2, Optional ByVal scanProfileName As String = "", Optional ByVal profileType As AppConstants.ScanProfileType2 = AppConstants.ScanProfileType2.spTypeUnknown)
        ' Purpose: Update Scheduling tables with the names of the servers which user has selected
        '          in this form for any Runtime Scheduled report.
        Dim blnCheckTrust As Boolean
        Dim deleteTable As Boolean
        Dim blnSuccess As Boolean
        Dim intNodeIdex As Short
        Dim intLoop As Short
        Dim objConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        blnSuccess = False
        Dim blnAddNewRecord As Boolean = False
        Dim strServerName As String
        Dim strReportName As String
        Dim strTableResName As String = String.Empty

        ' The trust check reads tvwApplyToReports, not the reportTree argument, and is computed
        ' once before the loop; its result only matters for the "Domains-Trust" report.
        blnCheckTrust = CheckTrustNodes(tvwApplyToReports, gobjReportInfo.IsDomainReport)

        ' Any BackEndDatabase value other than 0 or 1 leaves blnSuccess False, so nothing is
        ' deleted or written.
        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
            objConnection = CreateObject("ADODB.Connection")
            blnSuccess = ARKWECommon.mGlob.OpenConnection(objConnection, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
            blnSuccess = mGlob.OpenDBConnectionEx(objConnection, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            ' Only the SQL path gets a table resource prefix; on the native path strTableResName
            ' stays empty, so the table name is built from GetSQLTablesName and "tblSchedules"
            ' alone.
            strTableResName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If

        If blnSuccess Then
            For intNodeIdex = 0 To reportTree.Nodes.Count - 1

                strReportName = reportTree.Nodes(intNodeIdex).Name
                ' When deleteTable ends up False, the report's existing rows are kept and the
                ' check further down also stops any new rows being added, yet the host input
                ' option is still saved and a recordset still opened.
                deleteTable = True
                If strReportName = "Domains-Trust" Then
                    deleteTable = blnCheckTrust
                End If
                If deleteTable Then
                    ' Removing the report's previous rows first makes the rows added below replace
                    ' the old selection instead of piling up beside it.
                    objConnection.Execute("Delete from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & strTableResName & "tblSchedules] where [STab] = " & mGlob.Quotes(strReportName), , adExecuteNoRecords)
                End If

                ' Runs for every report whether or not its rows were deleted.
                DomainTreeBuilder.SaveReportHostInputOption(strReportName, Nothing, True, hostInputOption, scanProfileName, profileType)

                If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                    objRecordSet = CreateObject("ADODB.Recordset")
                    ' "where 1=2" matches no rows, so the recordset only supplies the table's
                    ' columns for AddNew; the native path names tblSchedules without any prefix.
                    blnAddNewRecord = ARKWECommon.mGlob.OpenRecordSet(objRecordSet, "Select * from tblSchedules where 1=2", objConnection, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockOptimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
                ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
                    blnAddNewRecord = ARKWECommon.mGlob.OpenRecordsetEx(objConnection, objRecordSet, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & strTableResName & "tblSchedules] where 1=2")
                End If

                If blnAddNewRecord Then
                    For intLoop = 0 To hostTree.Nodes.Count - 1

                        ' A Name containing a backslash yields the text between its first
                        ' character and the backslash: for "#SRV01\x", InStr gives 7 and
                        ' Mid$(Name, 2, 5) gives "SRV01".
                        If InStr(hostTree.Nodes(intLoop).Name, "\") = 0 Then
                            strServerName = hostTree.Nodes(intLoop).Text
                        Else
                            strServerName = Mid$(hostTree.Nodes(intLoop).Name, 2, InStr(hostTree.Nodes(intLoop).Name, "\") - 2)
                        End If

                        If deleteTable = True Then
                            ' Empty names and the placeholder node text, compared
                            ' case-insensitively, produce no row.
                            If Not (mGlob.ISEmpty(strServerName)) And Not (strServerName.ToLower = "No Servers/Workstations found".ToLower) Then
                                objRecordSet.AddNew()
                                ' The sub-scope branch stores the host input option and a level
                                ' taken from the report name; the other branch stores the fixed
                                ' level "Reports" and Option "Selected" instead.
                                If fromSubScope Then
                                    objRecordSet("Src Name") = strServerName
                                    ' The level is the text before the first hyphen:
                                    ' "Domains-Trust" gives InStr 8 and Mid$(…, 1, 7) = "Domains",
                                    ' so report names here need a hyphen.
                                    objRecordSet("RLevel") = Mid$(strReportName, 1, InStr(strReportName, "-") - 1)
                                    objRecordSet("STab") = strReportName
                                    objRecordSet("Host Input Option") = hostInputOption
                                Else
                                    objRecordSet("Src Name") = strServerName
                                    objRecordSet("RLevel") = "Reports"
                                    objRecordSet("STab") = strReportName
                                    objRecordSet("Option") = "Selected"
                                End If

                                objRecordSet.Update()
                            End If
                        End If

                    Next

                    ' The recordset is closed once per report, and only when it opened; the
                    ' connection stays open until every report is processed.
                    If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                        ARKWECommon.mGlob.CloseRecordset(objRecordSet, True)
                    Else
                        mGlob.CloseRecordsetEx(objRecordSet)
                    End If
                End If

            Next
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then    'Native
                ARKWECommon.mGlob.CloseConnection(objConnection)
            Else
                mGlob.CloseDBConnectionEx(objConnection)    'MSSql
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same flow as SaveSelectedNodeSchedules, but every report's old rows are deleted with no
    ''' trust check, and the full node Name is stored as the source name.
    ''' </summary>
    Private Sub SaveNodeSchedulesFromTrees(ByRef reportTree As Object, ByRef hostTree As Object, ByRef fromSubScope As Boolean, ByRef hostInputOption As AppConstants.HostInputOption2, Optional ByVal scanProfileName As String = "", Optional ByVal profileType As AppConstants.ScanProfileType2 = AppConstants.ScanProfileType2.spTypeUnknown)
        Dim blnSuccess As Boolean
        Dim intNodeIdex As Short
        Dim intLoop As Short
        Dim objConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        blnSuccess = False
        Dim blnAddNewRecord As Boolean = False
        Dim strServerName As String
        Dim strReportName As String
        Dim strTableResName As String = String.Empty

        If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
            objConnection = CreateObject("ADODB.Connection")
            blnSuccess = ARKWECommon.mGlob.OpenConnection(objConnection, MainModule.GObj_DataHandler.DbName("TempScheduleInfo"))
        ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
            blnSuccess = mGlob.OpenDBConnectionEx(objConnection, MainModule.GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
            strTableResName = MainModule.GObj_DataHandler.GetTableResName("TempScheduleInfo")
        End If

        If blnSuccess Then
            For intNodeIdex = 0 To reportTree.Nodes.Count - 1
                strReportName = reportTree.Nodes(intNodeIdex).Name

                ' Clears this report's earlier rows so the rows added below replace the previous
                ' selection.
                objConnection.Execute("Delete from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & strTableResName & "tblSchedules] where [STab] = " & mGlob.Quotes(strReportName), , adExecuteNoRecords)
                DomainTreeBuilder.SaveReportHostInputOption(strReportName, Nothing, True, hostInputOption, scanProfileName, profileType)

                If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                    objRecordSet = CreateObject("ADODB.Recordset")
                    blnAddNewRecord = ARKWECommon.mGlob.OpenRecordSet(objRecordSet, "Select * from tblSchedules where 1=2", objConnection, ARKWECommon.mGlob.CursorTypeEnum.adOpenForwardOnly, ARKWECommon.mGlob.LockTypeEnum.adLockOptimistic, ARKWECommon.mGlob.CursorLocationEnum.adUseClient)
                ElseIf ARKWECommon.ADConnectionManager.BackEndDatabase = 1 Then
                    blnAddNewRecord = ARKWECommon.mGlob.OpenRecordsetEx(objConnection, objRecordSet, "Select * from [" & ARKWECommon.ADConnectionManager.GetSQLTablesName & strTableResName & "tblSchedules] where 1=2")
                End If

                If blnAddNewRecord Then
                    For intLoop = 0 To hostTree.Nodes.Count - 1
                        Dim strReportSrc As String = vbNullString
                        strServerName = hostTree.Nodes(intLoop).Name
                        strReportSrc = Mid(strServerName, InStr(strServerName, "\") + 1)
                        ' Empty names and the placeholder node text, compared case-insensitively,
                        ' are skipped.
                        If Not (mGlob.ISEmpty(strServerName)) And Not (strServerName.ToLower = "No Servers/Workstations found".ToLower) Then
                            objRecordSet.AddNew()

                            If fromSubScope Then ' if Entire Report is selected then we are giving the option for loading from subscope so this flag is used to decide whether to load the subScope or not
                                objRecordSet("Src Name") = strServerName
                                ' Takes the text before the first hyphen of the report name, so
                                ' "Domains-Trust" gives "Domains"; the name needs a hyphen for
                                ' this to work.
                                objRecordSet("RLevel") = Mid$(strReportName, 1, InStr(strReportName, "-") - 1)
                                objRecordSet("STab") = strReportName
                                objRecordSet("Host Input Option") = hostInputOption
                            Else
                                objRecordSet("Src Name") = strServerName
                                objRecordSet("RLevel") = "Reports"
                                objRecordSet("STab") = strReportName
                                objRecordSet("Option") = "Selected"
                            End If

                            objRecordSet.Update()

                        End If
                    Next
                    ' The recordset is closed per report when it opened; the connection is closed
                    ' after the loop.
                    If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then
                        ARKWECommon.mGlob.CloseRecordset(objRecordSet, True)
                    Else
                        mGlob.CloseRecordsetEx(objRecordSet)
                    End If
                End If

            Next
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 Then    'Native
                ARKWECommon.mGlob.CloseConnection(objConnection)
            Else
                mGlob.CloseDBConnectionEx(objConnection)    'MSSql
            End If
        End If

    End Sub

    ''' <summary>
    ''' When _isSaved is set, the result is True as soon as any node in tvwEnterprise, at any depth,
    ''' is checked; when it is not, the result is True only if _profileMode is 1, and False
    ''' otherwise.
    ''' </summary>
    Private Function HasCheckedServer() As Boolean
        ' Purpose: Check whether at least one node is selected
        ' Uses: Form.tvwEnterprise

        Dim blnChecked As Boolean
        If _isSaved Then
            '_Get the first node
            For Each nodX As System.Windows.Forms.TreeNode In tvwEnterprise.Nodes
                'Find the next marked name
                If nodX.Checked Then
                    blnChecked = True
                    Exit For
                End If
                ' Reached only when nodX itself is unchecked, so blnChecked is still False as
                ' FindCheckedNode requires; it searches nodX's descendants depth-first.
                FindCheckedNode(nodX, blnChecked)
                If blnChecked Then Exit For
            Next
        ElseIf _profileMode = 1 Then
            blnChecked = True
        End If
        Return blnChecked
    End Function

    ''' <summary>
    ''' blnFound is only ever set to True, never cleared, so callers must pass it in as False.
    ''' </summary>
    Private Sub FindCheckedNode(ByVal node As System.Windows.Forms.TreeNode, ByRef blnFound As Boolean)
        ' Purpose: Set the flag if found any checked child of the 'node' selected
        '          This is a recursive function
        ' Input: node - the node whose child is to be searched.
        '        blnFound - Parameter used for output.
        ' Output: blnFound is set to TRUE when the child is found.

        If node.Checked Then
            blnFound = True
            Exit Sub
        End If
        ' Children are visited depth-first and the walk returns as soon as the flag is set, so
        ' later siblings are not visited.
        Dim cNode As System.Windows.Forms.TreeNode
        '_Get the first node
        For Each cNode In node.Nodes
            'Find the next marked name
            FindCheckedNode(cNode, blnFound)
            'If child is found, set the flag to TRUE
            If blnFound Then Exit Sub
        Next
    End Sub

    ''' <summary>
    ''' The body runs only while _focusOnTabChange is False and sets it True straight away, so later
    ''' activations skip the tree reload; any error is logged and still passes through the ExitSet
    ''' cleanup.
    ''' </summary>
    Private Sub OnFormActivate(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated
        ' Purpose: Fill up the Report information tree with the complete domain list which will be subsequently used
        '          to populate Servers within a selected domain which will actually run the report queries on the network
        Dim strText As String
        Dim blnBackEndRestored As Boolean = False

        On Error GoTo ErrSet

        If Not (_focusOnTabChange) Then

            _focusOnTabChange = True
            Me.Refresh()
            _allowDomainSelection = gobjReportInfo.AllowDomainSelection
            ' A MaximumServerSelection of -1 sets _isSaved, which hides the tree selection below
            ' and makes HasCheckedServer search for checked nodes.
            _isSaved = gobjReportInfo.MaximumServerSelection = -1

            If gobjReportInfo.AllowDomainSelection Then
                ' Domain selection loads the tree in "unchecked" mode and makes cmdOK the
                ' AcceptButton so Enter confirms; otherwise the tree loads in "computers" mode.
                DomainTreeBuilder.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False)

                AcceptButton = cmdOK
            Else
                DomainTreeBuilder.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", False)

            End If

            If _isSaved Then
                tvwEnterprise.HideSelection = True
            Else
                tvwEnterprise.HideSelection = False
            End If

            If (Not gobjReportInfo.IsSearchReport) Then
                ' Keeps the text after the first "|": "Std|Domains" gives InStr 4 and Mid$ from 5,
                ' "Domains"; with no "|" InStr is 0, so the whole name is kept.
                strText = Mid$(gobjReportInfo.ReportName, InStr(gobjReportInfo.ReportName, "|") + 1)
            Else
                strText = gobjReportInfo.TempReportName
            End If

            ' For these two reports on the native backend, the backup backend value is put in
            ' place so LoadSavedProfiles reads from that store; blnBackEndRestored tells the error
            ' handler to reset it.
            If ARKWECommon.ADConnectionManager.BackEndDatabase = 0 And (SelectedBuiltinReportName = "Users and Groups" Or SelectedBuiltinReportName = "Domains") Then
                blnBackEndRestored = True
                ARKWECommon.ADConnectionManager.BackEndDatabase = ARKWECommon.ADConnectionManager.BackEndDatabaseBackUp
            End If
            DomainTreeBuilder.LoadSavedProfiles(cboScanProfiles)

            ' Sets the backend to 0 for these reports whatever its value was before this method
            ' ran.
            If SelectedBuiltinReportName = "Users and Groups" Or SelectedBuiltinReportName = "Domains" Then
                ARKWECommon.ADConnectionManager.BackEndDatabase = 0
            End If

            ' Hosts from the network come from the temporary schedule or, for search reports, from
            ' the report's hosts; permissions reports that are neither domain nor search reports
            ' load none, and a scan-profile option only selects the saved profile in
            ' cboScanProfiles.
            If _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromNetwork Then

                If gobjReportInfo.IsDomainReport Then
                    LoadTempScheduleHosts(tvwEnterprise, strText, gobjReportInfo.IsStandardReport)
                ElseIf gobjReportInfo.IsSearchReport Then
                    LoadReportHostsIntoTree(tvwEnterprise, gobjReportInfo.TempReportName)
                ElseIf Not (gobjReportInfo.IsPermissionsReport) Then
                    LoadTempScheduleHosts(tvwEnterprise, strText, gobjReportInfo.IsStandardReport)
                End If
            ElseIf _hostInputOption = AppConstants.HostInputOption2.HostInputOptionFromScanProfile Then
                DomainTreeBuilder.LoadSelectedScanProfile(_hostInputName, cboScanProfiles)
            End If

            'Make sure something is selected
            If tvwEnterprise.Nodes.Count > 0 Then
                tvwEnterprise.Nodes(0).EnsureVisible()
            End If

        End If
' Both the normal path and the error path end here, so window updates are unlocked and the cursor
' reset either way.
ExitSet:
        DomainTreeBuilder.LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
        Exit Sub
ErrSet:
        ARKWECommon.mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterprise", "Form_Activate")
        ' Puts the backend back to 0 if the error came after the switch to the backup value.
        If blnBackEndRestored Then
            ARKWECommon.ADConnectionManager.BackEndDatabase = 0
        End If
        Resume ExitSet

    End Sub

End Class
End Namespace
