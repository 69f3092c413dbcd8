' Moves report and profile data between Access (Jet) databases, SQL Server and WPF list views, and
' declares the enums and interop structures that report selection shares. Saving a profile first
' counts the existing rows for that profile name with a parameterized OleDb query, and only when
' there are none does it append the DataTable's rows through an ADO recordset. Both grid fillers
' follow the same steps: fill a DataSet table named ResultTable, optionally clear the list view,
' build one bound column per result column, bind the table's default view and record the row count
' on BuiltinReportForm. Connections, recordsets and logging go through shared helpers such as
' those in mGlob.
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports Wpf = System.Windows

Namespace ReportSelection
Partial Module DomainTreeBuilder

    ''' <summary>
    ''' Appends dTable's rows to tblName in the enterprise profile database, but only when no row
    ''' for profileName exists yet. Columns are taken by position: ItemArray indexes 0 to 6 must
    ''' hold profile name, profile type, OS type mask, domain, host, IP address and data source, in
    ''' that order. Example: a 3-row table for a new profile inserts 3 records, but if the table
    ''' already holds 1 row for that name, the count is 1 and nothing is written. Errors are logged
    ''' and not rethrown.
    ''' </summary>
    Private Sub CopyComputerSavedProfileDetailsToMdb(ByVal dTable As System.Data.DataTable, ByVal tblName As String, ByVal profileName As String)
       
        Dim pADOCn As Object
        Dim AdoRs As Object
        Dim bCnOpen As Boolean
        Dim AStr_Query As String
        Dim iCnt As Integer
        Dim AStr_DbFullPath As String = String.Empty
        Dim blnConnect As Boolean = False
        bCnOpen = False
        Dim Oleconn As OleDb.OleDbConnection
        Dim CheckCmd As OleDb.OleDbCommand
        Dim CheckCountStr As String
        iCnt = 0
        Try
            ' The same resolved path feeds both the OleDb count below and the later ADO
            ' connection.
            AStr_DbFullPath = mGlob.CurrentPath(ENTERPRISE_PROFILE_DB_NAME, True)
            'Creating query for checking whether the record exists
            CheckCountStr = "SELECT Count(*) FROM " & tblName & " where " & "[Profile Name]=?"

            ' The Jet OLE DB provider opens the Access file directly, and the Using block closes
            ' this connection before the ADO connection is opened for writing.
            Dim connectionString As String = ("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AStr_DbFullPath)
            Oleconn = New OleDb.OleDbConnection(connectionString)
            Using Oleconn
                Oleconn.Open()
                CheckCmd = New OleDb.OleDbCommand(CheckCountStr, Oleconn)
                ' A Nothing profile name is bound as an empty string, so the count then matches
                ' rows whose name is empty.
                CheckCmd.Parameters.AddWithValue("@ProfileName", If(profileName, String.Empty))
                ' Count(*) comes back boxed and is converted to Integer, and this value alone
                ' decides whether any insert happens.
                iCnt = CType(CheckCmd.ExecuteScalar, Integer)
            End Using

            If iCnt = 0 Then
                pADOCn = CreateObject("ADODB.Connection")
                bCnOpen = mGlob.OpenConnection(pADOCn, AStr_DbFullPath)
                AdoRs = CreateObject("ADODB.Recordset")

                ' The condition 1=2 is never true, so the recordset opens with the table's columns
                ' but no rows, which gives AddNew a schema to write into without reading existing
                ' data.
                AStr_Query = "SELECT * FROM " & tblName & " where 1=2"
                ' A client-side cursor with optimistic locking is requested so that new rows can
                ' be added and saved one at a time.
                If mGlob.OpenRecordSet(AdoRs, AStr_Query, pADOCn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                    For i As Integer = 0 To dTable.Rows.Count - 1
                        'Add the value in table from grid
                        AdoRs.AddNew()
                        AdoRs("Profile Name") = dTable.Rows(i).ItemArray(0)
                        AdoRs("Profile Type") = dTable.Rows(i).ItemArray(1)
                        AdoRs("OS Type Mask") = dTable.Rows(i).ItemArray(2)
                        AdoRs("DomainName") = dTable.Rows(i).ItemArray(3)
                        AdoRs("Host Name") = dTable.Rows(i).ItemArray(4)
                        AdoRs("IP Address") = dTable.Rows(i).ItemArray(5)
                        AdoRs("Data Source") = dTable.Rows(i).ItemArray(6)
                        ' Update saves this row before the next AddNew, so if a later row fails,
                        ' the rows already saved stay in the table and control jumps to the Catch.
                        AdoRs.Update()
                    Next
                End If
                mGlob.CloseRecordset(AdoRs, True)
            End If
            mGlob.CloseConnection(pADOCn)

        Catch ex As Exception
            ' Err.Number and Err.Description describe the exception just caught, so the log
            ' records its code and text, and afterwards the recordset and connection are closed if
            ' they were created.
            mGlob.WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "CopyComputerSavedProfileDetailstoMDB")
            If AdoRs IsNot Nothing Then
                mGlob.CloseRecordset(AdoRs, True)
            End If
            If pADOCn IsNot Nothing Then
                mGlob.CloseConnection(pADOCn)
            End If
        Finally
            pADOCn = Nothing
            bCnOpen = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Runs query on a SqlConnection that is already open and returns the filled table. If objCn is
    ''' Nothing or not open, no query runs and the table comes back unfilled, and if filling fails
    ''' the error is logged and Nothing is returned. The connection is neither opened nor closed
    ''' here, so it stays with the caller.
    ''' </summary>
    Public Function OpenDataTableWithQuery(query As String, ByRef objCn As SqlClient.SqlConnection, Optional callingFunction As String = "") As DataTable
        Dim dTable As New DataTable
        Dim dapter As SqlClient.SqlDataAdapter = Nothing
        Try
            If objCn IsNot Nothing AndAlso objCn.State = ConnectionState.Open Then
                ' Open Db Details
                dapter = New SqlClient.SqlDataAdapter(query, objCn)
                dapter.Fill(dTable)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "ARKWE-Main-mGlob", "OpenDataTableWithQuery")
            ' Clearing the reference here is what makes the function return Nothing on failure,
            ' which sets that case apart from an empty result.
            dTable = Nothing
        Finally
            If dTable IsNot Nothing Then
                dTable.Dispose()
            End If

            If dapter IsNot Nothing Then
                dapter.Dispose()
            End If
        End Try
        Return dTable
    End Function

#Region "New method for wpf grid"

    ''' <summary>
    ''' Runs AStr_Query against the Access file at AStr_DbFullPath and shows the result in lstReport
    ''' through objGrd's columns. The filled DataSet is handed back through objDataSet and replaces
    ''' whatever the caller passed in. Known compact field names get spaced headers, and every other
    ''' column keeps its caption.
    ''' </summary>
    Public Sub FillDGridMDBEx(ByRef lstReport As Wpf.Controls.ListView, _
                              ByRef objGrd As Wpf.Controls.GridView, _
                              ByRef AStr_Query As String, ByRef AStr_DbFullPath As String, _
                              Optional ByRef AStr_GrdHeader As String = "", _
                              Optional ByRef blnMergeCol2 As Boolean = False, Optional ByRef blnClearGrid As Boolean = True, _
                              Optional ByVal frmVmSetting As Boolean = False, _
                              Optional ByRef objDataSet As DataSet = Nothing)

        Dim pADOCnGrid As OleDb.OleDbConnection = Nothing
        Dim AdoDaGrid As OleDb.OleDbDataAdapter = Nothing
        Dim AStr_GrdHeaderX As String = String.Empty
        Dim pADORsGrid As Object = Nothing
        Dim avarFields As New Object
        Dim astrFieldArray() As String = Nothing

        Try
            ' Columns are removed before the connection is opened, even when blnClearGrid is False
            ' or the open fails.
            objGrd.Columns.Clear()
            ' If OpenOLEDBConnection returns False, nothing in this block runs and the method goes
            ' straight to the cleanup after the Try.
            If OpenOLEDBConnection(pADOCnGrid, AStr_DbFullPath) Then
                AdoDaGrid = New OleDb.OleDbDataAdapter(AStr_Query, pADOCnGrid)
                objDataSet = New DataSet
                ' The result lands in a table named ResultTable, and every later lookup uses that
                ' name.
                AdoDaGrid.Fill(objDataSet, "ResultTable")

                If blnClearGrid Then
                    lstReport.ItemsSource = Nothing
                    objGrd.Columns.Clear()
                End If
                If objDataSet.Tables("ResultTable").Rows.Count > 0 Then
                    ' The row count is stored on BuiltinReportForm in both branches, so after an
                    ' empty result it is 0 and does not keep the previous report's value.
                    BuiltinReportForm.CollectedRecordCount = objDataSet.Tables("ResultTable").Rows.Count
                    ' Get each column 
                    For Each objColumn As DataColumn In objDataSet.Tables("ResultTable").Columns
                        Dim col As New Wpf.Controls.GridViewColumn
                        ' column Header Text 

                        Select Case objColumn.Caption
                            ' Known names map to spaced headers: for example, caption
                            ' AccountStatus shows as Account Status and PwdStatus shows as Status,
                            ' while any other caption is used unchanged.
                            Case "DomainName"
                                col.Header = "Domain Name"
                            Case "ShareName"
                                col.Header = "Share Name"
                            Case "MaximumUses"
                                col.Header = "Maximum Uses"
                            Case "DomainNames"
                                col.Header = "Domain Names"
                            Case "UserName"
                                col.Header = "User Name"
                            Case "AccountStatus"
                                col.Header = "Account Status"
                            Case "GroupName"
                                col.Header = "Group Name"
                            Case "PwdStatus"
                                col.Header = "Status"
                            Case "AccountName"
                                col.Header = "Account Name"
                            Case "ServerName"
                                col.Header = "Server Name"
                            Case "OSType"
                                col.Header = "OS Type"
                            Case "ServerType"
                                col.Header = "Server Type"
                            Case "SQLServer"
                                col.Header = "SQL Server"
                            Case "TCPService"
                                col.Header = "TCP Service"
                            Case "TelnetService"
                                col.Header = "Telnet Service"
                            Case "FTPService"
                                col.Header = "FTP Service"
                            Case "AuditStatus"
                                col.Header = "Audit Status"
                            Case Else
                                col.Header = objColumn.Caption
                        End Select

                        ' column binding value
                        col.DisplayMemberBinding = New System.Windows.Data.Binding("[" & objColumn.Caption & "]")
                        ' The binding above uses an indexer path, so each row view is read by
                        ' column name. The fixed width of 100 applies only when frmVmSetting is
                        ' True, and otherwise WPF sizes the column itself.
                        If frmVmSetting Then
                            col.Width = 100
                        End If
                        ' A column is skipped when the grid already has one whose header equals
                        ' the raw ColumnName. The comparison uses ColumnName and not the mapped
                        ' header, so for a mapped name such as DomainName an existing column
                        ' headed Domain Name is not matched.
                        Dim query = From colmns In objGrd.Columns
                            Where colmns.Header.Equals(objColumn.ColumnName)
                            Select colmns

                        If query.ToList().Count = 0 Then
                            objGrd.Columns.Add(col)
                        End If
                    Next
                    ' bind data to the grid

                    lstReport.ItemsSource = objDataSet.Tables("ResultTable").DefaultView

                Else
                    ' With zero rows no columns are built and ItemsSource keeps whatever the clear
                    ' step left, and the count is written to the log for tracing.
                    BuiltinReportForm.CollectedRecordCount = objDataSet.Tables("ResultTable").Rows.Count
                    mGlob.WriteToLog(Err.Number, "Collected Record count: " & objDataSet.Tables("ResultTable").Rows.Count, "ARKWE-Main-mGlob", "FillGridMDBEx")
                End If
                AdoDaGrid = Nothing
                CloseOLEDBConnection(pADOCnGrid)
                ' LockWindowUpdate with 0 releases any window locked against redrawing, so the
                ' list can repaint with the new data.
                Call LockWindowUpdate(0)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "ARKWE-Main-mGlob", "FillGrid")
        End Try
        ' This runs after both success and failure, so the connection is closed even when Fill
        ' throws.
        CloseOLEDBConnection(pADOCnGrid)
        If AdoDaGrid IsNot Nothing Then
            AdoDaGrid.Dispose()
            AdoDaGrid = Nothing
        End If
        If (Not astrFieldArray Is Nothing) Then
            astrFieldArray = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Follows the same steps as FillDGridMDBEx but against SQL Server, and its column headers are
    ''' the captions unchanged, with no mapping to spaced names. The DataSet is returned through
    ''' objDataset.
    ''' </summary>
    Public Sub FillDGridSQLEX(ByRef lstReport As Wpf.Controls.ListView, _
                              ByRef objGrd As Wpf.Controls.GridView, _
                              ByRef AStr_Query As String, ByRef AStr_DbFullPath As String, _
                              Optional ByRef AStr_GrdHeader As String = "", _
                              Optional ByRef blnMergeCol2 As Boolean = False, Optional ByRef blnClearGrid As Boolean = True, _
                              Optional ByVal frmVmSetting As Boolean = False, _
                              Optional ByRef objDataset As DataSet = Nothing)


        Dim pADOCnGrid As SqlClient.SqlConnection = Nothing
        Dim AdoDaGrid As SqlClient.SqlDataAdapter = Nothing
        Dim AStr_GrdHeaderX As String = String.Empty
        Dim pADORsGrid As Object = Nothing
        Dim avarFields As New Object
        Dim astrFieldArray() As String = Nothing

        Try
            ' The database name comes from ADConnectionManager.GetSQLDBName, and if the open
            ' fails, no query runs.
            If OpenSQLConnection(pADOCnGrid, ADConnectionManager.GetSQLDBName) Then
                AdoDaGrid = New SqlClient.SqlDataAdapter(AStr_Query, pADOCnGrid)
                objDataset = New DataSet
                AdoDaGrid.Fill(objDataset, "ResultTable")
                If blnClearGrid Then
                    If Not IsNothing(lstReport) Then
                        lstReport.ItemsSource = Nothing
                    End If
                    objGrd.Columns.Clear()
                End If
                If objDataset.Tables("ResultTable").Rows.Count > 0 Then
                    BuiltinReportForm.CollectedRecordCount = objDataset.Tables("ResultTable").Rows.Count
                    ' Get each column 
                    For Each objColumn As DataColumn In objDataset.Tables("ResultTable").Columns
                        ' Create new column 
                        Dim col As New Wpf.Controls.GridViewColumn

                        ' column Header Text 
                        col.Header = objColumn.Caption
                        ' column binding value
                        col.DisplayMemberBinding = New System.Windows.Data.Binding("[" & objColumn.Caption & "]")
                        ' The width is fixed at 100 only for the VM settings view.
                        If frmVmSetting Then
                            col.Width = 100
                        End If
                        ' A DataColumn's Caption defaults to its ColumnName, so this check keeps
                        ' the same column from being added twice when blnClearGrid is False and
                        ' columns from an earlier fill remain.
                        Dim query = From colmns In objGrd.Columns
                            Where colmns.Header.Equals(objColumn.ColumnName)
                            Select colmns

                        If query.ToList().Count = 0 Then
                            objGrd.Columns.Add(col)
                        End If
                    Next


                    ' bind data to the grid

                    lstReport.ItemsSource = objDataset.Tables("ResultTable").DefaultView

                Else
                    ' An empty result still resets the shared count to 0 and logs it.
                    BuiltinReportForm.CollectedRecordCount = objDataset.Tables("ResultTable").Rows.Count
                    mGlob.WriteToLog(Err.Number, "Collected Record count: " & objDataset.Tables("ResultTable").Rows.Count, "ARKWE-Main-mGlob", "FillGridSQLEx")
                End If
                AdoDaGrid = Nothing
                CloseSQLConnection(pADOCnGrid, False)
                Call LockWindowUpdate(0)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "ARKWE-Main-mGlob", "FillGridSQLEx")
        End Try
        ' Cleanup runs whether or not the Try succeeded.
        CloseSQLConnection(pADOCnGrid, False)
        If AdoDaGrid IsNot Nothing Then
            AdoDaGrid.Dispose()
            AdoDaGrid = Nothing
        End If
        If (Not astrFieldArray Is Nothing) Then
            astrFieldArray = Nothing
        End If
    End Sub

#End Region
    Public Enum DatabaseType
        MDB = 0
        SQL = 1
    End Enum

    Public Enum AuthenticationMode
        WindowsAuthentication = 0
        SQLAuthentication = 1
    End Enum

    ''' <summary>
    ''' TaskTypeUnknown is -1, so it never collides with a real task type of 0 or 1.
    ''' </summary>
    Public Enum TaskType
        TaskTypeUnknown = -1
        TaskTypeStandard = 0
        TaskTypeBuiltin = 1
    End Enum

    Public Delegate Sub AppEventHandler()

    ''' <summary>
    ''' Each member is a single bit, so values combine with Or and are tested with And: for example,
    ''' 512 Or 2 gives 514, a normal account that is disabled, and (514 And 2) &lt;&gt; 0 detects
    ''' the disabled bit.
    ''' </summary>
    Public Enum UserAccountFlag
        ADS_UF_SCRIPT = 1
        ADS_UF_ACCOUNTDISABLE = 2
        ADS_UF_HOMEDIR_REQUIRED = 8
        ADS_UF_LOCKOUT = 16
        ADS_UF_PASSWD_NOTREQD = 32
        ADS_UF_PASSWD_CANT_CHANGE = 64
        ADS_UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED = 128
        ADS_UF_TEMP_DUPLICATE_ACCOUNT = 256
        ADS_UF_NORMAL_ACCOUNT = 512
        ADS_UF_INTERDOMAIN_TRUST_ACCOUNT = 2048
        ADS_UF_WORKSTATION_TRUST_ACCOUNT = 4096
        ADS_UF_SERVER_TRUST_ACCOUNT = 8192
        ADS_UF_DONT_EXPIRE_PASSWD = 65536
        ADS_UF_MNS_LOGON_ACCOUNT = 131072
        ADS_UF_SMARTCARD_REQUIRED = 262144
        ADS_UF_TRUSTED_FOR_DELEGATION = 524288
        ADS_UF_NOT_DELEGATED = 1048576
        ADS_UF_USE_DES_KEY_ONLY = 2097152
        ADS_UF_DONT_REQUIRE_PREAUTH = 4194304
        ADS_UF_PASSWORD_EXPIRED = 8388608
        ADS_UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION = 16777216
        ADS_UF_PARTIAL_SECRETS_ACCOUNT = 67108864
    End Enum

#Region "Source - frmADUserInfo.frm"

  ''' <summary>
  ''' Values 2 and 3 are ADO's cursor location numbers, so they can be passed straight to ADO.
  ''' </summary>
  Public Enum CursorLocation
    adUseServer = 2
    adUseClient = 3
  End Enum


#End Region

#Region "SHELL APIs STRUCTURES"
    ''' <summary>
    ''' The Integer fields hold handles, pointers and flags as 32-bit values, and because structures
    ''' are laid out sequentially by default, field order is what native code sees.
    ''' </summary>
    Public Structure BrowseFolderInfo
        Dim hWndOwner As Integer
        Dim pIDLRoot As Integer
        Dim pszDisplayName As Integer
        Dim lpszTitle As Integer
        Dim ulFlags As Integer
        Dim lpfnCallback As Integer
        Dim lParam As Integer
        Dim iImage As Integer
    End Structure

    Public Structure ScreenRect
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    ''' <summary>
    ''' Bounds is embedded by value, so its four edges sit inline between uEdge and lParam.
    ''' </summary>
    Public Structure AppBarData
        Dim cbSize As Integer
        Dim WindowHandle As Integer
        Dim uCallbackMessage As Integer
        Dim uEdge As Integer
        Dim Bounds As ScreenRect
        Dim lParam As Integer
    End Structure
#End Region

#Region "ADO Recordset Object Enums"

    ''' <summary>
    ''' Values 0 to 3 are ADO's cursor type numbers, running from forward-only to static.
    ''' </summary>
    Public Enum CursorType
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

#End Region

End Module
End Namespace
