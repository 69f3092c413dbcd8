' Collects hardware details from Windows hosts over WMI and appends them to report tables in a
' database: BIOS, physical memory modules, processors, fixed logical disks, or a combined per-host
' summary. The caller sets credentials, domain, paths and host-list flags through the properties,
' then calls CollectData, which stores its arguments in shared fields and shows a ProcessingDialog
' that holds this object as its data collector. PrepareReport then runs the collector chosen by
' the tab name, either on the background worker (interactive) or directly (schedule mode). Each
' collector reads a host list, queries each host and writes rows. Completion records a "D" or "C"
' status with a timestamp.
Imports System.ComponentModel
Imports ARKWECommon
Imports ARKWECommon.mGlob
Imports IxtaVik.Helpers
Imports IxtaVik.Helpers.mDeclarations
Imports IxtaVik.Helpers.mFunctions

' -----------------------------------------------------------------------------
' <summary>
' Class to get the Hardware Info of the Windows Computer
' </summary>
' -----------------------------------------------------------------------------
<System.Runtime.InteropServices.ProgId("HardwareInfo_NET.HardwareInfo")> Public Class HardwareInfo
    Inherits SELLETOCommon.DataCollectionBase

#Region "Member Variabls"
    ''' <summary>
    ''' Passed as the log table name to every WriteToLog and SetErrorInfo call in this class, so log
    ''' and error entries from all five collectors, CollectData and PrepareReport are grouped under
    ''' one name.
    ''' </summary>
    Private Const strTableHWInfo As String = "HardwareInfo"
    ''' <summary>
    ''' Created anew on each CollectData call. WithEvents lets its cancel event reach
    ''' objProcessingDlg_onReportCollectionCanceled. Every collector reads IsScheduleMode, the
    ''' progress methods and mblnCollectionCanceled from it, so it must exist before PrepareReport
    ''' or any collector runs.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog
    ''' <summary>
    ''' Profile filter used only for scan option 2, where it is quoted into a [Profile Name]
    ''' condition. CollectData overwrites it on every call, with an empty string when the optional
    ''' argument is left out.
    ''' </summary>
    Private mstrScanProfileName As String
    ''' <summary>
    ''' Late-bound connection manager that only GetHardwareSummary uses, as the first argument to
    ''' ConnectToComputer. The other four collectors connect through WMIOpenObjectEx and never read
    ''' it, so leaving it unset affects only the Summary tab.
    ''' </summary>
    Private mvarConMGRObject As Object
    Private mint As Integer
    ''' <summary>
    ''' Instance worker whose DoWork and RunWorkerCompleted handlers are bound by the Handles
    ''' clauses at the end of the class. In interactive mode the chosen collector runs on its
    ''' thread, and RunWorkerCompleted writes the final report status.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As New Global.System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Backing field for EnumMode. The collectors read it only when the scan option is 0, where it
    ''' decides whether the host list comes from tblServers or tblADServers.
    ''' </summary>
    Private _EnumMode As Integer
    ''' <summary>
    ''' Together with _Servers and _Computers, forwarded unchanged to GetSelectedComputerinDomains
    ''' or CollectADComputersInDomainForSchedule whenever scan option 0 rebuilds the host list. No
    ''' other branch reads them.
    ''' </summary>
    Private _DC As Boolean
    Private _Servers As Boolean
    Private _Computers As Boolean
    ''' <summary>
    ''' Only the exact value "N" puts the dialog into schedule mode. Any other value, Nothing
    ''' included, gives interactive mode, where collection runs on the background worker.
    ''' </summary>
    Private _IsInteractive As String
#End Region
#Region "Properties"
    ''' <summary>
    ''' Gets or sets the Enum Mode
    ''' </summary>
    Public Property EnumMode() As Integer
        Get
            ' Compared with ADConnectionManager.ConnectionMethod.APIConnection when the scan
            ' option is 0, to choose tblServers or tblADServers as the host list.
            Return _EnumMode
        End Get
        Set(ByVal Value As Integer)
            _EnumMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Domain Controller property
    ''' </summary>
    Public Property DC() As Boolean
        Get
            Return _DC
        End Get
        Set(ByVal Value As Boolean)
            _DC = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Servers property
    ''' </summary>
    Public Property Servers() As Boolean
        Get
            Return _Servers
        End Get
        Set(ByVal Value As Boolean)
            _Servers = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Computers property
    ''' </summary>
    Public Property Computers() As Boolean
        Get
            Return _Computers
        End Get
        Set(ByVal Value As Boolean)
            _Computers = Value
        End Set
    End Property
    ''' <summary>
    ''' Write-only and untyped. Any object is accepted without checks, and the summary collector is
    ''' the only consumer.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mvarConMGRObject = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter writes both the shared mstrAppPath and the global gstrAppPath, so other
    ''' components that read the global see the same path. CurrentPath builds file paths from
    ''' mstrAppPath.
    ''' </summary>
    Public Property AppPath() As String
        Get
            ' Returns only mstrAppPath. If other code changes gstrAppPath afterwards, the getter
            ' does not reflect it.
            AppPath = mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            gstrAppPath = Value
        End Set
    End Property
    ''' <summary>
    ''' Property to set the value of the ErrorLogFileName.  Error Information will get logged
    ''' in this file
    ''' </summary>
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            ' Only stored in the shared mstrErrorLogFile field. Nothing in this class reads it
            ' back.
            mstrErrorLogFile = Value
        End Set
    End Property
    ''' <summary>
    ''' Used only as a key when SetReportCollectionStatus records the final status. The per-host
    ''' loops take host names from the host-list rows, not from this value.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property

    ''' <summary>
    ''' Property ConnectAsPassword, where the paswword to be used while connecting to the remote machine via
    ''' WMI
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            ' Stored with ConnectAsUser. Both values go to every WMIOpenObjectEx,
            ' ConnectToComputer and helper query the collectors make, so both must be set before
            ' CollectData for the remote connections to use them.
            mstrPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Property Set to set the Domain Name 
    ''' </summary>
    Public WriteOnly Property DomainName() As String
        Set(ByVal Value As String)
            ' Filters the host list through a DomainName condition, appears in the progress text,
            ' is passed when scan option 0 rebuilds the list, and keys the report status. Rows
            ' written to the report tables take their DomainName from each host-list row instead.
            mstrDomainName = Value
        End Set
    End Property

    ''' <summary>
    ''' Property to set the user name to be used to connect to remote machine as
    ''' </summary>
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            ' Paired with ConnectAsPassword. It is passed as the user name on every remote WMI
            ' connection the collectors open.
            mstrUserName = Value
        End Set
    End Property
    ''' <summary>
    ''' Private and read only by CollectData to derive IsScheduleMode. The comparison there is
    ''' case-sensitive against "N".
    ''' </summary>
    Private Property IsInteractive() As String
        Get
            IsInteractive = _IsInteractive
        End Get
        Set(ByVal Value As String)
            _IsInteractive = Value
        End Set
    End Property

#End Region
#Region "Methods"
    ''' <summary>
    ''' Get the application path where the ErrorLog.MDB resides
    ''' </summary>
    ''' <param name="strFileName"></param>
    Public Function CurrentPath(ByRef strFileName As String) As String
        ' Joins the application path and the file name with exactly one backslash. For example,
        ' "C:\App" and "Err.mdb" give "C:\App\Err.mdb", and "C:\App\" gives the same. With an
        ' empty mstrAppPath, Right returns "", which is not "\", so the result is "\Err.mdb".
        Dim strReturn As String
        strReturn = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
        ' strFileName is ByRef but is never assigned, so the caller's variable is left unchanged.
        CurrentPath = strReturn
    End Function
    ''' <summary>
    ''' Entry point for one collection run. It copies its arguments into shared fields that
    ''' PrepareReport, the worker and the collectors read later, then shows a modal
    ''' ProcessingDialog. The call returns only after the dialog closes, which happens in
    ''' PrepareReport (schedule mode) or in RunWorkerCompleted (interactive). Errors jump to the
    ''' handler and are logged under "CollectData".
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, _
            ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, _
            Optional ByVal strScanProfileName As String = "")
        ' Collects the Hardware Infomation from Windows machines
        ' in the Domain and writes to the Database
        On Error GoTo ErrorHandler

        ' set public variable values not passed in by arguments
        mstrReportID = strReportID
        ' The client window handle, which GetHardwareSummary passes on to ConnectToComputer.
        mClientWndHandle = lngWndHandle
        ' 0 selects the host list rebuilt from the domain, 1 the domain summary host list, and 2
        ' the profile computer list. The collectors have no branch for any other value.
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        ' Selects the collector by exact, case-sensitive match on "Physical Memory", "BIOS Info",
        ' "Processors", "Disk Drives" or "Summary". Any other name runs no collector, but the run
        ' still closes the dialog and records a status.
        mstrTabName = strTabName

        mstrScanProfileName = strScanProfileName

        ' A fresh dialog per call means the dialog's own cancel state starts clean for each run.
        ' It is wired to a new ProgressDialog, which is disposed once ShowDialog returns.
        objProcessingDlg = New ProcessingDialog
        Dim progressDlg As New ProgressDialog
        objProcessingDlg.ProgressDialog = progressDlg
        ' Hands this object to the dialog as its data collector, which gives the dialog a route
        ' back to PrepareReport.
        objProcessingDlg.DataCollectorObject = Me
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
        objProcessingDlg.ShowCancelButton(True)
        ' The cancel button is shown but disabled. PrepareReport disables it again, and each
        ' collector enables it only after the host count is known and the progress bar is set up.
        objProcessingDlg.CancelButtonEnabled = False
        ' Blocks until the dialog is closed. All collection and status writing happens while this
        ' call is waiting.
        objProcessingDlg.ShowDialog()
        progressDlg.Dispose()
        Exit Sub

ErrorHandler:
        WriteToLog(Err.Number, Err.Description, strTableHWInfo, "CollectData")
    End Sub

    ''' <summary>
    ''' Runs the collector chosen by mstrTabName in one of two ways. In interactive mode it starts
    ''' the worker and returns at once, and RunWorkerCompleted closes the dialog and writes the
    ''' status. In schedule mode it runs the collector on the calling thread, then closes the dialog
    ''' and writes the status itself. It depends on objProcessingDlg, so it only works after
    ''' CollectData has created the dialog.
    ''' </summary>
    Public Sub PrepareReport()
        ' Get the Processing Dialog Box and prepare for collection
        ' Modify Dialog Descriptions (Report Descriptions)
        ' Set Cancel Button to be enabled (provide for cancellation)

        Dim strTimeCompleted As String
        Dim strReportStatus As String

        Try
            ' Also serves as the completion time for this call, and is filled only on the
            ' schedule-mode path.
            strTimeCompleted = String.Empty

            ' The cancel button stays disabled while the host list is being prepared. The
            ' collector turns it back on right before its host loop.
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.SetReportDescription("Preparing to collect report...")

            ' The default cursor is shown during preparation. The wait cursor is set after the Try
            ' block, so it is restored even when an exception is caught.
            Cursor.Current = Cursors.Default

            If objProcessingDlg.IsScheduleMode = False Then
                Dim progressDlg As ProgressDialog
                ' The dialog's shared worker field gets a new worker with this class's DoWork and
                ' RunWorkerCompleted handlers attached. The work is then started on this class's
                ' own mBackGroundWorker, whose handlers come from the Handles clauses.
                ProcessingDialog.mBackGroundWorker = New System.ComponentModel.BackgroundWorker
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf mBackGroundWorker_DoWork
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf mBackGroundWorker_RunWorkerCompleted
                ' RunWorkerAsync returns immediately, so PrepareReport exits while collection
                ' continues on the worker thread. Starting a worker that is still busy raises
                ' InvalidOperationException, which the Catch block logs.
                mBackGroundWorker.RunWorkerAsync()

                progressDlg = New ProgressDialog
                If progressDlg.InvokeRequired = True Then
                    progressDlg.Invoke(New System.Windows.Forms.MethodInvoker(Sub()
                                                                                  progressDlg = New ProgressDialog
                                                                              End Sub))
                Else
                    progressDlg = New ProgressDialog
                End If
            Else
                ' Uses the same tab-to-collector table as mBackGroundWorker_DoWork. A new tab must
                ' be added to both Select blocks, or it will run in only one of the two modes.
                Select Case mstrTabName
                    Case "Physical Memory"
                        GetPhysicalMemory(miScanOption, mstrReportDBName)
                    Case "BIOS Info"
                        GetBIOSInfo(miScanOption, mstrReportDBName)
                    Case "Processors"
                        GetProcessorsInfo(miScanOption, mstrReportDBName)
                    Case "Disk Drives"
                        GetDiskDrivesInfo(miScanOption, mstrReportDBName)
                    Case "Summary"
                        GetHardwareSummary(miScanOption, mstrReportDBName)
                End Select

                ' The dialog is closed before the status is written, which lets ShowDialog in
                ' CollectData return once this method finishes.
                objProcessingDlg.CloseDialog()
                ' A completion flag already True is left as it is. The flag is set only when no
                ' cancel was recorded during the run.
                If mblnReportCollectionCanceled = False Then
                    mblnReportCollectionComplete = True
                End If
                strReportStatus = "D"
                ' The status is "D" when the run is marked complete and "C" otherwise, so a cancel
                ' during any host produces "C". The same rule is used in RunWorkerCompleted.
                If mblnReportCollectionComplete = False Then strReportStatus = "C"
                ' The pattern gives a two-digit day, the abbreviated month name, the four-digit
                ' year and a 12-hour clock with an AM/PM designator. Month names and designators
                ' follow the current culture.
                strTimeCompleted = Format(DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")
                ' The status row is keyed by domain, host, report ID and tab. The "HardwareInfos"
                ' and TimeStamp pair selects the same table prefix the collectors used for their
                ' data tables.
                SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, _
                            mstrReportDBName, strReportStatus, "HardwareInfos", TimeStamp, strTimeCompleted)
            End If

        Catch eX As Exception
            ' An exception from either path is logged under "PrepareReport" and goes no further,
            ' so the dialog stays open if it was thrown before CloseDialog.
            WriteToLog(Err.Number, eX.Message, strTableHWInfo, "PrepareReport")
        End Try
        Cursor.Current = Cursors.WaitCursor

    End Sub
    ''' <summary>
    ''' Sets the shared cancel flag that every collector's host loop checks before starting the next
    ''' host. The collectors also copy the dialog's own flag before each WMI item, so a cancel takes
    ''' effect between items and does not interrupt a WMI call that is already running.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        ' Respond on Cancel button click
        ' Set the flag based on which Form Loop will exit
        mblnReportCollectionCanceled = True
    End Sub

#Region "Private Methods"
    ''' <summary>
    ''' Writes one tblBIOSInfo row for each Win32_BIOS instance on each host in the host list. A
    ''' host that does not answer the ping gets an error entry with the ping response time as its
    ''' code. A WMI connect failure records the code and message from objConErrors, and an empty
    ''' result records code -1. Progress advances once per host, whatever the outcome.
    ''' </summary>
    Private Sub GetBIOSInfo(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        ' With Resume Next, a failing statement is skipped and execution goes on with the next
        ' line. For that reason each property read below is wrapped in Err.Clear and an Err.Number
        ' check, which logs only that read's failure. The same setting lets the repeated cleanup
        ' at the end run without raising.
        On Error Resume Next

        Dim blnHostReachable As Boolean
        Dim localConnectSuccess As Boolean
        Dim blnConnSource As Boolean
        Dim blnRS As Boolean
        Dim blnConnection As Boolean
        Dim blnRecordset As Boolean

        Dim lngPingResponseTime As Long
        Dim enumStatus As ENUM_CONNECTION_STATUS
        ' Starts at 0 by default. It counts processed hosts for SetProgress and only moves
        ' forward.
        Dim lngCounter As Integer
        Dim lngRecordCount As Integer
        Dim objSource As Object
        Dim colSourceDataCollection As Object
        Dim objService As Object = Nothing
        Dim mConnection As Object = Nothing
        Dim objConnSource As Object = Nothing
        Dim objRSSource As Object = Nothing
        Dim objRS As Object = Nothing
        Dim objConErrors As Object
        Dim strCriteria As String
        Dim strSourceTablesPrefixName As String
        Dim strSourceTableName As String = ""
        Dim strSourceSQL As String
        Dim objData As Object

        Dim strDomainName As String
        Dim strHostName As String
        Dim strBiosName As String
        Dim strVersion As String
        Dim dtmReleaseDate As Date

        ' Initializing variables
        objConErrors = Nothing
        objData = Nothing
        blnConnSource = False
        blnRS = False
        blnConnection = False
        blnRecordset = False
        enumStatus = ENUM_CONNECTION_STATUS.ConMGRConnectionStatusNotConnected

        ' Build search criteria to be used in the query
        ' against the Source General Information (source) Table
        strCriteria = "DomainName = " & Quotes(mstrDomainName)

        ' The worker options are set only in interactive mode, where this method runs on the
        ' worker thread.
        If objProcessingDlg.IsScheduleMode = False Then
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
        End If

        ' - if collect for all hosts, get data from tblServers
        ' - if collect for specific hosts get from XXtblDomainSummary
        If iScanOption = 0 Then
            ' With option 0, the enumeration mode picks the host list. API enumeration reads
            ' tblServers after calling GetSelectedComputerinDomains; any other mode reads
            ' tblADServers.
            If Me.EnumMode = SELLETOCommon.ADConnectionManager.ConnectionMethod.APIConnection Then
                ' Rebuilds the domain's tblServers list before it is read, so option 0 with API
                ' enumeration always scans the current enumeration result.
                GetSelectedComputerinDomains(mstrDomainName, strDatabaseName, "HardwareInfos", TimeStamp, DC, Servers, Computers)
                strSourceTablesPrefixName = strDatabaseName
                ' Every table name in a run starts with the same prefix, built from
                ' "HardwareInfos" and TimeStamp. The host list, the output table and the
                ' SetErrorInfo entries therefore all belong to one report instance.
                strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblServers"
            Else
                ' In this collector the AD host list is rebuilt only in schedule mode. In
                ' interactive mode tblADServers is read as it already stands. The other four
                ' collectors rebuild it in both modes.
                If objProcessingDlg.IsScheduleMode = True Then
                    'read and open the existing connection settings into objConnectionManager so that the backend status can be retrieved 
                    SELLETOCommon.mGlob.ReadExistingConnection(System.IO.Path.Combine(SELLETOCommon.mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                    ' The stored connection details are read first, because this AD collection
                    ' call runs only after they are loaded. Calling it before
                    ' ReadExistingConnection would change which settings it runs with.
                    SELLETOCommon.ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strDatabaseName, GetSQLTablesPrefixName("HardwareInfos", TimeStamp), DC, Servers, Computers)
                End If
                strSourceTablesPrefixName = strDatabaseName
                strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblADServers"
            End If
        ElseIf iScanOption = 1 Then
            strSourceTablesPrefixName = strDatabaseName
            ' Option 1 scans the hosts already listed in the domain summary table and does not
            ' rebuild any list.
            strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanOption = 2 Then
            strSourceTablesPrefixName = strDatabaseName
            strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblProfileComputerList"
            ' Option 2 narrows the domain filter to one scan profile. The two conditions are
            ' joined with AND, so both must match.
            strCriteria = strCriteria & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
        End If
        ' Source
        strSourceSQL = "SELECT * from " & strSourceTableName & " WHERE " & strCriteria
        localConnectSuccess = True

        ' Total records in Source
        lngRecordCount = GetRecordCount(strSourceTableName, strDatabaseName, "HardwareInfos", strCriteria)

        ' Sets the bar's maximum to the host count, shows a counter of 0, and enables cancel just
        ' before the connections open and the loop starts.
        objProcessingDlg.SetMaxProgressBarValue(lngRecordCount)
        ' Assign text for the progress dialog's inner progress bar
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        objProcessingDlg.SetProgress(lngCounter, lngRecordCount)
        objProcessingDlg.EnableCancelButton(True)
        ' The Access back end opens recordsets with explicit ADO cursor options. Inserts
        ' use a forward-only, optimistic, client-side recordset, and the host list uses a
        ' forward-only, read-only one. Other back ends go through the Ex helpers.
        If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
            blnConnSource = OpenConnection(objConnSource, strDatabaseName)
            ' The "where 1=2" condition returns no rows but does expose the table's fields. That
            ' gives an empty recordset used only to append rows through AddNew and Update.
            blnRS = OpenRecordSet(objRS, "select * from " & GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblBIOSInfo where 1=2", objConnSource, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            ' The host list is read on a second connection, separate from the one used for
            ' inserts, so reading the source and appending to the report table do not share a
            ' connection.
            blnConnection = OpenConnection(mConnection, strDatabaseName)
            blnRecordset = OpenRecordSet(objRSSource, strSourceSQL, mConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else
            blnConnSource = OpenDBConnectionEx(objConnSource, strDatabaseName)
            blnRS = OpenRecordsetEx(objConnSource, objRS, "select * from " & GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblBIOSInfo where 1=2")

            blnConnection = OpenDBConnectionEx(mConnection, strDatabaseName)
            blnRecordset = OpenRecordsetEx(mConnection, objRSSource, strSourceSQL)
        End If

        ' The loop runs only if both connections and both recordsets opened. Each level closes
        ' what it opened after the inner levels return, whether or not they succeeded.
        If blnConnSource Then
            If blnRS Then
                If blnConnection Then
                    If blnRecordset Then
                        ' VB's And evaluates both sides, so EOF is checked even after a cancel.
                        ' The loop still ends at the first host boundary after the flag is set.
                        While mblnReportCollectionCanceled = False And Not objRSSource.EOF()
                            ' DoEvents runs only when the Win32 input queue has pending input.
                            ' This keeps the window responsive when the loop runs on the UI thread
                            ' in schedule mode, without pumping messages on every host.
                            If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()

                            ' The host and domain come from the current host-list row. The row's
                            ' domain, not mstrDomainName, is what gets written to each report row.
                            strHostName = objRSSource("Host Name").value
                            strDomainName = objRSSource("DomainName").value

                            ' Assign text for the progress dialog's inner progress bar
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", _
                                            mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))

                            ' A ping check runs before any WMI call. On failure the response time
                            ' is stored as the error code, and no WMI connection is attempted for
                            ' that host.
                            blnHostReachable = IsHostPinging(strHostName, lngPingResponseTime)
                            If blnHostReachable Then
                                ' Clears any errors left from the previous host, so a later
                                ' failure cannot report stale values.
                                If Not IsNothing(objConErrors) Then objConErrors = Nothing
                                ' On success objService is a root\cimv2 service for the host. On
                                ' failure objConErrors may carry the error code at index 0 and the
                                ' message at index 1.
                                If WMIOpenObjectEx(strHostName, "root\cimv2", mstrUserName, mstrPassword, objService, objConErrors) Then
                                    colSourceDataCollection = objService.ExecQuery("SELECT * FROM Win32_BIOS")
                                    If colSourceDataCollection IsNot Nothing Then
                                        ' Each returned instance becomes its own row. A result
                                        ' with no items is logged as code -1, while a query that
                                        ' returns Nothing writes no row and no error entry.
                                        If colSourceDataCollection.Count > 0 Then
                                            For Each objSource In colSourceDataCollection
                                                ' Copies the dialog's own cancel flag into the
                                                ' shared flag, so a cancel stops the item loop here
                                                ' and the outer While at its next check.
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                If mblnReportCollectionCanceled Then Exit For
                                                ' Reset to Nothing before the read, so a missing or
                                                ' failed Name leaves the column empty rather than
                                                ' reusing the previous item's value.
                                                strBiosName = Nothing
                                                Err.Clear()
                                                If Not IsDBNull(objSource.Name) Then strBiosName = objSource.Name
                                                If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetBIOSInfo-BIOS Name")

                                                strVersion = Nothing
                                                Err.Clear()
                                                If Not IsDBNull(objSource.Version) Then strVersion = objSource.Version
                                                If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetBIOSInfo-Version")

                                                ' 1/1/1601 marks "no date". It stays in place when
                                                ' ReleaseDate is Null or its conversion fails, and
                                                ' the check before the insert then leaves the
                                                ' Release Date column empty.
                                                dtmReleaseDate = #1/1/1601#
                                                Err.Clear()
                                                If Not IsDBNull(objSource.ReleaseDate) Then dtmReleaseDate = WMIDateToString(objSource.ReleaseDate)
                                                If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetBIOSInfo-Release Date")

                                                ' Err is cleared before AddNew and again just before
                                                ' Update. A failed field assignment is therefore
                                                ' ignored, and only an Update failure leads to
                                                ' logging and CancelUpdate.
                                                Err.Clear()
                                                objRS.AddNew()
                                                objRS("DomainName") = strDomainName
                                                objRS("Host Name") = strHostName
                                                objRS("BIOS Name") = strBiosName
                                                objRS("Version") = strVersion
                                                If dtmReleaseDate <> #1/1/1601# Then objRS("Release Date") = dtmReleaseDate
                                                Err.Clear()
                                                objRS.Update()
                                                If Err.Number <> 0 Then
                                                    WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetBIOSInfo")
                                                    ' Discards the pending new row, so the next AddNew
                                                    ' does not stack on a half-built record.
                                                    objRS.CancelUpdate()
                                                End If
                                            Next
                                        Else
                                            ' Arguments are the database, host, tab, step label,
                                            ' code, message, log table, method name, and the
                                            ' prefix pair that selects the error table.
                                            SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "BIOS information", -1, "No BIOS information available or WMI returned an error.", strTableHWInfo, "GetBIOSInfo", "HardwareInfos", TimeStamp)
                                        End If
                                    End If
                                Else
                                    ' A connect failure that leaves objConErrors as Nothing
                                    ' records nothing for that host. The host is still counted in
                                    ' the progress.
                                    If Not IsNothing(objConErrors) Then
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", objConErrors(0), objConErrors(1), strTableHWInfo, "GetBIOSInfo", "HardwareInfos", TimeStamp)
                                        objConErrors = Nothing
                                    End If
                                End If
                            Else
                                SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", lngPingResponseTime, "Unable to bind to computer", strTableHWInfo, "GetBIOSInfo", "HardwareInfos", TimeStamp)
                            End If

                            ' The counter advances and the cursor moves on for every host, whether
                            ' it succeeded or failed, so progress reaches the total unless
                            ' cancelled.
                            lngCounter = lngCounter + 1
                            objProcessingDlg.SetProgress(lngCounter, lngRecordCount)
                            objRSSource.MoveNext()
                        End While
                        ' The source recordset is closed inside the successful branch, with the
                        ' method matching the back end that opened it.
                        If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                            CloseRecordset(objRSSource, True)
                        Else
                            CloseRecordsetEx(objRSSource)
                        End If
                    End If

                    ' The closes mirror the opens, innermost first: source recordset, source
                    ' connection, insert recordset, insert connection.
                    If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                        CloseConnection(mConnection)
                    Else
                        CloseDBConnectionEx(mConnection)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                    CloseRecordset(objRS, True)
                Else
                    CloseRecordsetEx(objRS)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(objConnSource)
            Else
                CloseDBConnectionEx(objConnSource)
            End If
        End If

        ' The references are dropped after the host loop. The checks below then close each object
        ' that is not Nothing, whichever exit path was taken, and Resume Next skips any error from
        ' closing an object that is already closed.
        objService = Nothing
        objSource = Nothing
        colSourceDataCollection = Nothing

        If objRS IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseRecordset(objRS, True)
            Else
                CloseRecordsetEx(objRS)
            End If
        End If
        If objRSSource IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseRecordset(objRSSource, True)
            Else
                CloseRecordsetEx(objRSSource)
            End If
        End If
        If objConnSource IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(objConnSource)
            Else
                CloseDBConnectionEx(objConnSource)
            End If
        End If
        If mConnection IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If
        End If
        If Not IsNothing(objConErrors) Then
            objConErrors = Nothing
        End If
        objData = Nothing
    End Sub

    ''' <summary>
    ''' Writes one tblPhysicalMemory row for each Win32_PhysicalMemory instance on each pinging
    ''' host: the tag, a type name, capacity in MB, the speed text and the bank label. Host
    ''' selection, ping, connect, error reporting and cleanup follow the same steps as GetBIOSInfo.
    ''' </summary>
    Private Sub GetPhysicalMemory(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        ' Resume Next makes each guarded read skip on failure and continue, which is why every
        ' property read is bracketed by Err.Clear and an Err.Number check.
        On Error Resume Next

        Dim blnHostReachable As Boolean
        Dim localConnectSuccess As Boolean
        Dim blnConnSource As Boolean
        Dim blnRS As Boolean
        Dim blnConnection As Boolean
        Dim blnRecordset As Boolean

        Dim lngPingResponseTime As Long
        Dim enumStatus As ENUM_CONNECTION_STATUS
        Dim lngCounter As Integer
        Dim lngRecordCount As Integer
        Dim objSource As Object
        Dim colSourceDataCollection As Object
        Dim objService As Object = Nothing
        Dim mConnection As Object = Nothing
        Dim objConnSource As Object = Nothing
        Dim objRSSource As Object = Nothing
        Dim objRS As Object = Nothing
        Dim objConErrors As Object
        Dim strCriteria As String
        Dim strSourceTablesPrefixName As String
        Dim strSourceTableName As String = ""
        Dim strSourceSQL As String
        Dim objData As Object

        Dim strDomainName As String
        Dim strHostName As String
        Dim strMemoryIdentifier As String
        Dim intType As Short
        Dim strType As String
        Dim dblCapacity As Double
        Dim strCapacity As String
        Dim intSpeed As Integer
        Dim strSpeed As String
        Dim strMemoryBank As String

        ' Initializing variables
        objConErrors = Nothing
        objData = Nothing
        blnConnSource = False
        blnRS = False
        blnConnection = False
        blnRecordset = False
        enumStatus = ENUM_CONNECTION_STATUS.ConMGRConnectionStatusNotConnected

        ' Build search criteria to be used in the query
        ' against the Source General Information (source) Table
        strCriteria = "DomainName = " & Quotes(mstrDomainName)

        ' The worker flags are set only when this collector runs on the worker thread in
        ' interactive mode.
        If objProcessingDlg.IsScheduleMode = False Then
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
        End If

        ' - if collect for all hosts, get data from tblServers
        ' - if collect for specific hosts get from XXtblDomainSummary
        If iScanOption = 0 Then
            ' Unlike the BIOS collector, this one reloads the connection settings and rebuilds
            ' tblADServers in both schedule and interactive mode whenever option 0 is not API
            ' enumeration.
            If Me.EnumMode = SELLETOCommon.ADConnectionManager.ConnectionMethod.APIConnection Then
                GetSelectedComputerinDomains(mstrDomainName, strDatabaseName, "HardwareInfos", TimeStamp, DC, Servers, Computers)
                strSourceTablesPrefixName = strDatabaseName
                strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblServers"
            Else
                'read and open the existing connection settings into objConnectionManager so that the backend status can be retrieved 
                SELLETOCommon.mGlob.ReadExistingConnection(System.IO.Path.Combine(SELLETOCommon.mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                SELLETOCommon.ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strDatabaseName, GetSQLTablesPrefixName("HardwareInfos", TimeStamp), DC, Servers, Computers)
                strSourceTablesPrefixName = strDatabaseName
                strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblADServers"
            End If
        ElseIf iScanOption = 1 Then
            strSourceTablesPrefixName = strDatabaseName
            strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanOption = 2 Then
            strSourceTablesPrefixName = strDatabaseName
            strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblProfileComputerList"
            strCriteria = strCriteria & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
        End If
        ' Source
        strSourceSQL = "SELECT * from " & strSourceTableName & " WHERE " & strCriteria
        localConnectSuccess = True

        ' Total records in Source
        lngRecordCount = GetRecordCount(strSourceTableName, strDatabaseName, "HardwareInfos", strCriteria)

        objProcessingDlg.SetMaxProgressBarValue(lngRecordCount)
        ' Assign text for the progress dialog's inner progress bar
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        objProcessingDlg.SetProgress(lngCounter, lngRecordCount)
        objProcessingDlg.EnableCancelButton(True)
        If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
            blnConnSource = OpenConnection(objConnSource, strDatabaseName)
            ' An empty result set with the table's field layout, opened only so rows can be
            ' appended to it.
            blnRS = OpenRecordSet(objRS, "select * from " & GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblPhysicalMemory where 1=2", objConnSource, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            blnConnection = OpenConnection(mConnection, strDatabaseName)
            blnRecordset = OpenRecordSet(objRSSource, strSourceSQL, mConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else

            blnConnSource = OpenDBConnectionEx(objConnSource, strDatabaseName)
            blnRS = OpenRecordsetEx(objConnSource, objRS, "select * from " & GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblPhysicalMemory where 1=2")

            blnConnection = OpenDBConnectionEx(mConnection, strDatabaseName)
            blnRecordset = OpenRecordsetEx(mConnection, objRSSource, strSourceSQL)
        End If

        If blnConnSource Then
            If blnRS Then
                If blnConnection Then
                    If blnRecordset Then
                        ' The shared cancel flag is checked before each host. The dialog's flag is
                        ' copied into it inside the item loop.
                        While mblnReportCollectionCanceled = False And Not objRSSource.EOF()
                            If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()

                            strHostName = objRSSource("Host Name").value
                            strDomainName = objRSSource("DomainName").value

                            ' Assign text for the progress dialog's inner progress bar
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", _
                                            mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))

                            ' Hosts that fail the ping are recorded with their response time as
                            ' the code, and no WMI connection is tried.
                            blnHostReachable = IsHostPinging(strHostName, lngPingResponseTime)
                            If blnHostReachable Then
                                If Not IsNothing(objConErrors) Then objConErrors = Nothing
                                If WMIOpenObjectEx(strHostName, "root\cimv2", mstrUserName, mstrPassword, objService, objConErrors) Then
                                    ' Each memory module instance returned becomes one row for
                                    ' that host.
                                    colSourceDataCollection = objService.ExecQuery("SELECT * FROM Win32_PhysicalMemory")
                                    If colSourceDataCollection IsNot Nothing Then
                                        If colSourceDataCollection.Count > 0 Then
                                            For Each objSource In colSourceDataCollection
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                If mblnReportCollectionCanceled Then Exit For
                                                ' Cleared before reading Tag, so a failed read
                                                ' leaves the Memory Identifier column empty.
                                                strMemoryIdentifier = Nothing
                                                Err.Clear()
                                                If Not IsDBNull(objSource.Tag) Then strMemoryIdentifier = objSource.Tag
                                                If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetPhysicalMemory-Memory Identifier")

                                                strType = Nothing
                                                Err.Clear()
                                                ' A MemoryType code outside 0 to 20 matches no case
                                                ' and leaves strType as Nothing, so the Type column
                                                ' stays empty. A Null code does the same.
                                                If Not IsDBNull(objSource.MemoryType) Then
                                                    intType = objSource.MemoryType
                                                    If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetPhysicalMemory-Memory Type")

                                                    ' Maps the numeric MemoryType to the label stored in
                                                    ' the Type column. For example, 17 gives "SDRAM" and
                                                    ' 20 gives "DDR".
                                                    Select Case intType
                                                        Case 0
                                                            strType = "Unknown"
                                                        Case 1
                                                            strType = "Other"
                                                        Case 2
                                                            strType = "DRAM"
                                                        Case 3
                                                            strType = "Synchronous DRAM"
                                                        Case 4
                                                            strType = "Cache DRAM"
                                                        Case 5
                                                            strType = "EDO"
                                                        Case 6
                                                            strType = "EDRAM"
                                                        Case 7
                                                            strType = "VRAM"
                                                        Case 8
                                                            strType = "SRAM"
                                                        Case 9
                                                            strType = "RAM"
                                                        Case 10
                                                            strType = "ROM"
                                                        Case 11
                                                            strType = "Flash"
                                                        Case 12
                                                            strType = "EEPROM"
                                                        Case 13
                                                            strType = "FEPROM"
                                                        Case 14
                                                            strType = "EPROM"
                                                        Case 15
                                                            strType = "CDRAM"
                                                        Case 16
                                                            strType = "3DRAM"
                                                        Case 17
                                                            strType = "SDRAM"
                                                        Case 18
                                                            strType = "SGRAM"
                                                        Case 19
                                                            strType = "RDRAM"
                                                        Case 20
                                                            strType = "DDR"
                                                    End Select
                                                End If

                                                strCapacity = Nothing
                                                ' -1 marks "not read". Only strCapacity is written,
                                                ' so the column stays empty when Capacity is Null or
                                                ' its division fails.
                                                dblCapacity = CDbl(-1)
                                                Err.Clear()
                                                If Not IsDBNull(objSource.Capacity) Then
                                                    ' Capacity returned in bytes, convert to Megabytes
                                                    dblCapacity = objSource.Capacity / 1048576
                                                    ' Math.Round returns a Double that is turned into
                                                    ' text with the current culture's decimal separator.
                                                    ' Midpoints round to the even neighbour.
                                                    strCapacity = Math.Round(dblCapacity, 2)
                                                End If
                                                If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetPhysicalMemory-Capacity")

                                                strSpeed = Nothing
                                                ' -1 marks "not read". When Speed is present the
                                                ' stored text is the number followed by "
                                                ' nanoseconds", so 60 becomes "60 nanoseconds".
                                                intSpeed = -1
                                                Err.Clear()
                                                If Not IsDBNull(objSource.Speed) Then
                                                    intSpeed = objSource.Speed
                                                    strSpeed = intSpeed & " nanoseconds"
                                                End If
                                                If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetPhysicalMemory-Speed")

                                                strMemoryBank = Nothing
                                                Err.Clear()
                                                ' BankLabel is copied as text. Null leaves the
                                                ' Memory Bank column empty.
                                                If Not IsDBNull(objSource.BankLabel) Then strMemoryBank = objSource.BankLabel
                                                If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetPhysicalMemory-Memory Bank")

                                                ' Clearing Err before AddNew and again before Update
                                                ' means only a failed Update is logged and
                                                ' cancelled. Field assignment errors are skipped
                                                ' silently.
                                                Err.Clear()
                                                objRS.AddNew()
                                                objRS("DomainName") = strDomainName
                                                objRS("Host Name") = strHostName
                                                objRS("Memory Identifier") = strMemoryIdentifier
                                                objRS("Type") = strType
                                                objRS("Capacity (MB)") = strCapacity
                                                objRS("Speed") = strSpeed
                                                objRS("Memory Bank") = strMemoryBank
                                                Err.Clear()
                                                objRS.Update()
                                                If Err.Number <> 0 Then
                                                    WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetPhysicalMemory")
                                                    objRS.CancelUpdate()
                                                End If
                                            Next
                                        Else
                                            ' Recorded when the query returns an empty collection.
                                            ' A query that returns Nothing gives no row and no
                                            ' error entry.
                                            SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Memory information", -1, "No Physical memory information available or WMI returned an error.", strTableHWInfo, "GetPhysicalMemory", "HardwareInfos", TimeStamp)
                                        End If
                                    End If
                                Else
                                    If Not IsNothing(objConErrors) Then
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", objConErrors(0), objConErrors(1), strTableHWInfo, "GetPhysicalMemory", "HardwareInfos", TimeStamp)
                                        objConErrors = Nothing
                                    End If
                                End If
                            Else
                                ' The ping response time is stored as the error code for hosts
                                ' that did not answer.
                                SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", lngPingResponseTime, "Unable to bind to computer", strTableHWInfo, "GetPhysicalMemory", "HardwareInfos", TimeStamp)
                            End If

                            ' Progress and the cursor advance once per host, whatever the outcome.
                            lngCounter = lngCounter + 1
                            objProcessingDlg.SetProgress(lngCounter, lngRecordCount)
                            objRSSource.MoveNext()
                        End While

                        ' The source recordset is closed as soon as the loop ends. The connections
                        ' and the insert recordset are closed by the outer levels.
                        If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                            CloseRecordset(objRSSource, True)
                        Else
                            CloseRecordsetEx(objRSSource)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                        CloseConnection(mConnection)
                    Else
                        CloseDBConnectionEx(mConnection)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                    CloseRecordset(objRS, True)
                Else
                    CloseRecordsetEx(objRS)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(objConnSource)
            Else
                CloseDBConnectionEx(objConnSource)
            End If
        End If

        ' The references are cleared and each object is closed again if still set, so objects that
        ' opened are released even when an inner open failed.
        objService = Nothing
        objSource = Nothing
        colSourceDataCollection = Nothing

        If objRS IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseRecordset(objRS, True)
            Else
                CloseRecordsetEx(objRS)
            End If
        End If
        If objRSSource IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseRecordset(objRSSource, True)
            Else
                CloseRecordsetEx(objRSSource)
            End If
        End If
        If objConnSource IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(objConnSource)
            Else
                CloseDBConnectionEx(objConnSource)
            End If
        End If
        If mConnection IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If
        End If

        If Not IsNothing(objConErrors) Then
            objConErrors = Nothing
        End If
        objData = Nothing
    End Sub

    ''' <summary>
    ''' Writes one tblProcessors row for each Win32_PROCESSOR instance on each host: trimmed name,
    ''' version and description, a type label, and a processor count from a separate helper call.
    ''' Unlike the other per-component collectors, it does not ping first. A host that cannot be
    ''' reached is reported only through the connect errors WMIOpenObjectEx returns.
    ''' </summary>
    Private Sub GetProcessorsInfo(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        ' Resume Next lets a failed property read skip to the next line. The Err checks around
        ' each read log that failure under its own label.
        On Error Resume Next

        Dim localConnectSuccess As Boolean
        Dim blnConnSource As Boolean
        Dim blnRS As Boolean
        Dim blnConnection As Boolean
        Dim blnRecordset As Boolean

        Dim enumStatus As ENUM_CONNECTION_STATUS
        Dim lngCounter As Integer
        Dim lngRecordCount As Integer
        Dim objSource As Object
        Dim colSourceDataCollection As Object
        Dim objService As Object = Nothing
        Dim mConnection As Object = Nothing
        Dim objConnSource As Object = Nothing
        Dim objRSSource As Object = Nothing
        Dim objRS As Object = Nothing
        Dim objConErrors As Object
        Dim strCriteria As String
        Dim strSourceTablesPrefixName As String
        Dim strSourceTableName As String = ""
        Dim strSourceSQL As String
        Dim objData As Object

        Dim strDomainName As String
        Dim strHostName As String
        Dim strProcessor As String
        Dim strVersion As String
        Dim strDescription As String
        Dim intType As Short
        Dim strType As String
        Dim intNumberOfProcessors As Short

        ' Initializing variables
        objConErrors = Nothing
        objData = Nothing
        blnConnSource = False
        blnRS = False
        blnConnection = False
        blnRecordset = False
        enumStatus = ENUM_CONNECTION_STATUS.ConMGRConnectionStatusNotConnected

        ' Build search criteria to be used in the query
        ' against the Source General Information (source) Table
        strCriteria = "DomainName = " & Quotes(mstrDomainName)

        ' The worker flags are set only in interactive mode, where this collector runs on the
        ' worker thread.
        If objProcessingDlg.IsScheduleMode = False Then
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
        End If

        ' - if collect for all hosts, get data from tblServers
        ' - if collect for specific hosts get from XXtblDomainSummary
        If iScanOption = 0 Then
            ' With option 0 the host list is rebuilt from the domain before reading. API
            ' enumeration fills tblServers, and any other mode fills tblADServers.
            If Me.EnumMode = SELLETOCommon.ADConnectionManager.ConnectionMethod.APIConnection Then
                GetSelectedComputerinDomains(mstrDomainName, strDatabaseName, "HardwareInfos", TimeStamp, DC, Servers, Computers)
                strSourceTablesPrefixName = strDatabaseName
                strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblServers"
            Else
                'read and open the existing connection settings into objConnectionManager so that the backend status can be retrieved 
                SELLETOCommon.mGlob.ReadExistingConnection(System.IO.Path.Combine(SELLETOCommon.mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                SELLETOCommon.ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strDatabaseName, GetSQLTablesPrefixName("HardwareInfos", TimeStamp), DC, Servers, Computers)
                strSourceTablesPrefixName = strDatabaseName
                strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblADServers"
            End If
        ElseIf iScanOption = 1 Then
            strSourceTablesPrefixName = strDatabaseName
            strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanOption = 2 Then
            strSourceTablesPrefixName = strDatabaseName
            strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblProfileComputerList"
            ' Option 2 also requires a [Profile Name] match on the scan profile given to
            ' CollectData.
            strCriteria = strCriteria & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
        End If
        ' Source
        strSourceSQL = "SELECT * from " & strSourceTableName & " WHERE " & strCriteria
        localConnectSuccess = True

        ' Total records in Source
        lngRecordCount = GetRecordCount(strSourceTableName, strDatabaseName, "HardwareInfos", strCriteria)

        objProcessingDlg.SetMaxProgressBarValue(lngRecordCount)
        ' Assign text for the progress dialog's inner progress bar
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        objProcessingDlg.SetProgress(lngCounter, lngRecordCount)
        objProcessingDlg.EnableCancelButton(True)
        If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
            blnConnSource = OpenConnection(objConnSource, strDatabaseName)
            ' Empty recordset with the tblProcessors columns, used only as a target for AddNew and
            ' Update.
            blnRS = OpenRecordSet(objRS, "select * from " & GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblProcessors where 1=2", objConnSource, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            blnConnection = OpenConnection(mConnection, strDatabaseName)
            blnRecordset = OpenRecordSet(objRSSource, strSourceSQL, mConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else

            blnConnSource = OpenDBConnectionEx(objConnSource, strDatabaseName)
            blnRS = OpenRecordsetEx(objConnSource, objRS, "select * from " & GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblProcessors where 1=2")

            blnConnection = OpenDBConnectionEx(mConnection, strDatabaseName)
            blnRecordset = OpenRecordsetEx(mConnection, objRSSource, strSourceSQL)
        End If

        If blnConnSource Then
            If blnRS Then
                If blnConnection Then
                    If blnRecordset Then
                        While mblnReportCollectionCanceled = False And Not objRSSource.EOF()
                            If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()

                            strHostName = objRSSource("Host Name").value
                            strDomainName = objRSSource("DomainName").value

                            ' Assign text for the progress dialog's inner progress bar
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", _
                                            mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))

                            ' There is no ping here. Any leftover errors are cleared, and the
                            ' connection is attempted directly.
                            If Not IsNothing(objConErrors) Then objConErrors = Nothing
                            ' On failure objConErrors, when set, holds the code at index 0 and the
                            ' message at index 1, which are recorded under "Connect to computer".
                            If WMIOpenObjectEx(strHostName, "root\cimv2", mstrUserName, mstrPassword, objService, objConErrors) Then
                                colSourceDataCollection = objService.ExecQuery("SELECT * FROM Win32_PROCESSOR")
                                If colSourceDataCollection IsNot Nothing Then
                                    If colSourceDataCollection.Count > 0 Then
                                        For Each objSource In colSourceDataCollection
                                            ' Picks up a cancel from the dialog before each
                                            ' processor instance, so the item loop and then the
                                            ' host loop stop.
                                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                            If mblnReportCollectionCanceled Then Exit For
                                            strProcessor = Nothing
                                            Err.Clear()
                                            ' Trim removes leading and trailing spaces from the
                                            ' WMI value before storing it. Null leaves the column
                                            ' empty.
                                            If Not IsDBNull(objSource.Name) Then strProcessor = Trim(objSource.Name)
                                            If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetProcessorsInfo-Processor")

                                            strVersion = Nothing
                                            Err.Clear()
                                            If Not IsDBNull(objSource.Version) Then strVersion = Trim(objSource.Version)
                                            If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetProcessorsInfo-Version")

                                            strDescription = Nothing
                                            Err.Clear()
                                            If Not IsDBNull(objSource.DESCRIPTION) Then strDescription = Trim(objSource.DESCRIPTION)
                                            If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetProcessorsInfo-Description")

                                            strType = Nothing
                                            Err.Clear()
                                            ' A Null ProcessorType leaves strType as Nothing. A
                                            ' non-Null code always gets a label, because of the
                                            ' Case Else branch.
                                            If Not IsDBNull(objSource.ProcessorType) Then
                                                intType = objSource.ProcessorType
                                                If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetProcessorsInfo-Type")

                                                ' 1 to 6 map to named labels. Code 2 gives
                                                ' "Unknown", while 0 or any code above 6 gives
                                                ' "UnKnown", so the Type column can hold both
                                                ' spellings.
                                                Select Case intType
                                                    Case 1
                                                        strType = "Other"
                                                    Case 2
                                                        strType = "Unknown"
                                                    Case 3
                                                        strType = "Central Processor"
                                                    Case 4
                                                        strType = "Math Processor"
                                                    Case 5
                                                        strType = "DSP Processor"
                                                    Case 6
                                                        strType = "Video Processor"
                                                    Case Else
                                                        strType = "UnKnown"
                                                End Select
                                            End If

                                            ' Reset to 0 for each processor instance.
                                            ' GetNumberOfProcessors fills it by reference, and the
                                            ' helper is called once per instance.
                                            intNumberOfProcessors = CShort(0)
                                            Err.Clear()
                                            ' A failed count is logged under "Processor
                                            ' Information", but the row is still written, without
                                            ' the count.
                                            If GetNumberOfProcessors(strHostName, mstrUserName, mstrPassword, intNumberOfProcessors, objConErrors) = False Then
                                                If Not IsNothing(objConErrors) Then
                                                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Processor Information", objConErrors(0), _
                                                        objConErrors(1), strTableHWInfo, "GetProcessorsInfo", "HardwareInfos", TimeStamp)

                                                    objConErrors = Nothing
                                                End If
                                            End If

                                            Err.Clear()
                                            objRS.AddNew()
                                            objRS("DomainName") = strDomainName
                                            objRS("Host Name") = strHostName
                                            objRS("Processor") = strProcessor
                                            objRS("Version") = strVersion
                                            objRS("Type") = strType
                                            objRS("Description") = strDescription
                                            ' A count of 0 means "not known", and the Number Of
                                            ' Processors column is left empty.
                                            If intNumberOfProcessors <> 0 Then objRS("Number Of Processors") = intNumberOfProcessors
                                            Err.Clear()
                                            ' Only an Update failure is logged and cancelled.
                                            ' Errors from the field assignments above were cleared
                                            ' before it.
                                            objRS.Update()
                                            If Err.Number <> 0 Then
                                                WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetProcessorsInfo")
                                                objRS.CancelUpdate()
                                            End If
                                        Next
                                    Else
                                        ' An empty collection is recorded with code -1. A query
                                        ' that returns Nothing writes neither a row nor an error
                                        ' entry.
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Processor information", -1, "No Processor information available or WMI returned an error.", strTableHWInfo, "GetProcessorsInfo", "HardwareInfos", TimeStamp)
                                    End If
                                End If
                            Else
                                If Not IsNothing(objConErrors) Then
                                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", objConErrors(0), objConErrors(1), strTableHWInfo, "GetProcessorsInfo", "HardwareInfos", TimeStamp)
                                    objConErrors = Nothing
                                End If
                            End If

                            ' Progress is counted per host, not per processor instance.
                            lngCounter = lngCounter + 1
                            objProcessingDlg.SetProgress(lngCounter, lngRecordCount)
                            objRSSource.MoveNext()
                        End While
                        If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                            CloseRecordset(objRSSource, True)
                        Else
                            CloseRecordsetEx(objRSSource)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                        CloseConnection(mConnection)
                    Else
                        CloseDBConnectionEx(mConnection)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                    CloseRecordset(objRS, True)
                Else
                    CloseRecordsetEx(objRS)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(objConnSource)
            Else
                CloseDBConnectionEx(objConnSource)
            End If
        End If

        ' The references are dropped, and each recordset and connection still set is closed, with
        ' the method matching the back end.
        objService = Nothing
        objSource = Nothing
        colSourceDataCollection = Nothing

        If objRS IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseRecordset(objRS, True)
            Else
                CloseRecordsetEx(objRS)
            End If
        End If
        If objRSSource IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseRecordset(objRSSource, True)
            Else
                CloseRecordsetEx(objRSSource)
            End If
        End If
        If objConnSource IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(objConnSource)
            Else
                CloseDBConnectionEx(objConnSource)
            End If
        End If
        If mConnection IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If
        End If

        If Not IsNothing(objConErrors) Then
            objConErrors = Nothing
        End If
        objData = Nothing
    End Sub

    ''' <summary>
    ''' Writes one tblDiskDrives row for each fixed logical disk on each pinging host: drive name,
    ''' capacity, free and used space with percentages, and file system. Sizes are converted from
    ''' bytes to GB and rounded to two decimals. Host selection, connect, error reporting and
    ''' cleanup follow the same steps as GetBIOSInfo.
    ''' </summary>
    Private Sub GetDiskDrivesInfo(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        ' Resume Next skips failing statements, so each property read is checked through Err right
        ' after it.
        On Error Resume Next

        Dim blnHostReachable As Boolean
        Dim localConnectSuccess As Boolean
        Dim blnConnSource As Boolean
        Dim blnRS As Boolean
        Dim blnConnection As Boolean
        Dim blnRecordset As Boolean

        Dim lngPingResponseTime As Long
        Dim enumStatus As ENUM_CONNECTION_STATUS
        Dim lngCounter As Integer
        Dim lngRecordCount As Integer
        Dim objSource As Object
        Dim colSourceDataCollection As Object
        Dim objService As Object = Nothing
        Dim mConnection As Object = Nothing
        Dim objConnSource As Object = Nothing
        Dim objRSSource As Object = Nothing
        Dim objRS As Object = Nothing
        Dim objConErrors As Object
        Dim strCriteria As String
        Dim strSourceTablesPrefixName As String
        Dim strSourceTableName As String = ""
        Dim strSourceSQL As String
        Dim objData As Object

        Dim strDomainName As String
        Dim strHostName As String
        Dim strDrive As String
        Dim dblCapacity As Double
        Dim strCapacity As String
        Dim strFileSystem As String
        Dim dblDriveSpaceFree As Double
        Dim strDriveSpaceFree As String
        Dim dblDriveSpaceUsed As Double
        Dim strDriveSpaceUsed As String
        Dim dblPercentLeft As Double
        Dim dblCapacityUsed As Double
        Dim dblPercentUsed As Double


        ' Initializing variables
        objConErrors = Nothing
        objData = Nothing
        blnConnSource = False
        blnRS = False
        blnConnection = False
        blnRecordset = False
        enumStatus = ENUM_CONNECTION_STATUS.ConMGRConnectionStatusNotConnected

        ' Build search criteria to be used in the query
        ' against the Source General Information (source) Table
        strCriteria = "DomainName = " & Quotes(mstrDomainName)

        ' The worker flags are set only in interactive mode, where this method runs on the worker
        ' thread.
        If objProcessingDlg.IsScheduleMode = False Then
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
        End If

        ' - if collect for all hosts, get data from tblServers
        ' - if collect for specific hosts get from XXtblDomainSummary
        If iScanOption = 0 Then
            ' Option 0 rebuilds the host list before reading it. The AD path reloads the stored
            ' connection settings first.
            If Me.EnumMode = SELLETOCommon.ADConnectionManager.ConnectionMethod.APIConnection Then
                GetSelectedComputerinDomains(mstrDomainName, strDatabaseName, "HardwareInfos", TimeStamp, DC, Servers, Computers)
                strSourceTablesPrefixName = strDatabaseName
                strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblServers"
            Else
                'read and open the existing connection settings into objConnectionManager so that the backend status can be retrieved 
                SELLETOCommon.mGlob.ReadExistingConnection(System.IO.Path.Combine(SELLETOCommon.mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                SELLETOCommon.ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strDatabaseName, GetSQLTablesPrefixName("HardwareInfos", TimeStamp), DC, Servers, Computers)
                strSourceTablesPrefixName = strDatabaseName
                strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblADServers"
            End If
        ElseIf iScanOption = 1 Then
            strSourceTablesPrefixName = strDatabaseName
            strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanOption = 2 Then
            strSourceTablesPrefixName = strDatabaseName
            strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblProfileComputerList"
            strCriteria = strCriteria & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
        End If
        ' Source
        strSourceSQL = "SELECT * from " & strSourceTableName & " WHERE " & strCriteria
        localConnectSuccess = True

        ' Total records in Source
        lngRecordCount = GetRecordCount(strSourceTableName, strDatabaseName, "HardwareInfos", strCriteria)

        objProcessingDlg.SetMaxProgressBarValue(lngRecordCount)
        ' Assign text for the progress dialog's inner progress bar
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        objProcessingDlg.SetProgress(lngCounter, lngRecordCount)
        objProcessingDlg.EnableCancelButton(True)
        If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
            blnConnSource = OpenConnection(objConnSource, strDatabaseName)
            ' Empty tblDiskDrives recordset, opened only to append rows.
            blnRS = OpenRecordSet(objRS, "select * from " & GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblDiskDrives where 1=2", objConnSource, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            blnConnection = OpenConnection(mConnection, strDatabaseName)
            blnRecordset = OpenRecordSet(objRSSource, strSourceSQL, mConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else
            blnConnSource = OpenDBConnectionEx(objConnSource, strDatabaseName)
            blnRS = OpenRecordsetEx(objConnSource, objRS, "select * from " & GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblDiskDrives where 1=2")

            blnConnection = OpenDBConnectionEx(mConnection, strDatabaseName)
            blnRecordset = OpenRecordsetEx(mConnection, objRSSource, strSourceSQL)
        End If

        If blnConnSource Then
            If blnRS Then
                If blnConnection Then
                    If blnRecordset Then
                        While mblnReportCollectionCanceled = False And Not objRSSource.EOF()
                            If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()

                            strHostName = objRSSource("Host Name").value
                            strDomainName = objRSSource("DomainName").value

                            ' Assign text for the progress dialog's inner progress bar
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", _
                                            mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))

                            ' Hosts that fail the ping get an error entry with the response time
                            ' as the code, and no WMI query is made.
                            blnHostReachable = IsHostPinging(strHostName, lngPingResponseTime)
                            If blnHostReachable Then
                                If Not IsNothing(objConErrors) Then objConErrors = Nothing
                                If WMIOpenObjectEx(strHostName, "root\cimv2", mstrUserName, mstrPassword, objService, objConErrors) Then
                                    ' The DriveType filter is built by concatenating the enum's
                                    ' numeric value into the WQL text, so only drives of the fixed
                                    ' type come back.
                                    colSourceDataCollection = objService.ExecQuery("SELECT * FROM Win32_LogicalDisk WHERE DriveType=" & WMIDriveType.DriveFixed)
                                    If colSourceDataCollection IsNot Nothing Then
                                        If colSourceDataCollection.Count > 0 Then
                                            For Each objSource In colSourceDataCollection
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                If mblnReportCollectionCanceled Then Exit For
                                                strDrive = Nothing
                                                Err.Clear()
                                                If Not IsDBNull(objSource.Name) Then strDrive = objSource.Name
                                                If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetDiskDrivesInfo-Drive")

                                                strCapacity = Nothing
                                                ' -1 marks an unknown capacity. The used-space block
                                                ' below checks for a positive capacity before using
                                                ' it.
                                                dblCapacity = CDbl(-1)
                                                Err.Clear()
                                                If Not IsDBNull(objSource.Size) Then
                                                    ' Capacity returned in bytes, convert to Gigabytes
                                                    dblCapacity = objSource.Size / 1073741824
                                                    strCapacity = Math.Round(dblCapacity, 2)
                                                End If
                                                If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetDiskDrivesInfo-Capacity")

                                                dblDriveSpaceFree = CDbl(-1)
                                                strDriveSpaceFree = Nothing
                                                Err.Clear()
                                                If Not IsDBNull(objSource.FreeSpace) Then
                                                    ' Free space uses the same divisor. For example,
                                                    ' 107374182400 bytes on a 536870912000-byte drive
                                                    ' gives 100 of 500 GB.
                                                    dblDriveSpaceFree = objSource.FreeSpace / 1073741824
                                                    strDriveSpaceFree = Math.Round(dblDriveSpaceFree, 2)
                                                    ' Free space as a percentage of capacity, rounded to
                                                    ' two decimals. For 100 of 500 GB that is 20.
                                                    dblPercentLeft = Math.Round(((dblDriveSpaceFree / dblCapacity) * 100), 2)
                                                    ' The stored text combines the amount and the
                                                    ' percentage. The example above becomes "100 (20%)".
                                                    strDriveSpaceFree = strDriveSpaceFree & " (" & dblPercentLeft & "%)"
                                                End If
                                                If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetDiskDrivesInfo-Space Free")

                                                dblDriveSpaceUsed = CDbl(-1)
                                                strDriveSpaceUsed = Nothing
                                                ' Used space is computed only when capacity is
                                                ' positive, free space is known and capacity is larger
                                                ' than free space. The drive above gives "400
                                                ' (80%)". A drive with Size
                                                ' or FreeSpace missing gets no Space Used value.
                                                If dblCapacity > 0 And dblDriveSpaceFree >= 0 Then
                                                    If dblCapacity > dblDriveSpaceFree Then
                                                        dblCapacityUsed = dblCapacity - dblDriveSpaceFree
                                                        strDriveSpaceUsed = Math.Round(dblCapacityUsed, 2)
                                                        dblPercentUsed = Math.Round(((dblCapacityUsed / dblCapacity) * 100), 2)
                                                        strDriveSpaceUsed = strDriveSpaceUsed & " (" & dblPercentUsed & "%)"
                                                    End If
                                                End If

                                                strFileSystem = Nothing
                                                Err.Clear()
                                                ' FileSystem is copied as text. Null leaves the File
                                                ' System column empty.
                                                If Not IsDBNull(objSource.FileSystem) Then strFileSystem = objSource.FileSystem
                                                If Err.Number <> 0 Then WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetDiskDrivesInfo - File System")

                                                ' Err is cleared before AddNew and again before
                                                ' Update, so only an Update failure triggers logging
                                                ' and CancelUpdate.
                                                Err.Clear()
                                                objRS.AddNew()
                                                objRS("DomainName") = strDomainName
                                                objRS("Host Name") = strHostName
                                                objRS("Drive") = strDrive
                                                objRS("Capacity (GB)") = strCapacity
                                                objRS("Space Free (GB)") = strDriveSpaceFree
                                                objRS("Space Used (GB)") = strDriveSpaceUsed
                                                objRS("File System") = strFileSystem
                                                Err.Clear()
                                                objRS.Update()
                                                If Err.Number <> 0 Then
                                                    WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetDiskDrivesInfo")
                                                    objRS.CancelUpdate()
                                                End If
                                            Next
                                        Else
                                            ' An empty result is recorded with code -1. A host
                                            ' with no fixed drives reaches this branch.
                                            SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Disk Drive information", -1, "No Disk Drive information available or WMI returned an error.", strTableHWInfo, "GetDiskDrivesInfo", "HardwareInfos", TimeStamp)
                                        End If
                                    End If
                                Else
                                    If Not IsNothing(objConErrors) Then
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", objConErrors(0), objConErrors(1), strTableHWInfo, "GetDiskDrivesInfo", "HardwareInfos", TimeStamp)
                                        objConErrors = Nothing
                                    End If
                                End If
                            Else
                                SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", lngPingResponseTime, "Unable to bind to computer", strTableHWInfo, "GetDiskDrivesInfo", "HardwareInfos", TimeStamp)
                            End If

                            ' The counter and cursor move once per host, even when the host
                            ' failed.
                            lngCounter = lngCounter + 1
                            objProcessingDlg.SetProgress(lngCounter, lngRecordCount)
                            objRSSource.MoveNext()
                        End While

                        ' The source recordset is closed when the loop ends. The outer levels
                        ' close the connections and the insert recordset.
                        If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                            CloseRecordset(objRSSource, True)
                        Else
                            CloseRecordsetEx(objRSSource)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                        CloseConnection(mConnection)
                    Else
                        CloseDBConnectionEx(mConnection)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                    CloseRecordset(objRS, True)
                Else
                    CloseRecordsetEx(objRS)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(objConnSource)
            Else
                CloseDBConnectionEx(objConnSource)
            End If
        End If

        ' The references are cleared, and every recordset and connection still set is closed
        ' again, so any early exit still releases them.
        objService = Nothing
        objSource = Nothing
        colSourceDataCollection = Nothing

        If objRS IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseRecordset(objRS, True)
            Else
                CloseRecordsetEx(objRS)
            End If
        End If
        If objRSSource IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseRecordset(objRSSource, True)
            Else
                CloseRecordsetEx(objRSSource)
            End If
        End If
        If objConnSource IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(objConnSource)
            Else
                CloseDBConnectionEx(objConnSource)
            End If
        End If
        If mConnection IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If
        End If

        If Not IsNothing(objConErrors) Then
            objConErrors = Nothing
        End If
        objData = Nothing
    End Sub

    ''' <summary>
    ''' Builds a multi-row summary per host. Host-wide values such as system manufacturer, model,
    ''' type, total memory, BIOS, locale, boot device and directories repeat on every row. Per-item
    ''' lists (network adapters with their IP addresses, processors, disks) spread across the rows
    ''' by index. It connects through ConnectToComputer with the connection manager and window
    ''' handle, then calls six helper routines that fill by-reference variables.
    ''' </summary>
    Private Sub GetHardwareSummary(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        ' Resume Next means a helper or field error skips just that statement. The row loop keeps
        ' going, and only Update failures are logged.
        On Error Resume Next

        Dim blnConnected As Boolean
        Dim blnPingResponse As Boolean
        Dim localConnectSuccess As Boolean
        Dim blnConnSource As Boolean
        Dim blnRS As Boolean
        Dim blnConnection As Boolean
        Dim blnRecordset As Boolean

        Dim enumStatus As ENUM_CONNECTION_STATUS
        Dim lngCounter As Integer
        Dim lngListItem As Short
        Dim lngRecordCount As Integer
        Dim objService As Object = Nothing
        Dim mConnection As Object = Nothing
        Dim objConnSource As Object = Nothing
        Dim objRSSource As Object = Nothing
        Dim objRS As Object = Nothing
        Dim strCriteria As String
        Dim strSourceTablesPrefixName As String
        Dim strSourceTableName As String = ""
        Dim strSourceSQL As String

        Dim strDomainName As String
        Dim strHostName As String
        Dim strSystemModel As String = ""
        Dim strSystemManufacturer As String = ""
        Dim strSystemType As String = ""
        Dim strTotalPhysicalMemory As String = ""
        ' The per-item arrays are filled by the helpers. Disk names, partition counts and
        ' capacities are read at the same index, so they must stay the same length.
        Dim arrProcessors() As String = Nothing
        Dim strBiosPath As String = ""
        Dim strBootDevice As String = ""
        Dim strSystemLocale As String = ""
        Dim strSystemDir As String = ""
        Dim strWinSystemDir As String = ""
        Dim arrHDNumberOfPartitions() As Short = Nothing
        Dim arrHDCapacities() As Double = Nothing
        Dim strHDCapacity As String = ""
        Dim arrNetAdapters() As String = Nothing
        Dim arrAdapterIPAddresses() As Integer = Nothing
        Dim arrIPAddresses() As String = Nothing
        Dim arrHDNames() As String = Nothing
        Dim objConErrors As Object = Nothing
        Dim objData As Object = Nothing

        Dim dblTotalPhysicalMemory As Double
        Dim intNumberOfProcessors As Short
        Dim intHDArrayMaxIdx As Short
        Dim intAdapterArrayMaxIdx As Short
        Dim intIPAddressArrayMaxIdx As Short
        Dim intProcArrayMaxIdx As Short
        Dim intArrayIdx As Short
        Dim intIdx As Short
        Dim i As Short
        Dim l As Short

        ' Initializing variables
        blnConnSource = False
        blnRS = False
        blnConnection = False
        blnRecordset = False
        enumStatus = ENUM_CONNECTION_STATUS.ConMGRConnectionStatusNotConnected

        ' Build search criteria to be used in the query
        ' against the Source General Information (source) Table
        strCriteria = "DomainName = " & Quotes(mstrDomainName)

        ' The worker flags are set only in interactive mode, where this method runs on the worker
        ' thread.
        If objProcessingDlg.IsScheduleMode = False Then
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
        End If

        ' - if collect for all hosts, get data from tblServers
        ' - if collect for specific hosts get from XXtblDomainSummary
        If iScanOption = 0 Then
            ' Option 0 rebuilds the host list first: tblServers through API enumeration, otherwise
            ' tblADServers after reloading the stored connection settings.
            If Me.EnumMode = SELLETOCommon.ADConnectionManager.ConnectionMethod.APIConnection Then
                GetSelectedComputerinDomains(mstrDomainName, strDatabaseName, "HardwareInfos", TimeStamp, DC, Servers, Computers)
                strSourceTablesPrefixName = strDatabaseName
                strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblServers"
            Else
                'read and open the existing connection settings into objConnectionManager so that the backend status can be retrieved 
                SELLETOCommon.mGlob.ReadExistingConnection(System.IO.Path.Combine(SELLETOCommon.mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                SELLETOCommon.ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strDatabaseName, GetSQLTablesPrefixName("HardwareInfos", TimeStamp), DC, Servers, Computers)
                strSourceTablesPrefixName = strDatabaseName
                strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblADServers"
            End If
        ElseIf iScanOption = 1 Then
            strSourceTablesPrefixName = strDatabaseName
            strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanOption = 2 Then
            strSourceTablesPrefixName = strDatabaseName
            strSourceTableName = GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblProfileComputerList"
            strCriteria = strCriteria & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
        End If
        ' Source
        strSourceSQL = "SELECT * from " & strSourceTableName & " WHERE " & strCriteria
        localConnectSuccess = True

        ' Total records in Source
        lngRecordCount = GetRecordCount(strSourceTableName, strDatabaseName, "HardwareInfos", strCriteria)

        objProcessingDlg.SetMaxProgressBarValue(lngRecordCount)
        ' Assign text for the progress dialog's inner progress bar
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        objProcessingDlg.SetProgress(lngCounter, lngRecordCount)
        objProcessingDlg.EnableCancelButton(True)
        If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
            blnConnSource = OpenConnection(objConnSource, strDatabaseName)
            ' Empty tblHardwareSummary recordset, opened only as the insert target.
            blnRS = OpenRecordSet(objRS, "select * from " & GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblHardwareSummary where 1=2", objConnSource, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            blnConnection = OpenConnection(mConnection, strDatabaseName)
            blnRecordset = OpenRecordSet(objRSSource, strSourceSQL, mConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else
            blnConnSource = OpenDBConnectionEx(objConnSource, strDatabaseName)
            blnRS = OpenRecordsetEx(objConnSource, objRS, "select * from " & GetSQLTablesPrefixName("HardwareInfos", TimeStamp) & "tblHardwareSummary where 1=2")

            blnConnection = OpenDBConnectionEx(mConnection, strDatabaseName)
            blnRecordset = OpenRecordsetEx(mConnection, objRSSource, strSourceSQL)
        End If

        If blnConnSource Then
            If blnRS Then
                If blnConnection Then
                    If blnRecordset Then
                        While mblnReportCollectionCanceled = False And Not objRSSource.EOF()
                            If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()

                            strHostName = objRSSource("Host Name").value
                            strDomainName = objRSSource("DomainName").value

                            ' Assign text for the progress dialog's inner progress bar
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", _
                                            mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))

                            'create connection to the root CIMv2 namespace using the remote credentials if specified
                            blnConnected = ConnectToComputer(mvarConMGRObject, strDomainName, strHostName, "root\cimv2", mstrUserName, mstrPassword, objService, localConnectSuccess, mClientWndHandle, enumStatus, blnPingResponse, objConErrors)

                            If blnConnected Then
                                '=====================================================================================
                                ' Code to retrive the Domain and Computer System Information
                                '=====================================================================================
                                If Not IsNothing(objConErrors) Then objConErrors = Nothing
                                Err.Clear()
                                ' The dialog's cancel state is captured once per host and then
                                ' passed to each helper and checked in the row loops below.
                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                ' Fills the processor count, manufacturer, model, system type and
                                ' total memory. A failure is logged, and whatever values were
                                ' already set are still written to the rows.
                                If GetComputerSystemProperties(strHostName, mstrUserName, mstrPassword, objConErrors, intNumberOfProcessors, strSystemManufacturer, strSystemModel, strSystemType, dblTotalPhysicalMemory, mblnReportCollectionCanceled, False) = False Then
                                    If Not IsNothing(objConErrors) Then
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Computer System Information", objConErrors(0), objConErrors(1), strTableHWInfo, "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                        objConErrors = Nothing
                                    End If
                                End If

                                '=====================================================================================
                                ' Code to retrive the Processor(s) Information
                                '=====================================================================================
                                Err.Clear()
                                ' Fills arrProcessors and its maximum index. The array's upper
                                ' bound is what the row loop below actually uses.
                                If GetProcessorsInComputer(strHostName, mstrUserName, mstrPassword, arrProcessors, intProcArrayMaxIdx, objConErrors, mblnReportCollectionCanceled) = False Then
                                    If Not IsNothing(objConErrors) Then
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Processor Information", objConErrors(0), objConErrors(1), strTableHWInfo, "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                        objConErrors = Nothing
                                    End If
                                End If

                                '=====================================================================================
                                ' Code to retrive the BIOS Information
                                '=====================================================================================
                                Err.Clear()
                                ' The BIOS value from this call goes into the BIOS Version column
                                ' on every row for the host.
                                If GetBIOSInformationofComputer(strHostName, mstrUserName, mstrPassword, strBiosPath, objConErrors, mblnReportCollectionCanceled) = False Then
                                    If Not IsNothing(objConErrors) Then
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "BIOS Information", objConErrors(0), objConErrors(1), strTableHWInfo, "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                        objConErrors = Nothing
                                    End If
                                End If

                                '=====================================================================================
                                ' Code to retrive the Operating System Information
                                '=====================================================================================
                                Err.Clear()
                                ' Fills the system and Windows directories, the locale and the
                                ' boot device, all of which repeat on each row.
                                If GetOSInfoOfComputer(strHostName, mstrUserName, mstrPassword, objConErrors, strSystemDir, strWinSystemDir, strSystemLocale, strBootDevice, "Nothing", mblnReportCollectionCanceled) = False Then
                                    If Not IsNothing(objConErrors) Then
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Operating System Information", objConErrors(0), objConErrors(1), strTableHWInfo, "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                        objConErrors = Nothing
                                    End If
                                End If

                                '=====================================================================================
                                ' Code to retrive the Disk(s) Information
                                '=====================================================================================
                                If GetDiskInfoOfComputer(strHostName, mstrUserName, mstrPassword, arrHDNames, arrHDNumberOfPartitions, arrHDCapacities, intHDArrayMaxIdx, objConErrors, mblnReportCollectionCanceled) = False Then
                                    If Not IsNothing(objConErrors) Then
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Disk Information", objConErrors(0), objConErrors(1), strTableHWInfo, "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                        objConErrors = Nothing
                                    End If
                                End If

                                '=====================================================================================
                                ' Code to retrive the Network Adapter(s) Information
                                '=====================================================================================
                                If GetAdapterInfoOfComputer(strHostName, mstrUserName, mstrPassword, arrNetAdapters, arrAdapterIPAddresses, intAdapterArrayMaxIdx, objConErrors, mblnReportCollectionCanceled) = False Then
                                    If Not IsNothing(objConErrors) Then
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Adapter Information", objConErrors(0), objConErrors(1), strTableHWInfo, "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                        objConErrors = Nothing
                                    End If
                                End If

                                'Based ON:
                                '1. Net. Adapt. with Max. IPs-> YY
                                '2. Processor Count -> ZZ
                                '3. Disk Count -> AA

                                'Evaluate ZZ and AA and decide max
                                'if YY is already max then Max= YY
                                'if YY is not max then Max= Max(YY,ZZ,AA)


                                If intAdapterArrayMaxIdx = -1 Then
                                    intArrayIdx = CShort(0)
                                Else
                                    intArrayIdx = intAdapterArrayMaxIdx
                                End If
                                ' If an array is Nothing, UBound raises an error, Resume Next
                                ' skips the line, and intArrayIdx keeps its value.
                                If intArrayIdx < UBound(arrHDNames) Then intArrayIdx = UBound(arrHDNames)
                                If intArrayIdx < UBound(arrProcessors) Then intArrayIdx = UBound(arrProcessors)

                                ' A running row number for the host. Processor and disk entries
                                ' are taken in order by this number, not by adapter index.
                                lngListItem = 0
                                For i = 0 To intArrayIdx
                                    If Not mblnReportCollectionCanceled Then
                                        ' Cleared for each i, so an index with no adapter does not
                                        ' reuse the previous adapter's addresses.
                                        If Not IsNothing(arrIPAddresses) Then arrIPAddresses = Nothing
                                        ' Addresses are fetched only for indexes that have an
                                        ' adapter. Higher indexes get -1, which still produces one
                                        ' row.
                                        If intAdapterArrayMaxIdx >= 0 And i <= intAdapterArrayMaxIdx Then
                                            If Not GetIPAddressOfComputer(strHostName, mstrUserName, mstrPassword, arrAdapterIPAddresses(i), arrIPAddresses, intIPAddressArrayMaxIdx, objConErrors, False) Then ' intIPAddressArrayMaxIdx is returning -1 if fails so need to assign 0
                                                If Not IsNothing(objConErrors) Then
                                                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "IP Address", objConErrors(0), objConErrors(1), strTableHWInfo, "GetHardwareSummary", "HardwareInfos", TimeStamp)
                                                    objConErrors = Nothing
                                                End If
                                            End If
                                        Else
                                            intIPAddressArrayMaxIdx = -1
                                        End If

                                        ' Each i writes at least one row, plus one more for each
                                        ' extra IP. For example, an adapter with 3 addresses (max
                                        ' index 2) gives 3 rows.
                                        If intIPAddressArrayMaxIdx = -1 Then
                                            intIdx = CShort(0)
                                        Else
                                            intIdx = intIPAddressArrayMaxIdx
                                        End If

                                        ' One row per address. For example, with 1 adapter holding
                                        ' 2 addresses, 2 processors and 1 disk, the first row gets
                                        ' address 0, the adapter, processor 0 and disk 0. The
                                        ' second gets address 1, the adapter and processor 1, and
                                        ' no disk.
                                        For l = 0 To intIdx
                                            If Not mblnReportCollectionCanceled Then
                                                Err.Clear()
                                                objRS.AddNew()
                                                ' Past the last address, the IP Address column is
                                                ' set to Nothing.
                                                If l > UBound(arrIPAddresses) Then
                                                    objRS("IP Address") = Nothing
                                                Else
                                                    objRS("IP Address") = arrIPAddresses(l)
                                                End If
                                                objRS("Network Adapter(s)") = arrNetAdapters(i)
                                                ' A processor goes on a row only while the running
                                                ' row number is within the processor array.
                                                If lngListItem <= UBound(arrProcessors) Then
                                                    objRS("Processor(s)") = arrProcessors(lngListItem)
                                                End If
                                                ' Disk name, partition count and capacity come from
                                                ' the same index. The capacity is rounded to two
                                                ' decimals before it is stored.
                                                If lngListItem <= UBound(arrHDNames) Then
                                                    objRS("Disk(s)") = arrHDNames(lngListItem)
                                                    objRS("Number Of Partitions in Disk") = arrHDNumberOfPartitions(lngListItem)
                                                    strHDCapacity = Math.Round(arrHDCapacities(lngListItem), 2)
                                                    objRS("Disk Capacity (GB)") = strHDCapacity
                                                End If

                                                ' Host-wide values are copied onto every row, so
                                                ' each row stands alone in the summary table.
                                                objRS("System Locale") = strSystemLocale
                                                objRS("DomainName") = strDomainName
                                                objRS("Host Name") = strHostName
                                                objRS("Boot Device") = strBootDevice
                                                objRS("Windows Directory") = strWinSystemDir
                                                objRS("System Directory") = strSystemDir
                                                objRS("System Manufacturer") = strSystemManufacturer
                                                objRS("System Model") = strSystemModel
                                                objRS("System Type") = strSystemType
                                                objRS("BIOS Version") = strBiosPath
                                                ' A processor count of 0 or less leaves the Number
                                                ' Of Processor(s) column empty.
                                                If intNumberOfProcessors > 0 Then objRS("Number Of Processor(s)") = intNumberOfProcessors
                                                ' The total memory value from the helper is rounded
                                                ' to two decimals and stored as text.
                                                strTotalPhysicalMemory = Math.Round(dblTotalPhysicalMemory, 2)
                                                objRS("Total Physical Memory (MB)") = strTotalPhysicalMemory
                                                ' Only an Update failure is logged and cancelled.
                                                ' Errors from the field assignments are cleared
                                                ' first.
                                                Err.Clear()
                                                objRS.Update()
                                                If Err.Number <> 0 Then
                                                    WriteToLog(Err.Number, Err.Description, strTableHWInfo, "GetHardwareSummary")
                                                    objRS.CancelUpdate()
                                                End If
                                                ' Advances after every attempted row, including a
                                                ' failed Update, so the processor and disk
                                                ' assignment moves on regardless.
                                                lngListItem = lngListItem + 1
                                            Else
                                                Exit For
                                            End If
                                        Next
                                    Else
                                        Exit For
                                    End If
                                Next
                            Else
                                ' A failed connection is recorded under "Connect to computer" with
                                ' the method label "GetBIOSProps". Nothing is recorded when
                                ' objConErrors is Nothing.
                                If Not IsNothing(objConErrors) Then
                                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, "Connect to computer", objConErrors(0), objConErrors(1), strTableHWInfo, "GetBIOSProps", "HardwareInfos", TimeStamp)
                                    objConErrors = Nothing
                                End If
                            End If

                            ' Progress advances once per host, however many rows that host
                            ' produced.
                            lngCounter = lngCounter + 1
                            objProcessingDlg.SetProgress(lngCounter, lngRecordCount)
                            objRSSource.MoveNext()
                        End While
                        If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                            CloseRecordset(objRSSource, True)
                        Else
                            CloseRecordsetEx(objRSSource)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                        CloseConnection(mConnection)
                    Else
                        CloseDBConnectionEx(mConnection)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                    CloseRecordset(objRS, True)
                Else
                    CloseRecordsetEx(objRS)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(objConnSource)
            Else
                CloseDBConnectionEx(objConnSource)
            End If
        End If

        ' The service reference is dropped, and each recordset and connection still set is closed
        ' again for every exit path.
        objService = Nothing

        If objRS IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseRecordset(objRS, True)
            Else
                CloseRecordsetEx(objRS)
            End If
        End If
        If objRSSource IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseRecordset(objRSSource, True)
            Else
                CloseRecordsetEx(objRSSource)
            End If
        End If
        If objConnSource IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(objConnSource)
            Else
                CloseDBConnectionEx(objConnSource)
            End If
        End If
        If mConnection IsNot Nothing Then
            If ADConnectionManager.BackEndDatabase = SELLETOCommon.ADConnectionManager.BackendDatabaseType.Access Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If
        End If

        If Not IsNothing(objConErrors) Then
            objConErrors = Nothing
        End If
        ' The helper arrays are released so nothing from this run is kept once the method returns.
        If Not IsNothing(arrProcessors) Then arrProcessors = Nothing
        If Not IsNothing(arrHDNumberOfPartitions) Then arrHDNumberOfPartitions = Nothing
        If Not IsNothing(arrHDCapacities) Then arrHDCapacities = Nothing
        If Not IsNothing(arrNetAdapters) Then arrNetAdapters = Nothing
        If Not IsNothing(arrAdapterIPAddresses) Then arrAdapterIPAddresses = Nothing
        If Not IsNothing(arrIPAddresses) Then arrIPAddresses = Nothing
        If Not IsNothing(arrHDNames) Then arrHDNames = Nothing
        objData = Nothing
    End Sub
#End Region

    ''' <summary>
    ''' Runs on the worker thread. Re-binding the field to the sender makes the flags below apply to
    ''' the worker that is actually running. A pending cancellation only sets the shared flag.
    ''' Otherwise the same tab table as the schedule-mode path picks the collector.
    ''' </summary>
    Private Sub mBackGroundWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mBackGroundWorker.DoWork
        mBackGroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        mBackGroundWorker.WorkerReportsProgress = True
        mBackGroundWorker.WorkerSupportsCancellation = True
        If mBackGroundWorker.CancellationPending Then
            mblnReportCollectionCanceled = True
        Else
            Select Case mstrTabName
                Case "Physical Memory"
                    GetPhysicalMemory(miScanOption, mstrReportDBName)
                Case "BIOS Info"
                    GetBIOSInfo(miScanOption, mstrReportDBName)
                Case "Processors"
                    GetProcessorsInfo(miScanOption, mstrReportDBName)
                Case "Disk Drives"
                    GetDiskDrivesInfo(miScanOption, mstrReportDBName)
                Case "Summary"
                    GetHardwareSummary(miScanOption, mstrReportDBName)
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Runs when the worker finishes. DoWork never sets e.Cancel, so the status branch runs, and a
    ''' user cancel is reported through mblnReportCollectionCanceled as status "C". Both branches
    ''' close the dialog, which lets ShowDialog in CollectData return.
    ''' </summary>
    Private Sub mBackGroundWorker_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mBackGroundWorker.RunWorkerCompleted
        Dim Rs As Object = Nothing
        Dim Rs_Reports As Object = Nothing
        Dim strTimeCompleted As String = String.Empty
        If Not e.Cancelled Then
            objProcessingDlg.CloseDialog()
            ' The completion flag is set only when no cancel was recorded. The status below is
            ' then "D", and "C" otherwise.
            If mblnReportCollectionCanceled = False Then
                mblnReportCollectionComplete = True
            End If
            Dim strReportStatus As String
            strReportStatus = "D"
            If mblnReportCollectionComplete = False Then strReportStatus = "C"
            ' Same timestamp pattern as the schedule-mode path, so report statuses look the same
            ' in both modes.
            strTimeCompleted = Format(DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")
            ' Keyed the same way as in PrepareReport, by domain, host, report ID, tab and the
            ' "HardwareInfos" table prefix.
            SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, _
                        mstrReportDBName, strReportStatus, "HardwareInfos", TimeStamp, strTimeCompleted)

        Else
            objProcessingDlg.CloseDialog()
        End If
    End Sub

#End Region
End Class
