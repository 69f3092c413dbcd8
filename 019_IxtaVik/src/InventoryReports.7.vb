' Builds the HardwareInfos hardware summary: it reads a host list from a source table chosen by
' report level, queries each host over WMI for system, processor, BIOS, OS, disk, adapter and IP
' details, and appends rows to tblHardwareSummary. Two database connections are open at once: one
' holds an empty updatable recordset that receives new rows, the other streams the host list.
' Progress, the cancel button and the cancel flag are shared with the processing dialog, and the
' cancel flag is checked only between hosts. Errors are suppressed with On Error Resume Next, and
' each WMI step logs its own failure without stopping later steps.
Imports System.IO
Imports SELLETOCommon

Partial Public Class InventoryReports
    Inherits SELLETOCommon.DataCollectionBase

    ''' <summary>
    ''' Profile name used only at report level 2, where it is added to the WHERE filter as a second
    ''' condition.
    ''' </summary>
    Private sProfile As String
    ''' <summary>
    ''' WMI connection object passed to ConnectToComputer for each host and reused across the loop.
    ''' </summary>
    Private cwmi As Object

    '****************************************************************************************************
    'Procedure Name         : GetHardwareSummary
    '
    'Purpose                : Subroutine to get Hardware Summary Information
    '
    'Table to be updated    : tblHardwareSummary
    '
    'Input Values           : nReportLevel, strServerName
    '
    'Ouptput Values         : NONE
    '****************************************************************************************************
    Private Sub GetHardwareSummary(ByVal nReportLevel As Short, ByVal strServerName As String)

        ' Every runtime error is skipped, so the Err.Clear calls and the Err.Number check after
        ' Update are the only places errors are observed.
        On Error Resume Next

        'UPGRADE_WARNING: Lower bound of array varNoOfPartitions was changed from 1 to 0. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-AFDD-40B4-8208-318CE98BA538"'
        Dim varNoOfPartitions() As Short
        Dim varNoOfIPaddress As Short
        Dim strHardDiskSizeInfo() As Double
        Dim vNCounter As Short
        Dim varNoOfAdapters As Short
        Dim nUbound As Short
        Dim nCounter As Integer
        Dim iCounter As Short
        Dim nRptCount As Integer
        Dim objConnection As Object = Nothing
        Dim objDBConnection As Object = Nothing
        Dim objResultSet As Object = Nothing
        Dim blnOpenSourceDBConnection As Boolean
        Dim blnOpenTargetDBConnection As Boolean
        Dim blnSourceRecordset As Boolean
        Dim blnDestinationRecordset As Boolean
        Dim strHostName As String
        Dim nNoOfProcessors As Short
        Dim varTemp As Object
        Dim nNoOfPartitions As Short
        Dim strSystemLocale As String = ""
        Dim strDomainName As String
        Dim pQueryRecordset As Object = Nothing
        Dim lBackEnd As Object = Nothing
        Dim bClientConnected As Boolean
        Dim bIsFullyQualified As Boolean
        ' Passed to ConnectToComputer for each host; it starts as NotConnected.
        Dim oConnectionStatus As Utilities.NativeMethods.ConMGRConnectionStatus
        Dim bCancel As Boolean
        Dim strBoot_Device As String = ""
        Dim strComputerDomain As String
        ' Holds an error array after a failed helper call; elements 0 and 1 go to SetErrorInfo. It
        ' is reset to Nothing after each use so a later step's check does not pick up an older
        ' error.
        Dim intReturnValue As Object = Nothing
        Dim strDiskSize As String = ""
        Dim strSystemDirectory As String = ""
        Dim strWindowsDirectory As String = ""
        Dim strBiosVersion As String = ""
        Dim strSystemManufacturer As String = ""
        Dim dblTotalPhysicalMemory As Double
        Dim strTotalPhysicalMemory As String = ""
        Dim strSystemModel As String = ""
        Dim strSystemType As String = ""
        Dim intProcessorCount As Short
        ' Integer keys, one per adapter, indexed by vNCounter and passed to
        ' GetIPAddressOfComputer.
        Dim strPhysicalAdapter() As Integer
        Dim strSQLQuey As String
        Dim varProcessor() As String
        Dim strAdapter() As String
        Dim strDisk() As String
        Dim varLBound As Short
        Dim varIndex As Short
        Dim varIPAddress() As String
        Dim strTargetConnectionString As String
        Dim strSourceTable As String = ""

        ' These flags record which connections and recordsets opened; the nested Ifs below use
        ' them to close each object at the level where it was opened.
        blnOpenSourceDBConnection = False
        blnSourceRecordset = False
        blnOpenTargetDBConnection = False
        blnDestinationRecordset = False
        oConnectionStatus = Utilities.NativeMethods.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

        ' The base filter limits source rows to the current domain, for both the query and the
        ' record count.
        strComputerDomain = "DomainName = " & Utilities.WMIHelper.Quotes(mstrDomainName)

        ' Level 0 is domain-wide. With EnumMode 0 the host list in tblServers is filled first. Any
        ' other mode reads tblADServers, which in schedule mode is filled from AD after reloading
        ' saved connection details.
        If nReportLevel = 0 Then
            If EnumMode = 0 Then
                Utilities.WMIHelper.GetSelectedComputerinDomains(mstrDomainName, strServerName, "HardwareInfos", TimeStamp, DC, Servers, Computers)
                strTargetConnectionString = strServerName
                strSourceTable = SELLETOCommon.mGlob.GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblServers"
            Else
                If objProcessingDlg.IsScheduleMode Then
                    ' The saved connection file sits under the configured data folder in Settings
                    ' and is read before the AD collection so that call has its connection.
                    Dim strFilePath As String = Path.Combine(SELLETOCommon.mGlob.RetrieveDataFromConfiguration, "Settings", "ConnectionDetails.xml")
                    SELLETOCommon.mGlob.ReadExistingConnection(strFilePath)
                    SELLETOCommon.ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strServerName, SELLETOCommon.mGlob.GetSQLTablesPrefixName("HardwareInfos", TimeStamp), DC, Servers, Computers)
                End If
                strTargetConnectionString = strServerName
                strSourceTable = SELLETOCommon.mGlob.GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblADServers"
            End If
        ElseIf nReportLevel = 1 Then
            strTargetConnectionString = strServerName
            strSourceTable = SELLETOCommon.mGlob.GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf nReportLevel = 2 Then
            strTargetConnectionString = strServerName
            strSourceTable = SELLETOCommon.mGlob.GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblProfileComputerList"
            strComputerDomain = strComputerDomain & " AND [Profile Name] = " & Utilities.WMIHelper.Quotes(sProfile)
        End If


        ' For example, at level 2 the WHERE clause joins the domain and profile conditions with
        ' AND. The same filter text is passed to GetRecordCount so the count matches the rows
        ' read.
        strSQLQuey = "SELECT * from " & strSourceTable & " WHERE " & strComputerDomain

        bIsFullyQualified = True
        ' The count sets the progress maximum. Progress advances once per host row, so the bar
        ' fills when the last host is done, whether or not it connected.
        nRptCount = Utilities.WMIHelper.GetRecordCount(strSourceTable, strServerName, "HardwareInfos", strComputerDomain)
        Call objProcessingDlg.SetMaxProgressBarValue(nRptCount)
        Call objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Utilities.WMIHelper.Quotes(mstrDomainName) & "...")
        ' nCounter is still 0 here, so the bar starts empty.
        Call objProcessingDlg.SetProgress(nCounter, nRptCount)
        ' Cancelling sets mblnReportCollectionCanceled, which the host loop tests before each
        ' host.
        objProcessingDlg.EnableCancelButton(True)

        ' BackEndDatabase 0 uses the OpenConnection/OpenRecordSet routines; any other value uses
        ' the Ex variants. The same test is repeated at every close so each object is released by
        ' the matching routine.
        If ADConnectionManager.BackEndDatabase = 0 Then
            blnOpenSourceDBConnection = SELLETOCommon.mGlob.OpenConnection(objConnection, strServerName)
            ' The "where 1=2" filter returns no rows, giving an empty client-side recordset with
            ' the table's columns and optimistic locking. It is used only for AddNew and Update.
            blnSourceRecordset = SELLETOCommon.mGlob.OpenRecordSet(objResultSet, "select * from " & SELLETOCommon.mGlob.GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblHardwareSummary where 1=2", objConnection, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly, SELLETOCommon.mGlob.LockTypeEnum.adLockOptimistic, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
            blnOpenTargetDBConnection = SELLETOCommon.mGlob.OpenConnection(objDBConnection, strServerName)
            ' The host list is read forward-only and read-only on its own connection, so reading
            ' it does not interfere with the inserts on the other connection.
            blnDestinationRecordset = SELLETOCommon.mGlob.OpenRecordSet(pQueryRecordset, strSQLQuey, objDBConnection, SELLETOCommon.mGlob.CursorTypeEnum.adOpenForwardOnly, SELLETOCommon.mGlob.LockTypeEnum.adLockReadOnly, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
        Else
            blnOpenSourceDBConnection = SELLETOCommon.mGlob.OpenDBConnectionEx(objConnection, strServerName)
            blnSourceRecordset = SELLETOCommon.mGlob.OpenRecordsetEx(objConnection, objResultSet, "select * from " & SELLETOCommon.mGlob.GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblHardwareSummary where 1=2")
            blnOpenTargetDBConnection = SELLETOCommon.mGlob.OpenDBConnectionEx(objDBConnection, strServerName)
            blnDestinationRecordset = SELLETOCommon.mGlob.OpenRecordsetEx(objDBConnection, pQueryRecordset, strSQLQuey)
        End If

        ' Each inner block runs only if the outer resource opened. The close calls after each End
        ' If release only what was opened at that level.
        If blnOpenSourceDBConnection Then
            If (blnSourceRecordset) Then
                If (blnOpenTargetDBConnection) Then
                    If (blnDestinationRecordset) Then
                        ' The loop stops at EOF or when cancel is flagged. A host already being
                        ' processed is finished before the flag is seen.
                        Do While ((Not mblnReportCollectionCanceled) And (Not pQueryRecordset.EOF))

                            ' GetInputState is nonzero when input is waiting. DoEvents then lets
                            ' the dialog repaint and process a cancel click during long WMI calls.
                            If Utilities.NativeMethods.GetInputState() <> 0 Then
                                Call Application.DoEvents()
                            End If
                            ' Host and domain come from the current source row. The row's own
                            ' domain, not mstrDomainName, is used both to connect and in the
                            ' written rows.
                            strHostName = pQueryRecordset("Host Name").value
                            strDomainName = pQueryRecordset("Domain Name").value

                            Call objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Utilities.WMIHelper.Quotes(mstrDomainName), vbNewLine, strHostName))
                            ' Connects to the root\cimv2 namespace with the stored credentials. If
                            ' this fails, no rows are written for the host and the error is logged
                            ' in the Else branch.
                            bClientConnected = Utilities.WMIHelper.ConnectToComputer(cwmi, strDomainName, strHostName, "root\cimv2", mstrUserName, mstrPassword, lBackEnd, bIsFullyQualified, mClientWndHandle, oConnectionStatus, bCancel, intReturnValue)
                            If (bClientConnected) Then
                                If Not IsNothing(intReturnValue) Then
                                    intReturnValue = Nothing
                                End If

                                ' The variables filled by the WMI steps below are declared once
                                ' for the whole method and are not reset between hosts.
                                Call Err.Clear()
                                'Get computer system information
                                If Not Utilities.WMIHelper.GetComputerSystemProperties(strHostName, mstrUserName, mstrPassword, intReturnValue, intProcessorCount, strSystemManufacturer, strSystemModel, strSystemType, dblTotalPhysicalMemory, "-1", False) Then
                                    ' On a failed call with an error array, the two error values
                                    ' are logged under this section's name and the array is
                                    ' cleared. The next step then runs regardless.
                                    If Not IsNothing(intReturnValue) Then
                                        Call Utilities.WMIHelper.SetErrorInfo(strServerName, strHostName, mstrTabName, "Computer System Information", intReturnValue(0), intReturnValue(1), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                        intReturnValue = Nothing
                                    End If
                                End If

                                Call Err.Clear()
                                ' Fills varProcessor with one entry per processor; its upper bound
                                ' later helps decide how many rows the host gets.
                                If Not Utilities.WMIHelper.GetProcessorsInComputer(strHostName, mstrUserName, mstrPassword, varProcessor, nNoOfProcessors, intReturnValue, False) Then
                                    If Not IsNothing(intReturnValue) Then
                                        Call Utilities.WMIHelper.SetErrorInfo(strServerName, strHostName, mstrTabName, "Processor Information", intReturnValue(0), intReturnValue(1), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                        intReturnValue = Nothing
                                    End If
                                End If

                                Call Err.Clear()
                                ' Fills the BIOS version, which is repeated on every row for the
                                ' host.
                                If Not Utilities.WMIHelper.GetBIOSInformationofComputer(strHostName, mstrUserName, mstrPassword, strBiosVersion, intReturnValue, False) Then
                                    If Not IsNothing(intReturnValue) Then
                                        Call Utilities.WMIHelper.SetErrorInfo(strServerName, strHostName, mstrTabName, "BIOS Information", intReturnValue(0), intReturnValue(1), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                        intReturnValue = Nothing
                                    End If
                                End If

                                ' Fills the system and Windows directories, system locale and boot
                                ' device for the host.
                                Call Err.Clear()
                                'if GetOSInfoOfComputer returns false
                                If Not Utilities.WMIHelper.GetOSInfoOfComputer(strHostName, mstrUserName, mstrPassword, intReturnValue, strSystemDirectory, strWindowsDirectory, strSystemLocale, strBoot_Device, "Nothing", False) Then
                                    If Not IsNothing(intReturnValue) Then
                                        Call Utilities.WMIHelper.SetErrorInfo(strServerName, strHostName, mstrTabName, "Operating System Information", intReturnValue(0), intReturnValue(1), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                        intReturnValue = Nothing
                                    End If
                                End If

                                'if GetDiskInfoOfComputer is false
                                If Not Utilities.WMIHelper.GetDiskInfoOfComputer(strHostName, mstrUserName, mstrPassword, strDisk, varNoOfPartitions, strHardDiskSizeInfo, nNoOfPartitions, intReturnValue, False) Then
                                    ' Disk names, partition counts and sizes come back in parallel
                                    ' arrays sharing one index, read together at the disk columns
                                    ' below.
                                    If Not IsNothing(intReturnValue) Then
                                        Call Utilities.WMIHelper.SetErrorInfo(strServerName, strHostName, mstrTabName, "Disk Information", intReturnValue(0), intReturnValue(1), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                        intReturnValue = Nothing
                                    End If
                                End If

                                ' Adapter names and adapter keys come back as parallel arrays.
                                ' varNoOfAdapters is their upper index, and -1 means no adapters.
                                If Not Utilities.WMIHelper.GetAdapterInfoOfComputer(strHostName, mstrUserName, mstrPassword, strAdapter, strPhysicalAdapter, varNoOfAdapters, intReturnValue, False) Then
                                    If Not IsNothing(intReturnValue) Then
                                        Call Utilities.WMIHelper.SetErrorInfo(strServerName, strHostName, mstrTabName, "Adapter Information", intReturnValue(0), intReturnValue(1), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                        intReturnValue = Nothing
                                    End If
                                End If

                                ' nUbound becomes the largest upper index among adapters, disks
                                ' and processors, so the outer loop covers the longest list.
                                ' Example: one adapter (0), two disks (UBound 1) and four
                                ' processors (UBound 3) give nUbound 3 and four passes.
                                If (varNoOfAdapters = -1) Then
                                    nUbound = 0
                                Else
                                    nUbound = varNoOfAdapters
                                End If

                                If (nUbound < UBound(strDisk)) Then
                                    nUbound = UBound(strDisk)
                                End If
                                If (nUbound < UBound(varProcessor)) Then
                                    nUbound = UBound(varProcessor)
                                End If

                                iCounter = 0
                                ' Each pass handles one adapter index. Passes beyond the adapter
                                ' count still write rows so extra disks and processors appear.
                                For vNCounter = 0 To nUbound
                                    ' The IP array is dropped each pass so addresses from the
                                    ' previous adapter are not written again.
                                    If Not IsNothing(varIPAddress) Then
                                        varIPAddress = Nothing
                                    End If
                                    ' IP addresses are queried only while vNCounter is a valid
                                    ' adapter index. Past the last adapter the IP count is forced
                                    ' to -1.
                                    If (varNoOfAdapters >= 0) And (vNCounter <= varNoOfAdapters) Then
                                        If Not Utilities.WMIHelper.GetIPAddressOfComputer(strHostName, mstrUserName, mstrPassword, strPhysicalAdapter(vNCounter), varIPAddress, varNoOfIPaddress, intReturnValue, False) Then
                                            If Not IsNothing(intReturnValue) Then
                                                Call Utilities.WMIHelper.SetErrorInfo(strServerName, strHostName, mstrTabName, "IP Address", intReturnValue(0), intReturnValue(1), "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                                intReturnValue = Nothing
                                            End If
                                        End If
                                    Else
                                        varNoOfIPaddress = -1                        'no ip address
                                    End If

                                    ' varNoOfIPaddress is an upper index, so the inner loop runs
                                    ' that value plus one times. Example: 3 addresses give 2 and
                                    ' three rows; -1 gives a single row.
                                    If (varNoOfIPaddress = -1) Then
                                        varLBound = 0
                                    Else
                                        varLBound = varNoOfIPaddress              'to mark how many times to run as number of ip addresses will vary
                                    End If

                                    ' One row is added per IP address of the current adapter.
                                    ' Every row also carries the full set of host-level fields.
                                    For varIndex = 0 To varLBound
                                        Call Err.Clear()
                                        'now add new row to the table by specifying values for each of the fields
                                        Call objResultSet.AddNew()

                                        ' If the row index is past the end of the IP array, the IP
                                        ' column is set to Nothing.
                                        If varIndex > (UBound(varIPAddress)) Then
                                            objResultSet("IP Address") = Nothing
                                        Else
                                            objResultSet("IP Address") = varIPAddress(varIndex)
                                        End If

                                        ' When vNCounter is beyond the adapter list, the index is
                                        ' out of range. The error is skipped under On Error Resume
                                        ' Next and the column is left unset.
                                        objResultSet("Network Adapter(s)") = strAdapter(vNCounter)

                                        ' Processors and disks are indexed by iCounter, the
                                        ' running row count for the host, not by the adapter
                                        ' index. Example: an adapter with two IPs writes rows 0
                                        ' and 1, which carry processor 0 and 1 and disk 0 and 1.
                                        If (iCounter <= UBound(varProcessor)) Then
                                            objResultSet("Processor(s)") = varProcessor(iCounter)
                                        End If

                                        If (iCounter <= UBound(strDisk)) Then
                                            objResultSet("Disk(s)") = strDisk(iCounter)
                                            objResultSet("Number Of Partitions in Disk") = varNoOfPartitions(iCounter)
                                            ' Disk size is rounded to two decimals and stored as
                                            ' text; for example, 465.7612 becomes "465.76".
                                            strDiskSize = CStr(Math.Round(strHardDiskSizeInfo(iCounter), 2))

                                            objResultSet("Disk Capacity (GB)") = strDiskSize
                                        End If

                                        ' The fields from here on are host-level and identical on
                                        ' every row written for this host.
                                        objResultSet("System Locale") = strSystemLocale
                                        objResultSet("Domain Name") = strDomainName
                                        objResultSet("Host Name") = strHostName
                                        objResultSet("Boot Device") = strBoot_Device 'DiskDrive
                                        objResultSet("Windows Directory") = strWindowsDirectory 'WinDir
                                        objResultSet("System Directory") = strSystemDirectory 'System Dir
                                        objResultSet("System Manufacturer") = strSystemManufacturer
                                        objResultSet("System Model") = strSystemModel
                                        objResultSet("System Type") = strSystemType

                                        objResultSet("BIOS Version") = strBiosVersion 'Bios Version

                                        ' The processor count column is left unset when the count
                                        ' is zero or negative.
                                        If (intProcessorCount > 0) Then
                                            objResultSet("Number Of Processor(s)") = intProcessorCount
                                        End If

                                        ' Memory is rounded to two decimals before storing; for
                                        ' example, 8191.456 becomes "8191.46".
                                        strTotalPhysicalMemory = CStr(Math.Round(dblTotalPhysicalMemory, 2))

                                        objResultSet("Total Physical Memory (MB)") = strTotalPhysicalMemory

                                        ' Err is cleared just before Update, so the check below
                                        ' sees only errors raised by the save itself.
                                        Call Err.Clear()
                                        'UPGRADE_WARNING: Couldn't resolve default property of object objResultSet(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                        Call objResultSet.Update()
                                        ' A failed save is logged. CancelUpdate then discards the
                                        ' pending row so the next AddNew starts from a clean
                                        ' buffer.
                                        If (Err.Number <> 0) Then
                                            Call SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, "InventoryReports", "GetHardwareSummary")
                                            Call objResultSet.CancelUpdate()
                                        End If

                                        ' Advances once per row, including failed saves, so the
                                        ' next row takes the next processor and disk.
                                        iCounter = iCounter + 1

                                    Next

                                Next

                            Else
                                ' A failed connection is logged with the section "Connect to
                                ' computer" and the error is cleared. The host is then counted for
                                ' progress like any other.
                                If (Not IsNothing(intReturnValue)) Then
                                    Call Utilities.WMIHelper.SetErrorInfo(strServerName, strHostName, mstrTabName, "Connect to computer", intReturnValue(0), intReturnValue(1), "InventoryReports", "GetBIOSProps", "HardwareInfos", TimeStamp)
                                    intReturnValue = Nothing
                                End If
                            End If

                            ' Progress moves once per host row, whether or not any data was
                            ' collected.
                            nCounter = nCounter + 1
                            Call objProcessingDlg.SetProgress(nCounter, nRptCount)

                            'UPGRADE_WARNING: Couldn't resolve default property of object pQueryRecordset.MoveNext(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            pQueryRecordset.MoveNext()

                        Loop
                        ' The host list is closed after the loop, whether it ended at EOF or on
                        ' cancel.
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            SELLETOCommon.mGlob.CloseRecordset(pQueryRecordset, True)
                        Else
                            SELLETOCommon.mGlob.CloseRecordsetEx(pQueryRecordset)
                        End If
                    End If

                    ' Closes the host-list connection, opened only if the insert recordset also
                    ' opened.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        SELLETOCommon.mGlob.CloseConnection(objDBConnection)
                    Else
                        SELLETOCommon.mGlob.CloseDBConnectionEx(objDBConnection)
                    End If
                End If

                ' Closes the insert recordset on its own connection after all hosts are done.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    SELLETOCommon.mGlob.CloseRecordset(objResultSet, True)
                Else
                    SELLETOCommon.mGlob.CloseRecordsetEx(objResultSet)
                End If

            End If

            ' Closes the insert connection last, after every object that used it.
            If ADConnectionManager.BackEndDatabase = 0 Then
                SELLETOCommon.mGlob.CloseConnection(objConnection)
            Else
                SELLETOCommon.mGlob.CloseDBConnectionEx(objConnection)
            End If

        End If
        ' lBackEnd was passed to ConnectToComputer for each host and is released here.
        lBackEnd = Nothing


        ' A second pass closes any object still referenced. It also covers objects that opened
        ' while an outer step failed, which the nested blocks above never reach.
        If Not objResultSet Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                SELLETOCommon.mGlob.CloseRecordset(objResultSet, True)
            Else
                SELLETOCommon.mGlob.CloseRecordsetEx(objResultSet)
            End If
        End If
        If Not pQueryRecordset Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                SELLETOCommon.mGlob.CloseRecordset(pQueryRecordset, True)
            Else
                SELLETOCommon.mGlob.CloseRecordsetEx(pQueryRecordset)
            End If
        End If
        If Not objConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                SELLETOCommon.mGlob.CloseConnection(objConnection)
            Else
                SELLETOCommon.mGlob.CloseDBConnectionEx(objConnection)
            End If
        End If
        If Not objDBConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                SELLETOCommon.mGlob.CloseConnection(objDBConnection)
            Else
                SELLETOCommon.mGlob.CloseDBConnectionEx(objDBConnection)
            End If
        End If


        ' Clears any error array left over from the last host.
        If Not IsNothing(intReturnValue) Then
            intReturnValue = Nothing
        End If

        ' The result arrays from the WMI helpers are erased only when they were filled; a host
        ' list with no connected hosts leaves them Nothing.
        If Not IsNothing(varProcessor) Then
            Erase varProcessor
        End If
        If Not IsNothing(varNoOfPartitions) Then
            Erase varNoOfPartitions
        End If
        If Not IsNothing(strHardDiskSizeInfo) Then
            Erase strHardDiskSizeInfo
        End If
        If Not IsNothing(strAdapter) Then
            Erase strAdapter
        End If
        If Not IsNothing(strPhysicalAdapter) Then
            Erase strPhysicalAdapter
        End If
        If Not IsNothing(varIPAddress) Then
            Erase varIPAddress
        End If
        If Not IsNothing(strDisk) Then
            Erase strDisk
        End If

        ' varTemp is cleared here at the end of the method.
        varTemp = Nothing

    End Sub


End Class
