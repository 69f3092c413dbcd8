' Supports a report-selection screen by hit-testing grid cells, loading one server's accounts from
' the all-accounts table into a ListView or DataGridView, saving listed accounts under a report
' ID, and checking list items and UNC paths. Which queries, table names and open/close helpers run
' depends on ADConnectionManager.BackEndDatabase, MDB or SQL. Server names are matched with a
' leading "\\" added to the given name. strFilter is pasted as-is inside an IN (...) clause, so
' callers must pass a ready comma-separated list of quoted values. ListView items are keyed by
' lowercase account name, which ListItemPresent depends on.
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports Microsoft.Win32

Imports OleDb
Imports System.Data.SqlClient

Namespace ReportSelection
Partial Module DomainTreeBuilder

#Region "Functions"

#Region "Private"
#End Region

#Region "Internal"
    ''' <summary>
    ''' Check whether a cell is inbound
    ''' </summary>
    Friend Function IsCellInBounds(ByRef Grid As Object, ByVal ALRow As Integer, ByRef ALCol As Integer, ByRef x As Single, ByRef y As Single) As Boolean
        ' Builds the cell rectangle from the late-bound grid's ColPos/RowPos and
        ' ColWidth/RowHeight, so any object exposing those members works.
        Dim lngWidthPix As Integer
        Dim lngHeightPix As Integer

        Dim lngLeftPix As Integer
        Dim lngTopPix As Integer
        With Grid
            lngLeftPix = .ColPos(ALCol)
            lngTopPix = .RowPos(ALRow)

            ' Despite their names, these two variables hold the bottom and right edges, not sizes:
            ' ColPos 100 and ColWidth 50 give an x range of 100 to 150.
            lngHeightPix = lngTopPix + .RowHeight(ALRow)
            lngWidthPix = lngLeftPix + .ColWidth(ALCol)

            ' Both edges are inclusive, so a point on the border shared by two neighbouring cells
            ' counts as inside both.
            IsCellInBounds = (x >= lngLeftPix) And (x <= lngWidthPix) And (y >= lngTopPix) And (y <= lngHeightPix)

        End With
    End Function
    ''' <summary>
    ''' Loads records from all accounts database and displays to list view
    ''' </summary>
    Friend Sub LoadAllAccountsListToListView_test(ByRef objListView As ListView, ByRef strServerName As String, ByRef strFilter As String, ByRef strDBName As String)
        ' Errors are swallowed, so a failure on any row or call continues with the next line and
        ' can leave a partially filled list.
        On Error Resume Next
        Dim objRS As Object
        Dim objCon As Object
        Dim lstItm As ListViewItem
        Dim strSQL As String
        objRS = Nothing
        objCon = Nothing

        ' Without a filter no ORDER BY is added, so rows arrive in whatever order the database
        ' returns them.
        If ISEmpty(strFilter) Then
            strSQL = "Select * from [tblAllAccounts] where [Server Name] = " & Quotes("\\" & strServerName)
        Else
            strSQL = "Select * from [tblAllAccounts] where [Server Name] = " & Quotes("\\" & strServerName) & " And [Account Type] in (" & strFilter & ") order by [Account Name]"
        End If

        objCon = CreateObject("ADODB.Connection")

        ' The list is cleared before the connection is tried, so a failed open leaves it empty;
        ' EndUpdate below is reached on every path.
        objListView.Items.Clear()
        objListView.BeginUpdate()

        If OpenConnection(objCon, strDBName) Then

            objRS = CreateObject("ADODB.Recordset")

            If OpenRecordSet(objRS, strSQL, objCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient) Then
                Do Until objRS.EOF
                    ' Key is the lowercase name and the text keeps the original casing, e.g. key
                    ' "jsmith" with text "JSmith"; ListItemPresent looks items up by this key.
                    lstItm = objListView.Items.Add(LCase(objRS.Item("Account Name").Value), objRS.Item("Account Name").Value, "")
                    ' A new item carries only its own text as subitem 0, so the account type is
                    ' normally inserted as column 1.
                    If lstItm.SubItems.Count > 1 Then
                        lstItm.SubItems.Item(1).Text = objRS.Item("Account Type").Value
                    Else
                        lstItm.SubItems.Insert(1, New ListViewItem.ListViewSubItem(Nothing, objRS.Item("Account Type").Value))
                    End If
                    Err.Clear()
                    objRS.MoveNext()
                Loop
                CloseRecordset(objRS, True)
            End If

            CloseConnection(objCon)
        End If

        objListView.EndUpdate()

    End Sub

    ''' <summary>
    ''' Despite its name, fills a DataGridView by binding a DataTable from whichever backend is
    ''' configured.
    ''' </summary>
    Friend Sub LoadAllAccountsListToListView(ByRef objgrdview As DataGridView, ByRef strServerName As String, ByRef strFilter As String, ByRef strDBName As String)
        On Error Resume Next
        Dim objADP As OleDbDataAdapter
        Dim objOLECon As OleDbConnection
        Dim objCon As SqlConnection
        Dim objDS As DataSet
        Dim objSQLADP As SqlDataAdapter
        Dim strSQL As String

        ' If the backend is neither MDB nor SQL, the query stays empty and neither load branch
        ' below runs, leaving the grid unbound.
        strSQL = String.Empty

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then 'Access
            If ISEmpty(strFilter) Then
                strSQL = "Select [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name] = " & Quotes("\\" & strServerName)
            Else
                strSQL = "Select [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name] = " & Quotes("\\" & strServerName) & " And [Account Type] in (" & strFilter & ") order by [Account Name]"
            End If
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then 'SQL
            If ISEmpty(strFilter) Then
                ' The SQL table name is the GetSQLTablesName prefix followed by
                ' "EnumerationtblAllAccounts", qualified with database strDBName and schema dbo.
                strSQL = "Select [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where [Server Name] = " & Quotes("\\" & strServerName)
            Else
                strSQL = "Select [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where [Server Name] = " & Quotes("\\" & strServerName) & " And [Account Type] in (" & strFilter & ") order by [Account Name]"
            End If
        End If

        objOLECon = Nothing
        objADP = Nothing
        objCon = Nothing
        ' Unbinding first means a failed load shows an empty grid instead of the previous server's
        ' rows.
        objgrdview.DataSource = Nothing

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then

            If OpenOLEDBConnection(objOLECon, strDBName) Then
                objADP = New OleDbDataAdapter(strSQL, objOLECon)
                objDS = New DataSet()
                ' Fill runs the query into a table named "ResultTable", which is then bound to the
                ' grid.
                objADP.Fill(objDS, "ResultTable")
                objgrdview.DataSource = objDS.Tables("ResultTable")
            End If

            CloseOLEDBConnection(objOLECon)

        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then

            ' The connection is opened with an empty name, not strDBName; the database is chosen
            ' through the three-part table name in the query.
            If OpenSQLConnection(objCon, "") Then
                objSQLADP = New SqlDataAdapter(strSQL, objCon)
                objDS = New DataSet()
                objSQLADP.Fill(objDS, "ResultTable")
                objgrdview.DataSource = objDS.Tables("ResultTable")
                objSQLADP = Nothing
            End If

            ' Closing sits outside the If, so it runs whether or not the open succeeded.
            CloseSQLConnection(objCon, False)

        End If

    End Sub
    ''' <summary>
    ''' MDB-only variant whose DISTINCT collapses rows repeating the same name, type and server.
    ''' </summary>
    Friend Sub LoadAllAccountsListToListViewtt(ByRef objgrdview As DataGridView, ByRef strServerName As String, ByRef strFilter As String, ByRef strDBName As String)
        On Error Resume Next
        Dim objADP As OleDbDataAdapter
        Dim objCon As OleDbConnection
        Dim objDS As DataSet
        Dim strSQL As String

        If ISEmpty(strFilter) Then
            strSQL = "Select distinct [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name] = " & Quotes("\\" & strServerName)
        Else
            strSQL = "Select distinct [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name] = " & Quotes("\\" & strServerName) & " And [Account Type] in (" & strFilter & ") order by [Account Name]"
        End If

        objCon = Nothing
        objADP = Nothing
        objgrdview.DataSource = Nothing

        If OpenOLEDBConnection(objCon, strDBName) Then
            objADP = New OleDbDataAdapter(strSQL, objCon)
            objDS = New DataSet()
            objADP.Fill(objDS, "ResultTable")
            objgrdview.DataSource = objDS.Tables("ResultTable")
        End If
        CloseOLEDBConnection(objCon)

    End Sub

    ''' <summary>
    ''' Saves selected accounts 
    ''' </summary>
    Friend Sub SaveAccountsList(ByRef objListView As ListView, ByVal strTaskName As String, ByVal strReportID As String, ByVal strHostName As String, ByVal strDBName As String, ByVal strResName As String)
        ' Replaces the stored accounts for strReportID with one row per ListView item, holding
        ' server, account name and report ID, plus task name when not blank. There is no error
        ' handler here, so failures reach the caller.
        Dim objCon As Object
        Dim objRS As Object
        Dim intCount As Short
        Dim blnOpen As Boolean
        objCon = Nothing
        objRS = Nothing
        blnOpen = False

        'Zap the table before saving
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            ' Existing rows for this report are deleted first, so saving again replaces the list
            ' instead of adding duplicates.
            Zap("tblAccountsList", strDBName, "[ReportID] = " & Quotes(strReportID))
            objCon = CreateObject("ADODB.Connection")
            blnOpen = OpenConnection(objCon, strDBName)
        Else
            ' For SQL the table name also inserts strResName between the prefix and
            ' "tblAccountsList".
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & strResName & "tblAccountsList]", strDBName, "[ReportID] = " & Quotes(strReportID))
            blnOpen = OpenDBConnectionEx(objCon, strDBName)
        End If

        If blnOpen Then

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objRS = CreateObject("ADODB.Recordset")
                ' "where 1=2" yields an empty recordset carrying the table's columns, used only as
                ' a target for AddNew.
                blnOpen = OpenRecordSet(objRS, "Select * from [tblAccountsList] where 1=2", objCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnOpen = OpenRecordsetEx(objCon, objRS, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strResName & "tblAccountsList] where 1=2")
            End If

            If blnOpen Then
                ' intCount is a Short, so the loop covers lists of up to 32,768 items.
                For intCount = 0 To objListView.Items.Count - 1
                    objRS.AddNew()
                    ' A blank or whitespace-only task name leaves the TaskName column unset for
                    ' the new row.
                    If Not ISEmpty(Trim(strTaskName)) Then
                        objRS.Item("TaskName").Value = strTaskName
                    End If
                    objRS.Item("Server Name").Value = strHostName
                    ' Stores the item's text, which keeps original casing, not its lowercase key.
                    objRS.Item("Account Name").Value = objListView.Items(intCount).Text
                    objRS.Item("ReportID").Value = strReportID
                    objRS.Update()
                Next

                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseRecordset(objRS, True)
                Else
                    CloseRecordsetEx(objRS)
                End If

            End If

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                CloseConnection(objCon)
            Else
                CloseDBConnectionEx(objCon)
            End If

        End If

        ' This runs on every path that reaches it, whether or not the connection or recordset
        ' opened.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            CloseRecordset(objRS, True)
        Else
            CloseRecordsetEx(objRS)
        End If

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            CloseConnection(objCon)
        Else
            CloseDBConnectionEx(objCon)
        End If
    End Sub
    ''' <summary>
    ''' Checks whether a list item is already present in the view
    ''' </summary>
    Friend Function ListItemPresent(ByRef objListView As ListView, ByRef strAccountName As String) As Boolean
        ' Returns False for an empty name or when lookup fails; the name is lowercased to match
        ' the keys set when items were loaded.
        On Error Resume Next
        Dim objItem As ListViewItem
        If Not ISEmpty(strAccountName) Then
            Err.Clear()
            objItem = objListView.Items(LCase(strAccountName))
            ' Both checks are needed: the string indexer returns Nothing when no item has that
            ' key, and any raised error is caught through Err.
            If Err.Number = 0 And Not IsNothing(objItem) Then
                ListItemPresent = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Checks whether the given networkpath is a valid network path
    ''' </summary>
    Friend Function IsValidUNCPath(ByRef strUncpath As String) As Boolean
        ' Example: "\\server\share" passes because it starts with "\\", has no trailing backslash
        ' or forbidden characters, and has a backslash after the leading pair.
        IsValidUNCPath = False
        If ISEmpty(strUncpath) Then
            Exit Function
        End If
        If Left(strUncpath, 2) <> "\\" Then
            Exit Function
        End If
        If Right(strUncpath, 1) = "\" Then
            Exit Function
        End If
        ' Fails when Occurs counts "\\" more than once in the path.
        If Occurs(strUncpath, "\\") > 1 Then
            Exit Function
        End If
        ' InStr returns a position, and any nonzero value is treated as True, rejecting the path.
        If InStr(strUncpath, "/") Then
            Exit Function
        End If
        If InStr(strUncpath, "[") Then
            Exit Function
        End If
        If InStr(strUncpath, "]") Then
            Exit Function
        End If
        If InStr(strUncpath, ":") Then
            Exit Function
        End If
        If InStr(strUncpath, "|") Then
            Exit Function
        End If
        If InStr(strUncpath, "<") Then
            Exit Function
        End If
        If InStr(strUncpath, ">") Then
            Exit Function
        End If
        If InStr(strUncpath, "+") Then
            Exit Function
        End If
        If InStr(strUncpath, ";") Then
            Exit Function
        End If
        If InStr(strUncpath, ",") Then
            Exit Function
        End If
        If InStr(strUncpath, "?") Then
            Exit Function
        End If
        If InStr(strUncpath, "*") Then
            Exit Function
        End If
        If InStr(strUncpath, "=") Then
            Exit Function
        End If
        ' Searching from position 3 skips the leading pair: "\\server" finds no backslash and
        ' fails, while "\\server\share" finds one at position 9.
        If InStr(3, strUncpath, "\") = 0 Then
            Exit Function
        End If

        IsValidUNCPath = True
    End Function

    ''' <summary>
    ''' Modifies the selection state of existing list view items
    ''' </summary>
    Friend Sub ModifyListItemCheckState(ByRef objListView As ListView, ByRef blnSelect As Boolean)
        ' Sets Checked on every item to blnSelect; the Short counter limits this to 32,768 items.
        Dim intCount As Short
        For intCount = 0 To objListView.Items.Count - 1
            objListView.Items(intCount).Checked = blnSelect
        Next
    End Sub

#End Region

#End Region

End Module
End Namespace
