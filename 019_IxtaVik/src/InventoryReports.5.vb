' Builds a per-host hardware summary for one domain and inserts the rows into the
' tblHardwareSummary table under the "Inventory Summary" prefix for TimeStamp. GetHardwareSummary
' picks a source host table from the collect mode and counts its rows to size the progress bar. It
' then opens two connections: one holds an empty recordset on tblHardwareSummary for inserts, and
' the other reads the host list. For each host it connects, calls a chain of getters (computer
' system, processors, BIOS, OS, disks, adapters, IP addresses), sends any failure details through
' objerrinfo to SetErrorInfo, and writes rows pairing adapters, IPs, processors and disks. The
' class fields strProfileName and objConnMGR feed the mode 2 filter and ConnectToComputer.
Option Strict Off
Option Explicit On

Imports System
Imports System.Management
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager

Partial Public Class InventoryReports
	Inherits SELLETOCommon.DataCollectionBase

    ''' <summary>
    ''' Read only in collect mode 2, where it is appended to the filter so that only rows whose
    ''' [Profile Name] matches are counted and read.
    ''' </summary>
    Dim strProfileName As String

    ''' <summary>
    ''' Passed first to ConnectToComputer for every host in the loop. Being a class field, the same
    ''' object is shared by all iterations and calls.
    ''' </summary>
    Dim objConnMGR As Object
    ''' <summary>
    ''' intCollectMode chooses the source host table (0, 1 or 2). strDatabaseName names the database
    ''' used by both connections, by the record count and by every SetErrorInfo call.
    ''' </summary>
    Private Sub GetHardwareSummary(ByVal intCollectMode As Short, ByVal strDatabaseName As String)

        ' Any runtime error is skipped and execution continues with the next statement, so a
        ' failed open, getter or field assignment never stops the method. The Err.Clear calls
        ' before steps keep Err.Number tied to the statement that follows.
        On Error Resume Next

        Dim idId As Object

        Dim adoCn As Object
        Dim adoCn_Domain As Object
        Dim adoRs As Object
        Dim adoRs_Domain As Object

        Dim strADOLocalConnString As Object
        strADOLocalConnString = Nothing

        adoCn_Domain = Nothing
        adoCn = Nothing
        adoRs_Domain = Nothing
        adoRs = Nothing

        Dim lngTotalComputers As Integer
        Dim lngProcessedComputers As Integer

        Dim strADOSortQuery As String
        Dim strADOQuery As String
        Dim oSummaryDBName As String
        Dim strSystemName As String
        Dim strServerName As String

        Dim oTable As String
        oTable = ""

        Dim strSystemManufacturer As String
        Dim strSystemModel As String
        Dim strArchitecture As String
        Dim strPhysicalMemory As String

        strSystemModel = ""
        strSystemManufacturer = ""
        strArchitecture = ""
        strPhysicalMemory = ""

        Dim strProcessorNames() As String
        strProcessorNames = Nothing

        Dim strBiosVersion As String
        Dim strSystemDrive As String
        Dim strSystemType As String
        Dim strPath As String
        Dim strVirtualMemory As String

        strBiosVersion = ""
        strSystemDrive = ""
        strSystemType = ""
        strPath = ""
        strVirtualMemory = ""

        Dim lngNumberOfPartitions() As Short
        Dim dblDriveSize() As Double
        Dim strDiskSize_GB As String
        lngNumberOfPartitions = Nothing
        dblDriveSize = Nothing
        strDiskSize_GB = ""

        Dim strAdapterDescription() As String
        Dim lngAddressIndex() As Integer
        Dim strIP() As String
        Dim udtDisk() As String
        strAdapterDescription = Nothing
        lngAddressIndex = Nothing
        strIP = Nothing
        udtDisk = Nothing

        Dim objerrinfo As Object
        objerrinfo = Nothing

        idId = Nothing

        Dim dblSystemMemory As Double
        Dim lngNumOfProcessors As Short
        Dim lngProcessorCount As Short
        Dim lngReturnCount As Short
        Dim lngIPCount As Short
        Dim lngIPIndex As Short
        Dim lngIPIndices As Short
        Dim lngAdapters As Short

        Dim j As Short
        Dim k As Short, m As Short

        Dim blnSuccessCode As Boolean, blnNoOne As Boolean
        Dim blnIsDC As Boolean, blnRecordSetOpen As Boolean, blnRecordsetIsOpen As Boolean

        Dim blnOpenedLocalConnection As Boolean
        Dim blnOpenedRecordSet As Boolean

        Dim dbRetVal As ConnectionStatusEnum

        blnOpenedLocalConnection = False
        blnRecordSetOpen = False
        blnOpenedRecordSet = False
        blnRecordsetIsOpen = False

        dbRetVal = ConnectionStatusEnum.ConMGRConnectionStatusNotConnected

        ' WHERE fragment used for both the row count and the SELECT, so the progress total and the
        ' rows read use the same filter.
        strADOSortQuery = "DomainName = " & Quotes(mstrDomainName)

        ' Mode 0 reads either the selected-computers table or the AD table, mode 1 the domain host
        ' list, and mode 2 the profile computer list narrowed to profile strProfileName. Any other mode leaves
        ' oTable empty, so the query names no table.
        If intCollectMode = 0 Then
            ' With EnumMode 0, GetSelectedComputerinDomains is called for the domain before
            ' tblServers is read. Any other EnumMode reads tblADServers instead.
            If EnumMode = 0 Then
                GetSelectedComputerinDomains(mstrDomainName, strDatabaseName, "Inventory Summary", TimeStamp, DC, Servers, Computers)
                oSummaryDBName = strDatabaseName
                oTable = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblServers"
            Else
                ' Only in schedule mode are the saved connection details loaded from
                ' Settings\ConnectionDetails.xml under the configuration folder, and AD computers
                ' collected for the domain. Outside schedule mode tblADServers is read as it
                ' stands.
                If objProcessingDlg.IsScheduleMode = True Then
                    SELLETOCommon.mGlob.ReadExistingConnection(System.IO.Path.Combine(SELLETOCommon.mGlob.RetrieveDataFromConfiguration, "Settings", "ConnectionDetails.xml"))
                    SELLETOCommon.ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strDatabaseName, SELLETOCommon.mGlob.GetSQLTablesPrefixName("Inventory Summary", TimeStamp), DC, Servers, Computers)
                End If
                oSummaryDBName = strDatabaseName
                oTable = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblADServers"
            End If
        ElseIf intCollectMode = 1 Then
            oSummaryDBName = strDatabaseName
            oTable = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf intCollectMode = 2 Then
            oSummaryDBName = strDatabaseName
            oTable = SELLETOCommon.mGlob.GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblProfileComputerList"
            strADOSortQuery = strADOSortQuery & " AND [Profile Name] = " & Quotes(strProfileName)
        End If


        ' Example: mode 2 with domain CORP and profile P1 gives SELECT * from
        ' <prefix>tblProfileComputerList WHERE DomainName = Quotes(CORP) AND [Profile Name] =
        ' Quotes(P1).
        strADOQuery = "SELECT * from " & oTable & " WHERE " & strADOSortQuery

        blnNoOne = True

        ' This total sets the progress bar maximum and is the denominator of every SetProgress
        ' call.
        lngTotalComputers = GetRecordCount(oTable, strDatabaseName, "Inventory Summary", strADOSortQuery)

        objProcessingDlg.SetMaxProgressBarValue(lngTotalComputers)

        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        ' lngProcessedComputers has not been assigned yet, so this shows 0 of the total.
        objProcessingDlg.SetProgress(lngProcessedComputers, lngTotalComputers)
        objProcessingDlg.EnableCancelButton(True)

        ' The SQL Server back end uses OpenConnection/OpenRecordSet with forward-only client
        ' cursors: optimistic locking for the output and read-only for the host list. Other back
        ' ends use the Ex routines. Each object must later be closed with the routine for the same
        ' back end.
        If SELLETOCommon.ADConnectionManager.BackEndDatabase = DBType.SQLSERVER Then
            blnOpenedLocalConnection = mGlob.OpenConnection(adoCn, strDatabaseName)

            ' The condition 1=2 matches no rows, so this yields an empty recordset carrying the
            ' table's columns, ready for AddNew.
            blnRecordSetOpen = mGlob.OpenRecordSet(adoRs, "select * from " & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblHardwareSummary where 1=2", adoCn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

            ' The host list reader gets its own connection, separate from adoCn.
            ' blnOpenedRecordSet holds the result of opening this connection.
            blnOpenedRecordSet = mGlob.OpenConnection(adoCn_Domain, strDatabaseName)
            blnRecordsetIsOpen = mGlob.OpenRecordSet(adoRs_Domain, strADOQuery, adoCn_Domain, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
        Else
            blnOpenedLocalConnection = mGlob.OpenDBConnectionEx(adoCn, strDatabaseName)
            blnRecordSetOpen = mGlob.OpenRecordsetEx(adoCn, adoRs, "select * from " & SELLETOCommon.mGlob.GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblHardwareSummary where 1=2")

            blnOpenedRecordSet = mGlob.OpenDBConnectionEx(adoCn_Domain, strDatabaseName)
            blnRecordsetIsOpen = mGlob.OpenRecordsetEx(adoCn_Domain, adoRs_Domain, strADOQuery)
        End If

        ' The nesting runs the loop only when all four opens succeeded. Each close below runs only
        ' for an object whose open reported success.
        If blnOpenedLocalConnection Then
            If blnRecordSetOpen = True Then
                If blnOpenedRecordSet = True Then
                    If blnRecordsetIsOpen = True Then


                        ' Cancellation is checked only at the top of each host, so a host already
                        ' being processed finishes writing its rows before the loop stops.
                        Do While Not mblnReportCollectionCanceled And Not adoRs_Domain.EOF

                            'See if a message needs to be processed.
                            'Must user application.doevents because the UI is updated
                            '(for example if a dialog window pops up).

                            Select Case GetInputState()
                                Case 0
                                    'GetInputState returns 0 if there is no message in the queue.
                                Case Else
                                    System.Windows.Forms.Application.DoEvents()
                            End Select

                            ' The source row's Domain Name goes into strServerName. It is passed
                            ' to ConnectToComputer and written to every output row for this host.
                            strSystemName = adoRs_Domain("Host Name").value

                            strServerName = adoRs_Domain("Domain Name").value

                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strSystemName))

                            ' Connects to the WMI namespace root\cimv2 with the stored
                            ' credentials. When this fails, no rows are written for the host and
                            ' the else branch logs objerrinfo.
                            blnSuccessCode = ConnectToComputer(objConnMGR, strServerName, strSystemName, "root\cimv2", mstrUserName, mstrPassword, strADOLocalConnString, blnNoOne, mClientWndHandle, dbRetVal, blnIsDC, objerrinfo)

                            If blnSuccessCode Then

                                ' Drops error details left from an earlier host so the first
                                ' getter starts with none.
                                If Not IsNothing(objerrinfo) Then
                                    objerrinfo = Nothing
                                End If
                                Err.Clear()

                                ' Each getter follows the same pattern. A False result with
                                ' objerrinfo set sends elements 0 and 1 to SetErrorInfo under a
                                ' section label, then resets objerrinfo. A failing getter does not
                                ' skip the host; its rows are still written.
                                If GetComputerSystemProperties(strSystemName, mstrUserName, mstrPassword, objerrinfo, lngNumOfProcessors, strSystemManufacturer, strSystemModel, strArchitecture, dblSystemMemory, "-1", False) = False Then
                                    If IsNothing(objerrinfo) = False Then
                                        SetErrorInfo(strDatabaseName, strSystemName, mstrTabName, "Computer System Information", objerrinfo(0), objerrinfo(1), "InventoryReports", "GetHardwareSummary", "Inventory Summary", TimeStamp)
                                        objerrinfo = Nothing
                                    End If
                                End If
                                Err.Clear()

                                If GetProcessorsInComputer(strSystemName, mstrUserName, mstrPassword, strProcessorNames, lngProcessorCount, objerrinfo, False) = False Then
                                    If IsNothing(objerrinfo) = False Then
                                        SetErrorInfo(strDatabaseName, strSystemName, mstrTabName, "Processor Information", objerrinfo(0), objerrinfo(1), "InventoryReports", "GetHardwareSummary", "Inventory Summary", TimeStamp)
                                        objerrinfo = Nothing
                                    End If
                                End If

                                Err.Clear()
                                If GetBIOSInformationofComputer(strSystemName, mstrUserName, mstrPassword, strBiosVersion, objerrinfo, False) = False Then
                                    If IsNothing(objerrinfo) = False Then
                                        SetErrorInfo(strDatabaseName, strSystemName, mstrTabName, "BIOS Information", objerrinfo(0), objerrinfo(1), "InventoryReports", "GetHardwareSummary", "Inventory Summary", TimeStamp)
                                        objerrinfo = Nothing
                                    End If
                                End If
                                Err.Clear()
                                If GetOSInfoOfComputer(strSystemName, mstrUserName, mstrPassword, objerrinfo, strPath, strVirtualMemory, strSystemType, strSystemDrive, "Nothing", False) = False Then
                                    If IsNothing(objerrinfo) = False Then
                                        SetErrorInfo(strDatabaseName, strSystemName, mstrTabName, "Operating System Information", objerrinfo(0), objerrinfo(1), "InventoryReports", "GetHardwareSummary", "Inventory Summary", TimeStamp)
                                        objerrinfo = Nothing
                                    End If
                                End If
                                ' udtDisk, lngNumberOfPartitions and dblDriveSize are read with
                                ' the same index k when rows are written, so entry n of each
                                ' describes the same disk.
                                If GetDiskInfoOfComputer(strSystemName, mstrUserName, mstrPassword, udtDisk, lngNumberOfPartitions, dblDriveSize, lngReturnCount, objerrinfo, False) = False Then
                                    If IsNothing(objerrinfo) = False Then
                                        SetErrorInfo(strDatabaseName, strSystemName, mstrTabName, "Disk Information", objerrinfo(0), objerrinfo(1), "InventoryReports", "GetHardwareSummary", "Inventory Summary", TimeStamp)
                                        objerrinfo = Nothing
                                    End If
                                End If

                                If GetAdapterInfoOfComputer(strSystemName, mstrUserName, mstrPassword, strAdapterDescription, lngAddressIndex, lngIPCount, objerrinfo, False) = False Then
                                    If IsNothing(objerrinfo) = False Then
                                        SetErrorInfo(strDatabaseName, strSystemName, mstrTabName, "Adapter Information", objerrinfo(0), objerrinfo(1), "InventoryReports", "GetHardwareSummary", "Inventory Summary", TimeStamp)
                                        objerrinfo = Nothing
                                    End If
                                End If

                                ' An lngIPCount of -1 means the adapter query gave no adapters.
                                ' Otherwise it is used as the highest adapter index, both for the
                                ' loop bound and for the IP lookup test.
                                If lngIPCount = -1 Then
                                    lngAdapters = 0
                                Else
                                    lngAdapters = lngIPCount
                                End If

                                ' The row loop bound is raised to the largest upper bound among
                                ' adapters, disks and processors, so no disk or processor is left
                                ' out. Example: lngIPCount 1, udtDisk upper bound 3, processor
                                ' upper bound 0 gives lngAdapters 3, so m runs 0 to 3.
                                If lngAdapters < UBound((udtDisk)) Then
                                    lngAdapters = UBound((udtDisk))
                                End If

                                If lngAdapters < UBound((strProcessorNames)) Then
                                    lngAdapters = UBound((strProcessorNames))
                                End If
                                ' k counts rows written for this host across both loops and picks
                                ' the processor and disk for each row. Row n gets processor n and
                                ' disk n while they exist.
                                k = 0

                                'Loop thru the number of adapters.
                                For m = 0 To lngAdapters
                                    ' Cleared for every adapter slot so addresses from the
                                    ' previous adapter are never written for a slot that skips the
                                    ' lookup.
                                    If Not IsNothing(strIP) Then
                                        strIP = Nothing
                                    End If

                                    ' Only slots up to lngIPCount have an address index to look
                                    ' up. Higher slots, which exist only because of extra disks or
                                    ' processors, get lngIPIndex -1.
                                    If lngIPCount >= 0 And m <= lngIPCount Then
                                        ' Uses the adapter's address index to fill strIP.
                                        ' lngIPIndex is then used as the highest index into strIP.
                                        If GetIPAddressOfComputer(strSystemName, mstrUserName, mstrPassword, lngAddressIndex(m), strIP, lngIPIndex, objerrinfo, False) = False Then
                                            If IsNothing(objerrinfo) = False Then
                                                SetErrorInfo(strDatabaseName, strSystemName, mstrTabName, "IP Address", objerrinfo(0), objerrinfo(1), "InventoryReports", "GetHardwareSummary", "Inventory Summary", TimeStamp)
                                                objerrinfo = Nothing
                                            End If
                                        End If
                                    Else
                                        lngIPIndex = -1
                                    End If

                                    ' A -1 index still yields one pass of the inner loop, so every
                                    ' adapter slot writes at least one row.
                                    If lngIPIndex = -1 Then
                                        lngIPIndices = 0
                                    Else
                                        lngIPIndices = lngIPIndex
                                    End If

                                    ' One row per address of this adapter. Example: lngIPIndex 2
                                    ' writes three rows (j = 0, 1, 2) and advances k by three.
                                    For j = 0 To lngIPIndices
                                        Err.Clear()

                                        'add
                                        adoRs.AddNew()

                                        ' Past the end of strIP the IP column is set to Nothing
                                        ' rather than reusing an address.
                                        If j > UBound(strIP) Then
                                            adoRs("IP Address") = Nothing
                                        Else
                                            adoRs("IP Address") = strIP(j)
                                        End If

                                        ' For a slot beyond the adapter list this index is out of
                                        ' range. With Resume Next the assignment is skipped and
                                        ' the column stays unset.
                                        adoRs("Network Adapter(s)") = strAdapterDescription(m)

                                        ' Processor and disk columns are filled only while k is
                                        ' within their arrays. Later rows for the host leave them
                                        ' unset.
                                        If k <= UBound(strProcessorNames) Then
                                            adoRs("Processor(s)") = strProcessorNames(k)
                                        End If

                                        If k <= UBound(udtDisk) Then

                                            adoRs("Disk(s)") = udtDisk(k)
                                            adoRs("Number Of Partitions in Disk") = lngNumberOfPartitions(k)
                                            ' The drive size is rounded to two decimals and stored
                                            ' as text, for example 476.9387 becomes "476.94".
                                            strDiskSize_GB = CStr(System.Math.Round(dblDriveSize(k), 2))


                                            adoRs("Disk Capacity (GB)") = strDiskSize_GB

                                        End If

                                        ' The host-level values below are repeated on every row
                                        ' written for this host.
                                        adoRs("System Locale") = strSystemType
                                        adoRs("Domain Name") = strServerName
                                        adoRs("Host Name") = strSystemName
                                        adoRs("Boot Device") = strSystemDrive
                                        adoRs("Windows Directory") = strVirtualMemory
                                        adoRs("System Directory") = strPath
                                        adoRs("System Manufacturer") = strSystemManufacturer
                                        adoRs("System Model") = strSystemModel
                                        adoRs("System Type") = strArchitecture
                                        adoRs("BIOS Version") = strBiosVersion
                                        ' A processor count of zero or less leaves the column
                                        ' unset.
                                        If lngNumOfProcessors > 0 Then
                                            adoRs("Number Of Processor(s)") = lngNumOfProcessors
                                        End If
                                        ' Memory is rounded to two decimals before being stored as
                                        ' text, for example 16383.996 becomes "16384".
                                        strPhysicalMemory = CStr(System.Math.Round(dblSystemMemory, 2))
                                        adoRs("Total Physical Memory (MB)") = strPhysicalMemory

                                        ' Clearing just before Update makes Err.Number report only
                                        ' the insert. A failed insert is logged and its pending
                                        ' row discarded by CancelUpdate, while k still advances.
                                        Err.Clear()
                                        adoRs.Update()

                                        If Err.Number Then
                                            Call mGlob.WriteToLog(Err.Number, Err.Description, "InventoryReports", "GetHardwareSummary")
                                            adoRs.CancelUpdate()
                                        End If

                                        k += 1


                                    Next j

                                Next m

                            Else


                                ' The label "GetBIOSProps" is what this connect failure is
                                ' recorded under in SetErrorInfo.
                                If Not IsNothing(objerrinfo) Then
                                    Call SetErrorInfo(strDatabaseName, strSystemName, mstrTabName, "Connect to computer", objerrinfo(0), objerrinfo(1), "InventoryReports", "GetBIOSProps", "Inventory Summary", TimeStamp)
                                    objerrinfo = Nothing

                                End If
                            End If

                            ' The counter advances for every host, whether or not it connected, so
                            ' the bar reaches the row count when the list is exhausted.
                            lngProcessedComputers = lngProcessedComputers + 1

                            objProcessingDlg.SetProgress(lngProcessedComputers, lngTotalComputers)


                            ' Without this step the loop would keep reading the same host until
                            ' cancelled.
                            adoRs_Domain.MoveNext()

                        Loop

                        ' The host list recordset is closed with the routine matching the back end
                        ' that opened it.
                        If SELLETOCommon.ADConnectionManager.BackEndDatabase = DBType.SQLSERVER Then
                            mGlob.CloseRecordset(adoRs_Domain, True)
                        Else
                            mGlob.CloseRecordsetEx(adoRs_Domain)
                        End If
                    End If

                    If SELLETOCommon.ADConnectionManager.BackEndDatabase = DBType.SQLSERVER Then
                        mGlob.CloseConnection(adoCn_Domain)
                    Else
                        mGlob.CloseDBConnectionEx(adoCn_Domain)
                    End If
                End If

                If SELLETOCommon.ADConnectionManager.BackEndDatabase = DBType.SQLSERVER Then
                    mGlob.CloseRecordset(adoRs, True)
                Else
                    mGlob.CloseRecordsetEx(adoRs)
                End If
            End If

            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DBType.SQLSERVER Then
                mGlob.CloseConnection(adoCn)
            Else
                mGlob.CloseDBConnectionEx(adoCn)
            End If
        End If

        strADOLocalConnString = Nothing

        ' This second pass closes any object still set, which covers the cases where an open
        ' failed and the nested block above skipped the matching close.
        If Not adoRs Is Nothing Then
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DBType.SQLSERVER Then
                mGlob.CloseRecordset(adoRs, True)
            Else
                mGlob.CloseRecordsetEx(adoRs)
            End If
        End If

        If Not adoRs_Domain Is Nothing Then
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DBType.SQLSERVER Then
                mGlob.CloseRecordset(adoRs_Domain, True)
            Else
                mGlob.CloseRecordsetEx(adoRs_Domain)
            End If
        End If

        If Not adoCn Is Nothing Then
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DBType.SQLSERVER Then
                mGlob.CloseConnection(adoCn)
            Else
                mGlob.CloseDBConnectionEx(adoCn)
            End If
        End If

        If Not adoCn_Domain Is Nothing Then
            If SELLETOCommon.ADConnectionManager.BackEndDatabase = DBType.SQLSERVER Then
                mGlob.CloseConnection(adoCn_Domain)
            Else
                mGlob.CloseDBConnectionEx(adoCn_Domain)
            End If
        End If

        ' The remaining statements only drop the local references to the error details and the
        ' per-host arrays.
        If Not IsNothing(objerrinfo) Then
            objerrinfo = Nothing
        End If

        If Not IsNothing(strProcessorNames) Then
            strProcessorNames = Nothing
        End If


        If Not IsNothing(lngNumberOfPartitions) Then
            lngNumberOfPartitions = Nothing
        End If

        If Not IsNothing(dblDriveSize) Then
            dblDriveSize = Nothing
        End If

        If Not IsNothing(strAdapterDescription) Then
            strAdapterDescription = Nothing
        End If

        If Not IsNothing(lngAddressIndex) Then
            lngAddressIndex = Nothing
        End If

        If Not IsNothing(strIP) Then
            strIP = Nothing
        End If

        If Not IsNothing(udtDisk) Then
            udtDisk = Nothing
        End If

        idId = Nothing

    End Sub


#Region "Services"


#End Region


End Class
