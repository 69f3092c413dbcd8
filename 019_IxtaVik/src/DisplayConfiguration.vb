' Collects display hardware details from a list of hosts over WMI and writes one database row for
' each video controller or desktop monitor a host reports. CollectData stores the request in
' class-level fields and shows a modal ProcessingDialog. PrepareReport then either starts a
' BackgroundWorker whose DoWork picks a collector by tab name, or, in schedule mode, runs that
' same choice synchronously. GetVideoAdapterInfo and GetMonitorInfo share one shape: choose the
' source host table from the scan option, open an empty target recordset and a host recordset on
' two connections, ping each host, query WMI, and append rows until the hosts run out or
' cancellation is flagged. When collection finishes, the dialog is closed and a report status of
' D, or C when collection did not complete, is written with a timestamp.
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.IO
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager

Imports IxtaVik.modGlobal

''' <summary>
''' Exposes the class to COM under this ProgID. The m-prefixed fields that are used but not declared
''' here, such as the report ID, tab name, database name, credentials and the cancel and complete
''' flags, carry state between CollectData, PrepareReport, the two collectors and the worker
''' callbacks.
''' </summary>
<ProgId("DisplayConfiguration_NET.DisplayConfiguration")> _
Public Class DisplayConfiguration
    Inherits SELLETOCommon.DataCollectionBase
    ''' <summary>
    ''' Passed as the class name in every WriteToLog and SetErrorInfo call, so log entries can be
    ''' traced back to this collector.
    ''' </summary>
    Private Const mstrClassName = "DisplayConfiguration"
    ''' <summary>
    ''' Declared WithEvents so the dialog's onReportCollectionCanceled event reaches the handler
    ''' further down. A new dialog is created in each CollectData call, and PrepareReport and both
    ''' collectors dereference it, so CollectData must run before any of them.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog
    ''' <summary>
    ''' Scan profile name; it is read only by scan option 2, where it adds a [Profile Name]
    ''' condition to the host query.
    ''' </summary>
    Private mstrProfileName As String
    Private objConnectionMGR As Object
    ''' <summary>
    ''' Controls how scan option 0 gathers hosts. A value of 0 calls GetSelectedComputerinDomains
    ''' and reads tblServers. Any other value reads ConnectionDetails.xml, calls
    ''' CollectADComputersInDomainForSchedule and reads tblADServers.
    ''' </summary>
    Private mintWMIEnumMode As Integer
    ''' <summary>
    ''' Instance worker. RunWorkerCompleted is wired to it through Handles, while PrepareReport
    ''' starts the shared ProcessingDialog.mBackGroundWorker and attaches the same two handlers to
    ''' that worker with AddHandler.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' The DC, Servers and Computers flags are passed unchanged to whichever host-gathering helper
    ''' scan option 0 calls.
    ''' </summary>
    Private _DC As Boolean
    Private _Servers As Boolean
    Private _Computers As Boolean
    ''' <summary>
    ''' CollectData compares this value with "N". Only that exact value puts the dialog into
    ''' schedule mode; any other value, Nothing included, leaves it interactive.
    ''' </summary>
    Private _IsInteractive As String
    Public Property DC() As Boolean
        Get
            DC = _DC
        End Get
        Set(value As Boolean)
            _DC = value
        End Set
    End Property

    Public Property Servers() As Boolean
        Get
            Servers = _Servers
        End Get
        Set(value As Boolean)
            _Servers = value
        End Set
    End Property

    Public Property Computers() As Boolean
        Get
            Computers = _Computers
        End Get
        Set(value As Boolean)
            _Computers = value
        End Set
    End Property
    Private Property IsInteractive() As String
        Get
            IsInteractive = _IsInteractive
        End Get
        Set(value As String)
            _IsInteractive = value
        End Set
    End Property
    Public Property EnumMode() As Integer
        Get
            EnumMode = mintWMIEnumMode
        End Get
        Set(ByVal Value As Integer)
            mintWMIEnumMode = Value
        End Set
    End Property


    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            objConnectionMGR = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the path also writes the global gstrAppPath, so code that reads the global sees the
    ''' same folder as this instance.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            gstrAppPath = Value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property
    ''' <summary>
    ''' Host and domain are written into the report status record. The domain also forms the
    ''' DomainName filter of the host list query.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property
    Public WriteOnly Property DomainName() As String
        Set(ByVal Value As String)
            mstrDomainName = Value
        End Set
    End Property
    ''' <summary>
    ''' These credentials, together with ConnectAsPassword, are passed to WMIOpenObjectEx and
    ''' GetVideoControllerRefreshRate for every remote host.
    ''' </summary>
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property
    ''' <summary>
    ''' Adds a backslash only when the stored path lacks one. For example, "C:\App" with "x.log"
    ''' gives "C:\App\x.log", and "C:\App\" gives the same result. An empty AppPath yields "\x.log",
    ''' because Right of an empty string is not "\".
    ''' </summary>
    Public Shadows Function CurrentPath(ByRef strFileName As String) As String
        CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function

    ''' <summary>
    ''' Copies the request into class-level fields, which PrepareReport and the collectors read
    ''' later. It then blocks on the modal processing dialog until CloseDialog is called.
    ''' </summary>
    Public Shadows Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        ' Any failure in this method is logged under "CollectData" and the method returns without
        ' rethrowing.
        On Error GoTo ErrHandle

        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrProfileName = strScanProfileName

        objProcessingDlg = New ProcessingDialog

        Dim objProgress As New ProgressDialog
        objProcessingDlg.ProgressDialog = objProgress
        ' Hands this collector to the dialog so the dialog has a reference back to it.
        objProcessingDlg.DataCollectorObject = Me
        ' Schedule mode decides later whether PrepareReport runs collection on a worker thread or
        ' inline.
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
        objProcessingDlg.ShowCancelButton(True)
        ' The cancel button is shown but stays disabled. It becomes enabled only when a collector
        ' calls EnableCancelButton(True), after the host count is known.
        objProcessingDlg.CancelButtonEnabled = False
        ' ShowDialog returns only once the dialog closes. CloseDialog is called from
        ' PrepareReport's schedule branch or from RunWorkerCompleted.
        objProcessingDlg.ShowDialog()
        objProgress.Dispose()

        Exit Sub
ErrHandle:
        WriteToLog(Err.Number, Err.Description, mstrClassName, "CollectData")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Starts collection for the tab stored by CollectData. In interactive mode it launches a
    ''' worker and returns at once, and RunWorkerCompleted later closes the dialog and writes the
    ''' status. In schedule mode it collects, closes the dialog and writes the status before
    ''' returning.
    ''' </summary>
    Public Sub PrepareReport()
        Dim strToday As String
        Dim strReportStatus As String

        Try
            strToday = String.Empty
            ' Cancel stays disabled while the host list is being prepared. The collectors enable
            ' it once the progress range is set.
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.SetReportDescription("Preparing to collect report...")
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            If objProcessingDlg.IsScheduleMode = False Then
                Dim objProgress As ProgressDialog
                ' A fresh worker on every call means the handlers added below are attached exactly
                ' once to the worker that runs.
                ProcessingDialog.mBackGroundWorker = New System.ComponentModel.BackgroundWorker
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf mBackGroundWorker_DoWork
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf mBackGroundWorker_RunWorkerCompleted

                ' RunWorkerAsync returns immediately. DoWork then runs the collector on a
                ' thread-pool thread.
                ProcessingDialog.mBackGroundWorker.RunWorkerAsync()
                objProgress = New ProgressDialog
                If objProgress.InvokeRequired Then
                    objProgress.Invoke(New System.Windows.Forms.MethodInvoker(Sub() objProgress = New ProgressDialog))
                Else
                    objProgress = New ProgressDialog
                End If
            Else
                ' Inline collection on the calling thread. A tab name matching neither case
                ' collects nothing, but the status below is still written.
                Select Case mstrTabName
                    Case Is = "Monitor Info"
                        GetMonitorInfo(miScanOption, mstrReportDBName)

                    Case Is = "Video Adapter Info"
                        GetVideoAdapterInfo(miScanOption, mstrReportDBName)

                End Select
                ' Status rule: a run that was not canceled is marked complete and gets "D". A
                ' canceled run leaves the complete flag as it was, so it gets "C" unless something
                ' earlier had set the flag True.
                objProcessingDlg.CloseDialog()
                If mblnReportCollectionCanceled = False Then
                    mblnReportCollectionComplete = True
                End If
                strReportStatus = "D"
                If mblnReportCollectionComplete = False Then
                    strReportStatus = "C"
                End If

                ' Timestamp with a two-digit day, abbreviated month, year and a 12-hour clock with
                ' an AM/PM designator, as built from the current local time.
                strToday = Format$(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
                SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, "DisplayConfigurations", TimeStamp, strToday)

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, mstrClassName, "PrepareReport")

        End Try

        ' Runs after both branches and after any caught exception. In interactive mode it runs
        ' while the worker may still be collecting.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
    End Sub
    ''' <summary>
    ''' Raised by the dialog. Setting the flag ends each collector's host loop at its next check and
    ''' makes the final status "C".
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub
    ''' <summary>
    ''' Reads Win32_VideoController from every reachable host in the chosen list and appends one
    ''' tblVideoAdapterInfo row for each controller. Failures for a host are recorded through
    ''' SetErrorInfo, and that host is then skipped.
    ''' </summary>
    Private Sub GetVideoAdapterInfo(ByVal iDomainOption As Short, ByVal strDatabaseName As String)
        ' With Resume Next, a failing statement is skipped and execution continues. That is why
        ' each WMI property read below is bracketed by Err.Clear and an Err.Number check: each
        ' error is logged against its own field, and the row is still written.
        On Error Resume Next
        Dim objWMICMD As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim objRecordset2 As Object = Nothing
        Dim objconnection2 As Object = Nothing
        Dim objconnection As Object = Nothing
        Dim objWMIService As Object = Nothing
        Dim objWMIObjectSet As Object
        Dim blnHostIsPinging As Boolean
        Dim blnAddToList As Boolean
        Dim blnCreateInDB As Boolean
        Dim lngPingTime As Long
        Dim iProgCtr As Integer
        Dim iRecCount As Integer
        Dim objSystemSet As Object
        Dim strQuery As String
        Dim strMemBits As String
        Dim strDACType As String
        Dim strAdapterName As String
        Dim strVideoMode As String
        Dim strMemSize As String
        Dim strDriverVersion As String
        Dim lngValue As Double
        Dim strHostName As String
        Dim strDomainName As String
        Dim strConnectionName As String
        Dim strTableName As String = ""
        Dim udtConnectStatus As ConMGRConnectionStatusEnum
        udtConnectStatus = ConMGRConnectionStatusEnum.ConMGRConnectionStatusNotConnected
        Dim colWMIObjectSet As Object = Nothing
        Dim dtDriverDate As Date
        ' Base filter shared by the record count and the host query. Case 2 extends it, and it is
        ' rebuilt on every call.
        strDomainName = "DomainName = " & Quotes(mstrDomainName)
        ' In interactive mode the instance worker is set to report progress and support
        ' cancellation.
        If objProcessingDlg.IsScheduleMode = False Then
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
        End If

        ' Scan option 0 reads a freshly gathered selection of hosts, 1 reads the domain summary
        ' host list, and 2 reads the profile computer list. Any other value leaves strTableName
        ' empty.
        Select Case iDomainOption
            Case 0  'selected servers from the domain
                If mintWMIEnumMode = 0 Then
                    ' Called before the record count and the query, so whatever it leaves in the
                    ' prefixed tblServers table is what the loop reads.
                    GetSelectedComputerinDomains(mstrDomainName, strDatabaseName, "DisplayConfigurations", TimeStamp, DC, Servers, Computers)
                    strConnectionName = strDatabaseName
                    strTableName = GetSQLTablesPrefixName("DisplayConfigurations", TimeStamp) & "tblServers"
                Else
                    ' The connection details file sits in a Settings folder under the directory
                    ' returned by RetrieveDataFromConfiguration, and it is read before the AD
                    ' helper is called.
                    ReadExistingConnection(Path.Combine(RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                    CollectADComputersInDomainForSchedule(mstrDomainName, strDatabaseName, GetSQLTablesPrefixName("DisplayConfigurations", TimeStamp), DC, Servers, Computers)
                    strConnectionName = strDatabaseName
                    strTableName = GetSQLTablesPrefixName("DisplayConfigurations", TimeStamp) & "tblADServers"
                End If
            Case 1  'all servers in domain
                strConnectionName = strDatabaseName
                strTableName = GetSQLTablesPrefixName("DisplayConfigurations", TimeStamp) & "tblDomainSummaryHostsList"
            Case 2
                strConnectionName = strDatabaseName
                strTableName = GetSQLTablesPrefixName("DisplayConfigurations", TimeStamp) & "tblProfileComputerList"
                ' Narrows the list to one profile. The filter becomes: DomainName = <domain> AND
                ' [Profile Name] = <profile>.
                strDomainName = strDomainName & " AND [Profile Name] = " & Quotes(mstrProfileName)
        End Select

        ' Built once, before the loop reassigns strDomainName, so the query keeps the requested
        ' domain filter.
        strQuery = "SELECT * from " & strTableName & " WHERE " & strDomainName
        blnAddToList = True
        ' The count uses the same table and filter as the query, so the progress bar spans exactly
        ' the rows the loop visits. For example, 40 hosts set the maximum to 40, starting at 0.
        iRecCount = GetRecordCount(strTableName, strDatabaseName, "DisplayConfigurations", strDomainName)
        Call objProcessingDlg.SetMaxProgressBarValue(iRecCount)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        Call objProcessingDlg.SetProgress(iProgCtr, iRecCount)
        objProcessingDlg.EnableCancelButton(True)
        blnCreateInDB = False
        blnAddToList = False
        Dim Success1, Success2 As Boolean
        Success1 = False
        Success2 = False

        ' BackEndDatabase 0 selects the OpenConnection and OpenRecordSet helper family and an
        ' unprefixed target table. Any other value selects the Ex helpers and the table name
        ' prefixed by GetSQLTablesPrefixName.
        If BackEndDatabase = 0 Then
            blnCreateInDB = OpenConnection(objconnection, strDatabaseName)
        Else
            blnCreateInDB = OpenDBConnectionEx(objconnection, strDatabaseName)
        End If

        If blnCreateInDB = True Then
            If BackEndDatabase = 0 Then
                ' The condition 1=2 is never true, so this opens the target table with its columns
                ' but no rows. It serves only as a buffer for AddNew and Update.
                Success1 = OpenRecordSet(objRecordset2, "select * from tblVideoAdapterInfo where 1=2", objconnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                Success1 = OpenRecordsetEx(objconnection, objRecordset2, "select * from " & GetSQLTablesPrefixName("DisplayConfigurations", TimeStamp) & "tblVideoAdapterInfo where 1=2")
            End If
            If Success1 = True Then
                If BackEndDatabase = 0 Then
                    ' A second connection carries the read-only, forward-only host cursor, while
                    ' the first connection holds the writable target recordset.
                    blnAddToList = OpenConnection(objconnection2, strDatabaseName)
                Else
                    blnAddToList = OpenDBConnectionEx(objconnection2, strDatabaseName)
                End If
                If blnAddToList = True Then
                    If BackEndDatabase = 0 Then
                        Success2 = OpenRecordSet(objRecordset, strQuery, objconnection2, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                    Else
                        Success2 = OpenRecordsetEx(objconnection2, objRecordset, strQuery)
                    End If
                    If Success2 = True Then
                        ' The loop ends on cancel or at the end of the host list. VB's And
                        ' evaluates both operands here.
                        Do While mblnReportCollectionCanceled = False And Not objRecordset.EOF
                            ' Messages are pumped only when GetInputState reports pending mouse or
                            ' keyboard input, which keeps the dialog responsive without calling
                            ' DoEvents on every row.
                            If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                            strHostName = objRecordset("Host Name").Value
                            ' The row's own domain replaces the filter string; the query has
                            ' already been built, and this value is what gets stored on each
                            ' inserted row.
                            strDomainName = objRecordset("DomainName").Value
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}" & "Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))
                            ' Hosts are pinged before WMI is tried. If the ping fails, the host is
                            ' logged with lngPingTime as its code and WMI is skipped.
                            blnHostIsPinging = IsHostPinging(strHostName, lngPingTime)
                            If blnHostIsPinging = True Then
                                ' Clears any error pair left from the previous host, so a failed
                                ' connection to this host cannot report stale details.
                                If Not IsNothing(objWMICMD) Then
                                    objWMICMD = Nothing
                                End If
                                ' On success the service object is ready for ExecQuery. On failure
                                ' a non-Nothing objWMICMD supplies the error code and text used in
                                ' the ElseIf branch; if it is Nothing, nothing is logged.
                                If WMIOpenObjectEx(strHostName, "root\cimv2", mstrUserName, mstrPassword, objWMIService, objWMICMD) Then
                                    objSystemSet = objWMIService.ExecQuery("SELECT * FROM Win32_VideoController")
                                    If Not objSystemSet Is Nothing Then
                                        ' A Nothing result logs nothing. An empty collection is
                                        ' recorded through SetErrorInfo with code -1.
                                        If objSystemSet.Count > 0 Then
                                            For Each objWMIObjectSet In objSystemSet
                                                ' The dialog's flag is rechecked before each
                                                ' controller. When it is set, the loop exits here
                                                ' and the outer loop stops after the current host's
                                                ' progress step.
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                If mblnReportCollectionCanceled = False Then
                                                    ' Each property is reset for every controller, so a
                                                    ' value the next controller lacks is stored as
                                                    ' Nothing rather than carried over from the previous
                                                    ' one.
                                                    strAdapterName = Nothing

                                                    Err.Clear()
                                                    If IsDBNull(objWMIObjectSet.Name) = False Then
                                                        strAdapterName = objWMIObjectSet.Name
                                                    End If

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetVideoAdapterInfo - Adapter Name")
                                                    End If
                                                    strMemBits = Nothing

                                                    Err.Clear()
                                                    If IsDBNull(objWMIObjectSet.CurrentBitsPerPixel) = False Then
                                                        lngValue = objWMIObjectSet.CurrentBitsPerPixel
                                                        ' The bit depth becomes a label; for example, 32 is
                                                        ' stored as "32 bit".
                                                        strMemBits = CStr(lngValue) & " bit"
                                                    End If

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetVideoAdapterInfo - Color Quality")
                                                    End If
                                                    strVideoMode = Nothing

                                                    Err.Clear()
                                                    If IsDBNull(objWMIObjectSet.VideoModeDescription) = False Then
                                                        strVideoMode = objWMIObjectSet.VideoModeDescription
                                                    End If

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetVideoAdapterInfo - Video Mode")
                                                    End If
                                                    strDACType = Nothing

                                                    Err.Clear()
                                                    If IsDBNull(objWMIObjectSet.AdapterDACType) = False Then
                                                        strDACType = objWMIObjectSet.AdapterDACType
                                                    End If

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetVideoAdapterInfo - DAC Type")
                                                    End If
                                                    strDriverVersion = Nothing

                                                    Err.Clear()
                                                    If IsDBNull(objWMIObjectSet.DriverVersion) = False Then
                                                        strDriverVersion = objWMIObjectSet.DriverVersion
                                                    End If

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetVideoAdapterInfo - Driver Version")
                                                    End If

                                                    ' The sentinel date means "no driver date". It
                                                    ' survives when the property is null or when
                                                    ' conversion fails, since Resume Next then skips the
                                                    ' assignment.
                                                    dtDriverDate = #1/1/1601#
                                                    Err.Clear()
                                                    If IsDBNull(objWMIObjectSet.DriverDate) = False Then
                                                        ' WMIDateToString's result is converted implicitly
                                                        ' to Date. If that conversion throws, the error is
                                                        ' logged below and the sentinel remains.
                                                        dtDriverDate = WMIDateToString(objWMIObjectSet.DriverDate)
                                                    End If

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetVideoAdapterInfo - Driver Date")
                                                    End If
                                                    strMemSize = Nothing

                                                    Err.Clear()
                                                    If IsDBNull(objWMIObjectSet.AdapterRAM) = False Then
                                                        lngValue = objWMIObjectSet.AdapterRAM
                                                        ' AdapterRAM is in bytes and is divided by 1024
                                                        ' squared to give MB. For example, 100000000 becomes
                                                        ' 95.367431640625, then 95.37 after rounding to two
                                                        ' places. The result is stored as a string.
                                                        lngValue = lngValue / (1024 ^ 2)
                                                        strMemSize = Math.Round(lngValue, 2)
                                                    End If

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetVideoAdapterInfo - Memory Size")
                                                    End If

                                                    Err.Clear()

                                                    ' Errors from field assignments are not checked. A
                                                    ' failing assignment leaves that column at its
                                                    ' default and the row is still updated.
                                                    objRecordset2.AddNew()
                                                    objRecordset2("DomainName") = strDomainName
                                                    objRecordset2("Host Name") = strHostName
                                                    objRecordset2("Adapter Name") = strAdapterName
                                                    objRecordset2("Video Mode") = strVideoMode
                                                    objRecordset2("Color Quality") = strMemBits
                                                    objRecordset2("DAC Type") = strDACType
                                                    objRecordset2("Driver Version") = strDriverVersion
                                                    objRecordset2("Memory Size (MB)") = strMemSize
                                                    ' The Driver Date column is set only when a real
                                                    ' date was read; otherwise it keeps the recordset's
                                                    ' default.
                                                    If dtDriverDate <> #1/1/1601# Then
                                                        objRecordset2("Driver Date") = dtDriverDate
                                                    End If

                                                    ' Clearing here means the check below sees only an
                                                    ' error raised by Update.
                                                    Err.Clear()

                                                    objRecordset2.Update()

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetVideoAdapterInfo")
                                                        ' A failed Update is logged and cancelled, so the
                                                        ' next AddNew does not start on top of a pending
                                                        ' edit.
                                                        objRecordset2.CancelUpdate()
                                                    End If
                                                Else
                                                    Exit For
                                                End If
                                            Next
                                        Else
                                            ' A host that answered but listed no controllers gets
                                            ' an error row with code -1 and no adapter rows.
                                            Call SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Video Adapter Information", -1, "No Video Controller information available or WMI returned an error.", mstrClassName, "GetVideoAdapterInfo", "DisplayConfigurations", TimeStamp)
                                        End If
                                    End If
                                ElseIf IsNothing(objWMICMD) = False Then
                                    ' Element 0 of objWMICMD supplies the error code and element 1
                                    ' the description. The variable is then cleared for the next
                                    ' host.
                                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", objWMICMD(0), objWMICMD(1), mstrClassName, "GetVideoAdapterInfo", "DisplayConfigurations", TimeStamp)
                                    objWMICMD = Nothing
                                End If
                            Else
                                ' The ping time is passed in the error-code argument, and the
                                ' message records the host as unreachable.
                                Call SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", lngPingTime, "Unable to bind to computer", mstrClassName, "GetVideoAdapterInfo", "DisplayConfigurations", TimeStamp)
                            End If
                            ' Progress advances once per host, whatever the outcome, so the bar
                            ' reaches iRecCount only when every row was visited.
                            iProgCtr = iProgCtr + 1
                            Call objProcessingDlg.SetProgress(iProgCtr, iRecCount)
                            objRecordset.MoveNext()
                        Loop
                        ' Resources are closed in reverse order of opening: host cursor, host
                        ' connection, target recordset, target connection. Each close happens only
                        ' if its open succeeded.
                        If BackEndDatabase = 0 Then
                            Call CloseRecordset(objRecordset, True)
                        Else
                            Call CloseRecordsetEx(objRecordset)
                        End If
                    End If
                    If BackEndDatabase = 0 Then
                        Call CloseConnection(objconnection2)
                    Else
                        Call CloseDBConnectionEx(objconnection2)
                    End If
                End If
                If BackEndDatabase = 0 Then
                    Call CloseRecordset(objRecordset2, True)
                Else
                    Call CloseRecordsetEx(objRecordset2)
                End If
            End If
            If BackEndDatabase = 0 Then
                Call CloseConnection(objconnection)
            Else
                Call CloseDBConnectionEx(objconnection)
            End If
        End If
        ' The second pass below retries the close on every object still referenced, whether or not
        ' the nested path already closed it. Under Resume Next, an error from closing an object
        ' twice does not stop the method.
        objWMIService = Nothing
        objWMIObjectSet = Nothing
        objSystemSet = Nothing

        'Verify if recordsets are closed before setting them to nothing
        If Not objRecordset2 Is Nothing Then
            If BackEndDatabase = 0 Then
                Call CloseRecordset(objRecordset2, True)
            Else
                Call CloseRecordsetEx(objRecordset2)
            End If
        End If

        If Not objRecordset Is Nothing Then
            If BackEndDatabase = 0 Then
                Call CloseRecordset(objRecordset, True)
            Else
                Call CloseRecordsetEx(objRecordset)
            End If
        End If

        'Verify if connection is closed before setting them to nothing
        If Not objconnection Is Nothing Then
            If BackEndDatabase = 0 Then
                Call CloseConnection(objconnection)
            Else
                Call CloseDBConnectionEx(objconnection)
            End If
        End If

        If Not objconnection2 Is Nothing Then
            If BackEndDatabase = 0 Then
                Call CloseConnection(objconnection2)
            Else
                Call CloseDBConnectionEx(objconnection2)
            End If
        End If

        If Not IsNothing(objWMICMD) Then
            objWMICMD = Nothing
        End If

        colWMIObjectSet = Nothing

    End Sub
    ''' <summary>
    ''' Same control flow as GetVideoAdapterInfo, but it reads Win32_DesktopMonitor and writes
    ''' tblMonitorInfo rows with name, manufacturer, DPI, resolution and refresh rate. It makes one
    ''' extra refresh-rate call per monitor, and it does not write a driver date or memory size.
    ''' </summary>
    Private Sub GetMonitorInfo(ByVal iDomainOption As Short, ByVal strDatabaseName As String)
        ' Resume Next again lets each monitor property fail on its own. Err.Clear before each read
        ' keeps the log entries matched to the correct field.
        On Error Resume Next
        Dim objWMICMD As Object = Nothing
        Dim objRecordset As Object = Nothing
        Dim objRecordset2 As Object = Nothing
        Dim objconnection2 As Object = Nothing
        Dim objconnection As Object = Nothing
        Dim objWMIService As Object = Nothing
        Dim objWMIObjectSet As Object
        Dim blnHostIsPinging As Boolean
        Dim blnAddToList As Boolean
        Dim blnCreateInDB As Boolean
        Dim lngPingTime As Long
        Dim iProgCtr As Integer
        Dim iRecCount As Integer
        Dim objSystemSet As Object
        Dim strQuery As String
        Dim strMonName As String
        Dim strMonMFG As String
        Dim strDPISetting As String
        Dim strScreenRes As String
        Dim strScreenRef As String
        Dim lngValue As Double
        Dim lngVerRes As Double
        Dim lngHorRes As Double
        Dim strHostName As String
        Dim strDomainName As String
        Dim strConnectionName As String
        Dim strTableName As String = ""
        Dim udtConnectStatus As ConMGRConnectionStatusEnum
        udtConnectStatus = ConMGRConnectionStatusEnum.ConMGRConnectionStatusNotConnected
        Dim colWMIObjectSet As Object = Nothing

        strDomainName = "DomainName = " & Quotes(mstrDomainName)
        ' In interactive mode, unlike the adapter collector, the flags are set on the shared
        ' ProcessingDialog worker that PrepareReport started.
        If objProcessingDlg.IsScheduleMode = False Then
            ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
            ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
        End If

        Select Case iDomainOption
            Case 0  'selected servers from the domain
                If mintWMIEnumMode = 0 Then
                    GetSelectedComputerinDomains(mstrDomainName, strDatabaseName, "DisplayConfigurations", TimeStamp, DC, Servers, Computers)
                    strConnectionName = strDatabaseName
                    strTableName = GetSQLTablesPrefixName("DisplayConfigurations", TimeStamp) & "tblServers"
                Else
                    ReadExistingConnection(Path.Combine(RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                    CollectADComputersInDomainForSchedule(mstrDomainName, strDatabaseName, GetSQLTablesPrefixName("DisplayConfigurations", TimeStamp), DC, Servers, Computers)
                    strConnectionName = strDatabaseName
                    strTableName = GetSQLTablesPrefixName("DisplayConfigurations", TimeStamp) & "tblADServers"
                End If
            Case 1  'all servers in domain
                strConnectionName = strDatabaseName
                strTableName = GetSQLTablesPrefixName("DisplayConfigurations", TimeStamp) & "tblDomainSummaryHostsList"
            Case 2
                strConnectionName = strDatabaseName
                strTableName = GetSQLTablesPrefixName("DisplayConfigurations", TimeStamp) & "tblProfileComputerList"
                strDomainName = strDomainName & " AND [Profile Name] = " & Quotes(mstrProfileName)
        End Select
        strQuery = "SELECT * from " & strTableName & " WHERE " & strDomainName
        blnAddToList = True
        iRecCount = GetRecordCount(strTableName, strDatabaseName, "DisplayConfigurations", strDomainName)
        ' The progress range is set from the host count before the loop, so SetProgress moves from
        ' 0 to iRecCount as each host is processed.
        Call objProcessingDlg.SetMaxProgressBarValue(iRecCount)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        Call objProcessingDlg.SetProgress(iProgCtr, iRecCount)
        objProcessingDlg.EnableCancelButton(True)
        blnCreateInDB = False
        blnAddToList = False
        Dim Success1, Success2 As Boolean
        Success1 = False
        Success2 = False

        If BackEndDatabase = 0 Then
            blnCreateInDB = OpenConnection(objconnection, strDatabaseName)
        Else
            blnCreateInDB = OpenDBConnectionEx(objconnection, strDatabaseName)
        End If

        If blnCreateInDB = True Then
            If BackEndDatabase = 0 Then
                Success1 = OpenRecordSet(objRecordset2, "select * from tblMonitorInfo where 1=2", objconnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                Success1 = OpenRecordsetEx(objconnection, objRecordset2, "select * from " & GetSQLTablesPrefixName("DisplayConfigurations", TimeStamp) & "tblMonitorInfo where 1=2")
            End If
            If Success1 = True Then
                If BackEndDatabase = 0 Then
                    blnAddToList = OpenConnection(objconnection2, strDatabaseName)
                Else
                    blnAddToList = OpenDBConnectionEx(objconnection2, strDatabaseName)
                End If
                If blnAddToList = True Then
                    If BackEndDatabase = 0 Then
                        Success2 = OpenRecordSet(objRecordset, strQuery, objconnection2, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                    Else
                        Success2 = OpenRecordsetEx(objconnection2, objRecordset, strQuery)
                    End If
                    If Success2 = True Then
                        Do While mblnReportCollectionCanceled = False And Not objRecordset.EOF
                            If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                            strHostName = objRecordset("Host Name").Value
                            strDomainName = objRecordset("DomainName").Value
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}" & "Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))
                            blnHostIsPinging = IsHostPinging(strHostName, lngPingTime)
                            If blnHostIsPinging = True Then
                                If Not IsNothing(objWMICMD) Then
                                    objWMICMD = Nothing
                                End If
                                If WMIOpenObjectEx(strHostName, "root\cimv2", mstrUserName, mstrPassword, objWMIService, objWMICMD) Then
                                    ' Each desktop monitor instance produces one output row. If a
                                    ' host reports several monitors, it gets several rows, each
                                    ' repeating the host and domain.
                                    objSystemSet = objWMIService.ExecQuery("SELECT * FROM Win32_DesktopMonitor")
                                    If Not objSystemSet Is Nothing Then
                                        If objSystemSet.Count > 0 Then
                                            For Each objWMIObjectSet In objSystemSet
                                                ' Cancellation is checked per monitor, so a long
                                                ' host is interrupted between monitor instances
                                                ' rather than after the whole host.
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                If mblnReportCollectionCanceled = False Then
                                                    strMonName = Nothing

                                                    Err.Clear()
                                                    If IsDBNull(objWMIObjectSet.Name) = False Then
                                                        strMonName = objWMIObjectSet.Name
                                                    End If

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetMonitorInfo - Monitor Name")
                                                    End If
                                                    strMonMFG = Nothing

                                                    Err.Clear()
                                                    If IsDBNull(objWMIObjectSet.MonitorManufacturer) = False Then
                                                        strMonMFG = objWMIObjectSet.MonitorManufacturer
                                                    End If

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetMonitorInfo - Manufacturer")
                                                    End If
                                                    strDPISetting = Nothing

                                                    Err.Clear()
                                                    If IsDBNull(objWMIObjectSet.PixelsPerXLogicalInch) = False Then
                                                        ' The logical horizontal DPI becomes a label; for
                                                        ' example, 96 is stored as "96 DPI".
                                                        lngValue = objWMIObjectSet.PixelsPerXLogicalInch
                                                        strDPISetting = CStr(lngValue) & " DPI"
                                                    End If

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetMonitorInfo - DPI Setting")
                                                    End If
                                                    ' -1 marks a missing dimension, because a null or
                                                    ' unreadable ScreenWidth or ScreenHeight leaves it
                                                    ' in place.
                                                    lngHorRes = -1

                                                    Err.Clear()
                                                    If IsDBNull(objWMIObjectSet.ScreenWidth) = False Then
                                                        lngHorRes = objWMIObjectSet.ScreenWidth
                                                    End If

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetMonitorInfo - Screen Width")
                                                    End If
                                                    lngVerRes = -1

                                                    Err.Clear()
                                                    If IsDBNull(objWMIObjectSet.ScreenHeight) = False Then
                                                        lngVerRes = objWMIObjectSet.ScreenHeight
                                                    End If

                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetMonitorInfo - Screen Height")
                                                    End If
                                                    strScreenRes = Nothing

                                                    ' Resolution text is built only when both dimensions
                                                    ' were read. For example, 1920 and 1080 give "1920
                                                    ' by 1080 pixels"; if either is -1, the column gets
                                                    ' Nothing.
                                                    If lngVerRes = -1 Or lngHorRes = -1 Then

                                                    Else
                                                        strScreenRes = CStr(lngHorRes) & " by " & CStr(lngVerRes) & " pixels"
                                                    End If
                                                    strScreenRef = Nothing

                                                    Err.Clear()
                                                    ' The refresh rate is fetched by a separate call for
                                                    ' each monitor, which also receives the credentials
                                                    ' and the cancel flag. On failure, a non-Nothing
                                                    ' objWMICMD is logged as a "Screen Refresh Rate"
                                                    ' error and cleared, and the row is still written
                                                    ' with strScreenRef as it was left.
                                                    If GetVideoControllerRefreshRate(strHostName, mstrUserName, mstrPassword, strScreenRef, objWMICMD, mblnReportCollectionCanceled) = False Then
                                                        If Not IsNothing(objWMICMD) Then
                                                            Call SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Screen Refresh Rate", objWMICMD(0), objWMICMD(1), mstrClassName, "GetMonitorInfo", "DisplayConfigurations", TimeStamp)
                                                            objWMICMD = Nothing
                                                        End If
                                                    End If

                                                    ' Drops any error left by the refresh-rate call so
                                                    ' it is not mistaken for a field-assignment error.
                                                    Err.Clear()

                                                    objRecordset2.AddNew()
                                                    objRecordset2("DomainName") = strDomainName
                                                    objRecordset2("Host Name") = strHostName
                                                    objRecordset2("Monitor Name") = strMonName
                                                    objRecordset2("Manufacturer") = strMonMFG
                                                    objRecordset2("DPI Setting") = strDPISetting
                                                    objRecordset2("Screen Resolution") = strScreenRes
                                                    objRecordset2("Screen Refresh Rate") = strScreenRef

                                                    Err.Clear()

                                                    objRecordset2.Update()

                                                    ' Only an error raised by Update reaches this check,
                                                    ' because of the Err.Clear just before it. The
                                                    ' pending row is then cancelled.
                                                    If Err.Number Then
                                                        WriteToLog(Err.Number, Err.Description, mstrClassName, "GetMonitorInfo")
                                                        objRecordset2.CancelUpdate()
                                                    End If
                                                Else
                                                    Exit For
                                                End If
                                            Next
                                        Else
                                            ' A host with no desktop monitor instances gets an
                                            ' error record with code -1 and no monitor rows.
                                            Call SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Monitor Information", -1, "No Desktop Monitor information available or WMI returned an error.", mstrClassName, "GetMonitorInfo", "DisplayConfigurations", TimeStamp)
                                        End If
                                    End If
                                ElseIf IsNothing(objWMICMD) = False Then
                                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", objWMICMD(0), objWMICMD(1), mstrClassName, "GetMonitorInfo", "DisplayConfigurations", TimeStamp)
                                    objWMICMD = Nothing
                                End If
                            Else
                                ' An unreachable host is recorded with the ping time as its code,
                                ' and the loop moves on to the next host.
                                Call SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", lngPingTime, "Unable to bind to computer", mstrClassName, "GetMonitorInfo", "DisplayConfigurations", TimeStamp)
                            End If
                            iProgCtr = iProgCtr + 1
                            Call objProcessingDlg.SetProgress(iProgCtr, iRecCount)
                            objRecordset.MoveNext()
                        Loop
                        If BackEndDatabase = 0 Then
                            Call CloseRecordset(objRecordset, True)
                        Else
                            Call CloseRecordsetEx(objRecordset)
                        End If
                    End If
                    If BackEndDatabase = 0 Then
                        Call CloseConnection(objconnection2)
                    Else
                        Call CloseDBConnectionEx(objconnection2)
                    End If
                End If
                If BackEndDatabase = 0 Then
                    Call CloseRecordset(objRecordset2, True)
                Else
                    Call CloseRecordsetEx(objRecordset2)
                End If
            End If
            If BackEndDatabase = 0 Then
                Call CloseConnection(objconnection)
            Else
                Call CloseDBConnectionEx(objconnection)
            End If
        End If
        ' Same two-stage release as the adapter collector. Repeat closes are tolerated under
        ' Resume Next.
        objWMIService = Nothing
        objWMIObjectSet = Nothing
        objSystemSet = Nothing

        'Verify if recordsets are closed before setting them to nothing
        If Not objRecordset2 Is Nothing Then
            If BackEndDatabase = 0 Then
                Call CloseRecordset(objRecordset2, True)
            Else
                Call CloseRecordsetEx(objRecordset2)
            End If
        End If

        If Not objRecordset Is Nothing Then
            If BackEndDatabase = 0 Then
                Call CloseRecordset(objRecordset, True)
            Else
                Call CloseRecordsetEx(objRecordset)
            End If
        End If

        'Verify if connection is closed before setting them to nothing
        If Not objconnection Is Nothing Then
            If BackEndDatabase = 0 Then
                Call CloseConnection(objconnection)
            Else
                Call CloseDBConnectionEx(objconnection)
            End If
        End If

        If Not objconnection2 Is Nothing Then
            If BackEndDatabase = 0 Then
                Call CloseConnection(objconnection2)
            Else
                Call CloseDBConnectionEx(objconnection2)
            End If
        End If

        If Not IsNothing(objWMICMD) Then
            objWMICMD = Nothing
        End If
        colWMIObjectSet = Nothing

    End Sub
    ''' <summary>
    ''' Runs on the worker thread. It stores the sender in the shared ProcessingDialog field and
    ''' then calls the same collector that schedule mode calls inline.
    ''' </summary>
    Private Sub mBackGroundWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

        ProcessingDialog.mBackGroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
        ' If cancellation is already pending when the work starts, no collector runs. Setting the
        ' flag makes RunWorkerCompleted write status "C" unless the complete flag was already
        ' True.
        If ProcessingDialog.mBackGroundWorker.CancellationPending Then
            mblnReportCollectionCanceled = True
        Else
            ' A tab name other than these two does no work, and the completion handler still
            ' writes a status.
            Select Case mstrTabName
                Case Is = "Monitor Info"
                    GetMonitorInfo(miScanOption, mstrReportDBName)

                Case Is = "Video Adapter Info"
                    GetVideoAdapterInfo(miScanOption, mstrReportDBName)

            End Select
        End If
    End Sub
    ''' <summary>
    ''' Runs when DoWork returns. It closes the dialog, which lets ShowDialog in CollectData return,
    ''' and writes the report status.
    ''' </summary>
    Private Sub mBackGroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mBackGroundWorker.RunWorkerCompleted
        Dim objDialog As Object = Nothing
        Dim objProgress As Object = Nothing
        Dim strToday As String = String.Empty
        ' DoWork here never sets e.Cancel, so a user cancel normally arrives through
        ' mblnReportCollectionCanceled and the status branch. This branch closes the dialog
        ' without writing any status.
        If e.Cancelled Then
            objProcessingDlg.CloseDialog()
        Else
            objProcessingDlg.CloseDialog()
            ' Same rule as schedule mode. For example, an uncancelled run writes "D", and a
            ' cancelled run with the complete flag still False writes "C".
            If mblnReportCollectionCanceled = False Then
                mblnReportCollectionComplete = True
            End If
            Dim strReportStatus As String
            strReportStatus = "D"
            If mblnReportCollectionComplete = False Then
                strReportStatus = "C"
            End If
            ' Same timestamp format as the schedule branch, so interactive and scheduled runs
            ' record their status time identically.
            strToday = Format$(Date.Now(), "dd MMM, yyyy, hh:mm:ss tt")
            SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, "DisplayConfigurations", TimeStamp, strToday)

        End If
    End Sub

End Class
