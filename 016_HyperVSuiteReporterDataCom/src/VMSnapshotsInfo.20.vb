Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports System.Management
Imports System.Windows.Forms
Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

#Region "Objects Declaration"
#End Region

#Region "Methods for Snapshot Memory "

    ''' <summary>
    ''' Writes the memory settings of every snapshot of mstrVMName into tblSnapshotMemoryInfo, using
    ''' the "Snapshots" prefix for TimeStamp. Errors are logged and not raised, so callers see a
    ''' failure only in the log.
    ''' </summary>
    Private Sub GetSnapshotsMemoryReportForVM(strTableName As String)
        '------------------------------------------------------------------------------------------
        'Purpose:   Retrieves Snapshot Memory Information for VM.
        '
        'Inputs:    strTableName.
        '
        'Returns:   Nothing.
        '
        '------------------------------------------------------------------------------------------
        Dim blnDatabaseOpen As Boolean
        Dim blnRecordsetOpen As Boolean
        Dim objConnection = Nothing
        Dim objRecordset = Nothing
        Dim objRS_VM = Nothing
        Dim intProcessing As Integer = 0
        Dim intProgressed As Integer = 0
        Dim ChkUnsupportedVersion As Boolean = False
        Dim dicVMList As New Dictionary(Of String, String)
        Dim strVMName As String = String.Empty
        Dim strChildVMName As String = String.Empty
        Dim strUnitAllocationWeight As String = String.Empty
        Dim ulngReservation As ULong = 0
        Dim ulngMemory As ULong = 0
        Dim ulngMaximum As ULong = 0
        Dim uintPriority As UInteger = 0
        Dim strSpecifUnitAllocationWeight As String = String.Empty
        Dim ulngBufferMemory As UInteger = 0
        Dim strPowerState As String = String.Empty
        Dim strBuildNumber As String = String.Empty
        Dim scopeVirtualization As ManagementScope = Nothing
        Dim pathVirtualization As System.Management.ManagementPath

        Try
            scopeVirtualization = Nothing
            pathVirtualization = Nothing
            Dim strHostName As String = mstrHostName
            Dim strDomainName As String = mstrDomainName
            Dim strVMName_HV As String = mstrVMName
            Dim lngPingTime As Long = 0
            'Ping Host before collecting
            If (IsHostPinging(strHostName, lngPingTime)) Then
                'Load WMI's for Computer System.
                If (IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName)) Then
                    strBuildNumber = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' Builds 6.0 and 6.1 use the root\virtualization namespace; any other build
                    ' string, including an empty one, uses root\virtualization\v2.
                    If strBuildNumber.StartsWith("6.0") Or strBuildNumber.StartsWith("6.1") Then
                        scopeVirtualization = New ManagementScope("\\" & strHostName _
                        & "\root\virtualization")
                        ChkUnsupportedVersion = False
                    Else
                        scopeVirtualization = New ManagementScope("\\" & strHostName _
                         & "\root\virtualization\v2")
                        ChkUnsupportedVersion = True
                    End If
                    ' Credentials are set only for a remote host with both user name and password
                    ' given, because WMI rejects explicit credentials on a local connection. The
                    ' host name is compared with the machine name ignoring case.
                    If (Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword)) And (Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        'If the Host is other than the Local Host,Set the Username and Password
                        scopeVirtualization.Options.Username = mstrUserName
                        scopeVirtualization.Options.Password = mstrPassword
                    End If

                    scopeVirtualization.Connect()

                    ' If the connection fails, intProcessing stays 0 and the database steps below
                    ' still run.
                    If (scopeVirtualization.IsConnected) Then

                        ' The list only checks that the host reports at least one VM; the VM
                        ' processed is always mstrVMName, so the progress total is 1.
                        dicVMList = GetVMState(strHostName, mstrUserName, mstrPassword, strBuildNumber, "", Nothing)
                        If dicVMList IsNot Nothing AndAlso dicVMList.Count > 0 Then
                            intProcessing = 1
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
                            ' Finally still runs after this exit and calls the close routines.
                            Exit Sub
                        End If
                    End If
                Else
                    WriteToLog(Err.Number, "Not a hosting computer system -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
                    Exit Sub
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
                ' Finally still runs after this exit and calls the close routines.
                Exit Sub
            End If

            ' The maximum is 0 when the connection failed without leaving the
            ' method.
            objProcessingDlg.SetMaxProgressBarValue(intProcessing)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(intProgressed, intProcessing)

            If (ADConnectionManager.BackEndDatabase = DBType.MSACCESS) Then
                'Open connection to database
                blnDatabaseOpen = OpenConnection(objConnection, strTableName)
                'Open recordset
                blnRecordsetOpen = OpenRecordSet(objRecordset, _
                       "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2", _
                        objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnDatabaseOpen = OpenDBConnectionEx(objConnection, strTableName)
                blnRecordsetOpen = OpenRecordsetEx(objConnection, objRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2")
            End If

            If blnDatabaseOpen = True Then
                If blnRecordsetOpen = True Then
                    Try

                        ' GetInputState is nonzero only when mouse or keyboard input is waiting,
                        ' so DoEvents runs only when the dialog has input to handle, such as a
                        ' cancel.
                        If GetInputState() <> 0 Then
                            Application.DoEvents()
                        End If

                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, mstrVMName))
                        strVMName = mstrVMName
                        ' A VM named like its host, ignoring case, or a canceled collection writes
                        ' no row, yet progress still advances below.
                        If Not (String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase)) And Not mblnReportCollectionCanceled Then
                            Dim objSnapshotCollection As ManagementBaseObject() = Nothing
                            strPowerState = ""
                            ' A failed query is only logged; the collection stays Nothing and the
                            ' blank row below is written.
                            Try
                                HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, scopeVirtualization, objSnapshotCollection)
                            Catch ex As Exception
                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
                            End Try
                            ' Nothing gives one blank row; an empty array gives no row at all.
                            If Not IsNothing(objSnapshotCollection) Then
                                Dim strSnapshotName As String
                                ' These are reset once before the loop, not for each snapshot.
                                ulngMaximum = 0
                                ulngReservation = 0
                                ulngMemory = 0
                                uintPriority = 0
                                Dim blnDynaMicMemory As Boolean = False
                                ulngBufferMemory = 0
                                strUnitAllocationWeight = ""
                                For Each objSS In objSnapshotCollection
                                    strSnapshotName = ""
                                    ' The ElementName is the key used to look up this snapshot's
                                    ' memory settings. A snapshot whose lookup fails is logged and
                                    ' gets no row.
                                    strSnapshotName = CType(objSS("ElementName"), String)
                                    Try
                                        HyperVCommonUtilities.VMSummaryInformation.GetSnapshotMemoryInformation(strSnapshotName, scopeVirtualization, ulngMaximum, ulngReservation, ulngMemory, blnDynaMicMemory, ulngBufferMemory, uintPriority, strUnitAllocationWeight)
                                    Catch exMem As Exception
                                        WriteToLog(Err.Number, exMem.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
                                        Continue For
                                    End Try
                                    'AddNew must occur before setting values!
                                    objRecordset.AddNew()
                                    objRecordset("DomainName") = strDomainName
                                    objRecordset("Host Name") = strHostName
                                    objRecordset("VM Name") = strVMName
                                    objRecordset("Snapshot Name") = objSS("ElementName")
                                    ' WMI gives the allocation unit as "byte * 2^20", so 2048 in
                                    ' that unit is stored as "2048 MB". Any other unit string is
                                    ' stored as received.
                                    If String.Equals(strUnitAllocationWeight, "byte * 2^20", StringComparison.InvariantCultureIgnoreCase) Then
                                        strUnitAllocationWeight = "MB"
                                    End If
                                    objRecordset("Startup Memory") = ulngMemory.ToString & " " & strUnitAllocationWeight
                                    ' Stored as the text "True" or "False".
                                    objRecordset("Dynamic Memory Enabled") = blnDynaMicMemory.ToString
                                    objRecordset("Minimum Memory") = ulngReservation.ToString & " " & strUnitAllocationWeight
                                    objRecordset("Maximum Memory") = ulngMaximum.ToString & " " & strUnitAllocationWeight
                                    objRecordset("Memory Buffer") = ulngBufferMemory.ToString
                                    ' The weight is stored with no unit appended.
                                    objRecordset("Memory Weight") = uintPriority.ToString
                                    ' Local time, not UTC.
                                    objRecordset("Status Recorded as on") = DateTime.Now
                                    objRecordset.Update()
                                Next
                            Else
                                ' If snapshot not available, insert a blank row for the VM in the snapshots info table. This row will then be skipped by the report code.
                                objRecordset.AddNew()
                                objRecordset("DomainName") = strDomainName
                                objRecordset("Host Name") = strHostName
                                objRecordset("VM Name") = strVMName
                                objRecordset("Snapshot Name") = ""
                                objRecordset("Startup Memory") = ""
                                objRecordset("Dynamic Memory Enabled") = ""
                                objRecordset("Minimum Memory") = ""
                                objRecordset("Maximum Memory") = ""
                                objRecordset("Memory Buffer") = ""
                                objRecordset("Memory Weight") = ""
                                objRecordset("Status Recorded as on") = DateTime.Now
                                objRecordset.Update()
                            End If
                        End If
                        ' Reached only when nothing above threw; an exception skips this progress
                        ' update.
                        intProgressed = intProgressed + 1
                        objProcessingDlg.SetProgress(intProgressed, intProcessing)
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
                    End Try
                    ' The same closes run again in Finally, which also runs after the Exit Sub
                    ' below.
                    If ADConnectionManager.BackEndDatabase = DBType.MSACCESS Then
                        ' For MS_Access - db connection maintained- close recordset.
                        CloseRecordset(objRecordset, True)
                    Else
                        ' For SQL, the connection string is cached in a global variable. GetDBConnectionForServer() is called
                        ' repeatedly to open/close connections and recordsets, and clean up is only done for the last request to close it.
                        ' The value of mlngRecordCount must be zero only when it is the last request. This is set in this function.
                        CloseRecordsetEx(objRecordset)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DBType.MSACCESS Then
                    ' For MS_Access - db connection maintained- close connection.
                    CloseConnection(objConnection)
                Else
                    ' For SQL, the connection string is cached in a global variable. GetDBConnectionForServer() is called
                    ' repeatedly to open/close connections and recordsets, and clean up is only done for the last request to close it.
                    ' The value of mlngRecordCount must be zero only when it is the last request. This is set in this function.
                    CloseDBConnectionEx(objConnection)
                End If
            End If
            ' Leaving here still runs Finally, so the recordset and connection close routines are
            ' called a second time.
            Exit Sub
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReportForVM")
        Finally
            If ADConnectionManager.BackEndDatabase = DBType.MSACCESS Then
                ' For MS_Access - db connection maintained- close recordset.
                CloseRecordset(objRecordset, True)
            Else
                ' For SQL, the connection string is cached in a global variable. GetDBConnectionForServer() is called
                ' repeatedly to open/close connections and recordsets, and clean up is only done for the last request to close it.
                ' The value of mlngRecordCount must be zero only when it is the last request. This is set in this function.
                CloseRecordsetEx(objRecordset)
            End If

            If ADConnectionManager.BackEndDatabase = DBType.MSACCESS Then
                ' For MS_Access - db connection is maintained in this class for all usage.
                CloseConnection(objConnection)
            Else
                ' For SQL, the connection string is cached in a global variable. GetDBConnectionForServer() is called
                ' repeatedly to open/close connections and recordsets, and clean up is only done for the last request to close it.
                ' The value of mlngRecordCount must be zero only when it is the last request. This is set in this function.
                CloseDBConnectionEx(objConnection)
            End If
        End Try
    End Sub

#End Region

End Class
