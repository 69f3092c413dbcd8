' Reads and writes per-report settings held either in a local Access (Jet) database or in SQL
' Server, choosing the path on every call from ADConnectionManager.BackEndDatabase. Each routine
' builds a query string, opens a connection and recordset through the shared helpers
' (OpenConnection/OpenRecordSet for MDB, OpenDBConnectionEx/OpenRecordsetEx for SQL), copies the
' first matching row into ByRef outputs or a return value, and then closes both objects. On SQL,
' table names are built by prefixing GetSQLTablesName() and, where given, a per-database resource
' name to the base table name. The two host input option routines read the shared IsSearchReport
' flag to pick both the database and the key column, so that flag must be set before either is
' called. Failures are logged, and the outputs keep the defaults assigned at the start.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports Pelvera.Win32
Imports ARKWECommon
Namespace ReportSelection
Partial Module DomainTreeBuilder


    ''' <summary>
    ''' Looks up the report status text stored for a window handle. strStatus is reset to an empty
    ''' string inside each backend branch, so it stays empty when no row matches or the connection
    ''' fails to open.
    ''' </summary>
    Public Sub GetBuiltinReportDataCollectionStatus(ByRef windowhandle As String, ByRef strStatus As String)
        On Error GoTo L1
        Dim strSQL As String, cnn As Object = Nothing, rs As Object = Nothing
        Dim strAccessDB As String

        ' The MDB path reads tblStatus from the ARKBR.ark file located through CurrentPath. The
        ' SQL path reads the prefixed BRtblStatus table in the database named by GetSQLDBName.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            strStatus = ""
            strSQL = "Select [ReportStatus] from tblStatus where [CurrentWindowHandle]=" & Quotes(windowhandle)
            cnn = VB.CreateObject("ADODB.Connection")
            rs = VB.CreateObject("ADODB.Recordset")
            strAccessDB = "ARKBR.ark"
            If OpenConnection(cnn, CurrentPath(strAccessDB, True)) Then 'Open local Access database
                If OpenRecordSet(rs, strSQL, cnn, mGlob.CursorTypeEnum.adOpenStatic, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                    If Not rs.Eof Then
                        strStatus = rs("ReportStatus").value
                    End If
                End If
                CloseRecordset(rs, True)
            End If

            CloseConnection(cnn)
        ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
            If OpenDBConnectionEx(cnn, ADConnectionManager.GetSQLDBName()) Then
                strStatus = ""

                strSQL = "Select [ReportStatus] from [" & ADConnectionManager.GetSQLTablesName() & "BRtblStatus] where [CurrentWindowHandle]=" & Quotes(windowhandle)
                If OpenRecordsetEx(cnn, rs, strSQL) Then
                    If Not rs.Eof Then
                        strStatus = rs("ReportStatus").value
                    End If
                End If
                CloseRecordsetEx(rs)
            End If
            CloseDBConnectionEx(cnn)
        End If
' Reached both after normal completion and through Resume L0 from the handler. Only the MDB
' backend gets this extra close of any connection or recordset still referenced here.
L0:
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            If Not cnn Is Nothing Then
                CloseConnection(cnn)
            End If
            If Not rs Is Nothing Then
                CloseRecordset(rs, True)
            End If
        End If
        Exit Sub
L1:
        ' Logs the error, then resumes at L0 so cleanup still runs; strStatus keeps whatever was
        ' assigned before the failure.
        WriteToLog(Err().Number, Err().Description, "modglob", "GetBuiltinReportDataCollectionStatus")
        Resume L0
    End Sub

    ''' <summary>
    ''' Reads the include-subfolders flag and folder depth stored for one shared folder and report
    ''' ID. For MDB, strDBFullPath is used as the Jet data source; for SQL it is passed as the
    ''' database name, and strResName is inserted into the table name.
    ''' </summary>
    Public Sub GetFolderOptionsForSharedFolder(ByRef varSharedFolder As Object, ByVal strDBFullPath As String, _
                                        ByVal strReportID As String, ByRef blnIncludeSubFolderOption As Boolean, _
                                        ByRef iSubFolderLevelOption As Short, ByVal strResName As String)
        Dim cnn As Object = Nothing
        Dim rs As Object = Nothing
        Dim strSQL As String = String.Empty
        Try
            ' Defaults are set before any database work, so an unmatched row, a failed open or an
            ' exception all return False and 0.
            blnIncludeSubFolderOption = False
            iSubFolderLevelOption = 0
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                cnn = VB.CreateObject("ADODB.Connection")
                cnn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBFullPath)
                ' A nonzero ADO State means the object is open, so this late-bound value is
                ' treated as a Boolean.
                If cnn.State Then
                    rs = VB.CreateObject("ADODB.Recordset")
                    ' A forward-only, read-only cursor is enough here, since only the first
                    ' matching row is read.
                    rs.Open("SELECT * FROM [tblSharedFoldersList] WHERE [Folder Path] = " & Quotes(varSharedFolder) & " AND [ReportID] = " & Quotes(strReportID), cnn, CursorType.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                    If rs.State Then
                        If Not rs.EOF Then
                            blnIncludeSubFolderOption = rs("Include subFolders").Value
                            iSubFolderLevelOption = rs("Folder Level").Value
                        End If
                        rs.Close()
                    End If
                    cnn.Close()
                End If
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                strSQL = "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName() & strResName & "tblSharedFoldersList] WHERE [Folder Path] = " & Quotes(varSharedFolder) & " AND [ReportID] = " & Quotes(strReportID)
                If OpenDBConnectionEx(cnn, strDBFullPath) Then
                    If OpenRecordsetEx(cnn, rs, strSQL) Then
                        If Not rs.EOF Then
                            blnIncludeSubFolderOption = rs("Include subFolders").Value
                            iSubFolderLevelOption = rs("Folder Level").Value
                        End If
                        CloseRecordsetEx(rs)
                    End If
                    CloseDBConnectionEx(cnn)
                End If
            End If
        Catch ex As Exception
            ' Only objects that are still open are closed here. Clearing the references afterwards
            ' leaves nothing for the COM objects to hold on to.
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                If rs IsNot Nothing AndAlso rs.State Then rs.Close()
                If cnn IsNot Nothing AndAlso cnn.State Then cnn.Close()
                cnn = Nothing
                rs = Nothing
            ElseIf ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.SQL Then
                CloseRecordsetEx(rs)
                CloseDBConnectionEx(cnn)
            End If
            ' In a Catch block VB fills Err from the caught exception, so the logged number and
            ' description come from that exception.
            WriteToLog(Err().Number, Err().Description, "ARKWE-Main-mGlob", "GetFolderOptionsForSharedFolder")
        End Try
    End Sub


    ''' <summary>
    ''' Jet-only form of the shared-folder lookup: it ignores the backend setting and has no
    ''' resource name. The return value is always an empty string, so results arrive only through
    ''' the ByRef arguments.
    ''' </summary>
    Public Function GetFolderOptionsForSharedFolder_org(ByRef varSharedFolder As Object, ByVal strDBFullPath As String, _
                                                    ByVal strReportID As String, ByRef blnIncludeSubFolderOption As Boolean, _
                                                    ByRef iSubFolderLevelOption As Short) As Object
        ' Errors jump straight to the cleanup at L0 and are not logged; the ByRef outputs then
        ' keep their defaults or any value already read.
        On Error GoTo L0

        Dim cnn As Object = Nothing
        Dim rs As Object = Nothing
        blnIncludeSubFolderOption = False
        iSubFolderLevelOption = 0
        cnn = VB.CreateObject("ADODB.Connection")
        cnn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBFullPath)
        If cnn.State Then
            rs = VB.CreateObject("ADODB.Recordset")
            rs.Open("SELECT * FROM [tblSharedFoldersList] WHERE [Folder Path] = " & Quotes(varSharedFolder) & " AND [ReportID] = " & Quotes(strReportID), cnn, CursorType.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
            If rs.State Then
                If Not rs.EOF Then
                    blnIncludeSubFolderOption = rs("Include subFolders").Value
                    iSubFolderLevelOption = rs("Folder Level").Value
                End If
                rs.Close()
            End If
            cnn.Close()
        End If

' Normal flow also falls into this block. The State checks skip objects already closed above and
' close only those left open by an error.
L0:
        If Not rs Is Nothing Then
            If rs.State Then rs.Close()
        End If
        If Not cnn Is Nothing Then
            If cnn.State Then cnn.Close()
        End If
        cnn = Nothing
        rs = Nothing
        GetFolderOptionsForSharedFolder_org = ""
    End Function

    'Function to retieve Permission Safe ReportHostInputOption
    Public Function GetPermissionReportHostInputOption(ByVal strReportName As String, ByRef strProfileName As String, ByRef ProfileType As AppConstants.ScanProfileType2) As Short
        ' Returns the stored host input option for a report, or 0 when there is no row or an error
        ' occurs. It also fills in the profile name and type, which are reset first to Nothing and
        ' spTypeUnknown.
        On Error GoTo L1
        Dim blnResult As Boolean
        Dim cnn, rs As Object
        Dim strFile As String
        Dim iHostInputOption As Short
        Dim strReportTable As String = String.Empty
        blnResult = False
        strProfileName = Nothing
        ProfileType = AppConstants.ScanProfileType2.spTypeUnknown
        cnn = Nothing
        rs = Nothing


        ' IsSearchReport selects the Reports database or the POWER_SEARCH one. Only on SQL is the
        ' table resource name also fetched, so strReportTable stays empty for MDB.
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            If Not IsSearchReport Then
                strFile = GObj_DataHandler.DbName("Reports")
            Else
                strFile = GObj_DataHandler.DbName(POWER_SEARCH)
            End If
        Else
            If Not IsSearchReport Then
                strFile = GObj_DataHandler.SingleSQLDbName("Reports")
                strReportTable = GObj_DataHandler.GetTableResName("Reports")
            Else
                strFile = GObj_DataHandler.SingleSQLDbName(POWER_SEARCH)
                strReportTable = GObj_DataHandler.GetTableResName(POWER_SEARCH)
            End If
        End If


        Dim _strHostInput As String
        Dim _strWhere As String
        ' Both branches name the same table. Only the key column differs: [Report Name] for
        ' ordinary reports and [TaskName] for search reports.
        If Not IsSearchReport Then
            _strHostInput = "[" & ADConnectionManager.GetSQLTablesName() & strReportTable & "tblReportHostInputSettings]"
            _strWhere = " WHERE [Report Name] = " & Quotes(strReportName)
        Else
            _strHostInput = "[" & ADConnectionManager.GetSQLTablesName() & strReportTable & "tblReportHostInputSettings]"
            _strWhere = " WHERE [TaskName] = " & Quotes(strReportName)
        End If

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            cnn = VB.CreateObject("ADODB.Connection")
            blnResult = OpenConnection(cnn, strFile)
        Else
            blnResult = OpenDBConnectionEx(cnn, strFile)
        End If
        iHostInputOption = 0
        If blnResult Then
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                rs = VB.CreateObject("ADODB.Recordset")
                blnResult = OpenRecordSet(rs, "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & _strHostInput & _strWhere, cnn, mGlob.CursorTypeEnum.adOpenStatic, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnResult = OpenRecordsetEx(cnn, rs, "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & _strHostInput & _strWhere)
            End If

            If blnResult Then
                If Not rs.EOF Then
                    ' Only the first matching row is used; any further rows with the same key are
                    ' ignored. The numeric Profile Type field is converted to the enum on
                    ' assignment.
                    iHostInputOption = rs("Host Input Option").Value
                    strProfileName = rs("Profile Name").Value
                    ProfileType = rs("Profile Type").Value
                End If
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                CloseConnection(cnn)
            Else
                CloseDBConnectionEx(cnn)
            End If
        End If
' The return value is set here so that the error path also returns iHostInputOption: 0 unless the
' read had completed before the failure.
L0:
        GetPermissionReportHostInputOption = iHostInputOption
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            CloseRecordset(rs, True)
            CloseConnection(cnn)
        Else
            CloseRecordsetEx(rs)
            CloseDBConnectionEx(cnn)
        End If

        Exit Function
L1:
        WriteToLog(Err().Number, Err().Description, "mGlob", "GetPermissionReportHostInputOption")
        Resume L0
    End Function

    'Function to save Permission Safe HostInputOptions for newly created report
    Public Sub SetPermissionReportHostInputOption(ByVal strReportName As String, ByVal HostInputOption As AppConstants.HostInputOption2, ByVal strProfileName As String, ByVal ProfileType As AppConstants.ScanProfileType2, ByVal strSearchReportName As String)
        ' Replaces the host input settings for a report by deleting any row with the same key and
        ' then inserting one new row. For search reports the key is strSearchReportName in
        ' TaskName, and the new row sets TaskName too. Report Name is always set from
        ' strReportName.
        On Error GoTo L1
        Dim blnResult As Boolean
        Dim cnn, rs As Object
        Dim strFile, strQuery As String
        Dim _strHostInput As String
        Dim strReportTable As String = String.Empty

        blnResult = False
        cnn = Nothing
        rs = Nothing

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            If Not IsSearchReport Then
                strFile = GObj_DataHandler.DbName("Reports")
            Else
                strFile = GObj_DataHandler.DbName(POWER_SEARCH)
            End If
        Else
            If Not IsSearchReport Then
                strFile = GObj_DataHandler.SingleSQLDbName("Reports")
                strReportTable = GObj_DataHandler.GetTableResName("Reports")
            Else
                strFile = GObj_DataHandler.SingleSQLDbName(POWER_SEARCH)
                strReportTable = GObj_DataHandler.GetTableResName(POWER_SEARCH)
            End If
        End If

        ' The delete uses the same key column as the reader above, so after a save that reader
        ' finds exactly the row inserted here.
        If Not IsSearchReport Then
            _strHostInput = "[" & ADConnectionManager.GetSQLTablesName() & strReportTable & "tblReportHostInputSettings]"
            strQuery = "Delete from " & _strHostInput & " WHERE [Report Name] = " & Quotes(strReportName)
        Else
            _strHostInput = "[" & ADConnectionManager.GetSQLTablesName() & strReportTable & "tblReportHostInputSettings]"
            strQuery = "Delete from " & _strHostInput & " WHERE [TaskName] = " & Quotes(strSearchReportName)
        End If

        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            cnn = VB.CreateObject("ADODB.Connection")
            blnResult = OpenConnection(cnn, strFile)
        Else
            blnResult = OpenDBConnectionEx(cnn, strFile)
        End If
        If blnResult Then
            ' Deleting first means repeated saves leave one row per key. The delete and the insert
            ' are separate statements, so if the recordset below fails to open, the key is left
            ' with no row.
            cnn.Execute(strQuery, , adExecuteNoRecords) 'Execute statement that should not return records
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                rs = VB.CreateObject("ADODB.Recordset")
                ' WHERE 1=2 returns no rows but gives an updatable recordset carrying the table's
                ' columns, which AddNew then uses to insert the row.
                blnResult = OpenRecordSet(rs, "SELECT * FROM " & _strHostInput & " WHERE 1=2", cnn, mGlob.CursorTypeEnum.adOpenStatic, mGlob.LockTypeEnum.adLockPessimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnResult = OpenRecordsetEx(cnn, rs, "SELECT * FROM " & _strHostInput & " WHERE 1=2")
            End If
            If blnResult Then
                rs.AddNew()
                If IsSearchReport Then
                    rs("TaskName") = strSearchReportName
                End If
                rs("Report Name") = strReportName
                rs("Host Input Option") = HostInputOption
                rs("Profile Name") = strProfileName
                rs("Profile Type") = ProfileType
                ' Update writes the new row. Fields not set above take the table's defaults.
                rs.Update()
                If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
                CloseConnection(cnn)
            Else
                CloseDBConnectionEx(cnn)
            End If
        End If
' Reached after normal flow and after errors, so the close helpers may see objects that were
' already closed or were never opened.
L0:
        If ADConnectionManager.BackEndDatabase = DomainTreeBuilder.DatabaseType.MDB Then
            CloseRecordset(rs, True)
            CloseConnection(cnn)
        Else
            CloseRecordsetEx(rs)
            CloseDBConnectionEx(cnn)
        End If
        Exit Sub
L1:
        ' Logs the error and resumes at L0 so the connection and recordset are still released.
        WriteToLog(Err().Number, Err().Description, "mGlob", "SetPermissionReportHostInputOption")
        Resume L0

    End Sub

End Module
End Namespace
