' Lets the user pick domains, computers and scan profiles in the enterprise tree, and saves those
' choices to the report databases. DomainTreeBuilder fills the tree from forest domains,
' configured domains or scan-profile computers, and the image key it is given depends on whether
' domain selection is allowed. Host choices are stored as rows of tblHostsListForObjectEnum, keyed
' by report name or, for search reports, by task name. CheckTreeNodesFromSearch reads those rows
' back to re-check the matching nodes. Database work branches on BackEndDatabase: 0 uses ADODB
' connections and recordsets, and 1 uses the mGlob Ex helpers with a table resource prefix.
Imports ARKWECommon
Imports ReportSelection
Imports ReportSelection.DomainTreeBuilder
Imports ReportSelection.MainModule
Imports ARKWECommon.mGlob
Imports ARKWECommon.ADConnectionManager


Namespace ARKWE
Partial Public Class frmEnterpriseWithShares
    Inherits System.Windows.Forms.Form

#Region "'User Defined Function -------------------------'"

    ''' <summary>
    ''' Replaces the stored host list for one report and enumeration object type. Existing rows are
    ''' deleted first, then one row is inserted per entry in objTreeViewHosts, so a repeated call
    ''' with the same list leaves a single copy and an empty list just clears the rows. Search
    ''' reports use the "Power Search" database and are keyed by gobjReportInfo.TempReportName in
    ''' TaskName instead of by report name.
    ''' </summary>
    Private Sub ReplaceReportHosts(ByRef strEnumObjectType As String, ByRef objTreeViewHosts As List(Of String), ByVal strReportName As String)
        Dim blnRetVal As Boolean
        Dim rsFind As Object = Nothing
        Dim objObjectInfo As Object = Nothing
        blnRetVal = False

        Dim blnFlag As Boolean = False
        Dim strResource As String = String.Empty

        ' If BackEndDatabase is neither 0 nor 1, blnRetVal stays False and nothing is deleted or
        ' written. With backend 0, strResource stays empty, so the delete's table name is just the
        ' GetSQLTablesName prefix plus the table.
        If BackEndDatabase = 0 Then
            rsFind = CreateObject("ADODB.Connection")
            If gobjReportInfo.IsSearchReport = False Then
                blnRetVal = OpenConnection(rsFind, GObj_DataHandler.DbName("Reports"))
            Else
                blnRetVal = OpenConnection(rsFind, GObj_DataHandler.DbName("Power Search"))
            End If
        ElseIf BackEndDatabase = 1 Then
            If gobjReportInfo.IsSearchReport = False Then
                blnRetVal = mGlob.OpenDBConnectionEx(rsFind, GObj_DataHandler.SingleSQLDbName("Reports"))
                strResource = GObj_DataHandler.GetTableResName("Reports")
            Else
                blnRetVal = mGlob.OpenDBConnectionEx(rsFind, GObj_DataHandler.SingleSQLDbName("Power Search"))
                strResource = GObj_DataHandler.GetTableResName("Power Search")
            End If
        End If

        If blnRetVal Then
            Dim strReportColName As String = strReportName

            If gobjReportInfo.IsSearchReport = False Then
                ' The third Execute argument, 128, is ADO's adExecuteNoRecords option, since a
                ' delete returns no rows.
                rsFind.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName & strResource & "tblHostsListForObjectEnum] where [Report Name] = " & Quotes(strReportColName) & " and [Enum Object Type] = " & Quotes(strEnumObjectType), , CShort(128))
            Else
                rsFind.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName & strResource & "tblHostsListForObjectEnum] where [TaskName] = " & Quotes(gobjReportInfo.TempReportName) & " and [Enum Object Type] = " & Quotes(strEnumObjectType), , CShort(128))
            End If

            If BackEndDatabase = 0 Then
                objObjectInfo = CreateObject("ADODB.Recordset")
                ' "where 1=2" matches no rows; the recordset is opened only to get the table's
                ' columns, so AddNew can append rows. Backend 0 names the table here without the
                ' prefix that the delete uses.
                blnFlag = OpenRecordSet(objObjectInfo, "Select * from tblHostsListForObjectEnum where 1=2", rsFind, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            ElseIf BackEndDatabase = 1 Then
                blnFlag = mGlob.OpenRecordsetEx(rsFind, objObjectInfo, "Select * from [" & ADConnectionManager.GetSQLTablesName & strResource & "tblHostsListForObjectEnum] where 1=2")
            End If

            ' If the recordset cannot be opened, the old rows are already gone, so the report is
            ' left with no stored hosts; the connection is still closed below.
            If blnFlag Then
                Dim strHostname As String
                Dim strDummy As String
                Dim strHostPath As String

                For Each strDummy In objTreeViewHosts
                    strHostname = Nothing
                    strHostPath = strDummy
                    strHostname = Mid(strHostPath, InStr(strHostPath, "\") + 1)
                    objObjectInfo.AddNew()
                    ' TaskName is filled only for search reports, which matches the delete key
                    ' above and the lookup in CheckTreeNodesFromSearch.
                    If (gobjReportInfo.IsSearchReport = True) Then
                        objObjectInfo("TaskName") = gobjReportInfo.TempReportName
                    End If
                    ' Host Name stores the entry exactly as given, including any part before the
                    ' backslash.
                    objObjectInfo("Host Name") = strHostPath
                    objObjectInfo("Report Name") = strReportColName
                    objObjectInfo("Enum Object Type") = strEnumObjectType
                    objObjectInfo.Update()
                Next

                If BackEndDatabase = 0 Then
                    CloseRecordset(objObjectInfo, True)
                Else
                    mGlob.CloseRecordsetEx(objObjectInfo)
                End If
            End If

            If BackEndDatabase = 0 Then
                CloseConnection(rsFind)
            Else
                mGlob.CloseDBConnectionEx(rsFind)
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each node under objSource, rewrites that node's row in tblSchedules of the
    ''' TempScheduleInfo database and applies the host input option through
    ''' SetReportHostInputOption. It always uses the mGlob Ex helpers, whatever BackEndDatabase is.
    ''' </summary>
    Private Sub ApplyScanProfileToSelectedReports2(ByRef objSource As Object, ByRef lngHostInputOption As AppConstants.HostInputOption2, ByRef strSource As String, ByRef lngRLevel As AppConstants.ScanProfileType2)
        On Error GoTo errHandler

        Dim i As Short
        Dim blnRetVal As Boolean
        Dim objOpenRep As Object = Nothing
        Dim objSchedules As Object = Nothing
        Dim strNodeName As String
        Dim strResource As String = String.Empty

        blnRetVal = mGlob.OpenDBConnectionEx(objOpenRep, GObj_DataHandler.SingleSQLDbName("TempScheduleInfo"))
        If blnRetVal Then
            strResource = GObj_DataHandler.GetTableResName("TempScheduleInfo")
            For i = 0 To objSource.Nodes.Count - 1
                Dim TheStrangRestrictionVariableThatShouldNotBeStrings As String
                strNodeName = objSource.Nodes(i).Name
                ' Deleting by STab before the insert keeps one schedule row per node name.
                objOpenRep.Execute("Delete from [" & ADConnectionManager.GetSQLTablesName & strResource & "tblSchedules] where [STab] = " & Quotes(strNodeName), , CShort(128))
                SetReportHostInputOption(strNodeName, Nothing, True, lngHostInputOption, strSource, lngRLevel)

                If mGlob.OpenRecordsetEx(objOpenRep, objSchedules, "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName & strResource & "tblSchedules] WHERE 1=2") Then
                    objSchedules.AddNew()
                    objSchedules("Src Name") = strSource
                    ' RLevel is taken from the node name up to its first hyphen, or the whole name
                    ' when there is none. For "Audit-Weekly", InStr gives 6 and Mid(…, 1, 5)
                    ' returns "Audit".
                    If strNodeName.Contains("-") Then
                        TheStrangRestrictionVariableThatShouldNotBeStrings = Mid(strNodeName, 1, InStr(strNodeName, "-") - 1)
                    Else
                        TheStrangRestrictionVariableThatShouldNotBeStrings = strNodeName
                    End If
                    objSchedules("RLevel") = TheStrangRestrictionVariableThatShouldNotBeStrings
                    objSchedules("STab") = strNodeName
                    objSchedules("Host Input Option") = lngHostInputOption
                    objSchedules.Update()
                    ' Each recordset is closed inside the loop so that the next node can reopen
                    ' objSchedules.
                    objSchedules.Close()
                End If
            Next i
        End If

' Both the normal path and the error path reach this point, so the connection is closed either
' way. errHandler logs the error and resumes here, which ends the loop at the first failure.
Handler:
        mGlob.CloseDBConnectionEx(objSchedules)
        mGlob.CloseDBConnectionEx(objOpenRep)
        Exit Sub
errHandler:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "ApplyScanProfileToSelectedReportsSQL")
        Resume Handler

    End Sub

#End Region

    ''' <summary>
    ''' Restores the tree's checked state from the hosts saved for search task strTaskName: it
    ''' toggles each stored host's node and runs ProcessNodeClick for it. Under On Error Resume
    ''' Next, a failing statement, such as indexing an empty Find result for a host with no node, is
    ''' skipped and the loop moves on.
    ''' </summary>
    Private Sub CheckTreeNodesFromSearch(ByRef objSource As Object, ByRef strTaskName As String)
        On Error Resume Next
        Dim blnRetVal As Boolean
        Dim objConnection As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim blnFlag As Boolean
        Dim objNode As TreeNode = Nothing
        blnRetVal = False
        blnFlag = False
        Dim strSQL As String
        Dim strResource As String = String.Empty
        Cursor.Current = Cursors.WaitCursor
        Dim strHostName As String
        ' Repainting is frozen while nodes change. The lock and the wait cursor are released at
        ' the end of the method even when statements fail.
        DomainTreeBuilder.LockWindowUpdate(Me.Handle.ToInt32)

        If BackEndDatabase = 0 Then
            objConnection = CreateObject("ADODB.Connection")
            blnRetVal = OpenConnection(objConnection, GObj_DataHandler.DbName("Power Search"))
        Else
            blnRetVal = mGlob.OpenDBConnectionEx(objConnection, GObj_DataHandler.SingleSQLDbName("Power Search"))
            strResource = GObj_DataHandler.GetTableResName("Power Search")
        End If

        If blnRetVal Then
            strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName & strResource & "tblHostsListForObjectEnum] where [TaskName] = " & Quotes(strTaskName)
            If BackEndDatabase = 0 Then
                objRecordset = CreateObject("ADODB.Recordset")
                blnFlag = OpenRecordSet(objRecordset, strSQL, objConnection, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnFlag = mGlob.OpenRecordsetEx(objConnection, objRecordset, strSQL)
            End If

            If blnFlag Then
                _isRightButtonDown = False
                If Not objRecordset.EOF Then
                    Do While Not objRecordset.EOF
                        strHostName = String.Empty
                        strHostName = objRecordset("Host Name").value.ToString()
                        ' A null Host Name becomes an empty string above, so rows with no host
                        ' name are skipped.
                        If Not IsDBNull(objRecordset("Host Name").value) And Not String.IsNullOrEmpty(strHostName) Then
                            If objNode IsNot Nothing Then
                                objNode.ImageKey = "unchecked"
                                objNode.SelectedImageKey = "unchecked"
                            Else
                                ' With objNode still Nothing, this branch runs for each row. It
                                ' selects the node whose text is the stored name from its second
                                ' character up to just before the first backslash. For
                                ' "xCORP\PC01", InStr gives 6 and Mid(…, 2, 4) returns "CORP".
                                SelectNodeByText(Mid(objRecordset("Host Name").value, 2, InStr(objRecordset("Host Name").value, "\") - 2), False)
                            End If
                            ' Nodes.Find matches node keys (Name) at all levels, so the trimmed
                            ' stored host must equal a node's key. Checked is inverted rather than
                            ' set, so a host stored twice ends up unchecked.
                            tvwEnterprise.Nodes.Find(Trim(objRecordset("Host Name").value), True)(0).Checked = IIf(tvwEnterprise.Nodes.Find(Trim(objRecordset("Host Name").value), True)(0).Checked, False, True)
                            ' A synthetic click with MouseButtons.None passes the found node
                            ' through the same ProcessNodeClick handling used for clicks;
                            ' _isRightButtonDown was cleared before the loop.
                            ProcessNodeClick(tvwEnterprise, New TreeNodeMouseClickEventArgs(tvwEnterprise.Nodes.Find(Trim(objRecordset("Host Name").value), True)(0), MouseButtons.None, 0, 0, 0))
                        End If
                        objRecordset.MoveNext()
                    Loop
                End If

                If BackEndDatabase = 0 Then
                    CloseRecordset(objRecordset, True)
                Else
                    mGlob.CloseRecordsetEx(objRecordset)
                End If
            End If

            If BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                mGlob.CloseDBConnectionEx(objConnection)
            End If
        End If

        DomainTreeBuilder.LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub HandleEnterClick(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub HandleKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
    End Sub

    Private Sub HandleMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
    End Sub

    ''' <summary>
    ''' Enumerates the forest's domains and, only if that succeeds, fills tvwEnterprise. When domain
    ''' selection is allowed, nodes start with the "unchecked" image and Enter triggers cmdOK;
    ''' otherwise they use the "computers" image. Exceptions are logged and not rethrown.
    ''' </summary>
    Private Sub LoadForestDomains(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If EnumerateDomainsInForest() Then
                If gobjReportInfo.AllowDomainSelection Then
                    DomainTreeBuilder.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False)
                    AcceptButton = cmdOK
                Else
                    DomainTreeBuilder.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", False)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "tsbmnuAddForest_Click")
        End Try
    End Sub

    Private Sub OnCancelClick(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub ResetDomainProfile(ByVal sender As Object, ByVal e As EventArgs)
        DomainTreeBuilder.ClearDomainProfile(False)
    End Sub

    ''' <summary>
    ''' Uses the same fill and image choice as LoadForestDomains, but without enumerating the forest
    ''' first.
    ''' </summary>
    Private Sub LoadDomainsIntoTree(ByVal sender As Object, ByVal e As EventArgs) Handles AddDomainsButton.Click
        If gobjReportInfo.AllowDomainSelection Then
            DomainTreeBuilder.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False)
            AcceptButton = cmdOK
        Else
            DomainTreeBuilder.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", False)
        End If
    End Sub

    ''' <summary>
    ''' Loads scan-profile computers grouped by domain first, then appends the domains after a
    ''' separator, with the same image and AcceptButton choice as the other loaders.
    ''' GetBindingOptions runs first with an empty option string and a False flag.
    ''' </summary>
    Private Sub LoadScanProfileComputers(ByVal sender As Object, ByVal e As EventArgs) Handles tsbmnuScanProfile.Click
        Dim strOption As String = ""
        Dim blnOption As Boolean = False
        GetBindingOptions(strOption, blnOption, Nothing)

        If gobjReportInfo.AllowDomainSelection Then
            DomainTreeBuilder.FillTreeWithScanProfileComputersWithDomains(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", True, True)
            DomainTreeBuilder.FillTreeWithDomainsEXWithSeperator(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False)
            AcceptButton = cmdOK
        Else
            DomainTreeBuilder.FillTreeWithScanProfileComputersWithDomains(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", True, True)
            DomainTreeBuilder.FillTreeWithDomainsEXWithSeperator(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", False)
        End If
    End Sub

    ''' <summary>
    ''' Walks the domain nodes of objTreeview and, for each checked domain, makes sure its computers
    ''' are loaded and checked, then collects the selected eval servers into a local dictionary.
    ''' With blnHasRootNode, the domains are the children of the second top-level node; otherwise
    ''' the walk starts at the first top-level node and follows its siblings. It returns True after
    ''' a full walk. It returns False when the tree is null or empty, when there is no start node,
    ''' or when an error is raised, which is logged.
    ''' </summary>
    Public Function EnumerateAndValidateHostSelection_RT(ByRef objTreeview As TreeView, ByRef blnHasRootNode As Boolean) As Boolean
        Dim blnHasError As Boolean
        On Error GoTo ErrHandler
        Dim blnChecked As Boolean
        Dim blnChildChecked As Boolean = False
        blnChecked = False
        Dim dicEvalServers As New Dictionary(Of String, String)
        Dim objNode As TreeNode
        Dim objChildNode As TreeNode
        Dim strHostName As String = String.Empty
        Dim strDomainName As String

        If objTreeview IsNot Nothing AndAlso objTreeview.Nodes.Count > 0 Then
            If blnHasRootNode Then
                objNode = objTreeview.Nodes(1).FirstNode
            Else
                objNode = objTreeview.Nodes(0)
            End If

            If objNode IsNot Nothing Then
                Do While objNode IsNot Nothing
                    objChildNode = objNode.FirstNode
                    ' A first child with the image key "torch" marks a domain whose computers are
                    ' not loaded yet, so its children are not scanned.
                    If objChildNode.ImageKey <> "torch" Then
                        Do While objChildNode IsNot Nothing
                            blnChildChecked = False
                            ' With checkboxes shown, the Checked property decides; without them,
                            ' the "checked" image key counts as checked.
                            If objTreeview.CheckBoxes Then
                                blnChildChecked = objChildNode.Checked
                            Else
                                blnChildChecked = IIf(objChildNode.ImageKey = "checked", True, False)
                            End If
                            If blnChildChecked AndAlso objChildNode.Parent IsNot Nothing Then
                                strDomainName = objChildNode.Parent.Text
                                strHostName = objChildNode.Text
                            End If
                            objChildNode = objChildNode.NextNode
                        Loop
                    End If

                    blnChecked = False
                    If objTreeview.CheckBoxes Then
                        blnChecked = objNode.Checked
                    Else
                        blnChecked = IIf(objNode.ImageKey = "checked", True, False)
                    End If

                    If blnChecked Then
                        strDomainName = objNode.Text
                        ' An unloaded domain is filled with computers before SetChildNodes marks
                        ' its children, so the computer nodes exist to be checked.
                        If objNode.FirstNode.ImageKey = "torch" Then
                            DomainTreeBuilder.FillTreeWithComputersEX(tvwEnterprise, objNode, False, "greencomputer", "", True)
                        End If
                        DomainTreeBuilder.SetChildNodes(objNode, True)
                        ' Selections are gathered from tvwEnterprise after each checked domain,
                        ' into a dictionary that exists only inside this call.
                        CollectSelectedEvalServers(tvwEnterprise, dicEvalServers)
                    End If
                    objNode = objNode.NextNode
                Loop

                If Not blnHasError Then
                    EnumerateAndValidateHostSelection_RT = True
                Else
                    EnumerateAndValidateHostSelection_RT = False
                End If
            End If
        End If
        Exit Function

ErrHandler:
        WriteToLog(Err.Number, Err.Description, "ARKWE-Main-frmEnterpriseWithShare", "EnumerateAndValidateHostSelection")
    End Function

End Class
End Namespace
