' Loads one server's account names from one of two back ends into a tree view, lists them in a
' grid, and searches the tree by highlighting matching nodes. The back end is picked by
' ADConnectionManager.BackEndDatabase: 0 uses ADO or OLE DB against a database path, and 1 uses
' SQL Server with table names carrying a prefix. objStatusUpdater raises ProcessStart, and its
' handler runs a DC or workstation loader. Each loader reads the query rows in order, reports
' progress, and passes every row through Invoke to the shared AddItem. AddItem adds a node whose
' key and Tag start with the account prefix. Searches start at cmdFind and recurse through
' SearchSubNodes.
#Region " Imports "

Imports System.Data.SqlClient

#End Region

Namespace NorbeVo
Partial Public Class frmAccLoadDlg
    Inherits System.Windows.Forms.Form

#Region " Class Constants "

#End Region

#Region " Control Variables "

#End Region

#Region "Local Varibles"
    ''' <summary>
    ''' Each loader reads this flag once per record. When it is True, the loop ends after the
    ''' current row, and the nodes already added stay in the tree.
    ''' </summary>
    Private IsCancel As Boolean

#End Region

    ''' <summary>
    ''' Depth-first search of currentNode and its subtree for a node that has image "checked1" and a
    ''' server-kind Tag or an account Tag. The result is set only to True and never cleared, so the
    ''' caller must pass False in. The search stops at the first hit, both in this call and in every
    ''' caller up the recursion.
    ''' </summary>
    Private Sub AddParentCheckedNodeToCollection(ByVal currentNode As System.Windows.Forms.TreeNode, ByRef blnValue As Boolean)
        Dim tempNode As TreeNode
        Dim strName As String

        ' An account node's Tag is the account prefix followed by the account type, as AddItem
        ' sets it. Other nodes carry a kind word such as "server".
        strName = CStr(currentNode.Tag)
        If currentNode.ImageKey = "checked1" Then
            ' AddItem tags account nodes with the prefix plus the type, so any such Tag passes the
            ' StartsWith test whatever the type is.
            If currentNode.Tag = "server" Or currentNode.Tag = "scanserver" Or currentNode.Tag = "rootscan" Or currentNode.Tag = "scanuserserver" Or strName.StartsWith("*$^&@") Then
                blnValue = True
                Exit Sub
            End If
        End If
        ' A child's result comes back through the ByRef flag. Checking it after each child keeps
        ' later siblings from being visited once a match is found.
        For Each tempNode In currentNode.Nodes
            AddParentCheckedNodeToCollection(tempNode, blnValue)
            If blnValue = True Then
                Exit Sub
            End If
        Next
    End Sub

    Public Sub ProcessManualUserServerInput(ByVal strServerName As String, ByVal blnIsRefresh As Boolean, ByVal ReferenceNode As TreeNode)
        ' The condition is fixed: removing "Report" from "Report255" leaves 255, and 255 > 220, so
        ' the block always runs.
        If CShort(Replace("Report255", "Report", "")) > 220 Then
            Dim ListofItem As New List(Of String)
            If Not ListofItem.Contains(strServerName) Then
                ListofItem.Add(strServerName)
            End If
            Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Windows.Forms.Cursor.Current = Cursors.Default
        End If
    End Sub

    Public Sub AddAllItems()
        Try
        Catch ex As Exception
            SELLETOCommon.WriteToLog(Err.Number, Err.Description, MODULE_NAME, _
                       "AddAllItems")
        End Try
    End Sub

    ''' <summary>
    ''' Cancel is turned off and a marquee is shown because the loaders report only per-row messages
    ''' and no total. A process name that matches no case does nothing. IIf evaluates both of its
    ''' arguments, so CurrentPath and GetSQLDBName both run whichever back end is active.
    ''' </summary>
    Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As Pelvera.Windows.Application.UI.ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
        objStatusUpdater.CanCancel = False
        objStatusUpdater.MarqueeStyle = True
        Try
            Select Case e.ProcessName
                Case "AddItems"
                    AddAllItems()
                    Exit Sub
                Case "AddAllDCAccounts"
                    AddDCAllAccountsListToListView(ReferenceTreeNode, ServerName, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, SELLETOCommon.CurrentPath(ENUMERATION, True), SELLETOCommon.ADConnectionManager.GetSQLDBName), ISScanProfile)
                Case "AddAllWKAccounts"
                    AddAllWksAccountsListToListView(ReferenceTreeNode, ServerName, IIf(SELLETOCommon.ADConnectionManager.BackEndDatabase = 0, SELLETOCommon.CurrentPath(ENUMERATION, True), SELLETOCommon.ADConnectionManager.GetSQLDBName), ISScanProfile)
            End Select
        Catch ex As Exception
            SELLETOCommon.WriteToLog(Err.Number, Err.Description, MODULE_NAME, _
                       "objStatusUpdater_ProcessStart")
        End Try
    End Sub
    ''' <summary>
    ''' Copies each row of objlistView whose text ListItemPresent does not find in tempListView.
    ''' Every source item must have at least two subitems, because SubItems(1) is read. Errors are
    ''' caught and logged under the label "AllSelectedEnumAccounts".
    ''' </summary>
    Private Sub MergeAllDCAccounts(ByRef objlistView As ListView, ByRef tempListView As ListView)
        Dim dsNames As New ListViewItem
        Dim strAccountName As String = String.Empty, strAcctype As String = String.Empty
        Try
            For Each lsItems As ListViewItem In objlistView.Items
                If Not ListItemPresent(tempListView, lsItems.Text) Then
                    ' An item just made by Items.Add has one subitem, its own text, so the Else
                    ' branch runs. It inserts the source's second column at index 1, with that
                    ' column's Tag as well.
                    dsNames = tempListView.Items.Add(lsItems.Text, lsItems.Text, "")
                    If dsNames.SubItems.Count > 2 Then
                        strAccountName = lsItems.SubItems(1).Text
                        strAcctype = lsItems.SubItems(1).Tag
                        dsNames.SubItems.Item(0).Text = strAccountName
                        dsNames.SubItems.Item(0).Tag = strAcctype
                    Else
                        Dim tempSubItems As New ListViewItem.ListViewSubItem()
                        strAccountName = lsItems.SubItems(1).Text
                        tempSubItems.Text = strAccountName
                        tempSubItems.Tag = lsItems.SubItems(1).Tag
                        dsNames.SubItems.Insert(1, tempSubItems)
                    End If
                End If
            Next
        Catch ex As Exception
            SELLETOCommon.WriteToLog(Err.Number, Err.Description, MODULE_NAME, _
                    "AllSelectedEnumAccounts")
        End Try
    End Sub
    ''' <summary>
    ''' Adds one tree node under ReferenceNode for each DC account row of the server. On Error
    ''' Resume Next skips any failing statement and goes on with the next one. For example, if
    ''' Invoke fails for a row, MoveNext still runs and loading continues. If BackEndDatabase is
    ''' neither 0 nor 1, no query is built and neither branch runs.
    ''' </summary>
    Public Sub AddDCAllAccountsListToListView(ByVal ReferenceNode As TreeNode, ByRef strServerName As String, ByRef strDBName As String, ByVal IsProfile As Boolean)
        On Error Resume Next
        Dim sql As String = String.Empty
        Dim cnn As Object
        Dim rst As Object
        cnn = Nothing
        rst = Nothing

        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
            ' Stored server names carry a leading double backslash. A server passed as DC01 is
            ' matched as \\DC01, and Quotes is applied to that value.
            sql = "Select [Account Name],[Account Type],[Server Name] from [tblDCAllAccounts] where [Server Name] = " & Quotes("\\" & strServerName)
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
            ' The SQL form uses a three-part name: database, dbo, then the table prefix from
            ' GetSQLTablesName followed by EnumerationtblDCAllAccounts.
            sql = "Select [Account Name],[Account Type],[Server Name] " & _
              "from [" & strDBName & "].dbo.[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & "EnumerationtblDCAllAccounts]" & _
              " where [Server Name] = " & Quotes("\\" & strServerName)
        End If
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
            ' These are late-bound COM objects created by ProgID. Members such as EOF, MoveNext
            ' and the field indexer are resolved at run time.
            cnn = CreateObject("ADODB.Connection")
            rst = CreateObject("ADODB.Recordset")

            If SELLETOCommon.OpenConnection(cnn, strDBName) Then
                ' A forward-only cursor is enough because each row is read once, in order.
                If SELLETOCommon.OpenRecordSet(rst, sql, cnn, SELLETOCommon.CursorTypeEnum.adOpenForwardOnly, 4, 3) Then
                    Do While Not rst.EOF
                        If IsCancel Then Exit Do
                        ' Invoke runs AddItem on the thread that owns the form and waits for it to
                        ' finish. The tree is therefore changed only from its own thread, and
                        ' nodes appear in recordset order.
                        objStatusUpdater.OnProcessStatusUpdate("Loading account: " & rst("Account Name").value.ToString)

                        'ADDING Node TO TREEvIEW
                        Me.Invoke(New AddNodeToTree(AddressOf frmAccLoadDlg.AddItem), ReferenceNode, rst("Account Name").value.ToString, rst("Account Type").value.ToString, IsProfile)
                        ' Without MoveNext, EOF never becomes True and the loop would repeat the
                        ' same row.
                        rst.MoveNext()
                    Loop
                End If
            End If
            ' This runs whether or not the open succeeded. The SQL branch below closes only after
            ' a successful open.
            SELLETOCommon.CloseConnection(cnn)
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
            If SELLETOCommon.OpenDBConnectionEx(cnn, strDBName) Then
                If SELLETOCommon.OpenRecordsetEx(cnn, rst, sql) Then
                    Do While Not rst.EOF
                        If IsCancel Then Exit Do
                        objStatusUpdater.OnProcessStatusUpdate("Loading account: " & rst("Account Name").value.ToString)

                        'ADDING Node TO TREEvIEW
                        Me.Invoke(New AddNodeToTree(AddressOf frmAccLoadDlg.AddItem), ReferenceNode, rst("Account Name").value.ToString, rst("Account Type").value.ToString, IsProfile)
                        rst.MoveNext()
                    Loop
                End If
                SELLETOCommon.CloseDBConnectionEx(cnn)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds a row without checking for duplicates. A new item has one subitem, so the Else branch
    ''' puts strAcctype at index 1 and stores strServername in that subitem's Tag.
    ''' </summary>
    Private Sub MergeAllWKAccounts(ByRef objlistView As ListView, ByVal strAccountName As String, ByVal strAcctype As String, ByVal strServername As String)
        Dim dsNames As ListViewItem
        dsNames = objlistView.Items.Add(strAccountName, strAccountName, "")
        If dsNames.SubItems.Count > 1 Then
            dsNames.SubItems.Item(0).Text = strAcctype
            dsNames.SubItems.Item(0).Tag = strServername
        Else
            Dim tempSubItems As New ListViewItem.ListViewSubItem()
            tempSubItems.Text = strAcctype
            tempSubItems.Tag = strServername
            dsNames.SubItems.Insert(1, tempSubItems)
        End If
    End Sub
    ''' <summary>
    ''' Same flow as the DC loader, but it reads tblAllAccounts, or the prefixed
    ''' EnumerationtblAllAccounts table on SQL Server.
    ''' </summary>
    Public Sub AddAllWksAccountsListToListView(ByVal ReferenceNode As TreeNode, ByRef ServerName As String, ByRef strDBName As String, ByVal IsProfile As Boolean)
        On Error Resume Next
        Dim sSQL As String = String.Empty
        Dim cnn As Object
        Dim rst As Object

        cnn = Nothing
        rst = Nothing

        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
            sSQL = "Select [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name]= " & Quotes("\\" & ServerName)
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
            sSQL = "Select [Account Name],[Account Type],[Server Name] " & _
              "from [" & strDBName & "].dbo.[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & "EnumerationtblAllAccounts]" & _
              " where [Server Name]= " & Quotes("\\" & ServerName)
        End If

        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
            cnn = CreateObject("ADODB.Connection")
            rst = CreateObject("ADODB.Recordset")

            If SELLETOCommon.OpenConnection(cnn, strDBName) Then
                If SELLETOCommon.OpenRecordSet(rst, sSQL, cnn, SELLETOCommon.CursorTypeEnum.adOpenForwardOnly, 4, 3) Then
                    Do While Not rst.EOF
                        If IsCancel Then Exit Do
                        objStatusUpdater.OnProcessStatusUpdate("Loading account: " & rst("Account Name").value.ToString)

                        'ADDING Node TO TREEvIEW
                        Me.Invoke(New AddNodeToTree(AddressOf frmAccLoadDlg.AddItem), ReferenceNode, rst("Account Name").value.ToString, rst("Account Type").value.ToString, IsProfile)
                        rst.MoveNext()
                    Loop
                End If
            End If
            SELLETOCommon.CloseConnection(cnn)
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
            If SELLETOCommon.OpenDBConnectionEx(cnn, strDBName) Then
                If SELLETOCommon.OpenRecordsetEx(cnn, rst, sSQL) Then
                    Do While Not rst.EOF
                        If IsCancel Then Exit Do
                        objStatusUpdater.OnProcessStatusUpdate("Loading account: " & rst("Account Name").value.ToString)

                        'ADDING Node TO TREEvIEW
                        Me.Invoke(New AddNodeToTree(AddressOf frmAccLoadDlg.AddItem), ReferenceNode, rst("Account Name").value.ToString, rst("Account Type").value.ToString, IsProfile)
                        rst.MoveNext()
                    Loop
                End If
                SELLETOCommon.CloseDBConnectionEx(cnn)
            End If
        End If
    End Sub
    ''' <summary>
    ''' strServerName goes straight into an IN (...) list, so the caller supplies it already
    ''' formatted as one or more comparable values. The results are bound to the grid as its
    ''' DataSource.
    ''' </summary>
    Public Sub LoadDCAllAccountsListToListView(ByRef objgrdview As DataGridView, ByRef strServerName As String, ByRef strDBName As String)
        On Error Resume Next
        Dim sqlcmd As String = String.Empty
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
            sqlcmd = "Select [Account Name],[Account Type],[Server Name] as [Server Name] from [tblDCAllAccounts] where [Server Name] in  (" & strServerName & ")"
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
            sqlcmd = "Select [Account Name],[Account Type],[Server Name] as [Server Name] " & _
            " from [" & strDBName & "].dbo.[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName & "EnumerationtblDCAllAccounts]" & _
            " where [Server Name] in  (" & strServerName & ")"
        End If
        Dim adoconn As OleDb.OleDbConnection = Nothing
        Dim adopter As OleDb.OleDbDataAdapter = Nothing
        Dim sqlconn As SqlClient.SqlConnection = Nothing
        Dim adodset As DataSet
        Dim sqlpter As SqlClient.SqlDataAdapter
        Dim mytable As DataTable = New DataTable()
        ' An existing grid table is kept so its rows can be merged into the new results. Repeated
        ' calls for different servers therefore build up in one grid.
        If Not (objgrdview.DataSource Is Nothing) Then
            mytable = CType(objgrdview.DataSource, DataTable)
        Else
            objgrdview.DataSource = CType(Nothing, DataTable)
        End If
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 Then
            If Helpers.CommonFunctions.OpenOLEDBConnection(adoconn, strDBName) Then
                adopter = New OleDb.OleDbDataAdapter(sqlcmd, adoconn)
                adodset = New DataSet
                adopter.Fill(adodset, "ResultTable")
                ' DataTable.Merge without a primary key appends the earlier rows and does not
                ' match them against the new ones.
                If Not (mytable Is Nothing) And mytable.Rows.Count > 0 Then
                    adodset.Tables("ResultTable").Merge(mytable)
                End If
                objgrdview.DataSource = adodset.Tables("ResultTable")
            End If
            Helpers.CommonFunctions.CloseOLEDBConnection(adoconn)
        ElseIf SELLETOCommon.ADConnectionManager.BackEndDatabase = 1 Then
            ' The database name passed here is empty, because the query's three-part table name
            ' already names the database.
            If OpenSQLConnection(sqlconn, "") Then
                sqlpter = New SqlClient.SqlDataAdapter(sqlcmd, sqlconn)
                adodset = New DataSet
                sqlpter.Fill(adodset, "ResultTable")
                If Not (mytable Is Nothing) And mytable.Rows.Count > 0 Then
                    adodset.Tables("ResultTable").Merge(mytable)
                End If
                objgrdview.DataSource = adodset.Tables("ResultTable")
                sqlpter = Nothing
            End If
            CloseSQLConnection(sqlconn, False)
        End If

    End Sub

    Private Sub tvwUserListServers_AfterSelect(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub tvwUserListServers_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        If SELLETOCommon.ADConnectionManager.EnumerationMode = 1 Then
            Dim strServerName As String = ""
            Dim blnReload As Boolean = False
            SELLETOCommon.ADConnectionManager.GetBindingOptions(strServerName, blnReload, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Shared, so it can be the target of the AddNodeToTree delegate that the loaders call through
    ''' Invoke. The node key is the prefix plus the account name. An account already under
    ''' ReferenceNode is skipped, so loading the same server again does not add duplicates.
    ''' </summary>
    Public Shared Sub AddItem(ByVal ReferenceNode As TreeNode, ByVal values As String, ByVal Type As String, ByVal isProfile As Boolean)
        Try
            If ReferenceNode.Nodes.ContainsKey("*$^&@" & values) = False Then
                ' New accounts start with image "unchecked1" as both their normal and selected
                ' image. AddParentCheckedNodeToCollection looks for "checked1", so a fresh node
                ' does not count there until its image changes.
                ReferenceNode.Nodes.Add("*$^&@" & values, values, "unchecked1", "unchecked1")
                ReferenceNode.Nodes.Item("*$^&@" & values).Tag = "*$^&@" & Type
            End If

        Catch ex As Exception
            SELLETOCommon.WriteToLog(Err.Number, Err.Description, MODULE_NAME, _
                        "AddItem")
        End Try

    End Sub

    Private Sub cmdFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFind.Click
        ' Text that is only whitespace is ignored, but the untrimmed text is what gets searched.
        If Not String.IsNullOrEmpty(txtSearch.Text.Trim) Then
            FindTreeViewItem(txtSearch.Text, tvwUserListServers)
        End If
    End Sub

    ''' <summary>
    ''' Highlights every root node that matches, and then SearchSubNodes visits each root's subtree.
    ''' That call checks the root again and gets the same colour.
    ''' </summary>
    Public Function FindTreeViewItem(ByVal strItemText As String, ByRef tvwItem As TreeView, Optional ByVal blnIgnore As Boolean = False) As Boolean
        Dim Node As TreeNode
        FindTreeViewItem = False
        Try
            For Each Node In tvwItem.Nodes
                If Node.ImageKey = "checked1" Or Node.ImageKey = "unchecked1" Or Node.ImageKey = "users" Then
                    Dim CurrentText As String = Node.Text
                    ' Contains and StartsWith are case-sensitive, and Equals ignores case. For
                    ' example, "abc" matches the node "ABC" through Equals, but it does not match
                    ' "xABCy".
                    If CurrentText.Contains(strItemText) Or CurrentText.StartsWith(strItemText) Or System.String.Equals(Node.Text, strItemText, System.StringComparison.InvariantCultureIgnoreCase) Then
                        Node.BackColor = System.Drawing.Color.Yellow
                    Else
                        'Clear any highlights if they exist
                        Node.BackColor = System.Drawing.Color.White
                    End If
                End If
                SearchSubNodes(Node, strItemText, blnIgnore)
            Next
        Catch ex As Exception
            SELLETOCommon.WriteToLog(Err.Number, Err.Description, MODULE_NAME, _
                    "FindTreeViewItem")
        End Try

    End Function

    ''' <summary>
    ''' Every node with image "checked1", "unchecked1" or "users" is set to yellow if it matches and
    ''' white if not, so highlights from the last search are cleared. Nodes with other image keys
    ''' keep their colour.
    ''' </summary>
    Public Sub SearchSubNodes(ByRef Node As TreeNode, ByVal strSearchText As String, Optional ByVal blnIgnore As Boolean = False)
        Dim CurrentText As String
        Try
            If Node.ImageKey = "checked1" Or Node.ImageKey = "unchecked1" Or Node.ImageKey = "users" Then
                CurrentText = Node.Text
                If CurrentText.Contains(strSearchText) Or CurrentText.StartsWith(strSearchText) Or System.String.Equals(Node.Text, strSearchText, System.StringComparison.InvariantCultureIgnoreCase) Then
                    Node.BackColor = System.Drawing.Color.Yellow
                Else
                    'Clear any highlights if they exist
                    Node.BackColor = System.Drawing.Color.White
                End If
            End If
            If Node.Nodes.Count > 0 Then
                For Each subnode As TreeNode In Node.Nodes
                    'Loop this function with the subnode if it has subnodes 
                    SearchSubNodes(subnode, strSearchText, blnIgnore)
                Next
            End If
        Catch ex As Exception
            SELLETOCommon.WriteToLog(Err.Number, Err.Description, MODULE_NAME, _
                    "SearchSubNodes")
        End Try

    End Sub

    ''' <summary>
    ''' Only the search box is cleared. Highlights stay in the tree until the next Find recolours
    ''' the nodes.
    ''' </summary>
    Private Sub CmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        txtSearch.Clear()
    End Sub

End Class
End Namespace
