' Collects integration-service settings for each snapshot of every virtual machine on one Hyper-V
' host and stores them as rows of the snapshot integration table. The method first checks that the
' host answers a ping and is a hosting computer system. It then picks the WMI virtualization
' namespace from the Windows version, connects, and fetches a map of VM names to states. Next it
' opens a connection and an empty recordset for whichever back end is selected, appends rows while
' advancing the progress dialog, and closes the recordset and connection both after the loop and
' again in Finally. Errors are written to the log rather than raised to the caller.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase
#Region "Variables Declaration"
#End Region 'Variables Declaration

#Region "Functions to Get events Information"

    ''' <summary>
    ''' Get the integration summary for the host.
    ''' </summary>
    ''' <param name="strDatabasePath"></param>
    ''' <remarks></remarks>
    Private Sub GetSnapshotsIntegrationReportForHost(ByVal strDatabasePath As String)
        ' lngHostCntr counts the VMs handled so far, and lngRowCntr holds the total VM count, so
        ' the two together drive the progress bar.
        Dim lngHostCntr As Integer
        Dim lngRowCntr As Integer
        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim blnRCode As Boolean
        Dim strVMName As String = String.Empty
        Dim objVMGuestAttributes As Object = Nothing
        Dim strVMStatus As String = String.Empty
        Dim objVMInfoDict As New Dictionary(Of String, String)
        Dim strSnapshotName As String = String.Empty
        Dim strNewHostName As String
        Dim strShutDown As String = String.Empty
        Dim strTimeSync As String = String.Empty
        Dim strKVP As String = String.Empty
        Dim strHeartBeat As String = String.Empty
        Dim strVSS As String = String.Empty
        Dim strOSVersion As String = String.Empty
        Dim strDomainName As String
        ' Holds whether the recordset opened; rows are written and the recordset is closed inside
        ' the main block only when it is True.
        Dim blnCloseRecordSet As Boolean

        Try
            strNewHostName = Me.mstrHostName
            strDomainName = Me.mstrDomainName

            '***My Code
            Dim objScope As System.Management.ManagementScope = Nothing
            Dim objPath As System.Management.ManagementPath = Nothing
            Dim ulngRetCode As Long = 0
            Dim bln2008OR2012 As Boolean
            '***

            If HyperVInformation.IsHostPinging(strNewHostName, ulngRetCode) Then
                If HyperVInformation.IsHostingComputerSystem(strNewHostName, mstrUserName, mstrPassword, strDomainName) Then
                    strOSVersion = HyperVInformation.GetWindowsVersion(strNewHostName, mstrUserName, mstrPassword)
                    ' A version beginning "6.0" or "6.1" uses root\virtualization; any other
                    ' value, such as "6.2" or "10.0", uses root\virtualization\v2.
                    If (strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1")) Then
                        objScope = New System.Management.ManagementScope("\\" & strNewHostName & "\root\virtualization")
                        bln2008OR2012 = False
                    Else
                        objScope = New System.Management.ManagementScope("\\" & strNewHostName & "\root\virtualization\v2")
                        bln2008OR2012 = True
                    End If

                    ' Credentials are set only when both user name and password are non-empty and
                    ' the target is not the local machine, because WMI rejects explicit
                    ' credentials on local connections.
                    If (Not (String.IsNullOrEmpty(Me.mstrUserName)) And Not String.IsNullOrEmpty(Me.mstrPassword) And Not strNewHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        objScope.Options.Username = Me.mstrUserName
                        objScope.Options.Password = Me.mstrPassword
                    End If
                    '***Experimental NameSpace
                    objScope.Connect()
                    If objScope.IsConnected Then

                        ' The map's keys are VM names and its values are state strings. Its count
                        ' becomes the progress maximum; a null or empty result is logged, and the
                        ' method leaves with only the Finally block running.
                        objVMInfoDict = HyperVInformation.GetVMState(strNewHostName, mstrUserName, mstrPassword, strOSVersion, "", Nothing)
                        If objVMInfoDict IsNot Nothing AndAlso objVMInfoDict.Count > 0 Then
                            lngRowCntr = objVMInfoDict.Count
                        Else
                            Call WriteToLog(Err.Number, "Unable to get VM for -" & strNewHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForHost")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strNewHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForHost")
                Exit Sub
            End If
            ' The progress bar is set up before the database is opened, with the current position
            ' at 0 of the VM count.
            objProcessingDlg.SetMaxProgressBarValue(lngRowCntr)
            objProcessingDlg.SetReportDescription("Collecting " & Me.mstrTabName & " Information" & " for " & mGlob.Quotes(mstrHostName) & "...")
            objProcessingDlg.SetProgress(lngHostCntr, lngRowCntr)
            '**Open the connection & recordset as per the Back End Database selected by User**
            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                ' The query condition "1=2" returns no rows, which yields an empty recordset
                ' carrying the table's columns so that new rows can be appended. The table name is
                ' prefixed for the "Snapshots" report and the current TimeStamp.
                blnRCode = mGlob.OpenConnection(objConn, strDatabasePath)
                blnCloseRecordSet = mGlob.OpenRecordSet(objRs, _
                    "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotIntegrationInfo where 1=2", _
                     objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnRCode = mGlob.OpenDBConnectionEx(objConn, strDatabasePath)
                blnCloseRecordSet = mGlob.OpenRecordsetEx(objConn, objRs, "select * from " & _
                                                                    mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotIntegrationInfo where 1=2")
            End If
            '*******Opening & Creation of Database, Connection, Recordset to  contain VM Inventory Information finished here*******'
            If blnRCode Then
                If blnCloseRecordSet Then
                    Try
                        For Each objVMInfo In objVMInfoDict
                            ' A nonzero GetInputState means input messages are waiting, so
                            ' DoEvents lets the dialog repaint and respond during long WMI calls.
                            If NativeMethods.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                            strVMName = objVMInfo.Key

                            '***If JH is one of the VM then skip reporting for the VM

                            If Not String.Equals(strVMName, strNewHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                Dim VMSnapshotsData() As Management.ManagementBaseObject = Nothing
                                strVMStatus = ""

                                ' A failure here is logged and leaves VMSnapshotsData as Nothing,
                                ' so the VM falls to the blank-row branch instead of stopping the
                                ' whole loop.
                                Try
                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, objScope, VMSnapshotsData)
                                Catch ex As Exception
                                    WriteToLog(Err.Number, ex.Message & " " & "Collecting data for" & " " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForHost")
                                End Try

                                Dim strStatus As String = ""
                                Dim intSeverityCode As UShort = 0
                                Dim strCimstatuscode As String = ""

                                If Not IsNothing(VMSnapshotsData) Then

                                    For Each VMSnapshot As Management.ManagementBaseObject In VMSnapshotsData
                                        objRs.AddNew()
                                        objRs("DomainName") = strDomainName
                                        objRs("Host Name") = strNewHostName
                                        objRs("VM Name") = strVMName
                                        objRs("Snapshot Name") = VMSnapshot("ElementName")

                                        ' The snapshot's ElementName is passed on as the key for
                                        ' looking up its integration settings.
                                        strSnapshotName = VMSnapshot("ElementName")
                                        ' The five outputs are cleared for every snapshot so that
                                        ' values from the previous snapshot do not carry into the
                                        ' row when the lookup is skipped.
                                        strShutDown = ""
                                        '***My Code
                                        strTimeSync = ""
                                        strKVP = ""
                                        strHeartBeat = ""
                                        strVSS = ""

                                        ' Integration settings are read only when the VM's state
                                        ' is exactly "Running"; for any other state the row keeps
                                        ' blank values.
                                        If objVMInfo.Value = "Running" Then
                                            '***
                                            HyperVCommonUtilities.VMSummaryInformation.GetSnapShotIntegration(strSnapshotName, objScope, strShutDown, strTimeSync, strKVP, strHeartBeat, strVSS)
                                        End If

                                        objRs("Operating system shutdown") = strShutDown
                                        '***My Code
                                        objRs("Time synchronization") = strTimeSync
                                        objRs("Data Exchange") = strKVP
                                        objRs("Heartbeat") = strHeartBeat
                                        objRs("Backup (Volume snapshot)") = strVSS
                                        ' Each row is stamped with the local time at which it was
                                        ' written.
                                        objRs("Status Recorded as on") = Date.Now()
                                        objRs.Update()
                                        strSnapshotName = ""
                                    Next
                                Else
                                    ' A VM with no snapshot data, or whose snapshot query failed,
                                    ' still gets one row with blank snapshot and integration
                                    ' fields, so it appears in the report.
                                    objRs.AddNew()
                                    objRs("DomainName") = strDomainName
                                    objRs("Host Name") = strNewHostName
                                    objRs("VM Name") = strVMName
                                    objRs("Snapshot Name") = ""
                                    objRs("Operating system shutdown") = ""
                                    '***My Code
                                    objRs("Time synchronization") = ""
                                    objRs("Data Exchange") = ""
                                    objRs("Heartbeat") = ""
                                    objRs("Backup (Volume snapshot)") = ""
                                    objRs("Status Recorded as on") = Date.Now()
                                    objRs.Update()
                                End If
                            End If
                            lngHostCntr = lngHostCntr + 1
                            objProcessingDlg.SetProgress(lngHostCntr, lngRowCntr)
                        Next
                    Catch ex As Exception
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForHost")
                    End Try
                    ' The recordset is closed here right after the rows are written; the Finally
                    ' block closes it again.
                    If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                        mGlob.CloseRecordset(objRs, True)
                    Else
                        mGlob.CloseRecordsetEx(objRs)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                    mGlob.CloseConnection(objConn)
                Else
                    mGlob.CloseDBConnectionEx(objConn)
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReportForHost")
        Finally
            ' Finally runs on every exit path, including the early Exit Sub returns, where objRs
            ' and objConn are still Nothing, and it closes with the routine that matches the
            ' selected back end.
            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                mGlob.CloseRecordset(objRs, True)
            Else
                mGlob.CloseRecordsetEx(objRs)
            End If

            If ADConnectionManager.BackEndDatabase = DatabaseType.MSAccess Then
                mGlob.CloseConnection(objConn)
            Else
                mGlob.CloseDBConnectionEx(objConn)
            End If
        End Try
    End Sub
#End Region 'Functions to Get events Information
End Class
