' Collects installed-printer details from a list of hosts over WMI and writes one row per printer
' into a report table, with failures recorded as error rows. Connection, credential and path
' settings arrive through write-only properties that fill inherited or module-level fields;
' CollectData then stores the report parameters and shows a ProcessingDialog wired to this object.
' PrepareReport runs GetPrinterInfo on a background worker in interactive mode, or directly in
' schedule mode, and each path closes the dialog and writes a completion status. Cancellation
' reaches the loops through mblnReportCollectionCanceled, set by the dialog's event or copied from
' the dialog for each printer.
Option Strict Off
Option Explicit On

Imports ARKWECommon.mGlob
Imports ARKWECommon.ADConnectionManager
Imports IxtaVik.Utilities
Imports IxtaVik.Utilities.mDataCollection
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports IxtaVik.Utilities.mGlobals

''' <summary>
''' The ProgId lets COM clients create this collector by that name.
''' </summary>
<ProgId("PrinterInfo_NET.PrinterInfo")> _
Public Class PrinterInfo
    Inherits SELLETOCommon.DataCollectionBase
    ''' <summary>
    ''' Passed to WriteToLog and SetErrorInfo as the source module tag for every logged error.
    ''' </summary>
    Const strModuleName As String = "PrinterInfo"
    ''' <summary>
    ''' CollectData creates a new instance on each call, and PrepareReport and GetPrinterInfo call
    ''' it without a null check, so CollectData has to run first. WithEvents lets the cancel event
    ''' be handled below.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog
    ''' <summary>
    ''' The worker started in interactive mode; the Handles clauses on the two worker methods below
    ''' route its DoWork and RunWorkerCompleted events.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As New System.ComponentModel.BackgroundWorker
    Private mstrScanProfileName As String
    Private mConnectionMgr As Object

    ''' <summary>
    ''' Read only under scan option 0: a value of 0 selects domain computers into tblServers, and
    ''' any other value reads saved connection details and collects AD computers into tblADServers.
    ''' </summary>
    Private _EnumMode As Integer
    ''' <summary>
    ''' DC, Servers and Computers are passed unchanged to whichever host-selection call scan option
    ''' 0 makes.
    ''' </summary>
    Private _DC As Boolean
    Private _Servers As Boolean
    Private _Computers As Boolean
    ''' <summary>
    ''' Only the exact value "N" puts the dialog into schedule mode; any other value, including
    ''' Nothing, gives interactive mode.
    ''' </summary>
    Private _IsInteractive As String

    Public Property EnumMode() As Integer
        Get
            Return _EnumMode
        End Get
        Set(ByVal value As Integer)
            _EnumMode = value
        End Set
    End Property
    Public Property DC() As Boolean
        Get
            Return _DC
        End Get
        Set(ByVal value As Boolean)
            _DC = value
        End Set
    End Property
    Public Property Servers() As Boolean
        Get
            Return _Servers
        End Get
        Set(ByVal value As Boolean)
            _Servers = value
        End Set
    End Property
    Public Property Computers() As Boolean
        Get
            Return _Computers
        End Get
        Set(ByVal value As Boolean)
            _Computers = value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            mConnectionMgr = value
        End Set
    End Property

    ''' <summary>
    ''' The setter writes both the instance field and the global gstrAppPath, so code that reads the
    ''' global sees the same folder.
    ''' </summary>
    Public Property AppPath() As String
        Get
            Return mstrAppPath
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
    ''' Together with ConnectAsUser, this value is passed to WMIOpenObjectEx for each remote host.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' The domain is quoted into the WHERE filter of the host query and also tags the progress text
    ''' and the status row.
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

    Private Property IsInteractive() As String
        Get
            Return _IsInteractive
        End Get
        Set(ByVal value As String)
            _IsInteractive = value
        End Set
    End Property

    ''' <summary>
    ''' Adds a backslash only when the path lacks one: "C:\App" and "C:\App\" with "a.xml" both give
    ''' "C:\App\a.xml". An empty app path gives "\a.xml", because Right returns "" and that differs
    ''' from "\".
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        Dim strCurrentPath As String

        strCurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName

        CurrentPath = strCurrentPath

    End Function

    ''' <summary>
    ''' Copies the parameters into shared fields that the later collection steps read, then blocks
    ''' in ShowDialog until the dialog closes. Errors are logged and swallowed, so the caller gets
    ''' no failure signal.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        On Error GoTo ErrorHandler

        mstrReportID = strReportID       ' Set to last collected report instance
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrScanProfileName = strScanProfileName
        objProcessingDlg = New ProcessingDialog
        Dim objProgress As New ProgressDialog
        objProcessingDlg.ProgressDialog = objProgress
        objProcessingDlg.DataCollectorObject = Me
        ' Selects between the two branches of PrepareReport.
        objProcessingDlg.IsScheduleMode = (IIf(Me.IsInteractive = "N", True, False))
        objProcessingDlg.ShowCancelButton(True)
        ' The Cancel button is visible but disabled until GetPrinterInfo has counted the hosts and
        ' enables it.
        objProcessingDlg.CancelButtonEnabled = False
        objProcessingDlg.ShowDialog()
        ' Runs only after ShowDialog returns, that is, once the dialog has been closed by one of
        ' the completion paths.
        objProgress.Dispose()
        Exit Sub
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, strModuleName, "CollectData")
        Exit Sub
    End Sub

    ''' <summary>
    ''' In interactive mode this starts the worker and returns at once, and
    ''' mBackGroundWorker_RunWorkerCompleted writes the status. In schedule mode it collects on the
    ''' calling thread, then closes the dialog and writes the status itself.
    ''' </summary>
    Public Sub PrepareReport()
        Dim strDate As String
        Dim strReportStatus As String

        Try


            strDate = String.Empty
            ' Cancel stays disabled during preparation; GetPrinterInfo enables it once the
            ' progress range is known.
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.SetReportDescription("Preparing to collect report...")
            Cursor.Current = Cursors.Default

            If Not objProcessingDlg.IsScheduleMode Then
                ' Handlers are attached to a new worker held in
                ' ProcessingDialog.mBackGroundWorker, while the RunWorkerAsync call below is made
                ' on this class's own mBackGroundWorker field.
                ProcessingDialog.mBackGroundWorker = New BackgroundWorker
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf mBackGroundWorker_DoWork
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf mBackGroundWorker_RunWorkerCompleted
                ' RunWorkerAsync returns immediately; GetPrinterInfo then runs on a thread-pool
                ' thread through DoWork.
                mBackGroundWorker.RunWorkerAsync()

                Dim v_object As New ProgressDialog

                If v_object.InvokeRequired Then 'Invoke required if called from a different thread
                    v_object.Invoke(New MethodInvoker(Sub()
                                                          v_object = New ProgressDialog
                                                      End Sub))
                Else
                    v_object = New ProgressDialog
                End If

            Else
                ' Only the tab name "Printers" triggers collection. Any other name skips straight
                ' to closing the dialog and writing a status.
                Select Case mstrTabName
                    Case "Printers"

                        GetPrinterInfo(miScanOption, mstrReportDBName)

                End Select

                objProcessingDlg.CloseDialog()
                ' The collection counts as complete only when it was not canceled. A cancel
                ' partway through leaves the complete flag unset here, so the status becomes "C"
                ' rather than "D".
                If mblnReportCollectionCanceled = False Then
                    mblnReportCollectionComplete = True
                End If


                strReportStatus = "D"
                If mblnReportCollectionComplete = False Then

                    strReportStatus = "C"

                End If

                ' Day, abbreviated month, four-digit year and a 12-hour time with AM/PM.
                strDate = Format(Date.Now(), "dd MMM, yyyy, hh:mm:ss tt")

                ' The status row is keyed by domain, host, report ID, tab and database, and it
                ' shares the "PrinterInfos" and TimeStamp table naming used during collection.
                SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, "PrinterInfos", TimeStamp, strDate)

            End If
        Catch ex As Exception
            ' Exceptions are logged under this method's name and not rethrown.
            WriteToLog(Err.Number, ex.Message, strModuleName, "PrepareReport")
        End Try

        ' The cursor is set to the wait cursor on every exit, including the interactive path,
        ' which returns while the worker is still running.
        Cursor.Current = Cursors.WaitCursor
    End Sub

    ''' <summary>
    ''' Sets the shared flag that the host loop in GetPrinterInfo checks before each host.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Chooses the host table from the scan option and counts its rows for the progress bar. For
    ''' each host it pings, connects to WMI and appends one tblPrinters row per win32_Printer
    ''' instance. On Error Resume Next means a failing statement is skipped and execution continues,
    ''' so the method relies on explicit Err checks around each property read and each Update.
    ''' </summary>
    Private Sub GetPrinterInfo(ByVal iScanOption As Short, ByVal strReportDBName As String)
        On Error Resume Next
        Dim rsPrinterInfo As Object = Nothing
        Dim cnPrinterInfo As Object = Nothing
        Dim rsReportList As Object = Nothing
        Dim cnReportList As Object = Nothing
        Dim lngPrgIndex As Integer
        Dim lngRecordCount As Integer
        Dim cstrSQLSelectComputers As String
        Dim strSelectComputers As String
        Dim blnComputerListOpen As Boolean
        Dim blnReportOpen As Boolean
        Dim blnListConnected As Boolean
        Dim blnReportConnected As Boolean
        Dim cstrReportDBPath As String
        Dim conMGRConnectionStatus As e_ConMGRConnectionStatus
        Dim oWMIQueryResultCollection As Object = Nothing
        Dim oWMIObjectInstance As Object = Nothing
        Dim lngError As Long
        Dim strAuthority As String
        Dim cstrTimeInterval As String = True
        Dim bstrPrinterName As String
        Dim bstrPrinterLocation As String
        Dim bstrPrinterShareName As String
        Dim bstrPortName As String
        Dim bstrDriverName As String
        Dim bstrPrinterDescription As String

        Dim PingResult As Boolean

        Dim oColWMINetworkAdapters As Object = Nothing
        Dim oWMILocator As Object = Nothing
        Dim strErrors As Object = Nothing

        Dim QueryRecount As Boolean

        blnReportConnected = False
        blnReportOpen = False
        blnListConnected = False
        blnComputerListOpen = False
        conMGRConnectionStatus = e_ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        ' The same filter feeds both the SELECT and GetRecordCount, so the progress maximum
        ' matches the rows the loop reads.
        strAuthority = "DomainName = " & Quotes(mstrDomainName)

        ' Option 0 fills a host table from the domain or AD, option 1 reads the report's host
        ' list, and option 2 reads the profile computer list filtered by scan profile name.
        Select Case iScanOption
            Case 0
                ''Computers Currently in Computer List	
                If EnumMode = 0 Then
                    GetSelectedComputerinDomains(mstrDomainName, strReportDBName, "PrinterInfos", TimeStamp, DC, Servers, Computers)
                    cstrReportDBPath = strReportDBName
                    ' Every table name in this method comes from the same prefix call with
                    ' "PrinterInfos" and TimeStamp, so all tables of one collection run line up.
                    strSelectComputers = GetSQLTablesPrefixName("PrinterInfos", TimeStamp) & "tblServers"
                Else
                    ' The scheduled route first loads the saved ConnectionDetails.xml from the
                    ' Settings folder under the configured path, and only then queries AD.
                    ReadExistingConnection(Path.Combine(RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                    CollectADComputersInDomainForSchedule(mstrDomainName, strReportDBName, GetSQLTablesPrefixName("PrinterInfos", TimeStamp), DC, Servers, Computers)
                    cstrReportDBPath = strReportDBName
                    strSelectComputers = GetSQLTablesPrefixName("PrinterInfos", TimeStamp) & "tblADServers"
                End If
            Case 1      ''Hosts in Report List	
                cstrReportDBPath = strReportDBName
                strSelectComputers = GetSQLTablesPrefixName("PrinterInfos", TimeStamp) & "tblDomainSummaryHostsList"
            Case 2
                cstrReportDBPath = strReportDBName
                strSelectComputers = GetSQLTablesPrefixName("PrinterInfos", TimeStamp) & "tblProfileComputerList"
                ' For option 2 the filter becomes the domain condition AND [Profile Name] matched
                ' against the quoted scan profile name.
                strAuthority = strAuthority & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
        End Select

        ''return all computers in LAN	

        cstrSQLSelectComputers = "SELECT * " & _
          "from " & strSelectComputers & " " & _
          "WHERE " & strAuthority
        QueryRecount = True

        ' Sizes the progress bar; lngPrgIndex starts at zero.
        lngRecordCount = GetRecordCount(strSelectComputers, strReportDBName, "PrinterInfos", strAuthority)

        objProcessingDlg.SetMaxProgressBarValue(lngRecordCount)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")

        objProcessingDlg.SetProgress(lngPrgIndex, lngRecordCount)
        objProcessingDlg.EnableCancelButton(True)


        ' Both backends open the same four objects. The report recordset selects from tblPrinters
        ' with "where 1=2", so it has the table's columns but no rows and serves only as a target
        ' for AddNew. The host list is read forward-only and, on Access, read-only.
        If BackEndDatabase = DBType.DBAccess Then
            blnReportConnected = OpenConnection(cnReportList, strReportDBName)

            blnReportOpen = OpenRecordSet(rsReportList, "select * from " & GetSQLTablesPrefixName("PrinterInfos", TimeStamp) & "tblPrinters where 1=2", cnReportList, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            blnListConnected = OpenConnection(cnPrinterInfo, strReportDBName)

            blnComputerListOpen = OpenRecordSet(rsPrinterInfo, cstrSQLSelectComputers, cnPrinterInfo, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else
            blnReportConnected = OpenDBConnectionEx(cnReportList, strReportDBName)

            blnReportOpen = OpenRecordsetEx(cnReportList, rsReportList, "select * from " & GetSQLTablesPrefixName("PrinterInfos", TimeStamp) & "tblPrinters where 1=2")

            blnListConnected = OpenDBConnectionEx(cnPrinterInfo, strReportDBName)

            blnComputerListOpen = OpenRecordsetEx(cnPrinterInfo, rsPrinterInfo, cstrSQLSelectComputers)
        End If

        ' The loop runs only when all four objects opened. Each nesting level closes just what it
        ' opened.
        If blnReportConnected Then
            If blnReportOpen Then
                If (blnListConnected) Then
                    If blnComputerListOpen Then
                        ' Stops at the end of the host list or when the cancel flag is set, either
                        ' by the dialog event or by the per-printer copy below.
                        While (mblnReportCollectionCanceled = False) And Not rsPrinterInfo.EOF
                            ' DoEvents runs only when input is pending, which keeps the dialog
                            ' responsive when collection runs on the UI thread in schedule mode.
                            If GetInputState Then
                                Application.DoEvents()
                            End If

                            Dim strServer As String = rsPrinterInfo("Host Name").value
                            Dim strDomain As String = rsPrinterInfo("DomainName").value
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}" _
                             , mstrTabName, Quotes(mstrDomainName), vbNewLine, strServer))

                            ' A host that does not answer the ping gets an "Unable to bind to
                            ' computer" error row carrying the ping error code, and no WMI attempt
                            ' is made.
                            PingResult = IsHostPinging(strServer, lngError)

                            If PingResult Then            ' received positive acknowledgement

                                '''Connect to WMI

                                If IsNothing(strErrors) = False Then
                                    ' Cleared so that errors from an earlier host are never
                                    ' reported against this one.
                                    strErrors = Nothing
                                End If

                                ' Connects to root\cimv2 on the host with the supplied
                                ' credentials. On failure, the first two items of strErrors fill
                                ' the SetErrorInfo slots where the other calls pass a number and a
                                ' message.
                                If WMIOpenObjectEx(strServer, "root\cimv2", mstrUserName, mstrPassword, oWMILocator, strErrors) = True Then


                                    '''Get the Complete Queried Result Collection


                                    oWMIQueryResultCollection = oWMILocator.ExecQuery("SELECT * FROM win32_Printer")


                                    If oWMIQueryResultCollection IsNot Nothing Then

                                        ' A host with zero printers gets one error row. A Nothing
                                        ' result records nothing.
                                        If oWMIQueryResultCollection.Count > 0 Then

                                            ''Search for Instance
                                            For Each oWMIObjectInstance In oWMIQueryResultCollection

                                                ''Check if user presses cancel button or close button from calling proc.
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled

                                                If (mblnReportCollectionCanceled = False) Then
                                                    ' Each property follows the same pattern: reset,
                                                    ' clear Err, read only if the value is not DBNull,
                                                    ' then log any error under a field-specific tag. A
                                                    ' failed read leaves vbNullString in place and
                                                    ' processing continues.
                                                    bstrPrinterName = vbNullString
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObjectInstance.Name) Then
                                                        bstrPrinterName = oWMIObjectInstance.Name    ''Name
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        Call WriteToLog(Err.Number, Err.Description, strModuleName, "GetPrinterInfo-Printer Name")
                                                    End If

                                                    bstrPrinterLocation = vbNullString
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObjectInstance.Location) Then
                                                        bstrPrinterLocation = oWMIObjectInstance.Location   ''Location
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        Call WriteToLog(Err.Number, Err.Description, strModuleName, "GetPrinterInfo-Location")
                                                    End If

                                                    bstrPrinterShareName = vbNullString
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObjectInstance.ShareName) Then
                                                        bstrPrinterShareName = oWMIObjectInstance.ShareName    ''Share Name
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        Call WriteToLog(Err.Number, Err.Description, strModuleName, "GetPrinterInfo-Share Name")
                                                    End If

                                                    bstrPortName = vbNullString
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObjectInstance.PortName) Then
                                                        bstrPortName = oWMIObjectInstance.PortName    ''Port Name
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        Call WriteToLog(Err.Number, Err.Description, strModuleName, "GetPrinterInfo-Port Name")
                                                    End If

                                                    bstrDriverName = vbNullString
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObjectInstance.DriverName) Then
                                                        bstrDriverName = oWMIObjectInstance.DriverName    ''Driver
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        Call WriteToLog(Err.Number, Err.Description, strModuleName, "GetPrinterInfo-Driver Name")
                                                    End If

                                                    bstrPrinterDescription = vbNullString
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObjectInstance.DESCRIPTION) Then
                                                        bstrPrinterDescription = oWMIObjectInstance.DESCRIPTION   ''Description
                                                    End If
                                                    If Err.Number <> 0 Then
                                                        Call WriteToLog(Err.Number, Err.Description, strModuleName, "GetPrinterInfo-Description")
                                                    End If


                                                    Err.Clear()
                                                    ' One new row per printer, tagged with the host
                                                    ' row's domain and host name.
                                                    rsReportList.AddNew()
                                                    rsReportList("DomainName") = strDomain
                                                    rsReportList("Host Name") = strServer
                                                    rsReportList("Printer Name") = bstrPrinterName
                                                    rsReportList("Description") = bstrPrinterDescription

                                                    rsReportList("Location") = bstrPrinterLocation
                                                    rsReportList("Share Name") = bstrPrinterShareName
                                                    rsReportList("Port Name") = bstrPortName
                                                    rsReportList("Driver Name") = bstrDriverName


                                                    Err.Clear()
                                                    ' If Update fails, the error is logged and
                                                    ' CancelUpdate drops the pending row, so the next
                                                    ' AddNew starts from a clean state.
                                                    rsReportList.Update()

                                                    If Err.Number <> 0 Then
                                                        Call WriteToLog(Err.Number, Err.Description, strModuleName, "GetPrinterInfo")
                                                        rsReportList.CancelUpdate()
                                                    End If

                                                Else
                                                    ' Leaves this host's remaining printers; the outer
                                                    ' loop then advances the progress once more and
                                                    ' stops on the flag.
                                                    Exit For
                                                End If

                                            Next

                                        Else

                                            Call SetErrorInfo(strReportDBName, strServer, mstrTabName, "Printer Information", -1, "No Printer information available or WMI returned an error.", strModuleName, "GetPrinterInfo", "PrinterInfos", TimeStamp)

                                        End If

                                    End If

                                Else

                                    If Not IsNothing(strErrors) Then
                                        Call SetErrorInfo(strReportDBName, strServer, mstrTabName, _
                                        "Connect to computer", _
                                        strErrors(0), _
                                        strErrors(1), _
                                        strModuleName, _
                                        "GetPrinterInfo", "PrinterInfos", TimeStamp)
                                        strErrors = Nothing
                                    End If

                                End If

                            Else        ' no acknowledgement


                                Call SetErrorInfo(strReportDBName, strServer, mstrTabName, _
                                "Connect to computer", _
                                lngError, _
                                "Unable to bind to computer", _
                                strModuleName, _
                                "GetPrinterInfo", "PrinterInfos", TimeStamp)

                            End If    ''If PingResult Then

                            ' Progress advances once per host whatever the outcome, so it reaches
                            ' the count when every host has been visited.
                            lngPrgIndex = lngPrgIndex + 1
                            objProcessingDlg.SetProgress(lngPrgIndex, lngRecordCount)
                            rsPrinterInfo.MoveNext()
                        End While

                        ' The host list recordset is closed before its connection.
                        If BackEndDatabase = DBType.DBAccess Then
                            CloseRecordset(rsPrinterInfo)
                        Else
                            CloseRecordsetEx(rsPrinterInfo)
                        End If
                    End If

                    If BackEndDatabase = DBType.DBAccess Then
                        Call CloseConnection(cnPrinterInfo)
                    Else
                        Call CloseDBConnectionEx(cnPrinterInfo)
                    End If
                End If

                If BackEndDatabase = DBType.DBAccess Then
                    CloseRecordset(rsReportList)
                Else
                    CloseRecordsetEx(rsReportList)
                End If
            End If

            If BackEndDatabase = DBType.DBAccess Then
                Call CloseConnection(cnReportList)
            Else
                Call CloseDBConnectionEx(cnReportList)
            End If
        End If

        ' Releases the WMI COM references held from the last host.
        oWMILocator = Nothing

        oWMIQueryResultCollection = Nothing

        oWMIObjectInstance = Nothing


        ' These close calls run whether or not the nested block ran. They cover objects that
        ' opened when a later open failed, such as cnPrinterInfo when the report recordset did not
        ' open.
        If rsReportList IsNot Nothing Then

            If BackEndDatabase = DBType.DBAccess Then
                CloseRecordset(rsReportList)
            Else
                CloseRecordsetEx(rsReportList)
            End If
        End If

        If rsPrinterInfo IsNot Nothing Then

            If BackEndDatabase = DBType.DBAccess Then
                CloseRecordset(rsPrinterInfo)
            Else
                CloseRecordsetEx(rsPrinterInfo)
            End If
        End If

        If cnReportList IsNot Nothing Then

            If BackEndDatabase = DBType.DBAccess Then
                CloseConnection(cnReportList)
            Else
                CloseDBConnectionEx(cnReportList)
            End If
        End If

        If cnPrinterInfo IsNot Nothing Then

            If BackEndDatabase = DBType.DBAccess Then
                CloseConnection(cnPrinterInfo)
            Else
                CloseDBConnectionEx(cnPrinterInfo)
            End If
        End If

        oColWMINetworkAdapters = Nothing

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It enables progress and cancellation on the sender, marks the
    ''' collection canceled if a cancel is already pending, and otherwise collects for the
    ''' "Printers" tab.
    ''' </summary>
    Private Sub mBackGroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mBackGroundWorker.DoWork
        mBackGroundWorker = CType(sender, BackgroundWorker)
        mBackGroundWorker.WorkerReportsProgress = True
        mBackGroundWorker.WorkerSupportsCancellation = True

        If mBackGroundWorker.CancellationPending Then
            mblnReportCollectionCanceled = True
        Else
            Select Case mstrTabName
                Case "Printers"

                    GetPrinterInfo(miScanOption, mstrReportDBName)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Closes the dialog in both cases, but writes the status only when the worker was not
    ''' canceled, using the same "D"/"C" rule as the schedule path in PrepareReport.
    ''' </summary>
    Private Sub mBackGroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mBackGroundWorker.RunWorkerCompleted
        Dim strDate As String = String.Empty
        If e.Cancelled Then

            objProcessingDlg.CloseDialog()
        Else

            objProcessingDlg.CloseDialog()
            If mblnReportCollectionCanceled = False Then
                mblnReportCollectionComplete = True
            End If


            Dim strReportStatus As String = "D"
            If mblnReportCollectionComplete = False Then

                strReportStatus = "C"

            End If

            strDate = Format(Date.Now(), "dd MMM, yyyy, hh:mm:ss tt")

            SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, "PrinterInfos", TimeStamp, strDate)

        End If
    End Sub
End Class
