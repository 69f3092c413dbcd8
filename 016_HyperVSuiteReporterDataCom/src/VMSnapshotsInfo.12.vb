' Collects, for one Hyper-V host, the access rules on each virtual machine's snapshot folder and
' stores them in the timestamped tblSnapshotsACLInfo table. The host is pinged and checked first,
' and the Windows version picks the WMI virtualization namespace. The VM state list from that
' namespace then drives both the progress dialog and the main loop. For each VM, every snapshot
' returned has its folder's ACL read over the host's administrative share, and one row is written
' per access rule. A VM whose snapshot query yields Nothing gets a single blank row instead, and
' the recordset and connection are closed in the Finally block on every exit.
Imports System.Exception
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading
Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports HyperVCommonUtilities
Imports System.Management

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' strFileName is handed to the open-connection call for the chosen backend; the method reports
    ''' nothing to its caller and logs all failures through mGlob.WriteToLog.
    ''' </summary>
    Private Sub GetSnapshotsACLReportForHost(ByVal strFileName As String)
        ' Records which namespace was bound, so that the matching snapshot-root lookup is used
        ' later in the loop.
        Dim v2Class As Boolean
        Dim intLoop As Integer
        Dim intCount As Integer
        Dim objProgress As Object = Nothing
        Dim objValue As Object = Nothing
        Dim blnRetValue As Boolean = False

        Dim objoriginalValue As Object = Nothing
        Dim blnOpenRecordSet As Boolean = False
        Dim objScope As ManagementScope = Nothing
        Dim objPath As ManagementPath = Nothing
        Dim strChildVMKey As String
        Dim objVMList As Dictionary(Of String, LoggedOnUsersDetails)

        Dim strSnapShotPath As String = String.Empty
        Dim strPermission As String = String.Empty
        Dim strAccessType As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim strDomainName As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim strWindowsVersion As String = String.Empty
        Dim strIsInherited As String = String.Empty
        Dim retSessionValue As Integer = 0
        ' Replaced by the result of GetVMState; its keys are VM names and its values are the state
        ' text written to the State column.
        Dim objVMStateList As Dictionary(Of String, String) = New Dictionary(Of String, String)

        strChildVMKey = String.Empty

        Dim objFSO As DirectoryInfo
        Dim objACL As DirectorySecurity
        Dim colACL As AuthorizationRuleCollection

        Try
            strHostName = mstrHostName
            strDomainName = mstrDomainName

            Dim ULongBytesTransferred As Long = 0

            ' When the host does not answer, the failure is logged and the method exits before any
            ' database work, so no rows are written for it.
            If HostUtilities.IsHostPinging(strHostName, ULongBytesTransferred) = True Then
                If HostUtilities.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True Then

                    strWindowsVersion = HostUtilities.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    'Windows 2008 or 2008 R2
                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                        ' Version strings starting with "6.0" or "6.1" use root\virtualization;
                        ' any other value, for example "6.2" or "10.0", falls through to
                        ' root\virtualization\v2.
                        objScope = New Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                        v2Class = False
                    Else
                        'Windows 2012
                        objScope = New Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        v2Class = True
                    End If

                    ' Credentials are set only when both user name and password are present and
                    ' the target is not the local machine, since WMI does not accept explicit
                    ' credentials for local connections.
                    If (Not String.IsNullOrEmpty(mstrUserName)) And (Not String.IsNullOrEmpty(mstrPassword)) And (Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If

                    ' Connect throws on failure; the outer Catch logs it, and Finally still runs
                    ' the close calls.
                    objScope.Connect()

                    'Bind with ROOT\Virtualization
                    If objScope.IsConnected Then
                        objVMStateList = HostUtilities.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                        ' A null or empty VM list ends the method here, after logging, so no
                        ' placeholder rows are written for a host without VMs.
                        If Not (objVMStateList Is Nothing) AndAlso objVMStateList.Count > 0 Then
                            intCount = objVMStateList.Count
                        Else
                            mGlob.WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForHost")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                mGlob.WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForHost")
                Exit Sub
            End If

            ' The progress bar maximum is the VM count, and intLoop starts at 0 and advances once
            ' per dictionary entry.
            objProcessingDlg.SetMaxProgressBarValue(intCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrHostName) & "...")
            objProcessingDlg.SetProgress(intLoop, intCount)
            ' The "where 1=2" filter returns no rows, so the recordset only supplies the table's
            ' column layout for AddNew. The Access path passes explicit forward-only, optimistic,
            ' client-side cursor options.
            If ADConnectionManager.BackEndDatabase = DBName.MSAccess Then
                blnRetValue = OpenConnection(objProgress, strFileName)
                blnOpenRecordSet = OpenRecordSet(objValue, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsACLInfo where 1=2", objProgress, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnRetValue = OpenDBConnectionEx(objProgress, strFileName)
                blnOpenRecordSet = OpenRecordsetEx(objProgress, objValue, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsACLInfo where 1=2")
            End If

            If blnRetValue Then
                If blnOpenRecordSet Then
                    Try

                        objVMList = Nothing

                        ' Each entry gives the VM name (Key) and its state text (Value), and both
                        ' are copied into every row written for that VM.
                        For Each objVMState In objVMStateList
                            ' DoEvents runs only when input is pending, keeping the dialog
                            ' responsive. This happens once per VM.
                            If NativeMethods.GetInputState() <> 0 Then
                                Application.DoEvents()
                            End If
                            strChildVMKey = objVMState.Key
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, strChildVMKey))

                            ' An entry whose name matches the host name writes no rows, but it
                            ' still advances the progress count below.
                            If Not String.Equals(strChildVMKey, strHostName, StringComparison.InvariantCultureIgnoreCase) Then

                                Dim colSnapshots As ManagementBaseObject() = Nothing
                                ' Per-VM fields are cleared so that values from the previous VM
                                ' cannot leak into this VM's rows.
                                strSnapShotPath = ""
                                strPermission = String.Empty
                                strAccessType = String.Empty
                                strUserName = String.Empty
                                strIsInherited = String.Empty
                                ' If the snapshot query throws, the error is logged, colSnapshots
                                ' stays Nothing, and the VM falls through to the blank-row branch.
                                Try
                                    VMSummaryInformation.GetSnapshotsInformation(strChildVMKey, objScope, colSnapshots)
                                Catch exp As Exception
                                    mGlob.WriteToLog(Err.Number, "" & exp.Message & " Collecting data for " & strChildVMKey, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                End Try
                                If Not IsNothing(colSnapshots) Then
                                    ' The snapshot root is looked up from the VM name and scope
                                    ' only, not from the snapshot. Each snapshot of a VM therefore
                                    ' repeats the same folder's rules, with only Snapshot Name
                                    ' differing between rows.
                                    For Each objSnapshot As ManagementBaseObject In colSnapshots

                                        'Get Snapshot path
                                        If v2Class Then
                                            VMSummaryInformation.GetVMSnapshotRootForV2(strChildVMKey, objScope, strSnapShotPath)
                                        Else
                                            VMSummaryInformation.GetVMSnapshotRoot(strChildVMKey, objScope, strSnapShotPath)
                                        End If

                                        'Collect the ACL's
                                        'Connect to the remote machine
                                        retSessionValue = 0
                                        ' Opens a session to the host with the stored credentials
                                        ' before the share path is read; retSessionValue is not
                                        ' inspected afterwards.
                                        Utilities.EstablishSession(strHostName, mstrUserName, mstrPassword, retSessionValue, 0)
                                        If Not String.IsNullOrWhiteSpace(strSnapShotPath) Then
                                            Dim strPath As String = strSnapShotPath
                                            ' Every colon becomes a dollar sign to form the
                                            ' administrative-share path. For example,
                                            ' "D:\VMs\Snaps" on host HV01 becomes
                                            ' "\\HV01\D$\VMs\Snaps".
                                            strPath = "\\" & strHostName & "\" & strPath.Replace(":", "$")

                                            ' A missing folder or denied access is logged for this
                                            ' snapshot only, and the loop continues with the next
                                            ' snapshot.
                                            Try
                                            objFSO = New System.IO.DirectoryInfo(strPath)
                                            objACL = objFSO.GetAccessControl()
                                            ' Both explicit and inherited rules are requested,
                                            ' with identities as SIDs. GetPathPermissions then
                                            ' turns each rule into the permission, access type,
                                            ' user and inheritance text.
                                            colACL = objACL.GetAccessRules(True, True, GetType(SecurityIdentifier))

                                            For Each objRule As FileSystemAccessRule In colACL
                                                'Permission, access type, IsIntherited info, etc.
                                                HostUtilities.GetPathPermissions(strHostName, objRule, strPermission, strAccessType, strUserName, strIsInherited)

                                                ' One row is written per access rule. ElementName is
                                                ' the snapshot's display name from WMI, and each row
                                                ' gets its own DateTime.Now stamp.
                                                objValue.AddNew()
                                                objValue("DomainName") = strDomainName
                                                objValue("Host Name") = strHostName
                                                objValue("VM Name") = strChildVMKey
                                                objValue("State") = objVMState.Value
                                                objValue("Snapshot Name") = objSnapshot("ElementName")
                                                objValue("Snapshot Path") = strSnapShotPath
                                                objValue("Permission") = strPermission
                                                objValue("Access Type") = strAccessType
                                                objValue("User Name") = strUserName
                                                objValue("Is Inherited") = strIsInherited
                                                objValue("Status Recorded as on") = DateTime.Now
                                                objValue.Update()

                                            Next
                                            Catch expAcl As Exception
                                                mGlob.WriteToLog(Err.Number, "" & expAcl.Message & " Collecting data for " & strChildVMKey, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForHost")
                                            End Try
                                        End If
                                    Next
                                Else
                                    ' This branch runs only when colSnapshots is Nothing. It
                                    ' writes one row with blank snapshot fields so the VM still
                                    ' appears; a non-null but empty array writes no rows at all.
                                    objValue.AddNew()
                                    objValue("DomainName") = strDomainName
                                    objValue("Host Name") = strHostName
                                    objValue("VM Name") = strChildVMKey
                                    objValue("State") = objVMState.Value
                                    objValue("Snapshot Name") = ""
                                    objValue("Snapshot Path") = ""
                                    objValue("Permission") = ""
                                    objValue("Access Type") = ""
                                    objValue("User Name") = ""
                                    objValue("Is Inherited") = ""
                                    objValue("Status Recorded as on") = DateTime.Now
                                    objValue.Update()
                                End If
                            End If
                            ' Progress advances for every entry, including the skipped host entry,
                            ' so the bar reaches intCount.
                            intLoop += 1
                            objProcessingDlg.SetProgress(intLoop, intCount)
                        Next

                    Catch exp_all As Exception
                        ' An exception here ends the loop for all remaining VMs, but the recordset
                        ' is still closed by the calls that follow.
                        mGlob.WriteToLog(Err.Number, exp_all.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForHost")
                    End Try
                    ' The close call must match the backend that opened the recordset: Access uses
                    ' CloseRecordset, any other backend uses CloseRecordsetEx.
                    If ADConnectionManager.BackEndDatabase = DBName.MSAccess Then
                        Call CloseRecordset(objValue, True)
                    Else
                        Call CloseRecordsetEx(objValue)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DBName.MSAccess Then
                    CloseConnection(objProgress)
                Else
                    CloseDBConnectionEx(objProgress)
                End If
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForHost")
        Finally
            ' Runs on every exit, including the early Exit Sub paths and exceptions, using the
            ' same backend switch as the open calls.
            If ADConnectionManager.BackEndDatabase = DBName.MSAccess Then
                Call CloseRecordset(objValue, True)
            Else
                Call CloseRecordsetEx(objValue)
            End If
            If ADConnectionManager.BackEndDatabase = DBName.MSAccess Then
                CloseConnection(objProgress)
            Else
                CloseDBConnectionEx(objProgress)
            End If
        End Try
    End Sub
End Class
