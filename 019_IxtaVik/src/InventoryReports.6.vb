Imports IxtaVik.b
Imports ARKWECommon
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient


Partial Public Class InventoryReports
    Inherits DataCollectionBase

    Private Const mcstrIExploreAppPathKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App paths\IEXPLORE.EXE"

    Private mstrProfileName As String
    Private mHWDesc As Object

    Private Sub GetHardwareSummary__DUP(ByVal intRptType As Int16, ByVal strComputerName As String)
        On Error Resume Next

        Dim colAdapters() As String
        Dim colIndex() As Integer
        Dim colDisks() As String
        Dim varDiskSerNo() As String
        Dim varScratch() As Double
        Dim varInstallDate() As String
        Dim varCapacity() As Int16

        'Added for WMI Connection Manager
        Dim bIsWMIConnected As Boolean
        Dim dwConnectionStatus As oBU8f.ConMGRConnectionStatus = oBU8f.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

        Dim colItems As Object = Nothing
        Dim objItem As Object = Nothing
        Dim intProgressBarVal As Int32
        Dim strQuery As String
        Dim strTableName As String = ""
        Dim m_SQLServerComputerName As String

        Dim m_Connection1 As Object = Nothing
        Dim m_Recordset1 As Object = Nothing
        Dim m_Connection2 As Object = Nothing
        Dim m_Recordset3 As Object = Nothing
        Dim m_Recordset4 As Object = Nothing

        Dim bIsConnection3Opened As Boolean = False
        Dim bIsConnection4Opened As Boolean = False
        Dim bIsRecordset2Opened As Boolean = False
        Dim bResult As Boolean = False
        Dim totalrecord As Integer
        Dim alstr As New List(Of String)

        Dim strDCBase As String = "DomainName = " & Quotes(mstrDomainName)

        If intRptType = 0 Then

            If EnumMode = 0 Then
                GetSelectedComputerinDomains(mstrDomainName, strComputerName, "Inventory Summary", TimeStamp, DC, Servers, Computers)
                m_SQLServerComputerName = strComputerName
                strTableName = GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblServers"
            Else
                If objProcessingDlg.IsScheduleMode Then
                    'Collecting AD Servers for Scheduler Run
                    Dim pConfigFilePath As String = Path.Combine(RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml")
                    SELLETOCommon.mGlob.ReadExistingConnection(pConfigFilePath)

                    ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strComputerName, GetSQLTablesPrefixName("HardwareInfos", TimeStamp), DC, Servers, Computers)
                End If
                m_SQLServerComputerName = strComputerName
                strTableName = GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblADServers"
            End If
        ElseIf intRptType = 1 Then
            m_SQLServerComputerName = strComputerName
            strTableName = GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf intRptType = 2 Then
            m_SQLServerComputerName = strComputerName
            strTableName = GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblProfileComputerList"
            strDCBase = strDCBase & " AND [Profile Name] = " & Quotes(mstrProfileName)
        End If

        strQuery = "SELECT * from " & strTableName & " WHERE " & strDCBase

        bIsWMIConnected = True

        totalrecord = GetRecordCount(strTableName, strComputerName, "HardwareInfos", strDCBase)

        objProcessingDlg.SetMaxProgressBarValue(totalrecord)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        objProcessingDlg.SetProgress(intProgressBarVal, totalrecord)

        objProcessingDlg.EnableCancelButton(True)

        If (ADConnectionManager.BackEndDatabase = DatabaseType.OLEDB) Then

            bIsConnection3Opened = OpenConnection(m_Connection2, strComputerName)

            bResult = OpenRecordSet(m_Recordset1, "select * from " & GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblHardwareSummary where 1=2", m_Connection2, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

            bIsConnection4Opened = OpenConnection(m_Connection1, strComputerName)
            bIsRecordset2Opened = OpenRecordSet(m_Recordset4, strQuery, m_Connection1, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
        Else

            bIsConnection3Opened = OpenDBConnectionEx(m_Connection2, strComputerName)
            bResult = OpenRecordsetEx(m_Connection2, m_Recordset1, "select * from " & GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblHardwareSummary where 1=2")

            bIsConnection4Opened = OpenDBConnectionEx(m_Connection1, strComputerName)
            bIsRecordset2Opened = OpenRecordsetEx(m_Connection1, m_Recordset4, strQuery)

        End If

        If bIsConnection4Opened Then

            If (bIsRecordset2Opened) Then

                Do While Not m_Recordset4.EOF
                    alstr.Add(m_Recordset4("Host Name").Value)
                    m_Recordset4.MoveNext()
                Loop

                Dim objParallelOptions = New ParallelOptions()
                objParallelOptions.MaxDegreeOfParallelism = Environment.ProcessorCount
                Dim objLoopResult As ParallelLoopResult = Parallel.ForEach(alstr, objParallelOptions, Sub(strHostName)

                                                                                                       End Sub)

                If (ADConnectionManager.BackEndDatabase = DatabaseType.OLEDB) Then
                    CloseRecordset(m_Recordset4, True)
                Else
                    CloseRecordsetEx(m_Recordset4)
                End If
            End If

            If (ADConnectionManager.BackEndDatabase = DatabaseType.OLEDB) Then
                CloseConnection(m_Connection1)
            Else
                CloseDBConnectionEx(m_Connection1)
            End If

        End If

        m_Recordset3 = Nothing

        If m_Recordset1 IsNot Nothing Then
            If (ADConnectionManager.BackEndDatabase = DatabaseType.OLEDB) Then
                CloseRecordset(m_Recordset1, True)
            Else
                CloseRecordsetEx(m_Recordset1)
            End If
        End If

        If m_Recordset4 IsNot Nothing Then
            If (ADConnectionManager.BackEndDatabase = DatabaseType.OLEDB) Then
                CloseRecordset(m_Recordset4, True)
            Else
                CloseRecordsetEx(m_Recordset4)
            End If
        End If

        If m_Connection2 IsNot Nothing Then
            If (ADConnectionManager.BackEndDatabase = DatabaseType.OLEDB) Then
                CloseConnection(m_Connection2)
            Else
                CloseDBConnectionEx(m_Connection2)
            End If
        End If

        If m_Connection1 IsNot Nothing Then
            If (ADConnectionManager.BackEndDatabase = DatabaseType.OLEDB) Then
                CloseConnection(m_Connection1)
            Else
                CloseDBConnectionEx(m_Connection1)
            End If
        End If

        If (Not IsNothing(colItems)) Then colItems = Nothing
        If (Not IsNothing(colDisks)) Then colDisks = Nothing
        If (Not IsNothing(varCapacity)) Then varCapacity = Nothing
        If (Not IsNothing(varScratch)) Then varScratch = Nothing
        If (Not IsNothing(colAdapters)) Then colAdapters = Nothing
        If (Not IsNothing(colIndex)) Then colIndex = Nothing
        If (Not IsNothing(varDiskSerNo)) Then varDiskSerNo = Nothing
        If (Not IsNothing(varInstallDate)) Then varInstallDate = Nothing
        objItem = Nothing
    End Sub

    Public Sub GetSystemInformationParallelOne(ByVal strHostName As String, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strDatabaseName As String)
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
        Dim dwConnectionStatus As oBU8f.ConMGRConnectionStatus
        Dim objWMIService As Object = Nothing

        Dim m_Connection1 As OleDbConnection = Nothing
        Dim m_SQLConnection1 As SqlConnection = Nothing

        Dim m_InParameters As Object = Nothing

        If (ADConnectionManager.BackEndDatabase = DatabaseType.OLEDB) Then

            OpenOLEDBConnection(m_Connection1, strDatabaseName)
        ElseIf (ADConnectionManager.BackEndDatabase = DatabaseType.SQL) Then
            OpenSQLConnection(m_SQLConnection1, ADConnectionManager.GetSQLDBName())
        End If

        If oBU8f.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()

        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", _
          mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))

        bIsWMIConnected = ConnectToComputer(mHWDesc, strDomainName, strHostName, "root\cimv2", mstrUserName, mstrPassword, _
        objWMIService, bUseAuthentication, mClientWndHandle, dwConnectionStatus, bConnected, m_InParameters)
        If (bIsWMIConnected) Then

            If (Not IsNothing(m_InParameters)) Then
                m_InParameters = Nothing
            End If

            Err.Clear()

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


            If Not GetDiskInfoOfComputer(strHostName, mstrUserName, mstrPassword, varLocation, varPartitions, varDiskCapacity, varCollectLogicalDisk, m_InParameters, False) Then
                If (Not IsNothing(m_InParameters)) Then
                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Disk Information", m_InParameters(0), m_InParameters(1), _
                    "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)

                    m_InParameters = Nothing
                End If
            End If

            If Not GetAdapterInfoOfComputer(strHostName, mstrUserName, mstrPassword, varAdapters, varIndex, varNoOfAdapters, m_InParameters, False) Then
                If (Not IsNothing(m_InParameters)) Then
                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Adapter Information", m_InParameters(0), m_InParameters(1), _
                    "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)

                    m_InParameters = Nothing
                End If
            End If

            If varNoOfAdapters = -1 Then
                intAdapters = 0
            Else
                intAdapters = varNoOfAdapters
            End If

            If intAdapters < UBound(varLocation) Then
                intAdapters = UBound(varLocation)
            End If

            If intAdapters < UBound(varProcessorType) Then
                intAdapters = UBound(varProcessorType)
            End If

            j = 0
            For i = 0 To intAdapters

                If Not IsNothing(varIPAddress) Then varIPAddress = Nothing
                If varNoOfAdapters >= 0 And i <= varNoOfAdapters Then
                    If Not GetIPAddressOfComputer(strHostName, mstrUserName, mstrPassword, varIndex(i), varIPAddress, varCollectIPAddress, m_InParameters, False) Then
                        If (Not IsNothing(m_InParameters)) Then
                            SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "IP Address", m_InParameters(0), m_InParameters(1), _
                            "InventoryReports", "GetHardwareSummary", "HardwareInfos", TimeStamp)

                            m_InParameters = Nothing
                        End If
                    End If
                Else
                    varCollectIPAddress = -1
                End If

                If varCollectIPAddress = -1 Then
                    intIPAddress = 0
                Else
                    intIPAddress = varCollectIPAddress
                End If

                For k = 0 To intIPAddress
                    Err.Clear()

                    If k > UBound(varIPAddress) Then varIPAddress(k) = Nothing

                    strDiskCapacity = CStr(System.Math.Round(varDiskCapacity(j), 2))

                    strTotPhysicalMem = CStr(System.Math.Round(dblTotalMemory, 2))

                    ExecuteSQLStatement(m_Connection1, m_SQLConnection1, "Insert into tblHardwareSummary " & _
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


                    If Err.Number <> 0 Then
                        WriteToLog(Err.Number, Err.Description, "InventoryReports", "GetHardwareSummary")
                    End If

                    j = j + 1

                Next

            Next

            Exit Sub
        End If

        If Not IsNothing(m_InParameters) Then
            SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", m_InParameters(0), m_InParameters(1), _
              "InventoryReports", "GetBIOSProps", "HardwareInfos", TimeStamp)
            m_InParameters = Nothing
        End If
    End Sub

End Class
