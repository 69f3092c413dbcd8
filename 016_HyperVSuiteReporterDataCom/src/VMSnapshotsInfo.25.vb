' Collects the snapshot settings of one virtual machine on a Hyper-V host over WMI and appends
' them as records to a snapshot table in the report database. The routine first checks that the
' host answers a ping and passes the hosting-system check. It then picks the WMI namespace from
' the host's Windows version and reads the state of the VMs on that host. Next it opens an empty
' recordset on the snapshot table for the current TimeStamp and, for each snapshot of the VM,
' gathers memory, processor, integration service and management action values through
' VMSummaryInformation. Those values are laid out one setting per row in a local DataTable, each
' row becomes one record, and progress is shown on the shared processing dialog.
Imports System.Management
Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports HyperVCommonUtilities

Partial Public Class VMSnapshotsInfo : Inherits DataCollectionBase


#Region " Data Collection Routines "

    ''' <summary>
    ''' SQLQuery is passed unchanged to the connection opener of whichever back end is configured.
    ''' The host, domain, VM, user and tab names come from class fields rather than parameters.
    ''' Failures are logged through WriteToLog rather than raised to the caller. The output is only
    ''' the records added to the snapshot table: a snapshot whose values cannot be read still yields
    ''' records with zero or empty settings, and a VM whose snapshot list cannot be read yields one
    ''' record with empty settings.
    ''' </summary>
    Private Sub GetSnapshotsAllInfoForVM(ByVal SQLQuery As String)

        Dim strWinVersion As String
        ' Filled by VMSummaryInformation.GetSnapshotsInformation; it stays Nothing when that call
        ' throws or does not fill it, which selects the single empty-record branch further down.
        Dim SnapshotInfoCol As ManagementBaseObject()
        Dim objCimConnection As ManagementScope = Nothing
        ' Maps VM names on the host to their state text; the entry for mstrVMName is written to
        ' every record's State column and decides whether processor and integration data are read.
        Dim hstVMState As New Dictionary(Of String, String)
        ' Automatic start delay of the current snapshot; only its whole seconds reach the report.
        Dim stzperror As TimeSpan
        Dim nrstartaction As String, nrstopaction As String

        Dim strHostName As String
        Dim mgmtPath As ManagementPath = Nothing

        Dim ulPingTime As Long
        Dim VMName As String = ""

        Dim nrSnapshotname As String = ""
        Dim strDomainname As String, RemoteHostName As String, ServerName As String

        Dim strAllowedSystemFeatures As String = ""
        Dim strBootDevice As String = ""
        Dim strVirtQuan As String = ""
        Dim strResSubType As String = ""
        Dim strCaption As String = ""
        Dim strprocconfigfrmvsmgtsv As String = ""
        Dim strBootUpState As String = ""

        Dim uiNumaNodeList As UInt16
        Dim uiNumaSocketCount As UInt16
        Dim ulMemoryBuffer As UInt64
        Dim ulMinMem As UInt64
        Dim ulMaxMem As UInt64
        Dim suProcWeight As UInt32
        Dim uiShutdownIC As Int32

        Dim strHostOSShutdown As String = ""
        Dim strHostTimeSync As String = ""
        Dim strGuestDataExchange As String = ""
        Dim strGuestHeartBeat As String = ""
        Dim strHostBackupVSS As String = ""

        ' Per-snapshot staging grid with one setting per row in each of the Memory, Processor,
        ' Integration Services and Management Actions columns; its rows are cleared after each
        ' snapshot's records are written, while its columns persist.
        Dim dtOutputTable As New DataTable
        ' Row cursor into dtOutputTable, set back to 0 before each setting column is filled so
        ' that every column is written from the top row down.
        Dim count As Integer = 0
        Dim arrSnapshotNames As String() = Nothing
        ' The maximum becomes 1 only once VM states are found, since one VM is handled per call;
        ' the current step starts at 0.
        Dim intProgressBarCurrentStep As Integer, intProgressBarMaximum As Integer
        Dim blnConnOpen As Boolean = False
        Dim objWriteRS As Object = Nothing
        Dim objWriteConn As Object = Nothing

        Dim boolRS As Boolean = False

        Dim strGuid As String = ""

        Dim strErrmsg As String = ""
        Dim strNotificationVMAuto As String = ""
        Dim smanagementpath As String = ""

        Dim bDynamicMemoryEnabled As Boolean
        Dim uiMemoryBuffer As UInt32 = 0

        Try

            objCimConnection = Nothing

            mgmtPath = Nothing

            strHostName = mstrHostName
            strDomainname = mstrDomainName
            VMName = mstrVMName
            ulPingTime = 0
            ' An unreachable host ends the call after a log entry; the Finally block below still
            ' runs.
            If Not HostUtilities.IsHostPinging(strHostName, ulPingTime) Then
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForVM")
                Exit Sub
            Else

                If HostUtilities.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainname) Then

                    strWinVersion = HostUtilities.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    ' Hosts whose version text starts with 6.0 or 6.1 use the root\virtualization
                    ' namespace and all others use root\virtualization\v2; for example "6.1.x"
                    ' takes the first and "10.0.x" the second. The same test later chooses the
                    ' management-action reader.
                    If strWinVersion.StartsWith("6.0") Or strWinVersion.StartsWith("6.1") Then
                        objCimConnection = New ManagementScope("\\" & strHostName & "\root\virtualization")
                    Else
                        objCimConnection = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                    End If
                    ' Credentials are set only when both user name and password are non-empty and
                    ' the host is not the local machine, compared case-insensitively; otherwise
                    ' WMI connects with the current process identity.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And (Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        objCimConnection.Options.Username = mstrUserName
                        objCimConnection.Options.Password = mstrPassword
                    End If
                    objCimConnection.Connect()

                    ' If the connection is not established, no states are read, hstVMState stays
                    ' empty and the progress maximum stays 0, yet execution still continues to the
                    ' database steps.
                    If objCimConnection.IsConnected Then
                        hstVMState = HostUtilities.GetVMState(strHostName, mstrUserName, mstrPassword, strWinVersion, "", Nothing)

                        ' An empty or missing state map ends the call, since every record needs
                        ' the VM's state.
                        If hstVMState IsNot Nothing AndAlso hstVMState.Count > 0 Then
                            intProgressBarMaximum = 1
                        Else
                            Exit Sub
                        End If

                    End If

                Else
                    WriteToLog(Err.Number, "Not a hosting computer system -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForVM")
                    Exit Sub
                End If

            End If

            ' Progress is reported as a single step for the whole VM.
            objProcessingDlg.SetMaxProgressBarValue(intProgressBarMaximum)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(intProgressBarCurrentStep, intProgressBarMaximum)

            If ADConnectionManager.BackEndDatabase = BackEnd.Xml Then
                blnConnOpen = mGlob.OpenConnection(objWriteConn, SQLQuery)
                ' The condition 1=2 is never true, so the recordset opens with the table's columns
                ' and no rows and is used only for appending. The table name carries the prefix
                ' returned for the Snapshots category and the current TimeStamp.
                boolRS = mGlob.OpenRecordSet(objWriteRS, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotAllInfo where 1=2", objWriteConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                ' Non-XML back ends use the Ex helpers, which take the same query text without
                ' cursor options.
                blnConnOpen = mGlob.OpenDBConnectionEx(objWriteConn, SQLQuery)
                boolRS = mGlob.OpenRecordsetEx(objWriteConn, objWriteRS, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotAllInfo where 1=2")
            End If
            ' Records are written only when both the connection and the recordset opened; if only
            ' the connection opened, it is still closed below.
            If blnConnOpen Then
                If boolRS Then
                    Try

                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, mstrVMName))

                        ' Pending window messages are pumped only when GetInputState reports
                        ' waiting input, which keeps the processing dialog responsive without
                        ' pumping on every call.
                        If NativeMethods.GetInputState() <> 0 Then
                            Application.DoEvents()
                        End If

                        ' Column order matters: the write loop reads Memory, Processor,
                        ' Integration Services and Management Actions by positions 4 to 7, so a
                        ' column inserted before them would shift what gets written. The Contains
                        ' checks keep the adds from failing if a column already exists.
                        If Not dtOutputTable.Columns.Contains("Domain Name") Then
                            dtOutputTable.Columns.Add("Domain Name", GetType(System.String))
                        End If
                        If Not dtOutputTable.Columns.Contains("Host Name") Then
                            dtOutputTable.Columns.Add("Host Name", GetType(System.String))
                        End If
                        If Not dtOutputTable.Columns.Contains("VM Name") Then
                            dtOutputTable.Columns.Add("VM Name", GetType(System.String))
                        End If
                        If Not dtOutputTable.Columns.Contains("Snapshot Name") Then
                            dtOutputTable.Columns.Add("Snapshot Name", GetType(System.String))
                        End If
                        If Not dtOutputTable.Columns.Contains("Memory") Then
                            dtOutputTable.Columns.Add("Memory", GetType(System.String))
                        End If
                        If Not dtOutputTable.Columns.Contains("Processor") Then
                            dtOutputTable.Columns.Add("Processor", GetType(System.String))
                        End If

                        If Not dtOutputTable.Columns.Contains("Integration Services") Then
                            dtOutputTable.Columns.Add("Integration Services", GetType(System.String))
                        End If
                        If Not dtOutputTable.Columns.Contains("Management Actions") Then
                            dtOutputTable.Columns.Add("Management Actions", GetType(System.String))
                        End If
                        Dim vmscope As ManagementScope = Nothing
                        ' The VM name serves both as the name for the snapshot lookup and as the
                        ' VM Name value of every record.
                        RemoteHostName = mstrVMName

                        ' A VM name equal to the host name, or a canceled collection, skips all
                        ' snapshot work, so no records are written for this VM, though progress
                        ' still advances.
                        If Not String.Equals(RemoteHostName, strHostName, StringComparison.InvariantCultureIgnoreCase) And Not mblnReportCollectionCanceled Then

                            SnapshotInfoCol = Nothing
                            ServerName = ""
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, RemoteHostName))
                            Try
                                ' A failure here is logged and leaves SnapshotInfoCol as Nothing,
                                ' which routes to the single empty record below.
                                VMSummaryInformation.GetSnapshotsInformation(RemoteHostName, objCimConnection, SnapshotInfoCol)
                            Catch ex As Exception
                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & RemoteHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForVM")
                            End Try

                            If Not IsNothing(SnapshotInfoCol) Then
                                For Each queryObj As ManagementBaseObject In SnapshotInfoCol
                                    ' These per-snapshot values are reset so that the previous
                                    ' snapshot's memory and management values never carry over
                                    ' into this snapshot's records.
                                    nrstartaction = ""
                                    nrstopaction = ""
                                    stzperror = TimeSpan.Parse("00000000000000:000000:000")
                                    strNotificationVMAuto = ""
                                    strErrmsg = ""
                                    ulMaxMem = 0
                                    ulMinMem = 0
                                    ulMemoryBuffer = 0
                                    bDynamicMemoryEnabled = False
                                    suProcWeight = 0
                                    uiMemoryBuffer = 0
                                    strGuid = ""
                                    count = 0
                                    ' The snapshot's ElementName is both the name written to the
                                    ' records and the key for the memory and management-action
                                    ' lookups.
                                    nrSnapshotname = CStr(queryObj("ElementName"))
                                    ' Row 0 is the only staging row that carries the domain, host,
                                    ' VM and snapshot names; rows appended later leave those cells
                                    ' empty, which does not matter because the write loop takes
                                    ' those fields from variables.
                                    dtOutputTable.Rows.Add(strDomainname, strHostName, RemoteHostName, nrSnapshotname)

                                    Try
                                        ' Failures are logged. The memory values then stay at
                                        ' the zero and False reset above and are still written.
                                        VMSummaryInformation.GetSnapshotMemoryInformation(nrSnapshotname, objCimConnection, ulMaxMem, ulMinMem, ulMemoryBuffer, bDynamicMemoryEnabled, uiMemoryBuffer, suProcWeight, strGuid)
                                    Catch ex As Exception
                                        WriteToLog(Err.Number, ex.Message & " Collecting memory data for " & nrSnapshotname, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForVM")
                                    End Try

                                    Try
                                        ' Management actions are read through the same
                                        ' namespace as the host connection, with credentials
                                        ' set only for a remote host.
                                        vmscope = New ManagementScope(objCimConnection.Path.Path)
                                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And (Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                                            vmscope.Options.Username = mstrUserName
                                            vmscope.Options.Password = mstrPassword
                                        End If
                                        ' A fresh scope is connected for every snapshot; a
                                        ' connection failure is logged and leaves the management
                                        ' values at their reset defaults.
                                        vmscope.Connect()
                                        If vmscope.IsConnected Then
                                            ' Version 6.0 and 6.1 hosts are read with the
                                            ' V-suffixed routine, matching the older namespace
                                            ' chosen at connect time.
                                            If strWinVersion.StartsWith("6.0") Or strWinVersion.StartsWith("6.1") Then
                                                VMSummaryInformation.GetSnapshotManagementActionsForV(nrSnapshotname, vmscope, nrstartaction, stzperror, nrstopaction, smanagementpath, strNotificationVMAuto, strErrmsg)
                                            Else
                                                VMSummaryInformation.GetSnapshotManagementActions(nrSnapshotname, vmscope, nrstartaction, stzperror, nrstopaction, smanagementpath, strNotificationVMAuto, strErrmsg)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        WriteToLog(Err.Number, ex.Message & " Collecting management actions for " & nrSnapshotname, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForVM")
                                    End Try

                                    If ulMemoryBuffer.ToString IsNot Nothing Then
                                        ' Row 0 already exists from the Add above, so the startup
                                        ' memory lands there and count becomes 1.
                                        If count < dtOutputTable.Rows.Count Then
                                            dtOutputTable.Rows(count).Item("Memory") = "Startup Memory (MB) =" + ulMemoryBuffer.ToString
                                            count += 1
                                        End If
                                    End If

                                    ' Each further setting fills the row at count if it exists and
                                    ' otherwise appends a blank row first. Traced for one
                                    ' snapshot: Startup uses row 0, then Dynamic, Minimum,
                                    ' Maximum, Buffer and Weight each append a row, giving rows 1
                                    ' to 5 and six staging rows in all.
                                    If count < dtOutputTable.Rows.Count Then
                                        ' The Boolean is concatenated as its text, giving for
                                        ' example "Dynamic Memory Enabled =True".
                                        dtOutputTable.Rows(count).Item("Memory") = "Dynamic Memory Enabled =" & bDynamicMemoryEnabled
                                        count += 1
                                    Else
                                        dtOutputTable.Rows.Add()
                                        dtOutputTable.Rows(count).Item("Memory") = "Dynamic Memory Enabled =" & bDynamicMemoryEnabled
                                        count += 1
                                    End If

                                    If count < dtOutputTable.Rows.Count Then
                                        dtOutputTable.Rows(count).Item("Memory") = "Minimum Memory(MB) =" + ulMinMem.ToString
                                        count += 1
                                    Else
                                        dtOutputTable.Rows.Add()
                                        dtOutputTable.Rows(count).Item("Memory") = "Minimum Memory(MB) =" + ulMinMem.ToString
                                        count += 1
                                    End If

                                    If count < dtOutputTable.Rows.Count Then
                                        dtOutputTable.Rows(count).Item("Memory") = "Maximum Memory(MB) =" + ulMaxMem.ToString
                                        count += 1
                                    Else
                                        dtOutputTable.Rows.Add()
                                        dtOutputTable.Rows(count).Item("Memory") = "Maximum Memory(MB) =" + ulMaxMem.ToString
                                        count += 1
                                    End If


                                    If count < dtOutputTable.Rows.Count Then
                                        dtOutputTable.Rows(count).Item("Memory") = "Memory Buffer =" + uiMemoryBuffer.ToString
                                        count += 1
                                    Else
                                        dtOutputTable.Rows.Add()
                                        dtOutputTable.Rows(count).Item("Memory") = "Memory Buffer =" + uiMemoryBuffer.ToString
                                        count += 1
                                    End If

                                    If count < dtOutputTable.Rows.Count Then
                                        dtOutputTable.Rows(count).Item("Memory") = "Memory Weight =" + suProcWeight.ToString
                                        count += 1
                                    Else
                                        dtOutputTable.Rows.Add()
                                        dtOutputTable.Rows(count).Item("Memory") = "Memory Weight =" + suProcWeight.ToString
                                        count += 1
                                    End If

                                    ' Processor and integration data are read only when the VM's
                                    ' state text is exactly Running; otherwise those two columns
                                    ' stay empty and are written as empty strings. mstrVMName must
                                    ' be a key of hstVMState, because the indexer throws for a
                                    ' missing key. That exception, like any from the two reads
                                    ' below, has no local Try and ends the loop for the remaining
                                    ' snapshots through the handler further down.
                                    If hstVMState(mstrVMName).ToString = "Running" Then
                                        uiNumaSocketCount = 0
                                        ' The process-info reader takes an array of names, here
                                        ' holding only the current snapshot.
                                        arrSnapshotNames = New String() {nrSnapshotname}

                                        VMSummaryInformation.GetSnapshotProcessInfo(arrSnapshotNames, objCimConnection, strprocconfigfrmvsmgtsv, strAllowedSystemFeatures, strBootDevice, strVirtQuan, strResSubType, strCaption, uiShutdownIC, uiNumaSocketCount, uiNumaNodeList, strBootUpState)
                                        VMSummaryInformation.GetSnapShotIntegration(nrSnapshotname, objCimConnection, strHostOSShutdown, strHostTimeSync, strGuestDataExchange, strGuestHeartBeat, strHostBackupVSS)
                                        ' count restarts at 0 so the five integration settings
                                        ' fill rows 0 to 4 beside the memory rows; with six memory
                                        ' rows already present, none of these writes needs to
                                        ' append a row.
                                        count = 0
                                        ' "Integration Services" = Operating system shutdown, Time synchronization, Data Exchange, Heartbeat, Backup (Volume snapshot)
                                        If count < dtOutputTable.Rows.Count Then
                                            dtOutputTable.Rows(count).Item("Integration Services") = "Operating system shutdown =" + strHostOSShutdown
                                            count += 1
                                        Else
                                            dtOutputTable.Rows.Add()
                                            dtOutputTable.Rows(count).Item("Integration Services") = "Operating system shutdown =" + strHostOSShutdown
                                            count += 1
                                        End If
                                        If count < dtOutputTable.Rows.Count Then
                                            dtOutputTable.Rows(count).Item("Integration Services") = "Time synchronization =" + strHostTimeSync
                                            count += 1
                                        Else
                                            dtOutputTable.Rows.Add()
                                            dtOutputTable.Rows(count).Item("Integration Services") = "Time synchronization =" + strHostTimeSync
                                            count += 1
                                        End If

                                        If count < dtOutputTable.Rows.Count Then
                                            dtOutputTable.Rows(count).Item("Integration Services") = "Data Exchange =" + strGuestDataExchange
                                            count += 1
                                        Else
                                            dtOutputTable.Rows.Add()
                                            dtOutputTable.Rows(count).Item("Integration Services") = "Data Exchange =" + strGuestDataExchange
                                            count += 1
                                        End If
                                        If count < dtOutputTable.Rows.Count Then
                                            dtOutputTable.Rows(count).Item("Integration Services") = "Heartbeat =" + strGuestHeartBeat
                                            count += 1
                                        Else
                                            dtOutputTable.Rows.Add()
                                            dtOutputTable.Rows(count).Item("Integration Services") = "Heartbeat =" + strGuestHeartBeat
                                            count += 1
                                        End If
                                        If count < dtOutputTable.Rows.Count Then
                                            dtOutputTable.Rows(count).Item("Integration Services") = "Backup (Volume snapshot) =" + strHostBackupVSS
                                            count += 1
                                        Else
                                            dtOutputTable.Rows.Add()
                                            dtOutputTable.Rows(count).Item("Integration Services") = "Backup (Volume snapshot) =" + strHostBackupVSS
                                            count += 1
                                        End If

                                        'Processor Information
                                        count = 0

                                        ' Only the processor count is shown, in row 0;
                                        ' uiNumaSocketCount was zeroed before the read, so it
                                        ' shows 0 if the reader leaves it unset.
                                        If count < dtOutputTable.Rows.Count Then
                                            dtOutputTable.Rows(count).Item("Processor") = "Number of Processors =" + uiNumaSocketCount.ToString
                                            count += 1
                                        Else
                                            dtOutputTable.Rows.Add()
                                            dtOutputTable.Rows(count).Item("Processor") = "Number of Processors =" + uiNumaSocketCount.ToString
                                            count += 1
                                        End If
                                    End If


                                    'Management Actions
                                    count = 0
                                    ' Management actions are written for every snapshot, running
                                    ' or not, into rows 0 to 3.
                                    If count < dtOutputTable.Rows.Count Then
                                        dtOutputTable.Rows(count).Item("Management Actions") = "Automatic Start Action =" + nrstartaction
                                        count += 1
                                    Else
                                        dtOutputTable.Rows.Add()
                                        dtOutputTable.Rows(count).Item("Management Actions") = "Automatic Start Action =" + nrstartaction
                                        count += 1
                                    End If

                                    If count < dtOutputTable.Rows.Count Then
                                        ' Only whole seconds are reported: a delay of 1 minute
                                        ' 30.7 seconds has TotalSeconds 90.7 and gives "Automatic
                                        ' Start Delay =90 Seconds".
                                        dtOutputTable.Rows(count).Item("Management Actions") = "Automatic Start Delay =" + Math.Truncate(stzperror.TotalSeconds).ToString + " Seconds"
                                        count += 1
                                    Else
                                        dtOutputTable.Rows.Add()
                                        dtOutputTable.Rows(count).Item("Management Actions") = "Automatic Start Delay =" + Math.Truncate(stzperror.TotalSeconds).ToString + " Seconds"
                                        count += 1
                                    End If

                                    If count < dtOutputTable.Rows.Count Then
                                        dtOutputTable.Rows(count).Item("Management Actions") = "Automatic Stop Action =" + nrstopaction
                                        count += 1
                                    Else
                                        dtOutputTable.Rows.Add()
                                        dtOutputTable.Rows(count).Item("Management Actions") = "Automatic Stop Action =" + nrstopaction
                                        count += 1
                                    End If

                                    If count < dtOutputTable.Rows.Count Then
                                        dtOutputTable.Rows(count).Item("Management Actions") = "Smart Paging File Location =" + smanagementpath
                                        count += 1
                                    Else
                                        dtOutputTable.Rows.Add()
                                        dtOutputTable.Rows(count).Item("Management Actions") = "Smart Paging File Location =" + smanagementpath
                                        count += 1
                                    End If


                                    ' Each staging row becomes one record, so a snapshot normally
                                    ' yields six records. Domain, host, VM, state and snapshot
                                    ' name come from variables and repeat on every record, while
                                    ' the four setting columns come from the row. Empty cells hold
                                    ' DBNull, whose ToString gives an empty string.
                                    For Each existRow As DataRow In dtOutputTable.Rows


                                        objWriteRS.AddNew()
                                        objWriteRS("DomainName") = strDomainname
                                        objWriteRS("Host Name") = strHostName
                                        objWriteRS("VM Name") = RemoteHostName
                                        objWriteRS("State") = hstVMState(mstrVMName).ToString

                                        objWriteRS("Snapshot Name") = queryObj("ElementName")

                                        objWriteRS("Memory") = existRow.Item(4).ToString
                                        objWriteRS("Processor") = existRow.Item(5).ToString
                                        objWriteRS("Integration Services") = existRow.Item(6).ToString
                                        objWriteRS("Management Actions") = existRow.Item(7).ToString

                                        ' Date.Now is read for each record, so the records of one
                                        ' snapshot can carry slightly different times.
                                        objWriteRS("Status Recorded as on") = Date.Now
                                        objWriteRS.Update()
                                    Next
                                    ' Clearing the rows but not the columns lets the next snapshot
                                    ' start again with row 0 as its name row; without it, the
                                    ' earlier rows would be overwritten and written out again.
                                    dtOutputTable.Rows.Clear()


                                Next

                            Else
                                ' A VM whose snapshot list could not be read still gets one record
                                ' with its state and empty setting columns, so it still appears in
                                ' the report.
                                objWriteRS.AddNew()
                                objWriteRS("DomainName") = strDomainname
                                objWriteRS("Host Name") = strHostName
                                objWriteRS("VM Name") = RemoteHostName
                                objWriteRS("State") = hstVMState(mstrVMName).ToString

                                objWriteRS("Snapshot Name") = ""


                                objWriteRS("Memory") = ""
                                objWriteRS("Processor") = ""
                                objWriteRS("Integration Services") = ""
                                objWriteRS("Management Actions") = ""

                                objWriteRS("Status Recorded as on") = Date.Now
                                objWriteRS.Update()

                            End If
                        End If


                        ' The step advances once per VM, including when the snapshot work was
                        ' skipped.
                        intProgressBarCurrentStep = intProgressBarCurrentStep + 1
                        objProcessingDlg.SetProgress(intProgressBarCurrentStep, intProgressBarMaximum)
                    Catch ex As Exception
                        ' A failure anywhere after the staging table is set up, including one
                        ' inside the snapshot loop, is logged here and ends collection for this
                        ' VM; records added before it are not undone here.
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForVM")
                    End Try
                    ' The recordset is closed with the helper that matches the back end that
                    ' opened it.
                    If ADConnectionManager.BackEndDatabase = BackEnd.Xml Then
                        CloseRecordset(objWriteRS, True)
                    Else
                        CloseRecordsetEx(objWriteRS)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = BackEnd.Xml Then
                    CloseConnection(objWriteConn)
                Else
                    CloseDBConnectionEx(objWriteConn)
                End If
            End If
        Catch ex As Exception
            ' Failures before the recordset opens, such as a WMI connection or version lookup
            ' error, are logged here.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsAllInfoForVM")

        Finally

            ' The Finally block runs on every exit: after the early Exit Sub returns, when
            ' objWriteRS and objWriteConn are still Nothing, and on the normal path after the
            ' closes above have already run.
            If ADConnectionManager.BackEndDatabase = BackEnd.Xml Then
                CloseRecordset(objWriteRS, True)
            Else
                CloseRecordsetEx(objWriteRS)
            End If

            ' The connection is closed after the recordset, in the same order as above.
            If ADConnectionManager.BackEndDatabase = BackEnd.Xml Then
                CloseConnection(objWriteConn)
            Else
                CloseDBConnectionEx(objWriteConn)
            End If
        End Try

    End Sub

#End Region


End Class
