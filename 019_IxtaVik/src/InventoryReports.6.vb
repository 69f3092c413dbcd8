' Collects a hardware summary for one remote host over WMI and writes it into tblHardwareSummary,
' as part of the InventoryReports partial class built on DataCollectionBase. A database connection
' is opened first, then a WMI connection. Separate collector calls then fill local variables and
' arrays with system, processor, BIOS, OS, disk and adapter data. Nested loops over adapters and
' their IP addresses turn these into one inserted row per address. Each collector reports failures
' through the shared m_InParameters object, which is logged with SetErrorInfo and reset before the
' next step.
Imports ARKWECommon
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient


Partial Public Class InventoryReports
    Inherits DataCollectionBase

    ''' <summary>
    ''' Registry path of the App Paths entry for IEXPLORE.EXE.
    ''' </summary>
    Private Const mcstrIExploreAppPathKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App paths\IEXPLORE.EXE"

    Private mstrProfileName As String
    ''' <summary>
    ''' Passed as the first argument to ConnectToComputer when the WMI connection is made.
    ''' </summary>
    Private mHWDesc As Object

    ''' <summary>
    ''' The WMI calls use the class fields mstrUserName and mstrPassword, and the progress text uses
    ''' mstrDomainName. The strDomainName argument is passed to ConnectToComputer and also written
    ''' into each inserted row.
    ''' </summary>
    Public Sub GetSystemInformationParallelOne(ByVal strHostName As String, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strDatabaseName As String)
        ' Any failing statement is skipped and execution continues with the next one. Err.Clear is
        ' called before several steps so that later Err.Number checks see only errors from that
        ' step.
        On Error Resume Next

        Dim varIPAddress() As String
        Dim varLocation() As String
        Dim varDiskCapacity() As Double
        Dim varPartitions() As Int16
        Dim varCollectLogicalDisk As Int16
        Dim varProcessorType() As String
        Dim varAdapters() As String
        Dim varIndex() As Integer
        Dim strBIOSVersion As String = ""
        Dim strLocale As String = ""
        Dim strBootDevice As String = ""
        Dim strWinDir As String = ""
        Dim strSystemDir As String = ""
        Dim strSystemModel As String = ""
        Dim strSystemManufacturer As String = ""
        Dim strSystemType As String = ""
        Dim strDiskCapacity As String = ""
        Dim strTotPhysicalMem As String = ""
        Dim dblTotalMemory As Double

        Dim varNoOfProcessors As Int16
        Dim intNoOfProcessors As Int16
        Dim varNoOfAdapters As Int16
        Dim intAdapters As Int16
        Dim varCollectIPAddress As Int16
        Dim intIPAddress As Int16

        Dim i As Int16
        Dim j As Int16
        Dim k As Int16

        Dim bIsWMIConnected As Boolean
        Dim bUseAuthentication As Boolean
        Dim bConnected As Boolean
        Dim dwConnectionStatus As mDeclarations.ConMGRConnectionStatus
        Dim objWMIService As Object = Nothing

        Dim m_Connection1 As OleDbConnection = Nothing
        Dim m_SQLConnection1 As SqlConnection = Nothing

        Dim m_InParameters As Object = Nothing

        ' Only the connection matching the configured backend is opened. Both exit paths therefore
        ' close the OLEDB connection and close the SQL one only when it is not Nothing.
        If (ADConnectionManager.BackEndDatabase = DatabaseType.OLEDB) Then

            OpenOLEDBConnection(m_Connection1, strDatabaseName)
        ElseIf (ADConnectionManager.BackEndDatabase = DatabaseType.SQL) Then
            OpenSQLConnection(m_SQLConnection1, ADConnectionManager.GetSQLDBName())
        End If

        ' Pending messages are pumped only when GetInputState reports queued input, which keeps
        ' the window responsive before the slow remote work begins.
        If mDeclarations.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()

        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", _
          mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))

        ' Connects to the root\cimv2 namespace on the host. On failure, error details are left in
        ' m_InParameters for the report at the end of the method.
        bIsWMIConnected = ConnectToComputer(mHWDesc, strDomainName, strHostName, "root\cimv2", mstrUserName, mstrPassword, _
        objWMIService, bUseAuthentication, mClientWndHandle, dwConnectionStatus, bConnected, m_InParameters)
        If (bIsWMIConnected) Then

            ' Any leftover value is dropped so that it is not logged against the first collection
            ' step.
            If (Not IsNothing(m_InParameters)) Then
                m_InParameters = Nothing
            End If

            Err.Clear()

            ' Each collector follows the same contract: it returns False on failure and may fill
            ' m_InParameters, whose elements 0 and 1 are logged under a section label. The object
            ' is then reset to Nothing so the next collector starts clean.
            If Not GetComputerSystemProperties(strHostName, mstrUserName, mstrPassword, m_InParameters, varNoOfProcessors, _
                strSystemManufacturer, strSystemModel, strSystemType, dblTotalMemory, "-1", False) Then

                If (Not IsNothing(m_InParameters)) Then

                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Computer System Information", m_InParameters(0), m_InParameters(1), _
                    "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                    m_InParameters = Nothing
                End If
            End If

            Err.Clear()

            If Not GetProcessorsInComputer(strHostName, mstrUserName, mstrPassword, varProcessorType, intNoOfProcessors, m_InParameters, False) Then

                If (Not IsNothing(m_InParameters)) Then

                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Processor Information", m_InParameters(0), m_InParameters(1), _
                    "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                    m_InParameters = Nothing
                End If
            End If

            Err.Clear()

            If Not GetBIOSInformationofComputer(strHostName, mstrUserName, mstrPassword, strBIOSVersion, m_InParameters, False) Then

                If (Not IsNothing(m_InParameters)) Then
                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "BIOS Information", m_InParameters(0), m_InParameters(1), _
                    "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)
                    m_InParameters = Nothing
                End If
            End If

            Err.Clear()
            If Not GetOSInfoOfComputer(strHostName, mstrUserName, mstrPassword, m_InParameters, strSystemDir, strWinDir, strLocale, strBootDevice, "Nothing", False) Then
                If (Not IsNothing(m_InParameters)) Then
                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Operating System Information", m_InParameters(0), m_InParameters(1), _
                    "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)

                    m_InParameters = Nothing
                End If
            End If


            ' Fills parallel disk arrays: location, partition count and capacity. These are read
            ' by row position j, not by adapter.
            If Not GetDiskInfoOfComputer(strHostName, mstrUserName, mstrPassword, varLocation, varPartitions, varDiskCapacity, varCollectLogicalDisk, m_InParameters, False) Then
                If (Not IsNothing(m_InParameters)) Then
                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Disk Information", m_InParameters(0), m_InParameters(1), _
                    "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)

                    m_InParameters = Nothing
                End If
            End If

            ' varIndex holds, per adapter, the value passed to GetIPAddressOfComputer to look up
            ' that adapter's addresses.
            If Not GetAdapterInfoOfComputer(strHostName, mstrUserName, mstrPassword, varAdapters, varIndex, varNoOfAdapters, m_InParameters, False) Then
                If (Not IsNothing(m_InParameters)) Then
                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Adapter Information", m_InParameters(0), m_InParameters(1), _
                    "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)

                    m_InParameters = Nothing
                End If
            End If

            ' A count of -1 means no adapters were found, so the loop still runs once, at index 0.
            If varNoOfAdapters = -1 Then
                intAdapters = 0
            Else
                intAdapters = varNoOfAdapters
            End If

            ' The loop bound is the largest of the adapter count and the upper bounds of the disk
            ' and processor arrays. For example, 1 adapter, varLocation bound 2 and
            ' varProcessorType bound 0 give a bound of 2, so i runs 0 to 2.
            If intAdapters < UBound(varLocation) Then
                intAdapters = UBound(varLocation)
            End If

            If intAdapters < UBound(varProcessorType) Then
                intAdapters = UBound(varProcessorType)
            End If

            j = 0
            For i = 0 To intAdapters

                ' Cleared per adapter so one adapter's addresses are not reused for the next.
                If Not IsNothing(varIPAddress) Then varIPAddress = Nothing
                ' Addresses are looked up only for indexes within the adapter count. Extra
                ' iterations added for disks or processors fall through to the -1 case.
                If varNoOfAdapters >= 0 And i <= varNoOfAdapters Then
                    If Not GetIPAddressOfComputer(strHostName, mstrUserName, mstrPassword, varIndex(i), varIPAddress, varCollectIPAddress, m_InParameters, False) Then
                        If (Not IsNothing(m_InParameters)) Then
                            SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "IP Address", m_InParameters(0), m_InParameters(1), _
                            "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)

                            m_InParameters = Nothing
                        End If
                    End If
                Else
                    ' -1 stands for "no addresses", which still produces one row, at k = 0.
                    varCollectIPAddress = -1
                End If

                If varCollectIPAddress = -1 Then
                    intIPAddress = 0
                Else
                    intIPAddress = varCollectIPAddress
                End If

                ' varCollectIPAddress is used as an upper index, so a value of 1 yields two rows,
                ' for addresses 0 and 1.
                For k = 0 To intIPAddress
                    Err.Clear()

                    If k > UBound(varIPAddress) Then varIPAddress(k) = Nothing

                    ' Capacity is rounded to two decimals before conversion to text, so 931.5137
                    ' becomes "931.51".
                    strDiskCapacity = CStr(System.Math.Round(varDiskCapacity(j), 2))

                    strTotPhysicalMem = CStr(System.Math.Round(dblTotalMemory, 2))

                    ' Single-value properties repeat on every row. Adapter and IP address come
                    ' from i and k, while processor and disk columns come from the running row
                    ' counter j.
                    ExecQuery(m_Connection1, m_SQLConnection1, "Insert into tblHardwareSummary " & _
                    "(DomainName, [Host Name], [Number of Processor(s)], [System Model], [System Manufacturer], " & _
                    "[System type], [Total Physical Memory (MB)], [Processor(s)], " & _
                    "[BIOS Version], [Network Adapter(s)], " & _
                    "[IP Address], [Disk(s)], [Number of Partitions in Disk], [Disk Capacity (GB)], " & _
                    "[Boot Device], [Windows Directory], " & _
                    "[System Directory], " & _
                    "[System Locale]) values(" & Quotes(strDomainName) & "," & _
                    Quotes(strHostName) & "," & _
                    Quotes(varNoOfProcessors) & "," & _
                    Quotes(strSystemModel) & "," & _
                    Quotes(strSystemManufacturer) & "," & _
                    Quotes(strSystemType) & "," & _
                    Quotes(strTotPhysicalMem) & "," & _
                    Quotes(varProcessorType(j)) & "," & _
                    Quotes(strBIOSVersion) & "," & _
                    Quotes(varAdapters(i)) & "," & _
                    Quotes(varIPAddress(k)) & "," & _
                    Quotes(varLocation(j)) & "," & _
                    Quotes(varPartitions(j)) & "," & _
                    Quotes(strDiskCapacity) & "," & _
                    Quotes(strBootDevice) & "," & _
                    Quotes(strWinDir) & "," & _
                    Quotes(strSystemDir) & "," & _
                    Quotes(strLocale) & ")")


                    ' Covers any error since the Err.Clear at the top of this iteration, including
                    ' the insert itself.
                    If Err.Number <> 0 Then
                        WriteToLog(Err.Number, Err.Description, "InventoryReports", "GetHardwareSummary")
                    End If

                    ' j advances once per inserted row, across both loops. With adapter 0 having
                    ' two addresses and adapters 1 and 2 one each, the rows take processor and
                    ' disk entries 0, 1, 2 and 3.
                    j = j + 1

                Next

            Next

            ' Success path. Exit Sub skips the connect-failure reporting below.
            CloseOLEDBConnection(m_Connection1)
            If m_SQLConnection1 IsNot Nothing Then CloseSQLConnection(m_SQLConnection1)
            Exit Sub
        End If

        ' Reached only when ConnectToComputer returned False. The failure is logged under the
        ' "Connect to computer" section before the connections are closed.
        If Not IsNothing(m_InParameters) Then
            SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", m_InParameters(0), m_InParameters(1), _
              "InventoryReports", "GetBIOSProps", "HardwareInfos", TimeStamp)
            m_InParameters = Nothing
        End If
        CloseOLEDBConnection(m_Connection1)
        If m_SQLConnection1 IsNot Nothing Then CloseSQLConnection(m_SQLConnection1)
    End Sub

End Class
