' Collects the snapshot list of one Hyper-V virtual machine over WMI and writes one row per
' snapshot into the Snapshots report table, either an Access database or the SQL back end. The
' host is first pinged and checked as a hosting system, then a WMI scope is chosen by Windows
' version and connected. Next the table is opened with an empty query, and the VM's snapshots are
' read and appended with the VM state, creation time and snapshot root path. Progress and
' description updates go to the shared processing dialog, and a Finally block closes the recordset
' and connection on every exit path.
Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Common
Imports System.IO
Imports System.Management


Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

#Region "Private methods"
    ''' <summary>
    ''' Gets information about VMSnapshotsInfo
    ''' </summary>
    ''' <param name="Path">Path of the report store</param>
    Private Sub GetSnapshotsReportForVM(ByVal Path As String)
        ' Set to True by the open helpers; the write path below runs only when it is True.
        Dim blnOpenFailed As Boolean
        Dim objCurrConnectStatus As ConMGRConnectionStatus
        ' Stays False unless the version check picks the first-generation virtualization
        ' namespace; it later selects which snapshot-root helper is called.
        Dim blnIsWindows2008 As Boolean
        Dim cnRepColl As Object = Nothing
        Dim rsRepColl As Object = Nothing
        Dim cnBEDB As Object = Nothing
        Dim rsBEDB As Object = Nothing
        Dim cnFEDB As Object = Nothing
        Dim blnRsOpen As Boolean = False
        ' Both counters start at zero; the maximum is raised to 1 only when VM states were found,
        ' since this method reports a single VM.
        Dim dblProgressStep As Integer
        Dim dblProgressMaxCount As Integer
        ' Replaced by the result of GetVMState and keyed by VM name; the State column reads its
        ' entry for mstrVMName.
        Dim objDictionaryVMReports As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim objManagementBaseCollection As System.Management.ManagementBaseObject()
        Dim strWindowsVersion As String
        Dim strDomain As String
        Dim strVMName As String = String.Empty
        Dim strSnapshotPath As String = String.Empty
        Dim strHostName As String = String.Empty
        Dim lngResponseTime As Long
        Dim objClusteredVM As Dictionary(Of String, LoggedOnUsersDetails)

        Dim objScope As ManagementScope = Nothing
        Dim objManagementPath As ManagementPath = Nothing

        Try
            objCurrConnectStatus = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            objScope = Nothing
            objManagementPath = Nothing
            strHostName = mstrHostName
            strDomain = mstrDomainName
            Dim strVMNm As String = mstrVMName
            lngResponseTime = 0
            ' Each failed gate logs a message and uses Exit Try, which skips the report but still
            ' runs the Finally block.
            If WMIHelper.IsHostPinging(strHostName, lngResponseTime) Then
                If WMIHelper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomain) Then
                    'get the windows version
                    strWindowsVersion = WMIHelper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' Versions starting with 6.0 or 6.1 use root\virtualization, and any other
                    ' version string uses root\virtualization\v2.
                    If (strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1")) Then
                        objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        blnIsWindows2008 = True
                    Else
                        objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                    End If

                    ' Credentials are attached only when both user name and password are present
                    ' and the target is not the local machine.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If

                    objScope.Connect()

                    If objScope.IsConnected Then
                        ' Returns the VM state map for this host; an empty or Nothing result ends
                        ' the collection because the State column is read from it.
                        objDictionaryVMReports = WMIHelper.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                        If Not objDictionaryVMReports Is Nothing AndAlso objDictionaryVMReports.Count > 0 Then
                            ' If the scope is not connected, this is skipped and the maximum stays
                            ' 0, but execution still falls through to the database steps.
                            dblProgressMaxCount = 1
                        Else
                            WriteToLog(Err.Number, "Unable to get VM for -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForVM")
                            Exit Try
                        End If
                    End If
                Else
                    WriteToLog(Err.Number, "Not a hosting computer system -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForVM")
                    Exit Try
                End If
            Else
                'unable to connect to the particular server
                WriteToLog(Err.Number, "Unable to Bind to computer -" & strHostName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForVM")
                Exit Try
            End If
            'set the maximum for the progress bar for the current VM report
            objProcessingDlg.SetMaxProgressBarValue(dblProgressMaxCount)
            'set the description for the current VM report
            objProcessingDlg.SetReportDescription(String.Concat("Collecting ", mstrTabName, " Information for ", mGlob.Quotes(mstrHostName), "..."))
            'set the progressbar value
            objProcessingDlg.SetProgress(dblProgressStep, dblProgressMaxCount)

            'if backend is only DB then this condition will be satisfied 
            If ADConnectionManager.BackEndDatabase = DatabaseType.eDBAccess Then
                ' The back end decides which pair of open helpers is used; the close calls further
                ' down must match the same choice.
                blnOpenFailed = OpenConnection(cnRepColl, Path)
                ' The condition 1=2 returns no rows, so the recordset opens empty with the table
                ' schema and is used only to append new rows.
                blnRsOpen = OpenRecordSet(rsRepColl, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2", cnRepColl, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else 'executes if the reporting either requires only SQL or both SQL and DB
                blnOpenFailed = OpenDBConnectionEx(cnRepColl, Path)
                blnRsOpen = OpenRecordsetEx(cnRepColl, rsRepColl, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2")
            End If

            'validate the state of connection
            If blnOpenFailed Then
                'validate the state of recordset
                If blnRsOpen Then
                    Try
                        ' Pumps pending window messages only when input is waiting, so the dialog
                        ' stays responsive without a DoEvents call each time.
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        objClusteredVM = Nothing
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbNewLine, mstrVMName))
                        ' A VM name equal to the host name is skipped, first with an exact
                        ' comparison and then ignoring case, and nothing is written once the user
                        ' has canceled.
                        If Not String.Equals(mstrVMName, strHostName) And mblnReportCollectionCanceled = False Then
                            strVMName = mstrVMName
                            If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                objManagementBaseCollection = Nothing
                                strSnapshotPath = ""
                                ' A failure in snapshot lookup is logged here and not rethrown,
                                ' which leaves the collection as Nothing and leads to the
                                ' placeholder row below.
                                Try
                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, objScope, objManagementBaseCollection)
                                Catch ex As Exception
                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                End Try
                                If Not IsNothing(objManagementBaseCollection) Then
                                    ' One row per snapshot; for example, three snapshots give
                                    ' three rows that share the domain, host, VM name and state.
                                    For Each objManagementBase As ManagementBaseObject In objManagementBaseCollection
                                        rsRepColl.AddNew()
                                        rsRepColl("DomainName") = strDomain
                                        rsRepColl("Host Name") = strHostName
                                        rsRepColl("VM Name") = strVMName
                                        ' A VM name missing from the state map throws here, and
                                        ' the surrounding Catch logs it and stops adding rows for
                                        ' this VM.
                                        rsRepColl("State") = CStr(objDictionaryVMReports(mstrVMName).ToString())
                                        rsRepColl("Snapshot Name") = objManagementBase("ElementName")
                                        ' A blank creation time, or one that converts to 1/1/1601,
                                        ' is stored as an empty string rather than a date.
                                        If String.IsNullOrWhiteSpace(CStr(objManagementBase("CreationTime"))) Or WMIHelper.WMIDateToString(objManagementBase("CreationTime")) = CDate("#1/1/1601#") Then
                                            rsRepColl("Creation Time") = ""
                                        Else
                                            rsRepColl("Creation Time") = WMIHelper.WMIDateToString(objManagementBase("CreationTime"))
                                        End If
                                        'get the snapshotpath
                                        If Not blnIsWindows2008 Then
                                            ' The snapshot root is looked up again for each
                                            ' snapshot, through the v2 or the first-generation
                                            ' helper according to the namespace chosen earlier.
                                            HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRootForV2(strVMName, objScope, strSnapshotPath)
                                        Else
                                            HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRoot(strVMName, objScope, strSnapshotPath)
                                        End If
                                        rsRepColl("Snapshot Path") = strSnapshotPath
                                        rsRepColl("Status Recorded as on") = Date.Now()
                                        rsRepColl.Update()
                                    Next objManagementBase
                                Else
                                    ' When no snapshot data came back, a single row still records
                                    ' the VM and its state, with empty snapshot name, time and
                                    ' path.
                                    rsRepColl.AddNew()
                                    rsRepColl("DomainName") = strDomain
                                    rsRepColl("Host Name") = strHostName
                                    rsRepColl("VM Name") = strVMName
                                    rsRepColl("State") = CStr(objDictionaryVMReports(mstrVMName).ToString())
                                    rsRepColl("Snapshot Name") = ""
                                    rsRepColl("Creation Time") = ""
                                    rsRepColl("Snapshot Path") = ""
                                    rsRepColl("Status Recorded as on") = Date.Now()
                                    rsRepColl.Update()
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' Errors while writing rows are logged here so that the progress step and
                        ' the closes below still run.
                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForVM")
                    End Try
                    'increment the progress
                    dblProgressStep = dblProgressStep + 1
                    objProcessingDlg.SetProgress(dblProgressStep, dblProgressMaxCount)
                    'close the recordset
                    If ADConnectionManager.BackEndDatabase = DatabaseType.eDBAccess Then
                        ' Closed with the helper that matches how the recordset was opened.
                        CloseRecordset(rsRepColl, True)
                    Else
                        CloseRecordsetEx(rsRepColl)
                    End If
                End If
                'close the connection
                If ADConnectionManager.BackEndDatabase = DatabaseType.eDBAccess Then
                    ' The connection is closed after its recordset, matching the order in which
                    ' they were opened.
                    CloseConnection(cnRepColl)
                Else
                    CloseDBConnectionEx(cnRepColl)
                End If
            End If
        Catch ex As Exception
            'logs the error when unable to collect information
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReportForVM")
        Finally
            'close the recordset
            If ADConnectionManager.BackEndDatabase = DatabaseType.eDBAccess Then
                ' The Finally block repeats these closes on every exit path, including the Exit
                ' Try branches, so the helpers may receive objects that are already closed or were
                ' never opened.
                CloseRecordset(rsRepColl, True)
            Else
                CloseRecordsetEx(rsRepColl)
            End If
            'close the connection
            If ADConnectionManager.BackEndDatabase = DatabaseType.eDBAccess Then
                CloseConnection(cnRepColl)
            Else
                CloseDBConnectionEx(cnRepColl)
            End If
        End Try
    End Sub
#End Region

End Class
