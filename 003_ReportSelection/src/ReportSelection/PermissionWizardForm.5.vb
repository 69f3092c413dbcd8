' Lets the user pick servers and their shared folders for a permissions report, and loads account
' lists for the report wizard. Clicking AddServer fills a SearchInfo and shows
' frmEnterpriseWithShares. On OK the chosen shares are collected, and the report key picks one of
' two loading paths. Each path loads the report's hosts, enumerates shares when any host has no
' status data, and fills lvwFolders from the shares table. Every query branches on
' ADConnectionManager.BackEndDatabase: an MDB file reached through ADODB or OLE DB, or SQL Server.
' The account loaders bind a DataSet table to a DataGridView, and the radio handlers turn each
' mode's controls on or off.
Imports SELLETOCommon
Imports Microsoft.VisualBasic.Compatibility.VB6

Namespace ReportSelection
Partial Friend Class PermissionWizardForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills the form's lvwFolders with one entry per share row held for the given servers. Each
    ''' row's "Share Path" and "DomainName" go through AddFolderToList along with FolderSelections,
    ''' and the first item is then selected.
    ''' </summary>
    Private Sub PopulateSharesListView(ByRef lvwSharedFolder As ListView, _
                     ByRef sADODBDatabasepath As String, _
                     ByRef ColnQuod As Collection, _
                     ByVal colServerlist As List(Of String))
        ' Any failure while opening or reading moves on to the next statement, so a failed query
        ' leaves the list as it was and the final selection step still runs.
        On Error Resume Next
        Dim objCon As Object = Nothing
        Dim objRecset As Object = Nothing
        Dim strMachineName As String
        Dim strAdditionalCondn As String = ""

        'Fix for 5295
        If colServerlist IsNot Nothing Then
            If colServerlist.Count > 0 Then
                For Each Servername As String In colServerlist
                    strMachineName = Servername
                    ' Only the text after the first backslash is kept, so "DOMAIN\SRV01" becomes
                    ' "SRV01" and "SRV01" stays as it is.
                    If InStr(strMachineName, "\") <> 0 Then
                        strMachineName = Mid(strMachineName, InStr(strMachineName, "\") + 1)
                    End If
                    ' Each name is stored as a quoted "\\name" followed by a comma, and the
                    ' trailing comma is trimmed below.
                    strAdditionalCondn = strAdditionalCondn & mGlob.Quotes("\\" & strMachineName) & ","
                Next
            End If
        End If

        ' A null or empty server list leaves the condition empty, so no database is opened and
        ' only the first-item selection runs.
        If Len(strAdditionalCondn) <> 0 Then
            ' Drops the last comma and wraps the list in parentheses. Two servers give "(x,y)" for
            ' the IN clause.
            strAdditionalCondn = "(" & Microsoft.VisualBasic.Left(strAdditionalCondn, Len(strAdditionalCondn) - 1) & ")"
            ' The MDB branch creates late-bound ADODB objects and reads the plain tblShares table
            ' with a forward-only, read-only, client-side cursor.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                objCon = CreateObject("ADODB.Connection")
                If SELLETOCommon.mGlob.OpenConnection(objCon, sADODBDatabasepath) = True Then
                    objRecset = CreateObject("ADODB.Recordset")
                    If SELLETOCommon.mGlob.OpenRecordSet(objRecset, "Select * from [tblShares] where [Server Name] in " & strAdditionalCondn, objCon, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly, SELLETOCommon.mGlob.LockTypeEnum.adLockReadOnly, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient) = True Then

                        ' Walks every returned row. Rows that are already listed are passed to
                        ' AddFolderToList again, and that method decides what happens to them.
                        Do While Not objRecset.EOF
                            AddFolderToList(lvwFolders, objRecset("Share Path").Value, FolderSelections, objRecset("DomainName").value)
                            objRecset.MoveNext()
                        Loop
                        ' The recordset is closed before its connection in both branches.
                        SELLETOCommon.mGlob.CloseRecordset(objRecset, True)
                    End If
                    SELLETOCommon.mGlob.CloseConnection(objCon)
                End If
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                ' The SQL branch reads the same columns from a table named with the
                ' GetSQLTablesName prefix followed by "EnumerationtblShares".
                If mGlob.OpenDBConnectionEx(objCon, sADODBDatabasepath) = True Then
                    If SELLETOCommon.mGlob.OpenRecordsetEx(objCon, objRecset, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "EnumerationtblShares] where [Server Name] in " & strAdditionalCondn) Then
                        Do While Not objRecset.EOF
                            AddFolderToList(lvwFolders, objRecset("Share Path").Value, FolderSelections, objRecset("DomainName").value)
                            objRecset.MoveNext()
                        Loop
                        mGlob.CloseRecordsetEx(objRecset)
                    End If
                    mGlob.CloseDBConnectionEx(objCon)
                End If
            End If
        End If

        ' Highlights the first share, whether it came from this call or was already in the list.
        If lvwFolders.Items.Count > 0 Then
            lvwFolders.Items(0).Selected = True
        End If

    End Sub

    ''' <summary>
    ''' Shows the enterprise share picker set up for this report, collects the picked shares on OK,
    ''' then runs the loading path that matches the report key.
    ''' </summary>
    Private Sub OnSelectSharesClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles AddServer.Click
        On Error Resume Next
        DomainTreeBuilder.IsInputAlreadyGiven = True
        SearchCriteria = New ARKWECommon.SearchInfo
        SearchCriteria.IsPermissionsReport = True
        SearchCriteria.ReportID = SelectedReport.ReportKey
        SearchCriteria.EnableApplyToOption = False
        SearchCriteria.OperationMode = True
        SearchCriteria.ReportName = SelectedReport.ReportKey
        SearchCriteria.HostSelectionDescriptionType = ARKWECommon.SearchInfo.PowerExportActionEnum.PowerExoprtActionSharedFolderSelection

        ' These report keys make the picker enumerate shares; any other key uses the user-group
        ' enumeration type.
        If SelectedReport.ReportKey = "Report213" Or SelectedReport.ReportKey = "Report222" Or SelectedReport.ReportKey = "Report211" Or SelectedReport.ReportKey = "Report213" Or SelectedReport.ReportKey = "Report214" Then
            SearchCriteria.EnumObjectType = "Reports-Enumeration-Shares"
        Else
            SearchCriteria.EnumObjectType = "Reports-Enumeration-UserGroups"
        End If

        ' The criteria are handed to the dialog before ShowDialog so that it opens already set up
        ' for this report.
        My.Forms.frmEnterpriseWithShares.gobjReportInfo = SearchCriteria
        Dim ObjResult As New DialogResult
        ObjResult = My.Forms.frmEnterpriseWithShares.ShowDialog()

        If ObjResult = Windows.Forms.DialogResult.OK Then
            CollectSelectedShares(My.Forms.frmEnterpriseWithShares.tvwEnterprise, False, True)
        End If

        ' Setting the My.Forms default instance to Nothing disposes it, so the next click gets a
        ' new dialog with fresh criteria.
        My.Forms.frmEnterpriseWithShares = Nothing

        If Not IsInputFromProgram Then
            ' Report222 to Report225 take the user-share path and all other keys take the
            ' server-share path. Each path then checks the numeric id itself: the server path acts
            ' only below 220 and the user path only above 220. So Report211 loads, Report222
            ' loads, and a key of 220 on the server path does nothing.
            If SelectedReport.ReportKey = "Report222" Or SelectedReport.ReportKey = "Report223" Or SelectedReport.ReportKey = "Report224" Or SelectedReport.ReportKey = "Report225" Then
                ProcessSpecicUserShareInput()
            Else
                ProcessServerShareInput()
            End If
        End If
        'Fix for 5295
        ResetButton.Enabled = lvwFolders.Items.Count > 0
    End Sub

    ''' <summary>
    ''' For report ids below 220, loads the report's hosts, runs share enumeration when a host lacks
    ''' status data, refills the list and refreshes the buttons.
    ''' </summary>
    Public Sub ProcessServerShareInput()
        Dim objreadReportID As Short

        ' Strips "Report" from the key, so "Report213" becomes 213. CShort throws when the rest
        ' isn't numeric, and this method has no handler of its own.
        objreadReportID = CShort(Replace(SelectedReport.ReportKey, "Report", "", 1, True))
        If objreadReportID < 220 Then
            Dim colServerlist As List(Of String) = New List(Of String)()
            LoadHostNamesForReport(SelectedReport.ReportKey, colServerlist)


            ' The wait cursor is set only inside the id range and is put back to the default at
            ' the end.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            ' The database name depends on the backend: DbName for MDB, SingleSQLDbName for SQL.
            ' Enumeration runs only when at least one host has no status; otherwise the list is
            ' read from what the tables already hold.
            If AnyHostMissingStatus(colServerlist, "Reports-Enumeration-Shares", IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator"))) = True Then
                EnumerateSharesForServers(colServerlist)
            End If
            ' IIf evaluates both of its arguments, so both DbName and SingleSQLDbName are called
            ' here whichever backend is active.
            PopulateSharesListView(lvwFolders, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), FolderSelections, colServerlist)
            ' Button states are refreshed before cmdCancel is set, so cmdCancel ends up reflecting
            ' whether any shared folder is selected.
            UpdateActionButtonStates()
            'Start Fix 5273
            cmdCancel.Enabled = DomainTreeBuilder.IsAnySharedFolderSelectedInListview(lvwFolders)
            'End Fix 5273
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Same steps as ProcessServerShareInput, applied to report ids above 220. For example,
    ''' Report222 gives 222 and goes ahead.
    ''' </summary>
    Public Sub ProcessSpecicUserShareInput()
        Dim objReadReportID As Short
        objReadReportID = CShort(Replace(SelectedReport.ReportKey, "Report", "", 1, True))
        ' The id comes from the key exactly as in ProcessServerShareInput, and only the range test
        ' differs.
        If objReadReportID > 220 Then

            Dim colServerlist As List(Of String) = New List(Of String)()
            LoadHostNamesForReport(SelectedReport.ReportKey, colServerlist)


            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            If AnyHostMissingStatus(colServerlist, "Reports-Enumeration-Shares", IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator"))) = True Then
                EnumerateSharesForServers(colServerlist)
            End If
            PopulateSharesListView(lvwFolders, IIf(ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB, MainModule.GObj_DataHandler.DbName("Enumerator"), MainModule.GObj_DataHandler.SingleSQLDbName("Enumerator")), FolderSelections, colServerlist)
            UpdateActionButtonStates()
            'Start Fix 5273
            cmdCancel.Enabled = DomainTreeBuilder.IsAnySharedFolderSelectedInListview(lvwFolders)
            'End Fix 5273
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Binds one server's accounts to the grid. strFilter must already be a comma-separated list of
    ''' quoted type names, such as "'User',..." from the checkbox filter.
    ''' </summary>
    Public Sub LoadAllAccountsListToListView(ByRef objgrdview As DataGridView, ByRef strServerName As String, ByRef strFilter As String, ByRef strDBName As String)
        On Error Resume Next
        Dim strQuery As String = String.Empty
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            ' Without a filter the query has no ORDER BY, so rows come in the database's order.
            ' With a filter, rows are sorted by account name.
            If mGlob.ISEmpty(strFilter) Then
                strQuery = "Select [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name] = " & mGlob.Quotes("\\" & strServerName)
            Else
                strQuery = "Select [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name] = " & mGlob.Quotes("\\" & strServerName) & " And [Account Type] in (" & strFilter & ") order by [Account Name]"
            End If
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            If mGlob.ISEmpty(strFilter) Then
                ' The SQL query names the table fully, with the strDBName database, the dbo schema
                ' and the table prefix.
                strQuery = "Select [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where [Server Name] = " & mGlob.Quotes("\\" & strServerName)
            Else
                strQuery = "Select [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where [Server Name] = " & mGlob.Quotes("\\" & strServerName) & " And [Account Type] in (" & strFilter & ") order by [Account Name]"
            End If
        End If

        Dim objOLEDBcon As OleDb.OleDbConnection = Nothing
        Dim objadapter As OleDb.OleDbDataAdapter = Nothing
        Dim objSQLcon As SqlClient.SqlConnection = Nothing

        Dim ObjDs As DataSet
        Dim objSQLadapter As SqlClient.SqlDataAdapter

        ' The grid is cleared first, so if the connection can't be opened it ends up empty rather
        ' than showing the previous server's rows.
        objgrdview.DataSource = Nothing
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            If DomainTreeBuilder.OpenOLEDBConnection(objOLEDBcon, strDBName) = True Then
                objadapter = New OleDb.OleDbDataAdapter(strQuery, objOLEDBcon)
                ObjDs = New DataSet()
                objadapter.Fill(ObjDs, "ResultTable")
                objgrdview.DataSource = ObjDs.Tables("ResultTable")
            End If
            ' Close is called whether or not the open succeeded.
            DomainTreeBuilder.CloseOLEDBConnection(objOLEDBcon)
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            ' The SQL connection is opened with an empty second argument. strDBName reaches SQL
            ' Server only through the qualified table name in the query.
            If DomainTreeBuilder.OpenSQLConnection(objSQLcon, "") Then
                objSQLadapter = New SqlClient.SqlDataAdapter(strQuery, objSQLcon)
                ObjDs = New DataSet()
                objSQLadapter.Fill(ObjDs, "ResultTable")
                objgrdview.DataSource = ObjDs.Tables("ResultTable")
                objSQLadapter = Nothing
            End If
            DomainTreeBuilder.CloseSQLConnection(objSQLcon, False)
        End If
    End Sub

    ''' <summary>
    ''' Empty handler. UpdateControlStates is wired to the same FolderRadio event and does the work
    ''' for it.
    ''' </summary>
    Private Sub HandleNoOpClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles FolderRadio.CheckedChanged
    End Sub

    ''' <summary>
    ''' Each of the three radio buttons enables only its own controls. GroupRadio enables the server
    ''' tree, FolderRadio the profile combo with its two buttons, and AllAccountsRadio the report
    ''' combo with Clear and Select All.
    ''' </summary>
    Private Sub UpdateControlStates(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles AllAccountsRadio.CheckedChanged, FolderRadio.CheckedChanged, GroupRadio.CheckedChanged
        tvwUserListServers.Enabled = GroupRadio.Checked
        SavedProfilesComboBox.Enabled = FolderRadio.Checked
        PreviewButton.Enabled = FolderRadio.Checked
        SaveButton.Enabled = FolderRadio.Checked
        ReportCombo.Enabled = AllAccountsRadio.Checked
        ClearButton.Enabled = AllAccountsRadio.Checked
        SelectAllButton.Enabled = AllAccountsRadio.Checked
        If GroupRadio.Checked = True Then
            ' cmdCancel follows the tree's checked nodes only when a node is selected. Otherwise
            ' it keeps its previous state until the calls below.
            If Not tvwUserListServers.SelectedNode Is Nothing Then
                cmdCancel.Enabled = HasCheckedNodes(tvwUserListServers)
            End If
        End If
        ' The order of these two calls matters: the later call has the final say over any control
        ' that both of them set.
        UpdateCancelButtonState2(eventSender, eventArgs)
        UpdateCancelButtonState(eventSender, eventArgs)

        ' The toolbar button is enabled only in group mode, and only when EnumerationMode is 1.
        If ADConnectionManager.EnumerationMode = 1 And GroupRadio.Checked = True Then
            ToolbarButton.Enabled = True
        Else
            ToolbarButton.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Opens the scan profile dialog in create-new mode, seeded with the selected profile's name.
    ''' Nothing happens when the combo is empty or has no selection, and errors are logged.
    ''' </summary>
    Private Sub OnNewProfileClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles PreviewButton.Click
        Dim sProfileName As String = String.Empty
        Dim sKey As String = String.Empty
        Try
            If SavedProfilesComboBox.Items.Count > 0 Then
                If SavedProfilesComboBox.SelectedIndex >= 0 Then
                    sProfileName = GetItemString(SavedProfilesComboBox, SavedProfilesComboBox.SelectedIndex)
                    ' sKey is passed in empty.
                    DomainTreeBuilder.InvokeScanProfileDialog(SavedProfilesComboBox, sProfileName, AppConstants.DispositionMode.spDispositionCreateNew, sKey, 1)
                End If
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Main-frmBRWizardForPermission", "Newprofile_Click_1")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the selected profile for editing. Entries whose item data is -1 are skipped, so they
    ''' can't be edited.
    ''' </summary>
    Private Sub OnEditProfileClick2(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles SaveButton.Click
        Dim sProfileName As String = String.Empty
        Dim sKey As String = String.Empty
        Try
            If SavedProfilesComboBox.Items.Count > 0 Then
                If SavedProfilesComboBox.SelectedIndex >= 0 Then
                    If GetItemData(SavedProfilesComboBox, SavedProfilesComboBox.SelectedIndex) <> -1 Then
                        sProfileName = GetItemString(SavedProfilesComboBox, SavedProfilesComboBox.SelectedIndex)
                        DomainTreeBuilder.InvokeScanProfileDialog(SavedProfilesComboBox, sProfileName, AppConstants.DispositionMode.spDispositionEditExisting, sKey, 1)
                    End If
                End If
            End If
        Catch ex As Exception
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Main-frmBRWizardForPermission", "Editprofile_Click")
        End Try
    End Sub

    ''' <summary>
    ''' In folder mode cmdCancel is enabled only for a real profile, not the "--Select a Profile--"
    ''' prompt or an empty string. An empty combo leaves the button as it was.
    ''' </summary>
    Private Sub UpdateCancelButtonState2(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles SavedProfilesComboBox.SelectedIndexChanged
        If FolderRadio.Checked = True Then
            If SavedProfilesComboBox.Items.Count > 0 Then
                If SavedProfilesComboBox.SelectedItem IsNot Nothing AndAlso (SavedProfilesComboBox.SelectedItem.ToString() <> "--Select a Profile--" And SavedProfilesComboBox.SelectedItem.ToString() <> "") Then
                    cmdCancel.Enabled = True
                Else
                    cmdCancel.Enabled = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one non-empty server has no status row for this report, and adds
    ''' each such server to listdelServers. An empty list returns False.
    ''' </summary>
    Private Function CheckServersNeedingEnumeration(ByVal lsComputers As List(Of String), ByRef strReportName As String, ByRef sADODBDatabasepath As String, ByRef listdelServers As List(Of String)) As Boolean
        Try
            CheckServersNeedingEnumeration = False
            Dim strTmp_ReportName As String
            Dim strTAbleName As String = String.Empty

            ' Keeps the text after the first "-", so "Reports-Enumeration-Shares" becomes
            ' "Enumeration-Shares". A name with no "-" makes InStr return 0, and Mid then keeps
            ' the whole name.
            strTmp_ReportName = Mid(strReportName, InStr(strReportName, "-") + 1)

            If lsComputers.Count > 0 Then
                For Each servername As String In lsComputers
                    If Not String.IsNullOrEmpty(servername) Then
                        ' The status table is the prefix plus "tblStatus" on MDB and the prefix
                        ' plus "BRtblStatus" on SQL.
                        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                            strTAbleName = ""
                        Else
                            strTAbleName = "BR"
                        End If
                        If (mGlob.HasData("Select * from [" & ADConnectionManager.GetSQLTablesName() & strTAbleName & "tblStatus" & "] where [Src] = " & mGlob.Quotes("\\" & servername) & "  And [ReportName] = " & mGlob.Quotes(strTmp_ReportName), sADODBDatabasepath) = False) Then
                            CheckServersNeedingEnumeration = True
                            If Not String.IsNullOrEmpty(servername) Then
                                ' The Contains check is case-sensitive and keeps each server name
                                ' in the list only once.
                                If Not listdelServers.Contains(servername) Then
                                    listdelServers.Add(servername)
                                End If
                            End If
                        End If
                    End If

                Next
            End If

        Catch ex As Exception
            ' After an exception the function returns whatever it held so far: True if an earlier
            ' server had already lacked status.
            SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "SELLETO-Main-frmBRWizardForPermission", "HostSelChangedForObjectEnumeration_Profile")
        End Try

    End Function

    ''' <summary>
    ''' Points the shared data handler at the Reports resource and the user-group tab, and attaches
    ''' it to a new Enumerator. It then collects the server names, and when at least one is given,
    ''' makes sure the enumerator storage exists for the active backend.
    ''' </summary>
    Private Sub InitializeEnumerationForServers(ByVal ServerNames As List(Of String))
        Dim objEnumerator As WelraTor.Enumerator

        Dim MultiServerDSearch() As String = Nothing

        Dim strTmp_ServerNameWithoutSlash As String
        Dim strTmp_ServerName As String = String.Empty

        MainModule.GObj_DataHandler.GStr_Resource = "Reports"
        MainModule.GObj_DataHandler.GStr_Tab = "Reports-Enumeration-UserGroups"
        objEnumerator = New WelraTor.Enumerator()
        objEnumerator.GObj_DataHandler = MainModule.GObj_DataHandler

        Dim iCount As Short = 0
        If ServerNames.Count > 0 Then
            ' The array gets one slot per server. iCount fills the slots in list order.
            ReDim MultiServerDSearch(ServerNames.Count - 1)
        End If

        If ServerNames.Count > 0 Then
            For Each strServerName As String In ServerNames
                strTmp_ServerName = strServerName
                strTmp_ServerNameWithoutSlash = strTmp_ServerName
                If InStr(strTmp_ServerNameWithoutSlash, "\") <> 0 Then
                    ' As in PopulateSharesListView, everything up to and including the first
                    ' backslash is removed.
                    strTmp_ServerNameWithoutSlash = Mid(strTmp_ServerNameWithoutSlash, InStr(strTmp_ServerNameWithoutSlash, "\") + 1)
                End If
                MultiServerDSearch(iCount) = strTmp_ServerNameWithoutSlash
                iCount = iCount + 1
            Next strServerName
            ' CheckDb handles the MDB file and CheckSQLDBTables the SQL tables. An empty list
            ' skips both.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                MainModule.GObj_DataHandler.CheckDb("Enumerator")
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                MainModule.GObj_DataHandler.CheckSQLDBTables("Enumerator")
            End If
        End If
        objEnumerator = Nothing
        MultiServerDSearch = Nothing
    End Sub

    ''' <summary>
    ''' Builds a comma-separated list of quoted account types from the checkboxes. User adds the
    ''' literal 'User', and the two group boxes add their own captions, so User plus local group
    ''' gives "'User','&lt;local caption&gt;'". The button states are refreshed at the end.
    ''' </summary>
    Private Sub BuildAccountTypeFilter(ByRef lvwSharedFolder As ListView, ByRef lsComputers As List(Of String), ByRef operationMode As String)
        On Error Resume Next
        Dim strAccType As String = ""
        If (chkUser.CheckState = System.Windows.Forms.CheckState.Checked) Then
            strAccType = strAccType & "'User',"
        End If
        If (chkGlobalGroup.CheckState = System.Windows.Forms.CheckState.Checked) Then
            strAccType = strAccType & "'" & chkGlobalGroup.Text & "',"
        End If
        If (chkLocalGroup.CheckState = System.Windows.Forms.CheckState.Checked) Then
            strAccType = strAccType & "'" & chkLocalGroup.Text & "',"
        End If
        ' With nothing checked the string stays empty, and Left is never asked for a length of -1.
        If (mGlob.ISEmpty(strAccType) = False) Then
            strAccType = Microsoft.VisualBasic.Left(strAccType, Len(strAccType) - 1)
        End If
        UpdateRemoveButtonStates()
    End Sub

    ''' <summary>
    ''' The multi-server form of LoadAllAccountsListToListView. It reads every listed server's
    ''' accounts with SELECT DISTINCT, so identical account, type and server rows appear once.
    ''' </summary>
    Public Sub LoadAllAccountsListToListView_Profile(ByRef objgrdview As DataGridView, ByRef Servernames As List(Of String), ByRef strFilter As String, ByRef strDBName As String)
        On Error Resume Next
        Dim strQuery As String = String.Empty
        Dim strServerNameorServername As String
        Dim strtmp_Servernames As String = String.Empty
        'Start Fix 5295 - Support Distinct Objects in Enumerator
        For Each strServerNameorServername In Servernames
            ' Single quotes are doubled by hand, so a name A'B becomes '\\A''B'.
            strtmp_Servernames = strtmp_Servernames & "'" & "\\" & Replace(strServerNameorServername, "'", "''") & "',"
        Next strServerNameorServername

        ' With an empty server list the IN list is empty and the query is rejected. Under On Error
        ' Resume Next the grid then stays cleared.
        If mGlob.ISEmpty(strtmp_Servernames) = False Then
            strtmp_Servernames = Microsoft.VisualBasic.Left(strtmp_Servernames, Len(strtmp_Servernames) - 1)
        End If

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            If mGlob.ISEmpty(strFilter) Then
                strQuery = "Select distinct [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name] in ( " & strtmp_Servernames & ")"
            Else
                strQuery = "Select distinct [Account Name],[Account Type],[Server Name] from [tblAllAccounts] where [Server Name] in (" & strtmp_Servernames & ")  And [Account Type] in (" & strFilter & ") order by [Account Name]"
            End If
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            If mGlob.ISEmpty(strFilter) Then
                strQuery = "Select distinct [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where [Server Name] in ( " & strtmp_Servernames & ")"
            Else
                strQuery = "Select distinct [Account Name],[Account Type],[Server Name] from [" & strDBName & "].dbo.[" & SELLETOCommon.ADConnectionManager.GetSQLTablesName() & "EnumerationtblAllAccounts] where [Server Name] in (" & strtmp_Servernames & ")  And [Account Type] in (" & strFilter & ") order by [Account Name]"
            End If
        End If
        'End Fix 5295 - Support Distinct Objects in Enumerator

        Dim objOLEDBcon As OleDb.OleDbConnection = Nothing
        Dim objadapter As OleDb.OleDbDataAdapter = Nothing
        Dim objSQLcon As SqlClient.SqlConnection = Nothing

        Dim ObjDs As DataSet
        Dim objSQLadapter As SqlClient.SqlDataAdapter

        ' From here on the steps match the single-server loader: clear the grid, open the
        ' connection for the backend, fill "ResultTable", bind it and close the connection.
        objgrdview.DataSource = Nothing
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            If DomainTreeBuilder.OpenOLEDBConnection(objOLEDBcon, strDBName) = True Then
                objadapter = New OleDb.OleDbDataAdapter(strQuery, objOLEDBcon)
                ObjDs = New DataSet()
                objadapter.Fill(ObjDs, "ResultTable")
                objgrdview.DataSource = ObjDs.Tables("ResultTable")
            End If
            DomainTreeBuilder.CloseOLEDBConnection(objOLEDBcon)
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            If DomainTreeBuilder.OpenSQLConnection(objSQLcon, "") Then
                objSQLadapter = New SqlClient.SqlDataAdapter(strQuery, objSQLcon)
                ObjDs = New DataSet()
                objSQLadapter.Fill(ObjDs, "ResultTable")
                objgrdview.DataSource = ObjDs.Tables("ResultTable")
                objSQLadapter = Nothing
            End If
            DomainTreeBuilder.CloseSQLConnection(objSQLcon, False)
        End If
    End Sub

End Class
End Namespace
