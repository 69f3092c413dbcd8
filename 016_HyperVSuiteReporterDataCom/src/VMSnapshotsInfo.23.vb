' Collects the snapshot and replication details of one virtual machine on a Hyper-V host through
' WMI and appends them as rows to the tblSnapshotReplicationInfo table of the chosen database. The
' single method first checks that the host answers, hosts virtual machines, accepts a WMI
' connection and reports at least one VM state; any failed check logs and returns before the
' database is touched. It then opens a connection and an empty recordset, writes one row per
' snapshot (or one placeholder row when no snapshot data came back) and closes everything in its
' Finally block. It reads class state set elsewhere: host, domain and VM names, credentials, the
' progress dialog, the cancel flag and TimeStamp.
Imports System.Management
Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Common

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase


    ''' <summary>
    ''' Writes every row it creates into the database named by strDatabaseName; it returns nothing
    ''' and reports all failures only through WriteToLog.
    ''' </summary>
    Private Sub GetSnapshotsReplicationReportForVM(ByVal strDatabaseName As String)
        Dim LocalAdoCon As Object = Nothing, rsData As Object = Nothing
        Dim rsTempHosts As Object = Nothing
        Dim blnADOFlag As Boolean = False, blnADOFlagOnHost As Boolean = False
        Dim lngCount As Integer = 0, lngMaxCount As Integer = 0
        Dim blnAddedSnapshot As Boolean = False
        Dim dicVMsState As New Dictionary(Of String, String)
        Dim strHostName As String = String.Empty
        Dim strDomainName As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim strComputerName As String = String.Empty
        Dim strReplicationHealth As String = String.Empty
        Dim strReplicationState As String = String.Empty
        Dim strPrimaryServer As String = String.Empty
        Dim strReplicaServer As String = String.Empty
        Dim strReplicationType As String = String.Empty
        Dim strLastSynchronizedTime As String = String.Empty
        Dim strSnapshotName As String = String.Empty
        Dim strTempVMName As String = String.Empty
        Dim strWindowsVersion As String = String.Empty
        Dim mVMPath As ManagementPath
        Dim VMCount As Long
        Dim outInter As ManagementScope, scope As ManagementScope
        Dim strSnapshotGUID As String
        Dim tmpSnapshotState As UInt16
        Dim objSnapshotProperty As ManagementBaseObject
        Try
            ' Copies of the class fields are used from here on, so the host, domain and VM names
            ' stay fixed for the whole run.
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            strVMName = mstrVMName


            scope = Nothing
            outInter = Nothing
            mVMPath = Nothing
            VMCount = 0

            ' The four checks run in order (reachable, hosting system, connected scope, non-empty
            ' VM state list), and each failure logs its own message and leaves through Exit Sub,
            ' which still runs the Finally block.
            If HyperVWMIHelper.IsHostPinging(strHostName, VMCount) Then
                If HyperVWMIHelper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then

                    strWindowsVersion = HyperVWMIHelper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' Version strings starting with 6.0 or 6.1 select the root\virtualization
                    ' namespace; any other version, for example "10.0.17763", selects
                    ' root\virtualization\v2.
                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                        scope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        blnADOFlag = False
                    Else
                        scope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnADOFlag = True
                    End If

                    ' Credentials are attached only when both user name and password are non-empty
                    ' and the target is not this machine, because WMI rejects explicit credentials
                    ' on a local connection.
                    If (Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword)) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        scope.Options.Username = mstrUserName
                        scope.Options.Password = mstrPassword
                    End If
                    scope.Connect()
                    If scope.IsConnected Then
                        ' The returned dictionary is only tested for being non-empty; its entries
                        ' are not matched against mstrVMName.
                        dicVMsState = HyperVWMIHelper.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                        If dicVMsState IsNot Nothing AndAlso dicVMsState.Count > 0 Then
                            ' Exactly one VM is processed, so progress runs from 0 to 1.
                            lngMaxCount = 1
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                            Exit Sub
                        End If
                    Else
                        WriteToLog(Err.Number, "Unable to connect to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                        Exit Sub
                    End If
                Else
                    WriteToLog(Err.Number, "Unable to find hosting computer system on -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                    Exit Sub
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                Exit Sub
            End If
            objProcessingDlg.SetMaxProgressBarValue(lngMaxCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(lngCount, lngMaxCount)

            ' The back-end type picks between the Access helpers and the Ex helpers; the same
            ' choice is repeated at every close so each object is released by the matching helper.
            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                '---- Open ADO Connection Object.
                blnADOFlag = mGlob.OpenConnection(LocalAdoCon, strDatabaseName)
                ' The always-false 1=2 filter returns no rows, giving a recordset with only the
                ' table's columns that is used purely for appending.
                blnADOFlagOnHost = mGlob.OpenRecordSet(rsData, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotReplicationInfo where 1=2", LocalAdoCon, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnADOFlag = mGlob.OpenDBConnectionEx(LocalAdoCon, strDatabaseName)
                blnADOFlagOnHost = mGlob.OpenRecordsetEx(LocalAdoCon, rsData, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotReplicationInfo where 1=2")

            End If
            ' The flag here holds the connection result from the open call just above, and the
            ' recordset result is checked separately, so a connection that opened without a
            ' recordset is still closed.
            If blnADOFlag Then
                If blnADOFlagOnHost Then
                    Try
                        ' GetInputState reports pending mouse or keyboard input, and only then are
                        ' UI messages pumped so the progress dialog stays responsive.
                        If User32.GetInputState() Then
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        strComputerName = mstrVMName

                        ' A VM name equal to the host name (ignoring case) or a cancelled
                        ' collection writes no rows, yet progress still advances below.
                        If Not String.Equals(strComputerName, strHostName, StringComparison.InvariantCultureIgnoreCase) And Not mblnReportCollectionCanceled Then
                            Dim ReturnData As ManagementBaseObject() = Nothing
                            strSnapshotName = ""
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbNewLine, mstrVMName))
                            Try
                                ' An exception here is logged and processing goes on; whenever
                                ' ReturnData is still Nothing afterwards, the single placeholder
                                ' row in the Else branch is written instead of per-snapshot rows.
                                VMSummaryInformation.GetSnapshotsInformation(strComputerName, scope, ReturnData)
                            Catch ex1 As Exception
                                WriteToLog(Err.Number, ex1.Message & " Collecting data for " & strComputerName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                            End Try
                            strSnapshotGUID = ""
                            tmpSnapshotState = 0
                            If Not IsNothing(ReturnData) Then

                                ' These are cleared once before the loop, not per snapshot, so if
                                ' a lookup fails on one snapshot the row keeps the values read for
                                ' the previous snapshot.
                                strReplicationHealth = String.Empty
                                strReplicationState = String.Empty
                                strReplicationType = String.Empty
                                strLastSynchronizedTime = String.Empty
                                strPrimaryServer = String.Empty
                                strReplicaServer = String.Empty
                                For Each objSnapshotProperty In ReturnData
                                    rsData.AddNew()
                                    rsData("DomainName") = strDomainName
                                    rsData("Host Name") = strHostName
                                    rsData("VM Name") = strComputerName
                                    rsData("Snapshot Name") = objSnapshotProperty("ElementName")
                                    strSnapshotName = objSnapshotProperty("ElementName")
                                    Try
                                        ' The replication lookups use only host and VM names, so
                                        ' every snapshot row of the VM receives the same
                                        ' replication values, queried again for each snapshot.
                                        HyperVWMIHelper.GetReplicationInfo(strHostName, strComputerName, mstrUserName, mstrPassword, strReplicationState, strReplicationHealth, strReplicationType, strLastSynchronizedTime)
                                        HyperVWMIHelper.GetReplicationSettings(strHostName, strComputerName, mstrUserName, mstrPassword, strPrimaryServer, strReplicaServer)
                                    Catch ex1 As Exception
                                        WriteToLog(Err.Number, ex1.Message & " Collecting data for " & strComputerName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                                    End Try
                                    rsData("Replication Type") = strReplicationType
                                    rsData("Replication State") = strReplicationState
                                    rsData("Replication Health") = strReplicationHealth
                                    rsData("Current Primary Server") = strPrimaryServer
                                    rsData("Current Replica Server") = strReplicaServer
                                    ' A last-sync string equal to 1/1/1601 is stored as an empty
                                    ' string; any other text is stored as returned.
                                    If strLastSynchronizedTime = "1/1/1601" Then
                                        rsData("Last synchronized at") = ""
                                    Else
                                        rsData("Last synchronized at") = strLastSynchronizedTime
                                    End If
                                    ' Each row takes its own Date.Now, so rows from one run can
                                    ' differ by the time spent on the WMI lookups between them.
                                    rsData("Status Recorded as on") = Date.Now
                                    rsData.Update()

                                Next
                            Else
                                ' The replication columns in this branch are written from
                                ' variables that the branch never fills, so they keep their
                                ' initial empty strings.
                                rsData.AddNew()
                                rsData("DomainName") = strDomainName
                                rsData("Host Name") = strHostName
                                rsData("VM Name") = strComputerName
                                rsData("Snapshot Name") = ""

                                rsData("Replication Type") = strReplicationType
                                rsData("Replication State") = strReplicationState
                                rsData("Replication Health") = strReplicationHealth
                                rsData("Current Primary Server") = strPrimaryServer
                                rsData("Current Replica Server") = strReplicaServer
                                If strLastSynchronizedTime = "1/1/1601" Then
                                    rsData("Last synchronized at") = ""
                                Else
                                    rsData("Last synchronized at") = strLastSynchronizedTime
                                End If
                                rsData("Status Recorded as on") = Date.Now
                                rsData.Update()
                            End If
                        End If
                        ' Moves the bar from 0 to the maximum of 1 whether or not rows were
                        ' written.
                        lngCount = lngCount + 1
                        objProcessingDlg.SetProgress(lngCount, lngMaxCount)
                    Catch ex As Exception
                        ' Catching here keeps a row-writing failure from skipping the recordset
                        ' close that follows.
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
                    End Try
                    If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                        mGlob.CloseRecordset(rsData, True)
                    Else
                        mGlob.CloseRecordsetEx(rsData)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                    mGlob.CloseConnection(LocalAdoCon)
                Else
                    mGlob.CloseDBConnectionEx(LocalAdoCon)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReportForVM")
        Finally
            ' Finally runs on every exit, including the early Exit Sub paths, where rsData and
            ' LocalAdoCon are still Nothing when they reach these close helpers; on the normal
            ' path they close objects the code above has already closed.
            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                mGlob.CloseRecordset(rsData, True)
            Else
                mGlob.CloseRecordsetEx(rsData)
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                mGlob.CloseConnection(LocalAdoCon)
            Else
                mGlob.CloseDBConnectionEx(LocalAdoCon)
            End If
        End Try
    End Sub

End Class
