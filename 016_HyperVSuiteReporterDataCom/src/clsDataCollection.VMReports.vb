' Builds a snapshot-and-replication report for one Hyper-V host. It pings the host, connects to
' its WMI virtualization namespace and asks for the host's VMs. It then opens an empty recordset
' on the snapshot replication table and adds one row per snapshot of each VM, or one placeholder
' row for a VM with no snapshots. Each row carries that VM's replication status. The progress
' dialog advances once per VM entry, and every exit path closes the recordset and connection in
' the Finally block.
Imports System.Management
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
Partial Public Class VMSnapshotsInfo
   Inherits DataCollectionBase
#Region "Private Variable declarations"

#End Region
#Region "Private Routines"

#Region "GetSnapshotsReplicationReportForHost"

   ''' <summary>
   ''' Uses the class fields for host, domain and credentials, and the InstanceName argument to pick
   ''' the database. Failures are logged through WriteToLog rather than raised to the caller.
   ''' </summary>
   Private Sub GetSnapshotsReplicationReportForHost(ByVal InstanceName As String)
       Dim ProgressCount As Integer
       ' Stays 0 when the host is not a hosting system or the scope fails to connect, so the
       ' progress bar gets a maximum of 0.
       Dim MaxProgressCount As Integer

       Dim DataRetrieved As Boolean = False
       Dim dbConnection As Object = Nothing
       Dim rsSnapshotInfo As Object = Nothing
       Dim IsOpen As Boolean = False
       Dim MetaDataValue As String = String.Empty
       Dim s As String = ""
       Dim HostName As String
       Dim DomainName As String
       Dim VMName As String = String.Empty
       Dim Rep_State As String = ""
       Dim Rep_Health As String = ""
       Dim Rep_TimeOfLastSync As String = ""
       Dim Rep_Primary As String = ""

       Dim Replication_Relationship As String = ""
       Dim Replication_Mode As String = ""
       Dim Rep_Replica As String = ""

       ' Starts as an empty dictionary, so if the GetVMState call is skipped, the VM loop below
       ' writes no rows.
       Dim ReturnDictionary As New Dictionary(Of String, String)
       Dim strWindowsVersion As String = String.Empty
       Dim Rep_snapshotName As String = String.Empty
       Dim VM As KeyValuePair(Of String, String)
       Dim objSnapshot As ManagementScope
       Dim ArrSnapshots() As ManagementBaseObject = Nothing
       Dim oSnapshot As Management.ManagementBaseObject
       Dim lUpTime As Long
       Dim bVirtCimV2 As Boolean

       Try
           HostName = mstrHostName
           DomainName = mstrDomainName
           objSnapshot = Nothing

           lUpTime = 0

           'Check whether the server is up
           If IsHostPinging(HostName, lUpTime) Then

               If IsHostingComputerSystem(HostName, mstrUserName, mstrPassword, DomainName) Then
                   strWindowsVersion = GetWindowsVersion(HostName, mstrUserName, mstrPassword)
                   ' A version string starting with "6.0" or "6.1" selects the root\virtualization
                   ' namespace, and any other version selects root\virtualization\v2.
                   If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                       objSnapshot = New ManagementScope("\\" & HostName & "\root\virtualization")
                       bVirtCimV2 = False
                   Else
                       objSnapshot = New ManagementScope("\\" & HostName & "\root\virtualization\v2")
                       bVirtCimV2 = True

                   End If
                   ' Credentials are set only when both user name and password are non-empty and
                   ' the host is not the local machine, because WMI rejects explicit credentials
                   ' on local connections.
                   If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not HostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                       objSnapshot.Options.Username = mstrUserName
                       objSnapshot.Options.Password = mstrPassword
                   End If
                   ' Connect throws if the namespace cannot be reached; the outer Catch logs it,
                   ' and Finally runs with both database handles still Nothing.
                   objSnapshot.Connect()
                   If (objSnapshot.IsConnected) Then
                       ' Only the keys of the returned dictionary, the VM names, are used below. A
                       ' Nothing or empty result logs and exits before any database work is done.
                       ReturnDictionary = GetVMState(HostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                       If ReturnDictionary IsNot Nothing AndAlso ReturnDictionary.Count > 0 Then
                           MaxProgressCount = ReturnDictionary.Count
                       Else
                           WriteToLog(Err.Number, "Unable to get VM for -" & HostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForHost")
                           Exit Sub
                       End If
                   End If

               End If
           Else
               ' An unreachable host is logged and ends the call, and Finally still runs the close
               ' helpers.
               WriteToLog(Err.Number, "Unable to Bind to computer -" & HostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForHost")
               Exit Sub
           End If

           objProcessingDlg.SetMaxProgressBarValue(MaxProgressCount)
           objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrHostName) & "...")
           objProcessingDlg.SetProgress(ProgressCount, MaxProgressCount)

           If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
               DataRetrieved = OpenConnection(dbConnection, InstanceName)
               ' The "where 1=2" filter returns no rows, so the recordset only supplies the
               ' table's columns for AddNew. The table name gets its prefix from
               ' GetSQLTablesPrefixName using "Snapshots" and TimeStamp.
               IsOpen = OpenRecordSet(rsSnapshotInfo, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotReplicationInfo where 1=2", dbConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
           Else
               DataRetrieved = OpenDBConnectionEx(dbConnection, InstanceName)
               IsOpen = OpenRecordsetEx(dbConnection, rsSnapshotInfo, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotReplicationInfo where 1=2")
           End If

           ' Rows are written only when both the connection and the recordset opened.
           If DataRetrieved Then
               If IsOpen Then
                   Try

                       ' GetInputState reports pending mouse or keyboard input, and DoEvents then
                       ' lets the dialog repaint. This runs once before the loop, not for each VM.
                       If GetInputState() <> 0 Then
                           Call Application.DoEvents()
                       End If

                       For Each VM In ReturnDictionary
                           VMName = VM.Key
                           ' An entry whose key matches the host name, compared
                           ' case-insensitively, gets no row, but it still counts toward progress
                           ' below.
                           If Not String.Equals(VMName, HostName, StringComparison.InvariantCultureIgnoreCase) Then
                               ' Reset so that if the snapshot query fails without filling the
                               ' array, the VM falls to the placeholder-row branch instead of
                               ' reusing the previous VM's snapshots.
                               ArrSnapshots = Nothing
                               MetaDataValue = ""
                               Try

                                   HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(VMName, objSnapshot, ArrSnapshots)

                               Catch ex As Exception
                                   WriteToLog(Err.Number, ex.Message & " Collecting data for " & VMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForHost")
                               End Try
                               Dim MetaVMInfo As UInt16
                               Dim AllVMInfo As String = ""
                               MetaVMInfo = 0

                               ' Cleared per VM because the no-snapshot branch writes these values
                               ' without querying replication, so that branch always stores empty
                               ' replication columns.
                               Rep_Health = String.Empty
                               Rep_State = String.Empty
                               Replication_Relationship = String.Empty
                               s = String.Empty
                               Rep_TimeOfLastSync = String.Empty
                               Rep_Replica = String.Empty
                               Rep_Primary = String.Empty
                               Replication_Mode = String.Empty

                               If Not IsNothing(ArrSnapshots) Then

                                   ' One row per snapshot. Replication info is queried again for
                                   ' every snapshot of the same VM, so a VM with 3 snapshots makes
                                   ' 3 GetReplicationInfo and 3 GetReplicationSettings calls.
                                   For Each oSnapshot In ArrSnapshots

                                       rsSnapshotInfo.AddNew()
                                       rsSnapshotInfo("DomainName") = DomainName
                                       rsSnapshotInfo("Host Name") = HostName
                                       rsSnapshotInfo("VM Name") = VMName

                                       rsSnapshotInfo("Snapshot Name") = oSnapshot("ElementName")
                                       Rep_snapshotName = oSnapshot("ElementName")
                                       ' If either call throws, the error is logged and the row is
                                       ' still written with whatever values the variables already
                                       ' hold.
                                       Try
                                           GetReplicationInfo(HostName, VMName, mstrUserName, mstrPassword, Rep_State, Rep_Health, Rep_Replica, Rep_TimeOfLastSync)
                                           GetReplicationSettings(HostName, VMName, mstrUserName, mstrPassword, Rep_Primary, Replication_Mode)
                                       Catch ex As Exception
                                           WriteToLog(Err.Number, ex.Message & " Collecting data for " & VMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForHost")
                                       End Try

                                       rsSnapshotInfo("Replication Type") = Rep_Replica
                                       rsSnapshotInfo("Replication State") = Rep_State
                                       rsSnapshotInfo("Replication Health") = Rep_Health
                                       rsSnapshotInfo("Current Primary Server") = Rep_Primary
                                       ' This column is filled from the Replication_Mode value
                                       ' returned by GetReplicationSettings.
                                       rsSnapshotInfo("Current Replica Server") = Replication_Mode
                                       ' Only the exact string "1/1/1601" is stored as empty. Any
                                       ' other text, including an empty string, is stored
                                       ' unchanged.
                                       If Rep_TimeOfLastSync = "1/1/1601" Then
                                           rsSnapshotInfo("Last synchronized at") = ""
                                       Else
                                           rsSnapshotInfo("Last synchronized at") = Rep_TimeOfLastSync
                                       End If

                                       ' Date.Now is read for each row, so rows from one run can
                                       ' differ by the time the WMI calls took.
                                       rsSnapshotInfo("Status Recorded as on") = Date.Now
                                       ' Each row is committed on its own, so rows saved before a
                                       ' later failure remain in the table.
                                       rsSnapshotInfo.Update()
                                   Next
                               Else
                                   ' Placeholder row for a VM whose snapshot array is Nothing,
                                   ' with an empty snapshot name and the cleared replication
                                   ' values.
                                   rsSnapshotInfo.AddNew()
                                   rsSnapshotInfo("DomainName") = DomainName
                                   rsSnapshotInfo("Host Name") = HostName
                                   rsSnapshotInfo("VM Name") = VMName
                                   rsSnapshotInfo("Snapshot Name") = ""
                                   rsSnapshotInfo("Replication Type") = Rep_Replica
                                   rsSnapshotInfo("Replication State") = Rep_State
                                   rsSnapshotInfo("Replication Health") = Rep_Health
                                   rsSnapshotInfo("Current Primary Server") = Rep_Primary
                                   rsSnapshotInfo("Current Replica Server") = Replication_Mode
                                   If Rep_TimeOfLastSync = "1/1/1601" Then
                                       rsSnapshotInfo("Last synchronized at") = ""
                                   Else
                                       rsSnapshotInfo("Last synchronized at") = Rep_TimeOfLastSync
                                   End If


                                   rsSnapshotInfo("Status Recorded as on") = Date.Now
                                   rsSnapshotInfo.Update()
                               End If
                           End If
                           ' Incremented for every dictionary entry, including the skipped host
                           ' entry, so the count reaches MaxProgressCount when the loop finishes.
                           ProgressCount += 1
                           objProcessingDlg.SetProgress(ProgressCount, MaxProgressCount)
                       Next
                   Catch ex As Exception
                       ' An exception here ends processing of the remaining VMs. Rows already
                       ' updated stay, and the recordset is still closed next.
                       WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForHost")
                   End Try
                   If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                       ' The close helper must match the backend chosen when the recordset was
                       ' opened: Access helpers for Access, the Ex helpers otherwise.
                       Call CloseRecordset(rsSnapshotInfo, True)
                   Else
                       Call CloseRecordsetEx(rsSnapshotInfo)
                   End If
               End If

               If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                   Call CloseConnection(dbConnection)
               Else
                   Call CloseDBConnectionEx(dbConnection)
               End If
           End If
           ' Exit Sub inside Try still runs the Finally block.
           Exit Sub
       Catch ex As Exception
           WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForHost")
       Finally

           ' Finally runs on every exit, including the early Exit Sub paths taken before anything
           ' was opened, so these helpers can receive handles that are still Nothing.
           If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
               Call CloseRecordset(rsSnapshotInfo, True)
           Else
               Call CloseRecordsetEx(rsSnapshotInfo)
           End If
           If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
               Call CloseConnection(dbConnection)
           Else
               Call CloseDBConnectionEx(dbConnection)
           End If
       End Try
   End Sub

#End Region

#End Region

End Class
