' Collects, for each host in a chosen host-list table of the Snapshots data store, every Hyper-V
' virtual machine's snapshots together with that VM's replication type, state, health, last sync
' time and primary and replica servers. It writes one row per snapshot into the
' tblSnapshotReplicationInfo table. GetSnapshotsReplicationReport reads host rows through one
' connection and appends results through a second. Both are opened on the same data source with
' either the plain helpers or the Ex helpers, as ADConnectionManager.BackEndDatabase selects. Each
' host is pinged, checked with IsHostingComputerSystem and then reached over WMI, while progress
' and cancellation are shared with the processing dialog and the class's
' mblnReportCollectionCanceled flag.
Imports System.Management
Imports Hyper_V_Suite_Common

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' isource selects the host list: 0 reads tblServers (refreshed from the domain first when
    ''' EnumMode is 0) or tblADServers, 1 reads tblDomainSummaryHostsList, and 2 reads
    ''' tblProfileComputerList filtered to the current scan profile. Every table name gets the
    ''' prefix GetSQLTablesPrefixName returns for "Snapshots" and TimeStamp, so the reads and writes
    ''' of one run use the same table set.
    ''' </summary>
    Private Sub GetSnapshotsReplicationReport(isource As Int16, AppDataSource As String)
        Dim lTotalRecordCount As Integer
        Dim lRecordsProcessed As Integer
        ' Unused here; the host list is read through mobjADOConnectionTemp and
        ' ComputerNameRecordSet below.
        Dim mobjADORecordsetTemp As Object = Nothing
        Dim mobjADOConnectionTemp As Object = Nothing

        ' AppsConnection and AppsRecordSet form the write side, which receives the result rows.
        Dim AppsConnection As Object = Nothing

        lTotalRecordCount = 0
        Dim mstrSQL As String = ""
        Dim lstrComputerName As String
        Dim AppsRecordSet As Object = Nothing
        Dim ComputerNameRecordSet As Object = Nothing

        ' These open flags drive both the nested processing and the cleanup at the end: a resource
        ' is closed only in a branch reached when its own open flag is true.
        Dim bAppsConnectionOpen As Boolean = False
        Dim bComputerNameConnectionOpen As Boolean = False

        Dim bAppsRecordsetOpen As Boolean = False
        Dim bComputerNameRecordsetOpen As Boolean = False
        Dim VMColl As Dictionary(Of String, LoggedOnUsersDetails)
        Dim VMStates As New Dictionary(Of String, String)
        Dim vm As KeyValuePair(Of String, String)
        Dim computerNameSpace As ManagementScope
        Dim oVSD As ManagementScope
        Dim objReplicationService As ManagementPath
        Dim lstrComputerFQDN As String
        Dim lstrVMName As String = String.Empty
        Dim Displaytext As String = String.Empty
        Dim stitle As String = String.Empty
        Dim lstrReplicationHealth As String = String.Empty
        Dim lstrReplicationState As String = String.Empty
        Dim lstrOSFullName As String = String.Empty
        Dim ldtLastSynchronized As String = String.Empty
        Dim lstrLastSynchronized As String = String.Empty
        Dim instanceRPasEnum As String = String.Empty
        Dim lstrPrimaryServer As String = String.Empty
        Dim lstrReplicaServer As String = String.Empty
        Dim vmVersion As String = String.Empty
        Dim mstrSummaryCriteria As String
        Dim lstrSourceFile As String
        ' Filled by IsHostPinging through its reference argument; when the ping fails it is passed
        ' to SetErrorInfo as the error number.
        Dim ping As Long
        Dim errStr As String
        Dim errNo As UShort
        Dim snapshots As ManagementBaseObject() = Nothing
        Dim snapshot As ManagementBaseObject
        Try
            Dim ConMGR As enumConMGRConnectionStatus = enumConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            ' The filter always limits host rows to the current domain; source 2 adds a
            ' profile-name condition to it below.
            mstrSummaryCriteria = "DomainName = " & mGlob.Quotes(mstrDomainName)
            If isource = 0 Then
                If EnumMode = 0 Then
                    ' Fills tblServers with the domain's computers before it is read, so the query
                    ' below sees a fresh list.
                    HyperVManager.GetComputersInDomain(mstrDomainName, AppDataSource, "Snapshots", TimeStamp)

                    lstrSourceFile = AppDataSource
                    mstrSQL = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    lstrSourceFile = AppDataSource
                    mstrSQL = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf isource = 1 Then
                lstrSourceFile = AppDataSource
                mstrSQL = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf isource = 2 Then
                lstrSourceFile = AppDataSource
                mstrSQL = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                mstrSummaryCriteria = mstrSummaryCriteria & " AND [Profile Name] = " & mGlob.Quotes(mstrScanProfileName)
            End If
            Dim mSQLQuery As String = "SELECT * from " & mstrSQL & " WHERE " & mstrSummaryCriteria
            ' Uses the same table and criteria as the query, so the progress maximum equals the
            ' number of host rows the loop will visit.
            lTotalRecordCount = HyperVManager.GetRecordCount(mstrSQL, AppDataSource, "Snapshots", mstrSummaryCriteria)

            objProcessingDlg.SetMaxProgressBarValue(lTotalRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lRecordsProcessed, lTotalRecordCount)
            ' A value of 0 selects the OpenConnection/OpenRecordSet helpers with explicit cursor
            ' options; any other value selects the Ex helpers. The same test chooses the matching
            ' close helpers later, so the open and close calls stay paired.
            If ADConnectionManager.BackEndDatabase = 0 Then
                bAppsConnectionOpen = mGlob.OpenConnection(AppsConnection, AppDataSource)
                ' The condition 1=2 matches no rows, which yields an empty recordset that still
                ' carries the table's columns. The optimistic lock and client cursor let
                ' AddNew/Update insert rows through it.
                bAppsRecordsetOpen = mGlob.OpenRecordSet(AppsRecordSet, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotReplicationInfo where 1=2", AppsConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

                bComputerNameConnectionOpen = mGlob.OpenConnection(mobjADOConnectionTemp, AppDataSource)
                ' The host list is read once from start to end, so a forward-only, read-only
                ' recordset is enough.
                bComputerNameRecordsetOpen = mGlob.OpenRecordSet(ComputerNameRecordSet, mSQLQuery, mobjADOConnectionTemp, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            Else

                bAppsConnectionOpen = mGlob.OpenDBConnectionEx(AppsConnection, AppDataSource)
                bAppsRecordsetOpen = mGlob.OpenRecordsetEx(AppsConnection, AppsRecordSet, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotReplicationInfo where 1=2")

                bComputerNameConnectionOpen = mGlob.OpenDBConnectionEx(mobjADOConnectionTemp, AppDataSource)
                bComputerNameRecordsetOpen = mGlob.OpenRecordsetEx(mobjADOConnectionTemp, ComputerNameRecordSet, mSQLQuery)

            End If
            'Begin Data Collection
            'Host Name	VM Name 	Snapshot Name 	Replication Type 	Replication State 	Replication Health 	Last synchronized at 	Current Primary Server 	Current Replica Server 	Status Recorded as on 

            If bAppsConnectionOpen Then
                If bAppsRecordsetOpen Then
                    If bComputerNameConnectionOpen Then
                        If bComputerNameRecordsetOpen Then
                            ' Cancellation is checked once per host, so a host already being
                            ' processed finishes before the loop stops.
                            Do While (mblnReportCollectionCanceled = False And (Not ComputerNameRecordSet.EOF))
                                Try
                                    ' Pumps window messages only when input is pending, which
                                    ' keeps the dialog responsive and lets a cancel request set
                                    ' the flag this loop tests.
                                    If NativeMethods.GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    ' Cleared per host so a failure early in this host cannot
                                    ' leave the previous host's scope or objects in use.
                                    computerNameSpace = Nothing
                                    oVSD = Nothing
                                    objReplicationService = Nothing
                                    VMColl = Nothing
                                    lstrComputerName = CStr(ComputerNameRecordSet("Host Name").Value)
                                    lstrComputerFQDN = CStr(ComputerNameRecordSet("Domain Name").Value)
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrDomainName), vbNewLine, lstrComputerName))
                                    ping = 0
                                    If HyperVManager.IsHostPinging(lstrComputerName, ping) Then
                                        ' Only hosts that pass this check are queried; for a host
                                        ' that pings but fails it, nothing is written and no error
                                        ' is recorded.
                                        If HyperVManager.IsHostingComputerSystem(lstrComputerName, mstrUserName, mstrPassword, lstrComputerFQDN) Then

                                            vmVersion = HyperVManager.GetWindowsVersion(lstrComputerName, mstrUserName, mstrPassword)
                                            ' Hosts whose version string starts with 6.0 or 6.1
                                            ' use the older root\virtualization namespace; any
                                            ' other value, e.g. "6.3..." or "10.0...", uses
                                            ' root\virtualization\v2.
                                            If vmVersion.StartsWith("6.0") = True Or vmVersion.StartsWith("6.1") = True Then
                                                computerNameSpace = New ManagementScope("\\" & lstrComputerName & "\root\virtualization")
                                            Else
                                                computerNameSpace = New ManagementScope("\\" & lstrComputerName & "\root\virtualization\v2")

                                            End If


                                            ' Credentials are set only when both the user name and
                                            ' the password are non-empty and the host is not this
                                            ' machine, because WMI rejects explicit credentials on
                                            ' local connections. In all other cases the process's
                                            ' own identity is used.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not lstrComputerName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                                                computerNameSpace.Options.Username = mstrUserName
                                                computerNameSpace.Options.Password = mstrPassword
                                            End If
                                            ' A failed Connect throws, and the per-host Catch
                                            ' below records it as that host's error.
                                            computerNameSpace.Connect()
                                            If computerNameSpace.IsConnected Then
                                                'the following function gets the VM State with VM name as key and VM Caption (Powerstate) as value
                                                VMStates = HyperVManager.GetVMState(lstrComputerName, mstrUserName, mstrPassword, vmVersion, "", Nothing)

                                                ' A Nothing or empty result writes no rows for this
                                                ' host.
                                                If Not VMStates Is Nothing Then
                                                    If VMStates.Count > 0 Then
                                                        For Each vm In VMStates

                                                            lstrVMName = vm.Key

                                                            ' An entry whose key equals the host name, compared
                                                            ' without regard to case, is skipped, so only other
                                                            ' VM names produce rows.
                                                            If Not String.Equals(lstrVMName, lstrComputerName, StringComparison.InvariantCultureIgnoreCase) Then
                                                                ' Reset before the lookup so that a failed lookup
                                                                ' leaves Nothing. The VM then gets a single row
                                                                ' without a snapshot name instead of reusing the
                                                                ' previous VM's snapshots.
                                                                snapshots = Nothing
                                                                Displaytext = ""

                                                                Try

                                                                    ' A failure is only logged; the VM still gets a row
                                                                    ' through the Nothing branch below.
                                                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(lstrVMName, computerNameSpace, snapshots)


                                                                Catch ex As Exception
                                                                    mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & lstrVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport")
                                                                End Try
                                                                ' These values are cleared once per VM, not per
                                                                ' snapshot, so every snapshot row of one VM shares
                                                                ' the same replication values.
                                                                errStr = ""
                                                                errNo = 0
                                                                lstrReplicationHealth = String.Empty
                                                                lstrReplicationState = String.Empty
                                                                lstrOSFullName = String.Empty
                                                                ldtLastSynchronized = String.Empty
                                                                lstrLastSynchronized = String.Empty
                                                                instanceRPasEnum = String.Empty
                                                                lstrPrimaryServer = String.Empty
                                                                lstrReplicaServer = String.Empty
                                                                If Not IsNothing(snapshots) Then

                                                                    ' Writes one row per snapshot; for example, a VM
                                                                    ' with three snapshots yields three rows that differ
                                                                    ' only in Snapshot Name and timestamp.
                                                                    For Each snapshot In snapshots
                                                                        AppsRecordSet.AddNew()
                                                                        AppsRecordSet("DomainName") = lstrComputerFQDN
                                                                        AppsRecordSet("Host Name") = lstrComputerName
                                                                        AppsRecordSet("VM Name") = lstrVMName
                                                                        AppsRecordSet("Snapshot Name") = snapshot("ElementName")
                                                                        stitle = CStr(snapshot("ElementName"))

                                                                        Try

                                                                            ' Both lookups run again for every snapshot with the
                                                                            ' same arguments. If they throw, the error is logged
                                                                            ' and the row is still written with whatever the
                                                                            ' last successful call for this VM left, or with
                                                                            ' empty strings.
                                                                            HyperVManager.GetReplicationInfo(lstrComputerName, lstrVMName, mstrUserName, mstrPassword, lstrReplicationState, lstrReplicationHealth, instanceRPasEnum, lstrLastSynchronized)
                                                                            HyperVManager.GetReplicationSettings(lstrComputerName, lstrVMName, mstrUserName, mstrPassword, lstrPrimaryServer, lstrReplicaServer)

                                                                        Catch ex As Exception
                                                                            mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & lstrVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport")
                                                                        End Try
                                                                        AppsRecordSet("Replication Type") = instanceRPasEnum
                                                                        AppsRecordSet("Replication State") = lstrReplicationState
                                                                        AppsRecordSet("Replication Health") = lstrReplicationHealth
                                                                        AppsRecordSet("Current Primary Server") = lstrPrimaryServer
                                                                        AppsRecordSet("Current Replica Server") = lstrReplicaServer
                                                                        ' A last-sync value of exactly "1/1/1601" is stored
                                                                        ' as an empty string; any other value is stored as
                                                                        ' returned.
                                                                        If lstrLastSynchronized = "1/1/1601" Then
                                                                            AppsRecordSet("Last synchronized at") = ""
                                                                        Else
                                                                            AppsRecordSet("Last synchronized at") = lstrLastSynchronized
                                                                        End If

                                                                        ' Each row is stamped with the local time at which
                                                                        ' it is written, so rows of one run can differ by
                                                                        ' seconds.
                                                                        AppsRecordSet("Status Recorded as on") = Date.Now
                                                                        ' Commits the row. An exception here is caught by
                                                                        ' the per-host Catch, which abandons the rest of
                                                                        ' this host's VMs.
                                                                        AppsRecordSet.Update()
                                                                    Next
                                                                Else
                                                                    ' A VM with no snapshot array gets exactly one row
                                                                    ' with an empty Snapshot Name. Replication lookups
                                                                    ' are not made on this path, so those columns hold
                                                                    ' the empty strings set above.
                                                                    AppsRecordSet.AddNew()
                                                                    AppsRecordSet("DomainName") = lstrComputerFQDN
                                                                    AppsRecordSet("Host Name") = lstrComputerName
                                                                    AppsRecordSet("VM Name") = lstrVMName
                                                                    AppsRecordSet("Snapshot Name") = ""
                                                                    AppsRecordSet("Replication Type") = instanceRPasEnum
                                                                    AppsRecordSet("Replication State") = lstrReplicationState
                                                                    AppsRecordSet("Replication Health") = lstrReplicationHealth
                                                                    AppsRecordSet("Current Primary Server") = lstrPrimaryServer
                                                                    AppsRecordSet("Current Replica Server") = lstrReplicaServer
                                                                    If lstrLastSynchronized = "1/1/1601" Then
                                                                        AppsRecordSet("Last synchronized at") = ""
                                                                    Else
                                                                        AppsRecordSet("Last synchronized at") = lstrLastSynchronized
                                                                    End If

                                                                    AppsRecordSet("Status Recorded as on") = Date.Now
                                                                    AppsRecordSet.Update()
                                                                End If
                                                            End If


                                                        Next
                                                    End If


                                                End If

                                            End If

                                        End If

                                    Else
                                        ' A host that fails the ping is recorded with the ping
                                        ' result as its error number and is not queried further.
                                        HyperVManager.SetErrorInfo(AppDataSource, lstrComputerName, mstrTabName, mstrTabName,
                                                                     CInt(ping), "Unable to Bind to computer",
                                                                     "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport", "Snapshots", TimeStamp)

                                    End If


                                Catch ex As Exception
                                    ' Any exception while handling a host is recorded against that
                                    ' host. The loop then carries on, because the progress update
                                    ' and MoveNext come after End Try.
                                    HyperVManager.SetErrorInfo(AppDataSource, lstrComputerName, mstrTabName, mstrTabName,
                                                                               Err.Number, Err.Description,
                                                                               "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport", "Snapshots", TimeStamp)

                                End Try
                                ' Every host row counts toward progress, failed or not, so the bar
                                ' reaches lTotalRecordCount when the list is exhausted.
                                lRecordsProcessed = lRecordsProcessed + 1
                                objProcessingDlg.SetProgress(lRecordsProcessed, lTotalRecordCount)
                                ' Kept outside the Try so that a host that throws is never read
                                ' again in an endless loop.
                                ComputerNameRecordSet.MoveNext()
                            Loop
                            ' The reader is closed here only when the loop ran, that is when every
                            ' open flag was true.
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                mGlob.CloseRecordset(ComputerNameRecordSet, True)
                            Else
                                mGlob.CloseRecordsetEx(ComputerNameRecordSet)
                            End If
                        End If
                        ' This branch runs whenever the read connection opened, even if its
                        ' recordset did not.
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            mGlob.CloseConnection(mobjADOConnectionTemp)
                        Else
                            mGlob.CloseDBConnectionEx(mobjADOConnectionTemp)
                        End If

                    End If
                    ' Closes the write recordset only after all hosts are done, since every row is
                    ' appended through it.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        mGlob.CloseRecordset(AppsRecordSet, True)

                    Else
                        mGlob.CloseRecordsetEx(AppsRecordSet)

                    End If
                End If
                ' The write connection is closed last on the write side, after its recordset.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.CloseConnection(AppsConnection)
                Else
                    mGlob.CloseDBConnectionEx(AppsConnection)
                End If
            End If
            ' When the write side failed to open, the nested block above never reached the reader
            ' and its connection, so they are closed here. For example, if AppsConnection opened
            ' but AppsRecordSet did not, the block above closes only AppsConnection, and this
            ' block closes ComputerNameRecordSet and mobjADOConnectionTemp.
            If Not (bAppsConnectionOpen And bAppsRecordsetOpen) Then
                If bComputerNameRecordsetOpen Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        mGlob.CloseRecordset(ComputerNameRecordSet, True)
                    Else
                        mGlob.CloseRecordsetEx(ComputerNameRecordSet)
                    End If
                End If
                If bComputerNameConnectionOpen Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        mGlob.CloseConnection(mobjADOConnectionTemp)
                    Else
                        mGlob.CloseDBConnectionEx(mobjADOConnectionTemp)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors outside the per-host handling, such as during setup or the closing steps, are
            ' only written to the log; no error row is recorded for a host.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport")
        End Try
    End Sub

End Class
