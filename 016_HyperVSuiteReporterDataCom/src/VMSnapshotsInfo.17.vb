' Collects, for one Hyper-V host, the automatic start and stop settings and the smart paging file
' location of every snapshot of every VM, and writes them as rows of the snapshot management
' table. The method first checks that the host answers and hosts VMs, then picks the WMI namespace
' from the Windows version and lists the VMs. It then opens a recordset on the table and adds one
' row per snapshot, or one empty row for a VM whose snapshot query returned nothing, while
' updating the shared progress dialog. The back-end setting in ADConnectionManager decides which
' open and close helpers are used, and the Finally block also runs after the early Exit Sub
' returns.
Imports System.Management
Imports Hyper_V_Suite_Common
Imports System.Windows.Forms
Imports HyperVCommonUtilities

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase


#Region "Private Methods"
    ''' <summary>
    ''' pTimeStamp only reaches the connection-opening helpers; the table prefix is built from the
    ''' TimeStamp member instead.
    ''' </summary>
    Private Sub GetSnapshotsManagementReportForHost(ByVal pTimeStamp As String)
        Const sProcName As String = "GetSnapshotsManagementReportForHost"

        Dim intVMCount As Integer
        Dim intVMsProcessed As Integer = 0

        Dim objConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing

        Dim strPreviousSnapshot As String = ""
        Dim strPreviousParentID As String = ""

        Dim strSnapshotUniqueID As String = ""
        Dim strSnapshotParentID As String = String.Empty
        Dim objCurrentHostVMSnapshots As Object = Nothing

        Dim objVMQueried As ManagementBaseObject() = Nothing
        Dim strVMName As String = String.Empty
        Dim dictVM As New Dictionary(Of String, String)
        Dim strVMDisplayName As String = ""

        Dim HostName As String
        Dim HostDomainName As String
        Dim strHostVersion As String = ""
        Dim blnGOSupport As Boolean

        Dim strAutomaticStartAction As String = String.Empty
        Dim numAutomaticStartDelay As TimeSpan
        Dim strAutomaticStopAction As String = String.Empty
        Dim strSmartPagingFileLocation As String = ""

        Dim objscope As ManagementScope = Nothing
        Dim managObj As ManagementPath = Nothing


        Try

            HostName = mstrHostName
            HostDomainName = mstrDomainName

            objscope = Nothing
            managObj = Nothing

            Dim intPingCount As Long

            intPingCount = 0
            ' When the host answers but is not a hosting system, or the scope fails to connect, no
            ' Exit happens: dictVM stays empty, the recordset is still opened and no rows are
            ' added.
            If IsHostPinging(HostName, intPingCount) Then
                If IsHostingComputerSystem(HostName, mstrUserName, mstrPassword, HostDomainName) Then

                    ' The version string picks the WMI namespace; for example "6.1.7601" starts
                    ' with "6.1" and uses root\virtualization, while "6.3.9600" falls to
                    ' root\virtualization\v2.
                    strHostVersion = GetWindowsVersion(HostName, mstrUserName, mstrPassword)

                    'Just for retreiving VMs, there is no GOsupport flag required.

                    If strHostVersion.StartsWith("6.0") Or strHostVersion.StartsWith("6.1") Then
                        objscope = New ManagementScope("\\" & HostName & "\root\virtualization")
                        blnGOSupport = False
                    Else
                        objscope = New ManagementScope("\\" & HostName & "\root\virtualization\v2")
                        blnGOSupport = True
                    End If

                    ' Credentials are set only when both user name and password are given and the
                    ' host is not this machine, because WMI rejects explicit credentials on local
                    ' connections.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not HostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objscope.Options.Username = mstrUserName
                        objscope.Options.Password = mstrPassword
                    End If
                    ' A failed Connect throws, which is caught by the outer handler, logged, and
                    ' then cleaned up in Finally.
                    objscope.Connect()

                    If objscope.IsConnected Then
                        ' Only the keys (VM names) of the returned dictionary are used below; its
                        ' count sets the progress bar maximum.
                        dictVM = GetVMState(HostName, mstrUserName, mstrPassword, strHostVersion, "", Nothing)
                        If dictVM IsNot Nothing AndAlso dictVM.Count > 0 Then
                            intVMCount = dictVM.Count
                        Else
                            mGlob.WriteToLog(Err.Number, "Unable to get VM for -" & HostName, "DataCollection-VMSnapshotsInfo", sProcName)
                            Exit Sub
                        End If
                    End If

                End If
            Else
                mGlob.WriteToLog(Err.Number, "Unable to Bind to computer -" & HostName, "DataCollection-VMSnapshotsInfo", sProcName)
                Exit Sub
            End If


            objProcessingDlg.SetMaxProgressBarValue(intVMCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & _
                                              mGlob.Quotes(mstrHostName) & "...")

            objProcessingDlg.SetProgress(intVMsProcessed, intVMCount)

            Dim blnConnStatus As Boolean = False
            Dim blnRecordSetStatus As Boolean = False

            ' The "where 1=2" filter returns no rows, so each recordset only carries the table
            ' schema for AddNew; the Access path asks for a client-side, forward-only,
            ' optimistically locked cursor.
            If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                blnConnStatus = mGlob.OpenConnection(objConnection, pTimeStamp)
                blnRecordSetStatus = mGlob.OpenRecordSet(objRecordSet, "select * from " _
                                                       & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotManagementInfo where 1=2", _
                                                  objConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, _
                                                   mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnConnStatus = mGlob.OpenDBConnectionEx(objConnection, pTimeStamp)
                blnRecordSetStatus = mGlob.OpenRecordsetEx(objConnection, objRecordSet, "select * from " _
                                                       & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotManagementInfo where 1=2")
            End If


            ' If the connection fails nothing is written; the recordset is closed here only when
            ' it was opened.
            If blnConnStatus Then
                If blnRecordSetStatus Then

                    Try
                        Dim dictVMDetails As Dictionary(Of String, LoggedOnUsersDetails) = Nothing
                        For Each objCurrentVM As KeyValuePair(Of String, String) In dictVM
                            ' Letting pending window messages run keeps the progress dialog
                            ' responsive during the long WMI loop.
                            If GetInputState() <> 0 Then Application.DoEvents()

                            strVMName = objCurrentVM.Key

                            ' An entry named like the host itself gets no row, but it is still
                            ' counted in the progress below.
                            If Not String.Equals(strVMName, HostName, StringComparison.InvariantCultureIgnoreCase) Then
                                'This step is added to get the complete information of the VM instead of querying the VM from Summary information
                                'This would include all the properties of the created VMs
                                objVMQueried = Nothing
                                strPreviousParentID = ""

                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", _
                                                                 mstrTabName, mGlob.Quotes(mstrHostName), vbCrLf, strVMName))
                                ' The call fills objVMQueried by reference; if it throws, the
                                ' error is logged and objVMQueried stays Nothing, so the VM gets
                                ' the empty placeholder row.
                                Try
                                    VMSummaryInformation.GetSnapshotsInformation(strVMName, objscope, objVMQueried)
                                Catch ex As System.Exception
                                    mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", sProcName)
                                End Try

                                If Not IsNothing(objVMQueried) Then

                                    ' An empty, non-Nothing array adds no rows at all for that VM,
                                    ' unlike Nothing, which adds one placeholder row.
                                    For Each objCurrentHostVMSnapshot As ManagementBaseObject In objVMQueried
                                        ' These values are reset for each snapshot so that a
                                        ' helper that leaves an output unset does not carry over
                                        ' the previous snapshot's value.
                                        strAutomaticStartAction = ""
                                        strAutomaticStopAction = ""
                                        numAutomaticStartDelay = TimeSpan.Parse("00000000000000:000000:000")
                                        strSmartPagingFileLocation = ""
                                        strSnapshotParentID = ""

                                        objRecordSet.AddNew()

                                        objRecordSet("DomainName") = HostDomainName
                                        objRecordSet("Host Name") = HostName
                                        objRecordSet("VM Name") = strVMName

                                        ' ElementName is also the key the management helpers use
                                        ' to find the snapshot in the chosen scope.
                                        objRecordSet("Snapshot Name") = objCurrentHostVMSnapshot("ElementName")
                                        strPreviousSnapshot = CStr(objCurrentHostVMSnapshot("ElementName"))

                                        ' The same version test as above routes 6.0 and 6.1 hosts
                                        ' to the helper for the older namespace, matching the
                                        ' scope connected earlier.
                                        If strHostVersion.StartsWith("6.0") Or strHostVersion.StartsWith("6.1") Then
                                            VMSummaryInformation.GetSnapshotManagementActionsForV(strPreviousSnapshot, objscope, strAutomaticStartAction, numAutomaticStartDelay, _
                                                                                strAutomaticStopAction, strSnapshotUniqueID, strSmartPagingFileLocation, strSnapshotParentID)
                                        Else
                                            VMSummaryInformation.GetSnapshotManagementActions(strPreviousSnapshot, objscope, strAutomaticStartAction, numAutomaticStartDelay, _
                                                                                strAutomaticStopAction, strSnapshotUniqueID, strSmartPagingFileLocation, strSnapshotParentID)
                                        End If

                                        objRecordSet("Automatic Start Action") = strAutomaticStartAction
                                        ' CLng rounds the total seconds to a whole number, so a
                                        ' two-minute delay is stored as "120 Seconds".
                                        objRecordSet("Automatic Start Delay") = CLng(numAutomaticStartDelay.TotalSeconds).ToString() & " Seconds"
                                        objRecordSet("Automatic Stop Action") = strAutomaticStopAction
                                        objRecordSet("Smart Paging File Location") = strSmartPagingFileLocation
                                        ' The stamp is the local collection time, not the time the
                                        ' snapshot was taken.
                                        objRecordSet("Status Recorded as on") = DateTime.Now

                                        objRecordSet.Update()
                                    Next
                                Else
                                    ' Placeholder row for a VM with no snapshot result: empty name
                                    ' and action fields and a delay of "0 Seconds".
                                    strAutomaticStartAction = ""
                                    strAutomaticStopAction = ""
                                    numAutomaticStartDelay = TimeSpan.Zero
                                    strSmartPagingFileLocation = ""

                                    objRecordSet.AddNew()
                                    objRecordSet("DomainName") = HostDomainName
                                    objRecordSet("Host Name") = HostName
                                    objRecordSet("VM Name") = strVMName

                                    objRecordSet("Snapshot Name") = ""

                                    objRecordSet("Automatic Start Action") = strAutomaticStartAction
                                    objRecordSet("Automatic Start Delay") = CLng(numAutomaticStartDelay.TotalSeconds).ToString() & " Seconds"
                                    objRecordSet("Automatic Stop Action") = strAutomaticStopAction
                                    objRecordSet("Smart Paging File Location") = strSmartPagingFileLocation
                                    objRecordSet("Status Recorded as on") = DateTime.Now

                                    objRecordSet.Update()
                                End If

                            End If

                            ' Counting every entry, including the one skipped for the host name,
                            ' lets the progress reach intVMCount.
                            intVMsProcessed += 1
                            objProcessingDlg.SetProgress(intVMsProcessed, intVMCount)
                        Next
                    Catch ex As System.Exception
                        mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", sProcName)
                    End Try

                    ' The close helper for the recordset must match the back end that opened it.
                    If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                        mGlob.CloseRecordset(objRecordSet, True)
                    Else
                        mGlob.CloseRecordsetEx(objRecordSet)
                    End If
                End If

                ' The connection is closed after its recordset, and only when it was opened.
                If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                    mGlob.CloseConnection(objConnection)
                Else
                    mGlob.CloseDBConnectionEx(objConnection)
                End If
            End If

        Catch ex As System.Exception
            ' Errors from the reachability checks, WMI connection or database opening end up here
            ' and are logged with the procedure name.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", sProcName)
        Finally
            ' Finally runs on every exit, including the early Exit Sub returns, so the close
            ' helpers can be called when nothing was opened or after the inner close calls.
            If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                mGlob.CloseRecordset(objRecordSet, True)
            Else
                mGlob.CloseRecordsetEx(objRecordSet)
            End If

            If ADConnectionManager.BackEndDatabase = BackEnd.Access Then
                mGlob.CloseConnection(objConnection)
            Else
                mGlob.CloseDBConnectionEx(objConnection)
            End If
        End Try


    End Sub
#End Region

End Class
