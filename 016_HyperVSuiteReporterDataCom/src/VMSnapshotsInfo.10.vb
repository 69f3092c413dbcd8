' Collects snapshot details for the Hyper-V VMs on a list of hosts read from the database, and
' appends them as records to the snapshot-all-info table. GetSnapshotsAllInfo reads host names
' from a table chosen by the scan mode. It checks each host by ping and by
' IsHostingComputerSystem, then connects over WMI to the virtualization namespace that matches the
' host's Windows version. It asks VMSummaryInformation for each VM's snapshots and their memory,
' processor, integration-service and management-action settings. For each snapshot these values
' are laid out in a scratch DataTable, one setting per cell, and each table row becomes one
' database record. Two connections stay open at once, one for reading hosts and one for writing
' results; four flags track what opened so each open item is closed once.
Imports System.Management
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities


Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase


    ''' <summary>
    ''' Walks the host list for prmMode (0: server list, 1: domain summary host list, 2:
    ''' scan-profile computer list, all filtered by mstrDomainName) and writes snapshot records for
    ''' the VMs it finds. Progress goes to objProcessingDlg, and the walk stops early when
    ''' mblnReportCollectionCanceled is set. A failing host is reported through SetErrorInfo and the
    ''' walk goes on to the next one. A failure outside the loop is only logged, and the Finally
    ''' block then closes whatever is still open.
    ''' </summary>
    Private Sub GetSnapshotsAllInfo(ByVal prmMode As Short, ByVal prmTarget As String)
        Dim lngTotal As Integer
        Dim lngCtr As Integer
        Dim strTargetComputerName As String
        ' Host rows selected by strSnapshotsTableName; each row's "Host Name" and "Domain Name"
        ' fields drive one pass of the loop.
        Dim rsSnapshots As Object = Nothing

        ' Opened on a query that returns no rows; it is used only to append result records through
        ' AddNew and Update.
        Dim rsAllData As Object = Nothing
        Dim cnDB As Object = Nothing
        Dim cnHostList As Object = Nothing
        ' Each flag is set True when its connection or recordset opens and cleared when the normal
        ' path closes it. This lets the Finally block close only what is still open and never
        ' close anything twice.
        Dim blnDBConnOpen As Boolean = False
        Dim blnAllDataRsOpen As Boolean = False
        Dim blnHostListConnOpen As Boolean = False
        Dim blnSnapshotsRsOpen As Boolean = False

        Dim strVMName As String = String.Empty
        Dim strSnapshotDescription As String = String.Empty
        Dim strSnapshotName As String = String.Empty
        Dim strSnapshotType As String = String.Empty
        Dim lngProcessCount As Integer = 0

        Dim objHostVM As System.Management.ManagementBaseObject()

        Dim blnDynamicMemoryEnabled As Boolean
        Dim ulngMinMemoryLimit As UInt64 = 0
        Dim udtMaxMemoryLimit As UInt64 = 0
        Dim ulngSnapMemoryLimits As UInt64 = 0
        Dim strMemoryBuffer As UInt32 = 0
        Dim strMemoryWeight As UInt32 = 0

        Dim strOperatingSystemShutdown As String = String.Empty
        Dim strTimeSynchronization As String = String.Empty
        Dim strDataExchange As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strBackup As String = String.Empty

        Dim strAutomaticStartupAction As String = String.Empty
        Dim udtAutomaticStartupDelay As TimeSpan
        Dim strAutomaticRecoveryAction As String = String.Empty
        Dim strAutomaticShutdownAction As String = String.Empty
        Dim strSmartPagingFileLocation As String = String.Empty
        Dim strSuspendDataLocation As String = String.Empty

        Dim strOSVersionInfo As String = String.Empty

        Dim strSnapshotsTableName As String

        ' Maps each VM name on the current host to its state text; a value of "Running" decides
        ' whether processor and integration data are gathered.
        Dim VMStatus As New Dictionary(Of String, String)

        Dim strDomainName As String
        Dim strCriteria As String
        Dim strSnapshotInfo As String = String.Empty
        Dim strProcessorInfo As String = String.Empty
        Dim strProcessorArchitecture As String = String.Empty
        Dim objLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)

        ' Scratch table rebuilt for every snapshot. The record writer reads Memory, Processor,
        ' Integration Services and Management Actions by positions 4 to 7, so the eight columns
        ' must keep the order in which they are added in the loop.
        Dim dtSnapshotsTable As DataTable = New DataTable

        Dim drSnapshot As DataRow

        ' Next row to fill for the column currently being written; it is set back to 0 before each
        ' column's block, so each column fills rows from the top.
        Dim lngIdx As Integer = 0
        Dim strTabName As String = ""
        Dim numClusterActiveHosts As UInt16 = 0
        Dim udtMaintenanceMode As UInt16 = 0
        Dim strNumClusterActiveHosts As String = String.Empty
        Dim strMaintenanceMode As String = String.Empty
        Dim strSupportedFeatures As String = String.Empty
        Dim strTimeOfLastConfigurationChange As String = String.Empty

        Dim scope As Management.ManagementScope
        Dim scopeManagementActions As Management.ManagementScope
        Dim objPath As ManagementPath
        Dim objNPath As String() = Nothing
        Dim i64PingReply As Long
        Dim strHostList As String
        Try

            ' The domain filter applies in every mode; mode 2 narrows it further by scan profile
            ' name.
            strCriteria = "DomainName = " & mGlob.Quotes(mstrDomainName)

            If prmMode = 0 Then
                If EnumMode = 0 Then
                    ' Only in mode 0 with EnumMode 0 is GetComputersInDomain called before
                    ' tblServers is read; the other cases read their table as it stands.
                    HyperVHelper.GetComputersInDomain(mstrDomainName, prmTarget, "Snapshots", TimeStamp)
                    strTargetComputerName = prmTarget
                    strTabName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strTargetComputerName = prmTarget
                    strTabName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"

                End If
            ElseIf prmMode = 1 Then
                strTargetComputerName = prmTarget
                strTabName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf prmMode = 2 Then
                strTargetComputerName = prmTarget
                strTabName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                strCriteria = strCriteria & " AND [Profile Name] = " & mGlob.Quotes(mstrScanProfileName)
            End If
            ' Holds a full SELECT statement, not a table name; it is the query that rsSnapshots is
            ' opened on.
            strSnapshotsTableName = "SELECT * from " & strTabName & " WHERE " & strCriteria

            ' The count uses the same table and criteria as the query, so the progress bar maximum
            ' matches the number of host rows the loop will visit when it is not canceled.
            lngTotal = HyperVHelper.GetRecordCount(strTabName, prmTarget, "Snapshots", strCriteria)

            objProcessingDlg.SetMaxProgressBarValue(lngTotal)
            ' This first description names only the domain; each host pass replaces it with one
            ' that also names the host being processed.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            ' lngCtr has not been assigned yet and is 0, so the bar starts empty.
            objProcessingDlg.SetProgress(lngCtr, lngTotal)

            ' BackEndDatabase selects between two sets of data-access helpers. Every open here has
            ' a matching close, both in the normal path and in Finally, that makes the same test,
            ' so the pairs must stay in step.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnDBConnOpen = OpenConnection(cnDB, prmTarget)
                ' WHERE 1=2 is never true, so this recordset carries the table's columns but no
                ' rows and is ready for appending.
                blnAllDataRsOpen = OpenRecordSet(rsAllData, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotAllInfo where 1=2", cnDB, 0, 3, 3)
                ' The host list gets its own connection, so the rows being read from rsSnapshots
                ' stay apart from the writes made through cnDB.
                blnHostListConnOpen = OpenConnection(cnHostList, prmTarget)
                blnSnapshotsRsOpen = OpenRecordSet(rsSnapshots, strSnapshotsTableName, cnHostList, 0, 1, 3)
            Else
                blnDBConnOpen = OpenDBConnectionEx(cnDB, prmTarget)
                blnAllDataRsOpen = OpenRecordsetEx(cnDB, rsAllData, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotAllInfo where 1=2")

                blnHostListConnOpen = OpenDBConnectionEx(cnHostList, prmTarget)
                blnSnapshotsRsOpen = OpenRecordsetEx(cnHostList, rsSnapshots, strSnapshotsTableName)
            End If

            ' Nothing is collected unless all four opens succeeded. Whatever did open is still
            ' closed, either at the end of its level here or in Finally.
            If blnDBConnOpen = True Then

                If blnAllDataRsOpen = True Then
                    If blnHostListConnOpen = True Then
                        If blnSnapshotsRsOpen = True Then
                            ' The cancel flag is checked once per host, so a cancel takes effect
                            ' only after the current host finishes.
                            Do While (Not mblnReportCollectionCanceled) And (Not rsSnapshots.EOF)
                                Try
                                    ' DoEvents runs only when input is waiting. This lets the
                                    ' progress dialog redraw and respond without paying that cost
                                    ' on every host.
                                    If NativeMethods.GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    ' These checks add each column once, on the first host; later
                                    ' passes find the columns already present. The order of these
                                    ' adds sets the positions the record writer reads.
                                    If Not dtSnapshotsTable.Columns.Contains("Domain Name") Then
                                        dtSnapshotsTable.Columns.Add("Domain Name", GetType(String))
                                    End If
                                    If Not dtSnapshotsTable.Columns.Contains("Host Name") Then
                                        dtSnapshotsTable.Columns.Add("Host Name", GetType(String))
                                    End If
                                    If Not dtSnapshotsTable.Columns.Contains("VM Name") Then
                                        dtSnapshotsTable.Columns.Add("VM Name", GetType(String))
                                    End If
                                    If Not dtSnapshotsTable.Columns.Contains("Snapshot Name") Then
                                        dtSnapshotsTable.Columns.Add("Snapshot Name", GetType(String))
                                    End If
                                    If Not dtSnapshotsTable.Columns.Contains("Memory") Then
                                        dtSnapshotsTable.Columns.Add("Memory", GetType(String))
                                    End If
                                    If Not dtSnapshotsTable.Columns.Contains("Processor") Then
                                        dtSnapshotsTable.Columns.Add("Processor", GetType(String))
                                    End If
                                    If Not dtSnapshotsTable.Columns.Contains("Integration Services") Then
                                        dtSnapshotsTable.Columns.Add("Integration Services", GetType(String))
                                    End If
                                    If Not dtSnapshotsTable.Columns.Contains("Management Actions") Then
                                        dtSnapshotsTable.Columns.Add("Management Actions", GetType(String))
                                    End If

                                    ' Cleared per host so nothing from the previous host is reused
                                    ' if this host fails early.
                                    scope = Nothing
                                    objPath = Nothing
                                    scopeManagementActions = Nothing
                                    objLoggedOnUsers = Nothing

                                    ' Both values come from the current list row. The domain
                                    ' written to every result record is this row's value, not
                                    ' mstrDomainName.
                                    strHostList = rsSnapshots("Host Name").Value
                                    strDomainName = rsSnapshots("Domain Name").Value
                                    ' The current host name is shown on a second line of the
                                    ' dialog text while that host is processed.
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostList))
                                    ' Reset so the code passed to SetErrorInfo reflects only this
                                    ' host's ping.
                                    i64PingReply = 0

                                    ' A host that does not answer is recorded through SetErrorInfo
                                    ' with the ping reply code. A host that answers but fails
                                    ' IsHostingComputerSystem is skipped with no record and no
                                    ' error.
                                    If HyperVHelper.IsHostPinging(strHostList, i64PingReply) Then

                                        If HyperVHelper.IsHostingComputerSystem(strHostList, mstrUserName, mstrPassword, strDomainName) Then
                                            ' The version string chooses both the WMI namespace
                                            ' here and the management-action reader further down.
                                            strOSVersionInfo = HyperVHelper.GetWindowsVersion(strHostList, mstrUserName, mstrPassword)
                                            strOSVersionInfo = HyperVHelper.GetWindowsVersion(strHostList, mstrUserName, mstrPassword)
                                            ' Versions starting with 6.0 or 6.1 use
                                            ' root\virtualization; every other string, including
                                            ' an empty one, uses root\virtualization\v2. For
                                            ' example, "6.3.9600" goes to v2.
                                            If strOSVersionInfo.StartsWith("6.0") Or strOSVersionInfo.StartsWith("6.1") Then
                                                scope = New Management.ManagementScope("\\" & strHostList & "\root\virtualization")
                                            Else
                                                scope = New Management.ManagementScope("\\" & strHostList & "\root\virtualization\v2")
                                            End If

                                            ' Credentials are set only when both user name and
                                            ' password are given and the host is not this machine;
                                            ' a local WMI connection runs under the caller's
                                            ' identity.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostList.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                scope.Options.Username = (mstrUserName)
                                                scope.Options.Password = (mstrPassword)
                                            End If

                                            ' Connect throws when it cannot reach the namespace.
                                            ' That lands in the per-host Catch, which records the
                                            ' error and lets the loop move to the next host.
                                            scope.Connect()

                                            If scope.IsConnected() = True Then

                                                ' Returns VM name to state text for this host.
                                                ' Nothing or an empty result writes no records for
                                                ' the host.
                                                VMStatus = HyperVHelper.GetVMState(strHostList, mstrUserName, mstrPassword, strOSVersionInfo, "", Nothing)

                                                If Not VMStatus Is Nothing Then
                                                    If VMStatus.Count > 0 Then
                                                        ' Each VM is handled on its own; the state text in
                                                        ' item.Value is written to every record produced for
                                                        ' that VM.
                                                        For Each item As KeyValuePair(Of String, String) In VMStatus

                                                            strVMName = item.Key
                                                            ' An entry whose key equals the host name, ignoring
                                                            ' case, is skipped and produces no record.
                                                            If Not String.Equals(strVMName, strHostList, StringComparison.InvariantCultureIgnoreCase) Then

                                                                ' Cleared before the lookup so that a failed lookup
                                                                ' leaves Nothing. The VM then gets the single
                                                                ' empty-snapshot record below, rather than the
                                                                ' previous VM's snapshots.
                                                                objHostVM = Nothing

                                                                strSnapshotDescription = ""

                                                                ' A failure here is logged with the VM name and does
                                                                ' not stop the host. The VM then falls to the
                                                                ' blank-snapshot record.
                                                                Try
                                                                    VMSummaryInformation.GetSnapshotsInformation(strVMName, scope, objHostVM)
                                                                Catch ex As Exception
                                                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                                                End Try

                                                                ' Nothing means the lookup returned nothing or
                                                                ' failed. A returned empty array skips the loop and
                                                                ' writes nothing at all for this VM.
                                                                If Not IsNothing(objHostVM) Then
                                                                    ' Each snapshot object yields its own set of
                                                                    ' records; ElementName supplies the snapshot name
                                                                    ' that is used for the record and for every settings
                                                                    ' lookup below.
                                                                    For Each objHostVMI As ManagementBaseObject In objHostVM

                                                                        ' These values are reset for each snapshot. A lookup
                                                                        ' below whose error is swallowed then leaves these
                                                                        ' defaults rather than the previous snapshot's
                                                                        ' values.
                                                                        strAutomaticStartupAction = ""
                                                                        strAutomaticRecoveryAction = ""

                                                                        ' The start delay is reset along with the action
                                                                        ' strings, so a failed management-action lookup does
                                                                        ' not carry the last snapshot's delay forward.
                                                                        udtAutomaticStartupDelay = TimeSpan.Parse("00000000000000:000000:000")
                                                                        strAutomaticShutdownAction = ""
                                                                        strSuspendDataLocation = ""
                                                                        udtMaxMemoryLimit = 0
                                                                        ulngMinMemoryLimit = 0
                                                                        ulngSnapMemoryLimits = 0
                                                                        blnDynamicMemoryEnabled = False
                                                                        strMemoryWeight = 0
                                                                        strMemoryBuffer = 0
                                                                        strSnapshotType = ""
                                                                        ' Emptied so row positions start at 0 for this
                                                                        ' snapshot.
                                                                        dtSnapshotsTable.Rows.Clear()
                                                                        lngIdx = 0

                                                                        strSnapshotName = objHostVMI("ElementName")
                                                                        ' With four values, Add fills Domain Name, Host
                                                                        ' Name, VM Name and Snapshot Name in row 0. The
                                                                        ' other four columns are left as DBNull, which
                                                                        ' ToString later turns into an empty string.
                                                                        dtSnapshotsTable.Rows.Add(strDomainName, strHostList, strVMName, strSnapshotName)

                                                                        Try

                                                                            ' Errors are swallowed, so the memory lines below
                                                                            ' then show the reset values (0 and False).
                                                                            VMSummaryInformation.GetSnapshotMemoryInformation(strSnapshotName, scope, udtMaxMemoryLimit, ulngMinMemoryLimit, ulngSnapMemoryLimits, blnDynamicMemoryEnabled, strMemoryBuffer, strMemoryWeight, strSnapshotType)

                                                                        Catch ex As Exception

                                                                        End Try

                                                                        Try
                                                                            ' This second scope uses the namespace chosen for
                                                                            ' scope, and it is created and connected once per
                                                                            ' snapshot. Any
                                                                            ' failure here is swallowed, and the action values
                                                                            ' stay as reset above.
                                                                            scopeManagementActions = New Management.ManagementScope(scope.Path.Path)
                                                                            ' This scope sets credentials whenever the host is
                                                                            ' remote, even when the user name or password is
                                                                            ' empty; the first scope also requires both to be
                                                                            ' present.
                                                                            If Not strHostList.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                                                scopeManagementActions.Options.Username = (mstrUserName)
                                                                                scopeManagementActions.Options.Password = (mstrPassword)
                                                                            End If
                                                                            ' A failed Connect throws into the empty Catch
                                                                            ' below, so the snapshot is still written, with
                                                                            ' blank action values.
                                                                            scopeManagementActions.Connect()

                                                                            If scopeManagementActions.IsConnected() = True Then
                                                                                ' The same 6.0/6.1 test used for the namespace picks
                                                                                ' between the two management-action readers.
                                                                                If strOSVersionInfo.StartsWith("6.0") Or strOSVersionInfo.StartsWith("6.1") Then
                                                                                    VMSummaryInformation.GetSnapshotManagementActionsForV(strSnapshotName, scopeManagementActions, strAutomaticStartupAction, udtAutomaticStartupDelay, strAutomaticRecoveryAction, strSmartPagingFileLocation, strAutomaticShutdownAction, strSuspendDataLocation)
                                                                                Else
                                                                                    VMSummaryInformation.GetSnapshotManagementActions(strSnapshotName, scopeManagementActions, strAutomaticStartupAction, udtAutomaticStartupDelay, strAutomaticRecoveryAction, strSmartPagingFileLocation, strAutomaticShutdownAction, strSuspendDataLocation)
                                                                                End If
                                                                            End If

                                                                        Catch ex As Exception
                                                                        End Try

                                                                        ' Row 0 always exists here, having been added with
                                                                        ' the snapshot name. The startup memory line
                                                                        ' therefore lands in row 0 and lngIdx becomes 1.
                                                                        If ulngSnapMemoryLimits.ToString IsNot Nothing Then
                                                                            If lngIdx < dtSnapshotsTable.Rows.Count Then

                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Memory") = "Startup Memory (MB) =" & ulngSnapMemoryLimits.ToString
                                                                                lngIdx = lngIdx + 1

                                                                            End If
                                                                        End If

                                                                        ' Each block from here writes to row lngIdx if it
                                                                        ' exists, and otherwise appends a blank row first.
                                                                        ' In the else branch lngIdx equals Rows.Count, so
                                                                        ' the appended row is exactly the one indexed. For
                                                                        ' example, with one row present and lngIdx 1, a
                                                                        ' second row is added and filled.
                                                                        If lngIdx < dtSnapshotsTable.Rows.Count Then

                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Memory") = "Dynamic Memory Enabled =" & blnDynamicMemoryEnabled
                                                                            lngIdx = lngIdx + 1

                                                                        Else
                                                                            dtSnapshotsTable.Rows.Add()
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Memory") = "Dynamic Memory Enabled =" & blnDynamicMemoryEnabled
                                                                            lngIdx = lngIdx + 1
                                                                        End If

                                                                        ' Minimum memory goes to row 2, appended on the
                                                                        ' first pass because only rows 0 and 1 exist.
                                                                        If lngIdx < dtSnapshotsTable.Rows.Count Then

                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Memory") = "Minimum Memory(MB) =" & ulngMinMemoryLimit.ToString
                                                                            lngIdx = lngIdx + 1

                                                                        Else
                                                                            dtSnapshotsTable.Rows.Add()
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Memory") = "Minimum Memory(MB) =" & ulngMinMemoryLimit.ToString
                                                                            lngIdx = lngIdx + 1
                                                                        End If


                                                                        ' Maximum memory goes to row 3.
                                                                        If lngIdx < dtSnapshotsTable.Rows.Count Then

                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Memory") = "Maximum Memory(MB) =" & udtMaxMemoryLimit.ToString
                                                                            lngIdx = lngIdx + 1

                                                                        Else
                                                                            dtSnapshotsTable.Rows.Add()
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Memory") = "Maximum Memory(MB) =" & udtMaxMemoryLimit.ToString

                                                                            lngIdx = lngIdx + 1
                                                                        End If


                                                                        ' Memory buffer goes to row 4.
                                                                        If lngIdx < dtSnapshotsTable.Rows.Count Then

                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Memory") = "Memory Buffer =" & strMemoryBuffer.ToString
                                                                            lngIdx = lngIdx + 1

                                                                        Else
                                                                            dtSnapshotsTable.Rows.Add()
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Memory") = "Memory Buffer =" & strMemoryBuffer.ToString

                                                                            lngIdx = lngIdx + 1
                                                                        End If

                                                                        ' Memory weight fills row 5, so every snapshot's
                                                                        ' table has six rows after the memory block. The
                                                                        ' integration and management blocks below fit inside
                                                                        ' these rows.
                                                                        If lngIdx < dtSnapshotsTable.Rows.Count Then

                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Memory") = "Memory Weight =" & strMemoryWeight.ToString
                                                                            lngIdx = lngIdx + 1

                                                                        Else
                                                                            dtSnapshotsTable.Rows.Add()
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Memory") = "Memory Weight =" & strMemoryWeight.ToString

                                                                            lngIdx = lngIdx + 1
                                                                        End If

                                                                        'checking each VM is power off and ON

                                                                        If item.Value = "Running" Then
                                                                            'Processor
                                                                            udtMaintenanceMode = 0
                                                                            ' Reached only when the VM's state text equals
                                                                            ' "Running". For other states the Processor and
                                                                            ' Integration Services cells stay DBNull and are
                                                                            ' written as empty strings.
                                                                            objNPath = New String() {strSnapshotName}
                                                                            ' udtMaintenanceMode is set to 0 just before this
                                                                            ' call and is the value written below as the number
                                                                            ' of processors.
                                                                            VMSummaryInformation.GetSnapshotProcessInfo(objNPath, scope, strSnapshotInfo, strProcessorInfo, strNumClusterActiveHosts, strSupportedFeatures, strProcessorArchitecture, strTimeOfLastConfigurationChange, lngProcessCount, udtMaintenanceMode, numClusterActiveHosts, strMaintenanceMode)

                                                                            ' Integration service states for this snapshot; they
                                                                            ' are written to rows 0 to 4 of the Integration
                                                                            ' Services column below.
                                                                            HyperVCommonUtilities.VMSummaryInformation.GetSnapShotIntegration(strSnapshotName, scope, strOperatingSystemShutdown, strTimeSynchronization, strDataExchange, strHeartbeat, strBackup)

                                                                            'Integration

                                                                            lngIdx = 0

                                                                            ' With lngIdx back at 0, the five integration lines
                                                                            ' fill rows 0 to 4. All of these already exist from
                                                                            ' the memory block, so no rows are added here.
                                                                            If lngIdx < dtSnapshotsTable.Rows.Count Then
                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Integration Services") = "Operating system shutdown =" & strOperatingSystemShutdown
                                                                                lngIdx = lngIdx + 1
                                                                            Else
                                                                                dtSnapshotsTable.Rows.Add()
                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Integration Services") = "Operating system shutdown =" & strOperatingSystemShutdown
                                                                                lngIdx = lngIdx + 1
                                                                            End If

                                                                            If lngIdx < dtSnapshotsTable.Rows.Count Then
                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Integration Services") = "Time synchronization =" & strTimeSynchronization
                                                                                lngIdx = lngIdx + 1
                                                                            Else
                                                                                dtSnapshotsTable.Rows.Add()
                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Integration Services") = "Time synchronization =" & strTimeSynchronization
                                                                                lngIdx = lngIdx + 1
                                                                            End If

                                                                            If lngIdx < dtSnapshotsTable.Rows.Count Then
                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Integration Services") = "Data Exchange =" & strDataExchange
                                                                                lngIdx = lngIdx + 1
                                                                            Else
                                                                                dtSnapshotsTable.Rows.Add()
                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Integration Services") = "Data Exchange =" & strDataExchange
                                                                                lngIdx = lngIdx + 1
                                                                            End If

                                                                            If lngIdx < dtSnapshotsTable.Rows.Count Then
                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Integration Services") = "Heartbeat =" & strHeartbeat
                                                                                lngIdx = lngIdx + 1
                                                                            Else
                                                                                dtSnapshotsTable.Rows.Add()
                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Integration Services") = "Heartbeat =" & strHeartbeat
                                                                                lngIdx = lngIdx + 1
                                                                            End If

                                                                            If lngIdx < dtSnapshotsTable.Rows.Count Then
                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Integration Services") = "Backup (Volume snapshot) =" & strBackup
                                                                                lngIdx = lngIdx + 1
                                                                            Else
                                                                                dtSnapshotsTable.Rows.Add()
                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Integration Services") = "Backup (Volume snapshot) =" & strBackup
                                                                                lngIdx = lngIdx + 1
                                                                            End If

                                                                            'Processor

                                                                            lngIdx = 0
                                                                            ' Only one processor line is written, into row 0.
                                                                            If lngIdx < dtSnapshotsTable.Rows.Count Then
                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Processor") = "Number of Processors =" & udtMaintenanceMode.ToString
                                                                                lngIdx = lngIdx + 1

                                                                            Else
                                                                                dtSnapshotsTable.Rows.Add()
                                                                                dtSnapshotsTable.Rows(lngIdx).Item("Processor") = "Number of Processors =" & udtMaintenanceMode.ToString
                                                                                lngIdx = lngIdx + 1
                                                                            End If
                                                                        End If
                                                                        'Management Actions
                                                                        lngIdx = 0

                                                                        ' lngIdx was reset, so the management actions fill
                                                                        ' rows 0 to 3. This block runs for every VM state,
                                                                        ' not only Running.
                                                                        If lngIdx < dtSnapshotsTable.Rows.Count Then
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Management Actions") = "Automatic Start Action =" & strAutomaticStartupAction
                                                                            lngIdx = lngIdx + 1

                                                                        Else
                                                                            dtSnapshotsTable.Rows.Add()
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Management Actions") = "Automatic Start Action =" & strAutomaticStartupAction
                                                                            lngIdx = lngIdx + 1
                                                                        End If

                                                                        If lngIdx < dtSnapshotsTable.Rows.Count Then
                                                                            ' TotalSeconds is the whole delay in seconds. A
                                                                            ' delay of 2 minutes 5 seconds is written as
                                                                            ' "125 Seconds".
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Management Actions") = "Automatic Start Delay =" & CLng(udtAutomaticStartupDelay.TotalSeconds).ToString & " Seconds"
                                                                            lngIdx = lngIdx + 1

                                                                        Else
                                                                            dtSnapshotsTable.Rows.Add()
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Management Actions") = "Automatic Start Delay =" & CLng(udtAutomaticStartupDelay.TotalSeconds).ToString & " Seconds"
                                                                            lngIdx = lngIdx + 1
                                                                        End If

                                                                        If lngIdx < dtSnapshotsTable.Rows.Count Then
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Management Actions") = "Automatic Stop Action =" & strAutomaticRecoveryAction
                                                                            lngIdx = lngIdx + 1

                                                                        Else
                                                                            dtSnapshotsTable.Rows.Add()
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Management Actions") = "Automatic Stop Action =" & strAutomaticRecoveryAction
                                                                            lngIdx = lngIdx + 1

                                                                        End If

                                                                        ' Last line of the layout. For a Running VM, row 0
                                                                        ' now has a value in every column, rows 1 to 3 have
                                                                        ' memory, integration and management values, row 4
                                                                        ' has memory and integration, and row 5 has memory
                                                                        ' only.
                                                                        If lngIdx < dtSnapshotsTable.Rows.Count Then
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Management Actions") = "Smart Paging File Location =" & strSmartPagingFileLocation
                                                                            lngIdx = lngIdx + 1
                                                                        Else
                                                                            dtSnapshotsTable.Rows.Add()
                                                                            dtSnapshotsTable.Rows(lngIdx).Item("Management Actions") = "Smart Paging File Location =" & strSmartPagingFileLocation
                                                                            lngIdx = lngIdx + 1
                                                                        End If

                                                                        'records count, stating the datatable has to process
                                                                        For Each drSnapshot In dtSnapshotsTable.Rows
                                                                            ' Each table row becomes one record, and the
                                                                            ' identifying fields repeat on every record. One
                                                                            ' snapshot therefore yields six records, whatever
                                                                            ' the VM's state.
                                                                            rsAllData.AddNew()
                                                                            rsAllData("DomainName") = strDomainName
                                                                            rsAllData("Host Name") = strHostList
                                                                            rsAllData("VM Name") = strVMName
                                                                            rsAllData("State") = item.Value
                                                                            rsAllData("Snapshot Name") = objHostVMI("ElementName")
                                                                            ' Positions 4 to 7 are Memory, Processor,
                                                                            ' Integration Services and Management Actions, per
                                                                            ' the column adds at the top of the loop; DBNull
                                                                            ' cells come out as empty strings.
                                                                            rsAllData("Memory") = drSnapshot.Item(4).ToString
                                                                            rsAllData("Processor") = drSnapshot.Item(5).ToString
                                                                            rsAllData("Integration Services") = drSnapshot.Item(6).ToString
                                                                            rsAllData("Management Actions") = drSnapshot.Item(7).ToString
                                                                            ' Each record takes its own DateTime.Now, so the
                                                                            ' records from one snapshot can differ slightly in
                                                                            ' time.
                                                                            rsAllData("Status Recorded as on") = DateTime.Now 'Date and time
                                                                            rsAllData.Update()
                                                                        Next
                                                                        ' Cleared after writing, and again at the start of
                                                                        ' the next snapshot, so no rows carry from one
                                                                        ' snapshot to the next.
                                                                        dtSnapshotsTable.Rows.Clear()


                                                                    Next
                                                                Else
                                                                    ' A VM whose snapshot lookup gave Nothing still gets
                                                                    ' exactly one record, with its state filled and the
                                                                    ' snapshot and setting fields blank.
                                                                    rsAllData.AddNew()
                                                                    rsAllData("DomainName") = strDomainName
                                                                    rsAllData("Host Name") = strHostList
                                                                    rsAllData("VM Name") = strVMName
                                                                    rsAllData("State") = item.Value
                                                                    rsAllData("Snapshot Name") = ""
                                                                    rsAllData("Memory") = ""
                                                                    rsAllData("Processor") = ""
                                                                    rsAllData("Integration Services") = ""
                                                                    rsAllData("Management Actions") = ""
                                                                    rsAllData("Status Recorded as on") = DateTime.Now 'Date and time
                                                                    rsAllData.Update()
                                                                End If

                                                            End If

                                                        Next
                                                    End If
                                                End If

                                            End If
                                        End If
                                    Else

                                        ' The ping reply code is passed as the error number for
                                        ' this host.
                                        HyperVHelper.SetErrorInfo(prmTarget, strHostList, mstrTabName, mstrTabName, CInt(i64PingReply), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Any exception for this host is recorded here, including
                                    ' Connect failures and errors in the layout or record writes.
                                    ' The counter and MoveNext below still run, so the loop
                                    ' continues with the next host.
                                    HyperVHelper.SetErrorInfo(prmTarget, strHostList, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                End Try

                                ' Counted after every host, whether it succeeded, failed or was
                                ' skipped, so the bar reaches lngTotal when the list is read to
                                ' the end.
                                lngCtr = lngCtr + 1

                                objProcessingDlg.SetProgress(lngCtr, lngTotal)

                                ' Moving outside the Try means a failing host never leaves the
                                ' same row to be processed again.
                                rsSnapshots.MoveNext()

                            Loop


                            ' Normal-path close, in reverse order of opening. Each flag is cleared
                            ' right after its close so Finally does not close the item again.
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                CloseRecordset(rsSnapshots, True)
                            Else
                                CloseRecordsetEx(rsSnapshots)
                            End If
                            blnSnapshotsRsOpen = False

                        End If

                        ' Reached whenever the host-list connection opened, even if its recordset
                        ' did not.
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseConnection(cnHostList)
                        Else
                            CloseDBConnectionEx(cnHostList)
                        End If
                        blnHostListConnOpen = False

                    End If
                    ' The result recordset is closed after reading ends, and also when the
                    ' host-list connection failed to open.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(rsAllData, True)
                    Else
                        CloseRecordsetEx(rsAllData)
                    End If
                    blnAllDataRsOpen = False

                End If

                ' The write connection is closed last, after both recordsets and the host-list
                ' connection.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(cnDB)
                Else
                    CloseDBConnectionEx(cnDB)
                End If
                blnDBConnOpen = False

            End If

        Catch ex As Exception
            ' Errors outside the per-host loop, such as a failing record count or open, are only
            ' logged; no error record is written for them.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfo")
        Finally
            ' Runs after success, error or cancel. Only items whose flags are still True get
            ' closed here: those left open by an exception, or by a failed open of an item they
            ' depend on. They are closed in the same order as on the normal path.
            If blnSnapshotsRsOpen = True Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(rsSnapshots, True)
                Else
                    CloseRecordsetEx(rsSnapshots)
                End If
            End If
            If blnHostListConnOpen = True Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(cnHostList)
                Else
                    CloseDBConnectionEx(cnHostList)
                End If
            End If
            If blnAllDataRsOpen = True Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(rsAllData, True)
                Else
                    CloseRecordsetEx(rsAllData)
                End If
            End If
            If blnDBConnOpen = True Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(cnDB)
                Else
                    CloseDBConnectionEx(cnDB)
                End If
            End If
        End Try
    End Sub

End Class
