' Gathers the memory settings of every snapshot of every virtual machine on one Hyper-V host and
' appends them as rows to the snapshot memory table of the backend database. The host is first
' pinged and checked, then a WMI scope is chosen by Windows version, and the VM names come from
' GetVMState. An empty recordset opened on the target table receives one row per snapshot, or one
' blank row for a VM with no snapshot array. The progress dialog advances once per VM, and the
' recordset and connection are closed in the Finally block on every exit path.
Imports System.Management
Imports System.Data.OleDb
Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Common

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase


    ''' <summary>
    ''' Reads host, domain and credentials from the class fields mstrHostName, mstrDomainName,
    ''' mstrUserName and mstrPassword, and uses objProcessingDlg, mstrTabName and TimeStamp from the
    ''' same instance; the caller supplies only the ADO connection string.
    ''' </summary>
    Private Sub GetSnapshotsMemoryReportForHost(ByVal BackEndDatabaseADOConnectionString As String)
        Dim intSnapshotCount As Integer = 0
        Dim intVMCount As Integer = 0
        Dim lngPinged As Long = 0

        Dim objRecordSet As Object = Nothing
        Dim objConnection As Object = Nothing

        Dim blnConnectionOpen As Boolean = False
        Dim blnRecordsetOpen As Boolean = False
        Dim blnUseWMI2 As Boolean = False

        Dim mstrVMStartupMemory As String = Nothing
        Dim blnMemoryDynamic As Boolean
        Dim lngVMMinMemory As UInt64 = Nothing
        Dim lngVMMaxMemory As UInt64 = Nothing
        Dim lngVMStartupMemory As UInt64 = Nothing

        Dim intVMMemoryWeight As UInt32 = Nothing
        Dim intVMMemoryBuffer As UInt32 = Nothing

        Dim strMemoryUnits = String.Empty


        Dim mstrVMName As String = String.Empty
        Dim mstrSnapshotName As String = String.Empty
        Dim mstrFullyQualifiedHostName As String = String.Empty
        Dim arrSnapshots As System.Management.ManagementBaseObject() = Nothing
        Dim mstrWindowsVersion As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim dicVMList As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Try
            Dim objMgmtScope As ManagementScope = Nothing
            Dim objMgmtPath As ManagementPath = Nothing
            Dim strMachineName As String
            Dim strDomainName As String

            'Connect to the System
            strMachineName = mstrHostName
            strDomainName = mstrDomainName

            ' Assigning Nothing to a Long gives 0.
            lngPinged = Nothing
            ' Only a failed ping logs and exits here; if the host check fails or the scope does
            ' not connect, execution goes on with an empty VM list, so the database is opened but
            ' no rows are written.
            If IsHostPinging(strMachineName, lngPinged) Then
                If IsHostingComputerSystem(strMachineName, mstrUserName, mstrPassword, strDomainName) Then
                    'Connect to Virtualization Scope 
                    mstrWindowsVersion = GetWindowsVersion(strMachineName, mstrUserName, mstrPassword)

                    ' The version string is matched by prefix: "6.1.7601" selects
                    ' root\virtualization, while "6.3.9600" or any other value selects
                    ' root\virtualization\v2.
                    If (mstrWindowsVersion.StartsWith("6.0") Or mstrWindowsVersion.StartsWith("6.1")) Then
                        'Set Object Mgmt Scope
                        blnUseWMI2 = False
                        objMgmtScope = New ManagementScope("\\" & strMachineName & "\root\virtualization")
                    Else
                        'Set Object Mgmt Scope
                        blnUseWMI2 = True
                        objMgmtScope = New ManagementScope("\\" & strMachineName & "\root\virtualization\v2")
                    End If
                    ' Credentials are set only when both user name and password are non-empty and
                    ' the target is not the local machine, because WMI rejects explicit
                    ' credentials on local connections.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strMachineName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objMgmtScope.Options.Username = mstrUserName
                        objMgmtScope.Options.Password = mstrPassword
                    End If

                    objMgmtScope.Connect()
                    If objMgmtScope.IsConnected Then
                        ' The dictionary keys are used as VM names; a Nothing or empty result is
                        ' logged and the method exits before any database work.
                        dicVMList = GetVMState(strMachineName, mstrUserName, mstrPassword, mstrWindowsVersion, "", Nothing)
                        If dicVMList IsNot Nothing AndAlso dicVMList.Count > 0 Then
                            intVMCount = dicVMList.Count
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strMachineName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForHost")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strMachineName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForHost")
                Exit Sub
            End If

            '--------------------------------------------------
            objProcessingDlg.SetMaxProgressBarValue(intVMCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrHostName) & "...")
            objProcessingDlg.SetProgress(intSnapshotCount, intVMCount)

            'Open Database
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.enumBackendDatabase.MSAccess Then
                blnConnectionOpen = OpenConnection(objConnection, BackEndDatabaseADOConnectionString)
                blnRecordsetOpen = OpenRecordSet(objRecordSet, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpen = OpenDBConnectionEx(objConnection, BackEndDatabaseADOConnectionString)
                blnRecordsetOpen = OpenRecordsetEx(objConnection, objRecordSet, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2")
            End If


            ' If the connection fails to open, this block is skipped and nothing is written.
            If blnConnectionOpen Then
                If blnRecordsetOpen Then
                    Try
                        '-----------------------------------------------------
                        'Get Collection
                        For Each VMList As KeyValuePair(Of String, String) In dicVMList
                            ' GetInputState is nonzero only when mouse or keyboard input is waiting,
                            ' so DoEvents runs only then. This check happens once per VM.
                            If GetInputState() <> 0 Then
                                Application.DoEvents()
                            End If
                            mstrVMName = VMList.Key
                            ' An entry whose key equals the host name, compared
                            ' case-insensitively, gets no row but is still counted in the progress
                            ' below.
                            If Not String.Equals(mstrVMName, strMachineName, StringComparison.InvariantCultureIgnoreCase) Then
                                ' Reset for each VM so a previous VM's snapshots are not reused
                                ' when the lookup throws before filling the array; in that case
                                ' the VM falls through to the blank-row branch.
                                arrSnapshots = Nothing
                                mstrSnapshotName = ""
                                Try
                                    VMSummaryInformation.GetSnapshotsInformation(mstrVMName, objMgmtScope, arrSnapshots)
                                Catch exAcc As System.Exception
                                    WriteToLog(Err.Number, exAcc.Message & " Collecting data for " & mstrVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForHost")
                                End Try
                                If Not IsNothing(arrSnapshots) Then
                                    ' These values are reset once per VM, not per snapshot, so
                                    ' every snapshot of a VM starts from what the lookup left for
                                    ' the snapshot before it.
                                    lngVMMaxMemory = 0
                                    lngVMMinMemory = 0
                                    lngVMStartupMemory = 0
                                    blnMemoryDynamic = False
                                    intVMMemoryBuffer = 0
                                    intVMMemoryWeight = 0
                                    strMemoryUnits = ""

                                    For Each objSnap As System.Management.ManagementBaseObject In arrSnapshots

                                        mstrVMStartupMemory = ""
                                        ' The snapshot's ElementName is the key passed to the
                                        ' memory lookup. A snapshot whose lookup fails is logged
                                        ' and gets no row.
                                        mstrVMStartupMemory = CStr(objSnap("ElementName"))
                                        Try
                                            Call VMSummaryInformation.GetSnapshotMemoryInformation(mstrVMStartupMemory, objMgmtScope, lngVMMaxMemory, lngVMMinMemory, lngVMStartupMemory, blnMemoryDynamic, intVMMemoryBuffer, intVMMemoryWeight, strMemoryUnits)
                                        Catch exMem As System.Exception
                                            WriteToLog(Err.Number, exMem.Message & " Collecting data for " & mstrVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForHost")
                                            Continue For
                                        End Try
                                        ' A row is added only after the memory lookup succeeds, so
                                        ' each stored row has a complete set of values.
                                        objRecordSet.AddNew()
                                        objRecordSet("DomainName") = strDomainName
                                        objRecordSet("Host Name") = strMachineName
                                        objRecordSet("VM Name") = mstrVMName
                                        objRecordSet("Snapshot Name") = objSnap("ElementName")

                                        ' "byte * 2^20" is the WMI programmatic unit for
                                        ' megabytes. For example, 2048 with that unit is stored as
                                        ' "2048 MB", and any other unit string is kept as
                                        ' returned.
                                        If String.Equals(strMemoryUnits, "byte * 2^20", StringComparison.InvariantCultureIgnoreCase) Then
                                            strMemoryUnits = "MB"
                                        End If

                                        objRecordSet("Startup Memory") = lngVMStartupMemory.ToString & " " & strMemoryUnits
                                        ' Stored as the text "True" or "False".
                                        objRecordSet("Dynamic Memory Enabled") = blnMemoryDynamic.ToString
                                        objRecordSet("Minimum Memory") = lngVMMinMemory.ToString & " " & strMemoryUnits
                                        objRecordSet("Maximum Memory") = lngVMMaxMemory.ToString & " " & strMemoryUnits
                                        objRecordSet("Memory Buffer") = intVMMemoryBuffer.ToString
                                        objRecordSet("Memory Weight") = intVMMemoryWeight.ToString
                                        ' Each row records the local time at which it is written,
                                        ' so rows of one run can differ slightly.
                                        objRecordSet("Status Recorded as on") = DateTime.Now
                                        objRecordSet.Update()
                                    Next
                                Else
                                    ' A VM without a snapshot array still gets one row, with empty
                                    ' memory fields, so it appears in the report.
                                    objRecordSet.AddNew()
                                    objRecordSet("DomainName") = strDomainName
                                    objRecordSet("Host Name") = strMachineName
                                    objRecordSet("VM Name") = mstrVMName
                                    objRecordSet("Snapshot Name") = ""
                                    objRecordSet("Startup Memory") = ""
                                    objRecordSet("Dynamic Memory Enabled") = ""
                                    objRecordSet("Minimum Memory") = ""
                                    objRecordSet("Maximum Memory") = ""
                                    objRecordSet("Memory Buffer") = ""
                                    objRecordSet("Memory Weight") = ""
                                    objRecordSet("Status Recorded as on") = DateTime.Now
                                    objRecordSet.Update()
                                End If
                            End If
                            ' Runs for every dictionary entry, skipped ones included, so the
                            ' progress ends at intVMCount.
                            intSnapshotCount = intSnapshotCount + 1
                            objProcessingDlg.SetProgress(intSnapshotCount, intVMCount)
                        Next
                    Catch ex As System.Exception
                        ' An exception here abandons the remaining VMs, but rows already updated
                        ' stay in the table and the recordset is still closed below.
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForHost")
                    End Try
                    'Close the Opened RecordSet
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.enumBackendDatabase.MSAccess Then
                        CloseRecordset(objRecordSet, True)
                    Else
                        CloseRecordsetEx(objRecordSet)
                    End If
                End If
                'Close Database
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.enumBackendDatabase.MSAccess Then
                    CloseConnection(objConnection)
                Else
                    CloseDBConnectionEx(objConnection)
                End If
            End If


        Catch exp As System.Exception
            ' This handler catches errors from the ping, version lookup, WMI connection and
            ' database opening; the method logs them and returns without rethrowing.
            WriteToLog(Err.Number, exp.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForHost")
        Finally
            ' Finally also runs after the Exit Sub calls above, when the recordset and connection
            ' are still Nothing, so the close helpers receive unopened objects on those paths.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.enumBackendDatabase.MSAccess Then
                CloseRecordset(objRecordSet, True)
            Else
                CloseRecordsetEx(objRecordSet)
            End If

            'Close Database
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.enumBackendDatabase.MSAccess Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If

        End Try

    End Sub

End Class
