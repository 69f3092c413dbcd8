' Lets the user pick hosts from an enterprise tree view and stores those choices in database
' tables. Host lists for a report or task are rewritten in tblHostsListForObjectEnum, and
' FillTreeWithSelectedHosts later reads them back to re-check tree nodes. One tblSchedules row is
' written per top-level tree node. Most database methods branch on BackEndDatabase: 0 opens an
' ADODB connection by database name, while 1 opens through OpenDBConnectionEx and prefixes table
' names with GetSQLTablesName plus a table resource name. The tree walkers collect checked nodes
' whose Tag is "server" into a dictionary keyed by node text.
Imports System.DirectoryServices
Imports System.Collections.Generic
Imports SELLETOCommon

Namespace NorbeVo
Partial Friend Class frmEnterpriseWithShare
    Inherits System.Windows.Forms.Form

#Region " Search and Select node from the treeview "
    'Purpose        :   Add Hostnames to the table 
    '                   CollectHostsFromSQLTable()
    '                   This function will go thru [tblHostsListForObjectEnum], 
    '                   delete the existing hostnames and insert the new ones along with [ReportName] and [EnumObjectType]
    '
    ' Parameters    :   strMainObjectName   -   Enum object type
    '                   strHostsListToAdd   -   Contains Hostnames fetched from the treeview
    '                   strReportName       -   Reportname of the report that is being selected.            
    '
    ' Return Value  :   Nothing
    Private Sub CollectHostsFromSQLTable(ByRef strMainObjectName As String, ByRef strHostsListToAdd As List(Of String), ByVal strReportName As String)
        ' cn and rs are late-bound Objects, so Execute, AddNew, Update and field indexing are
        ' resolved at run time on whatever the open helpers hand back.
        Dim cn, rs As Object


        Dim blnInProcess As Boolean = False
        Dim blnRecordOpened As Boolean = False
        Dim strComputersWithDomain As String
        Dim strDBname As String = String.Empty

        cn = Nothing
        rs = Nothing
        blnInProcess = False
        blnRecordOpened = False

        ' Backend 0 creates an ADODB connection and leaves strDBname empty. Backend 1 also fills
        ' strDBname, which becomes part of the bracketed table name. Any other value leaves
        ' blnInProcess False, so nothing is deleted or written.
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then

            cn = CreateObject("ADODB.Connection")
            ' Search reports keep their host lists in the TempScheduleInfo database; all other
            ' reports use the Reports database.
            If gobjReportInfo.IsSearchReport = False Then
                blnInProcess = OpenConnection(cn, objDbHandler.DbName("Reports"))
            Else
                blnInProcess = OpenConnection(cn, objDbHandler.DbName("TempScheduleInfo"))
            End If

        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
            ' SQL state
            If gobjReportInfo.IsSearchReport = False Then
                blnInProcess = OpenDBConnectionEx(cn, objDbHandler.SingleSQLDbName("Reports"))
                strDBname = objDbHandler.GetTableResName("Reports")
            Else
                blnInProcess = OpenDBConnectionEx(cn, objDbHandler.SingleSQLDbName("TempScheduleInfo"))
                strDBname = objDbHandler.GetTableResName("TempScheduleInfo")
            End If

        End If
        Dim strTemp As String
        Dim strTemp1 As String
        If blnInProcess = True Then
            ' strTemp carries the report name into the Report Name column of every inserted row.
            strTemp = strReportName

            ' Deleting first makes each call replace the stored list rather than append to it.
            ' Normal reports are keyed by Report Name plus object type. Search reports are keyed
            ' by TaskName (TempReportName) plus object type. 128 is the ADO adExecuteNoRecords
            ' option, as named in ApplyScanProfileToSelectedReportsSQL.
            If gobjReportInfo.IsSearchReport = False Then
                cn.Execute("Delete from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & strDBname _
                     & "tblHostsListForObjectEnum] where [Report Name] = " & Quotes(strTemp) & " and [Enum Object Type] = " & _
                     Quotes(strMainObjectName), , CShort(128))
            Else
                cn.Execute("Delete from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & strDBname _
                       & "tblHostsListForObjectEnum] where [TaskName] = " & Quotes(gobjReportInfo.TempReportName) & " and [Enum Object Type] = " & _
                       Quotes(strMainObjectName), , CShort(128))
            End If

            ' The filter 1=2 matches no rows, so the recordset opens empty and serves only as a
            ' target for AddNew with the table's columns. The backend 0 query uses the bare table
            ' name.
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                blnRecordOpened = OpenRecordSet(rs, "Select * from tblHostsListForObjectEnum where 1=2", cn)
            ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then

                blnRecordOpened = OpenRecordsetEx(cn, rs, "Select * from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & strDBname & "tblHostsListForObjectEnum] where 1=2")

            End If

            If blnRecordOpened Then
                ' Each list entry becomes one row. An empty list leaves no rows for this key once
                ' the delete has run.
                For Each CurrentComp As String In strHostsListToAdd
                    strTemp1 = Nothing
                    strComputersWithDomain = CurrentComp
                    ' Takes the text after the first backslash: "DOM\PC1" gives InStr 4 and Mid
                    ' from 5, which is "PC1". With no backslash, InStr is 0 and the whole string
                    ' is kept.
                    strTemp1 = Mid(strComputersWithDomain, InStr(strComputersWithDomain, "\") + 1)
                    rs.AddNew()
                    ' TaskName is set only for search reports, which lets the TaskName-keyed
                    ' delete above find these rows on the next call.
                    If gobjReportInfo.IsSearchReport Then
                        rs("TaskName") = gobjReportInfo.TempReportName
                    End If
                    ' Host Name stores the full entry as given, not the part after the backslash.
                    rs("Host Name") = strComputersWithDomain
                    rs("Report Name") = strTemp
                    rs("Enum Object Type") = strMainObjectName
                    rs.Update()
                Next
                ' The recordset and connection are closed with the helper that matches the backend
                ' used to open them.
                If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then

                    CloseRecordset(rs, True)

                Else
                    CloseRecordsetEx(rs)
                End If
            End If
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(cn)
            Else
                CloseDBConnectionEx(cn)
            End If

        End If
    End Sub
#End Region

    ''' <summary>
    ''' For each top-level node of tvwItems, replaces the node's tblSchedules row, keyed by STab =
    ''' node name. It deletes the old row, calls SetReportHostInputOption, then inserts a fresh row
    ''' holding the scan profile name, level and input option. Only the SQL helpers are used here.
    ''' Any error is logged and control resumes at CleanUp.
    ''' </summary>
    Private Sub ApplyScanProfileToSelectedReportsSQL(ByRef tvwItems As Object, ByRef enmReportInputOption As SELLETOCommon.mVariables.ReportHostInputOptionEnum, ByRef strScanProfName As String, ByRef enmProfileType As SELLETOCommon.mVariables.ScanProfileTypeEnum)
        On Error GoTo ErrHandler

        Dim cn As Object
        Dim rs As Object
        Dim i As Short
        Dim strNode As String
        Dim strLevel As String

        cn = Nothing
        rs = Nothing

        Dim strDBname As String = String.Empty
        If OpenDBConnectionEx(cn, objDbHandler.SingleSQLDbName("TempScheduleInfo")) = True Then

            strDBname = objDbHandler.GetTableResName("TempScheduleInfo")

            ' Nodes holds only the top-level nodes, so child nodes get no schedule row.
            For i = 0 To (tvwItems.Nodes.Count() - 1)
                strNode = tvwItems.Nodes(i).Name

                cn.Execute("Delete from [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & strDBname & "tblSchedules] where [STab] = " & Quotes(strNode), , adExecuteNoRecords)

                SetReportHostInputOption(strNode, Nothing, True, enmReportInputOption, strScanProfName, enmProfileType)

                If OpenRecordsetEx(cn, rs, "SELECT * FROM [" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & strDBname & "tblSchedules] WHERE 1=2") = True Then
                    rs.AddNew()
                    rs("Src Name") = strScanProfName

                    ' RLevel is the text before the first hyphen. For "Level2-Shares", InStr
                    ' returns 7 and Mid(…, 1, 6) gives "Level2". A name without a hyphen is used
                    ' whole.
                    If strNode.Contains("-") Then
                        strLevel = Mid(strNode, 1, InStr(strNode, "-") - 1)
                    Else
                        strLevel = strNode
                    End If

                    rs("RLevel") = strLevel
                    rs("STab") = strNode
                    rs("Host Input Option") = enmReportInputOption
                    rs.Update()
                    ' Closing inside the loop lets the next iteration reopen rs for the next node.
                    rs.Close()
                End If
            Next
        End If

CleanUp:
        ' Reached both on success and via Resume CleanUp after an error, so rs and cn are released
        ' either way.
        CloseDBConnectionEx(rs)
        CloseDBConnectionEx(cn)

        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "ApplyScanProfileToSelectedReportsSQL")
        Resume CleanUp

    End Sub

#Region " Populate selectedhosts in treeview "

    ''' <summary>
    ''' Reads rows from tblHostsListForObjectEnum in TempScheduleInfo whose TaskName equals
    ''' strMainObjectName. For each host it flips the matching tvwEnterprise node's check state and
    ''' raises tvwEnterprise_NodeMouseClick for it. On Error Resume Next means a failing statement
    ''' is skipped, so LockWindowUpdate(0) and the cursor reset at the end still run. This includes
    ''' a host with no matching node, where Find returns an empty array.
    ''' </summary>
    Private Sub FillTreeWithSelectedHosts(ByRef tvwItems As Object, ByRef strMainObjectName As String)
        On Error Resume Next

        Dim cn As Object = Nothing
        Dim rs As Object = Nothing

        Dim blnInProcess As Boolean = False
        Dim blnRecordOpened As Boolean = False
        Dim strTemp As String

        Dim nd As TreeNode = Nothing
        Dim strDBname As String = String.Empty

        Cursor.Current = Cursors.WaitCursor
        ' Window redraw stays locked from here until LockWindowUpdate(0) at the end, which hides
        ' the node-by-node updates.
        LockWindowUpdate(Me.Handle.ToInt32)

        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then

            cn = CreateObject("ADODB.Connection")
            blnInProcess = OpenConnection(cn, objDbHandler.DbName("TempScheduleInfo"))
        Else
            blnInProcess = OpenDBConnectionEx(cn, objDbHandler.SingleSQLDbName("TempScheduleInfo"))
            strDBname = objDbHandler.GetTableResName("TempScheduleInfo")
        End If

        If blnInProcess Then
            strTemp = "Select * from " _
                    & "[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & strDBname & "tblHostsListForObjectEnum] where" & " [TaskName] = " & Quotes(strMainObjectName)
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                rs = CreateObject("ADODB.Recordset")
                blnRecordOpened = OpenRecordSet(rs, strTemp, cn, mGlob.CursorTypeEnum.adOpenDynamic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnRecordOpened = OpenRecordsetEx(cn, rs, strTemp)
            End If

            If blnRecordOpened = True Then

                ' Reset to False before the loop raises the node click handler for each stored
                ' host.
                blnIgnoreNodeClicks = False
                If Not rs.EOF Then
                    Do While Not rs.EOF

                        Dim strReport As String = String.Empty

                        strReport = rs("Host Name").value.ToString()

                        ' Rows with a null or empty Host Name are skipped.
                        If Not (IsDBNull(rs("Host Name").value)) And Not String.IsNullOrEmpty(strReport) Then

                            ' nd starts as Nothing and is not assigned in this method, so the Else
                            ' branch runs for each row.
                            If nd IsNot Nothing Then
                                nd.ImageKey = "unchecked"
                                nd.SelectedImageKey = "unchecked"
                            Else
                                ' Passes the characters from position 2 up to just before the
                                ' first backslash. For "xDOM\PC1", InStr is 5 and Mid(…, 2, 3)
                                ' gives "DOM".
                                FindOrAddDomainAndSelectNodeinTree(Mid(rs("Host Name").value, 2, InStr(rs("Host Name").value, "\") - 2), False)
                            End If

                            ' Find searches all levels for a node keyed by the trimmed host name
                            ' and uses the first match; IIf flips its Checked state.
                            tvwEnterprise.Nodes.Find(Trim(rs("Host Name").value), True)(0).Checked = _
                            IIf(tvwEnterprise.Nodes.Find(Trim(rs("Host Name").value), True)(0).Checked, False, True)

                            ' A synthetic click with no mouse button at 0,0 makes the click
                            ' handler process the node as though the user had clicked it.
                            tvwEnterprise_NodeMouseClick(tvwEnterprise, New TreeNodeMouseClickEventArgs(tvwEnterprise.Nodes.Find(Trim(rs("Host Name").value), True)(0), MouseButtons.None, 0, 0, 0))

                        End If
                        rs.MoveNext()
                    Loop
                End If

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then

                    CloseRecordset(rs, True)

                Else
                    CloseRecordsetEx(rs)
                End If
            End If

            If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(cn)
            Else
                CloseDBConnectionEx(cn)
            End If
        End If

        LockWindowUpdate(0)
        Cursor.Current = Cursors.Default
    End Sub
#End Region

#Region "Form Event"

    Private Sub frmEnterprise_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub frmEnterprise_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

    End Sub


    Private Sub frmEnterprise_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

    End Sub


    ''' <summary>
    ''' Rebuilds the tree only when EnumerateDomainsInForest returns True. When domain selection is
    ''' allowed, nodes get the "unchecked" image and OK becomes the AcceptButton; otherwise they get
    ''' the "computers" image.
    ''' </summary>
    Private Sub tsbmnuAddForest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If (ADConnectionManager.EnumerateDomainsInForest()) Then

                If gobjReportInfo.AllowDomainSelection Then

                    Me.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False)
                    Me.AcceptButton = cmdOK
                Else
                    Me.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", False)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "tsbmnuAddForest_Click")
        End Try


    End Sub
    Private Sub tsbmnuDelForest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim strName As String = String.Empty

    End Sub
    Private Sub tsbmnuAddDomain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    ''' <summary>
    ''' Same refill as tsbmnuAddForest_Click, but without enumerating the forest first.
    ''' </summary>
    Private Sub tsbmnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If gobjReportInfo.AllowDomainSelection Then
            Me.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False)
            Me.AcceptButton = cmdOK
        Else
            Me.FillTreeWithDomainsEX(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", False)
        End If

    End Sub
    Private Sub tsbmncmdloadComputers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles xk.Click

        Dim strScanProfileName As String = String.Empty
        Dim blnIsSite As Boolean = False

        ' strScanProfileName and blnIsSite are passed to GetBindingOptions and are not read
        ' afterwards in this handler.
        ADConnectionManager.GetBindingOptions(strScanProfileName, blnIsSite, Nothing)

        ' Scan-profile computers are filled first, then domains with a separator. Both calls use
        ' the image key chosen by AllowDomainSelection.
        If gobjReportInfo.AllowDomainSelection Then
            Me.FillTreeWithScanProfileComputersWithDomains(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", True, True)
            Me.FillTreeWithDomainsEXWithSeperator(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "unchecked", False)
            Me.AcceptButton = cmdOK
        Else
            Me.FillTreeWithScanProfileComputersWithDomains(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", True, True)
            Me.FillTreeWithDomainsEXWithSeperator(tvwEnterprise, gobjReportInfo.LoadOnlyDomain, False, "computers", False)
        End If
    End Sub
#End Region

#Region "Enumerating and Selected Host Validation function"
    ''' <summary>
    ''' Walks a sibling chain of nodes and each node's direct children, reading checked state from
    ''' Checked when CheckBoxes is on, otherwise from ImageKey "checked". blnHasError is never set
    ''' to True, so any run that finishes returns True. An error jumps to ErrHandler, which logs it,
    ''' and the function returns its default False.
    ''' </summary>
    Public Function EnumerateAndValidateHostSelection(ByRef objTreeview As TreeView, ByRef blnHasRootNode As Boolean) As Boolean
        'Purpose        :   Enumerate Treeview to check whether any hosts has been selected
        'Paramerters    :   objTreeview : Treeview Instance that has been enumerated
        '                   blnHasRootNode : Does the treeview has a root node as its one of the parent node
        'Return Value   :   Boolean : True  - If the enumeration completed without an error


        On Error GoTo ErrHandler
        Dim strLevel As String = String.Empty
        Dim blnIsChecked As Boolean = False
        Dim blnDoProcess As Boolean = False
        Dim blnHasError As Boolean = False
        Dim dictAllSelectedComputer As New Dictionary(Of String, String)
        Dim NtfsChildNode As TreeNode
        Dim CurrentReportName As String = String.Empty
        Dim CurrentNode As TreeNode

        Dim strSDnName As String

        Dim strServerName As String
        Dim strDomainName As String

        ' A null tree or an empty tree skips the walk and still returns True.
        If (Not objTreeview Is Nothing) AndAlso objTreeview.Nodes.Count > 0 Then

            If blnHasRootNode Then
                ' blnHasRootNode is False when we swith "Domain in the input option" in NTFSScan
                CurrentNode = objTreeview.Nodes(1).FirstNode
            Else
                ' With blnHasRootNode the walk starts at the first child of the second top-level
                ' node, so the tree needs at least two top-level nodes. With one top-level node,
                ' the index fails and ErrHandler runs.
                CurrentNode = objTreeview.Nodes(0)
            End If

            If CurrentNode IsNot Nothing Then
                Do Until CurrentNode Is Nothing
                    NtfsChildNode = CurrentNode.FirstNode

                    ' Children of a node whose first child has the "torch" image are not examined.
                    ' A node with no children has no children to examine.
                    If NtfsChildNode IsNot Nothing AndAlso Not NtfsChildNode.ImageKey = "torch" Then

                        Do Until NtfsChildNode Is Nothing

                            blnIsChecked = False

                            If (objTreeview.CheckBoxes) Then
                                blnIsChecked = NtfsChildNode.Checked
                            Else
                                blnIsChecked = IIf(NtfsChildNode.ImageKey = "checked", True, False)
                            End If

                            If (blnIsChecked) Then
                                If NtfsChildNode.Parent IsNot Nothing Then
                                    strServerName = NtfsChildNode.Parent.Text
                                    strDomainName = NtfsChildNode.Text  'Domain
                                End If
                            End If

                            ' Moves along the child siblings; the loop ends after the last child,
                            ' when NextNode is Nothing.
                            NtfsChildNode = NtfsChildNode.NextNode
                        Loop
                    End If

                    blnIsChecked = False

                    If (objTreeview.CheckBoxes) Then
                        blnIsChecked = CurrentNode.Checked
                    Else
                        blnIsChecked = IIf(CurrentNode.ImageKey = "checked", True, False)
                    End If

                    If (blnIsChecked) Then
                        strSDnName = CurrentNode.Text
                    End If
                    ' Moves to the next sibling at the current level; the walk never descends
                    ' below the direct children.
                    CurrentNode = CurrentNode.NextNode
                Loop

                If blnHasError = False Then
                    EnumerateAndValidateHostSelection = True
                Else
                    EnumerateAndValidateHostSelection = False
                End If

            End If

        End If
        If blnHasError = False Then
            EnumerateAndValidateHostSelection = True
        Else
            EnumerateAndValidateHostSelection = False
        End If

        Exit Function
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "EnumerateAndValidateHostSelection")
    End Function
#End Region

#Region "CollectHosts"

    ''' <summary>
    ''' Adds each checked top-level node, then passes every top-level node to SearchSubNodes with
    ''' the same dictionary. An exception stops the loop, and entries already added remain.
    ''' </summary>
    Public Sub CollectSelectedEvalServers(ByRef tvwItems As TreeView, ByRef SelectedComputers As Dictionary(Of String, String))
        Try
            Dim trn As TreeNode

            For Each trn In tvwItems.Nodes
                If trn.Checked = True Then
                    AddSelecetedPermisisonstoDictionary(trn, SelectedComputers)
                End If
                SearchSubNodes(trn, SelectedComputers)
            Next trn

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "CollectSelectedEvalServers")
        End Try
    End Sub
    ''' <summary>
    ''' Only nodes whose Tag equals "server", ignoring case, are recorded. The key is the node text
    ''' and the value is the parent's text, or an empty string for a top-level node. When a key
    ''' already exists, the first entry is kept.
    ''' </summary>
    Public Sub AddSelecetedPermisisonstoDictionary(ByVal CurrentNode As TreeNode, ByRef SelectedComputers As Dictionary(Of String, String))
        Dim strComputerName As String = String.Empty
        Dim strTorrentComputer As String = String.Empty
        Dim strNodeTag As String = String.Empty
        Try
            strNodeTag = CurrentNode.Tag

            If (String.Equals("server", strNodeTag, StringComparison.InvariantCultureIgnoreCase)) Then
                strComputerName = CurrentNode.Text
                If CurrentNode.Parent IsNot Nothing Then
                    strTorrentComputer = CurrentNode.Parent.Text
                End If

                If Not SelectedComputers.ContainsKey(strComputerName) Then
                    SelectedComputers.Add(strComputerName, strTorrentComputer)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "NTFSSecurityAuditor-DomainScanner-frmEnterpriseWithShare", "AddSelecetedPermisisonstoDictionary")
        End Try

    End Sub
#End Region


End Class
End Namespace
