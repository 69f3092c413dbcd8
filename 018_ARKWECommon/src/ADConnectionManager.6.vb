' Stores and reloads per-domain host lists in a tblADServers table (and one summary table) on
' either a local ADO database (BackEndDatabase 0) or an SQL back end (BackEndDatabase 1), where
' SQL table names carry a prefix inside the brackets. The save methods open a connection and then
' an empty recordset used only as an insert cursor. They append rows and close the recordset
' before the connection; the workgroup variants first delete the domain's existing rows. The
' enumeration methods either query the directory live or rebuild the host dictionary from stored
' rows, and return it through a ByRef parameter and the shared field bb. The credential helpers
' resolve a user name from ConnectionTable, then a password from a saved profile or from
' TempProfileTable.
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Windows.Forms

Partial Public Class ADConnectionManager
    ''' <summary>
    ''' Shared holder for the dictionary most recently produced by a successful run of either
    ''' enumeration method. It references the same instance that is handed back to the caller, so
    ''' the caller's later changes to that dictionary show through it.
    ''' </summary>
    Private Shared bb As Dictionary(Of String, String)

    ''' <summary>
    ''' Saves Domain, Computer Hostnames and Servers Type To Database
    ''' </summary>
    ''' <param name="strDomainName">Domain Name</param>
    ''' <param name="strDatabaseName">Database Name</param>
    ''' <param name="strSQLResName">SQL Database Temporary Resource Name</param>
    ''' <remarks></remarks>
    Public Shared Sub SaveADComputersInDomainToDB(ByVal strDomainName As String, ByVal strDatabaseName As String, ByVal strSQLResName As String, ByVal dcComputerItems As Dictionary(Of String, String))
        ' Late-bound Object so one set of variables serves both back ends; the ADO members used
        ' below (Addnew, Update, EOF, MoveNext) are resolved at run time.
        Dim objADOConn As Object = Nothing
        Dim objADORs As Object = Nothing
        Dim bIsOpen As Boolean = False
        Dim bIsOpenRs As Boolean = False
        Try
            ' Only the local back end creates the ADODB COM objects here; for the SQL back end the
            ' connection is left to OpenDBConnectionEx. Any other BackEndDatabase value leaves
            ' bIsOpen False, so nothing is written, but the Else branches below still run the Ex
            ' close helpers.
            If BackEndDatabase = 0 Then
                objADOConn = CreateObject("ADODB.Connection")
                objADORs = CreateObject("ADODB.Recordset")
                bIsOpen = OpenConnection(objADOConn, strDatabaseName)
            ElseIf BackEndDatabase = 1 Then
                bIsOpen = OpenDBConnectionEx(objADOConn, strDatabaseName)
            End If
            If bIsOpen = True Then
                If BackEndDatabase = 0 Then
                    ' The where 1=2 filter returns no rows, so the recordset only supplies the
                    ' table's columns and an updatable client-side cursor for AddNew without
                    ' loading existing data.
                    bIsOpenRs = OpenRecordSet(objADORs, "Select * from [tblADServers] where 1=2", objADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = 1 Then
                    ' The SQL table name is the resource prefix followed by the base name, e.g.
                    ' strSQLResName "R1_" gives [R1_tblADServers].
                    bIsOpenRs = OpenRecordsetEx(objADOConn, objADORs, "Select * from [" & strSQLResName & "tblADServers] where 1=2")
                End If
                If bIsOpenRs Then
                    Dim strServersType As String = String.Empty
                    ' Each key is a host name and its value the server type, e.g. {"SRV01" ->
                    ' "Server"} becomes one row DomainName=strDomainName, Host Name=SRV01, Server
                    ' Type=Server. Existing rows are not removed first, so calling this twice for
                    ' the same hosts appends them again.
                    For Each eachItem As String In dcComputerItems.Keys
                        strServersType = String.Empty
                        dcComputerItems.TryGetValue(eachItem, strServersType)
                        ' Dictionary keys cannot be Nothing, so this check only skips entries
                        ' whose key is an empty string.
                        If Not String.IsNullOrEmpty(eachItem) Then
                            objADORs.Addnew
                            objADORs("DomainName") = strDomainName
                            objADORs("Host Name") = eachItem
                            objADORs("Server Type") = strServersType
                            ' Each row is committed by its own Update, so an error partway through
                            ' leaves the earlier rows saved and control jumps to the Catch.
                            objADORs.Update
                        End If
                    Next
                End If
                ' The recordset is closed only when the connection opened, and always before the
                ' connection is closed.
                If BackEndDatabase = 0 Then
                    CloseRecordset(objADORs)
                Else
                    CloseRecordsetEx(objADORs)
                End If
            End If
            ' Connection close runs even when opening failed, so the close helpers must cope with
            ' an unopened or Nothing object.
            If BackEndDatabase = 0 Then
                CloseConnection(objADOConn)
            Else
                CloseDBConnectionEx(objADOConn)
            End If
        Catch ex As Exception
            ' Err.Number and Err.Description are filled from the caught exception by the VB
            ' runtime; the Catch then closes whatever was opened, because the normal close steps
            ' in the Try were skipped.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveADComputersInDomainToDB")
            If BackEndDatabase = 0 Then
                CloseRecordset(objADORs)
                CloseConnection(objADOConn)
            Else
                CloseRecordsetEx(objADORs)
                CloseDBConnectionEx(objADOConn)
            End If
        Finally
            ' This only drops the references. Closing happens inside the Try, or in the Catch after
            ' an error.
            If Not objADOConn Is Nothing Then
                objADOConn = Nothing
            End If
            If Not objADORs Is Nothing Then
                objADORs = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Saves Domain, Computer Hostnames and Servers Type To Database
    ''' </summary>
    ''' <param name="strDomainName">Domain Name</param>
    ''' <param name="strDatabaseName">Database Name</param>
    ''' <param name="strSQLResName">SQL Database Temporary Resource Name</param>
    ''' <remarks></remarks>
    Public Shared Sub SaveADComputersInWorkgroupToDB(ByVal strDomainName As String, ByVal strDatabaseName As String, ByVal strSQLResName As String)
        Dim objADOConn As Object = Nothing
        Dim objADORs As Object = Nothing
        Dim bIsOpen As Boolean = False
        Dim bIsOpenRs As Boolean = False
        Try
            If BackEndDatabase = 0 Then
                ' The domain's existing rows are deleted before the connection opens, so repeated
                ' calls replace rather than duplicate the entry; if the insert later fails, the
                ' table is left without a row for this domain.
                Zap("tblADServers", strDatabaseName, "DomainName=" & Quotes(strDomainName))
                objADOConn = CreateObject("ADODB.Connection")
                objADORs = CreateObject("ADODB.Recordset")
                bIsOpen = OpenConnection(objADOConn, strDatabaseName)
            ElseIf BackEndDatabase = 1 Then
                ZapSQLTable("[" & strSQLResName & "tblADServers]", strDatabaseName, "DomainName=" & Quotes(strDomainName))
                bIsOpen = OpenDBConnectionEx(objADOConn, strDatabaseName)
            End If
            If bIsOpen = True Then
                If BackEndDatabase = 0 Then
                    bIsOpenRs = OpenRecordSet(objADORs, "Select * from [tblADServers] where 1=2", objADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = 1 Then
                    bIsOpenRs = OpenRecordsetEx(objADOConn, objADORs, "Select * from [" & strSQLResName & "tblADServers] where 1=2")
                End If
                If bIsOpenRs Then
                    objADORs.Addnew
                    objADORs("DomainName") = strDomainName
                    ' A workgroup is stored as a single host whose name equals the workgroup name,
                    ' typed "WorkStation".
                    objADORs("Host Name") = strDomainName
                    objADORs("Server Type") = "WorkStation"
                    objADORs.Update
                End If
                If BackEndDatabase = 0 Then
                    CloseRecordset(objADORs)
                Else
                    CloseRecordsetEx(objADORs)
                End If
            End If
            If BackEndDatabase = 0 Then
                CloseConnection(objADOConn)
            Else
                CloseDBConnectionEx(objADOConn)
            End If
        Catch ex As Exception
            ' Same cleanup as the other save methods: the error is logged, then the recordset and
            ' connection for the active back end are closed.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveADComputersInDomainToDB")
            If BackEndDatabase = 0 Then
                CloseRecordset(objADORs)
                CloseConnection(objADOConn)
            Else
                CloseRecordsetEx(objADORs)
                CloseDBConnectionEx(objADOConn)
            End If
        Finally
            If Not objADOConn Is Nothing Then
                objADOConn = Nothing
            End If
            If Not objADORs Is Nothing Then
                objADORs = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Save Active Directory Computers List For Domain
    ''' </summary>
    ''' <param name="strDomainName">Domain Name</param>
    ''' <param name="strDatabaseName">Database Name</param>
    ''' <param name="strSQLResName">SQL Database Temporary Resource Name</param>
    ''' <remarks></remarks>
    Public Shared Sub SaveComputerListForADWorkGroup(ByVal strDomainName As String, ByVal strDatabaseName As String, ByVal strSQLResName As String)
        Dim objADOConn As Object = Nothing
        Dim objADORs As Object = Nothing
        Dim bIsOpen As Boolean = False
        Dim bIsOpenRs As Boolean = False
        Try
            If BackEndDatabase = 0 Then
                ' Same delete-then-insert pattern as the workgroup save, but on
                ' tblDomainSummaryHostsList, whose row holds only DomainName and Host Name.
                Zap("tblDomainSummaryHostsList", strDatabaseName, "DomainName=" & Quotes(strDomainName))
                objADOConn = CreateObject("ADODB.Connection")
                objADORs = CreateObject("ADODB.Recordset")
                bIsOpen = OpenConnection(objADOConn, strDatabaseName)
            ElseIf BackEndDatabase = 1 Then
                ZapSQLTable("[" & strSQLResName & "tblDomainSummaryHostsList]", strDatabaseName, "DomainName=" & Quotes(strDomainName))
                bIsOpen = OpenDBConnectionEx(objADOConn, strDatabaseName)
            End If
            If bIsOpen = True Then
                If BackEndDatabase = 0 Then
                    bIsOpenRs = OpenRecordSet(objADORs, "Select * from [tblDomainSummaryHostsList] where 1=2", objADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = 1 Then
                    bIsOpenRs = OpenRecordsetEx(objADOConn, objADORs, "Select * from [" & strSQLResName & "tblDomainSummaryHostsList] where 1=2")
                End If
                If bIsOpenRs Then
                    objADORs.Addnew
                    objADORs("DomainName") = strDomainName
                    ' The single summary row again uses the domain name as its host name.
                    objADORs("Host Name") = strDomainName
                    objADORs.Update
                End If
                If BackEndDatabase = 0 Then
                    CloseRecordset(objADORs)
                Else
                    CloseRecordsetEx(objADORs)
                End If
            End If
            If BackEndDatabase = 0 Then
                CloseConnection(objADOConn)
            Else
                CloseDBConnectionEx(objADOConn)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveADComputersInDomainToDB")
            If BackEndDatabase = 0 Then
                CloseRecordset(objADORs)
                CloseConnection(objADOConn)
            Else
                CloseRecordsetEx(objADORs)
                CloseDBConnectionEx(objADOConn)
            End If
        Finally
            If Not objADOConn Is Nothing Then
                objADOConn = Nothing
            End If
            If Not objADORs Is Nothing Then
                objADORs = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Enumerates all System In Domain Tree by Using LDAP
    ''' </summary>
    ''' <param name="strDomainName">Domain Name</param>
    ''' <remarks></remarks>
    Public Shared Sub EnumerateADComputersForDomain(ByVal strDomainName As String, ByRef dctServerItems As Dictionary(Of String, String))
        Dim bIsOpen As Boolean = False
        Dim dctEnumComputerItems As Dictionary(Of String, String)
        Dim objADOConn As Object
        Dim objADORs As Object
        Dim bIsOpenRs As Boolean
        Dim bIsOpenConnection As Boolean
        Dim bIsOpenRecordSet As Boolean
        Dim bIsOpenConnectionEx As Boolean
        Dim strServerInfo As String
        Dim processThread As Pelvera.Windows.Application.UI.ProcessStatusUpdater
        dctEnumComputerItems = New Dictionary(Of String, String)
        objADOConn = Nothing
        objADORs = Nothing
        bIsOpenConnection = False
        bIsOpenConnectionEx = False
        bIsOpenRecordSet = False
        strServerInfo = String.Empty
        processThread = Nothing
        Try
            'Enumerates Computers
            If IsNothing(processupdater.UpdaterUI) = False Then
                If processupdater.UpdaterUI.InvokeRequired Then
                    processThread = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                    processThread = processupdater
                    processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() processThread.OnProcessStatusUpdate("Enumerating servers...")))
                    processThread.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                Else
                    processupdater.OnProcessStatusUpdate("Enumerating servers...")
                    processupdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                End If
            Else
                ' With no UpdaterUI, processupdater itself is still called directly, so it must
                ' exist even when no form is attached.
                processupdater.OnProcessStatusUpdate("Enumerating servers...")
                processupdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
            End If
            Dim strTableNameEx As String = String.Empty
            ' For the local back end the prefix stays empty, so the HasData query reads
            ' [tblADServers]; for SQL it becomes the tables name plus "MainDB".
            If BackEndDatabase = 1 Then
                strTableNameEx = GetSQLTablesName() & "MainDB"
            End If
            ' GetBindingOptions gates everything. When it returns False, control goes to the final
            ' Else, which purges the domain's stored rows, and the caller receives an empty
            ' dictionary.
            If GetBindingOptions(strDomainName, bIsOpen, processupdater.UpdaterUI) Then
                ' Single quotes are doubled for the SQL literal, e.g. O'Neil becomes 'O''Neil'.
                ' IIf evaluates both CurrentPath and GetSQLDBName before choosing the target for
                ' the active back end.
                If HasData("Select * from [" & strTableNameEx & "tblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'", IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst"), GetSQLDBName())) = False Then
                    processupdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                    ' No stored rows, so the directory is queried live with the shared enumeration
                    ' credentials and the bIsOpen value from GetBindingOptions.
                    dctEnumComputerItems = EnumerateComputersTreeNode(strDomainName, ServerEnumUserName, ServerEnumPassword, bIsOpen)
                    ' An empty live result falls back to the domain name itself as one
                    ' "Workstation" entry, but only if that name answers a ping; otherwise the
                    ' dictionary stays empty.
                    If dctEnumComputerItems.Count = 0 Then
                        If IsHostPinging(strDomainName, 0) Then
                            dctEnumComputerItems.Add(strDomainName, "Workstation")
                        End If
                    End If
                Else
                    ' Stored rows exist, so the list is rebuilt from the table instead of querying
                    ' the directory again.
                    If BackEndDatabase = 0 Then
                        objADOConn = CreateObject("ADODB.Connection")
                        objADORs = CreateObject("ADODB.Recordset")
                        bIsOpenConnection = OpenConnection(objADOConn, CurrentPath("ARKMain.lst"))
                    ElseIf BackEndDatabase = 1 Then
                        bIsOpenConnectionEx = OpenDBConnectionEx(objADOConn, GetSQLDBName())
                    End If
                    ' Only one of the two flags can become True, the one matching the active back
                    ' end, so this test means "the connection for this back end opened".
                    If bIsOpenConnection = True OrElse bIsOpenConnectionEx = True Then
                        If BackEndDatabase = 0 Then
                            ' The recordset is opened here with OpenRecordSet's default cursor
                            ' settings, unlike the explicit forward-only client cursors used
                            ' elsewhere.
                            bIsOpenRecordSet = OpenRecordSet(objADORs, "Select * from tblADServers where DomainName='" & Replace(strDomainName, "'", "''") & "'", objADOConn)
                        ElseIf BackEndDatabase = 1 Then
                            bIsOpenRecordSet = OpenRecordsetEx(objADOConn, objADORs, "Select * from [" & GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'")
                        End If
                        If bIsOpenRecordSet = True Then
                            Do While objADORs.EOF = False
                                If IsNothing(processupdater.UpdaterUI) = False Then
                                    If processupdater.UpdaterUI.InvokeRequired Then
                                        processThread = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                                        processThread = processupdater
                                        processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() processThread.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)))
                                    Else
                                        processupdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                                    End If
                                Else
                                    processupdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                                End If
                                ' For reloaded rows the value stored is the domain name, which
                                ' callers read as the host's domain. A repeated Host Name is kept
                                ' once.
                                dctEnumComputerItems(CType(objADORs("Host Name").value, String)) = strDomainName
                                ' Without MoveNext the loop would never reach EOF.
                                objADORs.MoveNext
                            Loop
                        End If
                        If BackEndDatabase = 0 Then
                            CloseRecordset(objADORs)
                        Else
                            CloseRecordsetEx(objADORs)
                        End If
                    End If
                    If BackEndDatabase = 0 Then
                        CloseConnection(objADOConn)
                    Else
                        CloseDBConnectionEx(objADOConn)
                    End If
                End If
            Else
                ' Binding failed, so the domain's stored rows are deleted and a later call will
                ' not reload hosts from them.
                If BackEndDatabase = 0 Then
                    Zap("tblADServers", CurrentPath("ARKMain.lst"), "DomainName=" & Quotes(strDomainName))
                ElseIf BackEndDatabase = 1 Then
                    ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName(), "DomainName=" & Quotes(strDomainName))
                End If
            End If
            ' Reached only when no exception occurred; after an error neither bb nor
            ' dctServerItems is assigned, so the caller's variable keeps whatever it held before.
            bb = dctEnumComputerItems
            dctServerItems = dctEnumComputerItems
        Catch ex As Exception
            ' On the live-enumeration path objADOConn and objADORs are still Nothing when an error
            ' occurs, and the close helpers are called with them anyway.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateADComputersForDomain")
            If BackEndDatabase = 0 Then
                CloseRecordset(objADORs)
                CloseConnection(objADOConn)
            Else
                CloseRecordsetEx(objADORs)
                CloseDBConnectionEx(objADOConn)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Enumerates All System In Domain Tree by Using LDAP
    ''' </summary>
    ''' <param name="strDomainName">Domain Name</param>
    ''' <remarks></remarks>
    Public Shared Sub EnumerateADSelectedComputersForDomain(ByVal strDomainName As String, ByRef dctServerItems As Dictionary(Of String, String), ByVal DC As Boolean, ByVal Server As Boolean, ByVal Computers As Boolean)
        Dim bIsOpen As Boolean = False
        Dim dctEnumComputerItems As Dictionary(Of String, String)
        Dim objADOConn As Object
        Dim objADORs As Object
        Dim bIsOpenRs As Boolean
        Dim bIsOpenConnection As Boolean
        Dim bIsOpenRecordSet As Boolean
        Dim bIsOpenConnectionEx As Boolean
        Dim strServerInfo As String
        dctEnumComputerItems = New Dictionary(Of String, String)

        objADOConn = Nothing
        objADORs = Nothing
        bIsOpenConnection = False
        bIsOpenConnectionEx = False
        bIsOpenRecordSet = False
        strServerInfo = String.Empty
        Try
            'Enumerates Computers
            processupdater.OnProcessStatusUpdate("Enumerating servers...")
            processupdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
            Dim strTableNameEx As String = String.Empty
            If BackEndDatabase = 1 Then
                strTableNameEx = GetSQLTablesName() & "MainDB"
            End If

            ' Unlike the plain enumeration, the domain's stored rows are always deleted first.
            ' After this delete, the reload branch below is reached only if rows for the domain
            ' remain in the table. Otherwise the live query with the DC, Server and Computers
            ' filters runs.
            If BackEndDatabase = 0 Then
                ' Inside this branch the IIf always yields the local file path, and in the Else
                ' below it always yields the SQL database name.
                Zap("tblADServers", IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst"), GetSQLDBName()), "DomainName=" & Quotes(strDomainName))
            Else
                ZapSQLTable("[" & strTableNameEx & "tblADServers]", IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst"), GetSQLDBName()), "DomainName=" & Quotes(strDomainName))
            End If


            ' Binding failure again ends in the purge branch with an empty result dictionary.
            If GetBindingOptions(strDomainName, bIsOpen, processupdater.UpdaterUI) Then
                If HasData("Select * from [" & strTableNameEx & "tblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'", IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst"), GetSQLDBName())) = False Then
                    processupdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                    ' The three Boolean flags are passed through unchanged to choose which kinds
                    ' of computer objects the live query returns.
                    dctEnumComputerItems = EnumerateComputersFromDomain(strDomainName, ServerEnumUserName, ServerEnumPassword, bIsOpen, DC, Server, Computers)
                    If dctEnumComputerItems.Count = 0 Then
                        If IsHostPinging(strDomainName, 0) Then
                            dctEnumComputerItems.Add(strDomainName, "Workstation")
                        End If
                    End If
                Else
                    If BackEndDatabase = 0 Then
                        objADOConn = CreateObject("ADODB.Connection")
                        objADORs = CreateObject("ADODB.Recordset")
                        bIsOpenConnection = OpenConnection(objADOConn, CurrentPath("ARKMain.lst"))
                    ElseIf BackEndDatabase = 1 Then
                        bIsOpenConnectionEx = OpenDBConnectionEx(objADOConn, GetSQLDBName())
                    End If
                    If bIsOpenConnection = True OrElse bIsOpenConnectionEx = True Then
                        If BackEndDatabase = 0 Then
                            ' Forward-only, read-only client cursor: the rows are only read once,
                            ' in order.
                            bIsOpenRecordSet = OpenRecordSet(objADORs, "Select * from tblADServers where DomainName='" & Replace(strDomainName, "'", "''") & "'", objADOConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                        ElseIf BackEndDatabase = 1 Then
                            bIsOpenRecordSet = OpenRecordsetEx(objADOConn, objADORs, "Select * from [" & GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'")
                        End If
                        If bIsOpenRecordSet = True Then
                            Do While objADORs.EOF = False
                                ' Status is sent directly here, with no InvokeRequired check,
                                ' unlike the plain enumeration method.
                                processupdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                                ' Add throws on a repeated Host Name, and a null Host Name fails
                                ' the cast to String. Either way control goes to the Catch, and
                                ' the outputs are left unassigned.
                                dctEnumComputerItems.Add(CType(objADORs("Host Name").value, String), strDomainName)
                                objADORs.MoveNext
                            Loop
                        End If
                        If BackEndDatabase = 0 Then
                            CloseRecordset(objADORs)
                        Else
                            CloseRecordsetEx(objADORs)
                        End If
                    End If
                    If BackEndDatabase = 0 Then
                        CloseConnection(objADOConn)
                    Else
                        CloseDBConnectionEx(objADOConn)
                    End If
                End If
            Else
                If BackEndDatabase = 0 Then
                    Zap("tblADServers", CurrentPath("ARKMain.lst"), "DomainName=" & Quotes(strDomainName))
                ElseIf BackEndDatabase = 1 Then
                    ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName(), "DomainName=" & Quotes(strDomainName))
                End If
            End If
            bb = dctEnumComputerItems
            dctServerItems = dctEnumComputerItems
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateADSelectedComputersForDomain")
            If BackEndDatabase = 0 Then
                CloseRecordset(objADORs)
                CloseConnection(objADOConn)
            Else
                CloseRecordsetEx(objADORs)
                CloseDBConnectionEx(objADOConn)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Get Binding Credentials 
    ''' </summary>
    ''' <param name="strDomainName">Domain Name</param>
    ''' <param name="strUserName">Username</param>
    ''' <param name="strPassword"> Password</param>
    ''' <param name="blnLocalConnect">Connects To Local Domain</param>
    ''' <remarks>Uses Password And Username And Connects Domain with Local Or Global Credentials</remarks>
    Public Shared Sub GetBindingCredentials(ByVal StrDomainName As String, ByRef strUserName As String, ByRef strPassword As String, ByRef blnLocalConnect As Boolean)
        Dim blnIsTempConnect As Boolean = False
        Try
            'find username from server.
            FindUserNameFromConnectionTable(StrDomainName, strUserName, blnIsTempConnect)
            blnLocalConnect = blnIsTempConnect
            'check for the profile
            If ProfileManagment.IsProfileExists(strUserName) Then
                strPassword = ProfileManagment.GetPasswordForProfile(strUserName)
            Else
                'if the user is not logged in by profile. then check for temp connection. 
                If blnIsTempConnect = False Then
                    If TempProfileTable.Rows.Count > 0 Then
                        'check the temptable
                        If TempProfileTable.Rows.Contains(StrDomainName) Then
                            Dim objRow As DataRow = TempProfileTable.Rows.Find(StrDomainName)
                            If Not objRow Is Nothing Then
                                strPassword = objRow.Item(2).ToString()
                            End If
                        Else
                            ' Fallback by user name. The loop does not stop at the first hit, so
                            ' when several rows share the user name, the last one's password wins.
                            For Each objRow As DataRow In TempProfileTable.Rows
                                If objRow("User Name").ToString = strUserName Then
                                    strPassword = objRow.Item(2).ToString()
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetBindingCredentials")
        End Try
    End Sub
    ''' <summary>
    ''' Finds User name From Connection Table 
    ''' </summary>
    ''' <param name="strDomainName">Domain Name</param>
    ''' <param name="strUsername">Username</param>
    ''' <param name="blnIsLocal">Is Local Connect</param>
    ''' <remarks></remarks>
    Public Shared Sub FindUserNameFromConnectionTable(ByVal strDomainName As String, ByRef strUsername As String, ByRef blnIsLocal As Boolean)
        Dim strTempDomainName As String
        Dim intConnectionIndex As Integer
        Try
            ' Matching is by primary key first, then by the "Forest Name" column. If the domain
            ' name is empty or the table has no rows, both ByRef outputs are returned unchanged.
            strTempDomainName = strDomainName
            If Not String.IsNullOrEmpty(strDomainName) AndAlso ConnectionTable.Rows.Count > 0 Then
                ' Rows.Find needs a primary key on ConnectionTable and returns Nothing on a miss;
                ' IndexOf(Nothing) yields -1, which selects the forest-name scan below.
                intConnectionIndex = ConnectionTable.Rows.IndexOf(ConnectionTable.Rows.Find(strDomainName))
                If intConnectionIndex > -1 Then
                    strUsername = CType(ConnectionTable.Rows(intConnectionIndex)("User Name"), String)
                    ' A DBNull in "Is LogonContext" makes this cast throw after strUsername has
                    ' already been set, so the caller gets the new user name with the old flag,
                    ' and the error is logged.
                    blnIsLocal = CType(ConnectionTable.Rows(intConnectionIndex)("Is LogonContext"), Boolean)
                ElseIf intConnectionIndex = -1 Then
                    ' Every row whose forest name equals strDomainName overwrites the outputs, so
                    ' the last match in row order decides the result.
                    For Each eachRow As DataRow In ConnectionTable.Rows
                        If eachRow("Forest Name").ToString = strDomainName Then
                            Dim index As Integer = ConnectionTable.Rows.IndexOf(eachRow)
                            strUsername = CType(ConnectionTable.Rows(index)("User Name"), String)
                            blnIsLocal = CType(ConnectionTable.Rows(index)("Is LogonContext"), Boolean)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindUserNameFromConnectionTable")
        End Try
    End Sub

End Class
