' Reads and writes scan-profile and saved-search data in a backend that is either an MDB file or
' SQL Server, as chosen by ADConnectionManager.BackEndDatabase. One routine rewrites a profile's
' stored computer list, and one turns a grid's column headers into a column list. The rest read
' saved searches and stored permission names for a task: each opens its own connection and
' recordset, walks the rows forward, and closes both before returning. For MDB they use ADODB
' objects, the DbName file and bare table names; for SQL they use the Ex helpers, SingleSQLDbName
' and a prefix built from GetSQLTablesName and GetTableResName. Failures are logged through
' WriteToLog rather than raised, so callers may get a partial or empty result.
Imports SELLETO
Imports SELLETOCommon

Namespace ReportSelection
Partial Module DomainTreeBuilder

#Region "Variable Declaration"
    'PowerSearch
#End Region

#Region "Save List members to database"
    ''' <summary>
    ''' Replaces the stored host list of one scan profile with the list that
    ''' GetComputerListForScanProfile currently returns. It returns True only when every step
    ''' succeeds and all rows are written. A blank or whitespace-only profile name does nothing and
    ''' returns False.
    ''' </summary>
    Public Function SaveComputerListForScanProfileSQL(ByVal strDatabaseName As String, ByVal strProfileName As String, _
                                                      ByVal strDomainName As String, ByVal StrResName As String) As Boolean

        ' Any runtime error jumps to ModErr, which logs it and resumes at ModExit. The function
        ' then returns whatever value it held at that moment, which is False unless the insert
        ' loop had finished.
        On Error GoTo ModErr

        Dim lstItems As Object = Nothing
        Dim varAdditionalInfo As Object = Nothing
        Dim varconn As Object = Nothing
        Dim varRs As Object = Nothing
        ' strType is passed to GetScanProfileType, and its value after that call is stored in the
        ' Profile Type column of every inserted row.
        Dim strType As AppConstants.ScanProfileType2
        SaveComputerListForScanProfileSQL = False
        lstItems = New List(Of String)
        If Not ISEmpty(Trim$(strProfileName)) Then
            ' Old rows for this profile are deleted before the new list is fetched. If a later
            ' step fails, the profile is left with no stored hosts rather than its previous list.
            Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & StrResName & "tblProfileComputerList]", strDatabaseName, "[Profile Name] = " & Quotes(strProfileName))

            If GetScanProfileType(strProfileName, strType) = True Then
                ' lstItems and varAdditionalInfo are handed to GetComputerListForScanProfile,
                ' which supplies the host names that are inserted below.
                If GetComputerListForScanProfile(strProfileName, strDomainName, lstItems, varAdditionalInfo) = True Then
                    If Not IsNothing(lstItems) Then
                        If OpenDBConnectionEx(varconn, strDatabaseName) = True Then
                            ' The WHERE 1=2 condition matches no rows, so the recordset opens
                            ' empty with the table's columns and serves only as a target for
                            ' AddNew.
                            If OpenRecordsetEx(varconn, varRs, "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName() & StrResName & "tblProfileComputerList] WHERE 1=2") Then
                                ' Each host becomes one row. For example, profile P1 in domain D
                                ' with hosts HOST1 and HOST2 produces two rows: (P1, type, D,
                                ' HOST1) and (P1, type, D, HOST2).
                                For Each strItem As String In lstItems
                                    varRs.AddNew()
                                    varRs("Profile Name") = strProfileName
                                    varRs("Profile Type") = strType
                                    varRs("DomainName") = strDomainName
                                    varRs("Host Name") = strItem
                                    varRs.Update()
                                Next
                                SaveComputerListForScanProfileSQL = True
                                CloseRecordsetEx(varRs)
                            End If
                            CloseDBConnectionEx(varconn)
                        End If
                    End If
                End If
            End If
        End If
' ModExit is reached on both the normal path and the error path, and closes the recordset and
' connection whenever those variables still refer to an object.
ModExit:
        If Not varRs Is Nothing Then
            Call CloseRecordsetEx(varRs)
        End If
        If Not varconn Is Nothing Then
            Call CloseDBConnectionEx(varconn)
        End If
        If Not IsNothing(lstItems) Then
            lstItems = Nothing
        End If
        Exit Function
ModErr:
        ' The error number and description come from the VB Err object, tagged with this
        ' function's name.
        Call WriteToLog(Err.Number, Err.Description, "SELLETO-Main-mGlob", "SaveComputerListForScanProfileSQL")
        Resume ModExit

    End Function
#End Region

#Region "Prepare comma separated list of columns"
    ''' <summary>
    ''' Joins the header texts of all grid columns, in display-collection order, into one
    ''' comma-separated string. With blnIncludeSetBrace False each name is wrapped in square
    ''' brackets; with True the names are left bare. For example, headers Name and Last Logon give
    ''' "[Name],[Last Logon]" or "Name,Last Logon".
    ''' </summary>
    Public Function PrepareCommaSeparatedColumnsListFromGrid(ByRef GrdData As DataGridView, Optional ByVal blnIncludeSetBrace As Boolean = False) As String

        Dim intColPos As Short
        PrepareCommaSeparatedColumnsListFromGrid = vbNullString

        Dim strSelColumnList As String = vbNullString
        ' A grid with no columns skips both branches, so the result is vbNullString.
        If GrdData.ColumnCount > 0 Then
            If blnIncludeSetBrace = False Then
                ' The first column is written without a leading comma, and the loop then prefixes
                ' a comma to each later column.
                strSelColumnList = strSelColumnList & "[" & GrdData.Columns(0).HeaderText & "]"
                For intColPos = 1 To GrdData.ColumnCount - 1
                    strSelColumnList = strSelColumnList + ",[" + GrdData.Columns(intColPos).HeaderText + "]"
                Next intColPos
            Else
                strSelColumnList = strSelColumnList & GrdData.Columns(0).HeaderText
                For intColPos = 1 To GrdData.ColumnCount - 1
                    strSelColumnList = strSelColumnList + "," + GrdData.Columns(intColPos).HeaderText
                Next intColPos
            End If
        End If

        PrepareCommaSeparatedColumnsListFromGrid = strSelColumnList

        Exit Function

    End Function
#End Region

#Region "Power Search Database Functions"
    ''' <summary>
    ''' Closes a Power Search recordset and connection with the helper pair that matches the
    ''' backend. The Catch blocks below call it so that cleanup after an exception follows the same
    ''' MDB or SQL split as the normal path.
    ''' </summary>
    Private Sub ClosePowerSearchObjects(ByRef varRs As Object, ByRef varConn As Object)
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            CloseRecordset(varRs, True)
            CloseConnection(varConn)
        Else
            CloseRecordsetEx(varRs)
            CloseDBConnectionEx(varConn)
        End If
    End Sub

    ''' <summary>
    ''' Returns one PowerSearchInfo for each tblSearchReports row whose TaskName is not null. If an
    ''' exception occurs, the list holds only the rows added before it.
    ''' </summary>
    Public Function LoadSavedSearchReports() As List(Of PowerSearchInfo)

        Dim blnOpenDbFlag As Boolean = False
        Dim varConn As Object = Nothing
        Dim varRs As Object = Nothing
        Dim blnOpenRS As Boolean = False
        LoadSavedSearchReports = New List(Of PowerSearchInfo)()
        Try
            ' This local refers to the same list object as the function's return value, so adding
            ' to it fills the result.
            Dim lstPowerSearchInfo = LoadSavedSearchReports

            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                varConn = CreateObject("ADODB.Connection")
                ' For MDB the connection is opened on the Power Search database file. For SQL it
                ' is opened on the single SQL database, and the table name below gets the shared
                ' prefix plus the Power Search resource name.
                blnOpenDbFlag = OpenConnection(varConn, MainModule.GObj_DataHandler.DbName(POWER_SEARCH))
            Else
                blnOpenDbFlag = OpenDBConnectionEx(varConn, MainModule.GObj_DataHandler.SingleSQLDbName(POWER_SEARCH))
            End If
            If blnOpenDbFlag Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    varRs = CreateObject("ADODB.Recordset")
                    blnOpenRS = OpenRecordSet(varRs, "Select * from [tblSearchReports]", varConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnOpenRS = OpenRecordsetEx(varConn, varRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & MainModule.GObj_DataHandler.GetTableResName(POWER_SEARCH) & "tblSearchReports]")
                End If
                If blnOpenRS Then
                    ' Clears any earlier Err state before the row loop starts.
                    Err.Clear()
                    While Not varRs.Eof
                        If Not IsDBNull(varRs("TaskName").value) Then
                            Dim objPowerSearch = New PowerSearchInfo()
                            ' A row named UNSAVED_SEARCH, matched without regard to case, still
                            ' adds an entry to the list, but that entry keeps PowerSearchInfo's
                            ' default name, description and type.
                            If Not String.Equals(varRs("TaskName").value, UNSAVED_SEARCH, StringComparison.InvariantCultureIgnoreCase) Then
                                objPowerSearch.SearchName = varRs("TaskName").value.ToString
                                objPowerSearch.SearchDescription = varRs("Description").value.ToString
                                objPowerSearch.SearchType = varRs("ReportType").value.ToString
                            End If
                            lstPowerSearchInfo.Add(objPowerSearch)
                        End If
                        varRs.MoveNext()
                    End While
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        CloseRecordset(varRs, True)
                    Else
                        CloseRecordsetEx(varRs)
                    End If
                End If
                ' The connection is closed only if it opened; if it never opened, no close is
                ' attempted.
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseConnection(varConn)
                Else
                    CloseDBConnectionEx(varConn)
                End If
            End If
        Catch ex As Exception
            ' In a Catch block the VB Err object reflects the caught exception, so the logged
            ' number and description describe that exception.
            Call WriteToLog(Err.Number, Err.Description, "SELLETO-Main-mGlob", "LoadSavedSearchReports")
            ClosePowerSearchObjects(varRs, varConn)
        End Try

    End Function

#End Region

#Region "Get selected permissions in dctNormalAceConst and dctNormalInheritedAceConst from database"
    ''' <summary>
    ''' Appends to lstItems the distinct Name values from strTableName rows whose TaskName equals
    ''' strTaskName. The caller's list is not cleared first, so names already present stay and are
    ''' not added twice.
    ''' </summary>
    Public Sub GetSelectedAceList(ByVal strTableName As String, ByVal strTaskName As String, ByRef lstItems As List(Of String))

        Dim varConn As Object = Nothing
        Dim varRs As Object = Nothing
        Dim blnOpenDBFlag As Boolean = False
        Dim blnOpenRSFlag As Boolean = False
        Dim strValue As String
        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                varConn = CreateObject("ADODB.Connection")
                blnOpenDBFlag = OpenConnection(varConn, MainModule.GObj_DataHandler.DbName(POWER_SEARCH))
            Else
                blnOpenDBFlag = OpenDBConnectionEx(varConn, MainModule.GObj_DataHandler.SingleSQLDbName(POWER_SEARCH))
            End If
            If blnOpenDBFlag = True Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    varRs = CreateObject("ADODB.Recordset")
                    ' The caller's table name goes into the query as given on MDB, and with the
                    ' shared SQL prefix on SQL Server. The task name is wrapped by Quotes before
                    ' it is concatenated.
                    blnOpenRSFlag = OpenRecordSet(varRs, "Select * from [" & strTableName & "] where [TaskName]=" & Quotes(strTaskName), varConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnOpenRSFlag = OpenRecordsetEx(varConn, varRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & MainModule.GObj_DataHandler.GetTableResName(POWER_SEARCH) & strTableName & "] where [TaskName]=" & Quotes(strTaskName))
                End If
                If blnOpenRSFlag = True Then
                    ' The rows are read only while Err reports no pending error.
                    If Err.Number = 0 Then
                        While Not varRs.Eof
                            strValue = varRs("Name").value.ToString
                            ' Rows whose Name is null are skipped. Duplicates are detected by
                            ' List.Contains, which compares strings exactly and with case, so Read
                            ' and READ are both kept.
                            If Not IsDBNull(varRs("Name").value) Then
                                If lstItems.Contains(strValue) = False Then
                                    lstItems.Add(strValue)
                                End If
                            End If
                            varRs.Movenext()
                        End While
                    End If
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        CloseRecordset(varRs, True)
                    Else
                        CloseRecordsetEx(varRs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseConnection(varConn)
                Else
                    CloseDBConnectionEx(varConn)
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "SELLETO-Main-mGlob", "GetSelectedAceList")
            ClosePowerSearchObjects(varRs, varConn)
        End Try

    End Sub
#End Region

#Region "Get selected common permissions in common permission panel from database"
    ''' <summary>
    ''' Appends the distinct Name values stored in tblSelectedCommonPermissions for the given task
    ''' to lstSelectedAllowPerm, keeping whatever the list already holds.
    ''' </summary>
    Public Sub GetSelectedCommonPermissions(ByVal strTaskName As String, ByRef lstSelectedAllowPerm As List(Of String))

        Dim varConn As Object = Nothing
        Dim varRs As Object = Nothing
        Dim blnOpenDBFlag As Boolean = False
        Dim blnOpenRSFlag As Boolean = False
        Dim strValue As String
        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                varConn = CreateObject("ADODB.Connection")
                blnOpenDBFlag = OpenConnection(varConn, MainModule.GObj_DataHandler.DbName(POWER_SEARCH))
            Else
                blnOpenDBFlag = OpenDBConnectionEx(varConn, MainModule.GObj_DataHandler.SingleSQLDbName(POWER_SEARCH))
            End If
            If blnOpenDBFlag = True Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    varRs = CreateObject("ADODB.Recordset")
                    blnOpenRSFlag = OpenRecordSet(varRs, "Select * from [tblSelectedCommonPermissions] where [TaskName]=" & Quotes(strTaskName), varConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnOpenRSFlag = OpenRecordsetEx(varConn, varRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & MainModule.GObj_DataHandler.GetTableResName(POWER_SEARCH) & "tblSelectedCommonPermissions] where  [TaskName]=" & Quotes(strTaskName))
                End If
                If blnOpenRSFlag = True Then
                    While Not varRs.Eof
                        If Not IsDBNull(varRs("Type").value.ToString) Then
                            strValue = varRs("Type").value.ToString
                            ' For example, rows named Read, Write and Read add only Read and
                            ' Write, in the order they are first met.
                            If lstSelectedAllowPerm.Contains(varRs("Name").value.ToString) = False Then
                                lstSelectedAllowPerm.Add(varRs("Name").value.ToString)
                            End If
                        End If
                        varRs.Movenext()
                    End While
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        CloseRecordset(varRs, True)
                    Else
                        CloseRecordsetEx(varRs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseConnection(varConn)
                Else
                    CloseDBConnectionEx(varConn)
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "SELLETO-Main-mGlob", "GetSelectedCommonPermissions")
            ClosePowerSearchObjects(varRs, varConn)
        End Try

    End Sub
#End Region

#Region "Get selected Basic permissions in liBASICPerms controls"
    ''' <summary>
    ''' Same read pattern as GetSelectedCommonPermissions, but it reads tblSelectedBasicPermissions.
    ''' The distinct Name values for the task are appended to the caller's list.
    ''' </summary>
    Public Sub GetSelectedBasicPermissions(ByVal strTaskName As String, ByRef lstSelectedAllowPerm As List(Of String))

        Dim varConn As Object = Nothing
        Dim varRs As Object = Nothing
        Dim blnOpenDBFlag As Boolean = False
        Dim blnOpenRSFlag As Boolean = False
        Dim strValue As String
        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                varConn = CreateObject("ADODB.Connection")
                blnOpenDBFlag = OpenConnection(varConn, MainModule.GObj_DataHandler.DbName(POWER_SEARCH))
            Else
                blnOpenDBFlag = OpenDBConnectionEx(varConn, MainModule.GObj_DataHandler.SingleSQLDbName(POWER_SEARCH))
            End If
            If blnOpenDBFlag = True Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    varRs = CreateObject("ADODB.Recordset")
                    blnOpenRSFlag = OpenRecordSet(varRs, "Select * from [tblSelectedBasicPermissions] where [TaskName]=" & Quotes(strTaskName), varConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnOpenRSFlag = OpenRecordsetEx(varConn, varRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & MainModule.GObj_DataHandler.GetTableResName(POWER_SEARCH) & "tblSelectedBasicPermissions] where  [TaskName]=" & Quotes(strTaskName))
                End If
                If blnOpenRSFlag = True Then
                    While Not varRs.Eof
                        If Not IsDBNull(varRs("Type").value.ToString) Then
                            strValue = varRs("Type").value.ToString
                            ' Each name is added at most once across the existing list and all of
                            ' the task's rows.
                            If lstSelectedAllowPerm.Contains(varRs("Name").value.ToString) = False Then
                                lstSelectedAllowPerm.Add(varRs("Name").value.ToString)
                            End If
                        End If
                        varRs.Movenext()
                    End While
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        CloseRecordset(varRs, True)
                    Else
                        CloseRecordsetEx(varRs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseConnection(varConn)
                Else
                    CloseDBConnectionEx(varConn)
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "SELLETO-Main-mGlob", "GetSelectedBasicPermissions")
            ClosePowerSearchObjects(varRs, varConn)
        End Try

    End Sub
#End Region

#Region "Get selected Adavnce permissions in dctNormalAceConst from database"
    ''' <summary>
    ''' Same read pattern again, but it reads tblSelectedAdvancedPermissions. Despite its prefix,
    ''' DctSelectedAllowPerm is a List(Of String), and distinct names are appended to it.
    ''' </summary>
    Public Sub GetSelectedAdvancedPermissions(ByVal strTaskName As String, ByRef DctSelectedAllowPerm As List(Of String))

        Dim varConn As Object = Nothing
        Dim varRs As Object = Nothing
        Dim blnOpenDBFlag As Boolean = False
        Dim blnOpenRSFlag As Boolean = False
        Dim strValue As String
        Try
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                varConn = CreateObject("ADODB.Connection")
                blnOpenDBFlag = OpenConnection(varConn, MainModule.GObj_DataHandler.DbName(POWER_SEARCH))
            Else
                blnOpenDBFlag = OpenDBConnectionEx(varConn, MainModule.GObj_DataHandler.SingleSQLDbName(POWER_SEARCH))
            End If
            If blnOpenDBFlag = True Then
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    varRs = CreateObject("ADODB.Recordset")
                    blnOpenRSFlag = OpenRecordSet(varRs, "Select * from [tblSelectedAdvancedPermissions] where [TaskName]=" & Quotes(strTaskName), varConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnOpenRSFlag = OpenRecordsetEx(varConn, varRs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & MainModule.GObj_DataHandler.GetTableResName(POWER_SEARCH) & "tblSelectedAdvancedPermissions] where  [TaskName]=" & Quotes(strTaskName))
                End If
                If blnOpenRSFlag = True Then
                    While Not varRs.Eof
                        If Not IsDBNull(varRs("Type").value.ToString) Then
                            strValue = varRs("Type").value.ToString
                            ' The duplicate check is a linear List.Contains, so the list keeps
                            ' first-seen order and never holds the same name twice.
                            If DctSelectedAllowPerm.Contains(varRs("Name").value.ToString) = False Then
                                DctSelectedAllowPerm.Add(varRs("Name").value.ToString)
                            End If
                        End If
                        varRs.Movenext()
                    End While
                    If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                        CloseRecordset(varRs, True)
                    Else
                        CloseRecordsetEx(varRs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseConnection(varConn)
                Else
                    CloseDBConnectionEx(varConn)
                End If
            End If
        Catch ex As Exception
            ' The error is logged and the objects are closed, and the caller's list keeps every
            ' name added before the failure.
            Call WriteToLog(Err.Number, Err.Description, "SELLETO-Main-mGlob", "GetSelectedAdvancedPermissions")
            ClosePowerSearchObjects(varRs, varConn)
        End Try

    End Sub
#End Region


End Module
End Namespace
