' Collects the processor settings of each snapshot of one virtual machine on one Hyper-V host and
' writes one row per snapshot into a snapshot processor table. The host is first pinged and
' checked, then a WMI scope is chosen by Windows version and connected, and the host's VM states
' are fetched. Next a database connection and an empty recordset are opened, the snapshot list is
' filled by GetSnapshotsInformation, and each snapshot gets a row, with processor values only
' while the VM is running. The host, VM, credential, dialog and cancel fields of the class are
' read throughout, and every exit path goes through the Finally block that closes the recordset
' and connection.
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities.VMSummaryInformation

Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

#Region "Get Snapshots Processor Info for a VM"
    ''' <summary>
    ''' Nothing is returned or thrown: failures are written to the log, and the method either exits
    ''' early or skips the remaining work. strConnString is used only to open the backend
    ''' connection.
    ''' </summary>
    Private Sub GetSnapshotsProcessorReportForVM(ByVal strConnString As String)
        Dim strVMState As String = String.Empty
        Dim intVmStatusCode As Integer = 0
        Dim blnConnOpen As Boolean
        Dim strVMDescription As String = String.Empty
        Dim flgNewerOs As Boolean
        Dim objResourcefound As ULong = 0
        Dim intProgress As Integer
        Dim intMaxProgressBarValue As Integer
        Dim intOperationalStatus As UShort = 0
        Dim intVirtualQuantity As UShort = 0
        Dim objConnection As Object = Nothing
        Dim objDomain As Object
        Dim objRecordset As Object = Nothing
        objDomain = Nothing
        blnConnOpen = False
        Dim intHealthState As UShort = 0
        Dim blnRecSetOpen As Boolean = False
        Try
            Dim objReservedResource As ULong = 0
            Dim strStatusDescriptions As String = String.Empty
            Dim strSnapshotName As String = String.Empty
            Dim strSnapshotColl As String = String.Empty
            Dim objSnapshotSettingsCol() As System.Management.ManagementBaseObject = Nothing
            Dim strSnapshotList() As String = Nothing
            Dim strVMSnapshotCreationDate As String = String.Empty
            Dim strDomainName As String = String.Empty
            Dim strCollectionType As String = String.Empty
            Dim strSnapshotMemoryRecorded As String = String.Empty
            Dim strVMSnapshotDesc As String = String.Empty
            Dim strCurrHostComputer As String = String.Empty
            Dim strVMSnapshotFileLocation As String = String.Empty
            Dim strVMSnapshotLocation As String = String.Empty
            Dim strVMVersion As String = String.Empty
            Dim strVMSnapshotStatus As String = String.Empty
            Dim strCurrVMName As String = String.Empty
            Dim strWindowsVersion As String = String.Empty
            Dim strReqVMname As String
            Dim strVMSnapshotName As String = String.Empty
            Dim colVMState As New Dictionary(Of String, String)
            Dim objRelativeWeightResource As UInteger = 0
            Dim objPath As System.Management.ManagementPath = Nothing
            Dim lngPingStatus As Long = 0
            Dim objScope As System.Management.ManagementScope = Nothing
            Dim colLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
            Dim strImgIdentifier As String = String.Empty
            Dim intHealthStateDescript As UShort
            Dim objSnapshotCim As System.Management.ManagementBaseObject
            objScope = Nothing
            objPath = Nothing
            ' Copies the class fields for host, domain and VM into locals once, and the rest of
            ' the method reads these locals.
            strCurrHostComputer = mstrHostName
            strDomainName = mstrDomainName
            strReqVMname = mstrVMName
            lngPingStatus = Nothing
            ' An unreachable host exits before any database object is opened, but the Finally
            ' block still runs its close calls on the Nothing references.
            If Not (WMIHelper.IsHostPinging(strCurrHostComputer, lngPingStatus)) Then
                mGlob.WriteToLog(Err.Number, "Unable to Bind to computer -" & strCurrHostComputer, "DataCollection-VMSnapshotsInfo",
                                 "GetSnapshotsProcessorReportForVM")
                Exit Sub
            Else
                If WMIHelper.IsHostingComputerSystem(strCurrHostComputer, mstrUserName, mstrPassword, strDomainName) Then
                    strWindowsVersion = WMIHelper.GetWindowsVersion(strCurrHostComputer, mstrUserName, mstrPassword)
                    ' Version strings starting with "6.0" or "6.1" use the root\virtualization
                    ' namespace. Any other version uses root\virtualization\v2, so "6.1.7601"
                    ' selects the first and "6.3.9600" the second.
                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                        objScope = New System.Management.ManagementScope("\\" & strCurrHostComputer & _
                                                        "\root\virtualization")
                        flgNewerOs = False
                    Else
                        objScope = New System.Management.ManagementScope("\\" & strCurrHostComputer & _
                                                        "\root\virtualization\v2")
                        flgNewerOs = True
                    End If
                    ' Credentials are set only when both user name and password are non-empty and
                    ' the target is not the local machine, because WMI rejects explicit
                    ' credentials on local connections.
                    If (((Not String.IsNullOrEmpty(mstrUserName)) And (Not String.IsNullOrEmpty(mstrPassword))) And _
                            Not strCurrHostComputer.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If
                    ' A failed Connect throws, and the outer Catch logs it. In that case no
                    ' recordset is opened and no row is written.
                    objScope.Connect()
                    If objScope.IsConnected Then
                        ' The returned dictionary maps VM names to state text. The loop below
                        ' looks up mstrVMName in it to decide whether processor values are read.
                        colVMState = WMIHelper.GetVMState(strCurrHostComputer, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                        If colVMState IsNot Nothing AndAlso colVMState.Count > 0 Then
                            ' Only one VM is reported, so the progress bar needs a single step. If
                            ' the scope fails to connect, this
                            ' value stays 0 and collection still continues.
                            intMaxProgressBarValue = 1
                        Else
                            mGlob.WriteToLog(Err.Number, "Unable to get VM for -" & strCurrHostComputer, "DataCollection-VMSnapshotsInfo",
                                             "GetSnapshotsProcessorReportForVM")
                            Exit Sub
                        End If
                    End If
                Else
                    mGlob.WriteToLog(Err.Number, "Not a hosting computer system -" & strCurrHostComputer, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReportForVM")
                    Exit Sub
                End If
            End If
            ' With the default of 0, intProgress starts the bar empty. It is advanced once at the
            ' end of the write block.
            objProcessingDlg.SetMaxProgressBarValue(intMaxProgressBarValue)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(intProgress, intMaxProgressBarValue)
            ' A BackEndDatabase of 0 selects the ADO-style helpers with a forward-only,
            ' optimistic-lock, client-side recordset. Any other value selects the Ex helpers, and
            ' the same test picks the matching close calls later.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnConnOpen = mGlob.OpenConnection(objConnection, strConnString)
                ' The condition "where 1=2" matches no rows, so the recordset carries only the
                ' table's columns and serves purely for AddNew. The table name is prefixed by the
                ' "Snapshots" prefix for the current TimeStamp.
                blnRecSetOpen = mGlob.OpenRecordSet(objRecordset, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) _
                    & "tblSnapshotProcessorInfo where 1=2", objConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, _
                    mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnConnOpen = mGlob.OpenDBConnectionEx(objConnection, strConnString)
                blnRecSetOpen = mGlob.OpenRecordsetEx(objConnection, objRecordset, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) _
                    & "tblSnapshotProcessorInfo where 1=2")
            End If
            ' Rows are written only when both connection and recordset opened. The connection is
            ' still closed when only the recordset failed.
            If blnConnOpen Then
                If blnRecSetOpen Then
                    Try
                        ' When GetInputState reports pending input, DoEvents lets the form process
                        ' it before the WMI queries run.
                        If NativeMethods.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        colLoggedOnUsers = Nothing
                        strCurrVMName = mstrVMName
                        ' A VM whose name equals the host name (ignoring case), or a cancelled
                        ' report, writes no row. Progress is still advanced below.
                        If Not String.Equals(strCurrVMName, strCurrHostComputer, StringComparison.InvariantCultureIgnoreCase) And Not mblnReportCollectionCanceled Then
                            objSnapshotSettingsCol = Nothing
                            strSnapshotColl = ""
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbNewLine, mstrVMName))
                            Try
                                ' Errors here are logged and collection goes on with whatever
                                ' objSnapshotSettingsCol holds. If it is still Nothing, the
                                ' placeholder row below is written.
                                GetSnapshotsInformation(strCurrVMName, objScope, objSnapshotSettingsCol)
                            Catch ex As Exception
                                mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strCurrVMName, "DataCollection-VMSnapshotsInfo",
                                                 "GetSnapshotsProcessorReportForVM")
                            End Try
                            strImgIdentifier = ""
                            intHealthStateDescript = 0
                            If Not IsNothing(objSnapshotSettingsCol) Then
                                For Each objSnapshotCim In objSnapshotSettingsCol
                                    ' Each snapshot setting object produces exactly one new row,
                                    ' committed by Update at the end of the iteration.
                                    objRecordset.AddNew()
                                    objRecordset("DomainName") = strDomainName
                                    objRecordset("Host Name") = strCurrHostComputer
                                    objRecordset("VM Name") = strCurrVMName
                                    objRecordset("Snapshot Name") = objSnapshotCim("ElementName")
                                    strSnapshotName = objSnapshotCim("ElementName")
                                    ' The snapshot name is wrapped in a one-element array for
                                    ' GetSnapshotProcessInfo. Element 0 of that array is then
                                    ' passed to GetSnapShotProcessorInformation.
                                    strSnapshotList = {strSnapshotName}
                                    ' All output variables are reset for each snapshot, so a value
                                    ' read for one snapshot never leaks into the next row.
                                    strVMSnapshotStatus = ""
                                    strVMSnapshotDesc = ""
                                    strVMSnapshotLocation = ""
                                    strVMSnapshotFileLocation = ""
                                    strSnapshotMemoryRecorded = ""
                                    intVmStatusCode = 0
                                    intVirtualQuantity = 0
                                    intHealthState = 0
                                    strVMSnapshotCreationDate = ""
                                    strVMVersion = ""
                                    intOperationalStatus = 0
                                    objResourcefound = 0
                                    objReservedResource = 0
                                    objRelativeWeightResource = 0
                                    ' Processor columns are filled only when the VM's state text
                                    ' is exactly "Running"; otherwise the row keeps only names and
                                    ' timestamp. A VM name missing from colVMState makes Item
                                    ' throw, and the inner Catch then logs it and ends the loop.
                                    If (colVMState.Item(mstrVMName).ToString = "Running") Then
                                        GetSnapshotProcessInfo(strSnapshotList, objScope, strVMSnapshotStatus, strVMSnapshotCreationDate, strVMSnapshotDesc, strVMSnapshotLocation, strVMSnapshotFileLocation, strSnapshotMemoryRecorded, intVmStatusCode, intVirtualQuantity, intHealthState, strVMVersion)
                                        GetSnapShotProcessorInformation(strSnapshotList(0), objScope, objResourcefound, objReservedResource, objRelativeWeightResource)
                                        ' The numeric results are stored as text. For example, two
                                        ' virtual processors are written as "2", and an unread
                                        ' limit remains "0".
                                        objRecordset("Number of Processors") = intVirtualQuantity.ToString
                                        objRecordset("Virtual machine limit (Percentage)") = objResourcefound.ToString
                                        objRecordset("Virtual machine reserve (Percentage)") = objReservedResource.ToString
                                        objRecordset("Relative weight") = objRelativeWeightResource.ToString
                                    End If
                                    ' Each row is stamped with the local time of collection.
                                    objRecordset("Status Recorded as on") = Date.Now
                                    objRecordset.Update()
                                Next
                            Else
                                ' When no snapshot list was obtained, one row with empty strings
                                ' still records the VM under its host and domain.
                                objRecordset.AddNew()
                                objRecordset("DomainName") = strDomainName
                                objRecordset("Host Name") = strCurrHostComputer
                                objRecordset("VM Name") = strCurrVMName
                                objRecordset("Snapshot Name") = ""
                                objRecordset("Number of Processors") = ""
                                objRecordset("Virtual machine limit (Percentage)") = ""
                                objRecordset("Virtual machine reserve (Percentage)") = ""
                                objRecordset("Relative weight") = ""
                                objRecordset("Status Recorded as on") = Date.Now
                                objRecordset.Update()
                            End If
                        End If
                        ' Incremented once per call, so with a maximum of 1 the bar reaches full
                        ' after this single VM.
                        intProgress = intProgress + 1
                        objProcessingDlg.SetProgress(intProgress, intMaxProgressBarValue)
                    Catch ex As Exception
                        mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo",
                                         "GetSnapshotsProcessorReportForVM")
                    End Try
                    ' Closes with the helper that matches the backend choice made when opening.
                    ' The Finally block repeats these close calls on every exit path.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        mGlob.CloseRecordset(objRecordset, True)
                    Else
                        mGlob.CloseRecordsetEx(objRecordset)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.CloseConnection(objConnection)
                Else
                    mGlob.CloseDBConnectionEx(objConnection)
                End If
            End If
        Catch ex As Exception
            ' Catches failures outside the inner write block, such as a failed scope connection or
            ' a failed database open, and logs them.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo",
                             "GetSnapshotsProcessorReportForVM")
        Finally
            ' The recordset is closed before the connection it depends on, using the same backend
            ' test as when opening.
            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseRecordset(objRecordset, True)
            Else
                mGlob.CloseRecordsetEx(objRecordset)
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                mGlob.CloseConnection(objConnection)
            Else
                mGlob.CloseDBConnectionEx(objConnection)
            End If
        End Try
    End Sub
#End Region

End Class
