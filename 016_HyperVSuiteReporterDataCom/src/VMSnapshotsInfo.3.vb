' Collects, for each Hyper-V host listed in a chosen server table, its virtual machines, their
' snapshots and the access rules on the snapshot folder, and stores one row per rule in the
' snapshots ACL table. One method does all the work, reading host rows through one connection and
' appending result rows through a second connection to the same database.
' ADConnectionManager.BackEndDatabase picks between two sets of database helpers. Errors are
' caught per snapshot folder, per host and for the whole run, so one failing host does not stop
' the loop. A progress dialog moves forward once per host row.
Imports System.Management
Imports System.IO
Imports System.Threading
Imports System.Security
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase


#Region "Private functions"
    ''' <summary>
    ''' Values 0, 1 and 2 of lDataSetCode choose the host table: 0 uses tblServers (filled here
    ''' first) or tblADServers depending on EnumMode, 1 uses the summary host list, and 2 uses the
    ''' profile computer list, filtered by profile name as well as domain.
    ''' </summary>
    Private Sub GetVMSnapshotInformation(ByVal lDataSetCode As Short, ByVal strSQLiteDatabaseName As String)
        Dim lProgressbarValue As Integer
        Dim arrComputerNames As String
        Dim strSQL, strDomainName, strHostDomainName, strVMHost, strVMName As String
        Dim blnMoreData, blnMoreDataACL As Boolean
        ' objRSACL walks the host rows read-only, while objRs is an empty, updatable view of
        ' tblSnapshotsACLInfo that receives the new result rows.
        Dim objRs, objRSACL, objRsTemp As Object
        Dim objConnection, objConnectionACL As Object
        Dim isConnTaken, isConnTakenACL As Boolean
        Dim recsToUpdate As Integer
        Dim strUpdateSQL As String = ""
        Dim objSnapConfig As ManagementBaseObject
        Dim eProtStat As ConMGRConnectionStatus
        Dim strOSVersion As String
        Dim enableVMMigrationForV2 As Boolean
        ' Keyed by VM name, with the VM's state text as value; the state is copied into every row
        ' written for that VM.
        Dim lstVMState As New Dictionary(Of String, String)
        Dim strSnapshotDataPath As String
        Dim strPermission, strAccessType, strUsername, strInherited As String

        ' Every handle and flag gets a known value before the Try, so the Finally block can safely
        ' test blnMoreDataACL even when an exception happens before any connection is opened.
        objConnection = Nothing
        objRs = Nothing
        objConnectionACL = Nothing
        objRSACL = Nothing
        objRsTemp = Nothing
        blnMoreData = False
        isConnTaken = False
        blnMoreDataACL = False
        isConnTakenACL = False
        strVMName = String.Empty
        strSnapshotDataPath = String.Empty
        strPermission = String.Empty
        strAccessType = String.Empty
        strUsername = String.Empty
        strInherited = String.Empty
        strOSVersion = String.Empty
        Try
            eProtStat = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            ' The same fragment serves as the WHERE clause of strSQL and as the filter for
            ' GetRecordCount, so the progress maximum equals the number of host rows the loop
            ' reads.
            strDomainName = "DomainName = " & Quotes(mstrDomainName)
            If lDataSetCode = 0 Then
                'Get the desired Computers from the Selected Domain
                'After getting the computer names, get the Count and populate that into the Progress bar
                If EnumMode = 0 Then
                    'Collecting data belongs to the servers as per domain
                    GetComputersInDomain(mstrDomainName, strSQLiteDatabaseName, "Snapshots", TimeStamp)

                    arrComputerNames = strSQLiteDatabaseName
                    strUpdateSQL = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    'Collecting data belongs to the servers as per AD
                    arrComputerNames = strSQLiteDatabaseName
                    strUpdateSQL = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf lDataSetCode = 1 Then
                'If lDataSetCode is 1 then collect data related to only those servers shown in summary tab
                'when data collection is done
                arrComputerNames = strSQLiteDatabaseName
                strUpdateSQL = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf lDataSetCode = 2 Then
                'If lDataSetCode is 2, then collect data related with servers defined per the profile name
                arrComputerNames = strSQLiteDatabaseName
                strUpdateSQL = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                ' With AND, a row must match both the domain and the scan profile, e.g. DomainName
                ' = X AND [Profile Name] = Y.
                strDomainName = strDomainName & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End If
            ' For lDataSetCode 1 this gives SELECT * from <prefix>tblDomainSummaryHostsList WHERE
            ' DomainName = <quoted domain>.
            strSQL = "SELECT * from " & strUpdateSQL & " WHERE " & strDomainName

            'Write the status message and set the initial msg in the Progress bar..
            recsToUpdate = mfunctions.GetRecordCount(strUpdateSQL, strSQLiteDatabaseName, "Snapshots", strDomainName)
            ' lProgressbarValue starts at the Integer default of zero, so the bar starts empty
            ' with recsToUpdate as its maximum.
            objProcessingDlg.SetMaxProgressBarValue(recsToUpdate)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lProgressbarValue, recsToUpdate)
            If ADConnectionManager.BackEndDatabase = 0 Then
                'Open the table selected from SQLite DB to record the status information
                blnMoreData = OpenConnection(objConnection, strSQLiteDatabaseName)
                ' The condition 1=2 matches no rows, so the recordset has only the table's
                ' columns; it is opened with optimistic locking so AddNew/Update can append rows.
                isConnTaken = OpenRecordSet(objRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsACLInfo where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                blnMoreDataACL = OpenConnection(objConnectionACL, strSQLiteDatabaseName)
                ' Host rows are only read once, front to back, so a forward-only, read-only cursor
                ' is enough.
                isConnTakenACL = OpenRecordSet(objRSACL, strSQL, objConnectionACL, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                ' The other back end runs the same two queries through the Ex helpers, without
                ' explicit cursor or lock options.
                blnMoreData = OpenDBConnectionEx(objConnection, strSQLiteDatabaseName)
                isConnTaken = OpenRecordsetEx(objConnection, objRs, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsACLInfo where 1=2")

                blnMoreDataACL = OpenDBConnectionEx(objConnectionACL, strSQLiteDatabaseName)
                isConnTakenACL = OpenRecordsetEx(objConnectionACL, objRSACL, strSQL)
            End If


            ' Each open is checked before its use, and the matching close sits after each nested
            ' block, so something that opened is closed even if a later open failed.
            If blnMoreData Then
                'Open the Requested tables for which info' needs to be updated
                If isConnTaken Then
                    If blnMoreDataACL Then
                        If isConnTakenACL Then
                            'Parse thru' the selected SQLite DB Table
                            While (Not mblnReportCollectionCanceled) And (Not objRSACL.EOF)
                                Try
                                    ' DoEvents runs only when input is waiting, which keeps the
                                    ' dialog responsive during long WMI calls without pumping
                                    ' messages on every row.
                                    If GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    ' These are declared inside the loop so each host starts with
                                    ' a fresh scope and path.
                                    Dim objVMSummaryWMIScope As ManagementScope = Nothing
                                    Dim lstLoggedOnSIDs As Dictionary(Of String, LoggedOnUsersDetails) = Nothing
                                    Dim objVMSummaryWMIPath As System.Management.ManagementPath = Nothing
                                    strVMHost = objRSACL("Host Name").Value
                                    strHostDomainName = objRSACL("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strVMHost))
                                    Dim lngErrorCode As Long = 0
                                    ' Hosts that do not answer a ping get an error entry carrying
                                    ' the ping's error code, and no WMI connection is tried.
                                    If IsHostPinging(strVMHost, lngErrorCode) = True Then
                                        'Bind to WMI

                                        If IsHostingComputerSystem(strVMHost, mstrUserName, mstrPassword, strHostDomainName) = False Then
                                            ' Hosts that fail the hosting check are skipped
                                            ' without an error entry; the label is still inside
                                            ' the Try, so the progress step and MoveNext still
                                            ' run.
                                            GoTo NextHost
                                        End If

                                        strOSVersion = GetWindowsVersion(strVMHost, mstrUserName, mstrPassword)

                                        ' Only versions beginning with 6.0 or 6.1 use the older
                                        ' root\virtualization namespace; any other string,
                                        ' including an empty one, leads to the v2 namespace and
                                        ' the v2 snapshot-root lookup.
                                        If strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1") Then
                                            'Initialize the scope, based on the Windows OS version
                                            objVMSummaryWMIScope = (New ManagementScope("\\" & strVMHost & "\root\virtualization"))
                                            enableVMMigrationForV2 = False
                                        Else
                                            objVMSummaryWMIScope = (New ManagementScope("\\" & strVMHost & "\root\virtualization\v2"))
                                            enableVMMigrationForV2 = True
                                        End If


                                        ' Explicit credentials are set only when both user name
                                        ' and password are given and the target is not this
                                        ' machine, because WMI refuses user credentials on local
                                        ' connections.
                                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strVMHost.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                                            objVMSummaryWMIScope.Options.Username = mstrUserName
                                            objVMSummaryWMIScope.Options.Password = mstrPassword
                                        End If
                                        ' If Connect throws, the per-host Catch records the error
                                        ' for this host and the loop moves on.
                                        objVMSummaryWMIScope.Connect()
                                        If objVMSummaryWMIScope.IsConnected Then
                                            ' An empty or missing result means no rows at all are
                                            ' written for this host.
                                            lstVMState = GetVMState(strVMHost, mstrUserName, mstrPassword, strOSVersion, "", Nothing)
                                            If lstVMState IsNot Nothing AndAlso lstVMState.Count > 0 Then


                                                For Each item As KeyValuePair(Of String, String) In lstVMState
                                                    strVMName = item.Key
                                                    ' An entry whose name equals the host name is
                                                    ' skipped, so only the other entries count as VMs.
                                                    If String.Equals(strVMName, strVMHost, StringComparison.InvariantCultureIgnoreCase) Then
                                                        GoTo nextVM
                                                    End If
                                                    ' The snapshot list and permission fields are
                                                    ' cleared for each VM so values from the previous VM
                                                    ' cannot leak into its rows.
                                                    Dim strConfigCollection() As ManagementBaseObject = Nothing
                                                    strSnapshotDataPath = ""
                                                    strPermission = String.Empty
                                                    strAccessType = String.Empty
                                                    strUsername = String.Empty
                                                    strInherited = String.Empty


                                                    ' If snapshot lookup fails, the error is logged and
                                                    ' strConfigCollection stays Nothing, so the VM still
                                                    ' gets a single placeholder row below.
                                                    Try
                                                        VMSummaryInformation.GetSnapshotsInformation(strVMName, objVMSummaryWMIScope, strConfigCollection)
                                                    Catch ex As Exception
                                                        mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")

                                                    End Try

                                                    If IsNothing(strConfigCollection) = False Then
                                                        ' The snapshot root is looked up per VM, not per
                                                        ' snapshot, so each snapshot of a VM gets the same
                                                        ' path and the same set of ACL rows.
                                                        For Each objSnapConfig In strConfigCollection
                                                            If enableVMMigrationForV2 = True Then
                                                                VMSummaryInformation.GetVMSnapshotRootForV2(strVMName, objVMSummaryWMIScope, strSnapshotDataPath)
                                                            Else
                                                                VMSummaryInformation.GetVMSnapshotRoot(strVMName, objVMSummaryWMIScope, strSnapshotDataPath)
                                                            End If
                                                            ' A session with the supplied credentials is set up
                                                            ' before the folder is reached through the host's
                                                            ' administrative share.
                                                            Utilities.EstablishSession(strVMHost, mstrUserName, mstrPassword, 0, 0L)
                                                            ' With no snapshot root the loop ends, so a VM that
                                                            ' has snapshots but no root path gets no rows, not
                                                            ' even a placeholder.
                                                            If String.IsNullOrWhiteSpace(strSnapshotDataPath) Then
                                                                Exit For
                                                            End If
                                                            Dim strPath As String = strSnapshotDataPath
                                                            ' For example, D:\Hyper-V\Snapshots on host HV01
                                                            ' becomes \\HV01\D$\Hyper-V\Snapshots.
                                                            strPath = "\\" & strVMHost & "\" & strPath.Replace(":", "$")
                                                            Dim objDirInfo As New DirectoryInfo(strPath)
                                                            ' A folder that cannot be read is logged, and the next
                                                            ' snapshots and VMs of the host are still processed.
                                                            Try
                                                            Dim objDirSecurity As DirectorySecurity = objDirInfo.GetAccessControl()
                                                            Dim acl As AuthorizationRuleCollection
                                                            ' Both explicit and inherited rules are returned,
                                                            ' with identities as SIDs; GetPathPermissions turns
                                                            ' each rule into permission, access type, user name
                                                            ' and inherited text for this host.
                                                            acl = objDirSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
                                                            ' One row is written per rule: a folder with five
                                                            ' rules gives five rows for this snapshot, each
                                                            ' repeating the VM, state and snapshot name.
                                                            For Each ar As FileSystemAccessRule In acl
                                                                GetPathPermissions(strVMHost, ar, strPermission, strAccessType, strUsername, strInherited)
                                                                objRs.AddNew()
                                                                objRs("DomainName") = strHostDomainName
                                                                objRs("Host Name") = strVMHost
                                                                objRs("VM Name") = strVMName
                                                                objRs("State") = item.Value
                                                                ' ElementName is the snapshot's display name from
                                                                ' its WMI object.
                                                                objRs("Snapshot Name") = objSnapConfig("ElementName")
                                                                objRs("Snapshot Path") = strSnapshotDataPath
                                                                objRs("Permission") = strPermission
                                                                objRs("Access Type") = strAccessType
                                                                objRs("User Name") = strUsername
                                                                objRs("Is Inherited") = strInherited
                                                                ' Each row gets its own capture time, so rows of one
                                                                ' run can differ slightly.
                                                                objRs("Status Recorded as on") = Date.Now
                                                                objRs.Update()
                                                            Next
                                                            Catch exAcl As Exception
                                                                ' A folder whose ACL cannot be read is logged, and
                                                                ' the next snapshot is still processed.
                                                                mGlob.WriteToLog(Err.Number, exAcl.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReport")
                                                            End Try
                                                        Next
                                                    Else
                                                        ' A VM whose snapshots could not be read still gets
                                                        ' one row with blank snapshot and permission
                                                        ' columns, so it shows in the report.
                                                        objRs.AddNew()
                                                        objRs("DomainName") = strHostDomainName
                                                        objRs("Host Name") = strVMHost
                                                        objRs("VM Name") = strVMName
                                                        objRs("State") = item.Value
                                                        objRs("Snapshot Name") = ""
                                                        objRs("Snapshot Path") = ""
                                                        objRs("Permission") = ""
                                                        objRs("Access Type") = ""
                                                        objRs("User Name") = ""
                                                        objRs("Is Inherited") = ""
                                                        objRs("Status Recorded as on") = Date.Now
                                                        objRs.Update()
                                                    End If

' Target for skipping the entry named like the host; it sits at the end of the loop body so the
' For Each moves to the next entry.
nextVM:
                                                Next
                                            End If
                                        End If
                                    Else
                                        SetErrorInfo(strSQLiteDatabaseName, strVMHost, mstrTabName, mstrTabName, lngErrorCode, "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                    End If
' Target for hosts skipped by the hosting check; it is inside the Try so the progress step below
' still runs.
NextHost:

                                Catch ex As Exception
                                    ' Any failure not caught deeper is recorded against the
                                    ' current host, and the loop continues with the next host.
                                    SetErrorInfo(strSQLiteDatabaseName, strVMHost, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                End Try
                                'Increment the progress bar value
                                lProgressbarValue = lProgressbarValue + 1
                                ' The step runs once per host row, whether it succeeded, was
                                ' skipped or failed, so the bar reaches recsToUpdate when every
                                ' row is read.
                                objProcessingDlg.SetProgress(lProgressbarValue, recsToUpdate)
                                ' MoveNext is outside the Try, so the cursor moves on even after
                                ' an error on this host.
                                objRSACL.MoveNext()
                            End While
                            ' The host recordset is closed with the helper that matches the back
                            ' end used to open it.
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                CloseRecordset(objRSACL, True)
                            Else
                                CloseRecordsetEx(objRSACL)
                            End If
                        End If

                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseConnection(objConnectionACL)
                        Else
                            CloseDBConnectionEx(objConnectionACL)
                        End If
                        ' Clearing the flag tells the Finally block that the host-row connection
                        ' is already closed, so it is not closed twice.
                        blnMoreDataACL = False
                    End If
                    ' The result recordset is closed only when it was opened, whether or not the
                    ' host-row connection worked.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objRs, True)
                    Else
                        CloseRecordsetEx(objRs)
                    End If
                End If
                ' The result connection closes here on the normal path; the Finally block does not
                ' close it.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(objConnection)
                Else
                    CloseDBConnectionEx(objConnection)
                End If

            End If
        Catch ex As Exception
            ' Errors outside the per-host Try, such as a failed record count or open, are logged
            ' here and end the run.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReport")
        Finally
            ' If an exception skipped the normal close, the host-row connection is still open and
            ' is closed here.
            If blnMoreDataACL Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(objConnectionACL)
                Else
                    CloseDBConnectionEx(objConnectionACL)
                End If
            End If
        End Try
    End Sub
#End Region

End Class
