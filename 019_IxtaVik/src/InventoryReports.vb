' Collects inventory reports for the hosts of a domain and records how each run ended in a report
' database. A caller sets the connection, credential, path and host-filter properties, then calls
' CollectData, which stores the report parameters in fields and shows a modal processing dialog
' that is given this object as its data collector. PrepareReport dispatches on the stored tab name
' to a collector, then writes a status of D or C with a timestamp. The software collectors pick a
' host table by scan option and read host rows through one of two database back ends. They then
' hand each host to GetSystemSoftwareSummaryInfoParallel, either one at a time with progress and
' cancel checks or concurrently across processor cores.
Option Explicit On
Imports System.Math
Imports System.IO
Imports System.Windows.Forms
Imports System.DirectoryServices
Imports System.Threading.Tasks
Imports System.Management
Imports ARKWECommon.Inifiles
Imports ARKWECommon.VISCOMLib_NET4
Imports ARKWECommon.mGlob.APIFunctions
Imports ARKWECommon
Imports ARKWECommon.Utilities
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.WMIBridge.SMSResultEnum

Partial Public Class InventoryReports
    Inherits DataCollectionBase

#Region "Inventory Report Constants"
    ''' <summary>
    ''' Report title passed to WriteToLog as the source of every error logged in this file.
    ''' </summary>
    Private Const gcReportTitle As String = "InventoryReports"
    Private Const gRootKey As String = "SOFTWARE\Microsoft\Internet Explorer"
    Private Const gIE As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App paths\IEXPLORE.EXE"
    Private Const gRootKey32 As String = "SOFTWARE\Microsoft\Internet Explorer"
    Private Const gIERegKey As String = "SOFTWARE\Microsoft\Internet Explorer\Registration"
    ''' <summary>
    ''' Standard Windows registry key under which installed programs register their uninstall
    ''' entries; it is public so other code can share the same path.
    ''' </summary>
    Public Const INSTALLED_APPLICATION_REGISTRY_KEY As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
#End Region

#Region "Variables"
    ''' <summary>
    ''' Declared WithEvents so this class can handle the dialog's events. CollectData creates a new
    ''' instance on each call, and the collectors drive its progress bar, description and cancel
    ''' button.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog
    ''' <summary>
    ''' Holds the scan profile name given to CollectData; it is only used when the scan option is 2,
    ''' to filter the profile computer list.
    ''' </summary>
    Private strInventoryScanProfileName As String = String.Empty
    Private mobjConnectionMGR As Object
#End Region

#Region "Public Property"
    ''' <summary>
    ''' Chooses the host table for scan option 0. A value of 0 uses the selected-server table filled
    ''' by GetSelectedComputerinDomains, and any other value uses the AD server table.
    ''' </summary>
    Public Property EnumMode As Integer
    ''' <summary>
    ''' DC, Servers and Computers are passed unchanged to the host enumeration routines for scan
    ''' option 0.
    ''' </summary>
    Public Property DC As Boolean
    Public Property Servers As Boolean
    Public Property Computers As Boolean
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(value As Object)
            mobjConnectionMGR = value
        End Set
    End Property
    ''' <summary>
    ''' Setting the path also updates the global gstrAppPath, so code that reads the global sees the
    ''' same folder.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(Value As String)
            mstrAppPath = Value
            gstrAppPath = Value
        End Set
    End Property
    Public WriteOnly Property ErrorLogFileName As String
        Set(Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property
    Public WriteOnly Property HostName As String
        Set(value As String)
            mstrHostName = value
        End Set
    End Property
    Public WriteOnly Property DomainName As String
        Set(value As String)
            mstrDomainName = value
        End Set
    End Property
    ''' <summary>
    ''' Appends a backslash only when the application path lacks one. "C:\Tool" with "a.ini" gives
    ''' "C:\Tool\a.ini", and "C:\Tool\" gives the same result without a doubled separator. An empty
    ''' path yields "\a.ini". The ByRef argument is read but never changed.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function
    Public Property IsInteractive As Boolean
    ''' <summary>
    ''' Credentials are kept in fields. CollectSystemSoftwareInfo opens a per-host session only when
    ''' both user name and password are non-empty, and both values are passed to the per-host
    ''' collector.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword As String
        Set(value As String)
            mstrPassword = value
        End Set
    End Property
    Public WriteOnly Property ConnectAsUser As String
        Set(value As String)
            mstrUserName = value
        End Set
    End Property
#End Region

#Region "Public Sub Definitions "
    ''' <summary>
    ''' Entry point for a collection run. It copies every argument into fields read later by
    ''' PrepareReport and the collectors, then blocks on the modal processing dialog.
    ''' </summary>
    Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String,
                    ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional strScanProfileName As String = "")
        On Error GoTo ErrHandler

        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        strInventoryScanProfileName = strScanProfileName
        objProcessingDlg = New ProcessingDialog
        Dim oProgress As Progress = New Progress
        objProcessingDlg.ProgressDialog = oProgress
        objProcessingDlg.DataCollectorObject = Me
        ' A window handle of 0 means there is no client window, so the dialog runs in schedule
        ' mode. The collectors check this flag to decide whether to gather AD computers before
        ' scanning.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)
        objProcessingDlg.ShowCancelButton(True)
        ' The cancel button is visible but disabled until a collector has set up its progress bar
        ' and enables it.
        objProcessingDlg.CancelButtonEnabled = False
        objProcessingDlg.ShowDialog()
        ' ShowDialog returns only after the dialog closes, so the progress object can be disposed
        ' here.
        oProgress.Dispose()

        Exit Sub

' Logs the error number and description under this method's name; an error raised before
' ShowDialog means the dialog is never shown.
ErrHandler:
        WriteToLog(Err.Number, Err.Description, gcReportTitle, "CollectData")

    End Sub

    ''' <summary>
    ''' Runs the collector chosen by mstrTabName. Any other tab name runs no collector, but the
    ''' dialog is still closed and a status is still recorded.
    ''' </summary>
    Sub PrepareReport()
        Dim dtmTimeStamp As String = String.Empty
        Dim strReportStatus As String
        Try
            Me.objProcessingDlg.EnableCancelButton(False)
            Me.objProcessingDlg.SetReportDescription("Preparing to collect report...")
            ' The cursor stays at the default while the dialog is up; the Finally block switches
            ' to the wait cursor afterwards, even when an error occurred.
            Cursor.Current = Cursors.Default
            Select Case mstrTabName
                Case "System software info"
                    Call CollectSystemSoftwareInfo(miScanOption, mstrReportDBName)
                Case "System hardware info"
                    Call GetHardwareSummary(miScanOption, mstrReportDBName)
            End Select
            objProcessingDlg.CloseDialog()
            ' Completion is set only when the run was not canceled. The status is D when the
            ' completion flag is set and C otherwise, so a canceled run records C unless the flag
            ' was already true.
            If Not mblnReportCollectionCanceled Then
                mblnReportCollectionComplete = True
            End If
            strReportStatus = "D"
            If Not mblnReportCollectionComplete Then
                strReportStatus = "C"
            End If
            ' The format gives a two-digit day, an abbreviated month name, a four-digit year and a
            ' 12-hour time with an AM/PM designator; this text is stored with the status.
            dtmTimeStamp = Format(System.DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")
            Call SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID,
                                         mstrTabName, mstrReportDBName, strReportStatus, "Inventory Summary", TimeStamp, dtmTimeStamp)
        Catch ex As Exception
            ' In Visual Basic a caught exception also fills the Err object, so its number and
            ' description are what get logged.
            WriteToLog(Err.Number, Err.Description, gcReportTitle, "PrepareReport")
        Finally
            strReportStatus = Nothing
            Cursor.Current = Cursors.WaitCursor
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Processes hosts one at a time so that progress and cancellation apply per host. Under On
    ''' Error Resume Next any failing statement is skipped, so a bad row, a lost connection or a
    ''' failed session stops neither the loop nor the cleanup.
    ''' </summary>
    Private Sub CollectSystemSoftwareInfo(ByVal iScanOption As Short, ByVal strDBName As String)
        ' -----------------------------------------------------------------------------
        ' Description   : Retrieve Application Service Information for the selected
        '                 domain(s)/computer(s).
        ' Parameters    : iScanOption - Option selected for scan
        '                 strDBName - SQL Server Database name in which data is to be stored.
        ' -----------------------------------------------------------------------------

        On Error Resume Next

        Dim blnHostpinging As Boolean
        Dim blnFirstTime As Boolean
        Dim iLetter As ConMGRConnectionStatus
        Dim iSessionStatus As Integer
        Dim iProgressValue As Integer
        Dim lngPingTimeout As Long
        Dim strConnectString As String
        Dim strGetSelectedHostQuery As String
        Dim strHostDB As String
        Dim strTableName As String = ""
        Dim objCN As Object = Nothing : Dim objRS As Object = Nothing : Dim objCNWriteable As Object = Nothing : Dim objRSWriteable As Object = Nothing
        Dim objchildRS As Object = Nothing
        Dim objhostCn As Object = Nothing
        Dim blnCNOpen As Boolean, blnRSOpen As Boolean
        Dim iProgressCount As Integer
        Dim lngGetComputerInfo As Integer
        Dim objServerServices As Object
        Dim objHostRS As Object
        Dim RetStatus As Boolean
        Dim strObjectDomainName As String
        Dim strObjectHostName As String
        Dim objWMIConnection As Object = Nothing
        Dim lstApplication As List(Of String)
        lstApplication = New List(Of String)
        lstApplication.Add("MSACCESS.EXE")
        lstApplication.Add("EXCEL.EXE")
        lstApplication.Add("ONENOTE.EXE")
        lstApplication.Add("OUTLOOK.EXE")
        lstApplication.Add("POWERPNT.EXE")
        lstApplication.Add("WINWORD.EXE")
        lstApplication.Add("GROOVE.EXE")
        lstApplication.Add("INFOPATH.EXE")
        lstApplication.Add("LYNC.EXE")

        iLetter = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

        ' Base filter shared by every host table: rows whose DomainName equals the quoted report
        ' domain.
        strConnectString = "DomainName = " & Quotes(mstrDomainName)
        ' The scan option picks a table under the timestamped "Inventory Summary" prefix. Option 0
        ' uses the selected or AD server table, 1 the domain summary host list and 2 the profile
        ' computer list. Any other value leaves the table name empty.
        If iScanOption = 0 Then
            If EnumMode = 0 Then
                ' Fills the selected-server table for this domain and timestamp before the query
                ' below reads it.
                Call GetSelectedComputerinDomains(mstrDomainName, strDBName, "Inventory Summary", TimeStamp, DC, Servers, Computers)
                strHostDB = strDBName
                strTableName = GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblServers"

            Else
                ' Only in schedule mode are saved connection details read from
                ' Settings\ConnectionDetails.xml under the configured data folder and AD computers
                ' collected into the table first. Interactive runs query the table as it already
                ' stands.
                If objProcessingDlg.IsScheduleMode Then
                    ReadExistingConnection(Path.Combine(RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                    CollectADComputersInDomainForSchedule(mstrDomainName, strDBName, CStr(GetSQLTablesPrefixName("Inventory Summary", TimeStamp)), DC, Servers, Computers)
                End If
                strHostDB = strDBName
                strTableName = GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblADServers"
            End If
        ElseIf iScanOption = 1 Then
            strHostDB = strDBName
            strTableName = GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanOption = 2 Then
            strHostDB = strDBName
            strTableName = GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblProfileComputerList"
            ' Option 2 narrows the filter to one scan profile, giving DomainName = quoted domain
            ' AND [Profile Name] = quoted profile.
            strConnectString = strConnectString & " AND [Profile Name] = " & Quotes(strInventoryScanProfileName)
        End If
        strGetSelectedHostQuery = "SELECT * from " & strTableName & " WHERE " & strConnectString
        blnFirstTime = True

        ' The row count under the same filter sets the progress maximum. For example, 40 matching
        ' hosts give a 40-step bar, and each processed host advances it by one.
        iProgressCount = GetRecordCount(strTableName, strDBName, "Inventory Summary", strConnectString)
        objProcessingDlg.SetMaxProgressBarValue(iProgressCount)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        objProcessingDlg.SetProgress(iProgressValue, iProgressCount)
        ' Cancel is enabled only now, after the progress bar is ready.
        objProcessingDlg.EnableCancelButton(True)

        ' BackEndDatabase 0 uses OpenConnection and OpenRecordSet with a forward-only, read-only,
        ' client-side cursor; any other value uses the Ex routines. The same value selects the
        ' matching close routines below, so opens and closes must stay paired.
        If BackEndDatabase = 0 Then
            blnCNOpen = OpenConnection(objCN, strDBName)
            blnRSOpen = OpenRecordSet(objRS, strGetSelectedHostQuery, objCN, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else
            blnCNOpen = OpenDBConnectionEx(objCN, strDBName)
            blnRSOpen = OpenRecordsetEx(objCN, objRS, strGetSelectedHostQuery)
        End If

        If blnCNOpen Then
            If blnRSOpen Then
                lngGetComputerInfo = objRS.RecordCount
                ' The loop ends at the last row or once the cancel flag is set. The flag is only
                ' checked between hosts, so a host already being processed finishes first.
                While Not mblnReportCollectionCanceled And Not objRS.EOF
                    ' GetInputState reports pending mouse or keyboard input, so DoEvents runs only
                    ' then. This lets the dialog process a cancel click without pumping messages
                    ' on every row.
                    If GetInputState() Then
                        Application.DoEvents()
                    End If
                    ' Host and domain are read from the row, so each host is scanned under the
                    ' domain stored with it rather than the report domain.
                    strObjectHostName = objRS("Host Name").Value
                    strObjectDomainName = objRS("Domain Name").Value
                    Me.objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}",
                                                                           mstrTabName, Quotes(mstrDomainName), vbCrLf, strObjectHostName))
                    ' Check whether the current host is Online or Offline
                    blnHostpinging = IsHostPinging(strObjectHostName, lngPingTimeout)
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) Then
                        Call EstablishSession(strObjectHostName, mstrUserName, mstrPassword, iSessionStatus, 0)
                    End If

                    If Not IsNothing(objWMIConnection) Then
                        objWMIConnection = Nothing
                    End If
                    ' Here the per-host collection runs on this thread, one host per iteration,
                    ' despite the routine's name.
                    GetSystemSoftwareSummaryInfoParallel(strObjectHostName, strObjectDomainName, mstrUserName, mstrPassword, strDBName)

                    ' Increment the progress bar value by 1
                    iProgressValue = iProgressValue + 1
                    objProcessingDlg.SetProgress(iProgressValue, iProgressCount)
                    objRS.MoveNext()
                End While
                ' The host recordset is closed by the routine that matches the back end that
                ' opened it.
                If BackEndDatabase = 0 Then
                    RetStatus = True
                    CloseRecordset(objRS, RetStatus) ' Closes recordset
                Else
                    CloseRecordsetEx(objRS) ' Closes recordset
                End If
            End If
            If BackEndDatabase = 0 Then
                Call CloseConnection(objCN) ' Closes connection
            Else
                CloseDBConnectionEx(objCN) ' Closes connection
            End If
        End If
        ' Releases the object references. The blocks below close whatever recordset or connection
        ' is still assigned, and under On Error Resume Next a failure in one close does not skip
        ' the rest.
        objhostCn = Nothing : objServerServices = Nothing : objHostRS = Nothing
        If Not (IsNothing(objRSWriteable)) Then
            If BackEndDatabase = 0 Then
                RetStatus = True
                CloseRecordset(objRSWriteable, RetStatus) ' Closes recordset
            Else
                CloseRecordsetEx(objRSWriteable) ' Closes recordset
            End If
        End If
        If Not (IsNothing(objRS)) Then
            If BackEndDatabase = 0 Then
                RetStatus = True
                CloseRecordset(objRS, RetStatus) ' Closes recordset
            Else
                CloseRecordsetEx(objRS) ' Closes recordset
            End If
        End If
        If Not (IsNothing(objCNWriteable)) Then
            If BackEndDatabase = 0 Then
                CloseConnection(objCNWriteable) ' Closes connection
            Else
                CloseDBConnectionEx(objCNWriteable) ' Closes connection
            End If
        End If
        If Not (IsNothing(objCN)) Then
            If BackEndDatabase = 0 Then
                CloseConnection(objCN) ' Closes connection
            Else
                CloseDBConnectionEx(objCN) ' Closes connection
            End If
        End If
        If Not IsNothing(objWMIConnection) Then
            objWMIConnection = Nothing
        End If
        objchildRS = Nothing

    End Sub

    ' Enumerating the installed application and retreive the installed information

    Private Sub GetInventorySoftwareInformation(ByVal iScanOption As Short, ByVal strDBName As String)
        ' -----------------------------------------------------------------------------
        ' Description   : Enumerating the installed application and retreive the installed information.
        ' Parameters    : iScanOption - Option selected for scan
        '                 strDBName - SQL Server Database name in which data is to be stored.
        ' -----------------------------------------------------------------------------

        Try

            ' Unlike CollectSystemSoftwareInfo, this routine scans hosts concurrently. Errors are
            ' handled by the surrounding Try, so the first exception, including one from a
            ' parallel iteration, ends the routine at that point and is logged.
            Dim blnFirstTime As Boolean
            Dim iLetter As ConMGRConnectionStatus
            Dim iProgressValue As Integer
            Dim strConnectString As String
            Dim strGetSelectedHostQuery As String
            Dim strHostDB As String
            Dim strTableName As String = ""
            Dim objCN As Object = Nothing
            Dim objRS As Object = Nothing
            Dim iProgressCount As Integer
            Dim blnCNOpen As Boolean, blnRSOpen As Boolean, blnHostCnOpen As Boolean, blnHostRs As Boolean
            Dim objCNWriteable As Object = Nothing
            Dim objRSWriteable As Object = Nothing
            Dim objHostCN As Object = Nothing
            Dim objHostRs As Object = Nothing
            Dim lstHostName As List(Of String) = New List(Of String)
            Dim RetStatus As Boolean

            iLetter = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            strConnectString = "DomainName = " & Quotes(mstrDomainName)
            ' The host table is chosen exactly as in CollectSystemSoftwareInfo; both places must
            ' change together for the scan options to stay consistent.
            If iScanOption = 0 Then
                If EnumMode = 0 Then
                    Call GetSelectedComputerinDomains(mstrDomainName, strDBName, "Inventory Summary", TimeStamp, DC, Servers, Computers)
                    strHostDB = strDBName
                    strTableName = GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblServers"

                Else
                    If objProcessingDlg.IsScheduleMode Then
                        ReadExistingConnection(Path.Combine(RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                        CollectADComputersInDomainForSchedule(mstrDomainName, strDBName, CStr(GetSQLTablesPrefixName("Inventory Summary", TimeStamp)), DC, Servers, Computers)
                    End If
                    strHostDB = strDBName
                    strTableName = GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblADServers"
                End If
            ElseIf iScanOption = 1 Then
                strHostDB = strDBName
                strTableName = GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iScanOption = 2 Then
                strHostDB = strDBName
                strTableName = GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblProfileComputerList"
                strConnectString = strConnectString & " AND [Profile Name] = " & Quotes(strInventoryScanProfileName)
            End If
            strGetSelectedHostQuery = "SELECT * from " & strTableName & " WHERE " & strConnectString
            blnFirstTime = True

            ' The progress bar is sized from the row count and shown at zero, but the parallel
            ' loop below does not update it.
            iProgressCount = GetRecordCount(strTableName, strDBName, "Inventory Summary", strConnectString)
            objProcessingDlg.SetMaxProgressBarValue(iProgressCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(iProgressValue, iProgressCount)
            objProcessingDlg.EnableCancelButton(True)

            If BackEndDatabase = 0 Then
                blnCNOpen = OpenConnection(objCN, strDBName)
                ' The WHERE 1=2 clause matches no rows, so this recordset carries only the report
                ' table's columns, opened with an optimistic lock so rows can be added.
                blnRSOpen = OpenRecordSet(objRSWriteable, "select * from " & GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblInventorySoftwareReports where 1=2", objCN, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ' Host rows are read on a second connection, separate from the one that holds the
                ' writable report recordset.
                blnHostCnOpen = OpenConnection(objHostCN, strDBName)
                blnHostRs = OpenRecordSet(objHostRs, strGetSelectedHostQuery, objHostCN, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnCNOpen = OpenDBConnectionEx(objCN, strDBName)
                blnRSOpen = OpenRecordsetEx(objCN, objRSWriteable, "select * from " & GetSQLTablesPrefixName("Inventory Summary", TimeStamp) & "tblInventorySoftwareReports where 1=2")
                blnHostCnOpen = OpenDBConnectionEx(objHostCN, strDBName)
                blnHostRs = OpenRecordsetEx(objHostCN, objHostRs, strGetSelectedHostQuery)
            End If

            If blnHostCnOpen = True Then
                If blnHostRs Then
                    Dim lstSelectedHost As List(Of String) = New List(Of String)
                    ' All host names are copied into a list before any work starts. This keeps the
                    ' forward-only recordset on this thread, so the parallel workers share no
                    ' cursor.
                    While Not objHostRs.EOF
                        lstSelectedHost.Add(objHostRs("Host Name").Value)
                        objHostRs.MoveNext()
                    End While
                    For Each eachHost In lstSelectedHost
                        lstHostName.Add(eachHost)
                    Next

                    ' Allows at most one concurrent host per logical processor, e.g. eight at a
                    ' time on an eight-processor machine. Parallel.ForEach blocks until every host
                    ' has been processed, and the cancel flag is not checked inside the loop.
                    Dim options As ParallelOptions = New ParallelOptions()
                    options.MaxDegreeOfParallelism = Environment.ProcessorCount

                    Dim result As ParallelLoopResult = Parallel.ForEach(lstHostName, options, Sub(hostName)
                                                                                                  ' Every worker passes the report's domain name
                                                                                                  ' rather than a per-row domain, and all workers read
                                                                                                  ' the shared credential fields at the same time.
                                                                                                  GetSystemSoftwareSummaryInfoParallel(hostName, mstrDomainName, mstrUserName, mstrPassword, strDBName)
                                                                                              End Sub)
                    If BackEndDatabase = 0 Then
                        RetStatus = True
                        CloseRecordset(objHostRs, RetStatus)
                    Else
                        CloseRecordsetEx(objHostRs) ' Closes recordset
                    End If
                End If
                If BackEndDatabase = 0 Then
                    Call CloseConnection(objHostCN) ' Closes connection
                Else
                    CloseDBConnectionEx(objHostCN) ' Closes connection
                End If
            End If
            ' Closes any remaining recordsets and connections through the routine that matches the
            ' active back end.
            If Not IsNothing(objRSWriteable) Then
                If BackEndDatabase = 0 Then
                    RetStatus = True
                    CloseRecordset(objRSWriteable, RetStatus)
                Else
                    CloseRecordsetEx(objRSWriteable) ' Closes recordset
                End If
            End If
            If Not IsNothing(objHostRs) Then
                If BackEndDatabase = 0 Then
                    RetStatus = True
                    CloseRecordset(objHostRs, RetStatus)
                Else
                    CloseRecordsetEx(objHostRs) ' Closes recordset
                End If
            End If
            If Not IsNothing(objCN) Then
                If BackEndDatabase = 0 Then
                    Call CloseConnection(objCN) ' Closes connection
                Else
                    CloseDBConnectionEx(objCN) ' Closes connection
                End If
            End If
            If Not IsNothing(objHostCN) Then
                If BackEndDatabase = 0 Then
                    Call CloseConnection(objHostCN) ' Closes connection
                Else
                    CloseDBConnectionEx(objHostCN) ' Closes connection
                End If
            End If

            If Not IsNothing(objCNWriteable) Then
                objCNWriteable = Nothing
            End If
            objRS = Nothing

        Catch ex As Exception
            ' For failures inside the parallel loop, Err here reflects the AggregateException that
            ' Parallel.ForEach raises to wrap the worker errors.
            WriteToLog(Err.Number, Err.Description, gcReportTitle, "GetInventorySoftwareInformation")

        End Try
    End Sub


End Class
