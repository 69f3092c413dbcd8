' Collects Hyper-V snapshot settings for each host in a chosen host list and saves them to a
' snapshot management table. It writes one row per snapshot, or one placeholder row for a VM that
' has no snapshot data. The report mode picks which database table supplies the hosts. That list
' is read over its own connection, while a second connection holds an empty recordset used only
' for inserts. For each host that answers a ping and is a hosting computer, the code picks the WMI
' virtualization namespace by Windows version, lists the VMs, and asks the shared utilities for
' each VM's snapshots and their start, stop and paging settings. Progress and cancellation run
' through the processing dialog and a class-level flag, and errors are logged per host so the loop
' moves on to the next host.
Imports System
Imports Microsoft.VisualBasic
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Common

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

#Region " Class Level Variable Declarations "
#End Region

#Region " Public Interface - Properties and Methods "

#End Region

#Region "Hyper-V Snapshots Information Collection"


    ''' <summary>
    ''' Builds the snapshot report for the hosts picked by Mode. Mode 0 uses the domain server list,
    ''' Mode 1 the domain summary host list, and Mode 2 the computers of the current scan profile.
    ''' strAlias names the database alias used for every connection, count and error record. Errors
    ''' are caught at two levels: one failed host is recorded and skipped, and any other failure is
    ''' logged under this method's name.
    ''' </summary>
    Private Sub GetSnapshotsManagementReport(ByVal Mode As Short, ByVal strAlias As String)
        Dim lngRecordCounter As Integer
        Dim lngTotalRecordCount As Integer
        Dim strStatusMessage As String
        Dim lngRetVal As Long
        Dim strHostSummaryQuery As String
        Dim ioHostSummaryRS As Object
        Dim ioVMSnapshotsInfoRS As Object = Nothing
        Dim ioConnection As Object = Nothing
        Dim ioRecordset As Object = Nothing
        Dim ioHostListConnection As Object = Nothing
        Dim ioHostListRecordset As Object = Nothing
        Dim blnOpenConnection As Boolean
        Dim isOpenRecordset As Boolean
        Dim blnOpenHostListConnection As Boolean = False
        Dim blnIsOpenHostListRecordset As Boolean = False

        Dim strOldHost As String
        Dim strSQLQuery As String
        Dim strSummaryDBTableName As String
        Dim StrWhereSQL As String
        Dim strWQLQuery As String
        Dim strHostName As String
        Dim strDomainName As String
        Dim strSubKey As String
        Dim numberOfVMs As Integer = 0
        Dim VMName As String
        Dim Status As String
        Dim HostVersion As String


        Dim strSnapShotStartAction As String = String.Empty
        Dim strSnapShotStartDelay As String = String.Empty
        Dim strSnapShotStopAction As String = String.Empty
        Dim strSmartPagingFileLocation As String = String.Empty
        Dim strVHardDiskFile As String = String.Empty
        Dim isHostingComputer2008 As Boolean = False

        Dim strVMName As String = String.Empty
        Dim strHostVersion As String = String.Empty
        Dim strSnapShotAutomaticStartAction As String = String.Empty
        Dim strSnapShotAutomaticStopAction As String = String.Empty
        ' The delay is parsed once here and parsed again for each snapshot, so a snapshot whose
        ' lookup leaves the delay alone does not inherit the previous snapshot's value.
        Dim tsDelayForAutomaticStart As TimeSpan = TimeSpan.Parse("00000000000000:000000:000")
        Dim strSmartPagingFileLocation_2012 As String = String.Empty
        Dim strSnapshotFolderLocation_2012 As String = String.Empty
        Dim strRecoveryFileLocation_2012 As String = String.Empty
        Dim strSnapShotName As String = String.Empty

        Try
            Dim lngPingTime As Long
            Dim ioHostConnection As Object = Nothing
            Dim ohostConnection As Object = Nothing
            Dim strExceptionMsg As String
            Dim CreationDate As Date
            Dim emulatedBIOS As Boolean
            Dim OS As String = ""
            Dim strAutomaticStartAction As String = ""
            Dim tsAutomaticStartDelay As TimeSpan
            Dim strAutomaticStopAction As String = ""
            Dim automaticRecoveryAction As String = ""
            Dim strPGAName As String = ""
            Dim strPGAId As String = ""
            Dim strPGAMembers As String = ""


            ' This empty dictionary is replaced for each host by the result of GetVMState, which
            ' is keyed by VM name.
            Dim strDomainRoleList As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim strDomainRoleELement As KeyValuePair(Of String, String)
            Dim errmsg As String
            Dim strHostingComputerSystem As String

            Dim strVMNumberElements As Object
            Dim strDetailedReportSQL As String
            Dim strDetailedReportRecordset As Object
            Dim ob As Object = Nothing

            Dim objWMIService As ManagementScope = Nothing
            Dim objWMIPath As ManagementPath = Nothing
            Dim objWmiclass As ManagementClass = Nothing
            Dim colVMSWmiObjects As Object = Nothing
            Dim bIsHyperV As Boolean
            Dim isWindowsServer2012 As Boolean = False
            Dim LoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails) = Nothing
            Dim anUser As LoggedOnUsersDetails
            Dim commString As String = ""
            Dim isConnectionOpen As ApiDeclarations.ConMGRConnectionStatus
            Dim propData As PropertyData = Nothing

            Dim strErrorMsg As String = String.Empty
            Dim snapShotDetails As ManagementBaseObject() = Nothing
            Dim m As Integer

            lngTotalRecordCount = 0
            lngRecordCounter = 0

            strSummaryDBTableName = ""
            strSQLQuery = ""

            strSnapShotName = ""
            strVMName = ""

            strSnapShotAutomaticStartAction = ""
            strSnapShotAutomaticStopAction = ""
            tsDelayForAutomaticStart = TimeSpan.Parse("00000000000000:000000:000")
            strSmartPagingFileLocation_2012 = ""
            strSnapshotFolderLocation_2012 = ""
            strRecoveryFileLocation_2012 = ""

            lngRetVal = 8

            isConnectionOpen = ApiDeclarations.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            ' Every mode filters its host table by the current domain name. Mode 2 adds a
            ' profile-name condition to this same clause.
            StrWhereSQL = "DomainName = " & Quotes(mstrDomainName)

            'Set the report mode by specifying in the where clause for the mode selected by the user

            If Mode = 0 Then

                ' In Mode 0, EnumMode chooses between enumerating the domain now into tblServers
                ' and reading the existing tblADServers list.
                If EnumMode = 0 Then
                    ' Runs before the record count and the host query below, so in this sub-mode
                    ' the enumeration has finished before tblServers is counted and read.
                    Call HyperVHelper.GetComputersInDomain(mstrDomainName, strAlias, "Snapshots", TimeStamp)
                    strOldHost = strAlias

                    ' Every table name carries the "Snapshots" prefix for this TimeStamp, so each
                    ' collection run reads and writes its own set of tables.
                    strSummaryDBTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strOldHost = strAlias
                    strSummaryDBTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If


                'Set the sql to fetch the host names from the hyperv summary table
            ElseIf Mode = 1 Then

                strOldHost = strAlias

                strSummaryDBTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"


                'Set the sql to fetch the host names from the hyperv summary table
            ElseIf Mode = 2 Then

                strOldHost = strAlias

                strSummaryDBTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"

                ' Only profile mode narrows the domain filter further, to rows whose [Profile
                ' Name] matches the active scan profile.
                StrWhereSQL = StrWhereSQL & " AND [Profile Name] = " & Quotes(mstrScanProfileName)

            End If

            'Retrieve information from the list of servers in the AD Domain.

            strDetailedReportSQL = "SELECT * from " & strSummaryDBTableName & " WHERE " & StrWhereSQL

            'Get the number of computers to be processed
            lngTotalRecordCount = HyperVHelper.GetRecordCount(strSummaryDBTableName, strAlias, "Snapshots", StrWhereSQL)

            ' The progress maximum is the host count from the same table and WHERE clause as the
            ' detail query, so the bar reaches its end when the loop has visited every host row.
            objProcessingDlg.SetMaxProgressBarValue(lngTotalRecordCount)

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & _
                                                  " Information for " & _
                                                  Quotes(mstrDomainName) & _
                                                  "...")
            ' Shows 0 of total before the first host is processed. The counter rises by one per
            ' host row, whether that host succeeded or failed.
            objProcessingDlg.SetProgress(lngRecordCounter, _
                                         lngTotalRecordCount)


            ' BackEndDatabase 0 uses OpenConnection and OpenRecordSet with explicit cursor and
            ' lock types. Any other value uses the Ex helpers. The open and close calls further
            ' down follow the same branch, so each object is closed by the matching helper.
            If ADConnectionManager.BackEndDatabase = 0 Then

                blnOpenConnection = OpenConnection(ioConnection, strAlias)

                ' The condition 1=2 returns no rows, so the recordset carries only the table's
                ' columns and is used purely for AddNew and Update inserts. It is opened with
                ' optimistic locking so it can be written.
                isOpenRecordset = OpenRecordSet(ioVMSnapshotsInfoRS, _
                                                "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotManagementInfo where 1=2", _
                                                ioConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)


                ' The host list gets its own connection, separate from the insert connection, and
                ' a read-only forward-only recordset, because it is only walked once from start to
                ' end.
                blnOpenHostListConnection = OpenConnection(ioHostListConnection, strAlias)

                blnIsOpenHostListRecordset = OpenRecordSet(ioHostListRecordset, _
                                                    strDetailedReportSQL, _
                                                    ioHostListConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else

                blnOpenConnection = OpenDBConnectionEx(ioConnection, strAlias)
                isOpenRecordset = OpenRecordsetEx(ioConnection, ioVMSnapshotsInfoRS, _
                                                  "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotManagementInfo where 1=2")

                blnOpenHostListConnection = OpenDBConnectionEx(ioHostListConnection, strAlias)
                blnIsOpenHostListRecordset = OpenRecordsetEx(ioHostListConnection, ioHostListRecordset, strDetailedReportSQL)
            End If


            ' Each resource is checked in the order it was opened. The host loop runs only when
            ' both connections and both recordsets opened, and each nested block closes what it
            ' owns on the way out.
            If blnOpenConnection = True Then
                If isOpenRecordset = True Then
                    If blnOpenHostListConnection = True Then
                        If blnIsOpenHostListRecordset = True Then

                            ' The loop ends at the end of the host list or as soon as the cancel
                            ' flag is set. The flag is read once per host, so a cancel takes
                            ' effect after the current host finishes.
                            Do While (Not mblnReportCollectionCanceled) And (Not ioHostListRecordset.EOF)
                                Try

                                    ' Pumping pending window messages only when input is waiting
                                    ' keeps the dialog and its cancel control responsive during
                                    ' long WMI calls.
                                    If ApiDeclarations.GetInputState() Then
                                        Application.DoEvents()
                                    End If

                                    ' The per-host WMI objects are cleared so that a host which
                                    ' fails early cannot reuse the previous host's scope.
                                    objWMIService = Nothing
                                    objWMIPath = Nothing
                                    objWmiclass = Nothing
                                    colVMSWmiObjects = Nothing
                                    LoggedOnUsers = Nothing

                                    ' The host and domain come from the host-list row. Domain Name
                                    ' from this row, not mstrDomainName, is written to every
                                    ' snapshot row.
                                    strHostName = ioHostListRecordset("Host Name").Value
                                    strDomainName = ioHostListRecordset("Domain Name").Value

                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", _
                                                                            mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))


                                    lngPingTime = 0
                                    ' A host that does not answer the ping gets an "Unable to Bind
                                    ' to computer" error record in the else branch. A host that
                                    ' pings but is not a hosting computer system is passed over
                                    ' with nothing recorded.
                                    If HyperVHelper.IsHostPinging(strHostName, lngPingTime) Then
                                        If (Not HyperVHelper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName)) Then
                                        Else
                                            strHostVersion = HyperVHelper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                                            strHostVersion = HyperVHelper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                                            ' Versions starting with 6.0 or 6.1 use the
                                            ' root\virtualization namespace, and all other
                                            ' versions use root\virtualization\v2. For example,
                                            ' "6.1.7601" takes the first path and "6.3.9600" the
                                            ' second. bIsHyperV records which one was chosen.
                                            If strHostVersion.StartsWith("6.0") Or strHostVersion.StartsWith("6.1") Then
                                                objWMIService = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                                bIsHyperV = False
                                            Else
                                                objWMIService = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                                bIsHyperV = True

                                            End If
                                            ' Credentials are set only when both a user name and a
                                            ' password exist and the host is not the local
                                            ' machine, because WMI refuses explicit credentials on
                                            ' local connections.
                                            If (Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                                                objWMIService.Options.Username = mstrUserName
                                                objWMIService.Options.Password = mstrPassword
                                            End If
                                            ' Connect can throw on an unreachable or access-denied
                                            ' namespace. That exception is caught by the per-host
                                            ' handler below, which records an error for this host
                                            ' and moves on.
                                            objWMIService.Connect()
                                            If objWMIService.IsConnected Then
                                                ' Returns the host's VMs as a dictionary keyed by VM
                                                ' name. If it returns Nothing or an empty
                                                ' dictionary, no rows are written for the host.
                                                strDomainRoleList = HyperVHelper.GetVMState(strHostName, mstrUserName, mstrPassword, strHostVersion, "", Nothing)
                                                If Not strDomainRoleList Is Nothing Then
                                                    If strDomainRoleList.Count > 0 Then
                                                        For Each strDomainRoleELement In strDomainRoleList


                                                            VMName = strDomainRoleELement.Key
                                                            ' Entries whose name equals the host name, compared
                                                            ' without regard to case, are skipped, so only guest
                                                            ' VMs get rows.
                                                            If Not String.Equals(VMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                                                snapShotDetails = Nothing
                                                                strErrorMsg = ""
                                                                ' A failure reading one VM's snapshots is logged and
                                                                ' does not stop the loop. snapShotDetails then stays
                                                                ' Nothing, so that VM gets a placeholder row
                                                                ' instead.
                                                                Try

                                                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(VMName, objWMIService, snapShotDetails)

                                                                Catch exGetSnapshots As Exception
                                                                    Call WriteToLog(Err.Number, exGetSnapshots.Message & " Collecting data for " & VMName, _
                                                                                    "DataCollection-VMSnapshotsInfo", _
                                                                                    "GetSnapshotsReport")
                                                                End Try
                                                                If Not IsNothing(snapShotDetails) Then

                                                                    For Each snapInfo As ManagementBaseObject In snapShotDetails

                                                                        ' The per-snapshot outputs are reset before each
                                                                        ' lookup. This stops a lookup that fills nothing
                                                                        ' from writing the previous snapshot's values into
                                                                        ' this row.
                                                                        strSnapShotAutomaticStartAction = ""
                                                                        strSnapShotAutomaticStopAction = ""
                                                                        tsDelayForAutomaticStart = TimeSpan.Parse("00000000000000:000000:000")
                                                                        strSmartPagingFileLocation_2012 = ""
                                                                        strRecoveryFileLocation_2012 = ""
                                                                        ioVMSnapshotsInfoRS.AddNew()
                                                                        ioVMSnapshotsInfoRS("DomainName") = strDomainName
                                                                        ioVMSnapshotsInfoRS("Host Name") = strHostName
                                                                        ioVMSnapshotsInfoRS("VM Name") = VMName
                                                                        ' ElementName is the snapshot's display name. It is
                                                                        ' stored as the row's Snapshot Name and also passed
                                                                        ' as the key for the settings lookup below.
                                                                        ioVMSnapshotsInfoRS("Snapshot Name") = snapInfo("ElementName")

                                                                        strSnapShotName = CStr(snapInfo("ElementName"))
                                                                        ' The settings lookup uses the same 6.0/6.1 version
                                                                        ' split as the namespace choice, so the helper
                                                                        ' matches the namespace the scope is connected to.
                                                                        If strHostVersion.StartsWith("6.0") Or strHostVersion.StartsWith("6.1") Then
                                                                            Call HyperVCommonUtilities.VMSummaryInformation.GetSnapshotManagementActionsForV(strSnapShotName, objWMIService, _
                                                                                                                   strSnapShotAutomaticStartAction, tsDelayForAutomaticStart, strSnapShotAutomaticStopAction, _
                                                                                                                   strSnapshotFolderLocation_2012, strSmartPagingFileLocation_2012, strRecoveryFileLocation_2012)
                                                                        Else
                                                                            Call HyperVCommonUtilities.VMSummaryInformation.GetSnapshotManagementActions(strSnapShotName, objWMIService, _
                                                                                                                   strSnapShotAutomaticStartAction, tsDelayForAutomaticStart, strSnapShotAutomaticStopAction, _
                                                                                                                   strSnapshotFolderLocation_2012, strSmartPagingFileLocation_2012, strRecoveryFileLocation_2012)
                                                                        End If
                                                                        ioVMSnapshotsInfoRS("Automatic Start Action") = strSnapShotAutomaticStartAction
                                                                        ' The delay is stored as whole seconds followed by
                                                                        ' text. For example, a delay of one minute thirty
                                                                        ' seconds has TotalSeconds 90 and is written as "90
                                                                        ' Seconds".
                                                                        ioVMSnapshotsInfoRS("Automatic Start Delay") = CLng(tsDelayForAutomaticStart.TotalSeconds).ToString & " Seconds"
                                                                        ioVMSnapshotsInfoRS("Automatic Stop Action") = strSnapShotAutomaticStopAction
                                                                        ioVMSnapshotsInfoRS("Smart Paging File Location") = strSmartPagingFileLocation_2012
                                                                        ' Each row is stamped with the local time at which
                                                                        ' it was written, not with the run's TimeStamp.
                                                                        ioVMSnapshotsInfoRS("Status Recorded as on") = Date.Now()
                                                                        ' Update commits the new row through the insert
                                                                        ' recordset before the next snapshot's AddNew.
                                                                        ioVMSnapshotsInfoRS.Update()
                                                                    Next snapInfo
                                                                Else
                                                                    ' When no snapshot array came back, one placeholder
                                                                    ' row with blank fields and a delay of "0 Seconds"
                                                                    ' keeps the VM visible in the report.
                                                                    ioVMSnapshotsInfoRS.AddNew()
                                                                    ioVMSnapshotsInfoRS("DomainName") = strDomainName
                                                                    ioVMSnapshotsInfoRS("Host Name") = strHostName
                                                                    ioVMSnapshotsInfoRS("VM Name") = VMName
                                                                    ioVMSnapshotsInfoRS("Snapshot Name") = ""
                                                                    ioVMSnapshotsInfoRS("Automatic Start Action") = ""
                                                                    ioVMSnapshotsInfoRS("Automatic Start Delay") = "0 Seconds"
                                                                    ioVMSnapshotsInfoRS("Automatic Stop Action") = ""
                                                                    ioVMSnapshotsInfoRS("Smart Paging File Location") = ""
                                                                    ioVMSnapshotsInfoRS("Status Recorded as on") = Date.Now()
                                                                    ioVMSnapshotsInfoRS.Update()
                                                                End If


                                                            End If

                                                        Next strDomainRoleELement


                                                    End If

                                                End If

                                            End If
                                        End If
                                    Else
                                        ' lngPingTime is passed in the slot the per-host catch
                                        ' fills with Err.Number, so this error record carries the
                                        ' ping result instead of an error code.
                                        HyperVHelper.SetErrorInfo(strAlias, _
                                                     strHostName, _
                                                     mstrTabName, _
                                                     mstrTabName, _
                                                     lngPingTime, "Unable to Bind to computer", _
                                                     "DataCollection-VMSnapshotsInfo", _
                                                     "GetSnapshotsReport", "Snapshots", TimeStamp)

                                    End If

                                Catch exHost As Exception
                                    ' Any exception for this host, including WMI connect or
                                    ' recordset write failures, is stored against the host.
                                    ' Control then falls through to the counter and MoveNext, so
                                    ' the next host is still processed.
                                    HyperVHelper.SetErrorInfo(strAlias, _
                                                 strHostName, _
                                                 mstrTabName, _
                                                 mstrTabName, _
                                                 Err.Number, Err.Description, _
                                                 "DataCollection-VMSnapshotsInfo", _
                                                 "GetSnapshotsReport", "Snapshots", TimeStamp)
                                End Try

                                'Increment the counter.
                                lngRecordCounter = lngRecordCounter + 1

                                objProcessingDlg.SetProgress(lngRecordCounter, _
                                                             lngTotalRecordCount)

                                ' MoveNext runs after both success and failure, which guarantees
                                ' the loop advances and cannot stall on a failing host.
                                ioHostListRecordset.MoveNext()
                            Loop


                            ' Release memory occupied by the object
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                ' The host-list recordset is closed right after the loop ends,
                                ' before its connection.
                                Call CloseRecordset(ioHostListRecordset, True)
                            Else
                                Call CloseRecordsetEx(ioHostListRecordset)
                            End If
                        End If

                        If ADConnectionManager.BackEndDatabase = 0 Then
                            ' The host-list connection is closed here only on the path where the
                            ' insert connection and recordset both opened. The check after these
                            ' blocks handles the other paths.
                            CloseConnection(ioHostListConnection)
                        Else
                            CloseDBConnectionEx(ioHostListConnection)
                        End If
                    End If

                    ' Release memory occupied by the object
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' Closing the insert recordset after the loop releases it once all rows
                        ' have been added and updated.
                        CloseRecordset(ioVMSnapshotsInfoRS, True)
                    Else
                        CloseRecordsetEx(ioVMSnapshotsInfoRS)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ioConnection)
                Else
                    CloseDBConnectionEx(ioConnection)
                End If
            End If
            ' Covers the paths where the host-list connection opened but the insert connection or
            ' its recordset did not. There the nested blocks above never reach their close call,
            ' so the connection would otherwise stay open. When both opened, this is false and the
            ' connection is not closed twice.
            If blnOpenHostListConnection And Not (blnOpenConnection And isOpenRecordset) Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ioHostListConnection)
                Else
                    CloseDBConnectionEx(ioHostListConnection)
                End If
            End If


        Catch excobj As Exception
            ' Failures outside the per-host loop, such as opening connections or counting hosts,
            ' end the whole report. They are written to the log under this method's name.
            WriteToLog(Err.Number, excobj.Message, _
                       "DataCollection-VMSnapshotsInfo", _
                       "GetSnapshotsManagementReport")
        End Try

    End Sub


#End Region

End Class
