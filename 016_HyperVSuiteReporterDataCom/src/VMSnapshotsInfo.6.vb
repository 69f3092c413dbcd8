' Builds a per-snapshot processor report for Hyper-V hosts and stores it in a database table.
' GetSnapshotsProcessorReport reads a list of hosts from a database table chosen by the processing
' mode. It pings each host and checks it with IsHostingComputerSystem. It then connects to the
' host's WMI virtualization namespace and lists its VMs. For each VM it writes one row per
' snapshot, or a placeholder row when there are none, into tblSnapshotProcessorInfo. Two database
' connections stay open for the whole run: one reads the host list and one appends report rows.
' Boolean flags record which connections and recordsets are open so the Finally block can close
' whatever the normal path did not.
Imports System.Management
Imports CommonUtilities
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports HyperVCommonUtilities

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' The iprocessing value picks the host list: 0 uses the domain server tables, 1 the domain
    ''' summary hosts list, and 2 the scan-profile computer list. strADODBConstring is used both to
    ''' read that list and to write the report rows.
    ''' </summary>
    Private Sub GetSnapshotsProcessorReport(ByVal iprocessing As Short, ByVal strADODBConstring As String)

        Dim lRecordCount As Integer
        Dim lCounter As Integer = 0

        ' The names below do not match their roles. rsSnapshotAvailableInfo is the read-only host
        ' list. cnSnapshotInfo and rsSnapshotAvailableRecordSet are the write connection and the
        ' recordset rows are appended to. snapshotAvailableRecordSet is the connection behind the
        ' host list.
        Dim rsSnapshotAvailableInfo As Object = Nothing
        Dim strSnapShotInfoTableName As String = ""
        Dim strADODBConstr As String

        ' Each flag is set True when its open call succeeds and reset to False right after a
        ' normal close, so the Finally block closes only what is still open after an exception.
        Dim blnConnection As Boolean = False
        Dim blnSnapshotInfo As Boolean = False
        Dim cnSnapshotInfo As Object = Nothing
        Dim rsSnapshotAvailableRecordSet As Object = Nothing
        Dim rsSnapshotAvailableConnection As Object = Nothing
        Dim blnAvailableSnapshotConnection As Boolean = False
        Dim blnAvailablSnapshotRecordSet As Boolean = False

        Dim snapshotAvailableRecordSet As Object = Nothing
        Dim strFilterCondition As String
        Dim strSelect As String
        Dim strDomainName As String
        Dim strHostName As String
        Dim strSnapshotName As String = String.Empty
        Dim strComputerSystem As String
        Dim eConMgrStatus As ConMGRConnectionStatus
        Dim strVMName As String = String.Empty
        Dim strSnapshotSelectionFilter As String
        Dim dicVMList As New Dictionary(Of String, String)
        Dim dicLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
        Dim objSnapshotProcessorWMI As ManagementBaseObject()
        Dim strSnapshotProcessorSetting As String() = Nothing
        Dim strSnapshotElementName As String = String.Empty
        Dim strSnapshotName_Processor As String = String.Empty
        Dim strSnapshotSID_Processor As String = String.Empty
        Dim strSnapshotProcessorNumberOfProcessor As String = String.Empty
        Dim strSnapshotProcessorVMLimit As String = String.Empty
        Dim strSnapshotProcessorVMReserve As String = String.Empty
        Dim strSnapshotProcessorVMRelativeWeight As String = String.Empty
        Dim iResourceLimit As Integer = 0
        Dim iNumberOfProcessor As UShort = 0
        Dim iRelativeWeight As UShort = 0
        Dim iReserve As UShort = 0
        Dim strSnapshotProcessorVMStartupMemory As String = String.Empty
        Dim strSnapshotProcessorVMMin As String = String.Empty
        Dim strSnapshotProcessorVMMax As String = String.Empty
        Dim strSnapshotProcessorVMTarget As String = String.Empty
        Dim strSnapshotProcessorVMDynamicMemoryEnabled As String = String.Empty
        Dim strKvpValue As String = String.Empty
        Dim objSMVSManagement As ManagementScope
        Dim pathObj As ManagementPath
        Dim objSnapshotProcessorSearcher As ManagementClass
        ' These three receive the limit, reserve and weight outputs of
        ' GetSnapShotProcessorInformation. They are the values written to the percentage and
        ' weight columns.
        Dim strLimit_Processor As UInt64 = 0
        Dim strReserved_Processor As UInt64 = 0
        Dim uWeight_Processor As UInt32 = 0
        Dim strWindowsVersion As String = String.Empty


        Try
            eConMgrStatus = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            ' This starts as the WHERE filter for both the host query and the record count. In
            ' mode 2 it is extended with the profile name, giving DomainName = <quoted domain> AND
            ' [Profile Name] = <quoted profile>.
            strDomainName = "DomainName = " & Quotes(mstrDomainName)

            If iprocessing = 0 Then
                ' When EnumMode is 0, GetComputersInDomain is called first so the domain's
                ' computers are enumerated before tblServers is read. Any other EnumMode reads
                ' tblADServers as it already is.
                If EnumMode = 0 Then
                    Call GetComputersInDomain(mstrDomainName, strADODBConstring, "Snapshots", TimeStamp)
                    strADODBConstr = strADODBConstring
                    strSnapShotInfoTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strADODBConstr = strADODBConstring
                    strSnapShotInfoTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf iprocessing = 1 Then
                strADODBConstr = strADODBConstring
                strSnapShotInfoTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iprocessing = 2 Then
                strADODBConstr = strADODBConstring
                strSnapShotInfoTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                strDomainName = strDomainName & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End If

            strSelect = "SELECT * from " & strSnapShotInfoTableName & " WHERE " & strDomainName


            ' The count uses the same table and filter as the SELECT, so the progress bar maximum
            ' matches the number of loop passes unless collection is cancelled.
            lRecordCount = mfunctions.GetRecordCount(strSnapShotInfoTableName, strADODBConstring, "Snapshots", strDomainName)
            objProcessingDlg.SetMaxProgressBarValue(lRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lCounter, lRecordCount)

            ' BackEndDatabase 0 uses the OpenConnection/OpenRecordSet family with explicit cursor
            ' and lock types. Any other value uses the Ex helpers. Every close below branches the
            ' same way so each object is closed by the matching family.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnConnection = OpenConnection(cnSnapshotInfo, strADODBConstring)
                ' The condition 1=2 returns no rows. The result is an empty, updatable recordset
                ' with the table's columns, used only to append new report rows.
                blnAvailableSnapshotConnection = OpenRecordSet(rsSnapshotAvailableRecordSet, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotProcessorInfo where 1=2", cnSnapshotInfo, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                blnSnapshotInfo = OpenConnection(snapshotAvailableRecordSet, strADODBConstring)
                ' The host list is read forward-only and read-only on its own connection, so
                ' reading it does not interfere with the rows being added on cnSnapshotInfo.
                blnAvailablSnapshotRecordSet = OpenRecordSet(rsSnapshotAvailableInfo, strSelect, snapshotAvailableRecordSet, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnConnection = OpenDBConnectionEx(cnSnapshotInfo, strADODBConstring)
                blnAvailableSnapshotConnection = OpenRecordsetEx(cnSnapshotInfo, rsSnapshotAvailableRecordSet, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotProcessorInfo where 1=2")
                blnSnapshotInfo = OpenDBConnectionEx(snapshotAvailableRecordSet, strADODBConstring)
                blnAvailablSnapshotRecordSet = OpenRecordsetEx(snapshotAvailableRecordSet, rsSnapshotAvailableInfo, strSelect)
            End If

            ' The nested checks mean the loop runs only when both connections and both recordsets
            ' opened. Each level still closes what it opened, innermost first.
            If blnConnection = True Then
                If blnAvailableSnapshotConnection = True Then
                    If blnSnapshotInfo = True Then
                        If blnAvailablSnapshotRecordSet = True Then

                            ' Cancellation is checked once per host, so a host already being
                            ' processed finishes before the loop stops.
                            While Not mblnReportCollectionCanceled And Not rsSnapshotAvailableInfo.EOF
                                Try
                                    ' DoEvents runs only when input is pending, which lets the
                                    ' dialog process a cancel click without pumping messages on
                                    ' every pass.
                                    If GetInputState() Then
                                        Application.DoEvents()
                                    End If

                                    ' These are cleared per host so a failure early in this pass
                                    ' cannot leave the previous host's scope or data in use.
                                    objSMVSManagement = Nothing
                                    pathObj = Nothing
                                    dicLoggedOnUsers = Nothing

                                    strHostName = rsSnapshotAvailableInfo("Host Name").Value
                                    strComputerSystem = rsSnapshotAvailableInfo("Domain Name").Value

                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))

                                    ' IsHostPinging fills iPingReply. That code is what gets
                                    ' recorded as the error number when the host does not answer.
                                    Dim iPingReply As Long = 0
                                    If IsHostPinging(strHostName, iPingReply) = True Then
                                        ' Hosts that fail this check are skipped silently: no
                                        ' report row and no error entry.
                                        If Not IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strComputerSystem) Then
                                            'Skip
                                        Else
                                            strWindowsVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            ' Version strings starting with 6.0 or 6.1 use the
                                            ' root\virtualization namespace. Others use
                                            ' root\virtualization\v2. For example, 6.1.7601 maps
                                            ' to the first and 6.3.9600 to v2.
                                            If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                                                objSMVSManagement = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                            Else
                                                objSMVSManagement = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            End If

                                            ' Credentials are applied only when both a user name
                                            ' and a password are set and the host is not the local
                                            ' machine. WMI rejects explicit credentials on local
                                            ' connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objSMVSManagement.Options.Username = mstrUserName
                                                objSMVSManagement.Options.Password = mstrPassword
                                            End If
                                            ' If Connect throws, the per-host Catch below records
                                            ' the error and the loop moves to the next host.
                                            objSMVSManagement.Connect()

                                            If objSMVSManagement.IsConnected Then
                                                ' GetVMState returns VM names as keys and state text
                                                ' as values. The value is later compared with
                                                ' Running to decide whether processor figures are
                                                ' collected.
                                                dicVMList = GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                                                If Not dicVMList Is Nothing AndAlso dicVMList.Count > 0 Then
                                                    For Each kvpInstance As KeyValuePair(Of String, String) In dicVMList
                                                        strVMName = kvpInstance.Key
                                                        ' An entry whose name equals the host name, ignoring
                                                        ' case, is not treated as a VM and gets no rows.
                                                        If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then

                                                            ' This is reset before each VM so that, if
                                                            ' GetSnapshotsInformation throws, the previous VM's
                                                            ' snapshots are not written under this VM's name.
                                                            objSnapshotProcessorWMI = Nothing
                                                            strSnapshotName = ""
                                                            Try
                                                                ' On success this fills objSnapshotProcessorWMI with
                                                                ' the VM's snapshot objects. A failure is logged and
                                                                ' processing continues with the placeholder branch
                                                                ' below.
                                                                Call VMSummaryInformation.GetSnapshotsInformation(strVMName, objSMVSManagement, objSnapshotProcessorWMI)

                                                            Catch ex As Exception
                                                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport")
                                                            End Try


                                                            Dim sHostHardDrives As String = ""
                                                            Dim strHarddrivePath As String
                                                            Dim uHardDriveNumber As UShort = 0

                                                            ' Nothing produces one placeholder row for the VM. A
                                                            ' non-null array produces one row per element, so an
                                                            ' empty array adds no row.
                                                            If Not IsNothing(objSnapshotProcessorWMI) Then
                                                                For Each objSnapshotProcessorValues As ManagementBaseObject In objSnapshotProcessorWMI

                                                                    rsSnapshotAvailableRecordSet.AddNew()
                                                                    rsSnapshotAvailableRecordSet("DomainName") = strComputerSystem
                                                                    rsSnapshotAvailableRecordSet("Host Name") = strHostName
                                                                    rsSnapshotAvailableRecordSet("VM Name") = strVMName
                                                                    rsSnapshotAvailableRecordSet("Snapshot Name") = objSnapshotProcessorValues("ElementName")

                                                                    ' The snapshot's ElementName is wrapped in a
                                                                    ' one-element array because GetSnapshotProcessInfo
                                                                    ' takes an array. GetSnapShotProcessorInformation
                                                                    ' receives its first element.
                                                                    strSnapshotElementName = objSnapshotProcessorValues("ElementName")
                                                                    strSnapshotProcessorSetting = New String() {strSnapshotElementName}
                                                                    strSnapshotName_Processor = ""
                                                                    strSnapshotProcessorNumberOfProcessor = ""
                                                                    strSnapshotProcessorVMLimit = ""
                                                                    strSnapshotProcessorVMReserve = ""
                                                                    strSnapshotProcessorVMRelativeWeight = ""
                                                                    ' All outputs are reset per snapshot so values from
                                                                    ' the previous snapshot are never reused when a
                                                                    ' lookup leaves an output unchanged.
                                                                    iResourceLimit = 0
                                                                    iNumberOfProcessor = 0
                                                                    iReserve = 0
                                                                    strSnapshotSID_Processor = ""
                                                                    strSnapshotProcessorVMStartupMemory = ""
                                                                    iRelativeWeight = 0

                                                                    strLimit_Processor = 0
                                                                    strReserved_Processor = 0
                                                                    uWeight_Processor = 0

                                                                    ' Processor columns are filled only for VMs whose
                                                                    ' state value is Running. For other states those
                                                                    ' columns are left as the recordset gives them,
                                                                    ' while the name and timestamp columns are still
                                                                    ' written.
                                                                    If kvpInstance.Value = "Running" Then


                                                                        ' Of this call's outputs, only iNumberOfProcessor is
                                                                        ' written to the row below.
                                                                        Call VMSummaryInformation.GetSnapshotProcessInfo(strSnapshotProcessorSetting, objSMVSManagement, strSnapshotName_Processor,
                                                                                                    strSnapshotSID_Processor, strSnapshotProcessorNumberOfProcessor,
                                                                                                    strSnapshotProcessorVMLimit, strSnapshotProcessorVMReserve, strSnapshotProcessorVMRelativeWeight,
                                                                                                    iResourceLimit, iNumberOfProcessor, iReserve, strSnapshotProcessorVMStartupMemory)

                                                                        ' This supplies the limit, reserve and relative
                                                                        ' weight written to the percentage and weight
                                                                        ' columns.
                                                                        Call VMSummaryInformation.GetSnapShotProcessorInformation(strSnapshotProcessorSetting(0), objSMVSManagement,
                                                                                                           strLimit_Processor, strReserved_Processor, uWeight_Processor)

                                                                        rsSnapshotAvailableRecordSet("Number of Processors") = iNumberOfProcessor.ToString
                                                                        rsSnapshotAvailableRecordSet("Virtual machine limit (Percentage)") = strLimit_Processor.ToString
                                                                        rsSnapshotAvailableRecordSet("Virtual machine reserve (Percentage)") = strReserved_Processor.ToString
                                                                        rsSnapshotAvailableRecordSet("Relative weight") = uWeight_Processor.ToString

                                                                    End If
                                                                    rsSnapshotAvailableRecordSet("Status Recorded as on") = DateTime.Now
                                                                    ' Update commits each snapshot's row on its own, so
                                                                    ' rows written before a later failure on the same
                                                                    ' host remain saved.
                                                                    rsSnapshotAvailableRecordSet.Update()
                                                                Next
                                                            Else
                                                                ' This placeholder row lists the VM with empty
                                                                ' snapshot and processor fields, so VMs without
                                                                ' snapshot data still appear in the report.
                                                                rsSnapshotAvailableRecordSet.AddNew()
                                                                rsSnapshotAvailableRecordSet("DomainName") = strComputerSystem
                                                                rsSnapshotAvailableRecordSet("Host Name") = strHostName
                                                                rsSnapshotAvailableRecordSet("VM Name") = strVMName
                                                                rsSnapshotAvailableRecordSet("Snapshot Name") = ""
                                                                rsSnapshotAvailableRecordSet("Number of Processors") = ""
                                                                rsSnapshotAvailableRecordSet("Virtual machine limit (Percentage)") = ""
                                                                rsSnapshotAvailableRecordSet("Virtual machine reserve (Percentage)") = ""
                                                                rsSnapshotAvailableRecordSet("Relative weight") = ""
                                                                rsSnapshotAvailableRecordSet("Status Recorded as on") = DateTime.Now
                                                                rsSnapshotAvailableRecordSet.Update()

                                                            End If

                                                        End If
                                                    Next
                                                End If

                                            End If

                                        End If
                                    Else
                                        ' An unreachable host is recorded against this tab with
                                        ' the ping reply code as the error number.
                                        SetErrorInfo(strADODBConstring, strHostName, mstrTabName, mstrTabName,
                                                                                   iPingReply, "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport", "Snapshots", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Any other failure for this host is recorded with the runtime
                                    ' error number and description, and the loop continues with
                                    ' the next host.
                                    SetErrorInfo(strADODBConstring, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport", "Snapshots", TimeStamp)
                                End Try

                                ' The counter and MoveNext run after the per-host Try, so every
                                ' host advances the progress bar and the cursor whether it
                                ' succeeded or failed.
                                lCounter = lCounter + 1
                                objProcessingDlg.SetProgress(lCounter, lRecordCount)
                                rsSnapshotAvailableInfo.MoveNext()
                            End While
                            ' After a normal run the objects are closed in reverse order of
                            ' opening and each flag is cleared, which keeps the Finally block from
                            ' closing them a second time.
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                CloseRecordset(rsSnapshotAvailableInfo, True)
                            Else
                                CloseRecordsetEx(rsSnapshotAvailableInfo)
                            End If
                            blnAvailablSnapshotRecordSet = False
                        End If
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseConnection(snapshotAvailableRecordSet)
                        Else
                            CloseDBConnectionEx(snapshotAvailableRecordSet)
                        End If
                        blnSnapshotInfo = False
                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(rsSnapshotAvailableRecordSet, True)
                    Else
                        CloseRecordsetEx(rsSnapshotAvailableRecordSet)
                    End If
                    blnAvailableSnapshotConnection = False

                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(cnSnapshotInfo)
                Else
                    CloseDBConnectionEx(cnSnapshotInfo)
                End If
                blnConnection = False
            End If

        Catch ex As Exception
            ' An exception outside the per-host handler, such as while opening connections, is
            ' only logged. Whatever was already open is still closed in Finally.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport")
        Finally
            ' Only objects whose flag is still True are closed here, in the same reverse order and
            ' with the same helper family as the normal path.
            If ADConnectionManager.BackEndDatabase = 0 Then
                If blnAvailablSnapshotRecordSet Then CloseRecordset(rsSnapshotAvailableInfo, True)
                If blnSnapshotInfo Then CloseConnection(snapshotAvailableRecordSet)
                If blnAvailableSnapshotConnection Then CloseRecordset(rsSnapshotAvailableRecordSet, True)
                If blnConnection Then CloseConnection(cnSnapshotInfo)
            Else
                If blnAvailablSnapshotRecordSet Then CloseRecordsetEx(rsSnapshotAvailableInfo)
                If blnSnapshotInfo Then CloseDBConnectionEx(snapshotAvailableRecordSet)
                If blnAvailableSnapshotConnection Then CloseRecordsetEx(rsSnapshotAvailableRecordSet)
                If blnConnection Then CloseDBConnectionEx(cnSnapshotInfo)
            End If
        End Try
    End Sub

End Class
