' Collects a summary of each named Hyper-V virtual machine over WMI and appends it as rows to a
' monitor table, in either an Access database or a SQL database. GetVMSummaryInformation opens the
' back end, connects to the host's virtualization namespace, and for each VM calls
' GetVMMemoryInformation and GetVMHardDiskInformation, plus the shared VMSummaryInformation
' helpers for CPU and assigned memory. The counter list is shared by all three methods: a figure
' whose counter is not listed is forced to 0 or empty. The writer then treats 0 or empty as "leave
' this column unwritten". Failures are logged rather than raised, and the recordset and connection
' are always closed in the Finally block.
Imports Microsoft.Win32
Imports System.Management
Imports Hyper_V_Suite_Common
Imports System.Management.Automation
Imports Pelvera.Windows.Application
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports HyperVCommonUtilities

Partial Public Class VMMonitor
    Inherits DataCollectionBase

#Region "Private Variables"
#End Region

#Region "GetVMSummaryInformation"
    ''' <summary>
    ''' Writes one row per virtual disk for each VM in lstVM, or a single row with no disk columns
    ''' when no disk data was gathered. The connection arguments are used for the SQL back end and
    ''' the WMI login. Nothing is returned, and errors only reach the log file.
    ''' </summary>
    Private Sub GetVMSummaryInformation(ByVal lstVMSummaryCounter As List(Of String), ByVal lstVM As List(Of String), ByVal strDatabaseName As String, ByVal strUserName As String, ByVal strPassword As String)
        Dim scope As ManagementScope = Nothing
        Dim MngmtPath As ManagementPath = Nothing
        Dim rsObject As Object = Nothing
        Dim strWindowsVersion As String = String.Empty
        Dim connectionAvailable As Boolean = False
        Dim recordSetAvailable As Boolean = False
        Dim oCmd As Object = Nothing
        Dim intCPUUsage As Integer = 0
        Dim AssignedMemory As String = String.Empty
        Dim MemoryPressure As String = String.Empty
        Dim CPUUsageInMhz As UInt16 = 0
        Dim CPUUsage As UInt16 = Nothing
        Dim strMemoryOverCommit As String = String.Empty
        Dim lstGuestDetails As List(Of String)
        Dim GuestDetails() As String = Nothing
        Dim IsV2Supported As Boolean = False
        lstGuestDetails = Nothing
        Dim lastupTime As String = ""
        Dim MaxMemory As UInt64 = 0
        Dim MinMemory As UInt64 = 0
        Dim StartupMemory As UInt64 = 0
        Dim reconfigurationStatus As Boolean = Nothing
        Dim strHostName As String = String.Empty
        Dim intVersion As UInt32 = Nothing
        Dim ClusteringService As UInt32 = Nothing
        Dim lstVMHardDiskInfo As New List(Of HardDiskInformation)
        Dim DemandMemory As UInt64 = 0

        Try

            If (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                strDatabaseName = ""
                ' For the Access back end, the passed database name is discarded and looked up
                ' again.
                strDatabaseName = GetDBName(HostName, "DataCollector", CurrentPath("", True))
                connectionAvailable = OpenConnection(oCmd, strDatabaseName)
                ' The "where 1=2" filter matches no rows, so the recordset holds just the table's
                ' column layout and serves only as a target for AddNew and Update. The cursor is
                ' forward-only with optimistic locking on the client side.
                recordSetAvailable = OpenRecordSet(rsObject, "select * from tblVMSummaryMonitor where 1=2", oCmd, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                connectionAvailable = OpenDBConnectionEx(oCmd, strDatabaseName)
                ' On the SQL back end, the table name is built as prefix + TaskName +
                ' "_tblVMSummaryMonitor" inside brackets, so each task writes to its own table.
                recordSetAvailable = OpenRecordsetEx(oCmd, rsObject, "select * from [" & GetSQLTablePrefixNameForMonitor("DataCollector") & TaskName & "_" & "tblVMSummaryMonitor" & "] where 1=2")
            End If

            If connectionAvailable = True Then
                If recordSetAvailable = True Then

                    strWindowsVersion = GetWindowsVersion(HostName, strUserName, strPassword)
                    ' Versions starting with "6.0" or "6.1" use the older root\virtualization
                    ' namespace; any other version, such as "6.3.9600", uses
                    ' root\virtualization\v2. IsV2Supported carries this choice into the disk
                    ' lookup.
                    If ((strWindowsVersion.StartsWith("6.0")) Or (strWindowsVersion.StartsWith("6.1"))) Then
                        IsV2Supported = False
                        scope = New ManagementScope("\\" & HostName & "\root\virtualization")
                    Else
                        IsV2Supported = True
                        scope = New ManagementScope("\\" & HostName & "\root\virtualization\v2")
                    End If

                    ' Credentials are set only when both the user name and password are non-empty
                    ' and the target is not the local machine by a case-insensitive name match. A
                    ' local connection therefore always runs as the current identity.
                    If (Not String.IsNullOrEmpty(strUserName) And Not String.IsNullOrEmpty(strPassword) And Not (HostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase))) Then
                        scope.Options.Username = strUserName
                        scope.Options.Password = strPassword
                    End If

                    scope.Connect()

                    ' If the scope does not connect, no rows are written, but the Finally block
                    ' still closes the recordset and connection.
                    If scope.IsConnected = True Then

                        For Each VMName As String In lstVM

                            ' The VMSummaryInformation calls take the VM name as the single
                            ' element of a string array, so the array is rebuilt for each VM.
                            ReDim GuestDetails(0)
                            GuestDetails(0) = VMName

                            'Get VM MaxMemory,MinMemory,StartupMemory                                                        

                            MaxMemory = 0
                            ' All per-VM figures are reset here, so a failed lookup for this VM
                            ' cannot leave the previous VM's values in its row. AssignedMemory is
                            ' not among them.
                            MinMemory = 0
                            StartupMemory = 0
                            CPUUsage = 0
                            strMemoryOverCommit = ""
                            DemandMemory = 0


                            ' Fills the three memory figures by reference, and zeroes any figure
                            ' whose counter is not selected.
                            GetVMMemoryInformation(scope, lstVMSummaryCounter, VMName, MaxMemory, MinMemory, StartupMemory)

                            'Get the CPU Usage %
                            Try

                                ' Any failure in this block is logged, and CPU and memory
                                ' figures may stay at their reset values.
                                VMSummaryInformation.GetSummaryInformation(GuestDetails, scope, "", "", "", strMemoryOverCommit, AssignedMemory, MemoryPressure, intCPUUsage, CPUUsageInMhz, CPUUsage, "")

                                ' A zero CPU value is later taken to mean "not collected", so a
                                ' true reading of 0% is also left unwritten.
                                If Not (lstVMSummaryCounter.Contains("CPU Usage %")) Then
                                    CPUUsage = 0
                                End If

                                If Not (lstVMSummaryCounter.Contains("Memory Demand (MB)")) Then
                                    DemandMemory = 0
                                    ' Exit Try jumps past the demand calculation to the code after
                                    ' End Try, so demand stays 0.
                                    Exit Try
                                Else
                                    ' Demand depends on the assigned value kept above. For
                                    ' example, "2048" and "25" give 2048 * 75 / 100 = 1536. If
                                    ' the assigned value is empty, CDbl throws, and demand stays
                                    ' 0.
                                    DemandMemory = Math.Round((CDbl(strMemoryOverCommit) * (100 - (CDbl(AssignedMemory))) / 100), 0)
                                End If

                            Catch ex As Exception
                                WriteToLogFile(ErrorLogFilePath, Err().Number, ex.Message, MODULE_NAME, "GetVMSummaryInformation", "")
                            End Try

                            ' Assigned memory is cleared only after demand has been computed from
                            ' it. Demand can therefore still be written when "Memory Demand (MB)"
                            ' is selected but "Assigned Memory (MB)" is not.
                            If Not (lstVMSummaryCounter.Contains("Assigned Memory (MB)")) Then
                                strMemoryOverCommit = ""
                            End If

                            'Get VM HardDiskInfo
                            If ((lstVMSummaryCounter.Contains("Maximum Disk Size (GB)")) Or (lstVMSummaryCounter.Contains("Current Disk Size (GB)"))) Then
                                ' The same list is reused for every VM, so it is cleared before
                                ' each fill. When neither disk counter is selected it is never
                                ' filled, and the VM gets the single-row branch below.
                                lstVMHardDiskInfo.Clear()
                                GetVMHardDiskInformation(scope, IsV2Supported, VMName, lstVMSummaryCounter, lstVMHardDiskInfo)
                            End If

                            ' With several disks, each disk row repeats the VM's CPU and memory
                            ' figures alongside that disk's name and sizes.
                            If (lstVMHardDiskInfo.Count > 0) Then

                                For Each vHardDisk As HardDiskInformation In lstVMHardDiskInfo
                                    rsObject.AddNew()
                                    rsObject("Domain Name") = DomainName
                                    rsObject("Host Name") = HostName
                                    rsObject("VM Name") = VMName

                                    ' Each optional column is set only when its value is non-zero
                                    ' or non-empty, which is how unselected or failed counters are
                                    ' left out of the row.
                                    If (CPUUsage <> 0) Then
                                        rsObject("CPU Usage %") = CPUUsage
                                    End If

                                    If (StartupMemory <> 0) Then
                                        rsObject("Start Up Memory (MB)") = StartupMemory
                                    End If

                                    If (MinMemory <> 0) Then
                                        rsObject("Minimum Memory (MB)") = MinMemory
                                    End If

                                    If (MaxMemory <> 0) Then
                                        rsObject("Maximum Memory (MB)") = MaxMemory
                                    End If

                                    If Not String.IsNullOrEmpty(strMemoryOverCommit) Then
                                        ' The assigned-memory text is parsed with the current
                                        ' culture. A value that will not parse throws, is caught
                                        ' by the outer handler, and stops the loop for the
                                        ' remaining VMs.
                                        rsObject("Assigned Memory (MB)") = Convert.ToDouble(strMemoryOverCommit)
                                    End If
                                    If (DemandMemory <> 0) Then
                                        rsObject("Memory Demand (MB)") = DemandMemory
                                    End If

                                    rsObject("Hard Disk Name") = vHardDisk.strHardDiskName

                                    If (vHardDisk.CurrentFileSize <> 0) Then
                                        rsObject("Current Disk Size (GB)") = vHardDisk.CurrentFileSize
                                    End If

                                    If (vHardDisk.MaximumFileSize <> 0) Then
                                        rsObject("Maximum Disk Size (GB)") = vHardDisk.MaximumFileSize
                                    End If

                                    ' Each row is stamped with local time at the moment it is
                                    ' written, so rows from one run can differ slightly in their
                                    ' timestamps.
                                    rsObject("Time Stamped Recorded") = DateTime.Now
                                    rsObject.Update()
                                Next

                            Else
                                ' This row has no disk columns. It is used when the disk counters
                                ' are not selected or when no disks were found.
                                rsObject.AddNew()
                                rsObject("Domain Name") = DomainName
                                rsObject("Host Name") = HostName
                                rsObject("VM Name") = VMName

                                If (CPUUsage <> 0) Then
                                    rsObject("CPU Usage %") = CPUUsage
                                End If

                                If (StartupMemory <> 0) Then
                                    rsObject("Start Up Memory (MB)") = StartupMemory
                                End If

                                If (MinMemory <> 0) Then
                                    rsObject("Minimum Memory (MB)") = MinMemory
                                End If

                                If (MaxMemory <> 0) Then
                                    rsObject("Maximum Memory (MB)") = MaxMemory
                                End If

                                If Not String.IsNullOrEmpty(strMemoryOverCommit) Then
                                    rsObject("Assigned Memory (MB)") = Convert.ToDouble(strMemoryOverCommit)
                                End If

                                If (DemandMemory <> 0) Then
                                    rsObject("Memory Demand (MB)") = DemandMemory
                                End If
                                rsObject("Time Stamped Recorded") = DateTime.Now
                                rsObject.Update()
                            End If

                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            ' A failure here ends processing of every remaining VM. Rows already saved with Update
            ' stay in the table.
            WriteToLogFile(ErrorLogFilePath, Err().Number, ex.Message, MODULE_NAME, "GetVMSummaryInformation", "")
        Finally
            ' Cleanup uses the same back-end test as the open step, so the matching close routines
            ' run even when opening failed or an exception was raised.
            If (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                CloseRecordset(rsObject, True)
            Else
                CloseRecordsetEx(rsObject)
            End If
            If (ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                CloseConnection(oCmd)
            Else
                CloseDBConnectionEx(oCmd)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds one HardDiskInformation entry per virtual disk path found for the VM, with sizes
    ''' rounded to whole gigabytes. The caller's list is filled in place. On an exception the
    ''' entries added so far remain, and the error is logged.
    ''' </summary>
    Private Sub GetVMHardDiskInformation(ByVal scope As ManagementScope, ByVal IsV2Supported As Boolean, ByVal strVMName As String, ByVal lstVMSummaryCounter As List(Of String), ByRef lstHardDiskInfo As List(Of HardDiskInformation))
        Dim lstvirtualHardDisks As List(Of String) = Nothing

        ' These three values are declared once for all disks. Each disk therefore starts with the
        ' previous disk's values unless the settings call overwrites them.
        Dim CurrentFileSize As Int64
        Dim MaximumFileSize As Int64
        Dim HardDiskName As String = ""
        Try
            If IsV2Supported = True Then

                ' The v2 namespace uses the v2 path and settings helpers. The older namespace,
                ' used in the Else branch, has its own pair of helpers with the same parameter
                ' shape.
                VMSummaryInformation.GetvirtualHardDiskPath(strVMName, scope, lstvirtualHardDisks)
                For Each strHardDisk As String In lstvirtualHardDisks
                    VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, scope, strHardDisk, HardDiskName, "", "", "", MaximumFileSize, "", CurrentFileSize)
                    If (lstVMSummaryCounter.Contains("Maximum Disk Size (GB)")) Then
                        If (MaximumFileSize <> 0) Then
                            ' Bytes are divided by 1024^3 and rounded with Math.Round's default
                            ' to-even mode. For example, 42949672960 bytes gives 40 GB, and 2.5 GB
                            ' gives 2. Anything under half a gigabyte becomes 0, and the writer
                            ' then skips that column.
                            MaximumFileSize = Math.Round((MaximumFileSize / (1024 * 1024 * 1024)), 0)
                        End If

                    Else
                        ' When the counter is not selected, the size is forced to 0 so the writer
                        ' leaves the column empty.
                        MaximumFileSize = 0
                    End If
                    If (lstVMSummaryCounter.Contains("Current Disk Size (GB)")) Then
                        If (CurrentFileSize <> 0) Then
                            CurrentFileSize = Math.Round((CurrentFileSize / (1024 * 1024 * 1024)), 0)
                        End If
                    Else
                        CurrentFileSize = 0
                    End If

                    lstHardDiskInfo.Add(New HardDiskInformation With {.strHardDiskName = HardDiskName, .CurrentFileSize = CurrentFileSize, .MaximumFileSize = MaximumFileSize})
                Next
            Else
                VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, scope, lstvirtualHardDisks)
                For Each strHardDisk As String In lstvirtualHardDisks

                    VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, scope, strHardDisk, HardDiskName, "", "", "", MaximumFileSize, "", CurrentFileSize)
                    If (lstVMSummaryCounter.Contains("Maximum Disk Size (GB)")) Then
                        If (MaximumFileSize <> 0) Then
                            ' Uses the same byte-to-gigabyte rounding as the v2 branch, for
                            ' example 1.6 GB becomes 2.
                            MaximumFileSize = Math.Round((MaximumFileSize / (1024 * 1024 * 1024)), 0)
                        End If

                    Else
                        MaximumFileSize = 0
                    End If

                    If (lstVMSummaryCounter.Contains("Current Disk Size (GB)")) Then
                        If (CurrentFileSize <> 0) Then
                            CurrentFileSize = Math.Round((CurrentFileSize / (1024 * 1024 * 1024)), 0)
                        End If
                    Else
                        CurrentFileSize = 0
                    End If
                    ' The entry stores the values after conversion, so an unselected size is kept
                    ' as 0 rather than the raw byte count.
                    lstHardDiskInfo.Add(New HardDiskInformation With {.strHardDiskName = HardDiskName, .CurrentFileSize = CurrentFileSize, .MaximumFileSize = MaximumFileSize})
                Next
            End If

        Catch ex As Exception

            WriteToLogFile(ErrorLogFilePath, Err().Number, ex.Message, MODULE_NAME, "GetVMHardDiskInformation", "")
        End Try
    End Sub

    ''' <summary>
    ''' Fetches a VM's maximum, minimum and startup memory into the caller's variables, then zeroes
    ''' any figure whose counter is not selected. If the lookup throws, the error is logged and the
    ''' variables keep whatever they held before. The caller resets them to 0 first.
    ''' </summary>
    Private Sub GetVMMemoryInformation(ByVal scope As ManagementScope, ByVal lstVMSummaryCounter As List(Of String), ByVal strVMName As String, ByRef MaxMemory As UInt64, ByRef MinMemory As UInt64, ByRef StartupMemory As UInt64)
        Dim reconfigurationStatus As Boolean = False
        Dim GuestDetails() As String = Nothing
        Dim StrdynamicMemoryEnabled As UInteger = 0
        Dim IntClusteringService As UInteger = 0
        Dim strHostName As String = String.Empty
        Try

            ReDim GuestDetails(0)
            GuestDetails(0) = strVMName

            ' The reconfiguration, dynamic memory, clustering and host name outputs are received
            ' into locals and then discarded; only the three memory figures reach the caller.
            VMSummaryInformation.GetMemoryInformation(GuestDetails, scope, MaxMemory, MinMemory, StartupMemory, reconfigurationStatus, StrdynamicMemoryEnabled, IntClusteringService, strHostName)

            ' Zeroing here lets the writer skip the column, because it stores memory figures only
            ' when they are non-zero.
            If Not lstVMSummaryCounter.Contains("Start Up Memory (MB)") Then
                StartupMemory = 0
            End If

            If Not lstVMSummaryCounter.Contains("Minimum Memory (MB)") Then
                MinMemory = 0
            End If

            If Not lstVMSummaryCounter.Contains("Maximum Memory (MB)") Then
                MaxMemory = 0
            End If

        Catch ex As Exception
            WriteToLogFile(ErrorLogFilePath, Err().Number, ex.Message, MODULE_NAME, "GetVMMemoryInformation", "")
        End Try
    End Sub

#End Region

End Class
