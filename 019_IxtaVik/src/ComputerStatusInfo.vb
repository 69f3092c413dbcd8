' Collects a live status snapshot for each host listed in a report database table and appends the
' results to that report's current-status table, one row per logged-on user or one placeholder row
' when nobody is logged on. CollectData stores the report parameters in fields and shows a modal
' processing dialog. PrepareReport then either runs GetCurrentStatusReport directly in schedule
' mode, or hands it to a BackgroundWorker whose completion handler records the report status.
' GetCurrentStatusReport reads the host list, pings each host, opens a WMI scope and calls
' GetOSDetails, GetSystemInfo, GetProcessorInfo and GetCurrentUsers to gather each row's values.
' The dialog's cancel flag is copied into mblnReportCollectionCanceled by the host loop and by
' every WMI loop, and the final status is "D" when collection completed and "C" otherwise.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.IO
Imports ARKWECommon
Imports ARKWECommon.clsMain
Imports ARKWECommon.mGlob
Imports ARKWECommon.ADConnectionManager
Imports System.Management

''' <summary>
''' The ProgId attribute exposes this class to COM under that name, so COM clients can create it and
''' set the write-only properties below before calling CollectData.
''' </summary>
<Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.ComputerStatusInfo")> Public Class ComputerStatusInfo
    Inherits SELLETOCommon.DataCollectionBase
    ' constants
    Private Const CLASS_NAME As String = "ComputerStatusInfo"

    ' form level variables
    Private WithEvents objProcessingDlg As ProcessingDialog
    ''' <summary>
    ''' Only read when the scan option is 2, where it filters tblProfileComputerList by its [Profile
    ''' Name] column.
    ''' </summary>
    Private mstrScanProfileName As String
    Private mConMGRObject As Object

    Friend WithEvents mBackGroundWorker As System.ComponentModel.BackgroundWorker = New System.ComponentModel.BackgroundWorker
    Private menumMode As Int32

#Region " "

    ''' <summary>
    ''' enumerate the computers in domain. Value is 0 for default, 1 for ADService integration
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EnumMode() As Int32

    ''' <summary>
    ''' collect the domain controller computer status information.
    ''' </summary>
    ''' <value> </value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DC() As Boolean

    ''' <summary>
    ''' collect the servers computer status information.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Servers() As Boolean

    ''' <summary>
    ''' collect the computers computer status information.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Computers() As Boolean

#End Region

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mConMGRObject = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter writes both the instance field and the shared gstrAppPath, so code that reads the
    ''' global sees the same folder. CurrentPath builds file paths from mstrAppPath.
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

    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property

    ''' <summary>
    ''' Together with ConnectAsUser, this sets the credentials for the WMI scope. They are applied
    ''' only when both values are non-empty and the host being scanned is not this machine.
    ''' </summary>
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

    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds a backslash only when the application path lacks one. For example, "C:\App" with
    ''' "x.log" gives "C:\App\x.log", and "C:\App\" gives the same result without doubling the
    ''' separator. An empty path gives "\x.log".
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        Return mstrAppPath & IIf(Microsoft.VisualBasic.Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function

    ''' <summary>
    ''' Schedule mode is chosen only when this equals "N". Any other value, including Nothing,
    ''' selects interactive mode and the background worker path.
    ''' </summary>
    Private Property IsInteractive() As String

    ''' <summary>
    ''' Entry point for a collection run. It copies its arguments into fields and then blocks in
    ''' ShowDialog until the processing dialog closes. Any error is logged through WriteToLog under
    ''' "CollectData", and the method then returns.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        On Error GoTo HandleError
        Const MODULE_NAME = "CollectData"

        ' set the module level report id global variable
        mstrReportID = strReportID

        ' sets the client Window handle to the activewindow
        mClientWndHandle = lngWndHandle

        ' These fields carry the call's arguments to PrepareReport, the worker handlers and
        ' GetCurrentStatusReport, none of which take them as parameters.
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrScanProfileName = strScanProfileName
        ' A new dialog is created for each call. Because the field is WithEvents, assigning it
        ' rebinds CancelOperation to the new dialog's cancel event.
        objProcessingDlg = New ProcessingDialog
        Dim oProgressDialog As New ProgressDialog

        ' assign the progress dialog to the processing dialog object
        objProcessingDlg.ProgressDialog = oProgressDialog

        ' pass the instance of this engine to the processing dialog
        objProcessingDlg.DataCollectorObject = Me

        'check whether the mode is schedule
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)

        ' set processing dialog to show the cancel button
        objProcessingDlg.ShowCancelButton(True)

        ' disable the cancel button. It will be enabled in PrepareReport method
        objProcessingDlg.CancelButtonEnabled = False

        ' show the processing dialog
        objProcessingDlg.ShowDialog()
        ' ShowDialog returns only after the dialog has closed, so the progress dialog is disposed
        ' after collection has finished or the dialog was dismissed.
        oProgressDialog.Dispose()

        Exit Sub
HandleError:
        WriteToLog(Err.Number, Err.Description, CLASS_NAME, MODULE_NAME)
    End Sub

    ''' <summary>
    ''' Runs the collection and records its status. In schedule mode it does both synchronously on
    ''' the calling thread. In interactive mode it starts a worker and leaves the status to
    ''' mBackGroundWorker_RunWorkerCompleted.
    ''' </summary>
    Public Sub PrepareReport()
        Dim strDateString As String
        Dim strReportStatus As String
        Const MODULE_NAME = "PrepareReport"

        Try

            strDateString = String.Empty

            objProcessingDlg.EnableCancelButton(False)

            ' hit the database to get the data.
            objProcessingDlg.SetReportDescription("Preparing to collect report...")
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

            ' Only the "Summary" tab starts a collection here. Any other tab name skips straight
            ' to closing the dialog and recording the status.
            If objProcessingDlg.IsScheduleMode Then
                Select Case mstrTabName
                    Case "Summary"
                        ' Display the Process Summary View.
                        GetCurrentStatusReport(miScanOption, mstrReportDBName)
                End Select

            Else

                Dim oProgressDialog As ProgressDialog

                ' Create the second thread object
                ProcessingDialog.mBackGroundWorker = New BackgroundWorker

                ' Add the event handlers
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf mBackGroundWorker_DoWork
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf mBackGroundWorker_RunWorkerCompleted

                ' RunWorkerAsync returns immediately. The work itself starts in
                ' mBackGroundWorker_DoWork.
                ProcessingDialog.mBackGroundWorker.RunWorkerAsync()

                oProgressDialog = New ProgressDialog
                If (oProgressDialog.InvokeRequired) Then
                    oProgressDialog.Invoke(New MethodInvoker(Sub() oProgressDialog = New ProgressDialog))
                Else
                    oProgressDialog = New ProgressDialog
                End If

                ' Exit Try skips the dialog close and the status write below, because in
                ' interactive mode the completion handler does both. The cursor assignment after
                ' End Try still runs.
                Exit Try

            End If

            ' close the processing dialog
            objProcessingDlg.CloseDialog()

            ' if the user canceled the operation during the collection
            ' flag it as incomplete
            If mblnReportCollectionCanceled Then
                'deal with canceling the operation
            Else
                ' The complete flag is set only when no cancel was recorded. A cancel during the
                ' host loop therefore leaves it untouched, and the status below becomes "C" unless
                ' the flag was already True.
                mblnReportCollectionComplete = True
            End If

            ' assume that the report collection succeeds
            strReportStatus = "D"

            ' flag the report as incomplete if the scan was canceled before completion
            If Not mblnReportCollectionComplete Then
                ' For example, if the user cancels after the third of ten hosts, the cancel flag
                ' is True, the complete flag stays False, and the status written is "C".
                strReportStatus = "C"
            End If

            ' The format gives a two-digit day, an abbreviated month name, a four-digit year, and
            ' then a 12-hour time with an AM/PM designator. The value is passed as text to
            ' SetReportCollectionStatus.
            strDateString = Format(System.DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")

            ' set report collection status
            SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, "ComputerStatusInfos", TimeStamp, strDateString)

        Catch ex As Exception
            ' Errors are logged here and not rethrown, so CollectData's caller is never told that
            ' status recording failed.
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, MODULE_NAME)
        End Try

        ' This line runs on every way out of the Try, including the Exit Try taken in interactive
        ' mode.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
    End Sub

    ' cancel report collection
    Private Sub CancelOperation() Handles objProcessingDlg.onReportCollectionCanceled
        ' Raised by the processing dialog. The host loop and the WMI helpers also overwrite this
        ' field with the dialog's mblnCollectionCanceled value on each pass.
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Reads the host list chosen by iOption from vDatabase and writes status rows back into
    ''' tblCurrentStatus in the same database. A failure on one host is logged through SetErrorInfo
    ''' and the loop moves on to the next host. A failure while opening or reading is logged once
    ''' through WriteToLog.
    ''' </summary>
    Private Sub GetCurrentStatusReport(ByVal iOption As Short, ByVal vDatabase As String)
        Const MODULE_NAME = "GetCurrentStatusReport"

        ' stCatalog and rsADOData are the connection and the empty recordset that new status rows
        ' are written through. stADOCatalog and rsData hold the host list being read.
        Dim stCatalog As Object = Nothing
        Dim stADOCatalog As Object = Nothing
        Dim rsData As Object = Nothing
        Dim rsADOData As Object = Nothing
        Dim objGather As Object = Nothing
        Dim strSQL As String = ""
        Dim strSelectSQL As String
        Dim rcdCount As Integer
        Dim strDomainName As String
        Dim strComputersTableName As String
        ' These per-host readings are declared outside the host loop. The operating-system
        ' readings are reset for each host; any other property a query leaves unset keeps
        ' the value read from the previous host.
        Dim dtLastBootTime As Date
        Dim dtCurLocalTime As Date
        Dim ulFreeMemory As ULong
        Dim ulTotalMemory As ULong
        Dim loadPercent As Integer
        ' Counts processed hosts starting from 0 and drives the progress bar against rcdCount.
        Dim lngStartRecordCount As Integer
        Dim conMGRStatus As ConMGRConnectionStatus
        Dim strHostName As String
        Dim memoryUsage As Double
        Dim tsUptime As System.TimeSpan
        Dim tsSessionTime As System.TimeSpan
        Dim strWhere As String


        Try
            conMGRStatus = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Every option filters host rows by this report's domain. Option 2 also adds the
            ' profile-name condition.
            strWhere = "DomainName = " & Quotes(mstrDomainName)

            If Not objProcessingDlg.IsScheduleMode Then
                'use the background worker to execute request.
                mBackGroundWorker.WorkerReportsProgress = True
                mBackGroundWorker.WorkerSupportsCancellation = True
            End If

            '   **************** here for getting the hosts  from the database


            If iOption = 0 Then
                'Profile Hosts is selected
                If EnumMode = 0 Then
                    ' enumerate the computers from the network neighbourhood
                    GetSelectedComputerinDomains(mstrDomainName, vDatabase, "ComputerStatusInfos", TimeStamp, DC, Servers, Computers)
                    ' Option 0 first fills a host table by enumeration and then reads it back.
                    ' When EnumMode is 0, it uses GetSelectedComputerinDomains and reads
                    ' tblServers. Any other EnumMode value uses the ADService path and reads
                    ' tblADServers.
                    strComputersTableName = vDatabase
                    ' Every table name in this method carries the prefix that
                    ' GetSQLTablesPrefixName returns for "ComputerStatusInfos" and TimeStamp,
                    ' including the tblCurrentStatus table that rows are written to.
                    strSQL = GetSQLTablesPrefixName("ComputerStatusInfos", TimeStamp) & "tblServers"
                Else
                    ' Loads connection details from Settings\ConnectionDetails.xml under the
                    ' configured folder before the AD enumeration runs.
                    ReadExistingConnection(Path.Combine(RetrieveDataFromConfiguration, "Settings", "ConnectionDetails.xml"))

                    ' enumerate using ADService Connection Manager integration
                    CollectADComputersInDomainForSchedule(mstrDomainName, vDatabase, GetSQLTablesPrefixName("ComputerStatusInfos", TimeStamp), DC, Servers, Computers)
                    strComputersTableName = vDatabase
                    strSQL = GetSQLTablesPrefixName("ComputerStatusInfos", TimeStamp) & "tblADServers"
                End If
            ElseIf iOption = 1 Then
                ' domain summary option is selected
                strComputersTableName = vDatabase

                ' Option 1 reads an existing host list, and no enumeration runs first.
                strSQL = GetSQLTablesPrefixName("ComputerStatusInfos", TimeStamp) & "tblDomainSummaryHostsList"

            ElseIf iOption = 2 Then
                ' profile option is selected
                strComputersTableName = vDatabase
                strSQL = GetSQLTablesPrefixName("ComputerStatusInfos", TimeStamp) & "tblProfileComputerList"
                ' The profile condition is ANDed onto the domain filter, giving "DomainName =
                ' <quoted domain> AND [Profile Name] = <quoted profile>".
                strWhere = strWhere & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End If

            ' For option 0 with EnumMode 0, this gives "SELECT * from <prefix>tblServers WHERE
            ' DomainName = <quoted domain>".
            strSelectSQL = "SELECT * from " & strSQL & " WHERE " & strWhere
            ' get total record count
            rcdCount = GetRecordCount(strSQL, vDatabase, "ComputerStatusInfos", strWhere)

            ' GetRecordCount uses the same table and filter as the SELECT, so the bar reaches its
            ' maximum once every host row has been visited.
            objProcessingDlg.SetMaxProgressBarValue(rcdCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngStartRecordCount, rcdCount)

            Dim adoSuccess As Boolean = False
            Dim recSourceSuccess As Boolean = False
            Dim adoDestSuccess As Boolean = False
            Dim destRecordSuccess As Boolean = False

            ' The backend choice decides which helper family opens the connections and recordsets.
            ' The same test is repeated at each close so that every handle is released by the
            ' family that opened it.
            If (ADConnectionManager.BackEndDatabase = ADDatabase.TSQL) Then
                'Open connection to database and read recordset from Source Database
                adoSuccess = SELLETOCommon.mGlob.OpenConnection(stCatalog, vDatabase)
                ' "where 1=2" matches no rows, so this yields an empty recordset with the table's
                ' columns. It is used only to append rows through AddNew and Update, which is why
                ' it uses an optimistic lock and a client-side cursor.
                recSourceSuccess = SELLETOCommon.mGlob.OpenRecordSet(rsADOData, "select * from " & GetSQLTablesPrefixName("ComputerStatusInfos", TimeStamp) & "tblCurrentStatus where 1=2", stCatalog, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                'open connection to database and read recordset from Report Database
                adoDestSuccess = SELLETOCommon.mGlob.OpenConnection(stADOCatalog, vDatabase)
                ' The host list is read once, front to back, so a forward-only, read-only cursor
                ' is enough.
                destRecordSuccess = SELLETOCommon.mGlob.OpenRecordSet(rsData, strSelectSQL, stADOCatalog, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                'Open connection to database and read recordset from Source Database
                adoSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(stCatalog, vDatabase)
                recSourceSuccess = SELLETOCommon.mGlob.OpenRecordsetEx(stCatalog, rsADOData, "select * from " & GetSQLTablesPrefixName("ComputerStatusInfos", TimeStamp) & "tblCurrentStatus where 1=2")

                'open connection to database and read recordset from Report Database
                adoDestSuccess = SELLETOCommon.mGlob.OpenDBConnectionEx(stADOCatalog, vDatabase)
                destRecordSuccess = SELLETOCommon.mGlob.OpenRecordsetEx(stADOCatalog, rsData, strSelectSQL)

            End If


            ' Hosts are processed only when both connections and both recordsets opened. Each
            ' nested close runs only for objects whose open step succeeded.
            If adoSuccess Then
                If recSourceSuccess Then
                    If adoDestSuccess Then
                        If destRecordSuccess Then

                            ' update progress dialog with
                            ' the current status
                            objProcessingDlg.EnableCancelButton(True)

                            ' The loop ends at the last host row or after a cancel. The cancel
                            ' flag is refreshed at the top of each pass and inside the per-user
                            ' loop, so a cancel takes effect between hosts or between user rows.
                            While mblnReportCollectionCanceled = False And Not rsData.EOF

                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled

                                Try
                                    ' allow other events to proceed
                                    If (GetInputState()) Then
                                        ' When GetInputState reports pending input, DoEvents pumps
                                        ' messages so the dialog can respond while this loop runs
                                        ' on the calling thread in schedule mode.
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    ' update the existing processing animation dialogue message
                                    Dim objManagementScope As System.Management.ManagementScope = Nothing
                                    ' These locals are declared with initializers inside the loop
                                    ' body, so unlike the readings declared before the loop, they
                                    ' start fresh for each host.
                                    Dim loggedOnDictionary As Dictionary(Of String, LoggedOnUsersDetails) = Nothing
                                    Dim strSystemUpTime As String = String.Empty
                                    Dim strTimeElapsed As String = Nothing
                                    Dim strCurrentUser As String = String.Empty
                                    Dim strConUserName As String = Nothing


                                    ' Every host table that can be selected above must have "Host
                                    ' Name" and "DomainName" columns.
                                    strHostName = rsData("Host Name").Value
                                    strDomainName = rsData("DomainName").Value

                                    objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "... " & vbCrLf & "Processing: " & strHostName)

                                    Dim intSocketError As Long = 0

                                    ' Hosts that do not answer the ping are logged with the
                                    ' returned socket error and skipped without any WMI attempt.
                                    If IsHostPinging(strHostName, intSocketError) Then

                                        ' Connects to the standard root\cimv2 WMI namespace on the
                                        ' remote host.
                                        objManagementScope = New ManagementScope("\\" + strHostName + "\root\cimv2")

                                        ' Credentials are set only for remote hosts, because WMI
                                        ' rejects explicit user credentials on a local connection.
                                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And (Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                                            objManagementScope.Options.Username = mstrUserName
                                            objManagementScope.Options.Password = mstrPassword
                                        End If

                                        ' Connect throws when the host refuses or cannot be
                                        ' reached. The per-host Catch logs this and the loop
                                        ' continues with the next host.
                                        objManagementScope.Connect()

                                        If objManagementScope.IsConnected Then

                                            ' Retrieve LastBootUpTime and LocalDateTime properties
                                            dtLastBootTime = Nothing
                                            ' Resetting these before the call lets the check below
                                            ' detect a failed read, because GetOSDetails logs its
                                            ' own errors and returns without throwing.
                                            dtCurLocalTime = Nothing
                                            ulFreeMemory = 0
                                            GetOSDetails(objManagementScope, dtLastBootTime, dtCurLocalTime, ulFreeMemory)
                                            ' An unassigned Date equals Nothing. If GetOSDetails
                                            ' found no instance or failed, this throw routes the
                                            ' host to SetErrorInfo without writing any row for it.
                                            If dtCurLocalTime = Nothing Then
                                                Throw New Exception("Unable to read operating system details")
                                            End If

                                            ' Retrieve Total Physical Memory
                                            GetSystemInfo(objManagementScope, ulTotalMemory, strConUserName)

                                            ' Retrieve the processor load percentage
                                            GetProcessorInfo(objManagementScope, loadPercent)

                                            ' Calculate the System Uptime
                                            tsUptime = dtCurLocalTime - dtLastBootTime
                                            ' For example, a span of 50 hours, 30 minutes and 15
                                            ' seconds gives "2 Day(s), 2 Hr(s), 30 Min(s), 15
                                            ' Sec(s)". Hours, minutes and seconds are the
                                            ' remainders after whole days.
                                            strSystemUpTime = String.Format("{0:d} Day(s), {1:d} Hr(s), {2:d} Min(s), {3:d} Sec(s)", tsUptime.Days, tsUptime.Hours, tsUptime.Minutes, tsUptime.Seconds)
                                            ' Calculate the percentage of memory used
                                            memoryUsage = Convert.ToDouble(((ulTotalMemory - ulFreeMemory) * 100) / ulTotalMemory)

                                            ' The dictionary is keyed by session start time and
                                            ' holds one entry per interactive or remote session
                                            ' where an explorer.exe process was found. When it is
                                            ' empty, a single placeholder row is written instead.
                                            loggedOnDictionary = GetCurrentUsers(objManagementScope)

                                            If Not (IsNothing(loggedOnDictionary)) And loggedOnDictionary.Count > 0 Then

                                                For Each userStatus As KeyValuePair(Of String, LoggedOnUsersDetails) In loggedOnDictionary
                                                    ' A cancel here stops adding user rows for the
                                                    ' current host. Rows already written for this host
                                                    ' are kept.
                                                    mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                    If mblnReportCollectionCanceled Then
                                                        Exit For
                                                    End If

                                                    ' Elapsed time is measured against the host's own
                                                    ' local clock, not this machine's. For example, a
                                                    ' session that started 90 minutes before the host's
                                                    ' LocalDateTime gives "0 Day(s), 1 Hr(s), 30 Min(s),
                                                    ' 0 Sec(s)".
                                                    tsSessionTime = (dtCurLocalTime - userStatus.Value.sessionStartTime)
                                                    strTimeElapsed = String.Format("{0:d} Day(s), {1:d} Hr(s), {2:d} Min(s), {3:d} Sec(s)", tsSessionTime.Days, tsSessionTime.Hours, tsSessionTime.Minutes, tsSessionTime.Seconds)
                                                    ' Each AddNew and Update pair appends one row to
                                                    ' tblCurrentStatus through the empty recordset
                                                    ' opened with "where 1=2".
                                                    rsADOData.AddNew()
                                                    rsADOData("DomainName") = strDomainName
                                                    rsADOData("Host Name") = strHostName
                                                    rsADOData("Last Boot Up Time") = dtLastBootTime
                                                    rsADOData("System Uptime") = strSystemUpTime
                                                    rsADOData("Currently Logged on User") = userStatus.Value.userName
                                                    rsADOData("User Logged on Since") = userStatus.Value.sessionStartTime
                                                    rsADOData("Time Elapsed Since Logon") = strTimeElapsed
                                                    rsADOData("Current Local Time") = dtCurLocalTime
                                                    ' "Status Recorded as on" uses this machine's clock,
                                                    ' while "Current Local Time" holds the host's clock
                                                    ' as reported by WMI.
                                                    rsADOData("Status Recorded as on") = Now
                                                    ' Both memory readings are in MB: free memory is KB
                                                    ' divided by 1024 and total memory is bytes divided
                                                    ' by 1048576. For example, 8192 total and 2048 free
                                                    ' gives (6144 * 100) / 8192 = 75. The value is
                                                    ' stored as text rounded to two decimals, so 62.456
                                                    ' becomes "62.46".
                                                    rsADOData("Percentage of Memory Used") = System.Math.Round(memoryUsage, 2).ToString()
                                                    rsADOData("CPU Busy (in percentage)") = loadPercent.ToString()
                                                    rsADOData.Update()

                                                Next

                                            Else


                                                ' The placeholder row leaves "User Logged on Since"
                                                ' and "Time Elapsed Since Logon" unassigned, and
                                                ' uses fixed text for the user column.
                                                rsADOData.AddNew()
                                                rsADOData("DomainName") = strDomainName
                                                rsADOData("Host Name") = strHostName
                                                rsADOData("Last Boot Up Time") = dtLastBootTime
                                                rsADOData("System Uptime") = strSystemUpTime
                                                rsADOData("Currently Logged on User") = "No user has logged in"
                                                rsADOData("Current Local Time") = dtCurLocalTime
                                                rsADOData("Status Recorded as on") = DateTime.Now
                                                rsADOData("Percentage of Memory Used") = System.Math.Round(memoryUsage, 2).ToString()
                                                rsADOData("CPU Busy (in percentage)") = loadPercent.ToString()
                                                rsADOData.Update()

                                            End If

                                            loggedOnDictionary = Nothing
                                        End If

                                    Else

                                        ' log every host with which timeout expires
                                        SetErrorInfo(vDatabase, strHostName, mstrTabName, mstrTabName, intSocketError, "Unable to Bind to computer", CLASS_NAME, "GetCurrentStatusReport", "ComputerStatusInfos", TimeStamp)

                                    End If

                                Catch ex As Exception
                                    ' log every host with which an error occurs
                                    SetErrorInfo(vDatabase, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetCurrentStatusReport", "ComputerStatusInfos", TimeStamp)
                                End Try

                                ' Progress advances for every host, whether its row was written,
                                ' its ping failed or it threw, so the count can reach rcdCount.
                                lngStartRecordCount += 1
                                objProcessingDlg.SetProgress(lngStartRecordCount, rcdCount)

                                ' rsData is typed as Object, so MoveNext and EOF are resolved at
                                ' run time against whichever recordset type the backend helper
                                ' returned.
                                rsData.moveNext()
                            End While

                            If (ADConnectionManager.BackEndDatabase = ADDatabase.TSQL) Then
                                CloseRecordset(rsData, True)
                            Else
                                SELLETOCommon.mGlob.CloseRecordsetEx(rsData)
                            End If

                        End If

                        If (ADConnectionManager.BackEndDatabase = ADDatabase.TSQL) Then
                            CloseConnection(stADOCatalog)
                        Else
                            SELLETOCommon.mGlob.CloseDBConnectionEx(stADOCatalog)
                        End If

                    End If

                    If (ADConnectionManager.BackEndDatabase = ADDatabase.TSQL) Then
                        CloseRecordset(rsADOData, True)
                    Else
                        SELLETOCommon.mGlob.CloseRecordsetEx(rsADOData)
                    End If

                End If

                If (ADConnectionManager.BackEndDatabase = ADDatabase.TSQL) Then
                    CloseConnection(stCatalog)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(stCatalog)
                End If

            End If

            ' Exit Sub inside Try still runs the Finally block below.
            Exit Sub

        Catch ex As Exception
            ' This catches failures outside the per-host Try, such as opening connections,
            ' counting records or enumerating hosts, and logs them under "GetCurrentStatusReport".
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, MODULE_NAME)
        Finally
            ' clean up
            If Not rsADOData Is Nothing Then
                ' The Finally block calls the matching close helper on any of the four objects
                ' still referenced. This covers the exception path, where the nested closes above
                ' are skipped.
                If (ADConnectionManager.BackEndDatabase = ADDatabase.TSQL) Then
                    CloseRecordset(rsADOData, True)
                Else
                    SELLETOCommon.mGlob.CloseRecordsetEx(rsADOData)
                End If
            End If

            If Not rsData Is Nothing Then
                If (ADConnectionManager.BackEndDatabase = ADDatabase.TSQL) Then
                    CloseRecordset(rsData, True)
                Else
                    SELLETOCommon.mGlob.CloseRecordsetEx(rsData)
                End If
            End If

            If Not stCatalog Is Nothing Then
                If (ADConnectionManager.BackEndDatabase = ADDatabase.TSQL) Then
                    CloseConnection(stCatalog)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(stCatalog)
                End If
            End If

            If Not stADOCatalog Is Nothing Then
                If (ADConnectionManager.BackEndDatabase = ADDatabase.TSQL) Then
                    CloseConnection(stADOCatalog)
                Else
                    SELLETOCommon.mGlob.CloseDBConnectionEx(stADOCatalog)
                End If
            End If

            objGather = Nothing
        End Try

    End Sub

    '''' <summary>
    ''''  Gets the Operating System details
    '''' </summary>
    '''' <param name="mgmtScope"></param>
    '''' <param name="lastBootTime"></param>
    '''' <param name="currentSysTime"></param>
    '''' <param name="freePhysMemory"></param>
    '''' <remarks></remarks>
    Public Sub GetOSDetails(ByRef mgmtScope As System.Management.ManagementScope, ByRef lastBootTime As Date, ByRef currentSysTime As Date, ByRef freePhysMemory As ULong)
        ' Fills three ByRef outputs from the Win32_OperatingSystem instance. Each output is
        ' assigned only when its property is non-null, so the caller's pre-reset values mark
        ' anything that was not read.
        Const MODULE_NAME = "GetOSDetails"

        Dim objQuery As System.Management.ObjectQuery = Nothing
        Dim objMgmtObjSearch As System.Management.ManagementObjectSearcher = Nothing
        Dim objMgmtObjColl As System.Management.ManagementObjectCollection = Nothing
        objMgmtObjColl = Nothing
        Dim objMgmtObj As System.Management.ManagementObject
        Try
            objQuery = New System.Management.ObjectQuery("Select LastBootUpTime, LocalDateTime, FreePhysicalMemory from Win32_OperatingSystem")
            objMgmtObjSearch = New System.Management.ManagementObjectSearcher(mgmtScope, objQuery)
            objMgmtObjColl = objMgmtObjSearch.Get()
            For Each objMgmtObj In objMgmtObjColl
                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                If mblnReportCollectionCanceled Then
                    Exit For
                End If
                'lastboot time
                If (objMgmtObj.GetPropertyValue("LastBootUpTime") IsNot Nothing) Then
                    ' ManagementDateTimeConverter turns the CIM datetime string that WMI returns
                    ' into a Date.
                    lastBootTime = System.Management.ManagementDateTimeConverter.ToDateTime(objMgmtObj.GetPropertyValue("LastBootUpTime"))
                End If
                'current time
                If (objMgmtObj.GetPropertyValue("LocalDateTime") IsNot Nothing) Then
                    currentSysTime = System.Management.ManagementDateTimeConverter.ToDateTime(objMgmtObj.GetPropertyValue("LocalDateTime"))
                End If
                'physical memory
                If (objMgmtObj.GetPropertyValue("FreePhysicalMemory") IsNot Nothing) Then
                    ' FreePhysicalMemory is reported in KB. Dividing by 1024 gives MB, and the
                    ' quotient is rounded when assigned to the ULong, so 2097152 KB becomes 2048.
                    freePhysMemory = objMgmtObj.GetPropertyValue("FreePhysicalMemory") / 1024
                End If
            Next
        Catch ex As Exception
            ' Errors are logged and not rethrown. GetCurrentStatusReport detects a failure by
            ' finding the local time still unset.
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, MODULE_NAME)
        Finally
            ' The collection and the searcher are disposed whether or not the query succeeded.
            If objMgmtObjColl IsNot Nothing Then objMgmtObjColl.Dispose()
            If objMgmtObjSearch IsNot Nothing Then objMgmtObjSearch.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Reads total physical memory and the UserName property from Win32_ComputerSystem into the
    ''' ByRef outputs, checking the cancel flag before each instance.
    ''' </summary>
    Public Sub GetSystemInfo(ByRef ms As System.Management.ManagementScope, ByRef totalMemory As ULong, ByRef consoleUserName As String)
        Const MODULE_NAME = "GetSystemInfo"

        Dim objQuery As System.Management.ObjectQuery = Nothing
        Dim objMgmtObjSearch As System.Management.ManagementObjectSearcher = Nothing
        Dim objMgmtObjColl As System.Management.ManagementObjectCollection = Nothing

        objMgmtObjColl = Nothing
        Dim objMgmtObj As System.Management.ManagementObject
        Try
            objQuery = New System.Management.ObjectQuery("Select TotalPhysicalMemory, UserName from Win32_ComputerSystem")
            objMgmtObjSearch = New System.Management.ManagementObjectSearcher(ms, objQuery)
            objMgmtObjColl = objMgmtObjSearch.Get()
            For Each objMgmtObj In objMgmtObjColl
                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                If mblnReportCollectionCanceled Then
                    Exit For
                End If

                'Total Physical Memory
                If (objMgmtObj.GetPropertyValue("TotalPhysicalMemory") IsNot Nothing) Then
                    ' TotalPhysicalMemory is in bytes, and dividing by 1048576 gives MB. For
                    ' example, 8589934592 bytes becomes 8192, which matches the unit of the
                    ' free-memory value.
                    totalMemory = objMgmtObj.GetPropertyValue("TotalPhysicalMemory") / 1048576
                End If
                ' Assigned even when the property is null, in which case the output becomes
                ' Nothing.
                consoleUserName = objMgmtObj.GetPropertyValue("UserName")

            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, MODULE_NAME)
        Finally
            If objMgmtObjColl IsNot Nothing Then objMgmtObjColl.Dispose()
            If objMgmtObjSearch IsNot Nothing Then objMgmtObjSearch.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Win32_Processor returns one instance per processor. Each pass overwrites loadPercent, so the
    ''' last instance's value is the one returned, and a null value converts to 0.
    ''' </summary>
    Public Sub GetProcessorInfo(ByRef ms As System.Management.ManagementScope, ByRef loadPercent As Integer)
        Const MODULE_NAME = "GetProcessorInfo"

        Dim objQuery As System.Management.ObjectQuery = Nothing
        Dim objMgmtObjSearch As System.Management.ManagementObjectSearcher = Nothing
        Dim objMgmtObjColl As System.Management.ManagementObjectCollection = Nothing

        objMgmtObjColl = Nothing
        Dim objMgmtObj As System.Management.ManagementObject
        Try
            objQuery = New System.Management.ObjectQuery("Select LoadPercentage from Win32_Processor")
            objMgmtObjSearch = New System.Management.ManagementObjectSearcher(ms, objQuery)
            objMgmtObjColl = objMgmtObjSearch.Get()
            For Each objMgmtObj In objMgmtObjColl
                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                If mblnReportCollectionCanceled Then
                    Exit For
                End If
                loadPercent = objMgmtObj.GetPropertyValue("LoadPercentage")
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, MODULE_NAME)
        Finally
            If objMgmtObjColl IsNot Nothing Then objMgmtObjColl.Dispose()
            If objMgmtObjSearch IsNot Nothing Then objMgmtObjSearch.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a map of interactive sessions to their owner and start time. It walks each logon
    ''' session's related processes and keeps the owner of each explorer.exe it finds.
    ''' </summary>
    Public Function GetCurrentUsers(ByRef ms As System.Management.ManagementScope) As Dictionary(Of String, LoggedOnUsersDetails)
        Const MODULE_NAME = "GetCurrentUsers"
        Dim oLoggedOneUsersDetails As LoggedOnUsersDetails = Nothing
        Dim loggedOnUsersStatus As Dictionary(Of String, LoggedOnUsersDetails) = Nothing
        oLoggedOneUsersDetails = Nothing
        Dim previousInstancesCollection As System.Management.ManagementObjectCollection = Nothing
        Dim objQuery As System.Management.ObjectQuery = Nothing
        Dim objMgmtObjSearch As System.Management.ManagementObjectSearcher = Nothing
        Dim objMgmtObjCollection As System.Management.ManagementObjectCollection = Nothing

        previousInstancesCollection = Nothing
        Dim loggedOnTimeStamp As System.Management.ManagementBaseObject = Nothing
        Dim strLogonId As String = Nothing
        ' The dictionary is created before the Try, so the method never returns Nothing. After an
        ' error, it returns whatever entries were added before the failure.
        loggedOnUsersStatus = New Dictionary(Of String, LoggedOnUsersDetails)
        Dim dtSessionStartTime As Date
        Dim remoteAdminssionObj, interactiveAdminssionObj As Object
        Try
            ' LogonType 2 is an interactive logon at the console and 10 is a remote interactive
            ' (Remote Desktop) logon, so service and network sessions are excluded.
            objQuery = New System.Management.ObjectQuery("Select LogonType, LogonId, StartTime, AuthenticationPackage from Win32_LogonSession Where (LogonType = 2 OR LogonType = 10)")
            objMgmtObjSearch = New System.Management.ManagementObjectSearcher(ms, objQuery)
            objMgmtObjCollection = objMgmtObjSearch.Get()

            If (objMgmtObjCollection.Count > 0) Then
                Dim objMgmtObj As System.Management.ManagementObject
                For Each objMgmtObj In objMgmtObjCollection
                    strLogonId = objMgmtObj.GetPropertyValue("LogonId")
                    dtSessionStartTime = System.Management.ManagementDateTimeConverter.ToDateTime(objMgmtObj.GetPropertyValue("StartTime"))
                    ' Returns the Win32_Process instances associated with this logon session.
                    previousInstancesCollection = objMgmtObj.GetRelated("Win32_Process")
                    If (previousInstancesCollection.Count > 0) Then
                        ' The projection comes before the filter, so GetOwner is invoked for each
                        ' related process as the query is enumerated. Only rows whose process name
                        ' equals "explorer.exe" are kept.
                        remoteAdminssionObj = From processInstance As System.Management.ManagementObject In previousInstancesCollection
                                              Select processName = processInstance.Properties("Name").Value, userNameObj = processInstance.InvokeMethod("GetOwner", Nothing, Nothing)
                                              Where processName = "explorer.exe"

                        For Each interactiveAdminssionObj In remoteAdminssionObj
                            oLoggedOneUsersDetails = New LoggedOnUsersDetails
                            oLoggedOneUsersDetails.sessionStartTime = dtSessionStartTime
                            loggedOnTimeStamp = interactiveAdminssionObj.userNameObj
                            oLoggedOneUsersDetails.userName = loggedOnTimeStamp.GetPropertyValue("Domain") & "\" & loggedOnTimeStamp.GetPropertyValue("User")
                            ' The key is the session start time as text, so only the first owner
                            ' is kept when several explorer.exe processes share a session, or when
                            ' two sessions format to the same time.
                            If Not loggedOnUsersStatus.ContainsKey(dtSessionStartTime.ToString()) Then
                                loggedOnUsersStatus.Add(dtSessionStartTime.ToString(), oLoggedOneUsersDetails)
                            End If

                            loggedOnTimeStamp = Nothing
                            oLoggedOneUsersDetails = Nothing
                        Next
                        remoteAdminssionObj = Nothing

                    End If
                Next

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, MODULE_NAME)
        Finally
            If objMgmtObjCollection IsNot Nothing Then objMgmtObjCollection.Dispose()
            If objMgmtObjSearch IsNot Nothing Then objMgmtObjSearch.Dispose()
        End Try

        Return loggedOnUsersStatus
    End Function

    ' ****** DoWork event handler for the second thread
    Private Sub mBackGroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        ' The sender is stored back on ProcessingDialog.mBackGroundWorker, so that field refers to
        ' the worker that is actually running.
        ProcessingDialog.mBackGroundWorker = CType(sender, BackgroundWorker)
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True

        ' Cancellation is checked only before work starts. During collection, cancels arrive
        ' through the dialog's flag instead.
        If (ProcessingDialog.mBackGroundWorker.CancellationPending) Then
            mblnReportCollectionCanceled = True
            Exit Sub
        End If

        ' Only the "Summary" tab runs a collection. Any other tab name lets the worker complete at
        ' once.
        Select Case mstrTabName
            Case "Summary"
                GetCurrentStatusReport(miScanOption, mstrReportDBName)
        End Select

    End Sub

    ' ****** RunWorkerCompleted event handler for the second thread
    Private Sub mBackGroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        ' Runs when the worker finishes. It closes the processing dialog and records the report
        ' status in the same way as the schedule-mode path in PrepareReport.
        Const MODULE_NAME As String = "RunWorkerCompleted"

        Dim rsData As Object = Nothing
        Dim stCatalog As Object = Nothing
        Dim strDateString As String = String.Empty
        Dim strReportStatus As String

        ' if the operation was canceled
        If e.Cancelled Then

            ' close the processing dialog
            objProcessingDlg.CloseDialog()
            ' When the worker reports cancellation, the handler returns here without writing any
            ' report status.
            Exit Sub

        End If

        ' close the processing dialog
        objProcessingDlg.CloseDialog()

        ' if the user canceled the operation during the collection
        ' flag it as incomplete
        If mblnReportCollectionCanceled Then
            'deal with canceling the operation
        Else
            ' The complete flag is set only when no cancel was recorded during the host or WMI
            ' loops.
            mblnReportCollectionComplete = True

        End If

        ' assume that the report collection succeeds
        strReportStatus = "D"

        ' flag the report as incomplete if the scan was canceled before completion
        If Not mblnReportCollectionComplete Then
            ' For example, a user cancel partway through leaves the complete flag unset, so "C" is
            ' written instead of "D".
            strReportStatus = "C"
        End If

        ' Same format as in PrepareReport: two-digit day, abbreviated month, four-digit year and
        ' 12-hour time with AM/PM.
        strDateString = Format(System.DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")

        ' set report collection status
        SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, "ComputerStatusInfos", TimeStamp, strDateString)

    End Sub

End Class
