' Reads a filtered list of hosts from the backend database and, for each host that answers a ping
' and is a hosting computer system, connects to its Hyper-V WMI namespace. It lists the host's VMs
' and writes one row per VM snapshot into tblSnapshotIntegrationInfo, or one blank row for a VM
' with no snapshot list. Two separate connections are used: a read-only recordset walks the host
' list while an empty, updatable recordset receives the inserts. A failing host is recorded
' through SetErrorInfo and the loop goes on, and the progress dialog moves once per host. The
' cancel flag is checked before each host. The recordsets and connections are closed through the
' helper family that matches the backend type.
Option Explicit On

Imports Microsoft.Win32

Imports System
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Windows.Forms

Imports System.Management
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Runtime.InteropServices
Imports System.Security

Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' CollectionMode chooses which host table is read. BackendDB is the database passed to every
    ''' helper, so counting, reading hosts, inserting rows and logging errors all go to the same
    ''' place.
    ''' </summary>
    Private Sub GetSnapshotsIntegrationReport(ByVal CollectionMode As Int16, ByVal BackendDB As String)
        Dim intProgress As Integer = 0
        Dim TargetDatabaseADOConn As Object = Nothing
        Dim HostListADOConn As Object = Nothing
        Dim strADOQuery As String = ""
        Dim TargetDB_RS As Object = Nothing
        Dim HostList_RS As Object = Nothing
        Dim strHostName As String = Nothing
        Dim strOutputFileName As String = Nothing
        Dim blnADOConnection As Boolean = False
        Dim blnHostListADOConnection As Boolean = False
        Dim blnRecordSet As Boolean = False
        Dim blnHostListRecordSet As Boolean = False
        Dim sql As String
        Dim dict As New Dictionary(Of String, String)
        Dim strVMName As String = String.Empty
        Dim strVMState As String = String.Empty
        Dim strOSshutdown As String = String.Empty
        Dim strTimeSync As String = String.Empty
        Dim strData As String = String.Empty
        Dim strHeartBeat As String = String.Empty
        Dim strBackup As String = String.Empty
        Dim strActualVMName As String = String.Empty
        Dim errorValue As String
        Dim strWin8Plus As String = String.Empty
        Dim strQuery As String
        Dim advancedSettingList As Dictionary(Of String, LoggedOnUsersDetails)
        Dim advancescope As ManagementPath
        Dim intRecordCount As Integer
        Dim entrycount As Long
        Dim scope As System.Management.ManagementScope
        Try
            ' Every mode filters its host table by the current domain. Mode 2 also appends a
            ' profile-name condition to this same clause. The clause is shared by the count at 79
            ' and the SELECT at 78, so both see the same rows.
            strQuery = "DomainName = " & mGlob.Quotes(mstrDomainName)
            ' Mode 0 uses the server list, which is filled first from the domain when EnumMode is
            ' 0, or otherwise tblADServers. Mode 1 uses the domain summary hosts, and mode 2 uses
            ' the computers of profile mstrScanProfileName.
            Select Case CollectionMode
                Case 0
                    If EnumMode = 0 Then
                        ' With EnumMode 0 the server table is refilled from the domain before it
                        ' is read. The other branch reads tblADServers as it already stands.
                        HyperVUtilities.GetComputersInDomain(mstrDomainName, BackendDB, "Snapshots", TimeStamp)
                        strOutputFileName = BackendDB
                        strADOQuery = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                    Else
                        strOutputFileName = BackendDB
                        strADOQuery = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                    End If
                Case 1
                    strOutputFileName = BackendDB
                    strADOQuery = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
                Case 2
                    strOutputFileName = BackendDB
                    strADOQuery = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                    strQuery = strQuery & " AND [Profile Name] = " & mGlob.Quotes(mstrScanProfileName)
            End Select
            ' The result has the form "SELECT * from <prefix>tblServers WHERE DomainName = ..."
            ' and is used only for the read-only host recordset.
            sql = String.Format("SELECT * from {0} WHERE {1}", strADOQuery, strQuery)
            ' The count is taken with the same table and filter as the SELECT, so the progress
            ' maximum matches the loop. For example, 5 matching hosts give a maximum of 5, and
            ' each host adds 1 at 201 whether it succeeds or fails.
            intRecordCount = HyperVUtilities.GetRecordCount(strADOQuery, BackendDB, "Snapshots", strQuery)
            objProcessingDlg.SetMaxProgressBarValue(intRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(intProgress, intRecordCount)
            ' The backend type picks between two helper families for opening. The same test is
            ' repeated at every close so that each object is released by the family that opened
            ' it.
            If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.ACCESS Then
                blnADOConnection = mGlob.OpenConnection(TargetDatabaseADOConn, BackendDB)
                ' "where 1=2" matches no row, so the recordset opens empty but carries the table's
                ' columns. It is used only for AddNew/Update, and optimistic locking lets it
                ' accept inserts.
                blnRecordSet = mGlob.OpenRecordSet(TargetDB_RS, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotIntegrationInfo" & " where 1=2", TargetDatabaseADOConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                blnHostListADOConnection = mGlob.OpenConnection(HostListADOConn, BackendDB)
                ' The host list gets its own connection and a forward-only, read-only recordset,
                ' so walking hosts never shares a cursor with the inserts.
                blnHostListRecordSet = mGlob.OpenRecordSet(HostList_RS, sql, HostListADOConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnADOConnection = mGlob.OpenDBConnectionEx(TargetDatabaseADOConn, BackendDB)
                blnRecordSet = mGlob.OpenRecordsetEx(TargetDatabaseADOConn, TargetDB_RS, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotIntegrationInfo" & " where 1=2")
                blnHostListADOConnection = mGlob.OpenDBConnectionEx(HostListADOConn, BackendDB)
                blnHostListRecordSet = mGlob.OpenRecordsetEx(HostListADOConn, HostList_RS, sql)
            End If
            If (blnADOConnection = True) Then
                If blnRecordSet Then
                    If (blnHostListADOConnection = True) Then
                        If blnHostListRecordSet Then
                            ' The loop stops at the end of the host list or once the cancel flag
                            ' is set. The flag is read only here, so a host that has already
                            ' started is finished before the loop stops.
                            While (mblnReportCollectionCanceled = False And HostList_RS.EOF = False)
                                Try
                                    ' Messages are pumped only when input is pending. This keeps
                                    ' the dialog responsive, and it is how a cancel click can set
                                    ' the flag between hosts.
                                    If NativeMethods.GetInputState() Then
                                        Application.DoEvents()
                                    End If
                                    ' These are reset for each host so nothing from the previous
                                    ' host is reused if this host fails before they are assigned
                                    ' again.
                                    scope = Nothing
                                    advancescope = Nothing
                                    advancedSettingList = Nothing
                                    strHostName = CStr(HostList_RS("Host Name").Value)
                                    Dim strDomainName As String = CStr(HostList_RS("Domain Name").Value)
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrDomainName), vbNewLine, strHostName))
                                    ' entrycount is reset to 0 before the ping check. Its value
                                    ' after the check is what SetErrorInfo receives at 196 when
                                    ' the host does not answer.
                                    entrycount = 0
                                    If HyperVUtilities.IsHostPinging(strHostName, entrycount) Then
                                        'if not pinging then changes shouldn't be made
                                        If HyperVUtilities.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                                            strWin8Plus = HyperVUtilities.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            ' Version strings starting with 6.0 or 6.1 use the
                                            ' older root\virtualization namespace. Any other
                                            ' string, such as one starting with 6.2 or 10.0, uses
                                            ' root\virtualization\v2.
                                            If (strWin8Plus.StartsWith("6.0") Or strWin8Plus.StartsWith("6.1")) Then
                                                scope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                            Else
                                                scope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            End If
                                            ' Explicit credentials are set only when both user
                                            ' name and password are given and the host is not the
                                            ' local machine. WMI refuses user credentials on local
                                            ' connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                scope.Options.Username = mstrUserName
                                                scope.Options.Password = mstrPassword
                                            End If
                                            ' Connect throws when the host cannot be reached or
                                            ' rejects the credentials. That exception is caught at
                                            ' 198, recorded against the host, and the loop
                                            ' continues with the next host.
                                            scope.Connect()
                                            If (scope.IsConnected) Then
                                                ' The result maps each VM name to its state text. A
                                                ' Nothing or empty map writes no rows for this host.
                                                dict = HyperVUtilities.GetVMState(strHostName, mstrUserName, mstrPassword, strWin8Plus, "", Nothing)

                                                If Not (dict Is Nothing) Then
                                                    If (dict.Count > 0) Then

                                                        For Each pair As KeyValuePair(Of String, String) In dict 'Process for each VM
                                                            strVMName = pair.Key
                                                            ' An entry whose name equals the host name is
                                                            ' skipped, so only guest entries produce rows.
                                                            If (Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase)) Then
                                                                Dim objColItems As ManagementBaseObject() = Nothing
                                                                Dim objResults As String = ""
                                                                'get information of VM snapshots
                                                                Try
                                                                    ' A failure here is logged and objColItems stays
                                                                    ' Nothing. That VM then gets the placeholder row at
                                                                    ' 175, and the remaining VMs of the host are still
                                                                    ' processed.
                                                                    VMSummaryInformation.GetSnapshotsInformation(strVMName, scope, objColItems)
                                                                Catch exp As Exception
                                                                    mGlob.WriteToLog(Err.Number, exp.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReport")
                                                                End Try
                                                                Dim ElementName As String = ""
                                                                Dim ProcessID As UInt16 = Nothing
                                                                Dim Handle As String = ""

                                                                If (IsNothing(objColItems) = False) Then  'Process of each snapshot of VM
                                                                    For Each item As ManagementBaseObject In objColItems
                                                                        'Fill the 'tblSnapshotIntegrationInfo' table
                                                                        TargetDB_RS.AddNew()
                                                                        TargetDB_RS("DomainName") = strDomainName
                                                                        TargetDB_RS("Host Name") = strHostName
                                                                        TargetDB_RS("VM Name") = strVMName
                                                                        ' A snapshot's ElementName is its display name. It
                                                                        ' is stored as the row's snapshot name and also
                                                                        ' passed to GetSnapShotIntegration as the object to
                                                                        ' query.
                                                                        TargetDB_RS("Snapshot Name") = item.Item("ElementName")
                                                                        strActualVMName = CStr(item.Item("ElementName"))
                                                                        ' The five status fields are cleared for each
                                                                        ' snapshot. Without this, a snapshot of a VM that is
                                                                        ' not running, or one whose lookup fills nothing,
                                                                        ' would inherit the previous snapshot's values.
                                                                        strOSshutdown = ""
                                                                        strTimeSync = ""
                                                                        strData = ""
                                                                        strHeartBeat = ""
                                                                        strBackup = ""
                                                                        'get the status of Snapshot integration
                                                                        If (pair.Value = "Running") Then
                                                                            ' Integration status is queried only when the VM's
                                                                            ' state text is exactly "Running". For any other
                                                                            ' state the five columns are written as empty
                                                                            ' strings.
                                                                            VMSummaryInformation.GetSnapShotIntegration(strActualVMName, scope, strOSshutdown, strTimeSync, strData, strHeartBeat, strBackup)
                                                                        End If
                                                                        TargetDB_RS("Operating system shutdown") = strOSshutdown
                                                                        TargetDB_RS("Time synchronization") = strTimeSync
                                                                        TargetDB_RS("Data Exchange") = strData
                                                                        TargetDB_RS("Heartbeat") = strHeartBeat
                                                                        TargetDB_RS("Backup (Volume snapshot)") = strBackup
                                                                        ' Each row is stamped with the local time at
                                                                        ' insertion, so rows from one run can differ by the
                                                                        ' time taken to query the hosts.
                                                                        TargetDB_RS("Status Recorded as on") = DateTime.Now

                                                                        ' Update commits each row at once, so rows written
                                                                        ' before a later failure on the same host stay in
                                                                        ' the table.
                                                                        TargetDB_RS.Update()
                                                                        errorValue = ""
                                                                    Next
                                                                Else 'Process when no snapshot is created for that VM
                                                                    ' A VM without a snapshot list still gets one row
                                                                    ' with an empty snapshot name and empty status
                                                                    ' columns, so every VM reached here appears in the
                                                                    ' table.
                                                                    TargetDB_RS.AddNew()
                                                                    TargetDB_RS("DomainName") = strDomainName
                                                                    TargetDB_RS("Host Name") = strHostName
                                                                    TargetDB_RS("VM Name") = strVMName
                                                                    TargetDB_RS("Snapshot Name") = ""
                                                                    TargetDB_RS("Operating system shutdown") = ""
                                                                    TargetDB_RS("Time synchronization") = ""
                                                                    TargetDB_RS("Data Exchange") = ""
                                                                    TargetDB_RS("Heartbeat") = ""
                                                                    TargetDB_RS("Backup (Volume snapshot)") = ""
                                                                    TargetDB_RS("Status Recorded as on") = DateTime.Now
                                                                    TargetDB_RS.Update()
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If

                                    Else
                                        ' Only a failed ping is recorded here. A host that pings
                                        ' but fails the hosting check at 112 is skipped without an
                                        ' error row.
                                        HyperVUtilities.SetErrorInfo(BackendDB, strHostName, mstrTabName, mstrTabName, entrycount, "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReport", "Snapshots", TimeStamp)
                                    End If
                                Catch exc As Exception
                                    ' Any exception while processing one host is recorded against
                                    ' that host. The progress step and MoveNext sit after this
                                    ' Try, so a failing host never stalls the loop.
                                    HyperVUtilities.SetErrorInfo(BackendDB, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReport", "Snapshots", TimeStamp)
                                End Try
                                intProgress += 1
                                objProcessingDlg.SetProgress(intProgress, intRecordCount)
                                HostList_RS.MoveNext()
                            End While
                            ' The host list recordset is closed only when it was opened
                            ' successfully, using the helper family that matches the backend type.
                            If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.ACCESS Then mGlob.CloseRecordset(HostList_RS, True) Else mGlob.CloseRecordsetEx(HostList_RS)
                        End If
                        If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.ACCESS Then
                            mGlob.CloseConnection(HostListADOConn)
                        Else
                            mGlob.CloseDBConnectionEx(HostListADOConn)
                        End If
                    End If
                    ' The insert recordset is closed before its connection, the reverse of the
                    ' order in which they were opened.
                    If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.ACCESS Then mGlob.CloseRecordset(TargetDB_RS, True) Else mGlob.CloseRecordsetEx(TargetDB_RS)
                End If
                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.ACCESS Then
                    mGlob.CloseConnection(TargetDatabaseADOConn)
                Else
                    mGlob.CloseDBConnectionEx(TargetDatabaseADOConn)
                End If
            End If
            ' This closes the host list connection when the nested block above never reached its
            ' own close. That happens when the target connection or target recordset failed to
            ' open. When both target opens succeed, the block above has already closed this
            ' connection, so the condition is false.
            If blnHostListADOConnection And Not (blnADOConnection And blnRecordSet) Then
                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.ADConnectionManager.DBType.ACCESS Then
                    mGlob.CloseConnection(HostListADOConn)
                Else
                    mGlob.CloseDBConnectionEx(HostListADOConn)
                End If
            End If
        Catch exc As Exception
            ' This catches failures outside the per-host loop, such as in counting or opening
            ' connections, and logs them without rethrowing, so the caller continues normally.
            mGlob.WriteToLog(Err.Number, exc.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReport")
        End Try
    End Sub

End Class
