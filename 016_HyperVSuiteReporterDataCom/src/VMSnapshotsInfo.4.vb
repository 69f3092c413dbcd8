' Builds the snapshot memory report for a domain. It reads host computers from a source table
' chosen by the option passed in, then connects over WMI to each host that answers a ping and
' passes IsHostingComputerSystem. For each such host it lists the virtual machines and their
' snapshots and writes one row per snapshot into the timestamped tblSnapshotMemoryInfo table. Two
' database connections stay open together, one for the source list and one for the results, and
' ADConnectionManager.BackEndDatabase picks the Access or Ex helpers for every open and close.
' Progress and the current host are shown on objProcessingDlg, and failures per host, VM or
' snapshot are logged so the walk moves on to the next item.
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
Imports System.Management

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase


    ''' <summary>
    ''' intOption picks the source host list: 0 reads tblServers or tblADServers depending on
    ''' EnumMode, 1 reads tblDomainSummaryHostsList and 2 reads tblProfileComputerList. Every table
    ''' name gets the Snapshots prefix for the current TimeStamp, and strDatabaseName holds both the
    ''' source list and the result table.
    ''' </summary>
    Private Sub GetSnapshotsMemoryReport(ByVal intOption As Int16, ByVal strDatabaseName As String)

        Dim intCount As Integer
        Dim strHostName As String = Nothing
        Dim objSourceConnection, objSourceRS As Object
        objSourceConnection = Nothing
        objSourceRS = Nothing
        Dim objResultConnection, objResultRS As Object
        objResultConnection = Nothing
        objResultRS = Nothing
        Dim blnSourceConnOpened As Boolean
        Dim blnSourceRSOpened As Boolean
        blnSourceConnOpened = False
        blnSourceRSOpened = False
        Dim blnResultConnOpened As Boolean = False
        Dim blnResultRSOpened As Boolean = False
        Dim blnDynamicMemoryEnabled As Boolean
        Dim strTableName As String = ""
        Dim strDomain As String = Nothing
        Dim strSelectedDatabase As String
        Dim dictVMs As New Dictionary(Of String, String)
        Dim strVMName As String = String.Empty
        Dim strSnapshotInfo As String = String.Empty
        ' These memory values are filled by reference from GetSnapshotMemoryInformation and then
        ' written into the result row for each snapshot.
        Dim ulngMaximumMemory As ULong = 0, ulngMinimumMemory As ULong = 0, ulngStartupMemory As ULong = 0
        Dim uintMemoryBuffer, uintMemoryWeight As UInteger, strMemoryUnit As String
        uintMemoryWeight = 0
        uintMemoryBuffer = 0
        strMemoryUnit = String.Empty
        Dim strSnapshotName As String
        strSnapshotName = Nothing
        Dim strWinVersion As String = String.Empty
        Dim enmConnStatus As rtc_ConnectionStatus
        enmConnStatus = rtc_ConnectionStatus.ConMGRConnectionStatusNotConnected

        Dim strSelectQuery As String
        Dim intRecordCount As Integer


        Try
            Dim strWhereClause As String
            ' Every source query is limited to rows of the domain being reported. The same clause
            ' feeds the record count, so the progress maximum matches the rows the loop walks.
            strWhereClause = "DomainName = " + Quotes(mstrDomainName)

            If intOption = 0 Then     'Get Computer list in 
                If EnumMode = 0 Then
                    ' With EnumMode 0 the domain's computers are first enumerated into tblServers
                    ' under this TimeStamp before that table is queried; the other mode reads
                    ' tblADServers without this step.
                    Call GetComputersInDomain(mstrDomainName, strDatabaseName, "Snapshots", TimeStamp)
                    strSelectedDatabase = strDatabaseName
                    strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strSelectedDatabase = strDatabaseName
                    strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf intOption = 1 Then
                strSelectedDatabase = strDatabaseName
                strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf intOption = 2 Then
                strSelectedDatabase = strDatabaseName
                strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                ' The profile option also narrows the rows to the profile name held in mstrScanProfileName.
                strWhereClause = strWhereClause + " AND [Profile Name] = " + Quotes(mstrScanProfileName)
            End If
            strSelectQuery = "SELECT * from " + strTableName + " WHERE " + strWhereClause
            intRecordCount = mfunctions.GetRecordCount(strTableName, strDatabaseName, "Snapshots", strWhereClause)

            ' The progress bar is sized to the record count before the loop. intCount starts at 0,
            ' the default for an Integer, so the first SetProgress shows no progress.
            objProcessingDlg.SetMaxProgressBarValue(intRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " + mstrTabName + " Information for " + Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName) + "...")
            objProcessingDlg.SetProgress(intCount, intRecordCount)
            ' The result connection and recordset are opened first. The source connection is tried
            ' only when both succeed, and the source recordset only when its connection opened, so
            ' the flags form a chain that the nested Ifs and the closing code below follow.
            If ADConnectionManager.BackEndDatabase = DatabaseType.Micrsoft_Access Then
                blnResultConnOpened = OpenConnection(objResultConnection, strDatabaseName)
                ' The condition 1=2 returns no rows, so this recordset serves only as an empty,
                ' updatable cursor for AddNew/Update inserts into tblSnapshotMemoryInfo.
                blnResultRSOpened = OpenRecordSet(objResultRS, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2", objResultConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                If blnResultConnOpened AndAlso blnResultRSOpened Then blnSourceConnOpened = OpenConnection(objSourceConnection, strDatabaseName)
                If blnSourceConnOpened Then blnSourceRSOpened = OpenRecordSet(objSourceRS, strSelectQuery, objSourceConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                ' The non-Access back end runs the same sequence through the Ex helpers, with the
                ' same empty-recordset query.
                blnResultConnOpened = OpenDBConnectionEx(objResultConnection, strDatabaseName)
                blnResultRSOpened = OpenRecordsetEx(objResultConnection, objResultRS, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2")
                If blnResultConnOpened AndAlso blnResultRSOpened Then blnSourceConnOpened = OpenDBConnectionEx(objSourceConnection, strDatabaseName)
                If blnSourceConnOpened Then blnSourceRSOpened = OpenRecordsetEx(objSourceConnection, objSourceRS, strSelectQuery)
            End If

            If blnResultConnOpened Then  'connection opened
                If blnResultRSOpened Then
                    If blnSourceConnOpened Then
                        If blnSourceRSOpened Then
                            ' Walks the source rows until EOF or until
                            ' mblnReportCollectionCanceled is set. The flag is checked once per
                            ' host, so a cancel takes effect only after the current host is
                            ' finished.
                            Do While (Not mblnReportCollectionCanceled) And (Not objSourceRS.EOF)
                                ' Each host runs in its own Try, so a failure is recorded through
                                ' SetErrorInfo and the loop still advances to the next row.
                                Try
                                    ' GetInputState is nonzero only when keyboard or mouse input
                                    ' is waiting. DoEvents is therefore called only then, which
                                    ' keeps the dialog responsive without pumping messages on
                                    ' every row.
                                    If GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    Dim objScope As ManagementScope
                                    objScope = Nothing
                                    Dim objMgmtPath As ManagementPath
                                    objMgmtPath = Nothing

                                    Dim lngPingStatus As Long
                                    lngPingStatus = 0

                                    strHostName = objSourceRS("Host Name").Value
                                    strDomain = objSourceRS("Domain Name").Value
                                    Dim dictLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
                                    dictLoggedOnUsers = Nothing
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName), vbCrLf, strHostName))
                                    ' Hosts that do not answer the ping are recorded as errors.
                                    ' Hosts that answer but fail IsHostingComputerSystem, or whose
                                    ' scope does not connect, are passed over with no row and no
                                    ' error entry.
                                    If IsHostPinging(strHostName, lngPingStatus) Then
                                        If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomain) Then
                                            strWinVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                                            ' Version strings starting with 6.0 or 6.1 use the
                                            ' root\virtualization namespace and all others use
                                            ' root\virtualization\v2. For example "6.1.7601" gets
                                            ' the first, while "6.3.9600" or "10.0.17763" gets v2.
                                            If strWinVersion.StartsWith("6.0") Or strWinVersion.StartsWith("6.1") Then
                                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                            Else
                                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            End If
                                            'if username or password is provided use those credentials for the connection. else use current credentials
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, System.StringComparison.CurrentCultureIgnoreCase) Then
                                                ' The host name check leaves the local machine on
                                                ' the current credentials, since WMI refuses
                                                ' explicit user credentials on local connections.
                                                objScope.Options.Username = mstrUserName
                                                objScope.Options.Password = mstrPassword
                                            End If
                                            ' Connect throws if the host rejects the connection;
                                            ' that lands in the per-host Catch and is recorded
                                            ' through SetErrorInfo.
                                            objScope.Connect()
                                            If objScope.IsConnected Then

                                                ' The keys of the returned dictionary are used as VM
                                                ' names and its values are not read here. A Nothing
                                                ' or empty result writes no rows for this host.
                                                dictVMs = GetVMState(strHostName, mstrUserName, mstrPassword, strWinVersion, "", Nothing)
                                                If (Not dictVMs Is Nothing AndAlso dictVMs.Count > 0) Then
                                                    For Each vmEntry As KeyValuePair(Of String, String) In dictVMs
                                                        strVMName = vmEntry.Key
                                                        ' An entry whose key equals the host name, compared
                                                        ' without case, is skipped, so no row is written for
                                                        ' it.
                                                        If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                                            Dim arrSnapshots As ManagementBaseObject()
                                                            arrSnapshots = Nothing
                                                            strSnapshotInfo = ""
                                                            Try
                                                                ' arrSnapshots is filled by reference. If the call
                                                                ' throws, the error is logged, arrSnapshots stays
                                                                ' Nothing and the blank placeholder row below is
                                                                ' written instead.
                                                                VMSummaryInformation.GetSnapshotsInformation(strVMName, objScope, arrSnapshots)
                                                            Catch ex As Exception
                                                                WriteToLog(Err.Number, ex.Message + " Collecting data for " + strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport")
                                                            End Try
                                                            If Not IsNothing(arrSnapshots) Then
                                                                ' These values are reset before this VM's snapshots
                                                                ' are read; inside the snapshot loop only
                                                                ' GetSnapshotMemoryInformation sets them.
                                                                ulngMaximumMemory = 0
                                                                ulngMinimumMemory = 0
                                                                ulngStartupMemory = 0
                                                                blnDynamicMemoryEnabled = False
                                                                uintMemoryWeight = 0
                                                                uintMemoryBuffer = 0
                                                                strMemoryUnit = ""
                                                                For Each objSnapshot As ManagementBaseObject In arrSnapshots
                                                                    strSnapshotName = ""
                                                                    strSnapshotName = objSnapshot("ElementName")
                                                                    Try
                                                                        ' Each snapshot's memory settings are read by its
                                                                        ' ElementName. A failure logs the error and skips
                                                                        ' that snapshot with Continue For, so it gets no
                                                                        ' row.
                                                                        VMSummaryInformation.GetSnapshotMemoryInformation(strSnapshotName, objScope, ulngMaximumMemory, ulngMinimumMemory, ulngStartupMemory, blnDynamicMemoryEnabled, uintMemoryBuffer, uintMemoryWeight, strMemoryUnit)
                                                                    Catch ex As Exception
                                                                        WriteToLog(Err.Number, ex.Message + " Collecting data for " + strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport")
                                                                        Continue For
                                                                    End Try
                                                                    ' One result row is added per snapshot whose memory settings are read.
                                                                    objResultRS.AddNew()
                                                                    objResultRS("DomainName") = strDomain
                                                                    objResultRS("Host Name") = strHostName
                                                                    objResultRS("VM Name") = strVMName
                                                                    objResultRS("Snapshot Name") = objSnapshot("ElementName")
                                                                    ' A unit of "byte * 2^20" is shown as MB, so a
                                                                    ' startup value of 1024 with that unit is stored as
                                                                    ' "1024 MB"; any other unit text is appended
                                                                    ' unchanged.
                                                                    If String.Equals(strMemoryUnit, "byte * 2^20", StringComparison.InvariantCultureIgnoreCase) Then
                                                                        strMemoryUnit = "MB"
                                                                    End If
                                                                    objResultRS("Startup Memory") = ulngStartupMemory.ToString & " " & strMemoryUnit
                                                                    objResultRS("Dynamic Memory Enabled") = blnDynamicMemoryEnabled.ToString
                                                                    objResultRS("Minimum Memory") = ulngMinimumMemory.ToString & " " & strMemoryUnit
                                                                    objResultRS("Maximum Memory") = ulngMaximumMemory.ToString & " " & strMemoryUnit
                                                                    ' Buffer and weight are stored as bare numbers with
                                                                    ' no unit.
                                                                    objResultRS("Memory Buffer") = uintMemoryBuffer.ToString
                                                                    objResultRS("Memory Weight") = uintMemoryWeight.ToString
                                                                    ' The local time of the write is stored, not the
                                                                    ' scan TimeStamp.
                                                                    objResultRS("Status Recorded as on") = System.DateTime.Now
                                                                    objResultRS.Update()
                                                                Next
                                                            Else
                                                                ' When no snapshot array was obtained, one row is
                                                                ' still written for the VM with empty snapshot and
                                                                ' memory fields, so the VM still appears in the
                                                                ' report.
                                                                objResultRS.AddNew()
                                                                objResultRS("DomainName") = strDomain
                                                                objResultRS("Host Name") = strHostName
                                                                objResultRS("VM Name") = strVMName
                                                                objResultRS("Snapshot Name") = ""
                                                                objResultRS("Startup Memory") = ""
                                                                objResultRS("Dynamic Memory Enabled") = ""
                                                                objResultRS("Minimum Memory") = ""
                                                                objResultRS("Maximum Memory") = ""
                                                                objResultRS("Memory Buffer") = ""
                                                                objResultRS("Memory Weight") = ""
                                                                objResultRS("Status Recorded as on") = System.DateTime.Now
                                                                objResultRS.Update()
                                                            End If
                                                        End If
                                                    Next

                                                End If
                                            End If
                                        End If
                                    Else
                                        ' lngPingStatus, set by IsHostPinging, is passed in as the
                                        ' error number for this host.
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, CInt(lngPingStatus), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport", "Snapshots", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Err.Number and Err.Description reflect the exception caught
                                    ' here and are recorded against the host being processed.
                                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport", "Snapshots", TimeStamp)
                                End Try

                                ' Progress and MoveNext sit outside the per-host Try, so each row
                                ' is stepped past even after an exception; without this the same
                                ' row would be retried endlessly.
                                intCount = intCount + 1
                                objProcessingDlg.SetProgress(intCount, intRecordCount)
                                objSourceRS.MoveNext()
                            Loop
                            ' Closing runs in reverse order of opening. Each step is guarded by
                            ' the same flag that allowed its open, and it uses the helper that
                            ' matches the back end that opened it.
                            If ADConnectionManager.BackEndDatabase = DatabaseType.Micrsoft_Access Then
                                CloseRecordset(objSourceRS, True)
                            Else
                                CloseRecordsetEx(objSourceRS)
                            End If
                        End If
                        ' The source connection is closed whenever it opened, even if its
                        ' recordset did not.
                        If ADConnectionManager.BackEndDatabase = DatabaseType.Micrsoft_Access Then
                            CloseConnection(objSourceConnection)
                        Else
                            CloseDBConnectionEx(objSourceConnection)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = DatabaseType.Micrsoft_Access Then
                        CloseRecordset(objResultRS, True)
                    Else
                        CloseRecordsetEx(objResultRS)
                    End If
                End If
                ' The result connection is closed whenever it opened, even if its recordset failed
                ' to open.
                If ADConnectionManager.BackEndDatabase = DatabaseType.Micrsoft_Access Then
                    CloseConnection(objResultConnection)
                Else
                    CloseDBConnectionEx(objResultConnection)
                End If
            End If
        Catch ex As Exception
            ' Exceptions raised outside the per-host loop, during setup or closing, are only
            ' logged; the sub returns without raising them to the caller.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport")
        End Try
    End Sub
End Class
