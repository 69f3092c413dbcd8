' Collects the network settings of each snapshot of the virtual machines on one Hyper-V host and
' writes them as rows of the snapshot network table in the report database. The method first
' checks that the host answers a ping and is a hosting system. It then picks the WMI
' virtualization namespace from the host OS version, connects, and reads a map of VM name to
' state. Next it opens an empty recordset on either the Access or the other back end and adds rows
' VM by VM while updating the progress dialog. Host, domain and credential fields must be set on
' the instance before the call, and the Finally block closes the recordset and connection however
' the method ends.
Imports System.Collections.Generic
Imports System.Collections
Imports System.Management
Imports System.Data.OleDb
Imports System.ComponentModel
Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

#Region "Network"
    ''' <summary>
    ''' pstrDBFilePath is used both to open the database connection and to record errors through
    ''' SetErrorInfo when a snapshot's network lookup fails.
    ''' </summary>
    Private Sub GetSnapshotsNetworkReportForHost(ByVal pstrDBFilePath As String)
        Dim oConnection As Object = Nothing
        Dim oRecordSet As Object = Nothing
        Dim lngRecCount As Object = Nothing
        ' Starts at 0 and is incremented once per entry of hshVMDetails, including an entry
        ' skipped for matching the host name, so the progress bar ends at lngHostsCount.
        Dim lngCurrentRecord As Integer
        ' Holds the number of entries returned by GetVMState, not a number of hosts; it is the
        ' progress bar maximum and stays 0 if that map is never read.
        Dim lngHostsCount As Integer

        Dim blnRecordsetOpen As Boolean
        Dim blnOutputSuccess As Boolean
        Dim strOutput As String

        ' for 2008
        Dim blnWMIV2 As Boolean
        Dim oWmiScopeV2 As ManagementScope = Nothing
        Dim strVMName As String = String.Empty
        Dim strDomainName As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim strVMState As String = String.Empty
        Dim strOsVersion As String = ""
        Dim strAdapter As String = ""
        Dim strVirtualSwitch As String = ""
        Dim strInterface As String = ""
        Dim strDHCPGuard As String = ""
        Dim strPortMirroringMode As String = ""
        Dim strRouterGuard As String = ""
        Dim strConnectionType As String = ""
        Dim strNICTeaming As String = ""
        Dim hshLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
        ' Keys are VM names and values are state text; the value is compared with "Running" to
        ' decide whether network details are queried.
        Dim hshVMDetails As New Dictionary(Of String, String)
        Dim pHost As ManagementPath = Nothing
        Dim nRes As Long = 0

        Dim lscopeV2 As ManagementScope = Nothing
        Dim lNode As System.Collections.Generic.KeyValuePair(Of String, String)

        Try

            strHostName = mstrHostName
            strDomainName = mstrDomainName
            'This will check wehther the referened host is available in the network or not
            nRes = 0
            ' nRes is passed by reference to the ping check; if the host does not answer, the
            ' method logs and exits before any database work is done.
            If WMIHelper.IsHostPinging(strHostName, nRes) = True Then
                'This will check whether the hosting computer is server 2008 or windows 7, Hyper_Visor role enabled etc..,
                If WMIHelper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    ' Selects the namespace: a version such as "6.1.7601" starts with "6.1" and
                    ' uses root\virtualization (blnWMIV2 False), while "6.3.9600" uses
                    ' root\virtualization\v2.
                    strOsVersion = WMIHelper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    If strOsVersion.StartsWith("6.0") Or strOsVersion.StartsWith("6.1") Then
                        lscopeV2 = New Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                        blnWMIV2 = False
                    Else
                        lscopeV2 = New Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnWMIV2 = True
                    End If

                    ' Credentials are set only when both user name and password are non-empty and
                    ' the target is not this machine, because WMI refuses explicit credentials on
                    ' local connections.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        lscopeV2.Options.Username = mstrUserName
                        lscopeV2.Options.Password = mstrPassword
                    End If

                    lscopeV2.Connect()

                    ' If the scope does not connect, or the host-system check above fails,
                    ' hshVMDetails stays the empty dictionary created at declaration, so the
                    ' database is still opened but the loop adds no rows.
                    If lscopeV2.IsConnected Then
                        'This will get the vmName and vmState
                        hshVMDetails = WMIHelper.GetVMState(strHostName, mstrUserName, mstrPassword, strOsVersion, "", Nothing)

                        ' An empty or missing VM map logs and leaves; Exit Sub inside the Try
                        ' still runs the Finally cleanup.
                        If Not hshVMDetails Is Nothing AndAlso hshVMDetails.Count > 0 Then
                            lngHostsCount = hshVMDetails.Count
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForHost")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForHost")
                Exit Sub
            End If

            objProcessingDlg.SetMaxProgressBarValue(lngHostsCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrHostName) & "...")
            objProcessingDlg.SetProgress(lngCurrentRecord, lngHostsCount)

            'opens connection to database
            If ADConnectionManager.BackEndDatabase = DATABASEKIND.VAL_ACCESS_BE Then
                blnOutputSuccess = OpenConnection(oConnection, pstrDBFilePath)
                ' The condition 1=2 returns no rows, so the recordset only supplies the table
                ' schema for AddNew; the table name gets its prefix from GetSQLTablesPrefixName
                ' with the "Snapshots" kind and the current TimeStamp.
                blnRecordsetOpen = OpenRecordSet(oRecordSet, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotNetworkInfo where 1=2", oConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnOutputSuccess = OpenDBConnectionEx(oConnection, pstrDBFilePath)
                blnRecordsetOpen = OpenRecordsetEx(oConnection, oRecordSet, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotNetworkInfo where 1=2")
            End If

            ' When the connection fails nothing is written, and the Finally block still runs the
            ' close calls.
            If blnOutputSuccess Then

                If blnRecordsetOpen Then

                    Try

                        Dim objTmpVM As ManagementBaseObject = Nothing
                        hshLoggedOnUsers = Nothing

                        For Each lNode In hshVMDetails
                            ' GetInputState is nonzero when keyboard or mouse messages are queued,
                            ' so DoEvents runs only then and keeps the progress dialog responsive
                            ' during long WMI calls.
                            If NativeMethods.GetInputState() <> 0 Then
                                System.Windows.Forms.Application.DoEvents()
                            End If

                            strVMName = lNode.Key
                            ' An entry whose name equals the host name (case-insensitive) gets no
                            ' row.
                            If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                Dim objVMs() As ManagementBaseObject = Nothing
                                strVMState = String.Empty

                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, strVMName))
                                'gets all snapshots details for defined virtual machine
                                Try

                                    ' If this call throws before it fills objVMs, the error is
                                    ' logged and objVMs stays Nothing, so the VM falls to the
                                    ' placeholder row branch below.
                                    VMSummaryInformation.GetSnapshotsInformation(strVMName, lscopeV2, objVMs)

                                Catch ex As Exception
                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForHost")
                                    Exit Try
                                End Try

                                ' Adds one row per snapshot object; a VM with no snapshot array
                                ' gets a single row with every snapshot and network column empty.
                                If Not IsNothing(objVMs) Then
                                    Dim strSnapShotName As String = ""
                                    Dim strAdapters As String = ""
                                    Dim strVirtualSwitches As String = ""
                                    Dim strstatus As String = ""
                                    Dim strMacAddress As String = ""
                                    Dim strNicTeams As String = ""
                                    Dim strRouterGuards As String = ""
                                    Dim strDhcpGuards As String = ""
                                    Dim strPortMirroringModes As String = ""
                                    Dim strConnectionTypes As String = ""
                                    Dim objBiosSetting As ManagementBaseObject = Nothing

                                    For Each objTmpVM In objVMs

                                        strSnapShotName = ""

                                        oRecordSet.AddNew()

                                        oRecordSet("DomainName") = strDomainName
                                        oRecordSet("Host Name") = strHostName
                                        oRecordSet("VM Name") = strVMName
                                        ' ElementName is the snapshot's display name and is also
                                        ' the key passed to every network lookup below.
                                        oRecordSet("Snapshot Name") = objTmpVM("ElementName")
                                        strSnapShotName = CStr(objTmpVM("ElementName"))


                                        ' A second scope is built per snapshot with the same
                                        ' version rule as lscopeV2; when credentials apply it also
                                        ' enables privileges and impersonation.
                                        If strOsVersion.StartsWith("6.0") Or strOsVersion.StartsWith("6.1") Then
                                            oWmiScopeV2 = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                            blnWMIV2 = False
                                        Else
                                            oWmiScopeV2 = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            blnWMIV2 = True
                                        End If

                                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                                            oWmiScopeV2.Options.Username = mstrUserName
                                            oWmiScopeV2.Options.Password = mstrPassword
                                            oWmiScopeV2.Options.EnablePrivileges = True
                                            oWmiScopeV2.Options.Impersonation = System.Management.ImpersonationLevel.Impersonate
                                        End If

                                        oWmiScopeV2.Connect()

                                        ' The accumulators are cleared per snapshot so that values
                                        ' from the previous snapshot are not written again when a
                                        ' lookup is skipped or fails.
                                        strAdapters = ""
                                        strVirtualSwitches = ""
                                        strConnectionTypes = ""
                                        strstatus = ""

                                        strMacAddress = ""
                                        strDhcpGuards = ""
                                        strRouterGuards = ""
                                        strPortMirroringModes = ""
                                        strNicTeams = ""

                                        ' The comparison is exact and case-sensitive; for a VM in
                                        ' any other state, each snapshot row gets empty network
                                        ' columns but still carries its name and a timestamp.
                                        If lNode.Value = "Running" Then
                                            Try

                                                ' The v2 path fills connection types through
                                                ' GetSnapVirtualSwitch using both scopes; the v1
                                                ' path fills strstatus through GetVirtualSwitchForV
                                                ' instead, so strConnectionTypes stays empty there.
                                                If blnWMIV2 Then

                                                    VMSummaryInformation.GetSnapshotNetworkAdapter(strSnapShotName, oWmiScopeV2, strAdapters)
                                                    VMSummaryInformation.GetSnapShotNetworkAdvancedFeatures(strSnapShotName, oWmiScopeV2, strMacAddress, strDhcpGuards, strRouterGuards, strPortMirroringModes, strNicTeams)
                                                    VMSummaryInformation.GetSnapVirtualSwitch(strSnapShotName, lscopeV2, oWmiScopeV2, strVirtualSwitches, strConnectionTypes)

                                                Else

                                                    VMSummaryInformation.GetSnapshotNetworkAdapter(strSnapShotName, oWmiScopeV2, strAdapters)
                                                    VMSummaryInformation.GetSnapShotNetworkAdvancedFeaturesV(strSnapShotName, oWmiScopeV2, strMacAddress, strDhcpGuards, strRouterGuards, strPortMirroringModes, strNicTeams)
                                                    VMSummaryInformation.GetVirtualSwitchForV(strSnapShotName, oWmiScopeV2, strVirtualSwitches, strstatus)

                                                End If

                                            Catch ex As Exception
                                                ' The failure is stored through SetErrorInfo and the
                                                ' row is still written with whatever values were
                                                ' filled before the exception.
                                                WMIHelper.SetErrorInfo(pstrDBFilePath, strVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetNetworkingStatusReport", "Networking", TimeStamp)
                                            End Try

                                        End If


                                        oRecordSet("Adapter") = strAdapters
                                        oRecordSet("Connection") = strVirtualSwitches

                                        ' Connection Type is assigned only when a switch was
                                        ' found; otherwise the column keeps whatever the new row
                                        ' held after AddNew.
                                        If Not String.IsNullOrWhiteSpace(strVirtualSwitches) Then
                                            oRecordSet("Connection Type") = strConnectionTypes
                                        End If

                                        oRecordSet("MAC Address Spoofing") = strMacAddress
                                        oRecordSet("DHCP Guard") = strDhcpGuards
                                        oRecordSet("Router Guard") = strRouterGuards
                                        oRecordSet("Port Mirroring Mode") = strPortMirroringModes
                                        oRecordSet("NIC Teaming") = strNicTeams
                                        ' Each row gets its own time of recording, so rows written
                                        ' for one host in one run can differ slightly.
                                        oRecordSet("Status Recorded as on") = Date.Now



                                        ' Update commits this row before the next AddNew, so rows
                                        ' already written stay in the table even if a later
                                        ' snapshot throws.
                                        oRecordSet.Update()

                                    Next

                                Else
                                    ' Placeholder row so the VM still appears in the report when
                                    ' no snapshot data was returned.
                                    oRecordSet.AddNew()

                                    oRecordSet("DomainName") = strDomainName
                                    oRecordSet("Host Name") = strHostName
                                    oRecordSet("VM Name") = strVMName
                                    oRecordSet("Snapshot Name") = ""
                                    oRecordSet("Adapter") = ""
                                    oRecordSet("Connection") = ""
                                    oRecordSet("Connection Type") = ""
                                    oRecordSet("MAC Address Spoofing") = ""
                                    oRecordSet("DHCP Guard") = ""
                                    oRecordSet("Router Guard") = ""
                                    oRecordSet("Port Mirroring Mode") = ""
                                    oRecordSet("NIC Teaming") = ""

                                    oRecordSet("Status Recorded as on") = Date.Now

                                    oRecordSet.Update()
                                End If
                            End If

                            lngCurrentRecord += 1
                            ' Progress advances once per VM entry, not per snapshot row.
                            objProcessingDlg.SetProgress(lngCurrentRecord, lngHostsCount)
                        Next

                    Catch ex As Exception
                        ' An exception here stops processing of all remaining VMs; rows already
                        ' updated are kept and the recordset is closed below.
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForHost")
                    End Try

                    ' The close calls run on the normal path here and are repeated in Finally, so
                    ' cleanup also happens after an exception or an early Exit Sub.
                    If ADConnectionManager.BackEndDatabase = DATABASEKIND.VAL_ACCESS_BE Then
                        CloseRecordset(oRecordSet, True)
                    Else
                        CloseRecordsetEx(oRecordSet)
                    End If

                End If

                'close connection
                If ADConnectionManager.BackEndDatabase = DATABASEKIND.VAL_ACCESS_BE Then
                    CloseConnection(oConnection)
                Else
                    CloseDBConnectionEx(oConnection)
                End If
            End If

        Catch ex As Exception
            ' Catches failures from the ping, version, connection and database-open steps; the
            ' error is logged and not rethrown to the caller.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReportForHost")
        Finally
            'close recordset
            If ADConnectionManager.BackEndDatabase = DATABASEKIND.VAL_ACCESS_BE Then
                ' The Finally block picks the close routine by back-end kind, matching the routine
                ' that opened the recordset and connection.
                CloseRecordset(oRecordSet, True)
            Else
                CloseRecordsetEx(oRecordSet)
            End If

            If ADConnectionManager.BackEndDatabase = DATABASEKIND.VAL_ACCESS_BE Then
                CloseConnection(oConnection)
            Else
                CloseDBConnectionEx(oConnection)
            End If
        End Try

    End Sub
#End Region

End Class
