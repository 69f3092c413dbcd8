' Collects the mounted DVD media of Hyper-V virtual machines and writes one row per VM into a
' tblVMDVDDriveInfo table whose name prefix comes from GetSQLTablesPrefixName("DVDDrive",
' TimeStamp). CollectData stores the report arguments and creates the progress dialog, giving it a
' reference back to this object; PrepareReport and the three collectors all use that dialog, so
' they depend on CollectData having run first. PrepareReport picks a collector by resource type: a
' domain-wide host list read from a database table, a single host, or a single VM. Each collector
' pings the host, opens a WMI scope in the namespace that fits the host's Windows version, reads
' VM states, queries mounted media per VM and stores failures as error rows. A cancel event from
' the dialog sets a shared flag that the collectors poll, and PrepareReport then stores a done or
' canceled status for the report.
Option Strict Off
Option Explicit On
Imports Hyper_V_Suite_Common

''' -----------------------------------------------------------------------------
''' <summary>
''' This class extracts the DVD drive data of VM's for the report.
''' </summary>
''' -----------------------------------------------------------------------------
''' <summary>
''' Callers set the host, VM, domain and credential properties before CollectData. The collecting
''' methods read those fields instead of taking parameters.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.VMDVDDriveInfo")> Public Class VMDVDDriveInfo
    Inherits DataCollectionBase
    ''' <summary>
    ''' Module tag passed to WriteToLog and SetErrorInfo, so log entries and error rows name this
    ''' collector.
    ''' </summary>
    Private Const mstrModuleName As String = "DataCollection-VMDVDDriveInfo"

    ''' <summary>
    ''' Created again by each CollectData call. WithEvents lets the dialog's cancel event reach the
    ''' handler below. PrepareReport and the collectors call into it without a null check, so they
    ''' fail if CollectData has not run.
    ''' </summary>
    Private WithEvents objProcessingDlg As clsProgressDlg
    ''' <summary>
    ''' Set from CollectData's optional argument. Only the profile-list scan in GetDVDDriveReport
    ''' reads it, as an extra [Profile Name] filter.
    ''' </summary>
    Private mstrScanProfileName As String
    Private mobjConnectionMGRObject As Object
    Dim mintCurrentRecord As Integer
    Private _EnumMode As Integer
    ''' <summary>
    ''' VM names chosen for a host-level run. It starts as an empty list, and the setter may replace
    ''' it with Nothing. PrepareReport treats both the same way and scans the whole host.
    ''' </summary>
    Private mvSchadulelectColl As New List(Of String)

    ''' <summary>
    ''' Read only by GetDVDDriveReport under the current-domain scan option. enumADScan.enumAll
    ''' selects the tblServers list; any other value selects tblADServers.
    ''' </summary>
    Public Property EnumMode() As Integer
        Get
            EnumMode = _EnumMode
        End Get
        Set(ByVal Value As Integer)
            _EnumMode = Value
        End Set
    End Property

    ''' <summary>
    ''' PrepareReport copies each name into mstrVMName in turn and runs the single-VM collector for
    ''' it.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            mvSchadulelectColl = value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            Me.mobjConnectionMGRObject = Value
        End Set
    End Property
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal Value As String)
            ' Setting this also updates the shared ModuleGeneral.gstrAppPath, so other code that
            ' reads that global sees the new path too.
            mstrAppPath = Value
            ModuleGeneral.gstrAppPath = Value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by the single-host and single-VM collectors. The domain scan takes host names from
    ''' table rows instead.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property

    ''' <summary>
    ''' PrepareReport overwrites this for each scheduled name, so a value set here is replaced when
    ''' a schedule list is supplied.
    ''' </summary>
    Public WriteOnly Property VMName() As String
        Set(ByVal Value As String)
            mstrVMName = Value
        End Set
    End Property

    ''' <summary>
    ''' Attached to the WMI scope only when the user name is also set and the target is remote. The
    ''' helper calls always receive it.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Used as the DomainName filter in the domain scan and stored in each row's DomainName column.
    ''' </summary>
    Public WriteOnly Property DomainName() As String
        Set(ByVal Value As String)
            mstrDomainName = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed with the password to the ping/hosting/version/state helpers, and attached to the WMI
    ''' scope under the same rule as the password.
    ''' </summary>
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property

    Public Function CurrentPath(ByRef strFileName As String) As String
        ' Adds a backslash only when the stored path lacks one. Both "C:\App" and "C:\App\" with
        ' "x.txt" give "C:\App\x.txt".
        CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function

    ''' <summary>
    ''' This function will connect to all selected hosts and their guest machines,
    ''' then will collect their VM's DVD drive information.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, _
                       ByVal strTabName As String, ByVal strDatabaseName As String, _
                       ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, _
                       ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")

        ' Any error below is logged only and is not passed back to the caller.
        On Error GoTo CollectData_Error
        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrScanProfileName = strScanProfileName
        ' A new dialog and form are built on every call, and DataCollectorObject points the dialog
        ' back at this collector.
        objProcessingDlg = New clsProgressDlg
        Dim objFrm As New frmProgress
        objProcessingDlg.ProgressDialog = objFrm
        objProcessingDlg.DataCollectorObject = Me
        ' A zero window handle means there is no client window, which puts the dialog in schedule
        ' mode.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True
        objProcessingDlg.ShowDialog()
        ' The form is disposed as soon as ShowDialog returns, after any collection driven through
        ' the dialog has finished.
        objFrm.Dispose()
        Exit Sub
CollectData_Error:
        WriteToLog(Err.Number, Err.Description, mstrModuleName, "CollectData")
    End Sub

    ''' <summary>
    ''' This function marks the processing of Host as cancelled.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        ' The collectors check this flag before each host or VM. Once it is set, PrepareReport
        ' leaves the complete flag unset, which yields status C.
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' This function will prepare the report as per the selected tab.
    ''' </summary>
    Public Sub PrepareReport()
        ' The error path closes the dialog and resumes at PrepareReport_Resume, so the status row
        ' is skipped after a failure.
        On Error GoTo PrepareReport_Error

        Dim strReportCollDate As String = String.Empty
        objProcessingDlg.EnableCancelButton(True)

        'Update the Status Text Label
        objProcessingDlg.SetReportDescription("Preparing to collect report...")
        ' The default cursor is shown while collecting. Both exit paths restore the wait cursor at
        ' PrepareReport_Resume.
        Cursor.Current = System.Windows.Forms.Cursors.Default

        ' Only a tab named Summary (after Trim) collects anything. Any other tab goes straight to
        ' closing the dialog and writing the status row.
        Select Case mstrTabName.Trim
            Case "Summary"
                ' The resource flags are tested in this order, and only the first true one runs a
                ' collector.
                If mVariables.IS_RESOURCE_DOMAIN Then
                    GetDVDDriveReport(miScanOption, mstrReportDBName)

                ElseIf mVariables.IS_RESOURCE_HOST Then

                    If Not IsNothing(mvSchadulelectColl) Then
                        Dim strCollVmName As String
                        ' A non-empty list means the user picked VMs. An empty or Nothing list
                        ' scans every VM on mstrHostName.
                        If mvSchadulelectColl.Count >= 1 Then 'if user selects VMs instead of the host then it has at least one value
                            For Each strCollVmName In mvSchadulelectColl
                                ' Each pass overwrites mstrVMName, so it holds the last name
                                ' afterwards. The status row in this branch is still keyed by the
                                ' host name.
                                mstrVMName = strCollVmName
                                GetDVDDriveReportforVM(mstrReportDBName)
                            Next
                        Else
                            GetDVDDriveReportForHost(mstrReportDBName)
                        End If

                    Else
                        GetDVDDriveReportForHost(mstrReportDBName)
                    End If

                ElseIf mVariables.IS_RESOURCE_VM Then

                    GetDVDDriveReportforVM(mstrReportDBName)

                End If
        End Select

        ' The dialog is closed before the status is worked out. A cancel that arrives after this
        ' point no longer changes the result.
        objProcessingDlg.CloseDialog()
        'Set the Flag to indicate that the report is achived.
        If mblnReportCollectionCanceled = False Then
            mblnReportCollectionComplete = True
        End If
        Dim status As String
        ' If the run was not canceled, the flag above is True and status is D. If it was canceled
        ' and the flag is still False, status becomes C.
        status = "D"
        If mblnReportCollectionComplete = False Then status = "C"
        ' Day, abbreviated month, year, then 12-hour time with AM/PM.
        strReportCollDate = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
        ' The status row is keyed by the domain, host or VM name, matching the branch chosen
        ' above. "DVDDrive" and TimeStamp select the same table prefix the collectors used.
        If mVariables.IS_RESOURCE_DOMAIN Then
            clsHyperVReporterData.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, _
                                                status, "DVDDrive", _
                                                TimeStamp, strReportCollDate)
        ElseIf mVariables.IS_RESOURCE_HOST Then
            clsHyperVReporterData.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, _
                                                status, "DVDDrive", _
                                                TimeStamp, strReportCollDate)

        ElseIf mVariables.IS_RESOURCE_VM Then
            clsHyperVReporterData.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, _
                                                status, "DVDDrive", _
                                                TimeStamp, strReportCollDate)
        End If
PrepareReport_Resume:
        ' Reached on both the normal and the error path, so the wait cursor is always restored
        ' before the method returns.
        Cursor.Current = Windows.Forms.Cursors.WaitCursor
        Exit Sub
PrepareReport_Error:
        WriteToLog(Err.Number, Err.Description, mstrModuleName, "PrepareReport")
        objProcessingDlg.CloseDialog()
        ' Resuming here skips the status write, so a failed run leaves no status row from this
        ' call.
        Resume PrepareReport_Resume
    End Sub

    ''' <summary>
    '''  This function will collect the DVD drive information of the VMs on the listed hosts.
    ''' </summary>
    Private Sub GetDVDDriveReport(ByVal iOption As Short, ByVal strDatabaseName As String)
        ' These three are reset before every media lookup, so a failed lookup stores empty strings
        ' instead of the previous VM's values.
        Dim strMountedMedia As String = String.Empty, strController As String = String.Empty, strLocation As String = String.Empty
        ' rsTemp is the connection behind the insert recordset rsDBInfo. cnDBInfo holds the
        ' read-only host list cmdGenerateReport. Reading hosts and writing rows therefore use
        ' separate connections.
        Dim rsTemp As Object = Nothing, rsDBInfo As Object = Nothing, cnDBInfo As Object = Nothing
        Dim cmdGenerateReport As Object = Nothing
        Dim blnDBOpen As Boolean = False, blnDBInfoOpen As Boolean = False, blnRecordSet As Boolean = False, blnRSDBInfoOpen As Boolean = False
        Dim strComputersTable As String = ""
        Dim strDBName As String
        Dim strHostName As String
        Dim strDomainName As String
        Dim lngMyCounter As Integer
        Dim lngMaxRecords As Integer
        Dim myconnection As System.Management.ManagementScope = Nothing
        Dim myObjectPath As System.Management.ManagementPath = Nothing
        Dim strOSVesion As String = ""
        Dim strVMName As String = ""
        Dim IsHyperVInstalledinHostOS As Boolean
        ' Filled by IsHostPinging and stored as the error number when a host cannot be reached.
        Dim Result As Long
        ' Starts empty and is replaced per host by GetVMState's name-to-state dictionary.
        Dim vmstateDetailslectColl As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)

        Try

            Dim iRDMConnStatus As enumConMGRConnectionStatus = enumConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Base filter for every scan option. The profile option appends a second condition to
            ' it.
            Dim strQuery As String = "DomainName = " & Quotes(mstrDomainName)

            If iOption = enumScanQuery.CurrentDomain Then
                If EnumMode = enumADScan.enumAll Then
                    ' Runs ahead of reading tblServers, with the same "DVDDrive" and TimeStamp
                    ' prefix inputs.
                    clsHyperVReporterData.GetComputersInDomain(mstrDomainName, strDatabaseName, "DVDDrive", TimeStamp)
                    strDBName = strDatabaseName
                    strComputersTable = mGlob.GetSQLTablesPrefixName("DVDDrive", TimeStamp) & "tblServers"
                Else
                    strDBName = strDatabaseName
                    strComputersTable = mGlob.GetSQLTablesPrefixName("DVDDrive", TimeStamp) & "tblADServers"
                End If

            ElseIf iOption = enumScanQuery.CurrentSummary Then
                strDBName = strDatabaseName
                strComputersTable = mGlob.GetSQLTablesPrefixName("DVDDrive", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iOption = enumScanQuery.UseCurrentProfileSelectedrecord Then
                strDBName = strDatabaseName
                strComputersTable = mGlob.GetSQLTablesPrefixName("DVDDrive", TimeStamp) & "tblProfileComputerList"
                ' Profile scans also filter on the saved profile name.
                strQuery = strQuery & " AND [Profile Name] = " & Quotes(Me.mstrScanProfileName)
            End If
            ' A profile scan builds, for example, SELECT * from <prefix>tblProfileComputerList
            ' WHERE DomainName = <quoted domain> AND [Profile Name] = <quoted profile>.
            Dim strSQL As String = "SELECT * from " & strComputersTable & " WHERE " & strQuery

            'Set the ProgressBar Properties
            lngMaxRecords = clsHyperVReporterData.GetRecordCount(strComputersTable, strDatabaseName, "DVDDrive", strQuery)
            objProcessingDlg.SetMaxProgressBarValue(lngMaxRecords)

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngMyCounter, lngMaxRecords)
            ' BackEndDatabase 0 uses the OpenConnection/OpenRecordSet path with explicit cursor
            ' and lock settings. Any other value uses the Ex variants, and the matching Close
            ' calls below follow the same switch.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnDBOpen = mGlob.OpenConnection(rsTemp, strDatabaseName)
                ' WHERE 1=2 is always false, so the recordset holds no rows and is used only to
                ' append rows through AddNew/Update.
                blnRecordSet = mGlob.OpenRecordSet(rsDBInfo, ("select * from " & mGlob.GetSQLTablesPrefixName("DVDDrive", TimeStamp) & "tblVMDVDDriveInfo where 1=2"), rsTemp, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                blnDBInfoOpen = mGlob.OpenConnection(cnDBInfo, strDatabaseName)
                ' The host list is forward-only and read-only; the loop below moves through it
                ' once with MoveNext.
                blnRSDBInfoOpen = mGlob.OpenRecordSet(cmdGenerateReport, strSQL, cnDBInfo, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnDBOpen = mGlob.OpenDBConnectionEx(rsTemp, strDatabaseName)
                blnRecordSet = mGlob.OpenRecordsetEx(rsTemp, rsDBInfo, ("select * from " & mGlob.GetSQLTablesPrefixName("DVDDrive", TimeStamp) & "tblVMDVDDriveInfo where 1=2"))
                blnDBInfoOpen = mGlob.OpenDBConnectionEx(cnDBInfo, strDatabaseName)
                blnRSDBInfoOpen = mGlob.OpenRecordsetEx(cnDBInfo, cmdGenerateReport, strSQL)
            End If

            ' The nested checks mirror the order of opening, so each object is closed only if it
            ' was opened, and in reverse order.
            If blnDBOpen = True Then
                If blnRecordSet Then
                    If blnDBInfoOpen Then
                        If blnRSDBInfoOpen Then
                            ' The loop stops at the end of the host list or as soon as the cancel
                            ' handler has set the flag.
                            While (Not mblnReportCollectionCanceled And Not cmdGenerateReport.EOF)
                                Try
                                    ' Pending window messages are handled first, which lets a
                                    ' cancel click raise the event that sets the flag.
                                    If ModuleGeneral.GetInputState Then System.Windows.Forms.Application.DoEvents()
                                    ' Reset per host, so a failure before the scope is built does
                                    ' not reuse the previous host's connection.
                                    myconnection = Nothing
                                    myObjectPath = Nothing
                                    strHostName = cmdGenerateReport("Host Name").Value
                                    strDomainName = cmdGenerateReport("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))
                                    Result = 0
                                    'Check if computer exist and was able to connect to
                                    If clsHyperVReporterData.IsHostPinging(strHostName, Result) = True Then
                                        ' A host that is not a hosting system jumps to SKIP_VM,
                                        ' still inside the Try, so the progress counter and
                                        ' MoveNext below still run.
                                        If clsHyperVReporterData.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = False Then
                                            GoTo SKIP_VM
                                        End If

                                        strOSVesion = clsHyperVReporterData.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                                        ' Versions starting with 6.0 or 6.1 use the
                                        ' root\virtualization namespace and GetMountedMediaforV.
                                        ' All other versions use root\virtualization\v2 and
                                        ' GetMountedMedia.
                                        If strOSVesion.StartsWith("6.0") Or strOSVesion.StartsWith("6.1") Then
                                            myconnection = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                                            IsHyperVInstalledinHostOS = False
                                        Else
                                            myconnection = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            IsHyperVInstalledinHostOS = True
                                        End If

                                        ' WMI does not accept user credentials for a local
                                        ' connection, so they are attached only when both are set
                                        ' and the host is not this machine.
                                        If (Not String.IsNullOrEmpty(mstrUserName)) And (Not String.IsNullOrEmpty(mstrPassword)) And (Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                                            myconnection.Options.Username = mstrUserName
                                            myconnection.Options.Password = mstrPassword
                                        End If
                                        ' A failed Connect throws. The per-host Catch then records
                                        ' an error row and the loop moves on to the next host.
                                        myconnection.Connect()
                                        ' When the scope is not connected, nothing is written for
                                        ' this host and no error row is added.
                                        If myconnection.IsConnected Then
                                            vmstateDetailslectColl = clsHyperVReporterData.GetVMState(strHostName, mstrUserName, mstrPassword, strOSVesion, "", Nothing)

                                            If vmstateDetailslectColl IsNot Nothing Then
                                                If vmstateDetailslectColl.Count > 0 Then
                                                    For Each aKeyval As Generic.KeyValuePair(Of String, String) In vmstateDetailslectColl
                                                        strVMName = aKeyval.Key
                                                        ' The entry whose name equals the host name
                                                        ' (case-insensitive) is skipped, so only the
                                                        ' remaining entries become rows.
                                                        If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then

                                                            ' The row is started before the media lookup.
                                                            ' Because that lookup has its own Catch, a lookup
                                                            ' failure still ends in Update with empty media
                                                            ' fields.
                                                            rsDBInfo.AddNew()
                                                            'Fill the Database with the information collected earlier
                                                            rsDBInfo("DomainName") = strDomainName
                                                            Dim strVMNames As String() = {strVMName}
                                                            strMountedMedia = ""
                                                            strController = ""
                                                            strLocation = ""
                                                            Try
                                                                If IsHyperVInstalledinHostOS Then
                                                                    HyperVCommonUtilities.VMSummaryInformation.GetMountedMedia(strVMName, myconnection, strMountedMedia, strController, strLocation)
                                                                Else
                                                                    HyperVCommonUtilities.VMSummaryInformation.GetMountedMediaforV(strVMName, myconnection, strMountedMedia, strController, strLocation)
                                                                End If
                                                            Catch ex As Exception
                                                                ' The lookup failure is recorded against the VM
                                                                ' name, while the log line carries the host name.
                                                                clsHyperVReporterData.SetErrorInfo(strDatabaseName, strVMName, mstrTabName, mstrTabName, Err.Number, _
                                                                                         Err.Description, mstrModuleName, "GetDVDDriveReport", _
                                                                                         "DVDDrive", TimeStamp)
                                                                WriteToLog(Err.Number, ex.Message & " - " & strHostName, mstrModuleName, _
                                                                                        "GetDVDDriveReport")
                                                            End Try


                                                            rsDBInfo("Host Name") = strHostName
                                                            rsDBInfo("VM Name") = strVMName
                                                            ' The state comes straight from GetVMState's
                                                            ' dictionary value for this VM.
                                                            rsDBInfo("State") = aKeyval.Value
                                                            rsDBInfo("Mounted Media") = strMountedMedia
                                                            rsDBInfo("Controller") = strController
                                                            rsDBInfo("Location") = strLocation
                                                            'Get the Collection Status and Collection date as on
                                                            rsDBInfo("Status Recorded as on") = DateTime.Now
                                                            ' Update commits one row per VM. An exception
                                                            ' between AddNew and here goes to the per-host
                                                            ' Catch, skipping this host's remaining VMs.
                                                            rsDBInfo.Update()
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' An unreachable host gets an error row carrying the ping
                                        ' result code instead of any VM rows.
                                        clsHyperVReporterData.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Result, _
                                                   "Unable to Bind to computer", mstrModuleName, "GetDVDDriveReport", _
                                                                 "DVDDrive", TimeStamp)


                                    End If

' Target of the GoTo above. It is followed directly by the Catch, so control falls through to the
' counter and MoveNext.
SKIP_VM:
                                Catch ex As Exception
                                    ' Any other per-host exception is recorded and logged, and the
                                    ' loop still advances to the next host.
                                    clsHyperVReporterData.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, _
                                               Err.Description, mstrModuleName, "GetDVDDriveReport", _
                                                                 "DVDDrive", TimeStamp)
                                    WriteToLog(Err.Number, ex.Message & " - " & strHostName, mstrModuleName, _
                                                            "GetDVDDriveReport1")
                                End Try
                                ' The counter advances once per host row, whether the host
                                ' succeeded, was skipped or failed.
                                lngMyCounter = lngMyCounter + 1
                                objProcessingDlg.SetProgress(lngMyCounter, lngMaxRecords)
                                cmdGenerateReport.MoveNext()
                            End While
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                mGlob.CloseRecordset(cmdGenerateReport, True)
                            Else
                                mGlob.CloseRecordsetEx(cmdGenerateReport)
                            End If
                        End If
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            mGlob.CloseConnection(cnDBInfo)
                        Else
                            mGlob.CloseDBConnectionEx(cnDBInfo)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        mGlob.CloseRecordset(rsDBInfo, True)
                    Else
                        mGlob.CloseRecordsetEx(rsDBInfo)
                    End If
                ElseIf blnDBInfoOpen Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        mGlob.CloseConnection(cnDBInfo)
                    Else
                        mGlob.CloseDBConnectionEx(cnDBInfo)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.CloseConnection(rsTemp)
                Else
                    mGlob.CloseDBConnectionEx(rsTemp)
                End If
            End If

        Catch ex As Exception
            ' Failures outside the per-host loop, such as while building the query or opening the
            ' database, are only logged.
            WriteToLog(Err.Number, ex.Message, mstrModuleName, "GetDVDDriveReport2")

        End Try

    End Sub

    ''' <summary>
    ''' This function will collect the DVD drive information of the VMs on the selected host.
    ''' </summary>
    Private Sub GetDVDDriveReportForHost(ByVal strDatabaseName As String)
        Dim strMountedMedia As String = String.Empty, strController As String = String.Empty, strLocation As String = String.Empty
        Dim rsTemp As Object = Nothing, rsDBInfo As Object = Nothing
        Dim blnDBOpen As Boolean = False, blnRecordSet As Boolean = False
        Dim strVMName As String = ""
        Dim myconnection As System.Management.ManagementScope = Nothing
        Dim myObjectPath As System.Management.ManagementPath = Nothing
        Dim strHostName As String = ""
        Dim strDomainName As String = ""

        Dim lngMyCounter As Integer
        Dim lngMaxRecords As Integer
        Dim strOSVesion As String = ""
        Dim IsHyperVInstalledinHostOS As Boolean
        Dim Result As Long
        Dim vmstateDetailslectColl As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)

        Try

            Dim iRDMConnStatus As enumConMGRConnectionStatus = enumConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            myconnection = Nothing
            myObjectPath = Nothing

            ' The single host and domain come from the properties rather than from a table.
            strHostName = mstrHostName
            strDomainName = mstrDomainName

            Result = 0
            If clsHyperVReporterData.IsHostPinging(strHostName, Result) = True Then
                ' When this is False, the code falls through to the progress setup with the
                ' dictionary still empty. The database is then opened and closed and no row is
                ' written.
                If clsHyperVReporterData.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True Then
                    strOSVesion = clsHyperVReporterData.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    If strOSVesion.StartsWith("6.0") Or strOSVesion.StartsWith("6.1") Then
                        myconnection = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                        IsHyperVInstalledinHostOS = False
                    Else
                        myconnection = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        IsHyperVInstalledinHostOS = True
                    End If

                    If (Not String.IsNullOrEmpty(mstrUserName)) And (Not String.IsNullOrEmpty(mstrPassword)) And (Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        myconnection.Options.Username = mstrUserName
                        myconnection.Options.Password = mstrPassword
                    End If
                    myconnection.Connect()
                    If myconnection.IsConnected Then
                        vmstateDetailslectColl = clsHyperVReporterData.GetVMState(strHostName, mstrUserName, mstrPassword, strOSVesion, "", Nothing)
                        ' When there are no VM states, the method exits before the progress bar is
                        ' set or the database is opened.
                        If vmstateDetailslectColl IsNot Nothing AndAlso vmstateDetailslectColl.Count > 0 Then
                            ' The maximum counts every entry, including the host's own, which the
                            ' loop also counts. With three entries, one of them the host, two rows
                            ' are written and progress reaches 3 of 3.
                            lngMaxRecords = vmstateDetailslectColl.Count
                        Else
                            Exit Sub
                        End If
                    End If
                End If
            Else
                ' An unreachable host gets one error row with the ping result code, and nothing
                ' else happens.
                clsHyperVReporterData.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Result, _
                           "Unable to Bind to computer", mstrModuleName, "GetDVDDriveReportForHost", _
                                                                 "DVDDrive", TimeStamp)

                Exit Sub
            End If
            'Set the ProgressBar Properties
            objProcessingDlg.SetMaxProgressBarValue(lngMaxRecords)

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngMyCounter, lngMaxRecords)
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnDBOpen = mGlob.OpenConnection(rsTemp, strDatabaseName)
                blnRecordSet = mGlob.OpenRecordSet(rsDBInfo, ("select * from " & mGlob.GetSQLTablesPrefixName("DVDDrive", TimeStamp) & "tblVMDVDDriveInfo where 1=2"), rsTemp, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnDBOpen = mGlob.OpenDBConnectionEx(rsTemp, strDatabaseName)
                blnRecordSet = mGlob.OpenRecordsetEx(rsTemp, rsDBInfo, ("select * from " & mGlob.GetSQLTablesPrefixName("DVDDrive", TimeStamp) & "tblVMDVDDriveInfo where 1=2"))
            End If
            If blnDBOpen = True Then
                If blnRecordSet Then
                    ' One Try covers the whole loop, so an exception on one VM stops the remaining
                    ' VMs. The recordset is still closed below.
                    Try
                        ' Pending input is processed once per VM, so a cancel can take effect.
                        For Each aKeyVal As Generic.KeyValuePair(Of String, String) In vmstateDetailslectColl
                            If ModuleGeneral.GetInputState Then System.Windows.Forms.Application.DoEvents()
                            ' After a cancel, the remaining entries are still iterated but nothing
                            ' is written, and the counter stops advancing.
                            If Not mblnReportCollectionCanceled Then
                                strVMName = aKeyVal.Key
                                ' The host's own entry is skipped using a case-insensitive
                                ' comparison, as in the domain scan.
                                If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then

                                    ' The row is started before the lookup, so a lookup failure
                                    ' still stores a row with empty media fields.
                                    rsDBInfo.AddNew()
                                    'Fill the Database with the information collected earlier
                                    rsDBInfo("DomainName") = strDomainName
                                    Dim strVMNames As String() = {strVMName}
                                    strMountedMedia = ""
                                    strController = ""
                                    strLocation = ""
                                    Try
                                        If IsHyperVInstalledinHostOS Then
                                            HyperVCommonUtilities.VMSummaryInformation.GetMountedMedia(strVMName, myconnection, strMountedMedia, strController, strLocation)
                                        Else
                                            HyperVCommonUtilities.VMSummaryInformation.GetMountedMediaforV(strVMName, myconnection, strMountedMedia, strController, strLocation)
                                        End If
                                    Catch ex As Exception
                                        clsHyperVReporterData.SetErrorInfo(strDatabaseName, strVMName, mstrTabName, mstrTabName, Err.Number, _
                                                                 Err.Description, mstrModuleName, "GetDVDDriveReport", _
                                                                 "DVDDrive", TimeStamp)
                                        WriteToLog(Err.Number, ex.Message & " - " & strHostName, mstrModuleName, _
                                                       "GetDVDDriveReportForHost")
                                    End Try


                                    rsDBInfo("Host Name") = strHostName
                                    rsDBInfo("VM Name") = strVMName
                                    rsDBInfo("State") = aKeyVal.Value
                                    rsDBInfo("Mounted Media") = strMountedMedia
                                    rsDBInfo("Controller") = strController
                                    rsDBInfo("Location") = strLocation
                                    'Get the Collection Status and Collection date as on
                                    rsDBInfo("Status Recorded as on") = DateTime.Now
                                    rsDBInfo.Update()
                                End If

                                ' The counter sits outside the host-name check, so the skipped
                                ' host entry also counts toward progress.
                                lngMyCounter = lngMyCounter + 1
                                objProcessingDlg.SetProgress(lngMyCounter, lngMaxRecords)
                            End If
                        Next

                    Catch ex As Exception
                        ' A loop-level failure is recorded against the host rather than a specific
                        ' VM.
                        clsHyperVReporterData.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, _
                                               Err.Description, mstrModuleName, "GetDVDDriveReportForHost", _
                                                                 "DVDDrive", TimeStamp)
                        WriteToLog(Err.Number, ex.Message & " - " & strHostName, mstrModuleName, _
                                                "GetDVDDriveReportForHost")
                    End Try


                    If ADConnectionManager.BackEndDatabase = 0 Then
                        mGlob.CloseRecordset(rsDBInfo, True)
                    Else
                        mGlob.CloseRecordsetEx(rsDBInfo)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.CloseConnection(rsTemp)
                Else
                    mGlob.CloseDBConnectionEx(rsTemp)
                End If
            End If

        Catch ex As Exception
            ' Failures while connecting or opening the database are only logged, with no error
            ' row.
            WriteToLog(Err.Number, ex.Message, mstrModuleName, _
                       "GetDVDDriveReportForHost")


        End Try

    End Sub

    ''' <summary>
    ''' This routine collects the DVD drive information of the selected VM.
    ''' </summary>
    Private Sub GetDVDDriveReportforVM(ByVal strDatabaseName As String)

        Dim strMountedMedia As String = String.Empty, strController As String = String.Empty, strLocation As String = String.Empty
        Dim rsTemp As Object = Nothing, rsDBInfo As Object = Nothing
        Dim blnDBOpen As Boolean = False, blnRecordSet As Boolean = False
        Dim strVMName As String = ""
        Dim myconnection As System.Management.ManagementScope = Nothing
        Dim myObjectPath As System.Management.ManagementPath = Nothing
        Dim strHostName As String = ""
        Dim strDomainName As String = ""

        Dim lngMyCounter As Integer
        Dim lngMaxRecords As Integer
        Dim strOSVesion As String = ""
        Dim IsHyperVInstalledinHostOS As Boolean
        Dim Result As Long
        Dim vmstateDetailslectColl As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)

        Try

            Dim iRDMConnStatus As enumConMGRConnectionStatus = enumConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            myconnection = Nothing
            myObjectPath = Nothing

            strHostName = mstrHostName
            strDomainName = mstrDomainName
            ' PrepareReport may have set mstrVMName from the schedule list just before this call,
            ' so each scheduled VM reconnects to the host and fetches state again.
            strVMName = mstrVMName

            Result = 0
            If clsHyperVReporterData.IsHostPinging(strHostName, Result) = True Then
                If clsHyperVReporterData.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True Then
                    strOSVesion = clsHyperVReporterData.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' The namespace and lookup choice follow the same version rule as the other
                    ' collectors.
                    If strOSVesion.StartsWith("6.0") Or strOSVesion.StartsWith("6.1") Then
                        myconnection = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                        IsHyperVInstalledinHostOS = False
                    Else
                        myconnection = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        IsHyperVInstalledinHostOS = True
                    End If

                    ' Credentials are attached only for a remote host with both user name and
                    ' password set.
                    If (Not String.IsNullOrEmpty(mstrUserName)) And (Not String.IsNullOrEmpty(mstrPassword)) And (Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        myconnection.Options.Username = mstrUserName
                        myconnection.Options.Password = mstrPassword
                    End If
                    myconnection.Connect()
                    If myconnection.IsConnected Then
                        vmstateDetailslectColl = clsHyperVReporterData.GetVMState(strHostName, mstrUserName, mstrPassword, strOSVesion, "", Nothing)
                        If vmstateDetailslectColl IsNot Nothing AndAlso vmstateDetailslectColl.Count > 0 Then
                            ' Exactly one VM is collected, so the progress maximum is 1 whenever
                            ' the host returned any states.
                            lngMaxRecords = 1
                        Else
                            Exit Sub
                        End If
                    Else
                        ' Unlike the host collector, a scope that is not connected gets an error
                        ' row here, built from the current Err values, and the method exits.
                        clsHyperVReporterData.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, _
                        Err.Description, mstrModuleName, "GetDVDDriveReportforVM", _
                                                                 "DVDDrive", TimeStamp)
                        Exit Sub

                    End If

                End If
            Else
                ' An unreachable host gets an error row with the ping result code, and the method
                ' exits.
                clsHyperVReporterData.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Result, _
                           "Unable to Bind to computer", mstrModuleName, "GetDVDDriveReportforVM", _
                                                                 "DVDDrive", TimeStamp)

                Exit Sub
            End If
            'Set the ProgressBar Properties
            objProcessingDlg.SetMaxProgressBarValue(lngMaxRecords)

            ' The description names the VM rather than the domain.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(lngMyCounter, lngMaxRecords)
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnDBOpen = mGlob.OpenConnection(rsTemp, strDatabaseName)
                blnRecordSet = mGlob.OpenRecordSet(rsDBInfo, ("select * from " & mGlob.GetSQLTablesPrefixName("DVDDrive", TimeStamp) & "tblVMDVDDriveInfo where 1=2"), rsTemp, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnDBOpen = mGlob.OpenDBConnectionEx(rsTemp, strDatabaseName)
                blnRecordSet = mGlob.OpenRecordsetEx(rsTemp, rsDBInfo, ("select * from " & mGlob.GetSQLTablesPrefixName("DVDDrive", TimeStamp) & "tblVMDVDDriveInfo where 1=2"))
            End If
            If blnDBOpen = True Then
                If blnRecordSet Then

                    Try
                        ' Pending input is handled once, before the single VM, so a cancel is seen
                        ' only if it is already queued.
                        If ModuleGeneral.GetInputState Then System.Windows.Forms.Application.DoEvents()
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, mstrVMName))
                        ' This comparison is ordinal and case-sensitive, unlike the
                        ' case-insensitive host check in the other two collectors. The cancel flag
                        ' is checked only once here.
                        If Not String.Equals(mstrVMName, strHostName) And (Not mblnReportCollectionCanceled) Then

                            ' The row is started before the lookup, so a lookup failure still
                            ' stores empty media fields.
                            rsDBInfo.AddNew()
                            'Fill the Database with the information collected earlier
                            rsDBInfo("DomainName") = strDomainName
                            Dim strVMNames As String() = {strVMName}
                            strMountedMedia = ""
                            strController = ""
                            strLocation = ""
                            Try
                                If IsHyperVInstalledinHostOS Then
                                    HyperVCommonUtilities.VMSummaryInformation.GetMountedMedia(strVMName, myconnection, strMountedMedia, strController, strLocation)
                                Else
                                    HyperVCommonUtilities.VMSummaryInformation.GetMountedMediaforV(strVMName, myconnection, strMountedMedia, strController, strLocation)
                                End If
                            Catch ex As Exception
                                clsHyperVReporterData.SetErrorInfo(strDatabaseName, strVMName, mstrTabName, mstrTabName, Err.Number, _
                                                         Err.Description, mstrModuleName, "GetDVDDriveReport", _
                                                         "DVDDrive", TimeStamp)
                                WriteToLog(Err.Number, ex.Message & " - " & strHostName, mstrModuleName, _
                                               "GetDVDDriveReportForVM")
                            End Try


                            rsDBInfo("Host Name") = strHostName
                            rsDBInfo("VM Name") = strVMName
                            ' Item throws if mstrVMName is not a key in the returned dictionary.
                            ' The Catch below then records an error, and Update is never reached
                            ' for this row.
                            rsDBInfo("State") = vmstateDetailslectColl.Item(mstrVMName).ToString
                            rsDBInfo("Mounted Media") = strMountedMedia
                            rsDBInfo("Controller") = strController
                            rsDBInfo("Location") = strLocation

                            'Get the Collection Status and Collection date as on
                            rsDBInfo("Status Recorded as on") = DateTime.Now
                            rsDBInfo.Update()
                            ' The counter reaches 1 only after a successful Update, which fills
                            ' the bar.
                            lngMyCounter = lngMyCounter + 1
                            objProcessingDlg.SetProgress(lngMyCounter, lngMaxRecords)

                        End If

                    Catch ex As Exception
                        ' Errors while filling or updating the row are recorded against the host
                        ' name.
                        clsHyperVReporterData.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, _
                                               Err.Description, mstrModuleName, "GetDVDDriveReportforVM", _
                                                                 "DVDDrive", TimeStamp)
                        WriteToLog(Err.Number, ex.Message & " - " & strHostName, mstrModuleName, _
                                                "GetDVDDriveReportForVM1")
                    End Try

                    ' The recordset and then the connection are closed, each only if it was
                    ' opened.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        mGlob.CloseRecordset(rsDBInfo, True)
                    Else
                        mGlob.CloseRecordsetEx(rsDBInfo)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    mGlob.CloseConnection(rsTemp)
                Else
                    mGlob.CloseDBConnectionEx(rsTemp)
                End If
            End If

        Catch ex As Exception
            ' Failures while connecting or opening the database are only logged, with no error
            ' row.
            WriteToLog(Err.Number, ex.Message, mstrModuleName, "GetDVDDriveReportForVM2")

        End Try

    End Sub

End Class
