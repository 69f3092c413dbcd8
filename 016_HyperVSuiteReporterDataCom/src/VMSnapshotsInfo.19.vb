' Collects the access-control entries on one virtual machine's snapshot folder on a Hyper-V host
' and stores each entry as a row in the snapshots ACL table. The host must first answer a ping and
' be recognised as a virtualization host. Its Windows version then chooses the older
' root\virtualization WMI namespace or the v2 namespace. The connected scope serves the VM state,
' snapshot list and snapshot root lookups. Rows are appended through a recordset opened with an
' always-false filter, using either the Access helpers or the other backend's helpers, and the
' recordset and connection are closed again in the Finally block.
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Runtime
Imports System.Data
Imports System.Data.OleDb
Imports System.Management
Imports System.IO
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Threading
Imports CommonUtilities

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' Host, domain and VM come from the instance fields and strConString opens the report
    ''' database. Each failed host check logs a message and returns before any database work is
    ''' started, though the Finally block still runs.
    ''' </summary>
    Private Sub GetSnapshotsACLReportForVM(ByVal strConString As String)
        Dim blnConnectionOpened, msAccessRs As Boolean
        Dim varDBCon, varRs, varVMSSSumRobustExRs As Object
        Dim ii, rcdCnt As Integer
        Dim blnVersion2012 As Boolean
        Dim strDomainName As String
        Dim strHostName As String
        Dim strVMName As String
        Dim dicVMTypes As New Dictionary(Of String, String)
        Dim strProcessedVM As String
        Dim strPermission As String
        Dim strAccessType As String
        Dim strUserName As String
        Dim strIsInherited As String
        strProcessedVM = String.Empty
        Dim strSnapshotPathRoot As String
        strSnapshotPathRoot = String.Empty
        strPermission = String.Empty
        strAccessType = String.Empty
        strUserName = String.Empty
        strIsInherited = String.Empty
        Dim objScope As ManagementScope = Nothing
        Dim objPath As ManagementPath = Nothing
        Dim strHostVirtualizationVersion As String = ""
        Try
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            strVMName = mstrVMName
            Dim lngBytesReceived As Long = 0
            ' The checks run in a fixed order: reachability, then hosting role, then version. Only
            ' a host that passes all three gets a WMI scope.
            If ProhostInfo.IsHostPinging(strHostName, lngBytesReceived) Then
                If ProhostInfo.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True Then
                    strHostVirtualizationVersion = ProhostInfo.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' A version such as "6.1.7601" selects the older namespace and leaves
                    ' blnVersion2012 False. "6.2.9200" or anything else selects v2, and the flag
                    ' later picks GetVMSnapshotRootForV2 over GetVMSnapshotRoot.
                    If strHostVirtualizationVersion.StartsWith("6.0") Or strHostVirtualizationVersion.StartsWith("6.1") Then
                        objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        blnVersion2012 = False
                    Else
                        objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnVersion2012 = True
                    End If
                    ' Credentials are attached only when both user name and password are given and
                    ' the target is not this machine, since WMI refuses explicit credentials on
                    ' local connections.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If
                    objScope.Connect()
                    If objScope.IsConnected = True Then
                        ' The dictionary is keyed by VM name and its value fills the State column
                        ' below. A VM missing from it makes Item throw, and the inner Catch logs
                        ' that. rcdCnt is 1 because only this one VM is reported, which makes it
                        ' the progress total.
                        dicVMTypes = ProHostInfo.GetVMState(strHostName, mstrUserName, mstrPassword, strHostVirtualizationVersion, "", Nothing)
                        If Not dicVMTypes Is Nothing AndAlso dicVMTypes.Count > 0 Then
                            rcdCnt = 1
                        Else
                            mGlob.WriteToLog(VB.Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
                            Return
                        End If
                    Else
                        mGlob.WriteToLog(VB.Err.Number, "Unable to connect to virtualization namespace on -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
                        Return
                    End If
                Else
                    mGlob.WriteToLog(VB.Err.Number, "Not a virtualization host -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
                    Return
                End If
            Else
                mGlob.WriteToLog(VB.Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
                Return
            End If

            If ADConnectionManager.BackEndDatabase = enumDbType.Access Then
                blnConnectionOpened = mGlob.OpenConnection(varDBCon, strConString)
                ' The "where 1=2" filter returns no rows, so the recordset carries only the
                ' table's columns and is used purely for AddNew. The table name gets a prefix
                ' derived from "Snapshots" and TimeStamp.
                msAccessRs = mGlob.OpenRecordSet(varVMSSSumRobustExRs, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsACLInfo where 1=2", varDBCon, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpened = mGlob.OpenDBConnectionEx(varDBCon, strConString)
                msAccessRs = mGlob.OpenRecordsetEx(varDBCon, varVMSSSumRobustExRs, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsACLInfo where 1=2")
            End If
            If blnConnectionOpened = True Then
                If msAccessRs = True Then
                    Try
                        ' A nonzero GetInputState means input is waiting in the thread's queue, so
                        ' DoEvents lets the progress dialog repaint and respond before the slower
                        ' WMI and file calls.
                        If NativeMethods.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        Dim dicVMNameTypes As Dictionary(Of String, LoggedOnUsersDetails) = Nothing
                        strProcessedVM = mstrVMName
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbCr & vbLf, strProcessedVM))
                        ' Nothing is written when the VM name equals the host name, compared
                        ' case-insensitively, or when the report has been cancelled.
                        If Not String.Equals(strProcessedVM, strHostName, StringComparison.InvariantCultureIgnoreCase) And Not mblnReportCollectionCanceled Then
                            Dim arrvmdetails() As ManagementBaseObject = Nothing
                            ' Clears the per-VM output strings so that values from an earlier run
                            ' are not carried into this VM's rows.
                            strSnapshotPathRoot = ""
                            strPermission = String.Empty
                            strAccessType = String.Empty
                            strUserName = String.Empty
                            strIsInherited = String.Empty
                            ' A failure here is only logged. arrvmdetails then stays Nothing and
                            ' the placeholder-row branch below runs instead.
                            Try
                                VMSummaryInformation.GetSnapshotsInformation(strProcessedVM, objScope, arrvmdetails)
                            Catch ex As Exception
                                mGlob.WriteToLog(VB.Err.Number, ex.Message & " Collecting data for " & strProcessedVM, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
                            End Try
                            If Not IsNothing(arrvmdetails) Then
                                For Each vmdetails As ManagementBaseObject In arrvmdetails
                                    If blnVersion2012 Then
                                        ' The snapshot root belongs to the VM, not to the
                                        ' individual snapshot, so every pass of this loop looks up
                                        ' and uses the same folder.
                                        VMSummaryInformation.GetVMSnapshotRootForV2(strProcessedVM, objScope, strSnapshotPathRoot)
                                    Else
                                        VMSummaryInformation.GetVMSnapshotRoot(strProcessedVM, objScope, strSnapshotPathRoot)
                                    End If
                                    ' Opens a session to the host so that the UNC path built below
                                    ' can be read with the supplied account.
                                    Utilities.EstablishSession(strHostName, mstrUserName, mstrPassword, 0, 0L)
                                    ' With no snapshot root, the loop ends at once and no rows are
                                    ' written for any of this VM's snapshots.
                                    If String.IsNullOrWhiteSpace(strSnapshotPathRoot) Then
                                        Exit For
                                    End If
                                    Dim snapshotRoot As String = strSnapshotPathRoot
                                    ' The local path becomes an administrative share. For example,
                                    ' "D:\Hyper-V\Snapshots" on host HV01 becomes
                                    ' "\\HV01\D$\Hyper-V\Snapshots".
                                    snapshotRoot = "\\" & strHostName & "\" & snapshotRoot.Replace(":", "$")
                                    Dim dirInfo As New IO.DirectoryInfo(snapshotRoot)
                                    Dim accessControl As DirectorySecurity = IO.Directory.GetAccessControl(snapshotRoot)
                                    ' Passing True, True returns both explicit and inherited
                                    ' rules, with identities given as SIDs. GetPathPermissions
                                    ' then turns each rule into the permission, access type, user
                                    ' and inherited strings.
                                    Dim accessRules As System.Security.AccessControl.AuthorizationRuleCollection = accessControl.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
                                    ' One row is written per rule per snapshot. Three snapshots
                                    ' and five rules give 15 rows that share the folder's
                                    ' permissions and differ only in Snapshot Name.
                                    For Each rule As FileSystemAccessRule In accessRules
                                        ProHostInfo.GetPathPermissions(strHostName, rule, strPermission, strAccessType, strUserName, strIsInherited)
                                        varVMSSSumRobustExRs.AddNew()
                                        varVMSSSumRobustExRs("DomainName") = strDomainName
                                        varVMSSSumRobustExRs("Host Name") = strHostName
                                        varVMSSSumRobustExRs("VM Name") = strProcessedVM
                                        varVMSSSumRobustExRs("State") = dicVMTypes.Item(mstrVMName).ToString()
                                        ' ElementName is the snapshot's display name as returned
                                        ' by WMI.
                                        varVMSSSumRobustExRs("Snapshot Name") = vmdetails("ElementName")
                                        varVMSSSumRobustExRs("Snapshot Path") = strSnapshotPathRoot
                                        varVMSSSumRobustExRs("Permission") = strPermission
                                        varVMSSSumRobustExRs("Access Type") = strAccessType
                                        varVMSSSumRobustExRs("User Name") = strUserName
                                        varVMSSSumRobustExRs("Is Inherited") = strIsInherited
                                        varVMSSSumRobustExRs("Status Recorded as on") = DateTime.Now
                                        varVMSSSumRobustExRs.Update()
                                    Next
                                Next vmdetails
                            Else
                                ' When no snapshot data came back, one row still records the VM
                                ' and its state, with all snapshot and permission columns empty.
                                varVMSSSumRobustExRs.AddNew()
                                varVMSSSumRobustExRs("DomainName") = strDomainName
                                varVMSSSumRobustExRs("Host Name") = strHostName
                                varVMSSSumRobustExRs("VM Name") = strProcessedVM
                                varVMSSSumRobustExRs("State") = dicVMTypes.Item(mstrVMName).ToString()
                                varVMSSSumRobustExRs("Snapshot Name") = ""
                                varVMSSSumRobustExRs("Snapshot Path") = ""
                                varVMSSSumRobustExRs("Permission") = ""
                                varVMSSSumRobustExRs("Access Type") = ""
                                varVMSSSumRobustExRs("User Name") = ""
                                varVMSSSumRobustExRs("Is Inherited") = ""
                                varVMSSSumRobustExRs("Status Recorded as on") = DateTime.Now
                                varVMSSSumRobustExRs.Update()
                            End If
                        End If
                    Catch ex As Exception
                        mGlob.WriteToLog(VB.Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
                    End Try
                    ' ii counts processed VMs, so with rcdCnt at 1 the dialog moves to 1 of 1
                    ' whether or not rows were written.
                    ii = ii + 1
                    objProcessingDlg.SetProgress(ii, rcdCnt)
                    ' The close helpers are chosen by the same backend test used to open the
                    ' recordset, so each recordset is released by its matching helper.
                    If ADConnectionManager.BackEndDatabase = enumDbType.Access Then
                        mGlob.CloseRecordset(varVMSSSumRobustExRs, True)
                    Else
                        mGlob.CloseRecordsetEx(varVMSSSumRobustExRs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = enumDbType.Access Then
                    mGlob.CloseConnection(varDBCon)
                Else
                    mGlob.CloseDBConnectionEx(varDBCon)
                End If
            End If
        Catch ex As Exception
            ' Errors are logged but not rethrown, so the caller cannot tell a failed collection
            ' from one that wrote no rows.
            mGlob.WriteToLog(VB.Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsACLReportForVM")
        Finally
            ' The Finally block runs on every exit path, including the early Returns above, where
            ' the recordset and connection variables were never assigned.
            If ADConnectionManager.BackEndDatabase = enumDbType.Access Then
                mGlob.CloseRecordset(varVMSSSumRobustExRs, True)
            Else
                mGlob.CloseRecordsetEx(varVMSSSumRobustExRs)
            End If
            If ADConnectionManager.BackEndDatabase = enumDbType.Access Then
                mGlob.CloseConnection(varDBCon)
            Else
                mGlob.CloseDBConnectionEx(varDBCon)
            End If
        End Try
    End Sub

End Class
