' Collects a software inventory for one host and stores it as rows in the report database. The
' backend setting picks the store: 0 opens an OLE DB connection on the report file, 1 opens a SQL
' Server connection. After a ping check, OS, Internet Explorer and MS Office entries are gathered
' into an in-memory table and matched to rows by position. Each row is written through ExecQuery,
' which binds values by position and logs failures instead of throwing, and the connection is
' closed in Finally.
Imports ARKWECommon


Partial Public Class InventoryReports
    Inherits DataCollectionBase
#Region "Constants"
#End Region
    Private Sub GetInventorySoftwareInformationUsingParallel(ByVal strHostName As String, ByVal strDomainName As String, ByVal strParameter3 As String, ByVal strParameter4 As String, ByVal strReportFileName As String)
        ' Starts at zero and serves as the row index for the IE merge pass below.
        Dim intDCStatus As Integer
        Dim iRetVal As Long
        ' Row index for the Office merge pass, counted separately from the IE index.
        Dim intMSOfficeIndex As Integer
        Dim blnReturn As Boolean
        Dim objIEApps As List(Of String) = New List(Of String)()
        Dim objMsOfficeApps As List(Of String) = New List(Of String)()
        Dim objOSInfo As List(Of String) = New List(Of String)()
        ' Rows added with fewer values than columns leave the remaining columns as DBNull, which
        ' ToString later turns into an empty string.
        Dim objSoftwareApplicationsTable = New DataTable()
        Dim oOLEDBConnection As OleDb.OleDbConnection = Nothing
        Dim oSQLConnection As SqlClient.SqlConnection = Nothing
        ' Passed by reference to the OS and Office collectors.
        Dim objErrInfos As Object = Nothing

        Try
            'Display Currect Domain and Host being scanned
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' For any backend value other than 0 or 1 no connection is opened, and the inserts
                ' below are skipped for the same values.
                modGlobal.OpenOLEDBConnection(oOLEDBConnection, strReportFileName)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                modGlobal.OpenSQLConnection(oSQLConnection, ADConnectionManager.GetSQLDBName())
            End If

            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))
            'Check if host is responding
            blnReturn = IsHostPinging(strHostName, iRetVal)

            objSoftwareApplicationsTable.Columns.Add("Host Name", GetType(String))
            objSoftwareApplicationsTable.Columns.Add("OS Information", GetType(String))
            objSoftwareApplicationsTable.Columns.Add("Internet Configuration", GetType(String))
            objSoftwareApplicationsTable.Columns.Add("MS Office Information", GetType(String))

            If blnReturn Then
                ' OS entries are placed first, one row each, so later columns are aligned against
                ' these rows.
                CollectOSInformation(strHostName, strDomainName, strReportFileName, objErrInfos, objOSInfo)

                For Each strOSInfo In objOSInfo
                    objSoftwareApplicationsTable.Rows.Add(strHostName, strOSInfo)
                Next

                'GET IE CONFIGURATIONS
                'check if you can connect to the remote registry
                Dim regAccess As Integer = 0
                ' Only the IE step depends on remote registry access, so Office collection still
                ' runs when access is refused.
                If IsRegistryAccessAllowed(strHostName, INSTALLED_APPLICATION_REGISTRY_KEY, regAccess) Then
                    CollectIEInformation(strHostName, strDomainName, strReportFileName, objIEApps)

                    ' With no OS rows, each IE entry opens its own row with an empty OS column.
                    If objSoftwareApplicationsTable.Rows.Count = 0 Then
                        For Each strIEInfo In objIEApps
                            objSoftwareApplicationsTable.Rows.Add(strHostName, "", strIEInfo)
                        Next
                    Else
                        For Each strIEInfo In objIEApps
                            ' The nth IE entry fills the IE column of the nth existing row, so IE
                            ' values line up with the OS rows in order. With two OS rows and two
                            ' IE entries, row 0 gets entry 0 and row 1 gets entry 1. An entry
                            ' beyond the last row starts a new row with an empty OS column.
                            If intDCStatus < objSoftwareApplicationsTable.Rows.Count Then
                                objSoftwareApplicationsTable.Rows(intDCStatus).Item(2) = strIEInfo
                            Else
                                objSoftwareApplicationsTable.Rows.Add(strHostName, "", strIEInfo)
                            End If
                            intDCStatus = intDCStatus + 1
                        Next
                    End If
                Else
                    ' The missing access is recorded as an error, and the method goes on to the
                    ' Office step.
                    SetErrorInfo(strReportFileName, strHostName, mstrTabName, "GetIESummaryRegistryAccess", -1, "No Access to the Remote Registry", "InventoryReports", "GetIESummary", "IEConfigurations", TimeStamp)
                End If
                'END GET IE CONFIGURATIONS

                'GET MS OFFICE INFO
                CollectMSOfficeInformation(strHostName, strDomainName, strReportFileName, objErrInfos, objMsOfficeApps)

                ' With no rows yet, each Office entry starts a row with empty OS and IE columns.
                If objSoftwareApplicationsTable.Rows.Count = 0 Then
                    For Each strMSOfficeInfo In objMsOfficeApps
                        objSoftwareApplicationsTable.Rows.Add(strHostName, "", "", strMSOfficeInfo)
                    Next
                Else
                    For Each strMSOfficeInfo In objMsOfficeApps
                        ' Office entries use their own index from zero, so the nth entry fills
                        ' column 3 of the nth row whatever the IE pass did. An entry beyond the
                        ' last row starts a new row.
                        If intMSOfficeIndex < objSoftwareApplicationsTable.Rows.Count Then
                            objSoftwareApplicationsTable.Rows(intMSOfficeIndex).Item(3) = strMSOfficeInfo
                        Else
                            objSoftwareApplicationsTable.Rows.Add(strHostName, "", "", strMSOfficeInfo)
                        End If
                        intMSOfficeIndex = intMSOfficeIndex + 1
                    Next
                End If
                'END GET MS OFFICE INFO

                If objSoftwareApplicationsTable.Rows.Count > 0 Then
                    ' Example: one OS entry, two IE entries and three Office entries give three
                    ' rows: (os0, ie0, off0), ("", ie1, off1) and ("", "", off2), and each row
                    ' becomes one insert.
                    For Each objInstalledSoftware As DataRow In objSoftwareApplicationsTable.Rows
                        Dim os As String = objInstalledSoftware.Item(1).ToString()
                        Dim ie As String = objInstalledSoftware.Item(2).ToString()
                        Dim moffice As String = objInstalledSoftware.Item(3).ToString()

                        If ADConnectionManager.BackEndDatabase = 0 Then
                            ' OLE DB binds ? placeholders by order, so the value order must match
                            ' the column list.
                            ExecQuery(oOLEDBConnection, oSQLConnection, "Insert into tblInventorySoftwareReports (DomainName, [Host Name], [Operating System information], [Internet Explorer information], [MS Office information]) values(?,?,?,?,?)", strDomainName, strHostName, os, ie, moffice)
                        ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                            ' The table name is built from a prefix for the report and timestamp,
                            ' and @p0 to @p4 match the parameter names ExecQuery generates.
                            ExecQuery(oOLEDBConnection, oSQLConnection, "Insert into [" & mGlob.GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblInventorySoftwareReports] (DomainName, [Host Name], [Operating System information], [Internet Explorer information], [MS Office information]) " & "values(@p0,@p1,@p2,@p3,@p4)", strDomainName, strHostName, os, ie, moffice)
                        End If
                    Next
                End If
                'End check connection status
            Else
                ' An unreachable host gets an error entry and no inserted rows.
                SetErrorInfo(strReportFileName, strHostName, mstrTabName, "Connect to computer", iRetVal, "Unable to bind to computer", "InventoryReports", "GetOSInfo", "OSInfos", TimeStamp)
            End If

        Catch ex As Exception
            ' Any exception ends the scan of this host, and the connection is still closed in
            ' Finally.
            WriteToLog(Err.Number, ex.Message, "InventoryReports", "GetInventorySoftwareInformationUsingParallel")
        Finally
            ' Tests the same backend setting used when opening, so only the connection that was
            ' opened gets closed.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseOLEDBConnection(oOLEDBConnection)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                CloseSQLConnection(oSQLConnection, False)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs a single non-query command on whichever connection matches the backend setting, and the
    ''' other connection argument goes unused.
    ''' </summary>
    Private Function ExecQuery(ByVal oOLEDBConnection As OleDb.OleDbConnection, ByVal oSQLConnection As SqlClient.SqlConnection, ByVal strQuery As String, ByVal ParamArray objParameterValues() As Object) As Object
        Try
            If ADConnectionManager.BackEndDatabase = 0 Then
                Try
                    Using objOLEDBCommand As New OleDb.OleDbCommand()
                        objOLEDBCommand.CommandText = strQuery
                        objOLEDBCommand.Connection = oOLEDBConnection
                        ' A timeout of zero lets the command run without a time limit.
                        objOLEDBCommand.CommandTimeout = 0
                        For intIndex As Integer = 0 To objParameterValues.Length - 1
                            ' Parameters are named @p0, @p1 and so on in argument order, which
                            ' matches the SQL placeholders; OLE DB ignores the names and binds by
                            ' position.
                            objOLEDBCommand.Parameters.AddWithValue("@p" & intIndex, objParameterValues(intIndex))
                        Next
                        objOLEDBCommand.ExecuteNonQuery()
                        objOLEDBCommand.Dispose()
                    End Using
                Catch ex As Exception
                    ' The failure is logged and swallowed, so the caller's loop continues with the
                    ' next row.
                    WriteToLog(Err.Number, ex.Message, "InventoryReports", "MDB Connection")
                End Try
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                Try
                    Using objSQLCommand As New SqlClient.SqlCommand()
                        objSQLCommand.CommandText = strQuery
                        objSQLCommand.Connection = oSQLConnection
                        objSQLCommand.CommandTimeout = 0
                        For intIndex As Integer = 0 To objParameterValues.Length - 1
                            objSQLCommand.Parameters.AddWithValue("@p" & intIndex, objParameterValues(intIndex))
                        Next
                        objSQLCommand.ExecuteNonQuery()
                        objSQLCommand.Dispose()
                    End Using
                Catch ex As Exception
                    ' As with OLE DB, a failed SQL insert is logged and does not stop the caller.
                    WriteToLog(Err.Number, ex.Message, "InventoryReports", "SQL Connection")
                End Try
            End If
        Catch ex As Exception
            ' Catches anything raised outside the per-backend handlers, so ExecQuery never passes
            ' an exception to its caller.
            WriteToLog(Err.Number, ex.Message, "InventoryReports", "ExecQuery")
        End Try
    End Function
End Class
