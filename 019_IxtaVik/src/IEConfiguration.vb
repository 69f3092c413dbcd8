Imports ARKWECommon
Imports System.Management
Imports Microsoft.Win32
Imports System.DirectoryServices
Imports IxtaVik.ConnectionManager
Imports System.Reflection

''' <summary>
''' Registers the class for COM under this ProgId, so late-bound clients can create it by that name
''' and set the properties below before calling CollectData.
''' </summary>
<System.Runtime.InteropServices.ProgId("IEConfiguration_NET.IEConfiguration")>
Public Class IEConfiguration
    Inherits DataCollectionBase

    ''' <summary>
    ''' Source name passed to WriteToLog so log entries can be traced to this class; a few helpers
    ''' further down pass the literal "IEConfiguration" instead.
    ''' </summary>
    Const mstrMODULENAME As String = "IEConfiguration"
    ''' <summary>
    ''' Declared WithEvents so that objProcessingDlg_onReportCollectionCanceled receives the
    ''' dialog's cancel event. CollectData creates a new instance on each call, and PrepareReport,
    ''' GetIESummary and the worker handlers all write progress and text through it, so none of them
    ''' can run before CollectData has assigned it.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog
    ''' <summary>
    ''' Profile filter used only when the scan option is 2; it is appended to the host-list WHERE
    ''' clause as a [Profile Name] condition.
    ''' </summary>
    Private mstrScanProfileName As String
    ''' <summary>
    ''' Backing field for EnumMode; GetIESummary reads it only for scan option 0.
    ''' </summary>
    Private miEnumMode As Integer
    ''' <summary>
    ''' Connection manager object handed to ConnMgrUtilities.ConnectToComputer for every host;
    ''' GetIESummaryOld also calls GetConnectionObject on it to read credentials back.
    ''' </summary>
    Private objConnMgrObject As Object
    ''' <summary>
    ''' The exact value "N" puts the processing dialog into schedule mode; the same string is also
    ''' forwarded to GetServerInfo through IsRegistryDependent.
    ''' </summary>
    Private mstrInteractive As String = String.Empty
    ''' <summary>
    ''' In interactive mode GetIESummary switches on progress reporting and cancellation support on
    ''' this instance before it starts collecting.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' DC, Servers and Computers are passed unchanged as selection flags to both domain enumeration
    ''' calls in GetIESummary; nothing else in this class reads them.
    ''' </summary>
    Public Property DC As Boolean
    Public Property Servers As Boolean
    Public Property Computers As Boolean

    ''' <summary>
    ''' Only matters for scan option 0: a value of 0 enumerates with GetSelectedComputerinDomains
    ''' and reads tblServers, and any other value runs the scheduled AD enumeration and reads
    ''' tblADServers.
    ''' </summary>
    Public Property EnumMode As Integer
        Get
            Return miEnumMode
        End Get
        Set(ByVal value As Integer)
            miEnumMode = value
        End Set
    End Property

    ''' <summary>
    ''' Compared against "N" in CollectData to pick schedule mode; any other value, including the
    ''' initial empty string, means interactive.
    ''' </summary>
    Public Property IsInteractive As String
        Get
            Return mstrInteractive
        End Get
        Set(ByVal value As String)
            mstrInteractive = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only, so outside code can hand in the connection manager but cannot read it back.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject As Object
        Set(ByVal value As Object)
            objConnMgrObject = value
        End Set
    End Property

    ''' <summary>
    ''' The setter also copies the path into ConnMgrGlobals.gstrAppPath, so the connection manager
    ''' code sees the same base folder; the getter returns only the inherited field.
    ''' </summary>
    Public Property AppPath As String
        Set(ByVal Value As String)
            Me.mstrAppPath = Value
            ConnMgrGlobals.gstrAppPath = Value
        End Set
        Get
            AppPath = mstrAppPath
        End Get
    End Property

    ''' <summary>
    ''' Fills the inherited log file field; WriteToLog is the code in this class that reports
    ''' through it.
    ''' </summary>
    Public WriteOnly Property ErrorLogFileName As String
        Set(ByVal value As String)
            Me.mstrErrorLogFile = value
        End Set
    End Property

    ''' <summary>
    ''' Fills the inherited host name field, which this class uses only as part of the key when it
    ''' writes the report collection status.
    ''' </summary>
    Public WriteOnly Property HostName As String
        Set(ByVal value As String)
            Me.mstrHostName = value
        End Set
    End Property

    ''' <summary>
    ''' Together with ConnectAsUser, it is used for the WMI connections, the registry session and
    ''' the WMI scope in GetProductIDAndLanguage. The session and scope credentials are applied only
    ''' when both values are non-empty.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword As String
        Set(ByVal value As String)
            Me.mstrPassword = value
        End Set
    End Property

    ''' <summary>
    ''' The domain drives the host-list filter "DomainName = ..." and the progress text, and it is
    ''' part of the status key.
    ''' </summary>
    Public WriteOnly Property DomainName As String
        Set(ByVal value As String)
            Me.mstrDomainName = value
        End Set
    End Property

    ''' <summary>
    ''' User half of the credential pair; see ConnectAsPassword for where it is used.
    ''' </summary>
    Public WriteOnly Property ConnectAsUser As String
        Set(ByVal value As String)
            Me.mstrUserName = value
        End Set
    End Property

    ''' <summary>
    ''' Joins the inherited application path and a file name, adding a backslash only when the path
    ''' lacks one. For example, "C:\Tool" with "a.txt" gives "C:\Tool\a.txt", and "C:\Tool\" gives
    ''' the same result without doubling the separator.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        CurrentPath = Me.mstrAppPath & IIf(Right(Me.mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function

    ''' <summary>
    ''' Entry point for one report run: stores the arguments in inherited fields, builds the
    ''' processing dialog and blocks in ShowDialog until collection ends. The stored fields are read
    ''' later by PrepareReport, the worker handlers and GetIESummary, which is why they are assigned
    ''' before the dialog is shown.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        Dim objProgressDialog As ProgressDialog
        ' Any error during setup or while the dialog is open jumps to the label below and is only
        ' logged, so the caller always gets a normal return.
        On Error GoTo CollectData_Error
        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        ' The optional profile name defaults to "", so scan option 2 without a profile filters on
        ' that empty value.
        mstrScanProfileName = strScanProfileName

        ' A new dialog for every run; because the field is WithEvents, assigning it also moves the
        ' cancel-event hookup to the new instance.
        objProcessingDlg = New ProcessingDialog
        objProgressDialog = New ProgressDialog
        objProcessingDlg.ProgressDialog = objProgressDialog
        objProcessingDlg.DataCollectorObject = Me
        ' Only the exact string "N" gives schedule mode; in that mode PrepareReport collects on
        ' the calling thread instead of starting a background worker.
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
        objProcessingDlg.ShowCancelButton(True)
        ' The cancel button is shown but stays disabled until GetIESummary has counted the hosts
        ' and set the progress range, then EnableCancelButton(True) turns it on.
        objProcessingDlg.CancelButtonEnabled = False
        ' Modal call that returns only when the dialog closes; both PrepareReport and the worker's
        ' completion handler call CloseDialog when collection finishes.
        objProcessingDlg.ShowDialog()
        ' The progress dialog is disposed here, after the modal loop, because the processing
        ' dialog holds a reference to it for its whole lifetime.
        objProgressDialog.Dispose()

        Exit Sub

CollectData_Error:
        ' Err still holds the failing statement's number and text here, so the log shows the real
        ' cause.
        WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "CollectData")
    End Sub

    ''' <summary>
    ''' Runs the collection for the current tab and records whether it finished or was canceled. In
    ''' interactive mode it only starts a background worker and leaves, and the worker's completion
    ''' handler writes the status. In schedule mode it does the whole job inline.
    ''' </summary>
    Public Sub PrepareReport()
        Dim strReportDate As String, strRptCollectionStatus As String

        Try
            strReportDate = String.Empty
            ' Cancel stays off while collection is being prepared; GetIESummary enables it once
            ' the host count is known.
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.SetReportDescription("Preparing to collect report...")

            ' The cursor is reset here and set to WaitCursor after the Try block on every path,
            ' including the early exit taken in interactive mode.
            Cursor.Current = Cursors.Default

            If Not objProcessingDlg.IsScheduleMode Then
                ' A fresh worker is created for each run, and both handlers are attached before
                ' RunWorkerAsync, so neither DoWork nor RunWorkerCompleted can fire unhandled.
                ProcessingDialog.mBackGroundWorker = New System.ComponentModel.BackgroundWorker
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf mBackGroundWorker_DoWork
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf mBackGroundWorker_RunWorkerCompleted
                ProcessingDialog.mBackGroundWorker.RunWorkerAsync()
                ' Both branches below create a ProgressDialog and then leave the Try block, so the
                ' inline collection, CloseDialog and status write further down are skipped.
                ' mBackGroundWorker_RunWorkerCompleted performs those steps once DoWork returns.
                Dim objProgressDialog As New ProgressDialog
                If objProgressDialog.InvokeRequired Then
                    objProgressDialog.Invoke(New MethodInvoker(Sub()
                                                                   objProgressDialog = New ProgressDialog
                                                               End Sub))
                    Exit Try
                Else
                    objProgressDialog = New ProgressDialog
                    Exit Try
                End If
            End If

            ' Only the "Summary" tab has a collector. Any other tab name collects nothing but
            ' still closes the dialog and writes a status.
            Select Case mstrTabName
                Case "Summary"
                    GetIESummary(miScanOption, mstrReportDBName)
            End Select

            ' Closing the dialog ends the ShowDialog call that CollectData is blocked in.
            objProcessingDlg.CloseDialog()

            ' The completion flag is raised only when no cancel was recorded during collection.
            If Not mblnReportCollectionCanceled Then
                mblnReportCollectionComplete = True
            End If

            ' "D" is written when the completion flag is set and "C" otherwise. For example, a run
            ' canceled halfway leaves the flag False and records "C".
            strRptCollectionStatus = "D"
            If Not mblnReportCollectionComplete Then
                strRptCollectionStatus = "C"
            End If

            ' Formats the time as a two-digit day, abbreviated month name, four-digit year and
            ' 12-hour clock time with an AM/PM designator.
            strReportDate = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
            ' The status is keyed by domain, host, report ID, tab and database. The
            ' "IEConfigurations" and TimeStamp pair selects the same table prefix that
            ' GetSQLTablesPrefixName uses throughout this class.
            ConnMgrUtilities.SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strRptCollectionStatus, "IEConfigurations", TimeStamp, strReportDate)

        Catch ex As Exception
            ' Any exception from the dialog calls, the worker setup or the status write is logged
            ' here and not rethrown.
            WriteToLog(Err.Number, ex.Message, mstrMODULENAME, "PrepareReport")
        End Try
        Cursor.Current = Cursors.WaitCursor

    End Sub

    ''' <summary>
    ''' Raised by the processing dialog when the user cancels. The loops in GetIESummary and
    ''' GetIESummaryOld test this flag before each host.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Builds the host list for the scan option and visits each host in turn. Each host is pinged
    ''' first; a reachable host goes to the WMI or the registry collector, and an unreachable one
    ''' gets an error row. Progress and cancellation are updated once per host, and both database
    ''' handles are closed at the end whatever happened.
    ''' </summary>
    Private Sub GetIESummary(ByVal iReportMode As Short, ByVal strRptDatabaseName As String)
        ' With Resume Next, a failing statement is skipped and execution continues with the next
        ' one, so one bad host or helper call does not end the run. The branches below therefore
        ' test the helpers' Boolean results rather than catching exceptions.
        On Error Resume Next

        Dim objServices As Object = Nothing
        Dim blnConnect As Boolean
        Dim blnRecordsetOpen As Boolean
        Dim strQuery As String
        Dim strHostName As String
        Dim strComputerName As String
        Dim strSource As String = ""
        Dim strSQL As String
        Dim objConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim strRecordSet As String
        Dim lngRecordCount As Integer
        Dim lngCount As Integer
        Dim enuConnType As mDeclarations.ConMGRConnectionStatus
        Dim lngErrNumber As Long
        Dim blnIsClosed As Boolean
        Dim lngErrCode As Integer

        enuConnType = mDeclarations.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        ' Base filter shared by all scan options: "DomainName = " followed by the domain as
        ' returned by Quotes.
        strQuery = "DomainName = " & Quotes(mstrDomainName)

        If Not objProcessingDlg.IsScheduleMode Then

            ' These flags are set only in interactive mode, where this method runs from the
            ' worker's DoWork handler.
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True

        End If

        ' Scan option 0 rebuilds the host list by enumerating the domain; options 1 and 2 read
        ' lists that already exist in the report database.
        If iReportMode = 0 Then

            If miEnumMode = 0 Then
                ' Writes the enumerated computers into the prefixed tblServers table, which must
                ' be filled before GetRecordCount and the SELECT below read it.
                GetSelectedComputerinDomains(mstrDomainName, strRptDatabaseName, "IEConfigurations", TimeStamp, Me.DC, Me.Servers, Me.Computers)

                strRecordSet = strRptDatabaseName

                ' Example: with a prefix P from GetSQLTablesPrefixName, the source becomes
                ' "PtblServers".
                strSource = GetSQLTablesPrefixName("IEConfigurations", TimeStamp) & "tblServers"
            Else

                ' Loads the saved connection details from Settings\ConnectionDetails.xml under the
                ' configuration folder, then runs the scheduled AD enumeration into the prefixed
                ' tblADServers table.
                ReadExistingConnection(System.IO.Path.Combine(RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                ' Gets connection status 
                ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strRptDatabaseName, CStr(GetSQLTablesPrefixName("IEConfigurations", TimeStamp)), Me.DC, Me.Servers, Me.Computers)
                strRecordSet = strRptDatabaseName

                strSource = GetSQLTablesPrefixName("IEConfigurations", TimeStamp) & "tblADServers"
            End If

        ElseIf iReportMode = 1 Then

            ' Scan option 1 reads the prefixed domain summary host list without enumerating the
            ' domain again.
            strRecordSet = strRptDatabaseName
            strSource = GetSQLTablesPrefixName("IEConfigurations", TimeStamp) & "tblDomainSummaryHostsList"

        ElseIf iReportMode = 2 Then

            strRecordSet = strRptDatabaseName
            strSource = GetSQLTablesPrefixName("IEConfigurations", TimeStamp) & "tblProfileComputerList"
            ' Scan option 2 narrows the profile computer list to one profile. For example, profile
            ' "Weekly" gives "DomainName = <quoted domain> AND [Profile Name] = <quoted Weekly>".
            strQuery = strQuery & " AND [Profile Name] = " & Quotes(mstrScanProfileName)

        End If

        ' Example for option 1: "SELECT * from PtblDomainSummaryHostsList WHERE DomainName = ...",
        ' where P is the table prefix.
        strSQL = "SELECT * from " & strSource & " WHERE " & strQuery
        ' The count uses the same source and filter as the SELECT, so the progress maximum matches
        ' the number of rows the loop will visit.
        lngRecordCount = GetRecordCount(strSource, strRptDatabaseName, "IEConfigurations", strQuery)

        objProcessingDlg.SetMaxProgressBarValue(lngRecordCount)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")

        ' lngCount is still 0 here, so the bar starts at 0 of lngRecordCount.
        objProcessingDlg.SetProgress(lngCount, lngRecordCount)

        objProcessingDlg.EnableCancelButton(True)

        blnConnect = False
        blnRecordsetOpen = False

        ' Backend 0 uses OpenConnection/OpenRecordSet, and any other value uses the Ex helpers.
        ' The same choice is repeated at every open and close, so a mixed pair never occurs.
        If ADConnectionManager.BackEndDatabase = 0 Then
            blnConnect = OpenConnection(objConnection, strRptDatabaseName)
        Else
            blnConnect = OpenDBConnectionEx(objConnection, strRptDatabaseName)
        End If

        If blnConnect Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' A forward-only, read-only cursor is enough because the host list is read once
                ' from top to bottom and never changed.
                blnRecordsetOpen = OpenRecordSet(objRecordSet, strSQL, objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnRecordsetOpen = OpenRecordsetEx(objConnection, objRecordSet, strSQL)
            End If

            If blnRecordsetOpen Then
                ' The cancel flag and EOF are checked before each host, so a cancel stops the run
                ' at the next row boundary.
                Do While Not mblnReportCollectionCanceled And Not objRecordSet.EOF
                    ' Pumps window messages only when input is pending, which keeps the dialog and
                    ' its cancel button responsive when this method runs on the calling thread in
                    ' schedule mode.
                    If ConnMgrGlobals.GetInputState <> 0 Then System.Windows.Forms.Application.DoEvents()
                    ' Copies the dialog's own cancel flag, so a cancel is seen here even when it
                    ' comes through that flag rather than the event.
                    mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                    strHostName = objRecordSet("Host Name").Value
                    ' The DomainName column of the host row is passed on as the domain for the
                    ' collectors' output rows.
                    strComputerName = objRecordSet("DomainName").Value
                    objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "... " & vbNewLine & "Processing: " & strHostName)
                    ' Reset before each ping so the error row for an unreachable host carries that
                    ' host's error code and not the previous host's.
                    lngErrNumber = 0

                    ' Hosts that do not answer the ping are not contacted further; they get a
                    ' "Unable to Bind to computer" error row instead.
                    If ConnMgrUtilities.IsHostPinging(strHostName, lngErrNumber) Then
                        ' IsRegistryDependent returns False only when GetServerInfo reports "4" or
                        ' "5"; those hosts are read through WMI, and all others through the
                        ' registry.
                        If Not IsRegistryDependent(strHostName, IsInteractive) Then
                            GetIESummaryFromWMI(strComputerName, strHostName, strRptDatabaseName)
                        Else
                            'Bind to remote computer's Registry via Session
                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) Then
                                ' A session with explicit credentials is opened only when both
                                ' user name and password are set; otherwise the registry is
                                ' reached with the current identity.
                                SELLETOCommon.Utilities.EstablishSession(strHostName, mstrUserName, mstrPassword, lngErrCode, 0)
                            End If

                            ' The Uninstall key serves as an access probe. If it cannot be opened,
                            ' the host gets a -1 "No Access to the Remote Registry" error row and
                            ' no summary row.
                            If ConnMgrUtilities.IsRegistryAccessAllowed(strHostName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then
                                GetIESummaryFromRegistry(strHostName, strComputerName, strRptDatabaseName)
                            Else
                                SetErrorInfo(strRptDatabaseName, strHostName, mstrTabName, "GetIESummaryRegistryAccess", -1, "No Access to the Remote Registry", "IEConfiguration", "GetIESummary", "IEConfigurations", TimeStamp)
                            End If

                            'Remove Session
                            SELLETOCommon.Utilities.RemoveSession(strHostName, lngErrCode)
                        End If
                    Else
                        ' Records the ping failure with the error number that IsHostPinging
                        ' returned through lngErrNumber.
                        SetErrorInfo(strRptDatabaseName, strHostName, mstrTabName, "Connect to computer", lngErrNumber, "Unable to Bind to computer", "IEConfiguration", "GetIESummary", "IEConfigurations", TimeStamp)
                    End If

                    ' The cursor moves on before the cancel test, so a canceled run leaves the
                    ' loop without counting the host just processed in the progress bar.
                    objRecordSet.MoveNext()

                    If mblnReportCollectionCanceled Then
                        Exit Do
                    End If

                    lngCount = lngCount + 1
                    ' Example: after the third of ten hosts, the bar shows 3 of 10.
                    objProcessingDlg.SetProgress(lngCount, lngRecordCount)
                Loop
                ' The recordset is closed before its connection.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    blnIsClosed = True
                    CloseRecordset(objRecordSet, blnIsClosed)
                Else
                    CloseRecordsetEx(objRecordSet)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If

        ' This second close pass runs whether or not the first one did. Under Resume Next, any
        ' error from closing an object again is skipped.
        If Not objRecordSet Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnIsClosed = True
                CloseRecordset(objRecordSet, blnIsClosed)
            Else
                CloseRecordsetEx(objRecordSet)
            End If
        End If

        If Not objConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If

        If Not IsNothing(objServices) Then
            objServices = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Writes one summary row per WMI summary instance found on the host. strDomainName and
    ''' strHostName label the row, and strServerName is the report database the row is written to.
    ''' Each property is read in its own guarded block, so a missing property blanks only that
    ''' column.
    ''' </summary>
    Private Sub GetIESummaryFromWMI(ByVal strDomainName As String, ByVal strHostName As String, ByVal strServerName As String)
        Dim strBuild As String
        Dim intCipherStrength As Integer
        Dim strCipherString As String

        ' Resume Next, combined with Err.Clear before each property read, lets every field fail on
        ' its own, be logged and leave its variable Nothing, while the rest of the row is still
        ' written.
        On Error Resume Next

        Dim objNamespace As Object = Nothing
        Dim objServices As Object = Nothing
        Dim colIESummaries As Object = Nothing
        Dim objIESummary As Object = Nothing
        Dim blnConnect As Boolean
        Dim blnConnMgrObjectCreated As Boolean
        Dim blnRecordsetOpen As Boolean
        Dim strContentAdvisor As String
        Dim strLanguage As String
        Dim strLocation As String
        Dim strProductID As String
        Dim strVersion As String
        Dim objConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim enuConnType As mDeclarations.ConMGRConnectionStatus
        Dim blnIsClosed As Boolean
        Dim blnConnected As Boolean
        Dim objConnInfo As Object = Nothing
        Dim pcollMultiConnInfo As Object = Nothing

        blnConnect = False
        blnRecordsetOpen = False

        If ADConnectionManager.BackEndDatabase = 0 Then
            blnConnect = OpenConnection(objConnection, strServerName)
        Else
            blnConnect = OpenDBConnectionEx(objConnection, strServerName)
        End If

        If blnConnect Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' The "where 1=2" condition returns no rows, only the table's columns. This gives
                ' an empty, updatable recordset that is used purely for AddNew and Update.
                blnRecordsetOpen = OpenRecordSet(objRecordSet, "select * from tblIESummary where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                ' The Ex backend needs the prefixed table name, so it is built here and bracketed.
                blnRecordsetOpen = OpenRecordsetEx(objConnection, objRecordSet, "select * from [" & GetSQLTablesPrefixName("IEConfigurations", TimeStamp) & "tblIESummary] where 1=2")
            End If

            If blnRecordsetOpen Then
                blnConnect = True
                ' Connects to root\cimv2 through the connection manager with the stored
                ' credentials. On failure, objConnInfo holds an error code in element 0 and a
                ' message in element 1, which the error rows below use.
                blnConnected = ConnMgrUtilities.ConnectToComputer(objConnMgrObject, strDomainName, strHostName, "root\cimv2", mstrUserName, mstrPassword, objServices,
                                                   blnConnect, mClientWndHandle, enuConnType, blnConnMgrObjectCreated, objConnInfo)

                If blnConnected Then
                    ' Cleared so that the failure check after WMIOpenObjectEx reads only that
                    ' call's error information, not leftovers from the connect step.
                    If Not IsNothing(objConnInfo) Then
                        objConnInfo = Nothing
                    End If

                    ' Opens the application namespace that holds the summary class, using the same
                    ' credentials, and replaces objServices with the connection to that namespace.
                    If ConnMgrUtilities.WMIOpenObjectEx(strHostName, "root\cimv2\Applications\MicrosoftIE", mstrUserName, mstrPassword, objServices, objConnInfo) Then
                        colIESummaries = objServices.ExecQuery("SELECT * FROM MicrosoftIE_Summary")
                        If Not colIESummaries Is Nothing Then
                            ' An empty result is recorded as an error row, because WMI can return
                            ' zero instances when it has no data or hit an error.
                            If colIESummaries.Count > 0 Then
                                For Each objIESummary In colIESummaries
                                    ' Cancel is checked per instance, so a cancel stops the write
                                    ' after the current row.
                                    mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                    If Not mblnReportCollectionCanceled Then
                                        ' Pattern repeated for every column: reset the variable,
                                        ' clear Err, copy the value only when it is not DBNull,
                                        ' and log if the read raised an error.
                                        strBuild = Nothing
                                        Err.Clear()

                                        If Not IsDBNull(objIESummary.Build) Then
                                            strBuild = objIESummary.Build
                                        End If

                                        If Err.Number <> 0 Then
                                            WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - Build Number")
                                        End If

                                        strContentAdvisor = Nothing
                                        Err.Clear()

                                        If Not IsDBNull(objIESummary.ContentAdvisor) Then
                                            strContentAdvisor = objIESummary.ContentAdvisor
                                        End If

                                        If Err.Number <> 0 Then
                                            WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - ContentAdvisor")
                                        End If

                                        strLanguage = Nothing
                                        Err.Clear()

                                        If Not IsDBNull(objIESummary.Language) Then
                                            strLanguage = objIESummary.Language
                                        End If

                                        If Err.Number <> 0 Then
                                            WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - Language")
                                        End If

                                        strLocation = Nothing
                                        Err.Clear()

                                        If Not IsDBNull(objIESummary.Path) Then
                                            strLocation = objIESummary.Path
                                        End If

                                        If Err.Number <> 0 Then
                                            WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - Location")
                                        End If

                                        strProductID = Nothing
                                        Err.Clear()

                                        If Not IsDBNull(objIESummary.ProductID) Then
                                            strProductID = objIESummary.ProductID
                                        End If

                                        If Err.Number <> 0 Then
                                            WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - Product ID")
                                        End If

                                        strVersion = Nothing
                                        Err.Clear()

                                        If Not IsDBNull(objIESummary.Version) Then
                                            strVersion = objIESummary.Version
                                        End If

                                        If Err.Number <> 0 Then
                                            WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - Version")
                                        End If

                                        strCipherString = Nothing
                                        Err.Clear()

                                        If Not IsDBNull(objIESummary.CipherStrength) Then
                                            ' The numeric strength becomes text with a unit, for
                                            ' example 128 becomes "128-bit".
                                            intCipherStrength = objIESummary.CipherStrength
                                            strCipherString = CStr(intCipherStrength) & "-bit"
                                        End If

                                        If Err.Number <> 0 Then
                                            WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - Cipher Strength")
                                        End If

                                        ' Err is cleared so that the test after Update reflects
                                        ' only the Update call and not an earlier field
                                        ' assignment.
                                        Err.Clear()

                                        objRecordSet.AddNew()
                                        objRecordSet("DomainName") = strDomainName
                                        objRecordSet("Host Name") = strHostName
                                        objRecordSet("Build Number") = strBuild
                                        objRecordSet("Content Advisor") = strContentAdvisor
                                        objRecordSet("Language") = strLanguage
                                        objRecordSet("Location") = strLocation
                                        objRecordSet("Product ID") = strProductID
                                        objRecordSet("Version") = strVersion
                                        objRecordSet("Cipher Strength") = strCipherString

                                        Err.Clear()
                                        ' If Update fails, the error is logged and CancelUpdate
                                        ' discards the pending row, so the next AddNew does not
                                        ' start on top of an unfinished one.
                                        objRecordSet.Update()
                                        If Err.Number <> 0 Then
                                            WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary")
                                            objRecordSet.CancelUpdate()
                                        End If
                                    Else
                                        Exit For
                                    End If
                                Next objIESummary
                            Else
                                SetErrorInfo(strServerName, strHostName, mstrTabName, "Summary information", -1, "No Summary information available for Internet Explorer or WMI returned an error.", "IEConfiguration", "GetIESummary", "IEConfigurations", TimeStamp)
                            End If
                        End If
                    ElseIf Not IsNothing(objConnInfo) Then
                        ' A specific error code from the namespace open gets its own fixed "No
                        ' Summary information" message; any other code is recorded with the
                        ' message text that objConnInfo carries.
                        If objConnInfo(0) = -2147217394 Then
                            SetErrorInfo(strServerName, strHostName, mstrTabName, "Bind to: WMI Namespace", objConnInfo(0), "No Summary information available for Internet Explorer.", "IEConfiguration", "GetIESummary", "IEConfigurations", TimeStamp)
                        Else
                            SetErrorInfo(strServerName, strHostName, mstrTabName, "Connect to computer", objConnInfo(0), objConnInfo(1), "IEConfiguration", "GetIESummary", "IEConfigurations", TimeStamp)
                        End If
                        objConnInfo = Nothing
                    End If
                ElseIf Not IsNothing(objConnInfo) Then
                    ' The connect step itself failed, so its error code and message from
                    ' objConnInfo are recorded.
                    SetErrorInfo(strServerName, strHostName, mstrTabName, "Connect to computer", objConnInfo(0), objConnInfo(1), "IEConfiguration", "GetIESummary", "IEConfigurations", TimeStamp)
                    objConnInfo = Nothing
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    blnIsClosed = True
                    CloseRecordset(objRecordSet, blnIsClosed)
                Else
                    CloseRecordsetEx(objRecordSet)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If

        ' WMI references are released before the database cleanup; they are set to Nothing whether
        ' or not they were ever assigned.
        objServices = Nothing
        objIESummary = Nothing
        colIESummaries = Nothing

        ' Second close pass, mirroring GetIESummary, so handles left open by a skipped statement
        ' are still closed.
        If Not objRecordSet Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnIsClosed = True
                CloseRecordset(objRecordSet, blnIsClosed)
            Else
                CloseRecordsetEx(objRecordSet)
            End If
        End If

        If Not objConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If

        If Not IsNothing(objConnInfo) Then
            objConnInfo = Nothing
        End If

        pcollMultiConnInfo = Nothing

    End Sub

    ''' <summary>
    ''' Variant of GetIESummary that sends every host in the list through WMI, with no ping, no
    ''' registry path and no per-instance cancel check. The host list is read over a second
    ''' connection while the first connection holds the insert recordset. Host rows are read from a
    ''' "Domain Name" column, and output rows are written with that column name.
    ''' </summary>
    Private Sub GetIESummaryOld(ByVal iReportMode As Short, ByVal strRptDatabaseName As String)
        On Error Resume Next

        Dim blnConnected As Boolean
        Dim blnConnMgrObjectCreated As Boolean
        Dim blnConnect As Boolean
        Dim blnConnectionOpen As Boolean
        Dim blnConnectionExOpen As Boolean
        Dim enuConnType As mDeclarations.ConMGRConnectionStatus
        Dim intCipherStrength As Integer
        Dim lngCount As Integer
        Dim lngRecordCount As Integer
        Dim objConnection As Object = Nothing
        Dim objConnectionEx As Object = Nothing
        Dim objConnectionObject As Object = Nothing
        Dim objIESummary As Object = Nothing
        Dim colIESummaries As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim objRecordSetEx As Object = Nothing
        Dim objServices As Object = Nothing
        Dim blnRecordsetOpen As Boolean
        Dim blnRecordsetExOpen As Boolean
        Dim blnIsClosed As Boolean
        Dim strBuild As String
        Dim strCipherString As String
        Dim strQuery As String
        Dim strContentAdvisor As String
        Dim strDomainName As String
        Dim strRecordSet As String
        Dim strSource As String = ""
        Dim strHostName As String
        Dim strLanguage As String
        Dim strLocation As String
        Dim strProductID As String
        Dim strSQL As String
        Dim strVersion As String
        Dim objConnInfo As Object = Nothing

        enuConnType = mDeclarations.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        strQuery = "DomainName = " & Quotes(mstrDomainName)

        If iReportMode = 0 Then

            ' For scan option 0 this variant enumerates the domain without the DC, Servers and
            ' Computers selection flags.
            GetComputersInDomain(mstrDomainName, strRptDatabaseName, "IEConfigurations", TimeStamp)
            strRecordSet = strRptDatabaseName
            strSource = GetSQLTablesPrefixName("IEConfigurations", TimeStamp) & "tblServers"

        ElseIf iReportMode = 1 Then

            strRecordSet = strRptDatabaseName
            strSource = GetSQLTablesPrefixName("IEConfigurations", TimeStamp) & "tblDomainSummaryHostsList"

        ElseIf iReportMode = 2 Then

            strRecordSet = strRptDatabaseName
            strSource = GetSQLTablesPrefixName("IEConfigurations", TimeStamp) & "tblProfileComputerList"
            strQuery = strQuery & " AND [Profile Name] = " & Quotes(mstrScanProfileName)

        End If

        strSQL = "SELECT * from " & strSource & " WHERE " & strQuery
        blnConnect = True
        lngRecordCount = GetRecordCount(strSource, strRptDatabaseName, "IEConfigurations", strQuery)

        objProcessingDlg.SetMaxProgressBarValue(lngRecordCount)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")

        objProcessingDlg.SetProgress(lngCount, lngRecordCount)

        objProcessingDlg.EnableCancelButton(True)

        blnConnectionOpen = False
        blnConnectionExOpen = False
        blnRecordsetOpen = False
        blnRecordsetExOpen = False

        If ADConnectionManager.BackEndDatabase = 0 Then
            blnConnectionOpen = OpenConnection(objConnection, strRptDatabaseName)
        Else
            blnConnectionOpen = OpenDBConnectionEx(objConnection, strRptDatabaseName)
        End If

        If blnConnectionOpen Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnRecordsetOpen = OpenRecordSet(objRecordSet, "select * from tblIESummary where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnRecordsetOpen = OpenRecordsetEx(objConnection, objRecordSet, "select * from " & GetSQLTablesPrefixName("IEConfigurations", TimeStamp) & "tblIESummary where 1=2")
            End If

            If blnRecordsetOpen Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    ' A second connection carries the forward-only host list, so reading hosts and
                    ' inserting summary rows use separate connections.
                    blnConnectionExOpen = OpenConnection(objConnectionEx, strRptDatabaseName)
                Else
                    blnConnectionExOpen = OpenDBConnectionEx(objConnectionEx, strRptDatabaseName)
                End If

                If blnConnectionExOpen Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnRecordsetExOpen = OpenRecordSet(objRecordSetEx, strSQL, objConnectionEx, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                    Else
                        blnRecordsetExOpen = OpenRecordsetEx(objConnectionEx, objRecordSetEx, strSQL)
                    End If

                    If blnRecordsetExOpen Then
                        ' Cancellation here relies only on the event handler setting
                        ' mblnReportCollectionCanceled; the dialog's own flag is not copied inside
                        ' this loop.
                        Do While Not mblnReportCollectionCanceled And Not objRecordSetEx.EOF
                            If ConnMgrGlobals.GetInputState <> 0 Then System.Windows.Forms.Application.DoEvents()

                            strHostName = objRecordSetEx("Host Name").Value
                            strDomainName = objRecordSetEx("Domain Name").Value

                            blnConnected = ConnMgrUtilities.ConnectToComputer(objConnMgrObject, strDomainName, strHostName, "root\cimv2", mstrUserName, mstrPassword, objServices,
                                                               blnConnect, mClientWndHandle, enuConnType, blnConnMgrObjectCreated, objConnInfo)

                            ' When ConnectToComputer reports that it created the connection
                            ' manager object, the stored user name and password are replaced by
                            ' that object's values. Every later host and the WMIOpenObjectEx call
                            ' below then use those credentials.
                            If blnConnMgrObjectCreated Then
                                If objConnMgrObject.GetConnectionObject(strDomainName, objConnectionObject) Then
                                    mstrUserName = objConnectionObject.GetInfo(mDeclarations.ConMGRProperty.ConMGRPropertyUserName)
                                    mstrPassword = objConnectionObject.GetInfo(mDeclarations.ConMGRProperty.ConMGRPropertyPassword)
                                    objConnectionObject = Nothing
                                End If
                            End If

                            If blnConnected Then
                                If Not IsNothing(objConnInfo) Then
                                    objConnInfo = Nothing
                                End If

                                If ConnMgrUtilities.WMIOpenObjectEx(strHostName, "root\cimv2\Applications\MicrosoftIE", mstrUserName, mstrPassword, objServices, objConnInfo) Then
                                    colIESummaries = objServices.ExecQuery("SELECT * FROM MicrosoftIE_Summary")
                                    If Not colIESummaries Is Nothing Then
                                        If colIESummaries.Count > 0 Then
                                            ' Each instance is written as a row using the same
                                            ' guarded per-property reads as GetIESummaryFromWMI.
                                            For Each objIESummary In colIESummaries
                                                strBuild = Nothing
                                                Err.Clear()

                                                If Not IsDBNull(objIESummary.Build) Then
                                                    strBuild = objIESummary.Build
                                                End If

                                                If Err.Number <> 0 Then
                                                    WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - Build Number")
                                                End If

                                                strContentAdvisor = Nothing
                                                Err.Clear()

                                                If Not IsDBNull(objIESummary.ContentAdvisor) Then
                                                    strContentAdvisor = objIESummary.ContentAdvisor
                                                End If

                                                If Err.Number <> 0 Then
                                                    WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - ContentAdvisor")
                                                End If

                                                strLanguage = Nothing
                                                Err.Clear()

                                                If Not IsDBNull(objIESummary.Language) Then
                                                    strLanguage = objIESummary.Language
                                                End If

                                                If Err.Number <> 0 Then
                                                    WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - Language")
                                                End If

                                                strLocation = Nothing
                                                Err.Clear()

                                                If Not IsDBNull(objIESummary.Path) Then
                                                    strLocation = objIESummary.Path
                                                End If

                                                If Err.Number <> 0 Then
                                                    WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - Location")
                                                End If

                                                strProductID = Nothing
                                                Err.Clear()

                                                If Not IsDBNull(objIESummary.ProductID) Then
                                                    strProductID = objIESummary.ProductID
                                                End If

                                                If Err.Number <> 0 Then
                                                    WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - Product ID")
                                                End If

                                                strVersion = Nothing
                                                Err.Clear()

                                                If Not IsDBNull(objIESummary.Version) Then
                                                    strVersion = objIESummary.Version
                                                End If

                                                If Err.Number <> 0 Then
                                                    WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - Version")
                                                End If

                                                strCipherString = Nothing
                                                Err.Clear()

                                                If Not IsDBNull(objIESummary.CipherStrength) Then
                                                    intCipherStrength = objIESummary.CipherStrength
                                                    strCipherString = CStr(intCipherStrength) & "-bit"
                                                End If

                                                If Err.Number <> 0 Then
                                                    WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary - Cipher Strength")
                                                End If

                                                Err.Clear()

                                                objRecordSet.AddNew()
                                                objRecordSet("Domain Name") = strDomainName
                                                objRecordSet("Host Name") = strHostName
                                                objRecordSet("Build Number") = strBuild
                                                objRecordSet("Content Advisor") = strContentAdvisor
                                                objRecordSet("Language") = strLanguage
                                                objRecordSet("Location") = strLocation
                                                objRecordSet("Product ID") = strProductID
                                                objRecordSet("Version") = strVersion
                                                objRecordSet("Cipher Strength") = strCipherString

                                                Err.Clear()
                                                objRecordSet.Update()
                                                If Err.Number <> 0 Then
                                                    WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummary")
                                                    objRecordSet.CancelUpdate()
                                                End If
                                            Next objIESummary
                                        Else
                                            SetErrorInfo(strRptDatabaseName, strHostName, mstrTabName, "Summary information", -1, "No Summary information available for Internet Explorer or WMI returned an error.", "IEConfiguration", "GetIESummary", "IEConfigurations", TimeStamp)
                                        End If
                                    End If
                                ElseIf Not IsNothing(objConnInfo) Then
                                    If objConnInfo(0) = -2147217394 Then
                                        SetErrorInfo(strRptDatabaseName, strHostName, mstrTabName, "Bind to: WMI Namespace", objConnInfo(0), "No Summary information available for Internet Explorer.", "IEConfiguration", "GetIESummary", "IEConfigurations", TimeStamp)
                                    Else
                                        SetErrorInfo(strRptDatabaseName, strHostName, mstrTabName, "Connect to computer", objConnInfo(0), objConnInfo(1), "IEConfiguration", "GetIESummary", "IEConfigurations", TimeStamp)
                                    End If
                                    objConnInfo = Nothing
                                End If
                            ElseIf Not IsNothing(objConnInfo) Then
                                SetErrorInfo(strRptDatabaseName, strHostName, mstrTabName, "Connect to computer", objConnInfo(0), objConnInfo(1), "IEConfiguration", "GetIESummary", "IEConfigurations", TimeStamp)
                                objConnInfo = Nothing
                            End If

                            ' Progress is counted before moving on, so every visited host is
                            ' counted, including hosts that failed.
                            lngCount = lngCount + 1
                            objProcessingDlg.SetProgress(lngCount, lngRecordCount)
                            objRecordSetEx.MoveNext()
                        Loop

                        ' The host-list recordset and its connection are closed inside out before
                        ' the insert recordset is closed.
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            blnIsClosed = True
                            CloseRecordset(objRecordSetEx, blnIsClosed)
                        Else
                            CloseRecordsetEx(objRecordSetEx)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseConnection(objConnectionEx)
                    Else
                        CloseDBConnectionEx(objConnectionEx)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    blnIsClosed = True
                    CloseRecordset(objRecordSet, blnIsClosed)
                Else
                    CloseRecordsetEx(objRecordSet)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If

        objServices = Nothing
        objIESummary = Nothing
        colIESummaries = Nothing

        If Not objRecordSet Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnIsClosed = True
                CloseRecordset(objRecordSet, blnIsClosed)
            Else
                CloseRecordsetEx(objRecordSet)
            End If
        End If

        ' Second close pass over all four handles, whether or not the first pass reached them.
        If Not objRecordSetEx Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnIsClosed = True
                CloseRecordset(objRecordSetEx, blnIsClosed)
            Else
                CloseRecordsetEx(objRecordSetEx)
            End If
        End If

        If Not objConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        End If

        If Not objConnectionEx Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(objConnectionEx)
            Else
                CloseDBConnectionEx(objConnectionEx)
            End If
        End If

        If Not IsNothing(objConnInfo) Then
            objConnInfo = Nothing
        End If

        objConnectionObject = Nothing

    End Sub

    ''' <summary>
    ''' Registry-based collector that writes one summary row per host from values under HKLM on the
    ''' remote machine. Language and product ID come from WMI through GetProductIDAndLanguage, and
    ''' cipher strength is derived from the major version. Any exception is logged, and the Finally
    ''' block closes the database handles.
    ''' </summary>
    Private Sub GetIESummaryFromRegistry(ByVal strHostName As String, ByVal strDomainName As String, ByVal strServerName As String)
        Dim rootKey As RegistryKey
        Dim rk As RegistryKey
        Dim RegMachine As RegistryKey
        Dim retKey As RegistryKey
        Dim regInstall As RegistryKey
        Dim strBuild As String
        Dim strCipher As String
        Dim strContentAdvisor As String = String.Empty
        Dim language As String = String.Empty
        Dim strLocation As String
        Dim productid As String = String.Empty
        Dim strVersion As String
        Dim parr As String()

        Dim objConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim blnConnect As Boolean
        Dim blnRecordsetOpen As Boolean

        Try
            ' The same access probe the caller ran is repeated here; if it fails, nothing is
            ' written and no error row is added by this method.
            If ConnMgrUtilities.IsRegistryAccessAllowed(strHostName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then
                blnConnect = False
                blnRecordsetOpen = False

                If ADConnectionManager.BackEndDatabase = 0 Then
                    blnConnect = OpenConnection(objConnection, strServerName)
                Else
                    blnConnect = OpenDBConnectionEx(objConnection, strServerName)
                End If

                If blnConnect Then
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnRecordsetOpen = OpenRecordSet(objRecordSet, "select * from tblIESummary where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                    Else
                        blnRecordsetOpen = OpenRecordsetEx(objConnection, objRecordSet, "select * from [" & GetSQLTablesPrefixName("IEConfigurations", TimeStamp) & "tblIESummary] where 1=2")
                    End If

                    If blnRecordsetOpen Then
                        ' Fills the content advisor text by reference, as "Enabled", "Disabled" or
                        ' String.Empty when the probe inside it fails.
                        GetContentAdvisor(strHostName, strContentAdvisor)

                        ' Each GetRegistryKeyValue call opens and closes its own remote HKLM
                        ' connection, so every value read is an independent round trip.
                        strBuild = GetRegistryKeyValue(strHostName, "SOFTWARE\Microsoft\Internet Explorer", "Build")
                        strLocation = GetRegistryKeyValue(strHostName, "SOFTWARE\Microsoft\Windows\CurrentVersion\App paths\IEXPLORE.EXE", "Path")
                        ' The "OSLanguage" entry fills the language column and any other entry
                        ' (the serial number) fills the product ID. An empty dictionary leaves
                        ' both at String.Empty, and a cancel leaves whatever was not yet read at
                        ' its default.
                        For Each pair As KeyValuePair(Of String, String) In GetProductIDAndLanguage(strHostName)
                            If mblnReportCollectionCanceled Then
                                Exit For
                            End If

                            If pair.Key = "OSLanguage" Then
                                language = pair.Value
                            Else
                                productid = pair.Value
                            End If
                        Next

                        ' The version comes from svcVersion when that value is present and
                        ' non-empty per ISEmpty, and otherwise from Version.
                        If ConnMgrUtilities.ISEmpty(GetRegistryKeyValue(strHostName, "SOFTWARE\Microsoft\Internet Explorer", "svcVersion")) Then
                            strVersion = GetRegistryKeyValue(strHostName, "SOFTWARE\Microsoft\Internet Explorer", "Version")
                        Else
                            strVersion = GetRegistryKeyValue(strHostName, "SOFTWARE\Microsoft\Internet Explorer", "svcVersion")
                        End If

                        objRecordSet.AddNew()
                        objRecordSet("DomainName") = strDomainName
                        objRecordSet("Host Name") = strHostName
                        objRecordSet("Build Number") = strBuild
                        objRecordSet("Content Advisor") = strContentAdvisor
                        objRecordSet("Language") = language
                        objRecordSet("Location") = strLocation
                        objRecordSet("Product ID") = productid
                        objRecordSet("Version") = strVersion

                        ' Splits into at most two parts at the first dot. For example, "8.0.1"
                        ' gives {"8", "0.1"}, so only the major number is tested.
                        parr = strVersion.Split(New Char() {"."c}, 2)
                        If Not parr Is Nothing Then
                            ' Major 7 or above gives "256-bit", and below 7 gives "128-bit", for
                            ' example "6.0.1" gives "128-bit". A non-numeric major makes CDbl
                            ' throw, which goes to the Catch block, and the row is not updated.
                            If CDbl(parr(0)) >= 7 Then
                                strCipher = "256-bit"
                            Else
                                strCipher = "128-bit"
                            End If
                            objRecordSet("Cipher Strength") = strCipher
                        End If

                        Err.Clear()

                        ' Update is the single commit point for the row; an exception before this
                        ' line means the row is never saved.
                        objRecordSet.Update()
                    Else
                        ' Reached when the empty insert recordset could not be opened.
                        WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummaryFromRegistry")
                    End If

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(objRecordSet, True)
                    Else
                        CloseRecordsetEx(objRecordSet)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(objConnection)
                Else
                    CloseDBConnectionEx(objConnection)
                End If
            End If
        Catch ex As Exception
            ' Logs any exception from the registry reads, the WMI call or the row fill.
            WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummaryFromRegistry")
        Finally
            ' The helpers take Nothing and already-closed objects and never raise. A row that a
            ' failure left pending is never updated, so closing the connection drops it.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(objRecordSet, True)
                CloseConnection(objConnection)
            Else
                CloseRecordsetEx(objRecordSet)
                CloseDBConnectionEx(objConnection)
            End If
            ' After the Finally closes, the references are dropped so no closed handle is reused.
            If Not objConnection Is Nothing Then
                objConnection = Nothing
            End If
            If Not objRecordSet Is Nothing Then
                objRecordSet = Nothing
            End If

            rootKey = Nothing
            rk = Nothing
            RegMachine = Nothing
            retKey = Nothing
            regInstall = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Direct registry variant that writes a row using only the backend-0 helpers. It opens each
    ''' needed key through its own remote HKLM connection and calls ToString on each value, so any
    ''' missing key or value throws and ends in the Catch block without saving a row. The row has no
    ''' language column and reads the product ID from a registry value.
    ''' </summary>
    Private Sub objGetIESummaryFromRegistry(ByVal strHostName As String, ByVal strDomainName As String, ByVal strServerName As String)
        Dim objConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim regInstall As RegistryKey
        Dim regPolicy As RegistryKey
        Dim regPath As RegistryKey
        Dim RegProductID As RegistryKey
        Dim regVersion As RegistryKey
        Dim value As String
        Dim strBuild As String
        Dim strCipher As String
        Dim strContentAdvisor As String
        Dim strLocation As String
        Dim strProductID As String
        Dim strVersion As String
        Dim parr As String()

        Try
            If ConnMgrUtilities.IsRegistryAccessAllowed(strHostName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then

                If OpenConnection(objConnection, strServerName) Then

                    If OpenRecordSet(objRecordSet, "select * from tblIESummary where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then

                        ' OpenSubKey returns Nothing when the subkey is missing. The later
                        ' GetValue calls on such a key then throw, and control goes to the Catch
                        ' block.
                        regInstall = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, strHostName).OpenSubKey("SOFTWARE\Microsoft\Internet Explorer", False)
                        regPath = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, strHostName).OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App paths\IEXPLORE.EXE", False)
                        RegProductID = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, strHostName).OpenSubKey("SOFTWARE\Microsoft\Internet Explorer\Registration", False)
                        regVersion = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, strHostName).OpenSubKey("SOFTWARE\Microsoft\Internet Explorer", False)
                        regPolicy = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, strHostName).OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\Ratings\.Default", False)
                        ' A missing policy key counts as "Disabled", the same result as a value
                        ' other than 1.
                        If regPolicy IsNot Nothing Then
                            ' The value is compared to the number 1 through VB's implicit
                            ' conversion, so the string "1" counts as enabled.
                            value = regPolicy.GetValue("Enabled").ToString
                            If value = 1 Then
                                strContentAdvisor = "Enabled"
                            Else
                                strContentAdvisor = "Disabled"
                            End If
                        Else
                            strContentAdvisor = "Disabled"
                        End If
                        ' ToString on a missing value throws, which sends control to the Catch
                        ' block before AddNew is reached.
                        strBuild = regInstall.GetValue("Build").ToString
                        strLocation = regPath.GetValue("Path").ToString
                        strProductID = RegProductID.GetValue("ProductId").ToString
                        strVersion = regVersion.GetValue("Version").ToString

                        objRecordSet.AddNew()
                        objRecordSet("Domain Name") = strDomainName
                        objRecordSet("Host Name") = strHostName
                        objRecordSet("Build Number") = strBuild
                        objRecordSet("Content Advisor") = strContentAdvisor
                        objRecordSet("Location") = strLocation
                        objRecordSet("Product ID") = strProductID
                        objRecordSet("Version") = strVersion

                        ' The same major-version rule as GetIESummaryFromRegistry: 7 or above
                        ' gives "256-bit", otherwise "128-bit".
                        parr = strVersion.Split(New Char() {"."c}, 2)

                        If Not parr Is Nothing Then
                            If CDbl(parr(0)) >= 7 Then
                                strCipher = "256-bit"
                            Else
                                strCipher = "128-bit"
                            End If
                            objRecordSet("Cipher Strength") = strCipher
                        End If

                        Err.Clear()

                        objRecordSet.Update()
                    Else
                        WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummaryFromRegistry")
                    End If
                    CloseRecordset(objRecordSet, True)
                End If
                CloseConnection(objConnection)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, mstrMODULENAME, "GetIESummaryFromRegistry")
        Finally

            If Not objConnection Is Nothing Then
                objConnection = Nothing
            End If

            If Not objRecordSet Is Nothing Then
                objRecordSet = Nothing
            End If

            regInstall = Nothing
            regPolicy = Nothing
            regPath = Nothing
            RegProductID = Nothing
            regVersion = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Decides how GetIESummary reads a host. GetServerInfo fills a code string by reference; "4"
    ''' or "5" returns False (use WMI) and any other code returns True (use the registry). An
    ''' exception is logged and leaves the result False, so that host goes to WMI.
    ''' </summary>
    Public Function IsRegistryDependent(ByVal servername As String, ByVal PowerExport As String) As Boolean
        Dim blnResult As Boolean = False
        Dim strReturn As String = String.Empty

        Try

            ' The second argument is the IsInteractive string passed through from GetIESummary.
            GetServerInfo(servername, PowerExport, strReturn)

            If strReturn = "4" Or strReturn = "5" Then
                blnResult = False
            Else
                blnResult = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "IEConfiguration", "IsRegistryDependent")
        End Try

        Return (blnResult)

    End Function

    ''' <summary>
    ''' Returns the content advisor state through the ByRef argument. When the registry value
    ''' "Enabled" under the ratings policy key reads "1", it returns "Enabled"; any other value, or
    ''' no value, gives "Disabled". When the access probe fails, it leaves String.Empty.
    ''' </summary>
    Private Sub GetContentAdvisor(ByVal strHostName As String, ByRef strContentAdvisor As String)

        Dim strValue As String

        ' Reset first, so that a failed probe or an exception leaves a known String.Empty result
        ' rather than the caller's previous value.
        strContentAdvisor = String.Empty
        Try
            If ConnMgrUtilities.IsRegistryAccessAllowed(strHostName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then
                strValue = GetRegistryKeyValue(strHostName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\Ratings\.Default", "Enabled")

                ' VB compares Nothing equal to "", so a missing value from GetRegistryKeyValue
                ' also lands in the "Disabled" branch.
                If strValue <> "" Then
                    ' Comparing the string to 1 converts it to a number. A non-numeric string
                    ' throws here, and the Catch block leaves the result String.Empty.
                    If strValue = 1 Then
                        strContentAdvisor = "Enabled"
                    Else
                        strContentAdvisor = "Disabled"
                    End If
                Else
                    strContentAdvisor = "Disabled"
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "IEConfiguration", "GetContentAdvisor")
        End Try
    End Sub

    ''' <summary>
    ''' Uses reflection to look up the non-public instance field "hkey" on RegistryKey. GetField
    ''' returns Nothing when no such field exists, and exceptions are logged, so callers must handle
    ''' a Nothing result.
    ''' </summary>
    Public Function GetHkeyField() As FieldInfo
        Dim hkeyField As FieldInfo = Nothing

        Try
            'Get the type of Microsoft.Win32.RegistryKey.
            Dim type As System.Type = GetType(Microsoft.Win32.RegistryKey)

            'Get and return the handle field.
            hkeyField = type.GetField("hkey", BindingFlags.NonPublic Or BindingFlags.Instance)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "IEConfiguration", "GetHkeyField")
        End Try

        Return hkeyField

    End Function

    ''' <summary>
    ''' Reads one value from HKLM on a remote machine. It returns String.Empty when the subkey is
    ''' missing or any step throws, and Nothing when the subkey exists but the value name does not.
    ''' Values that are not strings are converted implicitly, for example a DWORD 1 becomes "1".
    ''' </summary>
    Public Function GetRegistryKeyValue(ByVal servername As String, ByVal keypath As String, ByVal keyname As String) As String

        Dim RegMachine As RegistryKey = Nothing
        Dim retKey As RegistryKey = Nothing
        Dim retValue As String = String.Empty

        Try

            RegMachine = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, servername)
            ' The subkey is opened read-only, because this code only reads values.
            retKey = RegMachine.OpenSubKey(keypath, False)

            If Not IsNothing(retKey) Then
                retValue = retKey.GetValue(keyname)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "IEConfiguration", "GetRegistryKeyValue")
        Finally
            ' Both handles are closed in Finally, so each call releases its remote registry
            ' connection even when a read fails.
            If Not IsNothing(retKey) Then
                retKey.Close()
            End If
            If Not IsNothing(RegMachine) Then
                RegMachine.Close()
            End If
        End Try

        Return retValue

    End Function

    ''' <summary>
    ''' Reads the OS language code and serial number from Win32_OperatingSystem on the host. It
    ''' returns them under the keys "OSLanguage" (mapped to a label) and "SerialNumber". On any
    ''' failure it returns the entries added so far, which is an empty dictionary if the connection
    ''' itself failed.
    ''' </summary>
    Public Function GetProductIDAndLanguage(ByVal strHostName As String) As Dictionary(Of String, String)
        Dim retDict As New Dictionary(Of String, String)

        Try
            Dim ourOSs As ManagementObjectCollection = Nothing
            Dim ourSearcher As ManagementObjectSearcher = Nothing
            Dim ourOS As ManagementObject = Nothing
            Dim ourQuery As ObjectQuery = Nothing
            Dim ourScope As ManagementScope = Nothing

            ' Example: host "PC01" gives the scope path "\\PC01\root\cimv2".
            ourScope = New ManagementScope("\\" + strHostName + "\root\cimv2")
            ' Credentials are set only when both are present and the host is not this machine,
            ' since WMI refuses explicit credentials on local connections.
            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                ourScope.Options.Username = mstrUserName
                ourScope.Options.Password = mstrPassword
            End If
            ' Connect throws when the host is unreachable or access is denied; the Catch block
            ' then logs the error and an empty dictionary is returned.
            ourScope.Connect()

            ' Only the two properties needed are selected, which keeps the remote query small.
            ourQuery = New ObjectQuery("Select OSLanguage, SerialNumber from Win32_OperatingSystem")
            ourSearcher = New ManagementObjectSearcher(ourScope, ourQuery)
            ourOSs = ourSearcher.Get()

            For Each ourOS In ourOSs
                ' Dictionary.Add throws on a duplicate key, so if the query returned a second
                ' instance, the Catch block would end the loop while keeping the first instance's
                ' entries.
                retDict.Add("SerialNumber", CType(ourOS.Properties("SerialNumber").Value, String))
                retDict.Add("OSLanguage", GetOSLanguageString(CType(ourOS.Properties("OSLanguage").Value, Integer)))
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "IEConfiguration", "GetProductIDAndLanguage")
        End Try

        Return retDict
    End Function

    ''' <summary>
    ''' Maps a WMI OSLanguage code to a display label through a fixed Select Case. For example, 1033
    ''' returns "English – United States". A code without a Case keeps the initial String.Empty.
    ''' </summary>
    Public Function GetOSLanguageString(ByVal iLang As Integer) As String
        Dim strLanguage As String = String.Empty
        Select Case iLang

            Case 1
                strLanguage = ""
            Case 4
                strLanguage = ""
            Case 9
                strLanguage = ""
            Case 1025
                strLanguage = ""
            Case 1026
                strLanguage = ""
            Case 1027
                strLanguage = ""
            Case 1028
                strLanguage = ""
            Case 1029
                strLanguage = ""
            Case 1030
                strLanguage = ""
            Case 1031
                strLanguage = "German – Germany"
            Case 1032
                strLanguage = ""
            Case 1033
                strLanguage = "English – United States"
            Case 1034
                strLanguage = "Spanish – Traditional Sort"
            Case 1035
                strLanguage = ""
            Case 1036
                strLanguage = "French – France"
            Case 1037
                strLanguage = ""
            Case 1038
                strLanguage = ""
            Case 1039
                strLanguage = ""
            Case 1040
                strLanguage = ""
            Case 1041
                strLanguage = ""
            Case 1042
                strLanguage = ""
            Case 1043
                strLanguage = ""
            Case 1044
                strLanguage = ""
            Case 1045
                strLanguage = ""
            Case 1046
                strLanguage = ""
            Case 1047
                strLanguage = ""
            Case 1048
                strLanguage = ""
            Case 1049
                strLanguage = ""
            Case 1050
                strLanguage = ""
            Case 1051
                strLanguage = ""
            Case 1052
                strLanguage = ""
            Case 1053
                strLanguage = ""
            Case 1054
                strLanguage = ""
            Case 1055
                strLanguage = ""
            Case 1056
                strLanguage = ""
            Case 1057
                strLanguage = ""
            Case 1058
                strLanguage = ""
            Case 1059
                strLanguage = ""
            Case 1060
                strLanguage = ""
            Case 1061
                strLanguage = ""
            Case 1062
                strLanguage = ""
            Case 1063
                strLanguage = ""
            Case 1065
                strLanguage = ""
            Case 1066
                strLanguage = ""
            Case 1069
                strLanguage = ""
            Case 1070
                strLanguage = ""
            Case 1071
                strLanguage = ""
            Case 1072
                strLanguage = ""
            Case 1073
                strLanguage = ""
            Case 1074
                strLanguage = ""
            Case 1076
                strLanguage = ""
            Case 1077
                strLanguage = ""
            Case 1078
                strLanguage = ""
            Case 1080
                strLanguage = ""
            Case 1081
                strLanguage = ""
            Case 1082
                strLanguage = ""
            Case 1084
                strLanguage = ""
            Case 1085
                strLanguage = ""
            Case 1086
                strLanguage = ""
            Case 2049
                strLanguage = ""
            Case 2052
                strLanguage = ""
            Case 2055
                strLanguage = "German – Switzerland"
            Case 2057
                strLanguage = "English – United Kingdom"
            Case 2058
                strLanguage = "Spanish – Mexico"
            Case 2060
                strLanguage = "French – Belgium"
            Case 2064
                strLanguage = ""
            Case 2067
                strLanguage = ""
            Case 2068
                strLanguage = ""
            Case 2070
                strLanguage = ""
            Case 2072
                strLanguage = ""
            Case 2073
                strLanguage = ""
            Case 2074
                strLanguage = ""
            Case 2077
                strLanguage = ""
            Case 3073
                strLanguage = ""
            Case 3076
                strLanguage = ""
            Case 3079
                strLanguage = "German – Austria"
            Case 3081
                strLanguage = ""
            Case 3082
                strLanguage = "Spanish – International Sort"
            Case 3084
                strLanguage = "French – Canada"
            Case 3098
                strLanguage = ""
            Case 4097
                strLanguage = ""
            Case 4100
                strLanguage = ""
            Case 4103
                strLanguage = "German – Luxembourg"
            Case 4105
                strLanguage = "English – Canada"
            Case 4106
                strLanguage = "Spanish – Guatemala"
            Case 4108
                strLanguage = "French – Switzerland"
            Case 5121
                strLanguage = ""
            Case 5127
                strLanguage = "German – Liechtenstein"
            Case 5129
                strLanguage = ""
            Case 5130
                strLanguage = "Spanish – Costa Rica"
            Case 5132
                strLanguage = "French – Luxembourg"
            Case 6145
                strLanguage = ""
            Case 6153
                strLanguage = "English – Ireland"
            Case 6154
                strLanguage = "Spanish – Panama"
            Case 7169
                strLanguage = "Arabic – Tunisia"
            Case 7177
                strLanguage = "English – South Africa"
            Case 7178
                strLanguage = "Spanish – Dominican Republic"
            Case 8193
                strLanguage = "Arabic – Oman"
            Case 8201
                strLanguage = "English – Jamaica"
            Case 8202
                strLanguage = "Spanish – Venezuela"
            Case 9217
                strLanguage = "Arabic – Yemen"
            Case 9226
                strLanguage = "Spanish – Colombia"
            Case 10241
                strLanguage = "Arabic – Syria"
            Case 10249
                strLanguage = "English – Belize"
            Case 10250
                strLanguage = "Spanish – Peru"
            Case 11265
                strLanguage = "Arabic – Jordan"
            Case 11273
                strLanguage = "English – Trinidad"
            Case 11274
                strLanguage = "Spanish – Argentina"
            Case 12289
                strLanguage = "Arabic – Lebanon"
            Case 12298
                strLanguage = "Spanish – Ecuador"
            Case 13313
                strLanguage = "Arabic – Kuwait"
            Case 13322
                strLanguage = "Spanish – Chile"
            Case 14337
                strLanguage = "Arabic – U.A.E."
            Case 14346
                strLanguage = "Spanish – Uruguay"
            Case 15361
                strLanguage = "Arabic – Bahrain"
            Case 15370
                strLanguage = "Spanish – Paraguay"
            Case 16385
                strLanguage = "Arabic – Qatar"
            Case 16394
                strLanguage = "Spanish – Bolivia"
            Case 17418
                strLanguage = "Spanish – El Salvador"
            Case 18442
                strLanguage = "Spanish – Honduras"
            Case 19466
                strLanguage = "Spanish – Nicaragua"
            Case 20490
                strLanguage = "Spanish – Puerto Rico"

        End Select
        Return strLanguage
    End Function

    ''' <summary>
    ''' Uses reflection to build a SafeRegistryHandle around a raw handle. It looks up the type in
    ''' the assembly that contains SafeHandle and calls its non-public constructor with the handle
    ''' and True as the owns-handle flag. If the type or constructor cannot be found, the exception
    ''' is logged and Nothing is returned.
    ''' </summary>
    Public Function CreateRegistrySafeHandle(ByVal handle As IntPtr) As System.Runtime.InteropServices.SafeHandle

        Dim result As System.Runtime.InteropServices.SafeHandle = Nothing

        Try
            'Get the assembly that contains the internal class.
            Dim systemAssembly As System.Reflection.Assembly = GetType(System.Runtime.InteropServices.SafeHandle).Assembly

            'Get the type of the internal class.
            Dim safeRegistryHandleType As System.Type = systemAssembly.GetType("Microsoft.Win32.SafeHandles.SafeRegistryHandle")

            'Create the parameter and assign it the value of the handle.
            Dim parameters As Object() = New Object() {handle, True}
            'Create an instance of the reg handle class.
            result = CType(Activator.CreateInstance(safeRegistryHandleType, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, parameters, Nothing), System.Runtime.InteropServices.SafeHandle)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "IEConfiguration", "CreateRegistrySafeHandle")
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Worker-thread entry point started by PrepareReport in interactive mode. It runs the same tab
    ''' dispatch as the schedule path, so the "Summary" tab runs GetIESummary off the calling
    ''' thread.
    ''' </summary>
    Private Sub mBackGroundWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        ' The field is pointed at the worker that raised this event, and the progress and
        ' cancellation flags are set on it before any work runs.
        ProcessingDialog.mBackGroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True

        ' A cancel requested before work starts is recorded as a canceled collection, and the
        ' method returns without visiting any host.
        If ProcessingDialog.mBackGroundWorker.CancellationPending Then
            mblnReportCollectionCanceled = True
            Exit Sub
        End If

        Select Case mstrTabName
            Case "Summary"
                GetIESummary(miScanOption, mstrReportDBName)
        End Select
    End Sub

    ''' <summary>
    ''' Raised after DoWork returns. It closes the dialog, which ends CollectData's ShowDialog, and
    ''' writes the same "D" or "C" status that the schedule path writes in PrepareReport.
    ''' </summary>
    Private Sub mBackGroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim objConnInfo = Nothing
        Dim objMultiConnInfo = Nothing
        Dim strReportDate As String = String.Empty
        Dim strRptCollectionStatus As String

        ' A cancelled completion only closes the dialog and writes no status row.
        If e.Cancelled Then
            objProcessingDlg.CloseDialog()
            Exit Sub
        End If
        objProcessingDlg.CloseDialog()

        ' The completion flag is raised only when no cancel was recorded during collection,
        ' matching the inline logic in PrepareReport.
        If Not mblnReportCollectionCanceled Then
            mblnReportCollectionComplete = True
        End If

        strRptCollectionStatus = "D"
        If Not mblnReportCollectionComplete Then
            strRptCollectionStatus = "C"
        End If

        ' Same timestamp format and status key as PrepareReport, so rows written by the two paths
        ' look the same.
        strReportDate = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
        ConnMgrUtilities.SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strRptCollectionStatus, "IEConfigurations", TimeStamp, strReportDate)
    End Sub

End Class
