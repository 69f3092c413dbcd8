' Collects Hyper-V snapshot details from a list of hosts and writes one database row per snapshot
' into the Snapshots tblSnapshotsInfo table. GetSnapshotsReport picks the host-list table from
' intADSet and opens two connections: one reads host rows, the other appends result rows through
' an empty recordset. For each host it pings, checks that the host is a hosting system, picks the
' WMI virtualization namespace by Windows version, lists VMs through GetVMState and asks
' HyperVCommonUtilities for each VM's snapshots and snapshot folder. Per-host failures go to
' SetErrorInfo and the loop continues, while the progress dialog and the cancel flag are checked
' once per host. Connections and recordsets are closed in reverse order of opening, by whichever
' back-end calls match ADConnectionManager.BackEndDatabase.
Imports Hyper_V_Suite_Common
Imports System.Management

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase
    ''' <summary>
    ''' Profile name used only when intADSet is eADSet.profile, where it adds a [Profile Name]
    ''' filter to the host query; it is read here, not set.
    ''' </summary>
    Private mstrScanProfileName As String

#Region "Sub to Obtain the Snapshots Information"

    ''' <summary>
    ''' Result rows are written straight to the database rather than returned, so a caller sees the
    ''' outcome only in the tables, the error table and the log.
    ''' </summary>
    Private Sub GetSnapshotsReport(ByVal intADSet As Short, ByVal strADDomainName As String)
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' This sub will collect information from all the Servers in the Domain about the Snapshots of VMs
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Dim intProgress As Integer
        Dim intMaxProgressbar As Integer
        ' Connection that owns orsHostSnapshotsInfo, the recordset new snapshot rows are added to.
        Dim oHostList As Object = Nothing
        Dim blnTableExists As Boolean = False
        Dim blnAppndHostListTableExists As Boolean = False
        Dim blnAppendHostListRecordSetOpen As Boolean = False
        Dim strWQLQuery As String
        Dim strHostName As String
        Dim MgntScope As ManagementScope
        Dim o_CSListEntry As ManagementPath
        Dim mstrWinVersion As String
        Dim mstrWhereClause As String
        Dim strHostTableName As String = ""
        Dim objTargetCollection As ManagementBaseObject()
        Dim lErrorNumber As Long
        Dim strvmName As String = String.Empty
        Dim colVMs As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim colLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
        Dim strDomainName As String
        Dim strHostDomainName As String
        Dim blnHostListSnapshotsRecordSetOpen As Boolean = False
        Dim orsHostSnapshotsInfo As Object = Nothing
        ' Second connection and recordset, used only to read host rows, so the read cursor is not
        ' shared with the write recordset.
        Dim oAppendHostSnapshotsInfo As Object = Nothing, orsAppendHostSnapshotsInfo As Object = Nothing
        Dim strSnapshotRoot As String = String.Empty
        ' True when the host uses the v2 namespace; it picks which snapshot-root lookup runs for
        ' each snapshot.
        Dim blnGreaterThanWindows8 As Boolean

        Try
            lErrorNumber = ErrEnum.ConMGRConnectionStatusNotConnected

            ' Every host table is filtered on its DomainName column with mstrDomainName quoted;
            ' the profile branch adds to this clause.
            mstrWhereClause = "DomainName = " & mGlob.Quotes(mstrDomainName)
            If intADSet = eADSet.Server Then
                ' With EnumMode 0 the server list is first rebuilt through GetComputersInDomain
                ' before tblServers is read; otherwise the existing tblADServers list is read as
                ' is.
                If EnumMode = 0 Then
                    'Retrieve all servers information.
                    Call GetComputersInDomain(mstrDomainName, strADDomainName, "Snapshots", TimeStamp)
                    strDomainName = strADDomainName
                    strHostTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strDomainName = strADDomainName
                    strHostTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf intADSet = eADSet.HostList Then
                'Retrieve Domain wise Host Servers
                strDomainName = strADDomainName
                strHostTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf intADSet = eADSet.profile Then
                strDomainName = strADDomainName
                strHostTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                ' Example: for profile P the clause becomes DomainName = "<domain>" AND [Profile
                ' Name] = "P", with both values wrapped by mGlob.Quotes.
                mstrWhereClause = mstrWhereClause & " AND [Profile Name] = " & mGlob.Quotes(mstrScanProfileName)
            End If
            ' A SQL query against the chosen host table, despite the variable name, and it is
            ' reused below to open the read recordset.
            strWQLQuery = "SELECT * from " & strHostTableName & " WHERE " & mstrWhereClause

            'Get Max Rows count as Progressbar Maximum value 
            intMaxProgressbar = mfunctions.GetRecordCount(strHostTableName, strADDomainName, "Snapshots", mstrWhereClause)

            'Setting Progressbar Minimum & Maximum Values
            objProcessingDlg.SetMaxProgressBarValue(intMaxProgressbar)
            ' Progress starts at intProgress's default of zero and its maximum is the filtered row
            ' count of the same table and clause the loop reads.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(intProgress, intMaxProgressbar)

            If ADConnectionManager.BackEndDatabase = enumBackEndDB.mdb Then
                blnTableExists = mGlob.OpenConnection(oHostList, strADDomainName)
                ' The where 1=2 condition returns no rows, so the recordset only carries the
                ' table's columns for AddNew and Update.
                blnHostListSnapshotsRecordSetOpen = mGlob.OpenRecordSet(orsHostSnapshotsInfo, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2", oHostList, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                blnAppndHostListTableExists = mGlob.OpenConnection(oAppendHostSnapshotsInfo, strADDomainName)
                ' Read-only forward-only cursor, because the host list is walked once from start
                ' to end with MoveNext.
                blnAppendHostListRecordSetOpen = mGlob.OpenRecordSet(orsAppendHostSnapshotsInfo, strWQLQuery, oAppendHostSnapshotsInfo, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnTableExists = mGlob.OpenDBConnectionEx(oHostList, strADDomainName)
                blnHostListSnapshotsRecordSetOpen = mGlob.OpenRecordsetEx(oHostList, orsHostSnapshotsInfo, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2")
                blnAppndHostListTableExists = mGlob.OpenDBConnectionEx(oAppendHostSnapshotsInfo, strADDomainName)
                blnAppendHostListRecordSetOpen = mGlob.OpenRecordsetEx(oAppendHostSnapshotsInfo, orsAppendHostSnapshotsInfo, strWQLQuery)
            End If

            'Check Host Server & HostSnapshotsInfo Table is Available
            If blnTableExists = True Then
                ' Each nested check closes only what was opened at its level, so a later open
                ' failure still releases the earlier objects.
                If blnHostListSnapshotsRecordSetOpen = True Then
                    'Check Host & HostSnapshotsInfo List Server Recordset is Available
                    If blnAppndHostListTableExists = True Then
                        If blnAppendHostListRecordSetOpen = True Then
                            'Check Append Host & HostSnapshotsInfo List Server RecordSet is Available
                            'Read each row from this recordset
                            Do While Not mblnReportCollectionCanceled And Not orsAppendHostSnapshotsInfo.EOF

                                ' Per-host Try: a ping, version, connect or record failure ends
                                ' only this host's work, and control still reaches the progress
                                ' update and MoveNext below.
                                Try
                                    ' Pumps pending window messages only when input is waiting, so
                                    ' the dialog stays responsive and a cancel click can set
                                    ' mblnReportCollectionCanceled.
                                    If oVBInputState.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                                    'Set MGNT Scope to NUll
                                    MgntScope = Nothing
                                    'Set o_CSListEntry to null
                                    o_CSListEntry = Nothing
                                    ' Per-host objects are cleared so nothing from the previous
                                    ' host is reused if this host fails early.
                                    colLoggedOnUsers = Nothing

                                    'Getting Host Name from Append list recordset
                                    strHostName = orsAppendHostSnapshotsInfo("Host Name").Value
                                    ' The host's own domain name is written into each result row
                                    ' and passed to IsHostingComputerSystem, rather than the
                                    ' domain the scan was started for.
                                    strHostDomainName = orsAppendHostSnapshotsInfo("Domain Name").Value

                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrDomainName), vbNewLine, strHostName))

                                    'Check the computer is pinging?
                                    lErrorNumber = 0
                                    ' lErrorNumber is reset just before the ping so the code
                                    ' IsHostPinging fills in is the one passed to SetErrorInfo in
                                    ' the Else branch.
                                    If (IsHostPinging(strHostName, lErrorNumber) = True) Then

                                        'Check computer type is windows
                                        If Not (IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strHostDomainName)) Then Exit Try

                                        'get winddows verison
                                        mstrWinVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                                        ' Version strings starting with 6.0 or 6.1 use the older
                                        ' root\virtualization namespace; any other version,
                                        ' including an empty string, goes to
                                        ' root\virtualization\v2.
                                        If mstrWinVersion.StartsWith("6.0") Or mstrWinVersion.StartsWith("6.1") Then
                                            MgntScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                            blnGreaterThanWindows8 = False
                                        Else
                                            MgntScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            blnGreaterThanWindows8 = True
                                        End If
                                        ' Credentials are set only when both user name and
                                        ' password are given and the target is not this machine,
                                        ' since System.Management refuses credentials on a local
                                        ' connection.
                                        If (String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False) And (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False) Then
                                            MgntScope.Options.Username = mstrUserName
                                            MgntScope.Options.Password = mstrPassword
                                        End If

                                        ' Connect throws if the namespace cannot be reached; the
                                        ' per-host Catch then records Err.Number and
                                        ' Err.Description for this host.
                                        MgntScope.Connect()

                                        If MgntScope.IsConnected Then
                                            ' The returned dictionary's keys are used as VM names
                                            ' and its values are stored as each row's State text.
                                            colVMs = GetVMState(strHostName, mstrUserName, mstrPassword, mstrWinVersion, "", Nothing)

                                            If Not colVMs Is Nothing Then
                                                If colVMs.Count > 0 Then
                                                    'Enumerate the retrieved VMs

                                                    For Each item As KeyValuePair(Of String, String) In colVMs
                                                        strvmName = item.Key
                                                        ' A VM whose name equals the host name, ignoring
                                                        ' case, is skipped, so the host itself never gets a
                                                        ' snapshot row.
                                                        If Not String.Equals(strvmName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then

                                                            'Retrieve Snapshots only if guest name and Host name are not the same. To avoid pulling Host Snapshots 
                                                            objTargetCollection = Nothing
                                                            ' Both outputs are reset per VM so a failed lookup
                                                            ' cannot leave the previous VM's snapshots or path
                                                            ' in place.
                                                            strSnapshotRoot = ""

                                                            ' Inner Try: a snapshot query failure for one VM is
                                                            ' only logged, objTargetCollection stays Nothing,
                                                            ' and the placeholder row below is written for that
                                                            ' VM.
                                                            Try
                                                                HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strvmName, MgntScope, objTargetCollection)

                                                            Catch ex As Exception

                                                                mGlob.WriteToLog(Err.Number, ex.Message + " Collecting data for " + strvmName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                                            End Try
                                                            If Not IsNothing(objTargetCollection) Then

                                                                ' One row per returned snapshot; an empty,
                                                                ' non-Nothing collection writes no row for the VM.
                                                                For Each objReceived As ManagementBaseObject In objTargetCollection 'Enumerate through the Snapshots
                                                                    Call orsHostSnapshotsInfo.AddNew()

                                                                    orsHostSnapshotsInfo("DomainName") = strHostDomainName
                                                                    orsHostSnapshotsInfo("Host Name") = strHostName
                                                                    orsHostSnapshotsInfo("VM Name") = strvmName
                                                                    orsHostSnapshotsInfo("State") = item.Value
                                                                    ' ElementName is the snapshot's display name as
                                                                    ' given by WMI.
                                                                    orsHostSnapshotsInfo("Snapshot Name") = objReceived("ElementName")

                                                                    ' A blank CreationTime, or one that converts to the
                                                                    ' base date in the code, is stored as an empty
                                                                    ' string; OrElse keeps CDate from running on a blank
                                                                    ' value.
                                                                    If String.IsNullOrWhiteSpace(CStr(objReceived.Item("CreationTime"))) = True OrElse CDate(WMIDateToString(objReceived.Item("CreationTime"))) = CDate("#1/1/1601#") Then
                                                                        orsHostSnapshotsInfo("Creation Time") = ""
                                                                    Else
                                                                        ' WMIDateToString turns the WMI datetime into a
                                                                        ' string that CDate then parses into a date for the
                                                                        ' column.
                                                                        orsHostSnapshotsInfo("Creation Time") = CDate(WMIDateToString(objReceived.Item("CreationTime")))
                                                                    End If

                                                                    If blnGreaterThanWindows8 Then
                                                                        ' The snapshot root is looked up again for every
                                                                        ' snapshot row even though it depends only on the VM
                                                                        ' and scope, so every row of one VM gets the same
                                                                        ' path.
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRootForV2(strvmName, MgntScope, strSnapshotRoot)
                                                                    Else
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRoot(strvmName, MgntScope, strSnapshotRoot)
                                                                    End If
                                                                    orsHostSnapshotsInfo("Snapshot Path") = strSnapshotRoot
                                                                    ' Each row carries the local time it was written,
                                                                    ' not the snapshot time.
                                                                    orsHostSnapshotsInfo("Status Recorded as on") = DateTime.Now
                                                                    ' Update commits the row at once, so rows already
                                                                    ' written stay even if a later snapshot or host
                                                                    ' fails.
                                                                    orsHostSnapshotsInfo.Update()


                                                                Next

                                                            Else
                                                                ' Placeholder row with blank snapshot fields,
                                                                ' written when no snapshot collection came back, so
                                                                ' the VM and its state still appear in the report.
                                                                Call orsHostSnapshotsInfo.AddNew()
                                                                orsHostSnapshotsInfo("DomainName") = strHostDomainName
                                                                orsHostSnapshotsInfo("Host Name") = strHostName
                                                                orsHostSnapshotsInfo("VM Name") = strvmName
                                                                orsHostSnapshotsInfo("State") = item.Value
                                                                orsHostSnapshotsInfo("Snapshot Name") = ""
                                                                orsHostSnapshotsInfo("Creation Time") = ""
                                                                orsHostSnapshotsInfo("Snapshot Path") = ""
                                                                orsHostSnapshotsInfo("Status Recorded as on") = DateTime.Now
                                                                orsHostSnapshotsInfo.Update()
                                                            End If

                                                        End If
                                                    Next
                                                End If
                                            End If

                                        End If


                                    Else
                                        'Setting error info to database
                                        Call SetErrorInfo(strADDomainName, strHostName, mstrTabName, mstrTabName, lErrorNumber, "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    'Setting error info to database
                                    SetErrorInfo(strADDomainName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)

                                End Try

                                ' Progress moves once per host row whatever the outcome, including
                                ' skipped, unreachable and failed hosts, so it reaches
                                ' intMaxProgressbar when the list is fully read.
                                intProgress = intProgress + 1
                                objProcessingDlg.SetProgress(intProgress, intMaxProgressbar)

                                ' MoveNext is outside the per-host Try, so a host error cannot
                                ' stop the loop from moving on to the next row.
                                Call orsAppendHostSnapshotsInfo.MoveNext()
                            Loop


                            'RecordSet Closing
                            If ADConnectionManager.BackEndDatabase = enumBackEndDB.mdb Then
                                ' The read recordset is closed before its connection, only when it
                                ' was opened.
                                mGlob.CloseRecordset(orsAppendHostSnapshotsInfo, True)
                            Else
                                mGlob.CloseRecordsetEx(orsAppendHostSnapshotsInfo)
                            End If
                        End If

                        'Connection Closing
                        If ADConnectionManager.BackEndDatabase = enumBackEndDB.mdb Then
                            ' Reached only when both write-side checks passed, so this path closes
                            ' the read connection in the normal case.
                            mGlob.CloseConnection(oAppendHostSnapshotsInfo)
                        Else
                            mGlob.CloseDBConnectionEx(oAppendHostSnapshotsInfo)
                        End If
                    End If

                    'RecordSet Closing
                    If ADConnectionManager.BackEndDatabase = enumBackEndDB.mdb Then
                        ' The write recordset is closed once all hosts are done or the loop is
                        ' canceled.
                        mGlob.CloseRecordset(orsHostSnapshotsInfo, True)
                    Else
                        mGlob.CloseRecordsetEx(orsHostSnapshotsInfo)
                    End If
                End If

                'Connection Closing
                If ADConnectionManager.BackEndDatabase = enumBackEndDB.mdb Then
                    ' The write connection is closed last, after every recordset that used it.
                    mGlob.CloseConnection(oHostList)
                Else
                    mGlob.CloseDBConnectionEx(oHostList)
                End If
            End If
            ' Covers the case where the read connection opened but the write connection or its
            ' recordset did not, because the nested block above reaches the read connection only
            ' when both write checks passed.
            If blnAppndHostListTableExists And Not (blnTableExists And blnHostListSnapshotsRecordSetOpen) Then
                If ADConnectionManager.BackEndDatabase = enumBackEndDB.mdb Then
                    mGlob.CloseConnection(oAppendHostSnapshotsInfo)
                Else
                    ' Same close as the nested path, picked by the same back-end check so the call
                    ' matches how the connection was opened.
                    mGlob.CloseDBConnectionEx(oAppendHostSnapshotsInfo)
                End If
            End If

        Catch ex As Exception
            'Writing error info to log

            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
        End Try

    End Sub

#End Region

End Class
