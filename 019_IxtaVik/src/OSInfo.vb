' Collects operating-system configuration and hot-fix details from remote Windows hosts through
' WMI and the remote registry, and appends rows to report tables. CollectData stores the report
' parameters in fields and shows a modal ProcessingDialog that receives this object. PrepareReport
' then runs the collector for the tab name, either on a BackgroundWorker or inline in schedule
' mode, and both paths close the dialog and record a completion status. GetOsInfo and GetHotFixes
' share one pattern: pick a host-list table by scan option, open an empty output recordset, then
' ping and query each host, logging per-host failures through SetErrorInfo.
Imports System.DirectoryServices
Imports System.IO
Imports Microsoft.Win32
Imports System.Management
Imports ARKWECommon

''' <summary>
''' The ProgId lets COM clients create this collector by the name OSInfo_NET.OSInfo. The public
''' write-only properties below are how such a client passes credentials and targets before calling
''' CollectData.
''' </summary>
<System.Runtime.InteropServices.ProgId("OSInfo_NET.OSInfo")> _
Public Class OSInfo
    Inherits SELLETOCommon.DataCollectionBase
    ''' <summary>
    ''' Module label passed to WriteToLog by CollectData and PrepareReport. The collection methods
    ''' pass the literal "OSInfo" instead, so changing this constant does not rename their log
    ''' entries.
    ''' </summary>
    Const lStrModule As String = "OSInfo"

    ''' <summary>
    ''' Created fresh in each CollectData call and read by every later step for progress,
    ''' description text, schedule mode and the cancel flag. PrepareReport and the collectors must
    ''' therefore only run after CollectData has assigned it. WithEvents lets the cancel event
    ''' handler below set mblnReportCollectionCanceled.
    ''' </summary>
    Dim WithEvents objProcessingDlg As ProcessingDialog
    ''' <summary>
    ''' Profile name kept from CollectData. It is only used when the scan option is 2, where it
    ''' narrows the host list to rows whose [Profile Name] matches.
    ''' </summary>
    Dim lstrScanProfileName As String
    ''' <summary>
    ''' Connection manager set through ConnectionMGRObject and used by GetEnvironmentInfo to connect
    ''' and, on late binding, to look up stored credentials. GetOsInfo and GetHotFixes declare a
    ''' local of the same name, so their database connections never touch this field.
    ''' </summary>
    Dim objConnectionMGR As Object
    ''' <summary>
    ''' Instance worker whose RunWorkerCompleted is bound through Handles. GetOsInfo and GetHotFixes
    ''' set its progress and cancellation flags when not in schedule mode, while PrepareReport
    ''' starts the separate worker reached through ProcessingDialog.mBackGroundWorker.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Chooses how scan option 0 gathers hosts in both collectors. A value of 0 lists selected
    ''' computers into tblServers; any other value reads the saved connection settings and collects
    ''' directory computers into tblADServers.
    ''' </summary>
    Property EnumMode As Int32
    ''' <summary>
    ''' DC, Servers and Computers are passed unchanged to both host-listing calls for scan option 0
    ''' and have no other use in this class.
    ''' </summary>
    Property DC As Boolean
    Property Servers As Boolean
    Property Computers As Boolean
    ''' <summary>
    ''' Compared with "N" in CollectData. Exactly "N" puts the dialog into schedule mode; any other
    ''' value, including an unset one, leaves it interactive.
    ''' </summary>
    Private Property IsInteractive As String


    ''' <summary>
    ''' Write-only, so callers can inject the connection manager without reading it back. It must be
    ''' set before GetEnvironmentInfo runs, because that method calls members on the stored object.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            Me.objConnectionMGR = Value
        End Set
    End Property


    ''' <summary>
    ''' The setter writes both the instance field and the module-wide gstrAppPath, so the last
    ''' collector to set it decides the global value. The getter returns only the instance field.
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
    ''' Used only in the final SetReportCollectionStatus calls and in
    ''' GetPageFileInformationFromRegistry. The collection loops take host names from the host-list
    ''' rows instead.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property

    ''' <summary>
    ''' Credentials set here and in ConnectAsUser are passed to every WMI open, page-file, time-zone
    ''' and registry call. GetEnvironmentInfo may overwrite both with values taken from the
    ''' connection manager.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Filters every host-list query and appears in the progress text and the final status record.
    ''' Each stored row uses the DomainName column of its host row instead.
    ''' </summary>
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
    ''' Joins the application path and a file name, adding a backslash only when the path lacks one.
    ''' "C:\App" with "x.log" gives "C:\App\x.log", and "C:\App\" gives the same. An empty path
    ''' yields "\x.log", since Right of an empty string is not a backslash.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        CurrentPath = mstrAppPath & IIf(Not (Right(mstrAppPath, 1) = "\"), "\", "") & strFileName
    End Function

    ''' <summary>
    ''' Copies the report parameters into fields, then blocks in the modal dialog until it is
    ''' closed. The dialog receives this object as its DataCollectorObject. Any error is logged
    ''' under CollectData rather than raised to the caller.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, _
                           ByVal strResourceName As String, _
                           ByVal strTabName As String, _
                           ByVal strDatabaseName As String, _
                           ByVal iScanOption As Int16, _
                           ByVal blnRefreshData As Boolean, _
                           ByVal lngWndHandle As Int32, _
                           Optional ByVal strScanProfileName As String = "")

        On Error GoTo errHandler

            ' These fields must be set before the dialog opens. PrepareReport and the worker pick
            ' the collector and its arguments from them rather than from parameters.
            mstrReportID = strReportID
            mClientWndHandle = lngWndHandle
            miScanOption = iScanOption
            mstrReportDBName = strDatabaseName
            mstrResourceName = strResourceName
            mstrTabName = strTabName
            lstrScanProfileName = strScanProfileName

            objProcessingDlg = New ProcessingDialog
            Dim objProgressDialog As New ProgressDialog
            objProcessingDlg.ProgressDialog = objProgressDialog
            objProcessingDlg.DataCollectorObject = Me
            ' The IIf yields True only for exactly "N". Schedule mode later decides whether
            ' collection runs on the worker or inline.
            objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
            objProcessingDlg.ShowCancelButton(True)
            ' The cancel button is shown but disabled here. The collectors enable it only once the
            ' host list has been counted and the progress bar sized.
            objProcessingDlg.CancelButtonEnabled = False
            objProcessingDlg.ShowDialog()
            ' ShowDialog returns only after the dialog closes, which RunWorkerCompleted or the
            ' schedule branch of PrepareReport brings about. Disposing the progress dialog here
            ' therefore happens after collection ends.
            objProgressDialog.Dispose()

        Exit Sub
errHandler:
        WriteToLog(Err.Number, Err.Description, lStrModule, "CollectData")
    End Sub

    ''' <summary>
    ''' Starts the collection chosen by the tab name. Interactively it runs on a BackgroundWorker so
    ''' the dialog stays responsive, and completion is handled in RunWorkerCompleted. In schedule
    ''' mode it runs on the calling thread and records the status itself. Only the tabs "Operating
    ''' System Configuration" and "Hot Fixes" collect anything; other tab names collect nothing but
    ''' still end with a status record.
    ''' </summary>
    Public Sub PrepareReport()
        Try
            Dim lstrReportCollectionDate As String = String.Empty
            Dim strReportCollectionStatus As String

            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.SetReportDescription("Preparing to collect report...")
            Cursor.Current = Cursors.Default
            If Not objProcessingDlg.IsScheduleMode Then
                Dim objProgressDialog As ProgressDialog
                ' A new worker is created for each run, and both handlers are attached before
                ' RunWorkerAsync. This guarantees the completion handler is in place however
                ' quickly the work finishes.
                ProcessingDialog.mBackGroundWorker = New System.ComponentModel.BackgroundWorker
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf mBackGroundWorker_DoWork
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf mBackGroundWorker_RunWorkerCompleted
                ProcessingDialog.mBackGroundWorker.RunWorkerAsync()
                objProgressDialog = New ProgressDialog
                If objProgressDialog.InvokeRequired Then
                    objProgressDialog.Invoke(New MethodInvoker(Sub() objProgressDialog = New ProgressDialog))
                Else
                    objProgressDialog = New ProgressDialog
                End If
            Else
                Select Case mstrTabName
                    Case "Operating System Configuration"
                        Call GetOsInfo(miScanOption, mstrReportDBName)

                    Case "Hot Fixes"
                        Call GetHotFixes(miScanOption, mstrReportDBName)
                End Select
                ' The dialog is closed before the status is computed. The status logic matches
                ' RunWorkerCompleted, so both paths record the same outcome.
                objProcessingDlg.CloseDialog()
                If Not mblnReportCollectionCanceled Then
                    mblnReportCollectionComplete = True
                End If
                ' Status is "D" when the run finished without cancellation and "C" otherwise. The
                ' completion flag is only set True when mblnReportCollectionCanceled is still
                ' False.
                strReportCollectionStatus = "D"
                If Not mblnReportCollectionComplete Then
                    strReportCollectionStatus = "C"
                End If

                ' The timestamp text has a two-digit day, abbreviated month name and four-digit
                ' year, then a 12-hour time with seconds and the AM/PM designator.
                lstrReportCollectionDate = Format(System.DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")

                SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionStatus, "OSInfos", TimeStamp, lstrReportCollectionDate)
            End If
        Catch ex As Exception
            ' Exceptions are logged, not rethrown, and the cursor is still switched to the wait
            ' cursor afterwards.
            WriteToLog(Err.Number, ex.Message, lStrModule, "PrepareReport")
        End Try
        ' Runs after both branches and after a caught exception, so PrepareReport always returns
        ' with the wait cursor set.
        Cursor.Current = Cursors.WaitCursor
    End Sub

    ''' <summary>
    ''' Raised by the dialog's cancel action. The flag it sets stops the host loop at its next
    ''' check, but the current host's WMI work finishes first.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Writes one tblOperatingSystemConfiguration row per page-file location for each
    ''' Win32_OperatingSystem instance on every reachable host. Under On Error Resume Next a failing
    ''' statement just continues to the next one, which is why each property read clears Err first
    ''' and checks it afterwards, logging a field-specific label. Host failures (no ping, failed WMI
    ''' open, empty result) become SetErrorInfo records, so one bad host does not stop the scan.
    ''' </summary>
    Private Sub GetOsInfo(ByVal iScanOption As Short, ByVal strDBName As String)
        On Error Resume Next
        Dim objWMIService As Object
        Dim objConnectionMGR As Object
        Dim rsTemp As Object
        Dim rsServersResults As Object
        Dim rsOsInfo As Object
        Dim lngRegistryConnection As Integer
        Dim strComputerSQL As String
        Dim strServersResultsQuery As String
        Dim strRegistrySQL As String
        Dim blnConnectionYN As Boolean
        Dim blnConnectionResultsYN As Boolean
        Dim blnOsInfoConnectionYN As Boolean
        Dim blnOsInfoConnectionResultsYN As Boolean
        Dim strDomainName As String
        Dim strHostName As String
        Dim strBuildNumber As String
        Dim strCSDVersion As String
        Dim strCurrentTimeZone As String
        Dim objPageInfo() As String
        Dim strPageFolder1 As String
        Dim strSerialNumber As String
        Dim strTotalVirtualMemory As String
        Dim strVersion As String
        Dim lngTotalVirtualMemory As Double
        Dim dtInstallDate As Date
        Dim strCurrentBuildNumber As String
        Dim lngCount As Short
        Dim lngMaxPageArray As Short
        Dim lngMaxPageIndex As Short
        Dim lngMaxArray As Integer
        Dim strOsCaption As String
        Dim oCols As Object
        Dim objOperatingObject As Object
        Dim strFilterBy As String
        Dim objResults As Object
        Dim lngPingTime As Long
        Dim blnIsHostReady As Boolean
        Dim vNull As Object
        Dim lngConnectionStatus As ConMGRConnectionStatus
        objWMIService = Nothing
        objConnectionMGR = Nothing
        rsTemp = Nothing
        rsServersResults = Nothing
        rsOsInfo = Nothing
        strComputerSQL = ""
        strCurrentBuildNumber = ""
        objPageInfo = Nothing
        objResults = Nothing
        vNull = Nothing
        blnOsInfoConnectionYN = False
        blnOsInfoConnectionResultsYN = False
        blnConnectionYN = False
        blnConnectionResultsYN = False
        lngConnectionStatus = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        ' Base filter; scan option 2 appends the profile test. The same filter drives both
        ' GetRecordCount and the host-list query, so the progress maximum matches the rows walked.
        strFilterBy = "DomainName = " & Quotes(mstrDomainName)
        If Not objProcessingDlg.IsScheduleMode Then
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
        End If
        ' The scan option selects the host list. Option 0 first fills a list table for the domain
        ' and then reads it; option 1 reads the domain summary list; option 2 reads the profile
        ' list. Options 1 and 2 rely on those tables already holding rows for this domain.
        If iScanOption = 0 Then
            If EnumMode = 0 Then
                Call GetSelectedComputerinDomains(mstrDomainName, strDBName, "OSInfos", TimeStamp, DC, Servers, Computers)
                strServersResultsQuery = strDBName
                strComputerSQL = GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblServers"
            Else
                ' Connection settings are loaded from Settings\ConnectionDetails.xml under the
                ' configured data folder before the directory computers are collected into the
                ' prefixed tblADServers table.
                ReadExistingConnection(Path.Combine(SELLETOCommon.mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strDBName, GetSQLTablesPrefixName("OSInfos", TimeStamp), DC, Servers, Computers)
                strServersResultsQuery = strDBName
                strComputerSQL = GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblADServers"
            End If
        ElseIf iScanOption = 1 Then
            strServersResultsQuery = strDBName
            strComputerSQL = GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanOption = 2 Then
            strServersResultsQuery = strDBName
            strComputerSQL = GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblProfileComputerList"
            strFilterBy = strFilterBy & " AND [Profile Name] = " & Quotes(lstrScanProfileName)
        End If
        ' All columns are selected, but the loop only reads Host Name and DomainName from each
        ' row.
        strRegistrySQL = "SELECT * from " & strComputerSQL & " WHERE " & strFilterBy
        blnConnectionYN = True

        ' The count sizes the progress bar. The loop advances progress by one per host row,
        ' including unreachable hosts, so the bar reaches the count when the list is exhausted.
        lngMaxArray = GetRecordCount(strComputerSQL, strDBName, "OSInfos", strFilterBy)
        Call objProcessingDlg.SetMaxProgressBarValue(lngMaxArray)

        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        Call objProcessingDlg.SetProgress(lngRegistryConnection, lngMaxArray)
        ' Cancel is enabled only now, once the host list exists and the bar is sized.
        Call objProcessingDlg.EnableCancelButton(True)
        ' The backend test picks OpenConnection/OpenRecordSet with ADO cursor and lock enums for
        ' Backend.Database, and the Ex helpers otherwise. Every later close must use the matching
        ' family, which is why each close repeats this test.
        If ADConnectionManager.BackEndDatabase = Backend.Database Then
            blnOsInfoConnectionYN = OpenConnection(rsTemp, strDBName)
            ' "where 1=2" returns no rows, giving an empty recordset that carries the table's
            ' columns so AddNew and Update can append rows. The output uses optimistic locking
            ' because it is written; the host list is opened read-only.
            blnOsInfoConnectionResultsYN = OpenRecordSet(rsOsInfo, "select * from " & GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblOperatingSystemConfiguration where 1=2", rsTemp, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            blnConnectionYN = OpenConnection(objConnectionMGR, strDBName)
            blnConnectionResultsYN = OpenRecordSet(rsServersResults, strRegistrySQL, objConnectionMGR, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else
            blnOsInfoConnectionYN = OpenDBConnectionEx(rsTemp, strDBName)
            blnOsInfoConnectionResultsYN = OpenRecordsetEx(rsTemp, rsOsInfo, "select * from " & GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblOperatingSystemConfiguration where 1=2")
            blnConnectionYN = OpenDBConnectionEx(objConnectionMGR, strDBName)
            blnConnectionResultsYN = OpenRecordsetEx(objConnectionMGR, rsServersResults, strRegistrySQL)
        End If

        ' The loop runs only when all four opens succeeded. Each nesting level closes what its own
        ' open created on the way out. The block after these Ifs releases anything still held when
        ' an earlier level failed.
        If blnOsInfoConnectionYN Then
            If blnOsInfoConnectionResultsYN Then
                If blnConnectionYN Then
                    If blnConnectionResultsYN Then
                        ' The loop stops on cancel or at the end of the host list. MoveNext at the
                        ' bottom runs for every host, including failed ones, so a failure never
                        ' repeats a row.
                        Do While Not mblnReportCollectionCanceled And Not rsServersResults.EOF

                            ' GetInputState reports pending keyboard or mouse input for the
                            ' thread. Pumping messages only then keeps the dialog responsive when
                            ' this runs on the UI thread in schedule mode, without calling
                            ' DoEvents for every host.
                            If GetInputState() <> 0 Then Application.DoEvents()

                            ' Host and domain come from the list row rather than from fields. Each
                            ' stored row therefore carries the row's own domain value.
                            strHostName = rsServersResults("Host Name").value
                            strDomainName = rsServersResults("DomainName").value
                            Call objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))
                            ' IsHostPinging also returns a time value, which is stored as the
                            ' error code when the host is unreachable.
                            blnIsHostReady = IsHostPinging(strHostName, lngPingTime)

                            If blnIsHostReady Then
                                ' The helpers report failures by filling this array with a code at
                                ' index 0 and a message at index 1. Clearing it before each open
                                ' keeps a stale array from being recorded against the wrong host.
                                If Not IsNothing(objResults) Then objResults = Nothing
                                If WMIOpenObjectEx(strHostName, "root\cimv2", mstrUserName, mstrPassword, objWMIService, objResults) Then

                                    ' Each instance returned by this query is handled by the loop
                                    ' below, which writes its own set of rows.
                                    oCols = objWMIService.ExecQuery("SELECT * FROM Win32_OperatingSystem")

                                    If Not oCols Is Nothing Then

                                        If oCols.Count > 0 Then
                                            For Each objOperatingObject In oCols
                                                ' The dialog's flag is re-read for each WMI instance
                                                ' and before each slow helper call, so a cancel
                                                ' takes effect within a host rather than only
                                                ' between hosts.
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                If Not mblnReportCollectionCanceled Then
                                                    ' Each value is reset to Nothing before reading, so
                                                    ' a property that is DBNull or fails on this host
                                                    ' does not carry over the previous host's value and
                                                    ' is written as null.
                                                    strCurrentBuildNumber = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(objOperatingObject.BuildNumber) Then
                                                        strCurrentBuildNumber = objOperatingObject.BuildNumber
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        WriteToLog(Err.Number, Err.Description, "OSInfo", "GetOSInfo-Build Number")
                                                    End If
                                                    strBuildNumber = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(objOperatingObject.BuildType) Then
                                                        strBuildNumber = objOperatingObject.BuildType
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        WriteToLog(Err.Number, Err.Description, "OSInfo", "GetOSInfo-Build Type")
                                                    End If
                                                    strOsCaption = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(objOperatingObject.Caption) Then

                                                        strOsCaption = objOperatingObject.Caption
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        WriteToLog(Err.Number, Err.Description, "OSInfo", "GetOSInfo-Operating System")
                                                    End If
                                                    strVersion = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(objOperatingObject.Version) Then
                                                        strVersion = objOperatingObject.Version
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        WriteToLog(Err.Number, Err.Description, "OSInfo", "GetOSInfo-Version")
                                                    End If
                                                    strSerialNumber = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(objOperatingObject.SerialNumber) Then
                                                        strSerialNumber = objOperatingObject.SerialNumber
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        WriteToLog(Err.Number, Err.Description, "OSInfo", "GetOSInfo-Product ID")
                                                    End If
                                                    strTotalVirtualMemory = Nothing
                                                    ' -1 marks "not read", and the string stays Nothing
                                                    ' when the property is DBNull, giving a null column.
                                                    ' The division turns kilobytes into megabytes:
                                                    ' 1500000 / 1024 = 1464.84375, which is rounded to
                                                    ' 1464.84 and stored as text.
                                                    lngTotalVirtualMemory = -1
                                                    Err.Clear()
                                                    If Not IsDBNull(objOperatingObject.TotalVirtualMemorySize) Then
                                                        lngTotalVirtualMemory = objOperatingObject.TotalVirtualMemorySize / 1024
                                                        strTotalVirtualMemory = Math.Round(lngTotalVirtualMemory, 2)
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        WriteToLog(Err.Number, Err.Description, "OSInfo", "GetOSInfo-Total Virtual Memory")
                                                    End If
                                                    ' 1/1/1601 serves as a "no date" marker. It stays
                                                    ' when InstallDate is DBNull or its conversion
                                                    ' fails, and the row-writing step skips the
                                                    ' Installed Date column while it still holds this
                                                    ' value.
                                                    dtInstallDate = #1/1/1601#
                                                    Err.Clear()
                                                    If Not IsDBNull(objOperatingObject.InstallDate) Then
                                                        dtInstallDate = WMIDateToString(objOperatingObject.InstallDate)
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        WriteToLog(Err.Number, Err.Description, "OSInfo", "GetOSInfo-Installed Date")
                                                    End If

                                                    strCSDVersion = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(objOperatingObject.CSDVersion) Then
                                                        strCSDVersion = objOperatingObject.CSDVersion
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        WriteToLog(Err.Number, Err.Description, "OSInfo", "GetOSInfo-Service Pack")
                                                    End If
                                                    strCurrentTimeZone = Nothing
                                                    Err.Clear()

                                                    mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                    ' A time-zone failure is recorded as an error row
                                                    ' for this host but does not stop the OS row;
                                                    ' strCurrentTimeZone then stays Nothing. The cancel
                                                    ' flag is passed in so the helper can see it.
                                                    If Not GetTimeZoneInfo(strHostName, mstrUserName, mstrPassword, strCurrentTimeZone, objResults, mblnReportCollectionCanceled) Then

                                                        If Not IsNothing(objResults) Then
                                                            SetErrorInfo(strDBName, strHostName, mstrTabName, "Time Zone Information", objResults(0), objResults(1), "OSInfo", "GetOSInfo", "OSInfos", TimeStamp)
                                                            objResults = Nothing
                                                        End If
                                                    End If
                                                    If Not IsNothing(objPageInfo) Then
                                                        objPageInfo = Nothing
                                                    End If
                                                    Err.Clear()
                                                    mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                    ' GetPageFileLocations is tried first. The fallback
                                                    ' for other platforms is tried only when it fails
                                                    ' and supplies an error array, and only the
                                                    ' fallback's error is recorded. On success
                                                    ' objPageInfo holds the locations and
                                                    ' lngMaxPageIndex the highest index.
                                                    If Not GetPageFileLocations(strHostName, mstrUserName, mstrPassword, objPageInfo, lngMaxPageIndex, objResults, mblnReportCollectionCanceled) Then

                                                        If Not IsNothing(objResults) Then
                                                            objResults = Nothing
                                                            If Not GetPageFileLocations_ForOtherPlatforms(strHostName, mstrUserName, mstrPassword, objPageInfo, lngMaxPageIndex, objResults, mblnReportCollectionCanceled) Then
                                                                If Not IsNothing(objResults) Then
                                                                    SetErrorInfo(strDBName, strHostName, mstrTabName, "Page File Information", objResults(0), objResults(1), "OSInfo", "GetOsInfo", "OSInfos", TimeStamp)
                                                                    objResults = Nothing
                                                                End If
                                                            End If
                                                        End If

                                                    End If
                                                    Err.Clear()
                                                    ' A negative index becomes 0, so every host still
                                                    ' gets at least one row. For example,
                                                    ' lngMaxPageIndex 1 gives two rows with the same OS
                                                    ' values and different page-file paths, while -1
                                                    ' gives one row.
                                                    If lngMaxPageIndex >= 0 Then
                                                        lngMaxPageArray = lngMaxPageIndex
                                                    Else
                                                        lngMaxPageArray = 0
                                                    End If
                                                    For lngCount = 0 To lngMaxPageArray
                                                        mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                        If Not mblnReportCollectionCanceled Then
                                                            Err.Clear()
                                                            ' Indexes past the array's upper bound write a null
                                                            ' page-file location.
                                                            If lngCount > UBound(objPageInfo) Then
                                                                strPageFolder1 = Nothing
                                                            Else
                                                                strPageFolder1 = objPageInfo(lngCount)
                                                            End If
                                                            ' Each row repeats all the OS columns, so the table
                                                            ' holds one row per page-file location rather than
                                                            ' one per host.
                                                            rsOsInfo.AddNew()
                                                            rsOsInfo("DomainName") = strDomainName
                                                            rsOsInfo("Host Name") = strHostName
                                                            rsOsInfo("Build Number") = strCurrentBuildNumber
                                                            rsOsInfo("Build Type") = strBuildNumber
                                                            rsOsInfo("Version") = strVersion
                                                            rsOsInfo("Product ID") = strSerialNumber
                                                            rsOsInfo("Time Zone") = strCurrentTimeZone
                                                            rsOsInfo("Page File Location(s)") = strPageFolder1
                                                            ' Installed Date is left unset while it still holds
                                                            ' the marker, so the column keeps its default value.
                                                            If dtInstallDate <> #1/1/1601# Then
                                                                rsOsInfo("Installed Date") = dtInstallDate
                                                            End If
                                                            rsOsInfo("Service Pack") = strCSDVersion
                                                            rsOsInfo("Operating System") = strOsCaption
                                                            rsOsInfo("Total Virtual Memory (MB)") = strTotalVirtualMemory
                                                            ' Err is cleared right before Update, so only an
                                                            ' Update failure triggers the log and CancelUpdate.
                                                            ' CancelUpdate discards the pending new row so the
                                                            ' next AddNew starts clean.
                                                            Err.Clear()

                                                            rsOsInfo.Update()
                                                            If Err.Number <> 0 Then
                                                                WriteToLog(Err.Number, Err.Description, "OSInfo", "GetOSInfo")
                                                                rsOsInfo.CancelUpdate()
                                                            End If
                                                        Else
                                                            Exit For
                                                        End If
                                                    Next lngCount
                                                Else
                                                    Exit For
                                                End If

                                            Next objOperatingObject
                                        Else
                                            ' An empty Win32_OperatingSystem result is recorded
                                            ' with code -1. A collection of Nothing falls through
                                            ' without any record.
                                            SetErrorInfo(strDBName, strHostName, mstrTabName, "OS Information", -1, "No Operating System information available or WMI returned an error.", "OSInfo", "GetOSInfo", "OSInfos", TimeStamp)
                                        End If
                                    End If
                                Else
                                    If Not IsNothing(objResults) Then
                                        ' The WMI open failed. An error row is written only when
                                        ' the helper supplied an error array; a False result
                                        ' without one records nothing for this host.
                                        SetErrorInfo(strDBName, strHostName, mstrTabName, "Connect to computer", objResults(0), objResults(1), "OSInfo", "GetOSInfo", "OSInfos", TimeStamp)
                                        objResults = Nothing
                                    End If
                                End If
                            Else
                                ' Unreachable host: the ping time value is passed as the error
                                ' code.
                                SetErrorInfo(strDBName, strHostName, mstrTabName, "Connect to computer", lngPingTime, "Unable to bind to computer", "OSInfo", "GetOSInfo", "OSInfos", TimeStamp)
                            End If
                            ' Progress advances for every host row, whatever the outcome.
                            lngRegistryConnection = lngRegistryConnection + 1
                            Call objProcessingDlg.SetProgress(lngRegistryConnection, lngMaxArray)
                            rsServersResults.MoveNext()

                        Loop

                        If ADConnectionManager.BackEndDatabase = Backend.Database Then
                            Call CloseRecordSet(rsServersResults, True)
                        Else
                            Call CloseRecordsetEx(rsServersResults)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = Backend.Database Then
                        Call CloseConnection(objConnectionMGR)
                    Else

                        Call CloseDBConnectionEx(objConnectionMGR)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = Backend.Database Then
                    Call CloseRecordSet(rsOsInfo, True)
                Else
                    Call CloseRecordsetEx(rsOsInfo)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = Backend.Database Then
                Call CloseConnection(rsTemp)
            Else

                Call CloseDBConnectionEx(rsTemp)
            End If
        End If

        ' This cleanup runs whether or not the loop ran. Recordsets and connections still
        ' non-Nothing are passed to the matching close helpers, including any left open when a
        ' later open in the chain failed.
        objWMIService = Nothing

        objOperatingObject = Nothing
        oCols = Nothing
        If Not (rsOsInfo Is Nothing) Then
            If ADConnectionManager.BackEndDatabase = Backend.Database Then
                Call CloseRecordSet(rsOsInfo, True)
            Else
                Call CloseRecordsetEx(rsOsInfo)
            End If
        End If
        If Not (rsServersResults Is Nothing) Then
            If ADConnectionManager.BackEndDatabase = Backend.Database Then
                Call CloseRecordSet(rsServersResults, True)
            Else
                Call CloseRecordsetEx(rsServersResults)
            End If
        End If
        If Not (rsTemp Is Nothing) Then
            If ADConnectionManager.BackEndDatabase = Backend.Database Then
                Call CloseConnection(rsTemp)
            Else

                Call CloseDBConnectionEx(rsTemp)
            End If
        End If

        If Not (objConnectionMGR Is Nothing) Then
            If ADConnectionManager.BackEndDatabase = Backend.Database Then
                Call CloseConnection(objConnectionMGR)
            Else

                Call CloseDBConnectionEx(objConnectionMGR)
            End If
        End If
        If Not IsNothing(objResults) Then
            objResults = Nothing
        End If

        If Not IsNothing(objPageInfo) Then
            objPageInfo = Nothing
        End If
        vNull = Nothing
    End Sub

    ''' <summary>
    ''' Uses the same host walk as GetOsInfo, but queries Win32_QuickFixEngineering and writes one
    ''' tblHotFixes row per entry. Entries with an empty ID or the ID "File 1" are skipped. When WMI
    ''' gives no install date, it tries to read one from the remote registry under a path built from
    ''' the OS caption, service pack and entry ID.
    ''' </summary>
    Private Sub GetHotFixes(ByVal iScanOption As Short, ByVal strDBName As String)
        On Error Resume Next
        Dim objWMIService As Object
        Dim objConnectionMGR As Object
        Dim rsTemp As Object
        Dim rsServersResults As Object
        Dim rsHotFixInfo As Object
        Dim lngRegistryConnection As Integer
        Dim strComputerSQL As String
        Dim strServersResultsQuery As String
        Dim strRegistrySQL As String
        Dim blnConnectionYN As Boolean
        Dim blnConnectionResultsYN As Boolean
        Dim blnHotFixInfoConnectionYN As Boolean
        Dim blnHotFixInfoConnectionResultsYN As Boolean
        Dim strDomainName As String
        Dim strHostName As String
        Dim strHotFixID As String
        Dim strHotFixName As String
        Dim strDescription As String
        Dim strFixComments As String
        Dim dtInstalledDate As Date
        Dim strInstalledBy As String
        Dim strLocalKey As String
        Dim strHotFixKey As String
        Dim strServicePack As String
        Dim strOsCaption As String
        Dim strInfoQueryResult As String
        Dim strFilterBy As String
        Dim oCols As Object
        Dim objHotFix As Object
        Dim objHotFixResults As Object
        Dim vNull As Object
        Dim lngMaxArray As Integer
        Dim lngPingTime As Long
        Dim blnIsHostReady As Boolean
        Dim lngConnectionStatus As ConMGRConnectionStatus
        objWMIService = Nothing
        objConnectionMGR = Nothing
        rsTemp = Nothing
        rsServersResults = Nothing
        rsHotFixInfo = Nothing
        strComputerSQL = ""
        objHotFixResults = Nothing
        strHotFixName = ""
        strInfoQueryResult = ""
        strOsCaption = ""
        strServicePack = ""
        strHotFixKey = ""
        strLocalKey = ""
        strFixComments = ""
        vNull = Nothing
        blnHotFixInfoConnectionYN = False
        blnHotFixInfoConnectionResultsYN = False
        blnConnectionYN = False
        blnConnectionResultsYN = False
        lngConnectionStatus = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        ' The filter and the host-list choice below match GetOsInfo, so both tabs read the same
        ' prefixed list tables.
        strFilterBy = "DomainName = " & Quotes(mstrDomainName)
        If Not objProcessingDlg.IsScheduleMode Then
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
        End If
        If iScanOption = 0 Then
            If EnumMode = 0 Then
                Call GetSelectedComputerinDomains(mstrDomainName, strDBName, "OSInfos", TimeStamp, DC, Servers, Computers)
                strServersResultsQuery = strDBName
                strComputerSQL = GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblServers"
            Else
                ReadExistingConnection(Path.Combine(SELLETOCommon.mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strDBName, GetSQLTablesPrefixName("OSInfos", TimeStamp), DC, Servers, Computers)
                strServersResultsQuery = strDBName
                strComputerSQL = GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblADServers"
            End If
        ElseIf iScanOption = 1 Then
            strServersResultsQuery = strDBName
            strComputerSQL = GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanOption = 2 Then
            strServersResultsQuery = strDBName
            strComputerSQL = GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblProfileComputerList"
            strFilterBy = strFilterBy & " AND [Profile Name] = " & Quotes(lstrScanProfileName)
        End If
        strRegistrySQL = "SELECT * from " & strComputerSQL & " WHERE " & strFilterBy
        blnConnectionYN = True
        lngMaxArray = GetRecordCount(strComputerSQL, strDBName, "OSInfos", strFilterBy)
        Call objProcessingDlg.SetMaxProgressBarValue(lngMaxArray)


        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        Call objProcessingDlg.SetProgress(lngRegistryConnection, lngMaxArray)


        Call objProcessingDlg.EnableCancelButton(True)


        If ADConnectionManager.BackEndDatabase = Backend.Database Then
            blnHotFixInfoConnectionYN = OpenConnection(rsTemp, strDBName)
            blnHotFixInfoConnectionResultsYN = OpenRecordSet(rsHotFixInfo, "select * from " & GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblHotFixes where 1=2", rsTemp, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            blnConnectionYN = OpenConnection(objConnectionMGR, strDBName)

            blnConnectionResultsYN = OpenRecordSet(rsServersResults, strRegistrySQL, objConnectionMGR, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else
            blnHotFixInfoConnectionYN = OpenDBConnectionEx(rsTemp, strDBName)
            blnHotFixInfoConnectionResultsYN = OpenRecordsetEx(rsTemp, rsHotFixInfo, "select * from " & GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblHotFixes where 1=2")

            blnConnectionYN = OpenDBConnectionEx(objConnectionMGR, strDBName)
            blnConnectionResultsYN = OpenRecordsetEx(objConnectionMGR, rsServersResults, strRegistrySQL)
        End If
        If blnHotFixInfoConnectionYN Then
            If blnHotFixInfoConnectionResultsYN Then
                If blnConnectionYN Then
                    If blnConnectionResultsYN Then
                        Do While Not mblnReportCollectionCanceled And Not rsServersResults.EOF

                            If GetInputState() <> 0 Then Application.DoEvents()
                            strHostName = rsServersResults("Host Name").value
                            strDomainName = rsServersResults("DomainName").value

                            Call objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))
                            blnIsHostReady = IsHostPinging(strHostName, lngPingTime)

                            If blnIsHostReady Then
                                ' The error array is cleared for each host. The helpers fill index
                                ' 0 with a code and index 1 with a message on failure, and it is
                                ' reused for the registry fallback further down.
                                If Not IsNothing(objHotFixResults) Then objHotFixResults = Nothing

                                If WMIOpenObjectEx(strHostName, "root\cimv2", mstrUserName, mstrPassword, objWMIService, objHotFixResults) Then

                                    oCols = objWMIService.ExecQuery("SELECT * FROM Win32_QuickFixEngineering")
                                    If Not oCols Is Nothing Then
                                        If oCols.Count > 0 Then

                                            For Each objHotFix In oCols
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled

                                                If Not mblnReportCollectionCanceled Then
                                                    strHotFixID = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(objHotFix.HotFixID) Then
                                                        strHotFixID = objHotFix.HotFixID
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        WriteToLog(Err.Number, Err.Description, "OSInfo", "GetHotFixes-Hot Fix ID")

                                                    End If
                                                    ' Entries with an empty ID or the ID "File 1" write
                                                    ' nothing and log nothing.
                                                    If Not ISEmpty(strHotFixID) And Not strHotFixID = "File 1" Then
                                                        strInstalledBy = Nothing
                                                        Err.Clear()
                                                        If Not IsDBNull(objHotFix.InstalledBy) Then
                                                            strInstalledBy = objHotFix.InstalledBy
                                                        End If
                                                        If Err.Number <> 0 Then
                                                            WriteToLog(Err.Number, Err.Description, "OSInfo", "GetHotFixes-Installed By")

                                                        End If
                                                        strHotFixName = Nothing
                                                        Err.Clear()
                                                        If Not IsDBNull(objHotFix.Name) Then
                                                            strHotFixName = objHotFix.Name
                                                        End If
                                                        If Err.Number <> 0 Then
                                                            WriteToLog(Err.Number, Err.Description, "OSInfo", "GetHotFixes-Hot Fix Name")

                                                        End If
                                                        strDescription = Nothing
                                                        Err.Clear()
                                                        If Not IsDBNull(objHotFix.DESCRIPTION) Then
                                                            strDescription = objHotFix.DESCRIPTION
                                                        End If
                                                        If Err.Number <> 0 Then
                                                            WriteToLog(Err.Number, Err.Description, "OSInfo", "GetHotFixes-Description")

                                                        End If


                                                        strFixComments = Nothing
                                                        If Not IsDBNull(objHotFix.FixComments) Then
                                                            strFixComments = objHotFix.FixComments
                                                        End If
                                                        If Err.Number <> 0 Then
                                                            WriteToLog(Err.Number, Err.Description, "OSInfo", "GetHotFixes-Description")

                                                        End If
                                                        strServicePack = Nothing
                                                        ' The same marker date as in GetOsInfo. Here it also
                                                        ' decides whether the registry fallback below runs.
                                                        dtInstalledDate = #1/1/1601#
                                                        Err.Clear()
                                                        If Not IsDBNull(objHotFix.InstallDate) Then
                                                            dtInstalledDate = WMIDateToString(objHotFix.InstallDate)
                                                        End If
                                                        If Err.Number <> 0 Then
                                                            WriteToLog(Err.Number, Err.Description, "OSInfo", "GetHotFixes-Installed Date")

                                                        End If
                                                        ' The registry fallback runs only when WMI gave no
                                                        ' install date. The caption text from
                                                        ' GetOSInfoOfComputer is matched case-insensitively:
                                                        ' text containing "windows xp" becomes "Windows XP",
                                                        ' and so on. With no match strOsCaption stays
                                                        ' Nothing, and the key path gets an empty segment.
                                                        If dtInstalledDate = #1/1/1601# Then
                                                            Err.Clear()

                                                            strOsCaption = Nothing
                                                            mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                            If GetOSInfoOfComputer(strHostName, mstrUserName, mstrPassword, objHotFixResults, "Nothing", "Nothing", "Nothing", "Nothing", strInfoQueryResult, mblnReportCollectionCanceled) Then
                                                                If Not ISEmpty(strInfoQueryResult) Then
                                                                    If InStr(1, strInfoQueryResult, "windows 2000", vbTextCompare) > 0 Then
                                                                        strOsCaption = "Windows 2000"
                                                                    ElseIf InStr(1, strInfoQueryResult, "windows xp", vbTextCompare) > 0 Then
                                                                        strOsCaption = "Windows XP"
                                                                    ElseIf InStr(1, strInfoQueryResult, "windows(r) server 2003", vbTextCompare) > 0 Then
                                                                        strOsCaption = "Windows Server 2003"
                                                                    End If
                                                                    Err.Clear()
                                                                    strServicePack = Nothing
                                                                    If Not IsDBNull(objHotFix.ServicePackInEffect) Then
                                                                        strServicePack = objHotFix.ServicePackInEffect
                                                                        If Not ISEmpty(strServicePack) Then
                                                                            ' For example, caption "Windows XP", service pack
                                                                            ' "SP2" and ID "KB123" give a key ending in
                                                                            ' Updates\Windows XP\SP2\KB123. Its InstalledDate
                                                                            ' value, when non-empty, is parsed by StringToDate.
                                                                            strHotFixKey = "SOFTWARE\Microsoft\Updates\" & strOsCaption & "\" & strServicePack & "\" & strHotFixID
                                                                            If GetRegistryValueName(strHostName, mstrUserName, mstrPassword, &H80000002, strHotFixKey, "InstalledDate", strLocalKey, objHotFixResults) Then
                                                                                If Not ISEmpty(strLocalKey) Then
                                                                                    dtInstalledDate = StringToDate(strLocalKey)
                                                                                End If
                                                                            Else
                                                                                If Not IsNothing(objHotFixResults) Then
                                                                                    ' Registry read failures are only logged, not stored
                                                                                    ' as error rows, and the date stays at the marker.
                                                                                    WriteToLog(objHotFixResults(0), objHotFixResults(1), "OSInfo", "GetHotFixes-GetRegistryValueName returned error")
                                                                                    objHotFixResults = Nothing
                                                                                End If
                                                                            End If
                                                                        End If

                                                                    End If
                                                                End If
                                                            Else

                                                                If Not IsNothing(objHotFixResults) Then
                                                                    WriteToLog(objHotFixResults(0), objHotFixResults(1), "OSInfo", "GetHoxFixes-OS Caption")
                                                                    objHotFixResults = Nothing
                                                                End If
                                                            End If

                                                        End If

                                                        ' A name that is not blank after trimming is
                                                        ' appended to the ID: "KB123" with the name "Update
                                                        ' A" becomes "KB123 (Update A)".
                                                        If Not ISEmpty(Trim(strHotFixName)) Then
                                                            strHotFixID = strHotFixID & " (" & strHotFixName & ")"
                                                        End If
                                                        Err.Clear()
                                                        rsHotFixInfo.AddNew()
                                                        rsHotFixInfo("DomainName") = strDomainName
                                                        rsHotFixInfo("Host Name") = strHostName
                                                        rsHotFixInfo("Installed By") = strInstalledBy
                                                        rsHotFixInfo("Hot Fix") = strHotFixID
                                                        If dtInstalledDate <> #1/1/1601# Then
                                                            rsHotFixInfo("Installed Date") = dtInstalledDate
                                                        End If
                                                        rsHotFixInfo("Description") = strDescription
                                                        rsHotFixInfo("Fix Comments") = strFixComments
                                                        ' Service Pack is filled only when the registry
                                                        ' fallback ran, the OS query succeeded and
                                                        ' ServicePackInEffect was not DBNull. Otherwise it
                                                        ' stays Nothing and is written as null.
                                                        rsHotFixInfo("Service Pack") = strServicePack
                                                        Err.Clear()
                                                        rsHotFixInfo.Update()
                                                        If Err.Number <> 0 Then
                                                            WriteToLog(Err.Number, Err.Description, "OSInfo", "GetHotfixes")
                                                            rsHotFixInfo.CancelUpdate()

                                                        End If
                                                    End If
                                                Else
                                                    Exit For
                                                End If
                                            Next objHotFix
                                        Else
                                            ' An empty list on a reachable host is recorded with
                                            ' code -1, so the report shows the host instead of
                                            ' silently omitting it.
                                            SetErrorInfo(strDBName, strHostName, mstrTabName, "Hot Fixes", -1, "No Quick Fix Engineering information available or WMI returned an error.", "OSInfo", "GetHotFixes", "OSInfos", TimeStamp)

                                        End If

                                    End If
                                Else
                                    If Not IsNothing(objHotFixResults) Then
                                        SetErrorInfo(strDBName, strHostName, mstrTabName, "Connect to computer", objHotFixResults(0), objHotFixResults(1), "OSInfo", "GetHotFixes", "OSInfos", TimeStamp)
                                        objHotFixResults = Nothing
                                    End If

                                End If
                            Else

                                SetErrorInfo(strDBName, strHostName, mstrTabName, "Connect to computer", lngPingTime, "Unable to bind to computer", "OSInfo", "GetHotFixes", "OSInfos", TimeStamp)
                            End If

                            lngRegistryConnection = lngRegistryConnection + 1

                            Call objProcessingDlg.SetProgress(lngRegistryConnection, lngMaxArray)
                            rsServersResults.MoveNext()
                        Loop
                        If ADConnectionManager.BackEndDatabase = Backend.Database Then
                            Call CloseRecordSet(rsServersResults, True)
                        Else
                            Call CloseRecordsetEx(rsServersResults)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = Backend.Database Then
                        Call CloseConnection(objConnectionMGR)
                    Else

                        Call CloseDBConnectionEx(objConnectionMGR)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = Backend.Database Then
                    Call CloseRecordSet(rsHotFixInfo, True)
                Else
                    Call CloseRecordsetEx(rsHotFixInfo)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = Backend.Database Then
                Call CloseConnection(rsTemp)
            Else

                Call CloseDBConnectionEx(rsTemp)
            End If
        End If
        ' Cleanup mirrors GetOsInfo: anything still non-Nothing is closed with the helper family
        ' chosen by the backend test.
        objWMIService = Nothing

        objHotFix = Nothing
        oCols = Nothing

        If Not (rsHotFixInfo Is Nothing) Then
            If ADConnectionManager.BackEndDatabase = Backend.Database Then
                Call CloseRecordSet(rsHotFixInfo, True)
            Else
                Call CloseRecordsetEx(rsHotFixInfo)
            End If
        End If
        If Not (rsServersResults Is Nothing) Then
            If ADConnectionManager.BackEndDatabase = Backend.Database Then
                Call CloseRecordSet(rsServersResults, True)
            Else
                Call CloseRecordsetEx(rsServersResults)
            End If
        End If
        If Not (rsTemp Is Nothing) Then
            If ADConnectionManager.BackEndDatabase = Backend.Database Then
                Call CloseConnection(rsTemp)
            Else

                Call CloseDBConnectionEx(rsTemp)
            End If
        End If
        If Not (objConnectionMGR Is Nothing) Then
            If ADConnectionManager.BackEndDatabase = Backend.Database Then
                Call CloseConnection(objConnectionMGR)
            Else

                Call CloseDBConnectionEx(objConnectionMGR)
            End If
        End If


        If Not IsNothing(objHotFixResults) Then
            objHotFixResults = Nothing
        End If


        vNull = Nothing
    End Sub

    ''' <summary>
    ''' Parses month/day/year text by rebuilding it as day/month-name/year before CDate, so the
    ''' result does not depend on the locale's day and month order. For example, "3/15/2005" becomes
    ''' "15/March/2005". A month of 0 keeps the raw month text. Any conversion error returns the
    ''' 1601 marker; text with no slash returns the Date default rather than the marker.
    ''' </summary>
    Private Function StringToDate(ByVal strDate As String) As Date
        Dim intMonth As Integer
        On Error GoTo errHandler
        Dim strMonth As String
        Dim strDateOfMonth As String
        Dim strYear As String
        Dim strDate1 As String
        Dim intFirstSlash As Short
        Dim intSecondSlash As Short
        strDateOfMonth = ""

        intFirstSlash = InStr(strDate, "/")
        If intFirstSlash <> 0 Then
            strMonth = Mid(strDate, 1, intFirstSlash - 1)
            intSecondSlash = InStr((intFirstSlash + 1), strDate, "/")
            If intSecondSlash <> 0 Then
                strDateOfMonth = Mid(strDate, intFirstSlash + 1, intSecondSlash - intFirstSlash - 1)
            End If
            ' With only one slash intSecondSlash is 0, so the year becomes the whole input. For
            ' example, "3/2005" builds "/March/3/2005", which CDate rejects, so the result is the
            ' marker.
            strYear = Mid(strDate, intSecondSlash + 1)
            If Not ISEmpty(strMonth) Then
                intMonth = CInt(strMonth)
            End If
            If intMonth <> 0 Then
                strDate1 = strDateOfMonth & "/" & MonthName(intMonth) & "/" & strYear
            Else

                strDate1 = strDateOfMonth & "/" & strMonth & "/" & strYear
            End If
            StringToDate = CDate(strDate1)
            ' FormatDateTime yields text that is converted straight back to Date on assignment. A
            ' date-only value from CDate comes back as the same date.
            StringToDate = FormatDateTime(StringToDate, DateFormat.GeneralDate)
        End If
exitHandler:
        Exit Function
errHandler:
        StringToDate = #1/1/1601#
        Resume exitHandler
    End Function

    ''' <summary>
    ''' Opens the remote Memory Management key read-only, but only when both the connection check
    ''' and the registry access check on the host pass. Either failure logs whatever Err currently
    ''' holds.
    ''' </summary>
    Public Sub GetPageFileInformationFromRegistry()
        If Checkconenctionstatus(mstrHostName, True) Then
            Dim objMemoryManagementKey As RegistryKey
            If IsRegistryAccessAllowed(mstrHostName, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", 0) Then
                objMemoryManagementKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, mstrHostName).OpenSubKey("SYSTEM\CurrentControlSet\Control\Session Manager\Memory Management", False)
            Else
                WriteToLog(Err.Number, Err.Description, "OSInfo", "GetPageFileInformationFromRegistry")
            End If
        Else
            WriteToLog(Err.Number, Err.Description, "OSInfo", "GetPageFileInformationFromRegistry")
        End If
    End Sub

    ''' <summary>
    ''' Collects environment details for each host into tblEnvironmentInfo. It uses only the
    ''' Database backend helpers and reads "DomainName" from the host list.
    ''' </summary>
    Private Function GetEnvironmentInfo(ByVal iScanOption As Integer, ByVal strDBName As String) As Boolean
        Dim blnConnectionResultsYN As Boolean
        Dim blnLateBinding As Boolean
        Dim blnConnectionYN As Boolean
        Dim lngConnectionStatus As ConMGRConnectionStatus
        Dim lngRegistryConnection As Integer
        Dim intIfAccessIsAllowed As Integer
        Dim lngMaxArray As Integer
        Dim rsTemp As Object
        Dim objConnection As Object
        Dim rsVariablesResults As Object
        Dim objWMIService As Object = Nothing
        rsTemp = Nothing
        rsVariablesResults = Nothing
        Dim strFilterBy As String
        Dim strDomainName As String
        Dim strServersResultsQuery As String = String.Empty
        Dim strComputerSQL As String = ""
        Dim strHostName As String = String.Empty
        strDomainName = String.Empty
        blnConnectionResultsYN = False
        blnConnectionYN = False
        intIfAccessIsAllowed = 0
        Dim strRegistrySQL As String
        Dim objResults As Object = Nothing
        lngMaxArray = 0
        lngRegistryConnection = 0
        blnLateBinding = False
        objConnection = Nothing
        strRegistrySQL = Nothing
        Dim strRegistryKey As String

        Try
            lngConnectionStatus = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            strFilterBy = "DomainName = " & Quotes(mstrDomainName)
            ' Unlike the two collectors above, scan option 0 here lists domain computers through
            ' GetComputersInDomain into tblServers. It ignores EnumMode and the DC, Servers and
            ' Computers switches.
            If iScanOption = 0 Then
                GetComputersInDomain(mstrDomainName, strDBName, "OSInfos", TimeStamp)
                strServersResultsQuery = strDBName
                strComputerSQL = GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblServers"
            ElseIf iScanOption = 1 Then
                strServersResultsQuery = strDBName
                strComputerSQL = GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iScanOption = 2 Then
                strServersResultsQuery = strDBName
                strComputerSQL = GetSQLTablesPrefixName("OSInfos", TimeStamp) & "tblProfileComputerList"
                strFilterBy = strFilterBy & " AND [Profile Name] = " & Quotes(lstrScanProfileName)
            End If
            strRegistrySQL = "SELECT * from " & strComputerSQL & " WHERE " & strFilterBy
            blnConnectionYN = True
            lngMaxArray = GetRecordCount(strComputerSQL, strDBName, "OSInfos", strFilterBy)
            objProcessingDlg.SetMaxProgressBarValue(lngMaxArray)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngRegistryConnection, lngMaxArray)
            ' Cancel starts disabled and is enabled once a host has connected.
            objProcessingDlg.EnableCancelButton(False)
            If OpenConnection(rsTemp, strDBName) Then
                If OpenRecordSet(rsVariablesResults, strRegistrySQL, rsTemp, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                    Do While Not mblnReportCollectionCanceled And Not rsVariablesResults.EOF
                        If GetInputState() <> 0 Then Application.DoEvents()
                        strHostName = rsVariablesResults("Host Name").value
                        strDomainName = rsVariablesResults("DomainName").value
                        ' ConnectToComputer uses the class's connection manager field. It reports
                        ' through blnLateBinding whether credentials should be taken from that
                        ' manager.
                        blnConnectionResultsYN = ConnectToComputer(objConnectionMGR, strDomainName, strHostName, "root\default", mstrUserName, mstrPassword, objWMIService, blnConnectionYN, mClientWndHandle, lngConnectionStatus, blnLateBinding, objResults)
                        ' On late binding, the stored user name and password for the row's domain
                        ' replace mstrUserName and mstrPassword. The replacement persists for
                        ' later hosts and for later calls on this object.
                        If blnLateBinding Then
                            If objConnectionMGR.GetConnectionObject(strDomainName, objConnection) Then
                                Me.mstrUserName = objConnection.GetInfo(ConMGRProperties.ConMGRPropertyUserName)
                                Me.mstrPassword = objConnection.GetInfo(ConMGRProperties.ConMGRPropertyPassword)
                                objConnection = Nothing
                            End If
                        End If
                        ' AndAlso skips the WMI open when the connection failed. A failed
                        ' connection is not recorded as an error row here.
                        If blnConnectionResultsYN AndAlso WMIOpenObjectEx(strHostName, "root\default", mstrUserName, mstrPassword, objWMIService, objResults) Then
                            objProcessingDlg.EnableCancelButton(True)
                            strRegistryKey = "SYSTEM\CurrentControlSet\Control\Session Manager\Environment"
                            ' Registry access is probed on the Environment key, which is one of
                            ' the two keys StoreEnvironMentInfo requires before it writes a row.
                            If IsRegistryAccessAllowed(strHostName, strRegistryKey, 0) Then
                                StoreEnvironMentInfo(strDBName, strDomainName, strHostName)
                            Else
                                SetErrorInfo(strDBName, strHostName, mstrTabName, "Environment Info", -1, "No Access to the Remote Registry", "OSInfo", "Getenvironment Info", "OSInfos", TimeStamp)
                            End If
                        End If
                        lngRegistryConnection = lngRegistryConnection + 1
                        ' Progress is updated after MoveNext, unlike in the other collectors; the
                        ' count reached is the same.
                        rsVariablesResults.MoveNext()
                        objProcessingDlg.SetProgress(lngRegistryConnection, lngMaxArray)
                    Loop
                    CloseRecordset(rsVariablesResults, True)
                End If
                CloseConnection(rsTemp)
            End If
        Catch ex As Exception
            ' Errors are logged under a fixed label. The Finally block then releases the
            ' connection and recordset whether or not the loop finished.
            WriteToLog(Err.Number, Err.Description, "OSInfo", "Environment Information Collection Returned Error")
        Finally
            If rsTemp IsNot Nothing Then
                CloseConnection(rsTemp)
                rsTemp = Nothing
            End If
            If rsVariablesResults IsNot Nothing Then
                CloseRecordset(rsVariablesResults, True)
                rsVariablesResults = Nothing
            End If
            objWMIService = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads six remote local-machine registry keys for one host and appends a single
    ''' tblEnvironmentInfo row, opening and closing its own database connection on each call. No row
    ''' is written unless both the Environment and winlogon keys open. Each of the other keys is
    ''' optional, and its columns are set null when the key is absent.
    ''' </summary>
    Private Sub StoreEnvironMentInfo(ByVal strDatabaseName As String, ByVal strDomainName As String, ByVal strHostname As String)
        Dim rsTemp As Object
        Dim rsEnvironInfo As Object
        Dim EnvironmentApp As Microsoft.Win32.RegistryKey
        Dim WinLogonApp As Microsoft.Win32.RegistryKey
        Dim DomainCacheApp As Microsoft.Win32.RegistryKey
        Dim SoftwareApp As Microsoft.Win32.RegistryKey
        Dim WinNTApp As Microsoft.Win32.RegistryKey
        Dim ProfileListApp As Microsoft.Win32.RegistryKey
        Dim objBaseKey As Microsoft.Win32.RegistryKey = Nothing
        Dim strAllUserProfile As String
        Dim CommonProgramFilesDir As String
        Dim strUserDNSDomain As String
        Dim strFpNoHostCheck As String = Nothing
        Dim strOSVal As String
        Dim strPathText As String
        Dim strProcessorArchitecture As String
        Dim strNoOfProcessors As String = Nothing
        strOSVal = Nothing
        strPathText = Nothing
        strProcessorArchitecture = Nothing
        Dim strProcessorLevel As String = Nothing
        Dim strProcessorRevision As String = Nothing
        Dim ProgramFilesDir As String
        Dim strSystemDrive As String
        Dim strSystemRoot As String
        Dim strTempValue As String = Nothing
        Dim strTmp As String = Nothing
        Dim strUserDomain As String = Nothing
        Dim strTempLogin As String = Nothing
        strUserDNSDomain = Nothing
        CommonProgramFilesDir = Nothing
        ProgramFilesDir = Nothing
        strSystemRoot = Nothing
        strSystemDrive = Nothing
        strAllUserProfile = Nothing
        rsTemp = Nothing
        rsEnvironInfo = Nothing
        EnvironmentApp = Nothing
        WinLogonApp = Nothing
        DomainCacheApp = Nothing
        SoftwareApp = Nothing
        WinNTApp = Nothing
        ProfileListApp = Nothing

        Try
            If OpenConnection(rsTemp, strDatabaseName) Then
                ' The table name carries no GetSQLTablesPrefixName prefix, unlike the other report
                ' tables in this class.
                If OpenRecordSet(rsEnvironInfo, "SELECT * FROM tblEnvironmentInfo WHERE 1=2", rsTemp, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then
                    Dim RegistryKey1 As String = String.Empty
                    Dim RegistryKey2 As String = String.Empty
                    Dim RegistryKey3 As String = String.Empty
                    Dim RegistryKey4 As String = String.Empty
                    Dim RegistryKey5 As String = String.Empty
                    Dim RegistryKey6 As String = String.Empty
                    RegistryKey1 = "SYSTEM\CurrentControlSet\Control\Session Manager\Environment"
                    RegistryKey2 = "SOFTWARE\Microsoft\Windows NT\currentversion\winlogon"
                    RegistryKey3 = "SOFTWARE\Microsoft\Windows NT\currentversion\winlogon\DomainCache"
                    RegistryKey4 = "SOFTWARE\MICROSOFT\WINDOWS\CurrentVersion"
                    RegistryKey5 = "SOFTWARE\Microsoft\Windows NT\currentversion"
                    RegistryKey6 = "SOFTWARE\Microsoft\Windows NT\currentversion\ProfileList"
                    ' OpenRemoteBaseKey throws if the host's registry cannot be reached. The Catch
                    ' then logs it, and no row is started.
                    objBaseKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, strHostname)
                    EnvironmentApp = objBaseKey.OpenSubKey(RegistryKey1, False)
                    WinLogonApp = objBaseKey.OpenSubKey(RegistryKey2, False)
                    DomainCacheApp = objBaseKey.OpenSubKey(RegistryKey3, False)
                    SoftwareApp = objBaseKey.OpenSubKey(RegistryKey4, False)
                    WinNTApp = objBaseKey.OpenSubKey(RegistryKey5, False)
                    ProfileListApp = objBaseKey.OpenSubKey(RegistryKey6, False)
                    ' The plain And evaluates both Nothing tests. The row is begun only after both
                    ' required keys have opened.
                    If Not (EnvironmentApp Is Nothing) And Not (WinLogonApp Is Nothing) Then
                        rsEnvironInfo.AddNew()
                        rsEnvironInfo("Domain Name") = strDomainName
                        rsEnvironInfo("Host Name") = strHostname
                        strFpNoHostCheck = CStr(EnvironmentApp.GetValue("FP_NO_HOST_CHECK"))
                        strNoOfProcessors = CStr(EnvironmentApp.GetValue("NUMBER_OF_PROCESSORS"))
                        strOSVal = CStr(EnvironmentApp.GetValue("OS"))
                        strProcessorArchitecture = CStr(EnvironmentApp.GetValue("PROCESSOR_ARCHITECTURE"))
                        strProcessorLevel = CStr(EnvironmentApp.GetValue("PROCESSOR_LEVEL"))
                        strProcessorRevision = CStr(EnvironmentApp.GetValue("PROCESSOR_REVISION"))
                        strPathText = CStr(EnvironmentApp.GetValue("PATHEXT"))
                        strTempValue = CStr(EnvironmentApp.GetValue("TEMP"))
                        strTmp = CStr(EnvironmentApp.GetValue("TMP"))
                        strUserDomain = CStr(WinLogonApp.GetValue("DefaultDomainName"))
                        strTempLogin = CStr(WinLogonApp.GetValue("DefaultUserName"))
                        rsEnvironInfo("FP_NO_HOST_CHECK") = strFpNoHostCheck
                        rsEnvironInfo("No of Processors") = strNoOfProcessors
                        rsEnvironInfo("OS") = strOSVal
                        rsEnvironInfo("Path Text") = strPathText
                        rsEnvironInfo("Processor Architecture") = strProcessorArchitecture
                        rsEnvironInfo("Processor Level") = strProcessorLevel
                        rsEnvironInfo("Processor Revision") = strProcessorRevision
                        rsEnvironInfo("Temp") = strTempValue
                        rsEnvironInfo("Tmp") = strTmp
                        rsEnvironInfo("User Domain") = strUserDomain
                        rsEnvironInfo("User Name") = strTempLogin
                        ' When the DomainCache key is absent, an error row is recorded but the
                        ' environment row is still written, with a null DNS domain. When the key
                        ' is present, the value read is the one whose name is the
                        ' DefaultDomainName just read from winlogon.
                        If DomainCacheApp Is Nothing Then
                            strUserDNSDomain = Nothing
                            SetErrorInfo(strDatabaseName, strHostname, "EnvironmentInfo", "Store Domain Details", Err.Number, "No Domain Info Available", "OSInfo", "Storeenvironment Info", "OSInfos", TimeStamp)
                        Else
                            strUserDNSDomain = CStr(DomainCacheApp.GetValue(strUserDomain))
                        End If
                        rsEnvironInfo("User DNS Domain") = strUserDNSDomain
                        If Not SoftwareApp Is Nothing Then
                            CommonProgramFilesDir = CStr(SoftwareApp.GetValue("CommonFilesDir"))
                            ProgramFilesDir = CStr(SoftwareApp.GetValue("ProgramFilesDir"))
                            rsEnvironInfo("Common Program Files") = CommonProgramFilesDir
                            rsEnvironInfo("Program Files") = ProgramFilesDir
                        Else
                            rsEnvironInfo("Common Program Files") = Nothing
                            rsEnvironInfo("Program Files") = Nothing
                        End If
                        If Not WinNTApp Is Nothing Then
                            strSystemRoot = CStr(WinNTApp.GetValue("SystemRoot"))
                            ' System Drive is the first two characters of SystemRoot: "C:\Windows"
                            ' gives "C:".
                            strSystemDrive = Left(strSystemRoot, 2)
                            rsEnvironInfo("System Root") = strSystemRoot
                            rsEnvironInfo("System Drive") = strSystemDrive
                        Else
                            rsEnvironInfo("System Root") = Nothing
                            rsEnvironInfo("System Drive") = Nothing
                        End If
                        If Not ProfileListApp Is Nothing Then
                            ' Joins the two values with a backslash, so "D:\Profiles" and "All
                            ' Users" give "D:\Profiles\All Users". String.Concat treats an absent
                            ' value as empty, which leaves just the other value and the backslash.
                            strAllUserProfile = String.Concat(ProfileListApp.GetValue("ProfilesDirectory"), "\", ProfileListApp.GetValue("AllUsersProfile"))
                            rsEnvironInfo("All User Profile") = strAllUserProfile
                        Else
                            rsEnvironInfo("All User Profile") = Nothing
                        End If
                        rsEnvironInfo.Update()
                        If Err.Number <> 0 Then
                            WriteToLog(Err.Number, Err.Description, "OSInfo", "GetEnvironMentInfo Data Store Returned Error")
                            rsEnvironInfo.CancelUpdate()
                        End If
                    End If
                    CloseRecordset(rsEnvironInfo, True)
                End If
                CloseConnection(rsTemp)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "OSInfo", "StoreEnvironMentInfo Returned Error")
        Finally
            If rsTemp IsNot Nothing Then
                CloseConnection(rsTemp)
                rsTemp = Nothing
            End If
            If rsEnvironInfo IsNot Nothing Then
                CloseRecordset(rsEnvironInfo, True)
            End If
            ' Each opened subkey, then the base key, is closed in Finally, so remote registry
            ' handles are released even after an exception.
            If EnvironmentApp IsNot Nothing Then EnvironmentApp.Close()
            If WinLogonApp IsNot Nothing Then WinLogonApp.Close()
            If DomainCacheApp IsNot Nothing Then DomainCacheApp.Close()
            If SoftwareApp IsNot Nothing Then SoftwareApp.Close()
            If WinNTApp IsNot Nothing Then WinNTApp.Close()
            If ProfileListApp IsNot Nothing Then ProfileListApp.Close()
            If objBaseKey IsNot Nothing Then objBaseKey.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It marks the run canceled if cancellation was already requested,
    ''' and otherwise calls the collector for the tab name with the scan option and database name
    ''' stored by CollectData.
    ''' </summary>
    Private Sub mBackGroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Points the dialog's worker reference at the sender, so later code reaching
        ' ProcessingDialog.mBackGroundWorker sees the worker that is actually running.
        ProcessingDialog.mBackGroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
        If ProcessingDialog.mBackGroundWorker.CancellationPending Then

            mblnReportCollectionCanceled = True
        Else

            Select Case mstrTabName
                Case "Operating System Configuration"
                    Call GetOsInfo(miScanOption, mstrReportDBName)

                Case "Hot Fixes"
                    Call GetHotFixes(miScanOption, mstrReportDBName)

            End Select
        End If


    End Sub

    ''' <summary>
    ''' Runs when DoWork returns. Both branches close the dialog, which lets ShowDialog in
    ''' CollectData return. Only the branch where e.Cancelled is False records a report status,
    ''' using the same "D"/"C" rule as the schedule path of PrepareReport.
    ''' </summary>
    Private Sub mBackGroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mBackGroundWorker.RunWorkerCompleted
        Dim objPropertyBag As Object = Nothing
        Dim lstrImageName As Object = Nothing

        Dim lstrReportCollectionDate As String = String.Empty
        Dim strReportCollectionStatus As String
        If e.Cancelled Then

            objProcessingDlg.CloseDialog()

        Else
            objProcessingDlg.CloseDialog()

            If Not mblnReportCollectionCanceled Then
                mblnReportCollectionComplete = True
            End If
            strReportCollectionStatus = "D"
            If Not mblnReportCollectionComplete Then
                strReportCollectionStatus = "C"
            End If

            ' Same timestamp format as in PrepareReport, so both paths store comparable collection
            ' dates.
            lstrReportCollectionDate = Format(System.DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")

            SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionStatus, "OSInfos", TimeStamp, lstrReportCollectionDate)

        End If
    End Sub

End Class
