' Collects the network settings of each snapshot of one virtual machine on one Hyper-V host and
' stores one row per snapshot in the tblSnapshotNetworkInfo table named with the "Snapshots"
' prefix. The host must first answer a ping and be a hosting computer system. Its Windows version
' then selects the root\virtualization or root\virtualization\v2 namespace, and the VM state map
' is read; a failure at any of these steps logs and returns before the database is opened. Next it
' opens an empty recordset on the configured back end and lists the snapshots through
' VMSummaryInformation. For each snapshot it connects a second scope and fills the adapter, switch
' and advanced-feature columns, but only while the VM is recorded as Running. Progress goes to
' objProcessingDlg, and the Finally block closes the recordset and connection.
Imports System.Management
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase


    ''' <summary>
    ''' objConnection is the connection string used to open the database, and it is also passed to
    ''' SetErrorInfo. Host, domain, VM, credentials and TimeStamp come from member fields, and only
    ''' the VM in mstrVMName is reported.
    ''' </summary>
    Private Sub GetSnapshotsNetworkReportForVM(ByVal objConnection As String)

        ' intSelCount and intTotalCount feed the progress dialog; intTotalCount is only ever 0 or
        ' 1, because one VM is handled per call.
        Dim intSelCount As Integer = 0
        Dim intTotalCount As Integer = 0

        ' These flags record whether the open helpers succeeded, and they gate every use of the
        ' recordset below.
        Dim blnConnectionOpen As Boolean = False
        Dim blnRecordSetOpen As Boolean = False
        Dim objSelConn As Object = Nothing
        Dim objSelRecordSet As Object = Nothing

        objSelRecordSet = Nothing

        Dim strSnapshotName As String
        Dim objSnapShotcol As ManagementBaseObject()
        Dim strVirtualSystemIdentifiers As String
        Dim colSnapshotNetworkAdapter As String
        Dim objNewScope As ManagementScope

        Dim blnIsV2 As Boolean

        Dim objAllLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)

        Dim strVMName As String = String.Empty
        Dim strWinVerForVM As String = String.Empty
        Dim strCaption As String = ""
        Dim colMACAddressSpoofing As String = ""
        Dim colDHCPGuard As String = ""
        Dim colRouterGuard As String = ""
        Dim colPortMirroringMode As String = ""
        ' Maps VM names to their last known state strings; the entry for mstrVMName decides
        ' whether network details are queried for each snapshot.
        Dim objVMLastKnownInfo As New Dictionary(Of String, String)
        Dim StrAdapter As String = ""
        Dim strconntype As String = ""
        Dim objGroupConMI As String = ""
        Dim colNICTeaming As String = ""
        Dim strHostName As String
        Dim strDomainName As String

        Try

            Dim objHostScope As ManagementScope = Nothing
            objNewScope = Nothing

            Dim objPath As ManagementPath

            objPath = Nothing

            strHostName = mstrHostName
            strDomainName = mstrDomainName
            strVMName = mstrVMName
            Dim lPingStatus As Long = 0


            'Guard this call with checks for network, access,
            'installation type.

            If clsWMIHelper.IsHostPinging(strHostName, lPingStatus) Then

                ' Returns unless the host is a hosting computer system, so no database work
                ' happens for ordinary machines.
                If clsWMIHelper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then

                    strWinVerForVM = clsWMIHelper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' Only the "6.0" and "6.1" prefixes select the v1 namespace, and every other
                    ' version string selects v2. For example, "6.1.7601" gives root\virtualization
                    ' with blnIsV2 False, while "6.3.9600" gives root\virtualization\v2 with
                    ' blnIsV2 True.
                    If strWinVerForVM.StartsWith("6.0") Or strWinVerForVM.StartsWith("6.1") Then

                        ' VMM: For Windows Server 2008 Hyper-V
                        objHostScope = New ManagementScope("\\" & strHostName & "\root\virtualization")

                        blnIsV2 = False
                    Else
                        ' VMM: for Windows Server 8 Beta Hyper-V
                        objHostScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnIsV2 = True

                    End If


                    ' Credentials are applied only when both user name and password are non-empty
                    ' and the target is not the local machine, because WMI does not accept
                    ' explicit credentials on local connections. Since "And" does not
                    ' short-circuit, all three tests are evaluated.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                        objHostScope.Options.Username = mstrUserName
                        objHostScope.Options.Password = mstrPassword

                    End If
                    objHostScope.Connect()
                    ' If the scope does not connect, there is
                    ' no early return. The steps below still run, with a total of 0.
                    If objHostScope.IsConnected Then
                        objVMLastKnownInfo = clsWMIHelper.GetVMState(strHostName, mstrUserName, mstrPassword, strWinVerForVM, "", Nothing)
                        'Total number of VM
                        If objVMLastKnownInfo IsNot Nothing AndAlso objVMLastKnownInfo.Count > 0 Then
                            ' A non-empty state map counts as the one VM to process; an empty or
                            ' Nothing map logs and returns.
                            intTotalCount = 1
                        Else
                            mGlob.WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForVM")
                            Return
                        End If
                    End If
                Else
                    mGlob.WriteToLog(Err.Number, "Not a hosting computer system -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForVM")
                    Return
                End If

            Else
                mGlob.WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForVM")
                Return
            End If


            ' The progress bar maximum is the 0-or-1 total set above.
            objProcessingDlg.SetMaxProgressBarValue(intTotalCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrHostName) & "...")

            objProcessingDlg.SetProgress(intSelCount, intTotalCount)
            ' For MS Access the recordset opens forward-only with optimistic locking and a client
            ' cursor; other back ends use the Ex helpers with their own defaults.
            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                blnConnectionOpen = mGlob.OpenConnection(objSelConn, objConnection)
                ' "where 1=2" matches no rows, so the recordset carries only the table's columns
                ' and is used purely to add new rows.
                blnRecordSetOpen = mGlob.OpenRecordSet(objSelRecordSet, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & _
                                                           "tblSnapshotNetworkInfo where 1=2", objSelConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpen = mGlob.OpenDBConnectionEx(objSelConn, objConnection)
                blnRecordSetOpen = mGlob.OpenRecordsetEx(objSelConn, objSelRecordSet, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & _
                                                         "tblSnapshotNetworkInfo where 1=2")
            End If

            If blnConnectionOpen Then
                If blnRecordSetOpen Then


                    Try

                        'Pump the message to allow the dialog to repaint
                        If NativeMethods.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        objAllLoggedOnUsers = Nothing

                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbNewLine, mstrVMName))

                        strVMName = mstrVMName


                        ' Nothing is written when the VM name equals the host name or the user
                        ' cancelled the report, yet the progress counter below still advances.
                        If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) And Not mblnReportCollectionCanceled Then

                            objSnapShotcol = Nothing
                            strVirtualSystemIdentifiers = ""
                            Try


                                ' Fills objSnapShotcol by reference. If the call throws, the
                                ' exception is logged and the collection stays Nothing, which
                                ' leads to the placeholder row further down.
                                VMSummaryInformation.GetSnapshotsInformation(strVMName, objHostScope, objSnapShotcol)


                            Catch ex As Exception
                                mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForVM")
                            End Try


                            ' A Nothing collection produces one row with empty fields, while an
                            ' empty but non-Nothing array produces no row at all.
                            If Not IsNothing(objSnapShotcol) Then

                                colSnapshotNetworkAdapter = ""
                                For Each objSnapshot As ManagementBaseObject In objSnapShotcol

                                    strSnapshotName = ""
                                    ' Each snapshot gets its own AddNew and Update pair, so each
                                    ' snapshot becomes exactly one row.
                                    objSelRecordSet.AddNew()

                                    objSelRecordSet("DomainName") = strDomainName
                                    objSelRecordSet("Host Name") = strHostName
                                    objSelRecordSet("VM Name") = strVMName
                                    objSelRecordSet("Snapshot Name") = objSnapshot("ElementName")
                                    ' The ElementName display name is the key that the
                                    ' VMSummaryInformation lookups below use to find this
                                    ' snapshot's settings.
                                    strSnapshotName = objSnapshot("ElementName")


                                    ' A new scope is built for every snapshot by the same version
                                    ' test. On remote hosts it also enables privileges and
                                    ' impersonation, which objHostScope does not set.
                                    If strWinVerForVM.StartsWith("6.0") Or strWinVerForVM.StartsWith("6.1") Then

                                        ' VMM: For Windows Server 2008 Hyper-V
                                        objNewScope = New ManagementScope("\\" & strHostName & "\root\virtualization")

                                        blnIsV2 = False
                                    Else
                                        ' VMM: for Windows Server 8 Beta Hyper-V
                                        objNewScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                        blnIsV2 = True

                                    End If


                                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                                        objNewScope.Options.Username = mstrUserName
                                        objNewScope.Options.Password = mstrPassword
                                        objNewScope.Options.EnablePrivileges = True
                                        objNewScope.Options.Impersonation = System.Management.ImpersonationLevel.Impersonate

                                    End If
                                    objNewScope.Connect()

                                    ' Resetting these values for every snapshot stops a previous
                                    ' snapshot's adapter or switch data from being written again
                                    ' when this snapshot is skipped or a lookup throws partway
                                    ' through.
                                    colSnapshotNetworkAdapter = ""
                                    StrAdapter = ""
                                    strconntype = ""
                                    objGroupConMI = ""
                                    colMACAddressSpoofing = ""
                                    colDHCPGuard = ""
                                    colNICTeaming = ""
                                    colRouterGuard = ""
                                    colPortMirroringMode = ""

                                    If objVMLastKnownInfo(mstrVMName).ToString = "Running" Then
                                        Try
                                            ' The v2 branch looks up the switch with both scopes
                                            ' and fills strconntype. The v1 branch fills
                                            ' objGroupConMI instead, so strconntype stays empty
                                            ' for v1 hosts.
                                            If blnIsV2 Then

                                                VMSummaryInformation.GetSnapshotNetworkAdapter(strSnapshotName, objNewScope, colSnapshotNetworkAdapter)
                                                VMSummaryInformation.GetSnapShotNetworkAdvancedFeatures(strSnapshotName, objNewScope, colMACAddressSpoofing, colDHCPGuard, colRouterGuard, colPortMirroringMode, colNICTeaming)
                                                VMSummaryInformation.GetSnapVirtualSwitch(strSnapshotName, objHostScope, objNewScope, StrAdapter, strconntype)

                                            Else
                                                VMSummaryInformation.GetSnapshotNetworkAdapter(strSnapshotName, objNewScope, colSnapshotNetworkAdapter)
                                                VMSummaryInformation.GetSnapShotNetworkAdvancedFeaturesV(strSnapshotName, objNewScope, colMACAddressSpoofing, colDHCPGuard, colRouterGuard, colPortMirroringMode, colNICTeaming)
                                                VMSummaryInformation.GetVirtualSwitchForV(strSnapshotName, objNewScope, StrAdapter, objGroupConMI)

                                            End If
                                        Catch Excep As Exception
                                            ' A failure is recorded through SetErrorInfo under
                                            ' "Networking", and the row is still written with
                                            ' whatever values were gathered before the failure.
                                            clsWMIHelper.SetErrorInfo(objConnection, strVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetNetworkingStatusReport", "Networking", TimeStamp)
                                        End Try
                                    End If

                                    objSelRecordSet("Adapter") = colSnapshotNetworkAdapter
                                    objSelRecordSet("Connection") = StrAdapter
                                    ' Connection Type is set only when a connection name was
                                    ' found; otherwise that column is left unassigned on the new
                                    ' row.
                                    If Not String.IsNullOrWhiteSpace(StrAdapter) Then
                                        objSelRecordSet("Connection Type") = strconntype
                                    End If
                                    objSelRecordSet("MAC Address Spoofing") = colMACAddressSpoofing
                                    objSelRecordSet("DHCP Guard") = colDHCPGuard
                                    objSelRecordSet("Router Guard") = colRouterGuard
                                    objSelRecordSet("Port Mirroring Mode") = colPortMirroringMode
                                    objSelRecordSet("NIC Teaming") = colNICTeaming
                                    ' Each row is stamped with the local time at which it was
                                    ' written.
                                    objSelRecordSet("Status Recorded as on") = Date.Now
                                    objSelRecordSet.Update()
                                Next

                            Else
                                ' This placeholder row shows that the VM was visited even though
                                ' no snapshot list was returned.
                                objSelRecordSet.AddNew()

                                objSelRecordSet("DomainName") = strDomainName
                                objSelRecordSet("Host Name") = strHostName
                                objSelRecordSet("VM Name") = strVMName
                                objSelRecordSet("Snapshot Name") = ""
                                objSelRecordSet("Adapter") = ""
                                objSelRecordSet("Connection") = ""
                                objSelRecordSet("Connection Type") = ""
                                objSelRecordSet("MAC Address Spoofing") = ""
                                objSelRecordSet("DHCP Guard") = ""
                                objSelRecordSet("Router Guard") = ""
                                objSelRecordSet("Port Mirroring Mode") = ""
                                objSelRecordSet("NIC Teaming") = ""
                                objSelRecordSet("Status Recorded as on") = Date.Now
                                objSelRecordSet.Update()

                            End If
                        End If

                        ' The counter advances even for a skipped or cancelled VM, so the progress
                        ' bar still reaches its maximum of 1.
                        intSelCount = intSelCount + 1

                        objProcessingDlg.SetProgress(intSelCount, intTotalCount)

                    Catch ex As Exception
                        ' Errors from writing rows are logged here, and the flow continues to
                        ' close the recordset.
                        mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForVM")
                    End Try

                    ' The close helper must match the back end that opened the recordset, with
                    ' forceClose passed for Access.
                    If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                        Dim forceClose As Boolean = True
                        mGlob.CloseRecordset(objSelRecordSet, forceClose)
                    Else
                        mGlob.CloseRecordsetEx(objSelRecordSet)
                    End If
                End If

                ' The connection is closed after its recordset, using the same back-end choice as
                ' the open.
                If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                    mGlob.CloseConnection(objSelConn)
                Else
                    mGlob.CloseDBConnectionEx(objSelConn)
                End If

            End If

        Catch ex As Exception
            ' Catches any exception from before the database step or from the closes above,
            ' including one thrown by Connect, and logs it.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForVM")
        Finally

            ' This block also runs after the early returns, when objSelRecordSet and objSelConn
            ' are still Nothing, so the close helpers receive Nothing in that case.
            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                Dim forceClose As Boolean = True
                mGlob.CloseRecordset(objSelRecordSet, forceClose)
            Else
                mGlob.CloseRecordsetEx(objSelRecordSet)
            End If

            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                mGlob.CloseConnection(objSelConn)
            Else
                mGlob.CloseDBConnectionEx(objSelConn)
            End If

        End Try


    End Sub
End Class
