' Looks up stored domain connections in ConnectionTable, lists them in a grid, builds a domain's
' host list, and copies that list into the domain summary host tables. A host list comes from
' stored tblADServers rows when the domain has any, and from a live directory enumeration when it
' has none. BackEndDatabase picks the store: 0 uses ADODB connections to files resolved by
' CurrentPath, and 1 uses SQL tables whose names start with GetSQLTablesName(). The processupdater
' ProcessStart handler runs these and related routines by process name, reading shared fields that
' must be set before the process starts. Errors are written with WriteToLog and not rethrown,
' except in GetDomainController.
Option Strict Off
Option Explicit On
Imports System.DirectoryServices.ActiveDirectory
Imports System.Data.OleDb
Imports ARKWECommon.ARKCommon
Imports System.DirectoryServices.AccountManagement
Imports System.Management
Imports Microsoft.Win32
Imports System.IO.Packaging
Imports System.DirectoryServices
Imports ARKWECommon.clsDirectorySearcher
Imports Pelvera.Windows.Management
Imports ARKWECommon.ARKCollect
Imports Pelvera.Windows.Application.UI
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.TreeView
Partial Public Class ADConnectionManager

    ''' <summary>
    ''' Passed as the last argument to the two tree enumeration calls in the ProcessStart dispatch;
    ''' it is False until something assigns it.
    ''' </summary>
    Private Shared mblnServer As Boolean

    ''' <summary>
    ''' Tries the ConnectionTable primary key first, then a match on the "Forest Name" column, and
    ''' sets blnIsLocal and the shared blnDomainAddedInCmgr from the row it finds. With an empty
    ''' domain name or an empty table, neither output is touched, so both keep their earlier values.
    ''' </summary>
    Public Shared Sub FindLogonContextFromConnectionTable(ByVal strDomainName As String, ByRef blnIsLocal As Boolean)
        Try
            'Note: Check whether we have already added
            ' the connection for the current domain into
            ' ADConnection manager or not. If added, leave as is.
            If Not String.IsNullOrEmpty(strDomainName) AndAlso ConnectionTable.Rows.Count > 0 Then
                ' Rows.Find returns Nothing when no key matches, and IndexOf(Nothing) gives -1,
                ' which sends control to the forest scan below. Rows.Find throws when the table
                ' has no primary key, and the Catch block logs that.
                Dim intRowIndex As Integer = ConnectionTable.Rows.IndexOf(ConnectionTable.Rows.Find(strDomainName))
                If intRowIndex > -1 Then
                    ' With Option Strict Off the cell value is converted to Boolean at run time; a
                    ' value that can't be converted throws and is logged.
                    blnIsLocal = ConnectionTable.Rows(intRowIndex)("Is LogonContext")
                    blnDomainAddedInCmgr = True
                ElseIf intRowIndex = -1 Then
                    ' A domain name that is not a key but equals some row's forest name, for
                    ' example a forest root, takes that row's logon-context flag.
                    For Each dRow As DataRow In ConnectionTable.Rows
                        If (dRow("Forest Name").ToString = strDomainName) Then
                            Dim intRowIndexFR As Integer = ConnectionTable.Rows.IndexOf(dRow)
                            blnIsLocal = ConnectionTable.Rows(intRowIndexFR)("Is LogonContext")
                            blnDomainAddedInCmgr = True
                            Exit Sub
                        End If
                        ' Reset on each row that doesn't match, so the flag ends True only through
                        ' the Exit Sub above. If no row matches, it ends False and blnIsLocal is
                        ' left unchanged.
                        blnDomainAddedInCmgr = False
                    Next
                End If
            End If
        Catch ex As Exception
            ' A failure leaves blnIsLocal and blnDomainAddedInCmgr at whatever had been assigned
            ' before the error.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindLogonContextFromConnectionTable")
        End Try
    End Sub
    ''' <summary>
    ''' Reads "DCName" from the row whose primary key equals the domain name. Unlike
    ''' FindLogonContextFromConnectionTable it has no forest-name fallback, so strDCName stays
    ''' unchanged when no key matches or when the lookup fails.
    ''' </summary>
    Public Shared Sub FindDCNameFromConnectionTable(ByVal strDomainName As String, ByRef strDCName As String)
        Try
            'Note: This will be used only in case of customized binding.
            If Not String.IsNullOrEmpty(strDomainName) AndAlso ConnectionTable.Rows.Count > 0 Then
                Dim intRowIndex As Integer = ConnectionTable.Rows.IndexOf(ConnectionTable.Rows.Find(strDomainName))
                If intRowIndex > -1 Then
                    strDCName = ConnectionTable.Rows(intRowIndex)("DCName")
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindDCNameFromConnectionTable")
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Runs as the "LoadExistingConnections" process. It fills the grid with one row per
    ''' connection: domain, user, the password display text from SetPassWordChar, and connection
    ''' status.
    ''' </summary>
    Public Shared Sub LoadPresentConnections(ByRef dgStore As DataGridView)
        Dim drsCon() As DataRow

        Try
            processupdater.OnProcessStatusUpdate("Collecting existing connections...")
            ' With no connections the grid is not cleared, so any rows already in it stay.
            If ConnectionTable.Rows.Count <= 0 Then
                Exit Sub
            End If
            dgStore.Rows.Clear()
            drsCon = ConnectionTable.Select("DomainName<>" & Quotes(""))
            Dim lngIndex As Integer = 0
            For Each RowCon As DataRow In drsCon
                Dim strPassWordChar As String
                If dgStore IsNot Nothing Then
                    strPassWordChar = String.Empty
                    ' SetPassWordChar fills strPassWordChar from the user and domain; that text,
                    ' not a stored password, goes into the third grid column.
                    SetPassWordChar(RowCon.Item("User Name").ToString, strPassWordChar, RowCon.Item("Domain Name").ToString)
                    Dim arrSeverRow() As Object = {RowCon.Item("Domain Name").ToString, RowCon.Item("User Name").ToString, strPassWordChar, RowCon.Item("Connection Status").ToString}
                    ' Control.Invoke runs AddRow on the grid's UI thread and waits for it to
                    ' finish, so rows are added in the order of drsCon.
                    dgStore.Invoke(New AddGridViewRowCallBack(AddressOf AddRow), dgStore, arrSeverRow)
                    processupdater.OnProcessStatusUpdate(RowCon.Item("Domain Name").ToString)
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadPresentConnections")
            Exit Sub
        Finally
            drsCon = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Returns a host-name-to-domain dictionary in dctServerItems. If binding to the domain fails,
    ''' the stored tblADServers rows for that domain are deleted and an empty dictionary is
    ''' returned. If binding succeeds and no rows are stored, the domain is enumerated live;
    ''' otherwise the stored rows are read. Live results are not written to tblADServers here.
    ''' </summary>
    Public Shared Sub StoredADComputersForDomain(ByVal strDomainName As String, ByRef dctServerItems As Dictionary(Of String, String),
                                                 Optional ByVal DC As Boolean = False, Optional ByVal Servers As Boolean = False,
                                                 Optional ByVal Computers As Boolean = False)

        Dim blnIsEx As Boolean = False
        Dim computersInDomain As New Dictionary(Of String, String)
        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim blnIsLocal As Boolean = False
        Dim blnIsADODBCon As Boolean = False
        Dim blnIsServer As Boolean
        Dim strTableName As String = String.Empty
        Dim strDataBase As String = String.Empty
        Dim cmgr As Pelvera.Windows.Application.UI.ProcessStatusUpdater = Nothing
        Try
            ' Off the UI thread, status text goes through UpdaterUI.Invoke. The lambda captures
            ' cmgr, which refers to processupdater by the time Invoke runs it.
            If processupdater.UpdaterUI.InvokeRequired Then
                cmgr = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                cmgr = processupdater
                processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() cmgr.OnProcessStatusUpdate("Enumerating servers...")))
            Else
                processupdater.OnProcessStatusUpdate("Enumerating servers...")
            End If
            If processupdater.UpdaterUI.InvokeRequired Then
                cmgr = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                cmgr = processupdater
                processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() cmgr.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)))
            Else
                processupdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
            End If
            ' GetBindingOptions also fills blnIsLocal, which the live enumerations below pass on.
            If GetBindingOptions(strDomainName, blnIsLocal, processupdater.UpdaterUI) Then
                ' For the SQL store the table becomes [<prefix>MainDBtblADServers]; for the file
                ' store it stays [tblADServers], queried in ARKMain.lst.
                If BackEndDatabase = 1 Then
                    strTableName = GetSQLTablesName() & "MainDB"
                End If
                ' Single quotes in the domain name are doubled for the SQL literal, so O'Brien.lan
                ' becomes 'O''Brien.lan'.
                Dim strsql As String = "Select * from [" & strTableName & "tblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'"
                If BackEndDatabase = 1 Then
                    blnIsEx = mGlob.HasData(strsql, GetSQLDBName())
                Else
                    blnIsEx = mGlob.HasData(strsql, mGlob.CurrentPath("ARKMain.lst"))
                End If
                If blnIsEx = False Then
                    If processupdater.UpdaterUI.InvokeRequired Then
                        cmgr = New Pelvera.Windows.Application.UI.ProcessStatusUpdater(False)
                        cmgr = processupdater
                        processupdater.UpdaterUI.Invoke(New MethodInvoker(Sub() cmgr.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)))
                    Else
                        processupdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                    End If
                    ' If any of the three filter flags is set, the filtered enumeration runs with
                    ' those flags. With all three False, the tree-node enumeration runs instead.
                    If DC Or Servers Or Computers Then
                        computersInDomain = EnumerateComputersFromDomain(strDomainName, ServerEnumUserName, ServerEnumPassword, blnIsLocal, DC, Servers, Computers)
                    Else
                        computersInDomain = EnumerateComputersTreeNode(strDomainName, ServerEnumUserName, ServerEnumPassword, blnIsLocal)
                    End If

                Else
                    ' The ADODB objects are created late bound by ProgID; OpenConnection reports
                    ' success through blnIsADODBCon.
                    If BackEndDatabase = 0 Then
                        objCn = CreateObject("ADODB.Connection")
                        objRs = CreateObject("ADODB.Recordset")
                        blnIsADODBCon = OpenConnection(objCn, mGlob.CurrentPath("ARKMain.lst"))
                    ElseIf BackEndDatabase = 1 Then
                        blnIsADODBCon = mGlob.OpenDBConnectionEx(objCn, GetSQLDBName)
                    End If
                    If blnIsADODBCon Then
                        If BackEndDatabase = 0 Then
                            blnIsEx = OpenRecordSet(objRs, "Select * from tblADServers where DomainName='" & Replace(strDomainName, "'", "''") & "'", _
                                                           objCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                        ElseIf BackEndDatabase = 1 Then
                            ' Rebuilds the same SQL query as above, because strTableName was only
                            ' prefixed for the existence check.
                            strsql = "Select * from [" & GetSQLTablesName() & "MainDBtblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'"
                            blnIsEx = mGlob.OpenRecordsetEx(objCn, objRs, strsql)
                        End If
                        If blnIsEx Then
                            ' Each stored row adds its "Host Name" as a key, with the requested
                            ' domain as its value.
                            Do While Not objRs.EOF
                                processupdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                                ' A repeated host name is kept once.
                                computersInDomain(objRs("Host Name").value) = strDomainName
                                objRs.MoveNext()
                            Loop
                        End If
                        ' The recordset is closed only when the connection opened; the connection
                        ' close below runs either way.
                        If BackEndDatabase = 0 Then
                            mGlob.CloseRecordset(objRs)
                        Else
                            mGlob.CloseRecordsetEx(objRs)
                        End If
                    End If
                    If BackEndDatabase = 0 Then
                        mGlob.CloseConnection(objCn)
                    Else
                        mGlob.CloseDBConnectionEx(objCn)
                    End If
                End If
            Else
                'Note: The data from the ARKMain
                ' should be deleted because there is no conneciton for this domain.
                ' ARKMain is a list of all the ARK enumrations for this domain.
                If BackEndDatabase = 0 Then
                    ' Zap deletes rows of the named table in the given file that match the where
                    ' clause; ZapSQLTable does the same against the SQL database.
                    Zap("tblADServers", mGlob.CurrentPath("ARKMain.lst"), "DomainName=" & Quotes(strDomainName))
                ElseIf BackEndDatabase = 1 Then
                    mGlob.ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName, "DomainName=" & Quotes(strDomainName))
                End If
            End If
            ' An exception skips this line, so dctServerItems keeps its previous contents rather
            ' than receiving a partial list.
            dctServerItems = computersInDomain
        Catch ex As Exception
            ' The Catch block closes both objects itself, because the normal-path closes above may
            ' not have run.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoredADComputersForDomain")
            If BackEndDatabase = 0 Then
                mGlob.CloseRecordset(objRs)
                mGlob.CloseConnection(objCn)
            Else
                mGlob.CloseRecordsetEx(objRs)
                mGlob.CloseDBConnectionEx(objCn)
            End If
        Finally
            ' Only the references are dropped here. Closing happens above on the normal path and in
            ' Catch on failure.
            If Not objCn Is Nothing Then
                objCn = Nothing
            End If
            If Not objRs Is Nothing Then
                objRs = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Forwards the cancel request from the updater UI to the running process.
    ''' </summary>
    Private Shared Sub processupdater_ProcessCancel(sender As Object, e As ProcessCancelEventArgs) Handles processupdater.ProcessCancel

        processupdater.CancelProcess()
    End Sub
    ''' <summary>
    ''' Makes the updater show a marquee and allow cancelling, then runs the routine named by
    ''' e.ProcessName, using shared fields as arguments. A name that matches no Case does nothing.
    ''' "BIND" and "FORESTBIND" make the same MakeBinding call.
    ''' </summary>
    Private Shared Sub processupdater_ProcessStart(sender As Object, e As ProcessStartEventArgs) Handles processupdater.ProcessStart
        processupdater.MarqueeStyle = True
        processupdater.CanCancel = True
        Try
            Select Case e.ProcessName
                Case "LoadExistingConnections"
                    LoadPresentConnections(CommonGrid)
                Case "enumerate"
                    GetADComputersInDomain(UserName, Password, LocalBinding, AWPFTree, AWPFNodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot, mblnServer)
                Case "enumerateCombo"
                    GetADComputersInDomainForCombo(UserName, Password, LocalBinding, ANodeDomainName, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot, True)
                Case "enumerateex"
                    GetADComputersInDomainsEx(UserName, Password, LocalBinding, ATree, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot, mblnServer)
                Case "AllDomains"
                    EnumerateADComputersForDomain(BuiltDomainName, bb)
                Case "LDAPCONNECTION"
                    EstablishLDAPConnection(CommonGrid)
                Case "BIND"
                    MakeBinding(BuiltDomainName, UserName, Password, False, processupdater.UpdaterUI, Nothing, False)
                Case "LDAPFORESTCONNECTION"
                    EstablishLDAPForestConnection(CommonGrid)
                Case "FORESTBIND"
                    MakeBinding(BuiltDomainName, UserName, Password, False, processupdater.UpdaterUI, Nothing, False)
                Case "IVMODE"
                    MakeBackGroundConnections()
                Case "DOMENUM"
                    MakeDomainEnumeration()
            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "processupdater_ProcessStart")
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds the domain summary host list for one domain. It gets hosts through live enumeration
    ''' when tblADServers holds none for the domain, and through CollectDataFromMainDB when it does.
    ''' It then deletes the domain's existing summary rows in both the Dom and Info stores and
    ''' writes each host into both stores again.
    ''' </summary>
    Public Shared Sub SaveComputerListForADEntireDomainScan(ByVal strDomainName As String, ByVal strDatabaseName As String, _
                                                            ByVal strResName As String, ByVal DC As Boolean, _
                                                            ByVal Servers As Boolean, ByVal Computers As Boolean)
        ' Uses unstructured error handling: any error jumps to ErrHandler, which logs it and
        ' resumes at Leave so the cleanup still runs.
        On Error GoTo ErrHandler
        Dim blnIsLocalCon As Boolean
        Dim computersInDomain As New Dictionary(Of String, String)
        Dim objCn As Object = Nothing
        Dim ObjConDom As Object = Nothing
        Dim objRsDom As Object = Nothing
        Dim strDomainSummaryHostsListTable As String = ""
        Dim strWhere As String = ""
        Dim strSQL As String = ""
        Dim blnIsADODBCon As Boolean = False
        Dim blnIsADODBConDom As Boolean = False
        Dim blnIsEx As Boolean = False
        Dim blnIsExDom As Boolean = False
        Dim strComputerName As String = String.Empty
        Dim strMainDBName As String = String.Empty
        Dim blnIsServer As Boolean
        Dim strDCName As String = String.Empty
        computersInDomain = New Dictionary(Of String, String)
        blnIsEx = False
        blnIsExDom = False
        blnIsServer = False
        strDCName = String.Empty

        If BackEndDatabase = 1 Then
            strMainDBName = GetSQLTablesName() & "MainDB"
        End If

        ' When binding fails, computersInDomain stays empty but the deletes below still run, so
        ' the domain's summary rows are cleared and none are added.
        If GetBindingOptions(strDomainName, blnIsLocalCon, Nothing) Then
            strsql = "Select * from [" & strMainDBName & "tblADServers] where DomainName='" & Replace(strDomainName, "'", "''") & "'"
            ' IIf evaluates both branches, so GetSQLDBName is called even when the file store is
            ' chosen.
            Dim strDBName As String = IIf(BackEndDatabase = 0, CurrentPath("ARKMain.lst"), GetSQLDBName)
            If HasData(strsql, strDBName) = False Then
                computersInDomain = EnumerateComputersFromDomain(strDomainName, ServerEnumUserName, ServerEnumPassword, blnIsLocalCon, DC, Servers, Computers)

            Else
                computersInDomain = CollectDataFromMainDB(strDomainName, strDatabaseName, strResName, DC, Servers, Computers)

            End If
        End If

        'Note: delete the entire list of servers
        ' and then, make addition of new servers.
        If BackEndDatabase = 0 Then
            strDomainSummaryHostsListTable = "tblDomainSummaryHostsList"
            ' Both sides are lowercased, so a stored "CORP.Local" matches an argument
            ' "corp.local".
            strWhere = "lcase(DomainName) = " & LCase(Quotes(strDomainName))
            Zap(strDomainSummaryHostsListTable, mGlob.CurrentPath("ARKDom.ark"), strWhere)
            ' The Info store delete adds "TaskName is null", so rows tied to a task are kept there
            ' while the Dom store loses every row for the domain.
            strWhere = strWhere & " And TaskName is null"
            Zap(strDomainSummaryHostsListTable, mGlob.CurrentPath("ARKInfo.src"), strWhere)
        ElseIf BackEndDatabase = 1 Then
            strDomainSummaryHostsListTable = "[" & GetSQLTablesName() & "StandardDomtblDomainSummaryHostsList]"
            strWhere = "LOWER(DomainName) = " & LCase(Quotes(strDomainName))
            mGlob.ZapSQLTable(strDomainSummaryHostsListTable, GetSQLDBName, strWhere)
            strWhere = strWhere & " And TaskName is null"
            mGlob.ZapSQLTable("[" & GetSQLTablesName() & "InfotblDomainSummaryHostsList]", GetSQLDBName, strWhere)
        End If
        ' objCn is the Info store connection (ARKInfo.src or the SQL database); ObjConDom is the
        ' Dom store connection.
        If BackEndDatabase = 0 Then
            objCn = CreateObject("ADODB.Connection")
            blnIsADODBCon = OpenConnection(objCn, CurrentPath("ARKInfo.src"))
        ElseIf BackEndDatabase = 1 Then
            blnIsADODBCon = mGlob.OpenDBConnectionEx(objCn, GetSQLDBName)
        End If
        If blnIsADODBCon Then
            If BackEndDatabase = 0 Then
                ObjConDom = CreateObject("ADODB.Connection")
                blnIsADODBConDom = OpenConnection(ObjConDom, CurrentPath("ARKDom.ark"))
            ElseIf BackEndDatabase = 1 Then
                blnIsADODBConDom = mGlob.OpenDBConnectionEx(ObjConDom, GetSQLDBName)
            End If
            If blnIsADODBConDom Then
                If BackEndDatabase = 0 Then
                    objRsDom = CreateObject("ADODB.Recordset")
                    ' WHERE 1=2 returns no rows; the recordset is opened only as an updatable
                    ' target for AddNew on the Info connection.
                    blnIsExDom = OpenRecordSet(objRsDom, "SELECT * FROM " & strDomainSummaryHostsListTable & " WHERE 1=2", _
                                                    objCn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = 1 Then
                    blnIsExDom = mGlob.OpenRecordsetEx(objCn, objRsDom, "SELECT * FROM [" & GetSQLTablesName() & "InfotblDomainSummaryHostsList] WHERE 1=2")
                End If
                If blnIsExDom Then
                    ' Each host is written twice: through the recordset into the Info table, and
                    ' through a direct INSERT into the Dom table.
                    For Each key As String In computersInDomain.Keys
                        objRsDom.AddNew()
                        objRsDom("DomainName").Value = strDomainName
                        strComputerName = key
                        objRsDom("Host Name").Value = strComputerName
                        objRsDom.Update()
                        strSQL = String.Empty
                        ' strSQL is reused as the table prefix, giving
                        ' [<prefix>StandardDomtblDomainSummaryHostsList] for SQL and
                        ' [tblDomainSummaryHostsList] in ARKDom.ark for the file store.
                        If BackEndDatabase = 1 Then
                            strSQL = GetSQLTablesName() & "StandardDom"
                        End If
                        ' A nonzero ADO State means the connection is open. Option 128 is ADO's
                        ' adExecuteNoRecords, so the INSERT returns no recordset.
                        If ObjConDom.state Then
                            ObjConDom.Execute("Insert into [" & strSQL & "tblDomainSummaryHostsList] (DomainName,[Host Name]) values (" & Quotes(strDomainName) _
                                                                      & "," & Quotes(strComputerName) & ")", , 128)
                        End If
                    Next

                    If BackEndDatabase = 0 Then
                        CloseRecordset(objRsDom)
                    Else
                        CloseRecordsetEx(objRsDom)
                    End If
                End If
                If BackEndDatabase = 0 Then
                    CloseConnection(ObjConDom)
                Else
                    CloseDBConnectionEx(ObjConDom)
                End If
            End If

            If BackEndDatabase = 0 Then
                CloseConnection(objCn)
            Else
                CloseDBConnectionEx(objCn)
            End If
        End If

' Reached on both the normal path and after an error, so the close helpers run here even for
' objects already closed above or never created.
Leave:
        If BackEndDatabase = 0 Then
            CloseRecordset(objRsDom)
        Else
            CloseRecordsetEx(objRsDom)
        End If

        If BackEndDatabase = 0 Then
            CloseConnection(ObjConDom)
        Else
            CloseDBConnectionEx(ObjConDom)
        End If

        If BackEndDatabase = 0 Then
            CloseConnection(objCn)
        Else
            CloseDBConnectionEx(objCn)
        End If
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveComputerListForADEntireDomainScan")
        ' Resume clears the error state and continues at Leave for cleanup.
        Resume Leave

    End Sub

    '----------------------------------------------------------------------------------
    '    Module : GetDomainController
    '    Purpose: Function to get the domain controller name
    '    date   : Aug 31st 2007
    '----------------------------------------------------------------------------------
    Public Shared Function GetDomainController(ByRef strDomainName As String) As String
        ' Creates a reporting COM object by ProgID, points its error log and report paths at
        ' CurrentPath locations, and asks it for the domain controller, which GetDCName writes
        ' into strDC. Nothing here catches errors, so a failed creation or call reaches the
        ' caller. An empty string is returned when GetDCName leaves strDC unset.
        Dim strDC As String = String.Empty
        Dim obj As Object = CreateObject("NTFSSecurityAuditorRPT.ARKStandardReports")
        obj.WndHandle = 0
        obj.ErrorLogFileName = CurrentPath("ARKWEErrorLog.Log")
        obj.DBFileName = CurrentPath("Reports")
        obj.IsMDB = True
        obj.GetDCName(strDomainName, Nothing, strDC)
        ' Only the local reference is dropped; the COM object is not explicitly released here.
        obj = Nothing
        Return strDC
    End Function

End Class
