' Walks a stored list of host computers and, for each reachable Hyper-V host, lists its virtual
' machines over WMI, reads each VM's snapshots and writes one row per snapshot to the snapshot
' network info table. For running VMs each row also carries the snapshot's network adapter, switch
' connection and advanced adapter settings. Two database connections are opened: one reads the
' host list chosen by intList, and the other writes rows through a recordset opened on an empty
' query. Host-level failures are recorded through SetErrorInfo and the loop moves on to the next
' host. The dialog shows progress, and the cancel flag is checked before each host.
Imports System.Management
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' intList picks the host table: 0 reads tblServers in domain mode (after GetComputersInDomain
    ''' runs) or tblADServers otherwise, 1 reads tblDomainSummaryHostsList, and 2 reads
    ''' tblProfileComputerList filtered by the scan profile name. strConnectionString is used for
    ''' reading, for writing and for error records alike.
    ''' </summary>
    Private Sub GetSnapshotsNetworkReport(ByVal intList As Short, ByVal strConnectionString As String)
        ' Starts at 0 and counts hosts handled, including failed ones, so progress reaches
        ' intNumber when the list is exhausted.
        Dim intCounter As Integer
        Dim strComputerList As String
        Dim enuConMGRConnStatus As ConMGRConnectionStatusEnum
        Dim strSQL As String
        Dim strWhereClause As String
        Dim objDummy As Object = Nothing
        Dim strHostName As String
        Dim strDomainName As String
        Dim objActiveConnection As Object = Nothing
        Dim objHostListConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim objHostListRecordSet As Object = Nothing
        ' These four flags record which opens succeeded, so that the cleanup below closes only
        ' what was actually opened.
        Dim blnOpenDBConnection As Boolean = False
        Dim blnOpenHostListConnection As Boolean = False
        Dim blnOpenRecordSet As Boolean = False
        Dim blnOpenHostListRecordSet As Boolean = False
        Dim intNumber As Integer
        Dim mstrTableName As String = ""
        Dim strVirtualMachineName As String = String.Empty
        Dim strWinVer As String
        Dim strAdapter As String
        Dim strConnection As String
        Dim strMACAddressSPoofing As String = ""
        Dim strDHCPGuard As String = ""
        Dim strVirtualSwitch As String
        Dim strRouterGuard As String = ""
        Dim strPortMirroring As String = ""
        Dim strNICTeaming As String = ""
        ' Keys are VM names and values are state strings; a value of "Running" decides whether
        ' network details are queried for that VM's snapshots.
        Dim dicListofRunningVMs As New Dictionary(Of String, String)
        Dim dicLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
        Dim strVMErrorInfo As String = String.Empty
        Dim objSnapshots() As System.Management.ManagementBaseObject
        Dim strVirtualizationScopePath As String
        Dim objWMIManagementScope As ManagementScope
        Dim objSnapshotManagementScope As ManagementScope
        Dim objManagementPath As ManagementPath
        Dim strConnectionType As String
        Dim objInstance As ManagementBaseObject
        Dim blnIsWindows2012OrAbove As Boolean
        ' Kept as a method-level variable because the snapshot loop reads CDKey.Value to test the
        ' current VM's state.
        Dim CDKey As KeyValuePair(Of String, String)

        Try
            enuConMGRConnStatus = ConMGRConnectionStatusEnum.ConMGRConnectionStatusNotConnected

            ' Every host query is limited to the current domain; Quotes turns the domain name into
            ' an SQL string literal.
            strWhereClause = "DomainName = " & mGlob.Quotes(mstrDomainName)

            Select Case intList
                Case 0
                    ' All table names share the prefix from GetSQLTablesPrefixName("Snapshots",
                    ' TimeStamp), so this run reads and writes tables of the same prefix.
                    If EnumMode = HyperV_EnumModes.eDomain Then
                        GetComputersInDomain(mstrDomainName, strConnectionString, "Snapshots", TimeStamp)
                        strComputerList = strConnectionString
                        mstrTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                    Else
                        strComputerList = strConnectionString
                        mstrTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                    End If
                Case 1
                    strComputerList = strConnectionString
                    mstrTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
                Case 2
                    strComputerList = strConnectionString
                    mstrTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                    ' The profile filter uses mstrScanProfileName as the profile name.
                    strWhereClause = strWhereClause & " AND [Profile Name] = " & mGlob.Quotes(Me.mstrScanProfileName)
            End Select

            ' The same where clause is passed to GetRecordCount below, so the progress maximum
            ' matches the number of rows the loop will visit.
            strSQL = "SELECT * from " & mstrTableName & " WHERE " & strWhereClause

            ' For example, with 12 matching hosts the bar maximum becomes 12 and the dialog shows
            ' 0 of 12 before the first host is processed.
            intNumber = mfunctions.GetRecordCount(mstrTableName, strConnectionString, "Snapshots", strWhereClause) 'Return # of AD Servers
            objProcessingDlg.SetMaxProgressBarValue(intNumber)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(intCounter, intNumber)

            If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                blnOpenDBConnection = OpenConnection(objActiveConnection, strConnectionString)
                ' The condition 1=2 matches no rows, so the recordset opens empty but with the
                ' table's columns and serves only for AddNew and Update. The host list is opened
                ' forward-only and read-only, since it is only read once in order.
                blnOpenRecordSet = OpenRecordSet(objRecordSet, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotNetworkInfo where 1=2", objActiveConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                blnOpenHostListConnection = OpenConnection(objHostListConnection, strConnectionString)
                blnOpenHostListRecordSet = OpenRecordSet(objHostListRecordSet, strSQL, objHostListConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                ' For non-Access backends the Ex helpers are used, and no cursor or lock options
                ' are passed.
                blnOpenDBConnection = OpenDBConnectionEx(objActiveConnection, strConnectionString)
                blnOpenRecordSet = OpenRecordsetEx(objActiveConnection, objRecordSet, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotNetworkInfo where 1=2")

                blnOpenHostListConnection = OpenDBConnectionEx(objHostListConnection, strConnectionString)
                blnOpenHostListRecordSet = OpenRecordsetEx(objHostListConnection, objHostListRecordSet, strSQL)
            End If

            ' The nesting means each resource is closed only after everything that depends on it
            ' has finished.
            If blnOpenDBConnection Then
                If blnOpenRecordSet Then
                    If blnOpenHostListConnection Then
                        If blnOpenHostListRecordSet Then
                            'Fill the recordset with the list of Computers
                            Do While Not mblnReportCollectionCanceled And Not objHostListRecordSet.EOF
                                Try
                                    ' GetInputState reports pending input in the thread's queue;
                                    ' DoEvents runs only then, letting the dialog repaint and
                                    ' react to a cancel without pumping messages on every pass.
                                    If GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    ' Cleared for each host so a scope or path left over from the
                                    ' previous host is never reused.
                                    objWMIManagementScope = Nothing
                                    objSnapshotManagementScope = Nothing
                                    objManagementPath = Nothing
                                    dicLoggedOnUsers = Nothing
                                    ' The host list names its columns "Host Name" and "Domain
                                    ' Name", while the output table uses "DomainName".
                                    strHostName = objHostListRecordSet("Host Name").Value
                                    strDomainName = objHostListRecordSet("Domain Name").Value

                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))

                                    ' IsHostPinging fills dwLastErrNumber on failure; that number
                                    ' is what gets recorded in the error row further down.
                                    Dim dwLastErrNumber As Int64 = 0
                                    If IsHostPinging(strHostName, dwLastErrNumber) Then
                                        ' A host that answers but fails this check is skipped with
                                        ' no error row written.
                                        If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then

                                            '--------------------------------------------------------------------------------
                                            '1. Get Operating System's Operating Version (to use to determine the WMIV2 Namespace)
                                            strWinVer = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            strWinVer = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            ' Version strings starting with 6.0 or 6.1 (Windows
                                            ' Server 2008 and 2008 R2) use the original
                                            ' root\virtualization namespace; anything else, such
                                            ' as "6.2.9200" or "10.0", uses
                                            ' root\virtualization\v2.
                                            If strWinVer.StartsWith("6.0") Or strWinVer.StartsWith("6.1") Then
                                                strVirtualizationScopePath = "\\" & strHostName & "\root\virtualization"
                                                objWMIManagementScope = New Management.ManagementScope(strVirtualizationScopePath)
                                            Else
                                                strVirtualizationScopePath = "\\" & strHostName & "\root\virtualization\v2"
                                                objWMIManagementScope = New Management.ManagementScope(strVirtualizationScopePath)
                                            End If

                                            ' Explicit credentials are set only when both user
                                            ' name and password are present and the host is not
                                            ' the local machine, since WMI refuses user
                                            ' credentials on local connections.
                                            If (Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword)) And (Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                                                objWMIManagementScope.Options.Username = mstrUserName
                                                objWMIManagementScope.Options.Password = mstrPassword
                                            End If

                                            ' A failed Connect throws, and the per-host catch
                                            ' below records the error against the host.
                                            objWMIManagementScope.Connect()

                                            If objWMIManagementScope.IsConnected Then
                                                ' The Windows version is passed along so the state
                                                ' query uses the same namespace family as the scope
                                                ' above.
                                                dicListofRunningVMs = GetVMState(strHostName, mstrUserName, mstrPassword, strWinVer, "", Nothing)

                                                If Not dicListofRunningVMs Is Nothing Then

                                                    If dicListofRunningVMs.Count > 0 Then
                                                        For Each CDKey In dicListofRunningVMs
                                                            strVirtualMachineName = CDKey.Key
                                                            ' An entry whose name equals the host's own name is
                                                            ' skipped, so only the other entries produce rows.
                                                            If Not String.Equals(strVirtualMachineName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                                                ' Reset before each lookup so that, if the lookup
                                                                ' throws, the previous VM's snapshots are not
                                                                ' written under this VM.
                                                                objSnapshots = Nothing
                                                                strVMErrorInfo = ""
                                                                Try
                                                                    ' A failure here is only logged; objSnapshots stays
                                                                    ' Nothing, so the VM still gets the blank row
                                                                    ' written in the Else branch.
                                                                    VMSummaryInformation.GetSnapshotsInformation(strVirtualMachineName, objWMIManagementScope, objSnapshots)

                                                                Catch ex As Exception
                                                                    mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVirtualMachineName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")

                                                                End Try

                                                                If Not IsNothing(objSnapshots) Then
                                                                    strAdapter = ""
                                                                    ' One output row is added per snapshot returned for
                                                                    ' the VM.
                                                                    For Each objInstance In objSnapshots
                                                                        Dim strSnapshotName As String = ""

                                                                        ' AddNew starts a new row, and it is committed by
                                                                        ' the Update after all columns are set.
                                                                        objRecordSet.AddNew()
                                                                        objRecordSet("DomainName") = strDomainName
                                                                        objRecordSet("Host Name") = strHostName
                                                                        objRecordSet("VM Name") = strVirtualMachineName
                                                                        objRecordSet("Snapshot Name") = objInstance("ElementName")
                                                                        strSnapshotName = objInstance("ElementName")

                                                                        ' A fresh scope is built for each snapshot with the
                                                                        ' same namespace choice as the host scope;
                                                                        ' blnIsWindows2012OrAbove picks which set of helper
                                                                        ' calls runs below.
                                                                        If strWinVer.StartsWith("6.0") Or strWinVer.StartsWith("6.1") Then
                                                                            strVirtualizationScopePath = "\\" & strHostName & "\root\virtualization"
                                                                            objSnapshotManagementScope = New Management.ManagementScope(strVirtualizationScopePath)
                                                                            blnIsWindows2012OrAbove = False
                                                                        Else
                                                                            strVirtualizationScopePath = "\\" & strHostName & "\root\virtualization\v2"
                                                                            objSnapshotManagementScope = New Management.ManagementScope(strVirtualizationScopePath)
                                                                            blnIsWindows2012OrAbove = True
                                                                        End If

                                                                        ' Unlike the host scope, this scope also enables
                                                                        ' privileges and impersonation when credentials are
                                                                        ' applied.
                                                                        If (Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword)) And (Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                                                                            objSnapshotManagementScope.Options.Username = mstrUserName
                                                                            objSnapshotManagementScope.Options.Password = mstrPassword
                                                                            objSnapshotManagementScope.Options.EnablePrivileges = True
                                                                            objSnapshotManagementScope.Options.Impersonation = Management.ImpersonationLevel.Impersonate
                                                                        End If

                                                                        ' Cleared for each snapshot so values from the
                                                                        ' previous snapshot never carry over when the VM is
                                                                        ' not running or a lookup fails partway.
                                                                        strAdapter = ""
                                                                        strConnection = ""
                                                                        strConnectionType = ""
                                                                        strVirtualSwitch = ""
                                                                        strMACAddressSPoofing = ""
                                                                        strDHCPGuard = ""
                                                                        strNICTeaming = ""
                                                                        strRouterGuard = ""
                                                                        strPortMirroring = ""
                                                                        ' Network details are queried only when the VM's
                                                                        ' state string is exactly "Running"; for any other
                                                                        ' state the row is written with these fields blank.
                                                                        If CDKey.Value = "Running" Then

                                                                            Try
                                                                                objSnapshotManagementScope.Connect()
                                                                                If blnIsWindows2012OrAbove Then
                                                                                    VMSummaryInformation.GetSnapshotNetworkAdapter(strSnapshotName, objSnapshotManagementScope, strAdapter)
                                                                                    VMSummaryInformation.GetSnapShotNetworkAdvancedFeatures(strSnapshotName, objSnapshotManagementScope, strMACAddressSPoofing, strDHCPGuard, strRouterGuard, strPortMirroring, strNICTeaming)
                                                                                    ' On the v2 namespace the switch lookup takes both
                                                                                    ' scopes and fills the connection and its type; the
                                                                                    ' v1 branch below fills the connection and
                                                                                    ' strVirtualSwitch instead, so the connection type
                                                                                    ' stays empty there.
                                                                                    VMSummaryInformation.GetSnapVirtualSwitch(strSnapshotName, objWMIManagementScope, objSnapshotManagementScope, strConnection, strConnectionType)
                                                                                Else
                                                                                    VMSummaryInformation.GetSnapshotNetworkAdapter(strSnapshotName, objSnapshotManagementScope, strAdapter)
                                                                                    VMSummaryInformation.GetSnapShotNetworkAdvancedFeaturesV(strSnapshotName, objSnapshotManagementScope, strMACAddressSPoofing, strDHCPGuard, strRouterGuard, strPortMirroring, strNICTeaming)
                                                                                    VMSummaryInformation.GetVirtualSwitchForV(strSnapshotName, objSnapshotManagementScope, strConnection, strVirtualSwitch)
                                                                                End If
                                                                            Catch ex As Exception
                                                                                ' Any failure in the connection or the three lookups is logged against
                                                                                ' the VM. Values filled before the failure are kept,
                                                                                ' and the row is still written.
                                                                                SetErrorInfo(strConnectionString, strVirtualMachineName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReport", "Snapshots", TimeStamp)
                                                                            End Try

                                                                        End If

                                                                        ' Columns are written after the lookups whether or
                                                                        ' not they succeeded, so a partly filled row is
                                                                        ' still saved.
                                                                        objRecordSet("Adapter") = strAdapter
                                                                        objRecordSet("Connection") = strConnection
                                                                        'Connection Type
                                                                        If Not String.IsNullOrWhiteSpace(strConnection) Then
                                                                            objRecordSet("Connection Type") = strConnectionType
                                                                        End If
                                                                        objRecordSet("MAC Address Spoofing") = strMACAddressSPoofing
                                                                        objRecordSet("DHCP Guard") = strDHCPGuard
                                                                        objRecordSet("Router Guard") = strRouterGuard
                                                                        objRecordSet("Port Mirroring Mode") = strPortMirroring
                                                                        objRecordSet("NIC Teaming") = strNICTeaming
                                                                        ' Recorded with the local clock at the moment the
                                                                        ' row is written.
                                                                        objRecordSet("Status Recorded as on") = Date.Now
                                                                        objRecordSet.Update()
                                                                    Next

                                                                Else
                                                                    ' A VM whose snapshot lookup returned nothing still
                                                                    ' gets one row with empty snapshot and network
                                                                    ' fields, so it appears in the report.
                                                                    objRecordSet.AddNew()
                                                                    objRecordSet("DomainName") = strDomainName
                                                                    objRecordSet("Host Name") = strHostName
                                                                    objRecordSet("VM Name") = strVirtualMachineName
                                                                    objRecordSet("Snapshot Name") = ""
                                                                    objRecordSet("Adapter") = ""
                                                                    objRecordSet("Connection") = ""
                                                                    objRecordSet("Connection Type") = ""
                                                                    objRecordSet("MAC Address Spoofing") = ""
                                                                    objRecordSet("DHCP Guard") = ""
                                                                    objRecordSet("Router Guard") = ""
                                                                    objRecordSet("Port Mirroring Mode") = ""
                                                                    objRecordSet("NIC Teaming") = ""
                                                                    objRecordSet("Status Recorded as on") = Date.Now
                                                                    objRecordSet.Update()
                                                                End If

                                                            End If
                                                        Next

                                                    End If
                                                End If
                                            End If

                                        End If
                                    Else
                                        ' A host that does not answer the ping is recorded with
                                        ' the error number from IsHostPinging and a fixed message.
                                        SetErrorInfo(strConnectionString, strHostName, mstrTabName, mstrTabName, dwLastErrNumber, "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReport", "Snapshots", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Any other failure while handling a host, including WMI
                                    ' connect errors and recordset writes, is recorded against the
                                    ' host and the loop continues with the next host.
                                    SetErrorInfo(strConnectionString, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReport", "Snapshots", TimeStamp)
                                End Try

                                ' The counter and MoveNext run after the Try block, so a failing
                                ' host still advances both progress and the host list.
                                intCounter = intCounter + 1
                                objProcessingDlg.SetProgress(intCounter, intNumber)
                                objHostListRecordSet.MoveNext()
                            Loop
                            ' The host list recordset is closed once the loop ends, whether it ran
                            ' out of rows or was cancelled.
                            If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                                CloseRecordset(objHostListRecordSet, True)
                            Else
                                CloseRecordsetEx(objHostListRecordSet)
                            End If
                        End If
                        If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                            CloseConnection(objHostListConnection)
                        Else
                            CloseDBConnectionEx(objHostListConnection)
                        End If
                    End If
                    ' The writing recordset is closed after the host list resources, once all rows
                    ' have been added.
                    If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                        CloseRecordset(objRecordSet, True)
                    Else
                        CloseRecordsetEx(objRecordSet)
                    End If

                Else
                    ' Reached when the writing recordset failed to open; the host list recordset
                    ' and connection are closed if they were opened.
                    If blnOpenHostListRecordSet Then
                        If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                            CloseRecordset(objHostListRecordSet, True)
                        Else
                            CloseRecordsetEx(objHostListRecordSet)
                        End If
                    End If
                    If blnOpenHostListConnection Then
                        If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                            CloseConnection(objHostListConnection)
                        Else
                            CloseDBConnectionEx(objHostListConnection)
                        End If
                    End If
                End If
                ' The main connection is closed whenever it opened, whatever happened to the
                ' recordsets.
                If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                    CloseConnection(objActiveConnection)
                Else
                    CloseDBConnectionEx(objActiveConnection)
                End If

            End If
            ' Covers the case where the host list connection opened but the main connection did
            ' not, which skips the nested block above.
            If blnOpenHostListConnection And Not blnOpenDBConnection Then
                If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                    CloseConnection(objHostListConnection)
                Else
                    CloseDBConnectionEx(objHostListConnection)
                End If
            End If

        Catch ex As Exception
            ' Errors outside the per-host handler, such as in the record count or the opening
            ' steps, are logged here and not rethrown, so the caller is not told of the failure.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReport")

        End Try

    End Sub

End Class
