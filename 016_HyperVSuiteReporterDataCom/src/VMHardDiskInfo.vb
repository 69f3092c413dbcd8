' Collects Hyper-V virtual hard disk details and the file-system permissions on those disk files
' over WMI, and appends them as rows to report tables whose names carry the HardDisk prefix for
' the current TimeStamp. A caller sets the credential, host, domain, VM and path properties, then
' calls CollectData, which stores the report parameters and shows the progress dialog.
' PrepareReport needs that dialog, and it picks one collection routine from the tab name
' ("Summary" or "Permissions") and the resource kind (domain, host or VM). Domain routines walk a
' host list read from the database, while host and VM routines work on the single host held in
' mstrHostName. Every routine polls a shared cancel flag set by the dialog's cancel event, and
' PrepareReport ends by writing a completed or canceled status for the report.
Imports System.Management
Imports System.Runtime.InteropServices
Imports Hyper_V_Suite_Common
Imports Utilities = ARKWECommon.Utilities

''' <summary>
''' Registered for COM under a ProgId so a late-bound client can create it by name. The expected
''' order is: set the write-only properties, call CollectData, and only then run PrepareReport. The
''' properties store values without checking them, so a wrong host name or credential shows up later
''' as a failed ping, host check or WMI connection, not when the property is set.
''' </summary>
<ProgId("ComputerStatusInfo_NET.VMHardDiskInfo")>
Public Class VMHardDiskInfo : Inherits DataCollectionBase

    ''' <summary>
    ''' Passed as the module name to WriteToLog and SetErrorInfo, so every log entry and error
    ''' record from this class can be traced to it.
    ''' </summary>
    Private Const mstrModuleName As String = "DataCollection-VMHardDiskInfo"
    ''' <summary>
    ''' Declared WithEvents so objProcessingDlg_onReportCollectionCanceled receives the dialog's
    ''' cancel event. Only CollectData creates the dialog, and PrepareReport and every collection
    ''' routine call methods on it, so none of them may run before CollectData has assigned it.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProgressDlg
    ''' <summary>
    ''' Filled by CollectData from its optional argument; only the domain routines read it, and only
    ''' when the scan option is 2, to narrow the host list to rows of that profile.
    ''' </summary>
    Private strScanProfileName As String
    Private xConnectionMGRObject As Object
    Private mDefaultAction As Integer
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so in host mode PrepareReport sees a count of
    ''' zero and makes one pass for the configured host unless a caller supplies names. The setter
    ''' may still replace it with Nothing, and PrepareReport checks for that case too.
    ''' </summary>
    Private mlstScheduleVMCollection As List(Of String) = New List(Of String)

    'intern property for caching Enum Mode
    Public Property EnumMode() As Integer

    ''' <summary>
    ''' Supplies the names PrepareReport loops over in host mode; each entry is copied into
    ''' mstrVMName before the routine for that entry runs. The setter keeps the caller's list object
    ''' itself, so later changes the caller makes to that list are seen by PrepareReport.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection As List(Of String)

        Set(ByVal value As List(Of String))
            mlstScheduleVMCollection = value
        End Set

    End Property

    Public WriteOnly Property ConnectionMGRObject As Object

        Set(ByVal value As Object)
            xConnectionMGRObject = value
        End Set

    End Property

    ''' <summary>
    ''' Reading returns the stored folder; writing also copies it into modGlobal.gstrAppPath, so
    ''' code that reads the global sees the same folder that CurrentPath builds paths from.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            modGlobal.gstrAppPath = Value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property

    ''' <summary>
    ''' mstrHostName is the machine the host-mode and VM-mode routines ping, check and query, and in
    ''' host mode it also keys the final status record. The domain routines do not use it; they take
    ''' each host name from the database list.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property

    ''' <summary>
    ''' Paired with ConnectAsUser. The pair is passed to the host checks and VM state query, and is
    ''' applied to the WMI scope only when both values are non-empty and the target is not the local
    ''' machine by name.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' In domain mode this value becomes the WHERE filter on the host list and keys the status
    ''' record; in host and VM modes it is written unchanged into every row's DomainName column.
    ''' </summary>
    Public WriteOnly Property DomainName() As String
        Set(ByVal value As String)
            mstrDomainName = value
        End Set
    End Property

    ''' <summary>
    ''' Names the one VM the VM-mode routines collect. PrepareReport also overwrites it with each
    ''' scheduled entry in host mode, so after a scheduled run it holds the last entry of the list.
    ''' </summary>
    Public WriteOnly Property VMName() As String
        Set(ByVal Value As String)
            mstrVMName = Value
        End Set
    End Property

    ''' <summary>
    ''' With an empty user name no explicit credentials are set on the WMI scope, so the connection
    ''' runs under the identity of the current process.
    ''' </summary>
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property

    ''' <summary>
    ''' Joins the application folder and a file name, adding a backslash only when the folder does
    ''' not already end with one. Folder "Reports" with file "a.mdb" gives "Reports\a.mdb", and
    ''' folder "Reports\" gives the same result. strFileName is passed ByRef but is only read.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        CurrentPath = mstrAppPath & IIf(Not Right(mstrAppPath, 1) = "\", "\", "") & strFileName
    End Function

    ''' <summary>
    ''' Stores the report parameters in shared fields, then shows the progress dialog modally, so
    ''' the call returns only after the dialog closes. A window handle of zero marks a scheduled
    ''' run. Any error raised here is written to the log under "CollectData" and is not passed back
    ''' to the caller.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, _
        ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, _
        ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        On Error GoTo ErrHand

        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        Me.strScanProfileName = strScanProfileName

        ' A new dialog for each call. It receives this object as DataCollectorObject, so it holds
        ' a reference back to the collector, and PrepareReport later closes it through
        ' CloseDialog.
        objProcessingDlg = New ProgressDlg
        Dim objProgDlg As ProgressDialogHelper = New ProgressDialogHelper
        objProcessingDlg.ProgressDialog = objProgDlg
        objProcessingDlg.DataCollectorObject = Me
        ' No owning window handle is taken to mean an unattended scheduled run; the flag is handed
        ' to the dialog before it is shown.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True
        ' ShowDialog blocks until the dialog closes, so the helper is disposed only after
        ' collection has finished or been canceled.
        objProcessingDlg.ShowDialog()
        objProgDlg.Dispose()

        Exit Sub
ErrHand:
        WriteToLog(Err.Number, Err.Description, mstrModuleName, "CollectData")
    End Sub

    ''' <summary>
    ''' Picks one collection routine from the tab name and the resource kind, closes the dialog,
    ''' then writes the report's collection status. The tab name is trimmed but compared
    ''' case-sensitively, so any value other than exactly "Summary" or "Permissions" runs no
    ''' collection and still gets a status. It needs the objProcessingDlg that CollectData creates.
    ''' </summary>
    Public Sub PrepareReport()
        On Error GoTo ErrHand
        Dim strCollectionTime As String = String.Empty
        Dim strCollectionStatus As String
        ' Cancel is enabled before any work starts, so the onReportCollectionCanceled handler can
        ' set the flag that each routine checks between hosts or VMs.
        objProcessingDlg.EnableCancelButton(True)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")
        ' The normal cursor is shown while collecting; ExitHere sets the wait cursor on both the
        ' normal and the error exit.
        System.Windows.Forms.Cursor.Current = Cursors.Default

        Select Case mstrTabName.Trim
            Case "Summary"
                ' The resource flags are tested in a fixed order, domain then host then VM, so if
                ' more than one were set only the first matching branch would run.
                If IS_RESOURCE_DOMAIN Then
                    GetHardDiskReport(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    ' With a non-empty schedule list the host routine runs once per entry, and
                    ' each entry is copied into mstrVMName first. With a list that is Nothing or
                    ' empty, it runs once for the configured host.
                    If Not IsNothing(mlstScheduleVMCollection) Then
                        If mlstScheduleVMCollection.Count >= 1 Then
                            For Each strHostName As String In mlstScheduleVMCollection
                                mstrVMName = strHostName
                                GetHardDiskReportForHost(mstrReportDBName)
                            Next
                        Else
                            GetHardDiskReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetHardDiskReportForHost(mstrReportDBName)
                    End If

                ElseIf IS_RESOURCE_VM Then
                    ' VM mode collects only the disks of mstrVMName on mstrHostName.
                    GetHardDiskReportforVM(mstrReportDBName)
                End If
            Case "Permissions"
                If IS_RESOURCE_DOMAIN Then
                    CollectPermissionforharddisk(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    ' For permissions, a non-empty schedule list switches to the per-VM routine,
                    ' so each entry is treated as one VM on the configured host. Without a list,
                    ' the host routine covers every VM that host reports.
                    If Not IsNothing(mlstScheduleVMCollection) Then
                        If mlstScheduleVMCollection.Count >= 1 Then
                            For Each strHostName As String In mlstScheduleVMCollection
                                mstrVMName = strHostName
                                CollectPermissionforVMHardDisk(mstrReportDBName)
                            Next
                        Else
                            CollectPermissionforVMHardDiskforHost(mstrReportDBName)
                        End If
                    Else
                        CollectPermissionforVMHardDiskforHost(mstrReportDBName)
                    End If

                ElseIf IS_RESOURCE_VM Then
                    CollectPermissionforVMHardDisk(mstrReportDBName)
                End If
        End Select

        ' The dialog is closed before the status is written, so no progress is shown while the
        ' status record is saved.
        objProcessingDlg.CloseDialog()

        ' A canceled run never sets the complete flag here, so the status below becomes "C". A run
        ' that was not canceled is marked complete even if some hosts failed, because those
        ' failures were already recorded host by host through SetErrorInfo.
        If Not mblnReportCollectionCanceled Then
            mblnReportCollectionComplete = True
        End If

        strCollectionStatus = "D" 'Default completed diplay
        If mblnReportCollectionComplete = False Then
            strCollectionStatus = "C"
        End If

        ' Uses a twelve-hour clock with an AM/PM marker and an abbreviated month name, in the
        ' format of the current culture.
        strCollectionTime = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
        ' The status is keyed by the domain, host or VM name to match the resource kind; if none
        ' of the three flags is set, no status is written at all.
        If IS_RESOURCE_DOMAIN Then
            HypervManagementInfoWrapper.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, _
                mstrReportDBName, strCollectionStatus, "HardDisk", TimeStamp, strCollectionTime)
        ElseIf IS_RESOURCE_HOST Then
            HypervManagementInfoWrapper.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, _
                mstrReportDBName, strCollectionStatus, "HardDisk", TimeStamp, strCollectionTime)
        ElseIf IS_RESOURCE_VM Then
            HypervManagementInfoWrapper.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, _
                mstrReportDBName, strCollectionStatus, "HardDisk", TimeStamp, strCollectionTime)
        End If

ExitHere:
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Exit Sub
' On error the remaining steps, including the status update, are skipped; a log entry is written
' and the dialog is closed.
ErrHand:
        WriteToLog(Err.Number, Err.Description, mstrModuleName, "PrepareReport")
        objProcessingDlg.CloseDialog()
        Resume ExitHere
    End Sub

    ''' <summary>
    ''' Only sets the flag. Routines look at it at their next check, so the host or VM being
    ''' processed finishes before collection stops.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        ' Report Collection Canceled.
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Reads the domain's host list from a table chosen by iScanOption. For each host it connects
    ''' to the Hyper-V WMI namespace, gets the VMs and their states, and appends one tblHardDiskInfo
    ''' row per virtual disk. Two database connections are used: a read-only, forward-only one over
    ''' the host list and an updatable one over an empty result of the target table. A failure on
    ''' one host is recorded and the loop moves on; an error outside the loop is only logged.
    ''' </summary>
    Private Sub GetHardDiskReport(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        Try
            Dim enmConnectionStatus As modGlobal.ConMGRConnectionStatus
            Dim strVMName As String = String.Empty
            Dim strComputerSystem As String
            Dim blnDBConOpen As Boolean = False
            Dim blnDBRstOpen As Boolean = False
            Dim objDBCommand As Object = Nothing
            Dim objDBConnection As Object = Nothing
            Dim dbComanndNew As Object = Nothing
            Dim objDBRecordset As Object = Nothing
            Dim objDBRstNew As Object = Nothing
            Dim blnNewDBConOpen As Boolean = False
            Dim blnNewDBRstOpen As Boolean = False

            Dim strSQLDisks As String
            Dim strScanSQL As String = ""
            Dim iLoop As Integer
            Dim iRecordCount As Integer
            Dim strDomainName As String
            Dim strScanDomainName As String
            Dim lngNotPingError As Long
            Dim objManagementPath As ManagementPath
            Dim objManagementScope As ManagementScope

            ' Replaced for each host by the result of GetVMState; maps each VM name to its state
            ' text, which goes into the State column.
            Dim dicVMState As Generic.Dictionary(Of String, String)
            dicVMState = New Generic.Dictionary(Of String, String)

            Dim strWindowsVersion As String = String.Empty

            Dim dicLoggedUsers As Generic.Dictionary(Of String, LoggedOnUsersDetails)
            Dim lstPath As List(Of String) = Nothing
            Dim strHardDiskName As String = String.Empty
            Dim strHardDiskType As String = String.Empty
            Dim strFormat As String = String.Empty
            Dim strLocation As String = String.Empty
            Dim lngMaximumDiskSize As Long = 0
            Dim strParentpath As String = String.Empty
            Dim blnIsWindows2008 As Boolean = False
            Dim lngCurrentFileSize As Long = 0
            Dim strpath() As String = Nothing

            enmConnectionStatus = modGlobal.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Starts as the SQL filter on the domain. Inside the loop it is reused to hold each
            ' row's Domain Name value, so the filter must be fully built and used before the loop
            ' begins.
            strDomainName = "DomainName = " & Quotes(mstrDomainName)

            ' Option 0 scans the whole domain: with EnumMode 0, GetComputersInDomain runs first
            ' and tblServers is read; otherwise tblADServers is read as it is. Option 1 reads
            ' tblDomainSummaryHostsList, and option 2 reads tblProfileComputerList narrowed to one
            ' profile. Every table name gets the HardDisk prefix for this TimeStamp.
            If iScanOption = 0 Then
                If EnumMode = 0 Then
                    HypervManagementInfoWrapper.GetComputersInDomain(mstrDomainName, strDatabaseName, "HardDisk", TimeStamp)
                    strScanDomainName = strDatabaseName
                    strScanSQL = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblServers"
                Else
                    strScanDomainName = strDatabaseName
                    strScanSQL = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblADServers"
                End If
            ElseIf iScanOption = 1 Then
                strScanDomainName = strDatabaseName
                strScanSQL = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iScanOption = 2 Then
                strScanDomainName = strDatabaseName
                strScanSQL = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblProfileComputerList"
                ' The filter becomes the domain condition AND the quoted profile condition, so
                ' only hosts that match both appear in the list.
                strDomainName = strDomainName & " AND [Profile Name] = " & Quotes(strScanProfileName)
            End If

            ' Open recordset
            strSQLDisks = "SELECT * from " & strScanSQL & " WHERE " & strDomainName
            ' The count uses the same table and filter as the query above, so it sizes the
            ' progress bar to the number of hosts the loop will visit.
            iRecordCount = HypervManagementInfoWrapper.GetRecordCount(strScanSQL, strDatabaseName, "HardDisk", strDomainName)

            objProcessingDlg.SetMaxProgressBarValue(iRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            ' iLoop is still zero here, so the bar starts empty.
            objProcessingDlg.SetProgress(iLoop, iRecordCount)

            '' Get all the computers from the Resource table.
            ''   the resource type will be Host Name.
            '' Lookup for the connection information menu and
            '' use command object to get the hard disk information.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnDBConOpen = OpenConnection(objDBCommand, strDatabaseName)
                ' The condition 1=2 matches no row, so this recordset carries only the table's
                ' columns and is used purely to add rows with AddNew and Update. Optimistic
                ' locking makes it updatable.
                blnDBRstOpen = OpenRecordSet(objDBRecordset, "select * from " _
                & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskInfo where 1=2", objDBCommand, _
                mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                blnNewDBConOpen = OpenConnection(dbComanndNew, strDatabaseName)
                ' The host list is opened read-only and forward-only on its own connection, so
                ' stepping through it does not interfere with the recordset that adds rows.
                blnNewDBRstOpen = OpenRecordSet(objDBRstNew, strSQLDisks, dbComanndNew, _
                mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnDBConOpen = OpenDBConnectionEx(objDBCommand, strDatabaseName)
                blnDBRstOpen = OpenRecordsetEx(objDBCommand, objDBRecordset, "select * from " _
                & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskInfo where 1=2")
                blnNewDBConOpen = OpenDBConnectionEx(dbComanndNew, strDatabaseName)
                blnNewDBRstOpen = OpenRecordsetEx(dbComanndNew, objDBRstNew, strSQLDisks)
            End If

            ' Cleanup follows the nesting: host-list recordset, then its connection, then the
            ' row-adding recordset, then its connection. If the row-adding recordset did not open
            ' but the list connection did, the ElseIf branch still closes that connection.
            If blnDBConOpen Then
                If blnDBRstOpen Then

                    If blnNewDBConOpen Then
                        If blnNewDBRstOpen Then
                            ' Stops once the cancel flag is set or the host list is used up. The
                            ' flag is tested before each host, not inside one.
                            Do While (Not mblnReportCollectionCanceled) And (Not objDBRstNew.EOF)

                                Try
                                    ' DoEvents runs only when GetInputState reports pending input.
                                    ' This keeps the dialog and its cancel button responsive
                                    ' without pumping messages on every pass.
                                    If GetInputState() <> 0 Then
                                        Call System.Windows.Forms.Application.DoEvents()
                                    End If

                                    objManagementScope = Nothing
                                    objManagementPath = Nothing
                                    dicLoggedUsers = Nothing

                                    ' strDomainName is overwritten with this row's own domain,
                                    ' which is then used for the host check and written to the
                                    ' DomainName column.
                                    strComputerSystem = objDBRstNew("Host Name").Value
                                    strDomainName = objDBRstNew("Domain Name").Value

                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strComputerSystem))

                                    lngNotPingError = 0
                                    ' An unreachable host jumps to NextStep. That records the ping
                                    ' error code with SetErrorInfo and then leaves the Try, so the
                                    ' loop still moves on to the next row.
                                    If Not HypervManagementInfoWrapper.IsHostPinging(strComputerSystem, lngNotPingError) Then GoTo NextStep

                                    'Verify whether IP Address is of a Computer System or not
                                    If Not HypervManagementInfoWrapper.IsHostingComputerSystem(strComputerSystem, mstrUserName, mstrPassword, strDomainName) Then GoTo NextHost

                                    ' The version text decides both the WMI namespace and which
                                    ' pair of disk helpers runs for every VM of this host.
                                    strWindowsVersion = HypervManagementInfoWrapper.GetWindowsVersion(strComputerSystem, mstrUserName, mstrPassword)

                                    ' Versions starting with 6.0 or 6.1 use root\virtualization
                                    ' with a False flag, which selects GetVirtualHardDiskPathforV
                                    ' and GetVirtualHardDiskInfoForV. Any other version uses
                                    ' root\virtualization\v2 with a True flag, which selects
                                    ' GetvirtualHardDiskPath and GetVirtualHardDiskSettings.
                                    If strWindowsVersion.StartsWith("6.0") = True Or strWindowsVersion.StartsWith("6.1") = True Then
                                        objManagementScope = New ManagementScope("\\" + strComputerSystem + "\root\virtualization")
                                        blnIsWindows2008 = False
                                    Else
                                        objManagementScope = New ManagementScope("\\" + strComputerSystem + "\root\virtualization\v2")
                                        blnIsWindows2008 = True
                                    End If

                                    ' Explicit credentials are set only when both user name and
                                    ' password are non-empty and the host is not this machine by
                                    ' name, ignoring case, because WMI rejects user credentials on
                                    ' local connections. Otherwise the current identity is used.
                                    If (String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False) And Not strComputerSystem.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                        objManagementScope.Options.Username = mstrUserName
                                        objManagementScope.Options.Password = mstrPassword
                                    End If

                                    ' Connect raises an exception if it fails, and the host's
                                    ' Catch records it. The IsConnected test below covers a scope
                                    ' that returns without connecting; that host is skipped with
                                    ' no error record.
                                    objManagementScope.Connect()

                                    If Not objManagementScope.IsConnected Then
                                        GoTo EndSection
                                    End If

                                    ' The last two arguments are passed empty and Nothing. If the
                                    ' result is Nothing or empty, this host writes no rows and no
                                    ' error is recorded.
                                    dicVMState = HypervManagementInfoWrapper.GetVMState(strComputerSystem, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                                    If dicVMState IsNot Nothing AndAlso dicVMState.Count > 0 Then

                                        ' Each VM has its own Try, so a failure on one VM is
                                        ' logged and the next VM is still processed. These VM
                                        ' failures go to the log only, not to SetErrorInfo.
                                        For Each kvpVMState As KeyValuePair(Of String, String) In dicVMState

                                            Try

                                                strVMName = kvpVMState.Key

                                                ' An entry whose name equals the host's name,
                                                ' ignoring case, is skipped, so the host itself
                                                ' never produces disk rows.
                                                If Not String.Equals(strVMName, strComputerSystem, StringComparison.InvariantCultureIgnoreCase) Then
                                                    strpath = Nothing
                                                    strpath = {strVMName}
                                                    lstPath = Nothing

                                                    ' The disk outputs are reset before each VM, so
                                                    ' values from the previous VM do not carry into this
                                                    ' VM's first row.
                                                    strHardDiskName = String.Empty
                                                    strHardDiskType = String.Empty
                                                    strFormat = String.Empty
                                                    strLocation = String.Empty
                                                    lngMaximumDiskSize = 0
                                                    strParentpath = String.Empty
                                                    lngCurrentFileSize = 0

                                                    ' Only one helper pair runs per VM. After the v2
                                                    ' pair finishes, GoTo OuterLoop jumps past the other
                                                    ' pair to the end of the VM's block.
                                                    If blnIsWindows2008 Then
                                                        ' Fills lstPath with the VM's disk paths, and the
                                                        ' loop writes one row per path, so a VM with three
                                                        ' disks gets three rows. If lstPath is left as
                                                        ' Nothing, the For Each raises an exception, which
                                                        ' the per-VM Catch logs.
                                                        Call HyperVCommonUtilities.VMSummaryInformation.GetvirtualHardDiskPath(strVMName, objManagementScope, lstPath)

                                                        For Each strVMHardDiskName As String In lstPath

                                                            ' Returns the disk's name, format, type, location,
                                                            ' maximum size, parent path and current file size
                                                            ' through ByRef arguments. The sizes are treated as
                                                            ' bytes by the conversion below.
                                                            Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, objManagementScope, strVMHardDiskName, strHardDiskName, strFormat, strHardDiskType, strLocation, lngMaximumDiskSize, strParentpath, lngCurrentFileSize)

                                                            ' AddNew starts an empty row that the assignments
                                                            ' below fill; nothing is saved until Update.
                                                            objDBRecordset.AddNew()

                                                            objDBRecordset("DomainName") = strDomainName
                                                            objDBRecordset("Host Name") = strComputerSystem
                                                            objDBRecordset("VM Name") = strVMName

                                                            objDBRecordset("State") = kvpVMState.Value

                                                            objDBRecordset("Hard Disk Name") = strHardDiskName
                                                            objDBRecordset("Format") = strFormat
                                                            objDBRecordset("Type") = strHardDiskType
                                                            objDBRecordset("Location") = strLocation

                                                            ' A size of zero leaves the column unset instead of
                                                            ' storing 0. Otherwise the byte count is divided by
                                                            ' 1024*1024*1024 = 1073741824 with floating-point
                                                            ' division, so 42949672960 bytes is stored as 40 and
                                                            ' 1610612736 bytes as 1.5.
                                                            If lngMaximumDiskSize <> 0 Then
                                                                objDBRecordset("Maximum Disk Size (GB)") = lngMaximumDiskSize / (1024 * 1024 * 1024)
                                                            End If

                                                            objDBRecordset("Parent Path") = strParentpath

                                                            ' Same zero rule and conversion for the current file
                                                            ' size: 536870912 bytes is stored as 0.5.
                                                            If lngCurrentFileSize <> 0 Then
                                                                objDBRecordset("Current File Size (GB)") = lngCurrentFileSize / (1024 * 1024 * 1024)
                                                            End If

                                                            ' Each row is stamped when it is written, so rows
                                                            ' from one run carry slightly different times.
                                                            objDBRecordset("Status Recorded as on") = Date.Now

                                                            ' Update saves the row at once. If a later disk of
                                                            ' the same VM fails, the rows already saved for
                                                            ' earlier disks stay in the table.
                                                            objDBRecordset.Update()

                                                        Next
                                                        GoTo OuterLoop
                                                    End If


                                                    ' Reached only for hosts on the older namespace. It
                                                    ' writes the same columns as the v2 branch above,
                                                    ' using the other helper pair.
                                                    Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, objManagementScope, lstPath)

                                                    For Each strVMHardDiskName As String In lstPath
                                                        Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, objManagementScope, strVMHardDiskName, strHardDiskName, strFormat, strHardDiskType, strLocation, lngMaximumDiskSize, strParentpath, lngCurrentFileSize)
                                                        objDBRecordset.AddNew()

                                                        objDBRecordset("DomainName") = strDomainName
                                                        objDBRecordset("Host Name") = strComputerSystem
                                                        objDBRecordset("VM Name") = strVMName

                                                        objDBRecordset("State") = kvpVMState.Value

                                                        objDBRecordset("Hard Disk Name") = strHardDiskName
                                                        objDBRecordset("Format") = strFormat
                                                        objDBRecordset("Type") = strHardDiskType
                                                        objDBRecordset("Location") = strLocation

                                                        If lngMaximumDiskSize <> 0 Then
                                                            objDBRecordset("Maximum Disk Size (GB)") = lngMaximumDiskSize / (1024 * 1024 * 1024)
                                                        End If

                                                        objDBRecordset("Parent Path") = strParentpath

                                                        If lngCurrentFileSize <> 0 Then
                                                            objDBRecordset("Current file Size (GB)") = lngCurrentFileSize / (1024 * 1024 * 1024)
                                                        End If

                                                        objDBRecordset("Status Recorded as on") = Date.Now

                                                        objDBRecordset.Update()
                                                    Next


' Shared landing point for both helper branches. It sits inside the If, so host-named entries that
' are skipped pass it without any work.
OuterLoop:
                                                End If

                                            Catch exInner As Exception
                                                ' Err.Number and Err.Description describe the caught
                                                ' exception, because VB fills the Err object when a
                                                ' Catch block is entered.
                                                WriteToLog(Err.Number, Err.Description, mstrModuleName, "GetHardDiskReport")
                                            End Try
                                        Next
                                    End If


                                    ' A host that completes normally jumps over the ping-error
                                    ' record at NextStep.
                                    GoTo EndSection

NextStep:
                                    ' Reached only from a failed ping. It falls through to
                                    ' NextHost and out of the Try to EndSection.
                                    HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strComputerSystem, mstrTabName, mstrTabName, lngNotPingError, "Unable to Bind to computer", mstrModuleName, "GetHardDiskReport", "HardDisk", TimeStamp)
' The failed host check jumps straight here, so that host gets no error record.
NextHost:
                                Catch ex As Exception
                                    ' Any exception while handling a host, such as a failed
                                    ' Connect or GetVMState, is recorded for that host and logged
                                    ' with its name, and the loop then carries on.
                                    HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strComputerSystem, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetHardDiskReport", "HardDisk", TimeStamp)
                                    WriteToLog(Err.Number, ex.Message & " - " & strComputerSystem, mstrModuleName, "GetHardDiskReport")
                                End Try

EndSection:

                                ' Progress advances and the list moves on for every row, whether
                                ' the host succeeded, failed or was skipped, so without a cancel
                                ' the bar ends at iRecordCount.
                                iLoop = iLoop + 1
                                objProcessingDlg.SetProgress(iLoop, iRecordCount)
                                objDBRstNew.MoveNext()
                            Loop

                            If ADConnectionManager.BackEndDatabase = 0 Then
                                CloseRecordset(objDBRstNew, True)
                            Else
                                CloseRecordsetEx(objDBRstNew)
                            End If
                        End If

                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseConnection(dbComanndNew)
                        Else
                            CloseDBConnectionEx(dbComanndNew)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objDBRecordset, True)
                    Else
                        CloseRecordsetEx(objDBRecordset)
                    End If
                ElseIf blnNewDBConOpen Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseConnection(dbComanndNew)
                    Else
                        CloseDBConnectionEx(dbComanndNew)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(objDBCommand)
                Else
                    CloseDBConnectionEx(objDBCommand)
                End If
            End If


        Catch ex As Exception
            ' Errors outside the per-host Try, such as failures while opening the recordsets, end
            ' the routine with only a log entry.
            WriteToLog(Err.Number, ex.Message, mstrModuleName, "GetHardDiskReport2")
        End Try

    End Sub

    ''' <summary>
    ''' Writes disk rows for every VM on the single host in mstrHostName. Ping, host check, WMI
    ''' connection and VM query all happen before the database is opened, and the VM count becomes
    ''' the progress range. There is no Try per VM, so one failing VM ends collection for the VMs
    ''' after it, and the error is recorded once against the host.
    ''' </summary>
    Private Sub GetHardDiskReportForHost(ByVal strDatabaseName As String)

        Try
            Dim enmConnectionStatus As modGlobal.ConMGRConnectionStatus
            Dim strVMName As String = String.Empty
            Dim blnDBConOpen As Boolean = False
            Dim blnDBRstOpen As Boolean = False
            Dim objDBCommand As Object = Nothing
            Dim objDBConnection As Object = Nothing
            Dim objDBRecordset As Object = Nothing
            Dim blnNewDBConOpen As Boolean = False
            Dim blnNewDBRstOpen As Boolean = False
            Dim strDomainName As String
            Dim strHostName As String
            Dim lngNotPingError As Long
            Dim objManagementPath As ManagementPath
            Dim objManagementScope As ManagementScope
            Dim lstPath As List(Of String) = Nothing
            Dim strHardDiskName As String = String.Empty
            Dim strHardDiskType As String = String.Empty
            Dim strFormat As String = String.Empty
            Dim strLocation As String = String.Empty
            Dim lngMaximumDiskSize As Long = 0
            Dim strParentpath As String = String.Empty
            Dim blnIsWindows2008 As Boolean = False
            Dim lngCurrentFileSize As Long = 0
            Dim strpath() As String = Nothing

            Dim dicVMState As Generic.Dictionary(Of String, String)
            dicVMState = New Generic.Dictionary(Of String, String)

            Dim strWindowsVersion As String = String.Empty

            Dim lngHostCollection As Integer
            Dim currentHostCnt As Integer

            enmConnectionStatus = modGlobal.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            strHostName = mstrHostName
            strDomainName = mstrDomainName

            objManagementScope = Nothing
            objManagementPath = Nothing

            lngNotPingError = 0
            ' A failed ping records the error and returns without opening the database.
            If Not HypervManagementInfoWrapper.IsHostPinging(strHostName, lngNotPingError) Then
                HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, lngNotPingError, "Unable to Bind to computer", mstrModuleName, "GetHardDiskReportForHost", "HardDisk", TimeStamp)
                GoTo outHostDetails
            End If

            'Verify whether IP Address is of a Computer System or not
            If Not HypervManagementInfoWrapper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then GoTo startGetHardDiskReportForHost
            strWindowsVersion = HypervManagementInfoWrapper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

            ' Same version rule as the domain routine: 6.0 or 6.1 selects the older namespace and
            ' its helper pair, and anything else selects v2.
            If strWindowsVersion.StartsWith("6.0") = True Or strWindowsVersion.StartsWith("6.1") = True Then
                objManagementScope = New ManagementScope("\\" + strHostName + "\root\virtualization")
                blnIsWindows2008 = False
            Else
                objManagementScope = New ManagementScope("\\" + strHostName + "\root\virtualization\v2")
                blnIsWindows2008 = True
            End If

            ' Credentials are applied only when both are set and the host is not the local
            ' machine, because WMI rejects user credentials on local connections.
            If (String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                objManagementScope.Options.Username = mstrUserName
                objManagementScope.Options.Password = mstrPassword
            End If

            objManagementScope.Connect()

            ' A scope that did not connect jumps to the writing stage with the empty dictionary
            ' from the start, so nothing is written and no error is recorded.
            If objManagementScope.IsConnected = False Then
                GoTo startGetHardDiskReportForHost
            End If

            ' Returns VM name to state text for the host; keys equal to the host name are skipped
            ' below.
            dicVMState = HypervManagementInfoWrapper.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

            ' The VM count becomes the progress range. A result that is Nothing or empty returns
            ' before any database work.
            If dicVMState IsNot Nothing AndAlso dicVMState.Count > 0 Then
                lngHostCollection = dicVMState.Count
                GoTo startGetHardDiskReportForHost
            Else
                GoTo outHostDetails
            End If
' The early exit sits before the writing stage so the GoTo statements above can skip that stage.
outHostDetails:
            Exit Sub

' Writing stage. It is reached after a successful VM query, and also after a failed host check or
' connection. In those two cases the dictionary is still the empty one created at the start, so
' the loop below writes nothing.
startGetHardDiskReportForHost:
            ' The range is 0 when this stage is reached through a failed host check or connection.
            objProcessingDlg.SetMaxProgressBarValue(lngHostCollection)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(currentHostCnt, lngHostCollection)

            ' Opens only the row-adding recordset over an empty result of tblHardDiskInfo; no host
            ' list is needed here.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnDBConOpen = OpenConnection(objDBCommand, strDatabaseName)
                blnDBRstOpen = OpenRecordSet(objDBRecordset, "select * from " _
                & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskInfo where 1=2", objDBCommand, _
                mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnDBConOpen = OpenDBConnectionEx(objDBCommand, strDatabaseName)
                blnDBRstOpen = OpenRecordsetEx(objDBCommand, objDBRecordset, "select * from " _
                & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskInfo where 1=2")
            End If

            ' If the recordset did not open, only the connection is closed and no rows are
            ' written.
            If blnDBConOpen Then
                If blnDBRstOpen Then

                    Try

                        If GetInputState() <> 0 Then
                            Call System.Windows.Forms.Application.DoEvents()
                        End If

                        ' The cancel flag is checked for each VM. Once it is set, the remaining
                        ' VMs are passed over with no rows and no progress, but the loop still
                        ' runs to its end.
                        For Each kvpVMState As KeyValuePair(Of String, String) In dicVMState
                            If GetInputState() <> 0 Then Call System.Windows.Forms.Application.DoEvents()

                            If mblnReportCollectionCanceled = False Then

                                strVMName = kvpVMState.Key
                                ' Entries named like the host, ignoring case, are skipped, as in
                                ' the domain routine.
                                If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then

                                    strpath = Nothing
                                    strpath = {strVMName}
                                    lstPath = Nothing

                                    strHardDiskName = String.Empty
                                    strHardDiskType = String.Empty
                                    strFormat = String.Empty
                                    strLocation = String.Empty
                                    lngMaximumDiskSize = 0
                                    strParentpath = String.Empty
                                    lngCurrentFileSize = 0

                                    ' True means the v2 namespace was chosen above, so the v2
                                    ' helper pair reads the disks.
                                    If blnIsWindows2008 Then
                                        Call HyperVCommonUtilities.VMSummaryInformation.GetvirtualHardDiskPath(strVMName, objManagementScope, lstPath)

                                        For Each strVMHardDiskName As String In lstPath

                                            Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, objManagementScope, strVMHardDiskName, strHardDiskName, strFormat, strHardDiskType, strLocation, lngMaximumDiskSize, strParentpath, lngCurrentFileSize)

                                            objDBRecordset.AddNew()

                                            objDBRecordset("DomainName") = strDomainName
                                            objDBRecordset("Host Name") = strHostName
                                            objDBRecordset("VM Name") = strVMName

                                            objDBRecordset("State") = kvpVMState.Value

                                            objDBRecordset("Hard Disk Name") = strHardDiskName
                                            objDBRecordset("Format") = strFormat
                                            objDBRecordset("Type") = strHardDiskType
                                            objDBRecordset("Location") = strLocation

                                            If lngMaximumDiskSize <> 0 Then
                                                objDBRecordset("Maximum Disk Size (GB)") = lngMaximumDiskSize / (1024 * 1024 * 1024)
                                            End If

                                            objDBRecordset("Parent Path") = strParentpath

                                            If lngCurrentFileSize <> 0 Then
                                                objDBRecordset("Current File Size (GB)") = lngCurrentFileSize / (1024 * 1024 * 1024)
                                            End If


                                            objDBRecordset("Status Recorded as on") = Date.Now


                                            objDBRecordset.Update()

                                        Next

                                        ' Skips the older-namespace helpers so each VM is read
                                        ' through exactly one helper pair.
                                        GoTo OuterLoop
                                    End If

                                    Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, objManagementScope, lstPath)

                                    For Each strVMHardDiskName As String In lstPath

                                        Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, objManagementScope, strVMHardDiskName, strHardDiskName, strFormat, strHardDiskType, strLocation, lngMaximumDiskSize, strParentpath, lngCurrentFileSize)
                                        objDBRecordset.AddNew()

                                        objDBRecordset("DomainName") = strDomainName
                                        objDBRecordset("Host Name") = strHostName
                                        objDBRecordset("VM Name") = strVMName

                                        objDBRecordset("State") = kvpVMState.Value

                                        objDBRecordset("Hard Disk Name") = strHardDiskName
                                        objDBRecordset("Format") = strFormat
                                        objDBRecordset("Type") = strHardDiskType
                                        objDBRecordset("Location") = strLocation

                                        If lngMaximumDiskSize <> 0 Then
                                            objDBRecordset("Maximum Disk Size (GB)") = lngMaximumDiskSize / (1024 * 1024 * 1024)
                                        End If

                                        objDBRecordset("Parent Path") = strParentpath

                                        If lngCurrentFileSize <> 0 Then
                                            objDBRecordset("Current file Size (GB)") = lngCurrentFileSize / (1024 * 1024 * 1024)
                                        End If


                                        objDBRecordset("Status Recorded as on") = Date.Now


                                        objDBRecordset.Update()

                                    Next

' Progress counts every VM reached while not canceled, including one skipped because it matches
' the host name.
OuterLoop:
                                End If

                                currentHostCnt = currentHostCnt + 1
                                objProcessingDlg.SetProgress(currentHostCnt, lngHostCollection)
                            End If
                        Next


                    Catch ex As Exception

                        ' An exception from any VM ends the loop. It is recorded once for the
                        ' host, so disks of VMs after the failing one are not collected.
                        HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetHardDiskReportForHost", "HardDisk", TimeStamp)
                        WriteToLog(Err.Number, ex.Message & " - " & strHostName, mstrModuleName, "GetHardDiskReportForHost1")

                    End Try

                    ' The recordset is closed after the Try, so it is also closed when the loop
                    ' ended with an exception.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objDBRecordset, True)
                    Else
                        CloseRecordsetEx(objDBRecordset)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(objDBCommand)
                Else
                    CloseDBConnectionEx(objDBCommand)
                End If
            End If


        Catch ex As Exception
            ' Reached for errors outside the inner Try, for example during the ping, version query
            ' or connect steps; these are logged only.
            WriteToLog(Err.Number, ex.Message, mstrModuleName, "GetHardDiskReportForHost2")
        End Try

    End Sub

    ''' <summary>
    ''' Writes disk rows for the single VM in mstrVMName on mstrHostName. The VM's state is looked
    ''' up in the host's full VM list rather than queried for the VM alone, and the progress range
    ''' is a single step. Unlike the host routine, a scope that did not connect is recorded with
    ''' SetErrorInfo before returning.
    ''' </summary>
    Private Sub GetHardDiskReportforVM(ByVal strDatabaseName As String)

        Try

            Dim enmConnectionStatus As modGlobal.ConMGRConnectionStatus
            Dim strVMName As String
            Dim blnDBConOpen As Boolean = False
            Dim blnDBRstOpen As Boolean = False
            Dim objDBCommand As Object = Nothing
            Dim objDBConnection As Object = Nothing
            Dim objDBRecordset As Object = Nothing
            Dim blnNewDBConOpen As Boolean = False
            Dim blnNewDBRstOpen As Boolean = False
            Dim strDomainName As String
            Dim strHostName As String
            Dim lngNotPingError As Long
            Dim objManagementPath As ManagementPath
            Dim objManagementScope As ManagementScope
            Dim lstPath As List(Of String) = Nothing
            Dim strHardDiskName As String = String.Empty
            Dim strHardDiskType As String = String.Empty
            Dim strFormat As String = String.Empty
            Dim strLocation As String = String.Empty
            Dim lngMaximumDiskSize As Long = 0
            Dim strParentpath As String = String.Empty
            Dim blnIsWindows2008 As Boolean = False
            Dim lngCurrentFileSize As Long = 0
            Dim strpath() As String = Nothing

            Dim dicVMState As Generic.Dictionary(Of String, String)
            dicVMState = New Generic.Dictionary(Of String, String)

            Dim strWindowsVersion As String = String.Empty

            Dim lngHostCollection As Integer
            Dim currentHostCnt As Integer

            enmConnectionStatus = modGlobal.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            strHostName = mstrHostName
            strDomainName = mstrDomainName
            ' The VM name is copied once here; the rows use this copy, while the state lookup and
            ' the name test use mstrVMName directly.
            strVMName = mstrVMName

            objManagementScope = Nothing
            objManagementPath = Nothing

            lngNotPingError = 0
            If Not HypervManagementInfoWrapper.IsHostPinging(strHostName, lngNotPingError) Then
                HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, lngNotPingError, "Unable to Bind to computer", mstrModuleName, "GetHardDiskReportforVM", "HardDisk", TimeStamp)
                GoTo outHostDetails
            End If

            'Verify whether IP Address is of a Computer System or not
            If Not HypervManagementInfoWrapper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then GoTo startGetHardDiskReportForVM
            strWindowsVersion = HypervManagementInfoWrapper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

            If strWindowsVersion.StartsWith("6.0") = True Or strWindowsVersion.StartsWith("6.1") = True Then
                objManagementScope = New ManagementScope("\\" + strHostName + "\root\virtualization")
                blnIsWindows2008 = False
            Else
                objManagementScope = New ManagementScope("\\" + strHostName + "\root\virtualization\v2")
                blnIsWindows2008 = True
            End If

            If (String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                objManagementScope.Options.Username = mstrUserName
                objManagementScope.Options.Password = mstrPassword
            End If

            objManagementScope.Connect()

            If objManagementScope.IsConnected = False Then
                ' Records the failed namespace connection for the host with the current
                ' Err.Number, then returns without touching the database.
                HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, "Unable to connect to the WMI namespace", mstrModuleName, "GetHardDiskReportforVM", "HardDisk", TimeStamp)
                GoTo outHostDetails
            End If

            dicVMState = HypervManagementInfoWrapper.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

            If dicVMState IsNot Nothing AndAlso dicVMState.Count > 0 Then
                ' One VM is collected, so the range is one step no matter how many VMs the host
                ' has.
                lngHostCollection = 1
                GoTo startGetHardDiskReportForVM
            Else
                GoTo outHostDetails
            End If

outHostDetails:
            Exit Sub

' Also reached after a failed host check, with no WMI scope created and the empty dictionary from
' the start.
startGetHardDiskReportForVM:

            objProcessingDlg.SetMaxProgressBarValue(lngHostCollection)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(currentHostCnt, lngHostCollection)

            If ADConnectionManager.BackEndDatabase = 0 Then
                blnDBConOpen = OpenConnection(objDBCommand, strDatabaseName)
                blnDBRstOpen = OpenRecordSet(objDBRecordset, "select * from " _
                & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskInfo where 1=2", objDBCommand, _
                mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnDBConOpen = OpenDBConnectionEx(objDBCommand, strDatabaseName)
                blnDBRstOpen = OpenRecordsetEx(objDBCommand, objDBRecordset, "select * from " _
                & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskInfo where 1=2")
            End If

            If blnDBConOpen Then
                If blnDBRstOpen Then

                    Try

                        If GetInputState() <> 0 Then
                            Call System.Windows.Forms.Application.DoEvents()
                        End If

                        ' The description names the host and the VM so the dialog shows which VM
                        ' is in progress.
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))

                        ' String.Equals without a comparison type is ordinal and case-sensitive,
                        ' unlike the case-insensitive test in the host routines, so a VM whose
                        ' name differs from the host only in case is still collected. Cancellation
                        ' is checked once, before any work.
                        If String.Equals(mstrVMName, strHostName) = False And mblnReportCollectionCanceled = False Then

                            strpath = Nothing
                            strpath = {strVMName}
                            lstPath = Nothing

                            strHardDiskName = String.Empty
                            strHardDiskType = String.Empty
                            strFormat = String.Empty
                            strLocation = String.Empty
                            lngMaximumDiskSize = 0
                            strParentpath = String.Empty
                            lngCurrentFileSize = 0

                            If blnIsWindows2008 Then
                                Call HyperVCommonUtilities.VMSummaryInformation.GetvirtualHardDiskPath(strVMName, objManagementScope, lstPath)

                                For Each strVMHardDiskName As String In lstPath

                                    Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, objManagementScope, strVMHardDiskName, strHardDiskName, strFormat, strHardDiskType, strLocation, lngMaximumDiskSize, strParentpath, lngCurrentFileSize)

                                    objDBRecordset.AddNew()

                                    objDBRecordset("DomainName") = strDomainName
                                    objDBRecordset("Host Name") = strHostName
                                    objDBRecordset("VM Name") = strVMName

                                    ' Item raises KeyNotFoundException when mstrVMName is not
                                    ' among the host's VMs. The Catch below then records the error
                                    ' against the host, and the row in progress is never saved.
                                    objDBRecordset("State") = dicVMState.Item(mstrVMName).ToString()

                                    objDBRecordset("Hard Disk Name") = strHardDiskName
                                    objDBRecordset("Format") = strFormat
                                    objDBRecordset("Type") = strHardDiskType
                                    objDBRecordset("Location") = strLocation

                                    If lngMaximumDiskSize <> 0 Then
                                        objDBRecordset("Maximum Disk Size (GB)") = lngMaximumDiskSize / (1024 * 1024 * 1024)
                                    End If

                                    objDBRecordset("Parent Path") = strParentpath

                                    If lngCurrentFileSize <> 0 Then
                                        objDBRecordset("Current File Size (GB)") = lngCurrentFileSize / (1024 * 1024 * 1024)
                                    End If


                                    objDBRecordset("Status Recorded as on") = Date.Now


                                    objDBRecordset.Update()
                                Next

                                ' Skips the older-namespace helper pair once the v2 pair has run.
                                GoTo OuterLoop
                            End If

                            Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, objManagementScope, lstPath)

                            For Each strVMHardDiskName As String In lstPath


                                Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, objManagementScope, strVMHardDiskName, strHardDiskName, strFormat, strHardDiskType, strLocation, lngMaximumDiskSize, strParentpath, lngCurrentFileSize)
                                objDBRecordset.AddNew()

                                objDBRecordset("DomainName") = strDomainName
                                objDBRecordset("Host Name") = strHostName
                                objDBRecordset("VM Name") = strVMName

                                objDBRecordset("State") = dicVMState.Item(mstrVMName).ToString()

                                objDBRecordset("Hard Disk Name") = strHardDiskName
                                objDBRecordset("Format") = strFormat
                                objDBRecordset("Type") = strHardDiskType
                                objDBRecordset("Location") = strLocation

                                If lngMaximumDiskSize <> 0 Then
                                    objDBRecordset("Maximum Disk Size (GB)") = lngMaximumDiskSize / (1024 * 1024 * 1024)
                                End If

                                objDBRecordset("Parent Path") = strParentpath

                                If lngCurrentFileSize <> 0 Then
                                    objDBRecordset("Current file Size (GB)") = lngCurrentFileSize / (1024 * 1024 * 1024)
                                End If


                                objDBRecordset("Status Recorded as on") = Date.Now


                                objDBRecordset.Update()
                            Next


' Both helper branches end here, so progress reaches 1 of 1 when the VM has been processed.
OuterLoop:
                            currentHostCnt = currentHostCnt + 1
                            objProcessingDlg.SetProgress(currentHostCnt, lngHostCollection)
                        End If


                    Catch ex As Exception

                        ' Records any failure against the host with the host routine's labelling,
                        ' and logs it with the host name.
                        HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetHardDiskReportforVM", "HardDisk", TimeStamp)
                        WriteToLog(Err.Number, ex.Message & " - " & strHostName, mstrModuleName, "GetHardDiskReportForVM")

                    End Try

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objDBRecordset, True)
                    Else
                        CloseRecordsetEx(objDBRecordset)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(objDBCommand)
                Else
                    CloseDBConnectionEx(objDBCommand)
                End If

            End If


        Catch exOuter As Exception
            WriteToLog(Err.Number, exOuter.Message, mstrModuleName, "GetHardDiskReportForVM")
        End Try

    End Sub

    ''' <summary>
    ''' Walks the same domain host list as GetHardDiskReport. For each VM disk it reads the
    ''' file-system access rules on the disk path through the host's administrative share and
    ''' appends one tblHardDiskACL row per rule. The disk location comes from the same WMI helpers,
    ''' with literal arguments taking the outputs this report does not keep. Log entries and error
    ''' records use the name GetHardDiskACL rather than this method's name.
    ''' </summary>
    Private Sub CollectPermissionforharddisk(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        Try
            Dim enmConnectionStatus As modGlobal.ConMGRConnectionStatus
            Dim strVMName As String = String.Empty
            Dim strComputerSystem As String
            Dim blnDBConOpen As Boolean = False
            Dim blnDBRstOpen As Boolean = False
            Dim objDBCommand As Object = Nothing
            Dim objDBConnection As Object = Nothing
            Dim dbComanndNew As Object = Nothing
            Dim objDBRecordset As Object = Nothing
            Dim objDBRstNew As Object = Nothing
            Dim blnNewDBConOpen As Boolean = False
            Dim blnNewDBRstOpen As Boolean = False
            Dim strDomainName As String
            Dim strSQL As String
            Dim strScanSQL As String = ""
            Dim iLoop As Integer
            Dim iRecordCount As Integer
            Dim strScanDomainName As String
            Dim lngNotPingError As Long
            Dim objManagementPath As ManagementPath
            Dim objManagementScope As ManagementScope
            Dim lstPath As List(Of String) = Nothing
            Dim strHardDiskName As String = String.Empty
            Dim strLocation As String = String.Empty
            Dim blnIsWindows2008 As Boolean = False
            Dim strpath() As String = Nothing

            Dim strAccessType As String
            Dim strdirpath As String
            Dim dirinfo As System.IO.DirectoryInfo
            Dim strpermission As String
            Dim strAccessCntrlAccount As String
            Dim strIsInherited As String

            Dim dicVMState As Generic.Dictionary(Of String, String)
            dicVMState = New Generic.Dictionary(Of String, String)

            Dim strWindowsVersion As String = String.Empty

            Dim dicLoggedUsers As Generic.Dictionary(Of String, LoggedOnUsersDetails)

            enmConnectionStatus = modGlobal.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Starts as the domain filter and is later reused for each row's own domain, as in the
            ' summary routine.
            strDomainName = "DomainName = " & Quotes(mstrDomainName)

            ' Same choice of host list as the summary report: option 0 reads tblServers or
            ' tblADServers depending on EnumMode, option 1 the domain summary list, and option 2
            ' the profile list.
            If iScanOption = 0 Then
                If EnumMode = 0 Then
                    HypervManagementInfoWrapper.GetComputersInDomain(mstrDomainName, strDatabaseName, "HardDisk", TimeStamp)
                    strScanDomainName = strDatabaseName
                    strScanSQL = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblServers"
                Else
                    strScanDomainName = strDatabaseName
                    strScanSQL = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblADServers"
                End If
            ElseIf iScanOption = 1 Then
                strScanDomainName = strDatabaseName
                strScanSQL = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iScanOption = 2 Then
                strScanDomainName = strDatabaseName
                strScanSQL = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblProfileComputerList"
                strDomainName = strDomainName & " AND [Profile Name] = " & Quotes(strScanProfileName)
            End If

            ' Open recordset
            strSQL = "SELECT * from " & strScanSQL & " WHERE " & strDomainName
            ' Counted with the same table and filter, so the progress range matches the number of
            ' hosts in the list.
            iRecordCount = HypervManagementInfoWrapper.GetRecordCount(strScanSQL, strDatabaseName, "HardDisk", strDomainName)

            objProcessingDlg.SetMaxProgressBarValue(iRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(iLoop, iRecordCount)

            '' Get all the computers from the Resource table.
            ''   the resource type will be Host Name.
            '' Lookup for the connection information menu and
            '' use command object to get the hard disk information.
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' As in the summary report, 1=2 yields an empty, updatable recordset used only to
                ' add rows, here for tblHardDiskACL.
                blnDBConOpen = OpenConnection(objDBCommand, strDatabaseName)
                blnDBRstOpen = OpenRecordSet(objDBRecordset, "select * from " _
                & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskACL where 1=2", objDBCommand, _
                mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                blnNewDBConOpen = OpenConnection(dbComanndNew, strDatabaseName)
                blnNewDBRstOpen = OpenRecordSet(objDBRstNew, strSQL, dbComanndNew, _
                mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnDBConOpen = OpenDBConnectionEx(objDBCommand, strDatabaseName)
                blnDBRstOpen = OpenRecordsetEx(objDBCommand, objDBRecordset, "select * from " _
                & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskACL where 1=2")
                blnNewDBConOpen = OpenDBConnectionEx(dbComanndNew, strDatabaseName)
                blnNewDBRstOpen = OpenRecordsetEx(dbComanndNew, objDBRstNew, strSQL)
            End If

            If blnDBConOpen Then
                If blnDBRstOpen Then
                    If blnNewDBConOpen Then
                        If blnNewDBRstOpen Then

                            ' Checked before each host; a cancel lets the current host finish all
                            ' its VMs first.
                            Do While (Not mblnReportCollectionCanceled) And (Not objDBRstNew.EOF)
                                Try
                                    If GetInputState() <> 0 Then
                                        Call System.Windows.Forms.Application.DoEvents()
                                    End If

                                    objManagementScope = Nothing
                                    objManagementPath = Nothing
                                    dicLoggedUsers = Nothing

                                    strComputerSystem = objDBRstNew("Host Name").Value
                                    strDomainName = objDBRstNew("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strComputerSystem))

                                    lngNotPingError = 0
                                    ' A failed ping jumps to NextStep, which records the ping
                                    ' error and leaves the Try.
                                    If Not HypervManagementInfoWrapper.IsHostPinging(strComputerSystem, lngNotPingError) Then GoTo NextStep

                                    'Verify whether IP Address is of a Computer System or not
                                    If Not HypervManagementInfoWrapper.IsHostingComputerSystem(strComputerSystem, mstrUserName, mstrPassword, strDomainName) Then GoTo NextHost

                                    strWindowsVersion = HypervManagementInfoWrapper.GetWindowsVersion(strComputerSystem, mstrUserName, mstrPassword)

                                    ' Same version rule: 6.0 or 6.1 selects the older namespace
                                    ' and helpers, anything else selects v2.
                                    If strWindowsVersion.StartsWith("6.0") = True Or strWindowsVersion.StartsWith("6.1") = True Then
                                        objManagementScope = New ManagementScope("\\" + strComputerSystem + "\root\virtualization")
                                        blnIsWindows2008 = False
                                    Else
                                        objManagementScope = New ManagementScope("\\" + strComputerSystem + "\root\virtualization\v2")
                                        blnIsWindows2008 = True
                                    End If

                                    ' Credentials are applied only for a remote host when both
                                    ' user name and password are set.
                                    If (String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False) And Not strComputerSystem.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                        objManagementScope.Options.Username = mstrUserName
                                        objManagementScope.Options.Password = mstrPassword
                                    End If

                                    objManagementScope.Connect()

                                    ' A scope that did not connect skips the host with no error
                                    ' record.
                                    If Not objManagementScope.IsConnected Then
                                        GoTo EndSection
                                    End If

                                    dicVMState = HypervManagementInfoWrapper.GetVMState(strComputerSystem, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                                    If dicVMState IsNot Nothing AndAlso dicVMState.Count > 0 Then

                                        For Each kvpVMState As KeyValuePair(Of String, String) In dicVMState

                                            Try

                                                strVMName = kvpVMState.Key
                                                ' The host's own entry is skipped, ignoring case, so
                                                ' only VM disks get permission rows.
                                                If Not String.Equals(strVMName, strComputerSystem, StringComparison.InvariantCultureIgnoreCase) Then
                                                    strpath = Nothing
                                                    strpath = {strVMName}
                                                    lstPath = Nothing

                                                    ' The permission outputs are reset before each VM,
                                                    ' so the previous VM's values do not reach this VM's
                                                    ' first row.
                                                    strHardDiskName = String.Empty
                                                    strLocation = String.Empty
                                                    strpermission = String.Empty
                                                    strAccessType = String.Empty
                                                    strAccessCntrlAccount = String.Empty
                                                    strIsInherited = String.Empty


                                                    If blnIsWindows2008 Then
                                                        Call HyperVCommonUtilities.VMSummaryInformation.GetvirtualHardDiskPath(strVMName, objManagementScope, lstPath)
                                                        For Each strVMHardDiskName As String In lstPath

                                                            ' Literal arguments take the format, type, size and
                                                            ' parent outputs, which this report does not keep;
                                                            ' only the disk name and location come back into
                                                            ' variables.
                                                            Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, objManagementScope, strVMHardDiskName, strHardDiskName, "", "", strLocation, 0, "", 0)

                                                            ' A session to the host is set up with the report
                                                            ' credentials before its share is read. Only the v2
                                                            ' branch makes this call.
                                                            Call Utilities.EstablishSession(strComputerSystem, mstrUserName, mstrPassword, 0, 0)

                                                            strdirpath = strVMHardDiskName

                                                            ' Turns the local disk path into an
                                                            ' administrative-share path by replacing the colon
                                                            ' with a dollar sign and adding the host in front.
                                                            ' D:\VMs\a.vhdx on host HV1 becomes
                                                            ' \\HV1\D$\VMs\a.vhdx.
                                                            strdirpath = "\\" + strComputerSystem + "\" + strdirpath.Replace(":", "$")
                                                            dirinfo = New System.IO.DirectoryInfo(strdirpath)

                                                            Dim directorSecurity As System.Security.AccessControl.DirectorySecurity
                                                            ' Reads the access control list at that share path.
                                                            ' A missing path or denied access raises an
                                                            ' exception, which the per-VM Catch logs, and the
                                                            ' VM's remaining disks are skipped.
                                                            directorSecurity = System.IO.Directory.GetAccessControl(strdirpath)

                                                            ' Returns both explicit and inherited rules, with
                                                            ' identities as security identifiers, so every entry
                                                            ' in the list becomes a row.
                                                            Dim replicaAccessRules As System.Security.AccessControl.AuthorizationRuleCollection = directorSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

                                                            ' One row per rule: a disk with four rules gives
                                                            ' four rows, each repeating the VM, state, disk name
                                                            ' and location.
                                                            For Each ar As System.Security.AccessControl.FileSystemAccessRule In replicaAccessRules

                                                                ' Turns one rule into the permission, access type,
                                                                ' account and inheritance text written below; the
                                                                ' host is passed along with the rule.
                                                                Call HypervManagementInfoWrapper.GetPathPermissions(strComputerSystem, ar, strpermission, strAccessType, strAccessCntrlAccount, strIsInherited)

                                                                objDBRecordset.AddNew()

                                                                objDBRecordset("DomainName") = strDomainName
                                                                objDBRecordset("Host Name") = strComputerSystem
                                                                objDBRecordset("VM Name") = strVMName
                                                                objDBRecordset("State") = kvpVMState.Value

                                                                objDBRecordset("Hard Disk Name") = strHardDiskName
                                                                objDBRecordset("Location") = strLocation
                                                                objDBRecordset("Permission") = strpermission
                                                                objDBRecordset("Access Type") = strAccessType
                                                                objDBRecordset("User Name") = strAccessCntrlAccount
                                                                objDBRecordset("Is Inherited") = strIsInherited

                                                                objDBRecordset("Status Recorded as on") = System.DateTime.Now


                                                                ' Each rule's row is saved at once; rows for earlier
                                                                ' rules stay even if a later rule or disk fails.
                                                                objDBRecordset.Update()

                                                            Next

                                                        Next


                                                        ' Skips the older-namespace branch so each VM's
                                                        ' disks are read through one helper pair only.
                                                        GoTo endGetHardDiskACL
                                                    End If


                                                    Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, objManagementScope, lstPath)
                                                    For Each strVMHardDiskName As String In lstPath

                                                        ' The same reduced call for the older-namespace
                                                        ' helper; only the disk name and location are kept.
                                                        Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, objManagementScope, strVMHardDiskName, strHardDiskName, "", "", strLocation, "", "", "")

                                                        strdirpath = strVMHardDiskName

                                                        ' Same share-path rewrite as the v2 branch. No
                                                        ' session is set up here first.
                                                        strdirpath = "\\" + strComputerSystem + "\" + strdirpath.Replace(":", "$")
                                                        dirinfo = New System.IO.DirectoryInfo(strdirpath)

                                                        Dim directorSecurity As System.Security.AccessControl.DirectorySecurity
                                                        ' Reads the access control list through the
                                                        ' DirectoryInfo object rather than the static
                                                        ' Directory call used in the v2 branch.
                                                        directorSecurity = dirinfo.GetAccessControl()

                                                        Dim replicaAccessRules As System.Security.AccessControl.AuthorizationRuleCollection = directorSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

                                                        For Each ar As System.Security.AccessControl.FileSystemAccessRule In replicaAccessRules

                                                            Call HypervManagementInfoWrapper.GetPathPermissions(strComputerSystem, ar, strpermission, strAccessType, strAccessCntrlAccount, strIsInherited)

                                                            objDBRecordset.AddNew()

                                                            objDBRecordset("DomainName") = strDomainName
                                                            objDBRecordset("Host Name") = strComputerSystem
                                                            objDBRecordset("VM Name") = strVMName
                                                            objDBRecordset("State") = kvpVMState.Value

                                                            objDBRecordset("Hard Disk Name") = strHardDiskName
                                                            objDBRecordset("Location") = strLocation
                                                            objDBRecordset("Permission") = strpermission
                                                            objDBRecordset("Access Type") = strAccessType
                                                            objDBRecordset("User Name") = strAccessCntrlAccount
                                                            objDBRecordset("Is Inherited") = strIsInherited

                                                            objDBRecordset("Status Recorded as on") = System.DateTime.Now


                                                            objDBRecordset.Update()

                                                        Next
                                                    Next

endGetHardDiskACL:
                                                End If

                                            Catch exInner As Exception

                                                ' Logs a failure on one VM under GetHardDiskACL; the
                                                ' remaining VMs of the host are still processed.
                                                WriteToLog(Err.Number, Err.Description, mstrModuleName, "GetHardDiskACL")

                                            End Try

                                        Next
                                    End If
                                    ' A host that completes normally jumps over the ping-error
                                    ' record.
                                    GoTo EndSection

NextStep:
                                    ' Reached only from a failed ping, with the ping error code;
                                    ' it then falls out of the Try to EndSection.
                                    HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strComputerSystem, mstrTabName, mstrTabName, lngNotPingError, "Unable to Bind to computer", mstrModuleName, "GetHardDiskACL", "HardDisk", TimeStamp)
NextHost:
                                Catch ex As Exception

                                    ' Recorded for the host, but unlike the summary report it is
                                    ' not also written to the log.
                                    HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strComputerSystem, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetHardDiskACL", "HardDisk", TimeStamp)


                                End Try

EndSection:
                                ' Advances for every host row, whether it succeeded, failed or was
                                ' skipped.
                                iLoop = iLoop + 1
                                objProcessingDlg.SetProgress(iLoop, iRecordCount)
                                objDBRstNew.MoveNext()
                            Loop

                            ' Closes in the same nested order as the summary report, choosing the
                            ' helper by BackEndDatabase each time.
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                CloseRecordset(objDBRstNew, True)
                            Else
                                CloseRecordsetEx(objDBRstNew)
                            End If
                        End If

                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseConnection(dbComanndNew)
                        Else
                            CloseDBConnectionEx(dbComanndNew)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objDBRecordset, True)
                    Else
                        CloseRecordsetEx(objDBRecordset)
                    End If
                ElseIf blnNewDBConOpen Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseConnection(dbComanndNew)
                    Else
                        CloseDBConnectionEx(dbComanndNew)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(objDBCommand)
                Else
                    CloseDBConnectionEx(objDBCommand)
                End If
            End If

        Catch ex As Exception
            ' Errors outside the per-host loop, such as failures while opening recordsets, end the
            ' routine with one log entry.
            WriteToLog(Err.Number, ex.Message, mstrModuleName, "GetHardDiskACL")
        End Try

    End Sub

    ''' <summary>
    ''' Writes permission rows for every VM on mstrHostName. The checks and the connection follow
    ''' GetHardDiskReportForHost, but here each VM has its own Try, so a failure on one VM is logged
    ''' and the rest continue. Progress still advances for a VM that failed.
    ''' </summary>
    Private Sub CollectPermissionforVMHardDiskforHost(ByVal strDatabaseName As String)

        Try

            Dim enmConnectionStatus As modGlobal.ConMGRConnectionStatus
            Dim strVMName As String = String.Empty
            Dim blnDBConOpen As Boolean = False
            Dim blnDBRstOpen As Boolean = False
            Dim objDBCommand As Object = Nothing
            Dim objDBConnection As Object = Nothing
            Dim objDBRecordset As Object = Nothing
            Dim blnNewDBConOpen As Boolean = False
            Dim blnNewDBRstOpen As Boolean = False
            Dim strDomainName As String
            Dim strHostName As String
            Dim lngNotPingError As Long
            Dim objManagementPath As ManagementPath
            Dim objManagementScope As ManagementScope
            Dim lstPath As List(Of String) = Nothing
            Dim strHardDiskName As String = String.Empty
            Dim strLocation As String = String.Empty
            Dim blnIsWindows2008 As Boolean = False
            Dim strpath() As String = Nothing

            Dim strAccessType As String
            Dim strdirpath As String
            Dim dirinfo As System.IO.DirectoryInfo
            Dim strpermission As String
            Dim strAccessCntrlAccount As String
            Dim strIsInherited As String

            Dim dicVMState As Generic.Dictionary(Of String, String)
            dicVMState = New Generic.Dictionary(Of String, String)
            Dim strWindowsVersion As String = String.Empty

            Dim lngHostCollection As Integer
            Dim currentHostCnt As Integer

            enmConnectionStatus = modGlobal.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            strHostName = mstrHostName
            strDomainName = mstrDomainName

            objManagementScope = Nothing
            objManagementPath = Nothing

            lngNotPingError = 0
            ' A failed ping records the error and returns before any database work.
            If Not HypervManagementInfoWrapper.IsHostPinging(strHostName, lngNotPingError) Then
                HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, lngNotPingError, "Unable to Bind to computer", mstrModuleName, "GetHardDiskACLForHost", "HardDisk", TimeStamp)
                GoTo outHostDetails
            End If

            'Verify whether IP Address is of a Computer System or not
            If Not HypervManagementInfoWrapper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then GoTo startGetHardDiskACLForHost


            ' The version decides the namespace and helper pair, with the same 6.0 and 6.1 rule as
            ' the other routines.
            strWindowsVersion = HypervManagementInfoWrapper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

            If strWindowsVersion.StartsWith("6.0") = True Or strWindowsVersion.StartsWith("6.1") = True Then
                objManagementScope = New ManagementScope("\\" + strHostName + "\root\virtualization")
                blnIsWindows2008 = False
            Else
                objManagementScope = New ManagementScope("\\" + strHostName + "\root\virtualization\v2")
                blnIsWindows2008 = True
            End If

            ' Credentials are applied only for a remote host when both values are set.
            If (String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                objManagementScope.Options.Username = mstrUserName
                objManagementScope.Options.Password = mstrPassword
            End If

            objManagementScope.Connect()

            ' A scope that did not connect goes to the writing stage with the empty dictionary, so
            ' no rows and no error record result.
            If objManagementScope.IsConnected = False Then
                GoTo startGetHardDiskACLForHost
            End If

            dicVMState = HypervManagementInfoWrapper.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

            ' The VM count sizes the progress bar; an empty or Nothing result returns at once.
            If dicVMState IsNot Nothing AndAlso dicVMState.Count > 0 Then
                lngHostCollection = dicVMState.Count
                GoTo startGetHardDiskACLForHost
            Else
                GoTo outHostDetails
            End If
outHostDetails:
            Exit Sub

' Also reached after a failed host check or connection, in which case the dictionary is empty and
' the loop does nothing.
startGetHardDiskACLForHost:

            objProcessingDlg.SetMaxProgressBarValue(lngHostCollection)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(currentHostCnt, lngHostCollection)

            ' Opens only the row-adding recordset over an empty result of tblHardDiskACL.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnDBConOpen = OpenConnection(objDBCommand, strDatabaseName)
                blnDBRstOpen = OpenRecordSet(objDBRecordset, "select * from " _
                & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskACL where 1=2", objDBCommand, _
                mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnDBConOpen = OpenDBConnectionEx(objDBCommand, strDatabaseName)
                blnDBRstOpen = OpenRecordsetEx(objDBCommand, objDBRecordset, "select * from " _
                & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskACL where 1=2")
            End If

            If blnDBConOpen Then
                If blnDBRstOpen Then

                    Try
                        If GetInputState() <> 0 Then
                            Call System.Windows.Forms.Application.DoEvents()
                        End If

                        ' Each VM entry is visited even after a cancel, but once the flag is set
                        ' the remaining entries do no work and add no progress.
                        For Each kvpVMState As KeyValuePair(Of String, String) In dicVMState
                            If GetInputState() <> 0 Then Call System.Windows.Forms.Application.DoEvents()

                            If mblnReportCollectionCanceled = False Then
                                ' The per-VM Try keeps one VM's share or WMI failure from stopping
                                ' the remaining VMs.
                                Try

                                    strVMName = kvpVMState.Key
                                    ' The host's own entry, ignoring case, produces no permission
                                    ' rows.
                                    If Not String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                        strpath = Nothing
                                        strpath = {strVMName}
                                        lstPath = Nothing

                                        strHardDiskName = String.Empty
                                        strLocation = String.Empty
                                        strpermission = String.Empty
                                        strAccessType = String.Empty
                                        strAccessCntrlAccount = String.Empty
                                        strIsInherited = String.Empty


                                        If blnIsWindows2008 Then
                                            Call HyperVCommonUtilities.VMSummaryInformation.GetvirtualHardDiskPath(strVMName, objManagementScope, lstPath)
                                            For Each strVMHardDiskName As String In lstPath

                                                ' Only the disk name and location are kept from the
                                                ' v2 settings helper.
                                                Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, objManagementScope, strVMHardDiskName, strHardDiskName, "", "", strLocation, 0, "", 0)

                                                ' A session to the host is set up before reading its
                                                ' share, in the v2 branch only.
                                                Call Utilities.EstablishSession(strHostName, mstrUserName, mstrPassword, 0, 0)

                                                strdirpath = strVMHardDiskName

                                                ' The colon becomes a dollar sign and the host is
                                                ' added in front, giving an administrative-share
                                                ' path such as \\HV1\D$\VMs\a.vhdx.
                                                strdirpath = "\\" + strHostName + "\" + strdirpath.Replace(":", "$")
                                                dirinfo = New System.IO.DirectoryInfo(strdirpath)

                                                Dim directorSecurity As System.Security.AccessControl.DirectorySecurity
                                                ' Raises an exception if the path is missing or
                                                ' access is denied; the per-VM Catch logs it and the
                                                ' VM's remaining disks are skipped.
                                                directorSecurity = dirinfo.GetAccessControl()

                                                ' Explicit and inherited rules, as security
                                                ' identifiers; each becomes one row.
                                                Dim replicaAccessRules As System.Security.AccessControl.AuthorizationRuleCollection = directorSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

                                                For Each ar As System.Security.AccessControl.FileSystemAccessRule In replicaAccessRules

                                                    Call HypervManagementInfoWrapper.GetPathPermissions(strHostName, ar, strpermission, strAccessType, strAccessCntrlAccount, strIsInherited)

                                                    objDBRecordset.AddNew()

                                                    objDBRecordset("DomainName") = strDomainName
                                                    objDBRecordset("Host Name") = strHostName

                                                    objDBRecordset("VM Name") = strVMName
                                                    objDBRecordset("State") = kvpVMState.Value

                                                    objDBRecordset("Hard Disk Name") = strHardDiskName
                                                    objDBRecordset("Location") = strLocation

                                                    objDBRecordset("Permission") = strpermission
                                                    objDBRecordset("Access Type") = strAccessType
                                                    objDBRecordset("User Name") = strAccessCntrlAccount
                                                    objDBRecordset("Is Inherited") = strIsInherited

                                                    objDBRecordset("Status Recorded as on") = System.DateTime.Now

                                                    objDBRecordset.Update()


                                                Next

                                            Next


                                            ' Skips the older-namespace helpers after the v2
                                            ' branch.
                                            GoTo endGetHardDiskACLForHost
                                        End If


                                        Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, objManagementScope, lstPath)
                                        For Each strVMHardDiskName As String In lstPath

                                            ' The older-namespace helper, again keeping only the
                                            ' disk name and location.
                                            Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, objManagementScope, strVMHardDiskName, strHardDiskName, "", "", strLocation, "", "", "")

                                            strdirpath = strVMHardDiskName

                                            strdirpath = "\\" + strHostName + "\" + strdirpath.Replace(":", "$")
                                            dirinfo = New System.IO.DirectoryInfo(strdirpath)

                                            Dim directorSecurity As System.Security.AccessControl.DirectorySecurity
                                            directorSecurity = dirinfo.GetAccessControl()

                                            Dim replicaAccessRules As System.Security.AccessControl.AuthorizationRuleCollection = directorSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

                                            For Each ar As System.Security.AccessControl.FileSystemAccessRule In replicaAccessRules

                                                Call HypervManagementInfoWrapper.GetPathPermissions(strHostName, ar, strpermission, strAccessType, strAccessCntrlAccount, strIsInherited)

                                                objDBRecordset.AddNew()

                                                objDBRecordset("DomainName") = strDomainName
                                                objDBRecordset("Host Name") = strHostName

                                                objDBRecordset("VM Name") = strVMName
                                                objDBRecordset("State") = kvpVMState.Value

                                                objDBRecordset("Hard Disk Name") = strHardDiskName
                                                objDBRecordset("Location") = strLocation

                                                objDBRecordset("Permission") = strpermission
                                                objDBRecordset("Access Type") = strAccessType
                                                objDBRecordset("User Name") = strAccessCntrlAccount
                                                objDBRecordset("Is Inherited") = strIsInherited

                                                objDBRecordset("Status Recorded as on") = System.DateTime.Now


                                                objDBRecordset.Update()

                                            Next


                                        Next

' Shared end of both branches for this VM.
endGetHardDiskACLForHost:
                                    End If

                                Catch exInner As Exception

                                    ' Logged under GetHardDiskACL; no error record is written for
                                    ' a single VM.
                                    WriteToLog(Err.Number, Err.Description, mstrModuleName, "GetHardDiskACL")

                                End Try

                                ' Progress advances after the VM's Try, so a VM that failed is
                                ' counted as well.
                                currentHostCnt = currentHostCnt + 1
                                objProcessingDlg.SetProgress(currentHostCnt, lngHostCollection)
                            End If
                        Next


                    Catch ex As Exception

                        ' Reached only for exceptions outside the per-VM Try, and recorded once
                        ' for the host.
                        HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetHardDiskACLForHost", "HardDisk", TimeStamp)

                    End Try


                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objDBRecordset, True)
                    Else
                        CloseRecordsetEx(objDBRecordset)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(objDBCommand)
                Else
                    CloseDBConnectionEx(objDBCommand)
                End If
            End If


        Catch ex As Exception
            ' Logs errors from the setup steps before the writing stage.
            WriteToLog(Err.Number, ex.Message, mstrModuleName, "GetHardDiskACLForHost")
        End Try
    End Sub

    ''' <summary>
    ''' Writes permission rows for one VM, mstrVMName, on mstrHostName; PrepareReport also calls it
    ''' once per scheduled entry in host mode. The VM's state is looked up by key in the host's full
    ''' VM list, and the progress range is a single step.
    ''' </summary>
    Private Sub CollectPermissionforVMHardDisk(ByVal strDatabaseName As String)
        Try
            Dim enmConnectionStatus As modGlobal.ConMGRConnectionStatus
            Dim strVMName As String
            Dim blnDBConOpen As Boolean = False
            Dim blnDBRstOpen As Boolean = False
            Dim objDBCommand As Object = Nothing
            Dim objDBConnection As Object = Nothing
            Dim objDBRecordset As Object = Nothing
            Dim blnNewDBConOpen As Boolean = False
            Dim blnNewDBRstOpen As Boolean = False
            Dim strDomainName As String
            Dim strHostName As String
            Dim lngNotPingError As Long
            Dim objManagementPath As ManagementPath
            Dim objManagementScope As ManagementScope
            Dim lstPath As List(Of String) = Nothing
            Dim strHardDiskName As String = String.Empty
            Dim strLocation As String = String.Empty
            Dim blnIsWindows2008 As Boolean = False
            Dim strpath() As String = Nothing

            Dim strAccessType As String
            Dim strdirpath As String
            Dim dirinfo As System.IO.DirectoryInfo
            Dim strpermission As String
            Dim strAccessCntrlAccount As String
            Dim strIsInherited As String

            Dim dicVMState As Generic.Dictionary(Of String, String)
            dicVMState = New Generic.Dictionary(Of String, String)
            Dim strWindowsVersion As String = String.Empty

            Dim lngHostCollection As Integer
            Dim currentHostCnt As Integer

            enmConnectionStatus = modGlobal.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            strHostName = mstrHostName
            strDomainName = mstrDomainName
            strVMName = mstrVMName

            objManagementScope = Nothing
            objManagementPath = Nothing

            lngNotPingError = 0
            If Not HypervManagementInfoWrapper.IsHostPinging(strHostName, lngNotPingError) Then
                ' A failed ping records the error and returns before any database work.
                HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, lngNotPingError, "Unable to Bind to computer", mstrModuleName, "GetHardDiskACLforVM", "HardDisk", TimeStamp)
                GoTo outHostDetails
            End If

            'Verify whether IP Address is of a Computer System or not
            If Not HypervManagementInfoWrapper.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then GoTo startGetHardDiskACLforVM

            strWindowsVersion = HypervManagementInfoWrapper.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

            ' Same 6.0 and 6.1 rule for choosing the namespace and helper pair.
            If strWindowsVersion.StartsWith("6.0") = True Or strWindowsVersion.StartsWith("6.1") = True Then
                objManagementScope = New ManagementScope("\\" + strHostName + "\root\virtualization")
                blnIsWindows2008 = False
            Else
                objManagementScope = New ManagementScope("\\" + strHostName + "\root\virtualization\v2")
                blnIsWindows2008 = True
            End If

            ' Credentials only for a remote host with both values set.
            If (String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                objManagementScope.Options.Username = mstrUserName
                objManagementScope.Options.Password = mstrPassword
            End If

            objManagementScope.Connect()

            If objManagementScope.IsConnected = False Then
                ' A scope that did not connect is recorded for the host, and the routine returns.
                HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, "Unable to connect to the WMI namespace", mstrModuleName, "GetHardDiskACLforVM", "HardDisk", TimeStamp)
                GoTo outHostDetails
            End If

            dicVMState = HypervManagementInfoWrapper.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

            If dicVMState IsNot Nothing AndAlso dicVMState.Count > 0 Then
                ' One VM is collected, so the progress range is one step.
                lngHostCollection = 1
                GoTo startGetHardDiskACLforVM
            Else
                GoTo outHostDetails
            End If

outHostDetails:
            Exit Sub

' Also reached after a failed host check, with no scope and the empty dictionary.
startGetHardDiskACLforVM:

            objProcessingDlg.SetMaxProgressBarValue(lngHostCollection)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(currentHostCnt, lngHostCollection)

            If ADConnectionManager.BackEndDatabase = 0 Then
                blnDBConOpen = OpenConnection(objDBCommand, strDatabaseName)
                blnDBRstOpen = OpenRecordSet(objDBRecordset, "select * from " _
                & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskACL where 1=2", objDBCommand, _
                mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnDBConOpen = OpenDBConnectionEx(objDBCommand, strDatabaseName)
                blnDBRstOpen = OpenRecordsetEx(objDBCommand, objDBRecordset, "select * from " _
                & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskACL where 1=2")
            End If

            If blnDBConOpen Then
                If blnDBRstOpen Then

                    Try
                        If GetInputState() <> 0 Then
                            Call System.Windows.Forms.Application.DoEvents()
                        End If

                        ' Shows the host and the VM being processed.
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))

                        ' Ordinal, case-sensitive name test with a single cancel check before any
                        ' work; the same name test is repeated inside the Try.
                        If String.Equals(mstrVMName, strHostName) = False And mblnReportCollectionCanceled = False Then

                            Try
                                If String.Equals(mstrVMName, strHostName) = False Then

                                    strpath = Nothing
                                    strpath = {strVMName}
                                    lstPath = Nothing

                                    strHardDiskName = String.Empty
                                    strLocation = String.Empty
                                    strpermission = String.Empty
                                    strAccessType = String.Empty
                                    strAccessCntrlAccount = String.Empty
                                    strIsInherited = String.Empty


                                    If blnIsWindows2008 Then
                                        Call HyperVCommonUtilities.VMSummaryInformation.GetvirtualHardDiskPath(strVMName, objManagementScope, lstPath)

                                        For Each strVMHardDiskName As String In lstPath

                                            ' Only the disk name and location are kept from the v2
                                            ' settings helper.
                                            Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, objManagementScope, strVMHardDiskName, strHardDiskName, "", "", strLocation, 0, "", 0)

                                            ' A session to the host is set up before its share is
                                            ' read, in the v2 branch only.
                                            Call Utilities.EstablishSession(strHostName, mstrUserName, mstrPassword, 0, 0)

                                            strdirpath = strVMHardDiskName

                                            ' Same share-path rewrite: D:\VMs\a.vhdx on HV1
                                            ' becomes \\HV1\D$\VMs\a.vhdx.
                                            strdirpath = "\\" + strHostName + "\" + strdirpath.Replace(":", "$")
                                            dirinfo = New System.IO.DirectoryInfo(strdirpath)

                                            Dim directorSecurity As System.Security.AccessControl.DirectorySecurity
                                            directorSecurity = dirinfo.GetAccessControl()

                                            ' Explicit and inherited rules, as security
                                            ' identifiers, each giving one row.
                                            Dim replicaAccessRules As System.Security.AccessControl.AuthorizationRuleCollection = directorSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

                                            For Each ar As System.Security.AccessControl.FileSystemAccessRule In replicaAccessRules

                                                Call HypervManagementInfoWrapper.GetPathPermissions(strHostName, ar, strpermission, strAccessType, strAccessCntrlAccount, strIsInherited)

                                                objDBRecordset.AddNew()

                                                objDBRecordset("DomainName") = strDomainName
                                                objDBRecordset("Host Name") = strHostName

                                                objDBRecordset("VM Name") = strVMName
                                                ' Item raises KeyNotFoundException if mstrVMName is
                                                ' not in the host's VM list; the inner Catch logs it
                                                ' and the row in progress is not saved.
                                                objDBRecordset("State") = dicVMState.Item(mstrVMName).ToString()

                                                objDBRecordset("Hard Disk Name") = strHardDiskName
                                                objDBRecordset("Location") = strLocation
                                                objDBRecordset("Permission") = strpermission
                                                objDBRecordset("Access Type") = strAccessType
                                                objDBRecordset("User Name") = strAccessCntrlAccount
                                                objDBRecordset("Is Inherited") = strIsInherited

                                                objDBRecordset("Status Recorded as on") = System.DateTime.Now


                                                objDBRecordset.Update()

                                            Next

                                        Next


                                        ' Skips the older-namespace branch once the v2 pair has
                                        ' run.
                                        GoTo endGetHardDiskACLforVM
                                    End If


                                    Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, objManagementScope, lstPath)
                                    For Each strVMHardDiskName As String In lstPath

                                        ' The older-namespace helper, keeping only the disk name
                                        ' and location.
                                        Call HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, objManagementScope, strVMHardDiskName, strHardDiskName, "", "", strLocation, "", "", "")

                                        strdirpath = strVMHardDiskName

                                        strdirpath = "\\" + strHostName + "\" + strdirpath.Replace(":", "$")
                                        dirinfo = New System.IO.DirectoryInfo(strdirpath)

                                        Dim directorSecurity As System.Security.AccessControl.DirectorySecurity
                                        directorSecurity = dirinfo.GetAccessControl()

                                        Dim replicaAccessRules As System.Security.AccessControl.AuthorizationRuleCollection = directorSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

                                        For Each ar As System.Security.AccessControl.FileSystemAccessRule In replicaAccessRules

                                            Call HypervManagementInfoWrapper.GetPathPermissions(strHostName, ar, strpermission, strAccessType, strAccessCntrlAccount, strIsInherited)

                                            objDBRecordset.AddNew()

                                            objDBRecordset("DomainName") = strDomainName
                                            objDBRecordset("Host Name") = strHostName

                                            objDBRecordset("VM Name") = strVMName
                                            ' The same keyed state lookup as the v2 branch, with
                                            ' the same exception when the VM is absent.
                                            objDBRecordset("State") = dicVMState.Item(mstrVMName).ToString()

                                            objDBRecordset("Hard Disk Name") = strHardDiskName
                                            objDBRecordset("Location") = strLocation

                                            objDBRecordset("Permission") = strpermission
                                            objDBRecordset("Access Type") = strAccessType
                                            objDBRecordset("User Name") = strAccessCntrlAccount
                                            objDBRecordset("Is Inherited") = strIsInherited

                                            objDBRecordset("Status Recorded as on") = System.DateTime.Now


                                            objDBRecordset.Update()

                                        Next
                                    Next

endGetHardDiskACLforVM:
                                End If

                            Catch exInner As Exception

                                ' A failure while reading this VM's disks or rules is logged under
                                ' GetHardDiskACL and gets no error record.
                                WriteToLog(Err.Number, Err.Description, mstrModuleName, "GetHardDiskACL")

                            End Try

                        End If

                    Catch ex As Exception

                        ' Reached only for exceptions outside the inner Try, and recorded against
                        ' the host.
                        HypervManagementInfoWrapper.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetHardDiskACLforVM", "HardDisk", TimeStamp)

                    End Try

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objDBRecordset, True)
                    Else
                        CloseRecordsetEx(objDBRecordset)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(objDBCommand)
                Else
                    CloseDBConnectionEx(objDBCommand)
                End If

            End If


        Catch ex As Exception
            ' Logs errors from the setup steps before the writing stage.
            WriteToLog(Err.Number, ex.Message, mstrModuleName, "GetHardDiskACLForVM")
        End Try
    End Sub
End Class
