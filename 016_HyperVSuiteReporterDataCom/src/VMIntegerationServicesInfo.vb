' Collects the state of each Hyper-V virtual machine and its integration service values (operating
' system shutdown, time synchronization, data exchange, heartbeat, backup) over WMI, and appends
' one row per VM to the IntegrationServices report table. A caller sets the credential, host, VM
' and path properties, then calls CollectData, which creates and shows the modal progress dialog.
' PrepareReport uses that dialog: it picks a domain-wide, whole-host or single-VM collector from
' the resource type, then records a done or canceled collection status. The three collectors share
' one probe sequence: ping, check the host is a hosting system, read its Windows version to pick
' the virtualization namespace, connect, then read every VM's state. Cancellation travels from the
' dialog's event into mblnReportCollectionCanceled, which the collectors poll while pumping
' pending UI messages.
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Management
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Hyper_V_Suite_Common


''' <summary>
''' The ProgId attribute registers the class for COM under that name, so COM clients can create it
''' without referencing the .NET type directly.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.VMIntegerationServicesInfo")> Public Class VMIntegerationServicesInfo
    Inherits DataCollectionBase
        ''' <summary>
        ''' Passed as the module argument to every WriteToLog and SetErrorInfo call, so each logged
        ''' error can be traced to this collector.
        ''' </summary>
        Private Const mstrModuleName As String = "DataCollection-VMIntegerationServicesInfo"    'Name of the DataCollector class module
        ''' <summary>
        ''' Declared WithEvents so that CancelProcessing can handle the dialog's cancel event
        ''' through a Handles clause. It is created in CollectData and used by every later method,
        ''' so CollectData must run before PrepareReport or any collector.
        ''' </summary>
        Private WithEvents objProcessingDlg As ProcessCntrlDlg
        ''' <summary>
        ''' Only the domain collector reads this, and only for scan option 2, where it narrows the
        ''' computer list to one scan profile.
        ''' </summary>
        Private m_ScanProfileName As String
        Private mobjDataAccess As Object
        Dim mintCount As Integer
        ''' <summary>
        ''' Only read in the domain collector when the scan option is 0. A value of 0 re-enumerates
        ''' the domain's computers into tblServers before reading them. Any other value reads
        ''' tblADServers as it already stands.
        ''' </summary>
        Private _EnumMode As Integer
        Public Property EnumMode() As Integer
            Get
                EnumMode = _EnumMode
            End Get
            Set(ByVal Value As Integer)
                _EnumMode = Value
            End Set
        End Property
        ''' <summary>
        ''' Starts as an empty list. The setter may replace it with Nothing, and PrepareReport
        ''' treats Nothing the same as an empty list, so the whole host is scanned in both cases.
        ''' </summary>
        Dim migTVScheduleVMCollection As New List(Of String)
        Public WriteOnly Property ScheduleVMCollection() As List(Of String)
            Set(ByVal value As List(Of String))
                migTVScheduleVMCollection = value
            End Set
        End Property
        ''' <summary>
        ''' This method will set connection manager connected host, but when lauching this from Scheduled task to populate scan profile options,
        ''' we should send the connection object from SELLETO Scheduled task option.
        ''' </summary>
        Public WriteOnly Property ConnectionMGRObject() As Object
            Set(value As Object)
                mobjDataAccess = value
            End Set
        End Property

        ''' <summary>
        ''' The setter writes both the inherited instance path and the global path, so code that
        ''' reads only gstrAppPath sees the same folder.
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
                'Assign the parameter value to the class variable.
                mstrErrorLogFile = Value
            End Set
        End Property
        Public WriteOnly Property HostName() As String
            Set(ByVal Value As String)
                'Assign the parameter value to the class variable.
                mstrHostName = Value
            End Set
        End Property
        Public WriteOnly Property VMName() As String
            Set(ByVal Value As String)
                'Assign the parameter value to the class variable.
                mstrVMName = Value
            End Set
        End Property
        Public WriteOnly Property ConnectAsPassword() As String
            Set(ByVal Value As String)
                'Assign the parameter value to the class variable.
                mstrPassword = Value
            End Set
        End Property

        Public WriteOnly Property DomainName() As String
            Set(ByVal Value As String)
                'Assign the parameter value to the class variable.
                mstrDomainName = Value
            End Set
        End Property

        Public WriteOnly Property ConnectAsUser() As String
            Set(ByVal Value As String)
                'Assign the parameter value to the class variable.
                mstrUserName = Value
            End Set
        End Property

        ''' <summary>
        ''' Adds a backslash only when the path does not already end in one. "C:\App" with "a.mdb"
        ''' and "C:\App\" with "a.mdb" both give "C:\App\a.mdb". An empty path gives "\a.mdb",
        ''' because Right of "" is "" and so the separator is added. The ByRef argument is only
        ''' read.
        ''' </summary>
        Public Function CurrentPath(ByRef strFileName As String) As String
            CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
        End Function

        ''' <summary>
        ''' Stores the request parameters in inherited fields so PrepareReport and the collectors
        ''' can read them later, then blocks on the modal progress dialog. Errors are logged rather
        ''' than raised to the caller.
        ''' </summary>
        Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
            Const mstrMethodName As String = "CollectData"
            On Error GoTo ErrorHandler

            mstrReportID = strReportID
            mClientWndHandle = lngWndHandle
            miScanOption = iScanOption
            mstrReportDBName = strDatabaseName
            mstrResourceName = strResourceName
            mstrTabName = strTabName
            m_ScanProfileName = strScanProfileName
            ' The dialog and its progress form are created fresh on each call, so state from a
            ' previous run is never reused. The progress form is disposed only after ShowDialog
            ' returns.
            objProcessingDlg = New ProcessCntrlDlg
            Dim objDataCollector As New ProgressDialog
            'Load progress dialog and start processing
            objProcessingDlg.ProgressDialog = objDataCollector
            'Provide reference of this dialog to Data collection class
            objProcessingDlg.DataCollectorObject() = Me
            'Set Schedule mode based on window handle passed
            objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)
            'Display Cancel button for Interactive mode
            objProcessingDlg.ShowCancelButton(True)
            objProcessingDlg.CancelButtonEnabled = True
            objProcessingDlg.ShowDialog()
            objDataCollector.Dispose()
            Exit Sub
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, mstrModuleName, mstrMethodName)
        End Sub
        ''' <summary>
        ''' Dispatches collection for the tab, closes the dialog, then writes the collection status
        ''' against the domain, host or VM name, whichever matches the resource type. Any error is
        ''' logged, the dialog is closed, and control resumes at ExitProcedure, so the cursor is
        ''' still restored.
        ''' </summary>
        Public Sub PrepareReport()
            Const mstrMethodName As String = "PrepareReport"
            On Error GoTo ErrorHandler
            Dim strMsg As String = String.Empty
            'Enable the Processing dialog cancel button
            objProcessingDlg.EnableCancelButton(True)
            objProcessingDlg.SetReportDescription("Preparing to collect report...")
            ' The default cursor is shown while the dialog is active. ExitProcedure switches back
            ' to the wait cursor on every exit path, the error path included.
            Cursor.Current = Cursors.Default
            Dim strCollectionStatus As String
            ' Only the Summary tab collects data. Any other tab name skips collection but still
            ' falls through to the status update below.
            Select Case mstrTabName.Trim
                Case "Summary"
                    ' The flags are tested in order, so the domain check wins if more than one is
                    ' set.
                    If IS_RESOURCE_DOMAIN Then
                        GetIntegerationServicesReport(miScanOption, mstrReportDBName)
                    ElseIf IS_RESOURCE_HOST Then
                        ' With scheduled VM names present, each name is written into the
                        ' mstrVMName field in turn, because the single-VM collector reads its
                        ' target from that field. After the loop the field holds the last name,
                        ' but the status below uses mstrHostName for host resources.
                        If Not IsNothing(migTVScheduleVMCollection) Then
                            If migTVScheduleVMCollection.Count >= 1 Then
                                For Each strVMName As String In migTVScheduleVMCollection
                                    mstrVMName = strVMName
                                    GetIntegerationServicesReportforVM(mstrReportDBName)
                                Next
                            Else
                                GetIntegerationServicesReportForHost(mstrReportDBName)
                            End If
                        Else
                            GetIntegerationServicesReportForHost(mstrReportDBName)
                        End If
                    ElseIf IS_RESOURCE_VM Then
                        GetIntegerationServicesReportforVM(mstrReportDBName)
                    End If
                Case Else
            End Select


            objProcessingDlg.CloseDialog()
            ' Mark report collection status as Complete
            If Not mblnReportCollectionCanceled Then
                mblnReportCollectionComplete = True
            End If

            'Report collection status
            strCollectionStatus = "D"

            If Not mblnReportCollectionComplete Then
                strCollectionStatus = "C"
            End If

            ' The message text uses a two-digit day, abbreviated month, four-digit year, and
            ' 12-hour time with an AM/PM designator, all taken from the current local clock.
            strMsg = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
            If IS_RESOURCE_DOMAIN Then
                mWMIFunctions.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strCollectionStatus, "IntegrationServices", TimeStamp, strMsg)
            ElseIf IS_RESOURCE_HOST Then
                mWMIFunctions.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strCollectionStatus, "IntegrationServices", TimeStamp, strMsg)
            ElseIf IS_RESOURCE_VM Then
                mWMIFunctions.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strCollectionStatus, "IntegrationServices", TimeStamp, strMsg)
            End If
ExitProcedure:
            Cursor.Current = Cursors.WaitCursor
            Exit Sub
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, mstrModuleName, mstrMethodName)
            objProcessingDlg.CloseDialog()
            Resume ExitProcedure
        End Sub
        ''' <summary>
        ''' Fired by the dialog's cancel button. Every collector checks this flag between items, so
        ''' the item being processed finishes before collection stops.
        ''' </summary>
        Private Sub CancelProcessing() Handles objProcessingDlg.onReportCollectionCanceled
            'Set cancel processing status
            mblnReportCollectionCanceled = True
        End Sub

        ''' <summary>
        ''' Walks the computer list for a domain, scan option and scan profile, and for each
        ''' reachable Hyper-V host adds one row per VM. It reads the list through one connection and
        ''' writes through a second one. Errors for one host are recorded against that host and the
        ''' loop moves on. Errors outside the loop are only logged.
        ''' </summary>
        Private Sub GetIntegerationServicesReport(ByVal iscanoption As Short, ByVal strdatabase As String)
            Dim strActSQLTable As String
            Dim objRS As Object = Nothing
            Dim objConnection As Object = Nothing
            Dim objADComputersConnection As Object = Nothing
            Dim rsADComputers As Object = Nothing
            Dim strDomainName As String
            Dim blnConnectionExists As Boolean
            Dim blnADComputersConnectionExists As Boolean
            Dim blnRSADComputersOpend As Boolean
            Dim blnRSObjectOpend As Boolean
            Dim iCount As Integer
            Dim iMaxCount As Integer
            Dim strSQLCmd As String, strVMName As String = ""
            Dim strOSVer As String, strDomainController As String = ""
            Dim strDomain As String

            Dim H = New Dictionary(Of String, String)
            Dim lblnIsHostingComputerSystem As Boolean
            ' This local shadows the inherited host-name field, so the host read from each row
            ' never changes the field that PrepareReport uses later.
            Dim mstrHostName As String = String.Empty
            Dim strOSShutdown As String = String.Empty
            Dim strTimeSync As String = String.Empty
            Dim strDataExchange As String = String.Empty
            Dim strHeartBeat As String = String.Empty
            Dim strBackup As String = String.Empty
            Dim straDminstration() As String = Nothing

            Dim objPath As ManagementPath
            Dim objScope As ManagementScope = Nothing
            Dim dicCollectionOS As Generic.Dictionary(Of String, LoggedOnUsersDetails)
            Dim enConnectionStatus As ConMGRConnectionStatus
            Try
                enConnectionStatus = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
                ' The base filter on the computer list. For option 2 it becomes, for example,
                ' "DomainName = " & Quotes(domain) & " AND [Profile Name] = " & Quotes(profile),
                ' so only that profile's computers are read.
                strDomain = "DomainName = " & mGlob.Quotes(mstrDomainName)
                ' Scan option 0 reads the single-domain list, option 1 reads the multiple-domain
                ' summary list, and option 2 reads the scan-profile list. Every table name carries
                ' the IntegrationServices prefix for the current TimeStamp.
                If iscanoption = 0 Then
                    If EnumMode = 0 Then
                        'Get current computer list information in the specified domain
                        mWMIFunctions.GetComputersInDomain(mstrDomainName, strdatabase, "IntegrationServices", TimeStamp)
                        strDomainName = strdatabase
                        strActSQLTable = mGlob.GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblServers"
                    Else
                        strDomainName = strdatabase
                        strActSQLTable = mGlob.GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblADServers"
                    End If
                ElseIf iscanoption = 1 Then
                    'For Multiple Domains Scan option
                    strDomainName = strdatabase
                    strActSQLTable = mGlob.GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblDomainSummaryHostsList"
                ElseIf iscanoption = 2 Then
                    'Get data from the selected scan profile
                    'Specify query to open computers list for the selected domain and mapped scan profile
                    strDomainName = strdatabase
                    strActSQLTable = mGlob.GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblProfileComputerList"
                    strDomain = strDomain & " AND [Profile Name] = " & mGlob.Quotes(m_ScanProfileName)
                End If
                strSQLCmd = "SELECT * from " & strActSQLTable & " WHERE " & strDomain
                ' The record count uses the same table and filter as the query, so the progress
                ' bar maximum matches the number of loop iterations.
                iMaxCount = mWMIFunctions.GetRecordCount(strActSQLTable, strdatabase, "IntegrationServices", strDomain)
                objProcessingDlg.SetMaxProgressBarValue(iMaxCount)
                objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
                iCount = 0
                objProcessingDlg.SetProgress(iCount, iMaxCount)
                If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then
                    blnConnectionExists = mGlob.OpenConnection(objConnection, strdatabase)
                    ' The "where 1=2" condition returns no rows, only the column layout of
                    ' tblIntegerationServices. The recordset then serves purely for AddNew and
                    ' Update. For Access it is forward-only with optimistic locking on a
                    ' client-side cursor, while the computer-list recordset is opened read-only.
                    blnRSObjectOpend = mGlob.OpenRecordSet(objRS, "select * from " & mGlob.GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblIntegerationServices where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                    'Open second database connection to avoid cursor fall back
                    blnADComputersConnectionExists = mGlob.OpenConnection(objADComputersConnection, strdatabase)
                    blnRSADComputersOpend = mGlob.OpenRecordSet(rsADComputers, strSQLCmd, objADComputersConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                Else
                    blnConnectionExists = mGlob.OpenDBConnectionEx(objConnection, strdatabase)
                    blnRSObjectOpend = mGlob.OpenRecordsetEx(objConnection, objRS, "select * from " & mGlob.GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblIntegerationServices where 1=2")
                    blnADComputersConnectionExists = mGlob.OpenDBConnectionEx(objADComputersConnection, strdatabase)
                    blnRSADComputersOpend = mGlob.OpenRecordsetEx(objADComputersConnection, rsADComputers, strSQLCmd)
                End If

                ' The nested flags make sure each close below runs only for an object that
                ' actually opened. The writer connection is closed last because both recordsets
                ' depend on an open connection.
                If blnConnectionExists Then
                    If blnRSObjectOpend Then
                        If blnADComputersConnectionExists Then
                            If blnRSADComputersOpend Then
                                ' Cancel is checked once per host, so the host being processed
                                ' finishes its VMs first.
                                While Not mblnReportCollectionCanceled And Not rsADComputers.EOF
                                    Try
                                        ' GetInputState is non-zero only when input is waiting, so
                                        ' DoEvents runs only then. This keeps the cancel button
                                        ' responsive without pumping messages on every iteration.
                                        If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                                        objScope = Nothing
                                        objPath = Nothing
                                        dicCollectionOS = Nothing


                                        mstrHostName = rsADComputers("Host Name").Value
                                        strDomainController = rsADComputers("Domain Name").Value

                                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrDomainName), vbNewLine, mstrHostName))
                                        Dim intIsHostPinging As Long = 0
                                        ' The ping result code is returned through
                                        ' intIsHostPinging and is recorded as the error number
                                        ' when the host cannot be reached.
                                        If mWMIFunctions.IsHostPinging(mstrHostName, intIsHostPinging) = True Then
                                            'Check is host managing WMI
                                            lblnIsHostingComputerSystem = mWMIFunctions.IsHostingComputerSystem(mstrHostName, mstrUserName, mstrPassword, strDomainController)
                                            ' A host that is not a hosting system jumps to the end
                                            ' of the inner Try. Control still reaches nxtprocess,
                                            ' so the progress count and MoveNext happen for it
                                            ' too.
                                            If Not lblnIsHostingComputerSystem Then GoTo nxt
                                            strOSVer = mWMIFunctions.GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)
                                            ' Windows versions beginning 6.0 or 6.1 use the
                                            ' root\virtualization namespace. Every other version
                                            ' uses root\virtualization\v2. For example, "6.3.9600"
                                            ' gets the v2 namespace.
                                            If strOSVer.StartsWith("6.0") Or strOSVer.StartsWith("6.1") Then
                                                objScope = New ManagementScope("\\" & mstrHostName & "\root\virtualization")
                                            Else
                                                objScope = New ManagementScope("\\" & mstrHostName & "\root\virtualization\v2")
                                            End If
                                            ' Explicit credentials are set only when both a user
                                            ' and a password are given and the target is not this
                                            ' machine. WMI rejects explicit credentials on local
                                            ' connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not mstrHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                'Set Connection options and also verify remote host is pinging or not
                                                objScope.Options.Username = mstrUserName
                                                objScope.Options.Password = mstrPassword
                                            End If
                                            objScope.Connect()
                                            If objScope.IsConnected Then
                                                ' GetVMState returns a dictionary from VM name to
                                                ' state text. An entry named the same as the host,
                                                ' compared case-insensitively, is skipped below so
                                                ' the host itself is never reported as a VM.
                                                H = mWMIFunctions.GetVMState(mstrHostName, mstrUserName, mstrPassword, strOSVer, , Nothing)
                                                If H IsNot Nothing Then
                                                    If H.Count > 0 Then
                                                        For Each x As KeyValuePair(Of String, String) In H
                                                            strVMName = x.Key
                                                            If Not String.Equals(strVMName, mstrHostName, StringComparison.InvariantCultureIgnoreCase) Then

                                                                'Add new record to the table  
                                                                objRS.AddNew()

                                                                'Read data
                                                                'Add domain name and computer name information
                                                                objRS("DomainName").Value = strDomainController
                                                                straDminstration = Nothing : ReDim straDminstration(0) : straDminstration(0) = strVMName
                                                                ' The service values are cleared for each VM, so a
                                                                ' VM that is not running stores empty strings
                                                                ' instead of the previous VM's values.
                                                                strOSShutdown = "" : strTimeSync = "" : strDataExchange = "" : strHeartBeat = "" : strBackup = ""
                                                                ' Integration service details are queried only for
                                                                ' VMs whose state is exactly "Running". Other states
                                                                ' are recorded with their state text alone.
                                                                If x.Value = "Running" Then
                                                                    mWMIFunctions.GetVMIntegerationServices(mstrHostName, strVMName, mstrUserName, mstrPassword, strOSShutdown, strTimeSync, strDataExchange, strHeartBeat, strBackup)
                                                                End If
                                                                objRS("Host Name").Value = mstrHostName
                                                                objRS("VM Name").Value = strVMName
                                                                objRS("State").Value = x.Value
                                                                objRS("Operating system shutdown").Value = strOSShutdown
                                                                objRS("Time synchronization").Value = strTimeSync
                                                                objRS("Data Exchange").Value = strDataExchange
                                                                objRS("Heartbeat").Value = strHeartBeat
                                                                objRS("Backup (Volume snapshot)").Value = strBackup
                                                                objRS("Status Recorded as on").Value = Date.Now

                                                                ' Each VM is written with its own Update, so rows
                                                                ' already saved for a host remain if a later VM
                                                                ' raises an error.
                                                                objRS.Update()
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                            ' A successful host leaves the Try here. A failed ping
                                            ' falls through the Else branch instead. Both paths,
                                            ' and the Catch path, reach nxtprocess, so every row
                                            ' advances the progress bar and calls MoveNext, which
                                            ' the loop needs in order to end.
                                            GoTo nxtprocess
                                        Else
                                            mWMIFunctions.SetErrorInfo(strdatabase, mstrHostName, mstrTabName, mstrTabName, intIsHostPinging, "Unable to Bind to computer", mstrModuleName, "GetCurrentStatusReport", "IntegrationServices", TimeStamp)
                                        End If
nxt:
                                    Catch exp As Exception
                                        ' Errors while probing or writing one host are recorded
                                        ' against that host, and the loop then continues with the
                                        ' next computer.
                                        mWMIFunctions.SetErrorInfo(strdatabase, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetCurrentStatusReport", "IntegrationServices", TimeStamp)
                                        WriteToLog(Err.Number, exp.Message & " - " & mstrHostName, mstrModuleName, "GetIntegerationServicesReport1")
                                    End Try
nxtprocess:
                                    iCount = iCount + 1
                                    objProcessingDlg.SetProgress(iCount, iMaxCount)
                                    rsADComputers.MoveNext()
                                End While
                                ' Access objects are closed with the ADO-style helpers and other
                                ' back ends with the Ex helpers, matching the helpers used to open
                                ' them.
                                If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then
                                    mGlob.CloseRecordset(rsADComputers, True)
                                Else
                                    mGlob.CloseRecordsetEx(rsADComputers)
                                End If
                            End If
                            If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then
                                mGlob.CloseConnection(objADComputersConnection)
                            Else
                                mGlob.CloseDBConnectionEx(objADComputersConnection)
                            End If
                        End If

                        If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then
                            mGlob.CloseRecordset(objRS, True)
                        Else
                            mGlob.CloseRecordsetEx(objRS)
                        End If
                    Else
                        ' The writer recordset failed to open, but the reader side may have
                        ' opened, so it is closed here on its own flags.
                        If blnRSADComputersOpend Then
                            If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then
                                mGlob.CloseRecordset(rsADComputers, True)
                            Else
                                mGlob.CloseRecordsetEx(rsADComputers)
                            End If
                        End If
                        If blnADComputersConnectionExists Then
                            If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then
                                mGlob.CloseConnection(objADComputersConnection)
                            Else
                                mGlob.CloseDBConnectionEx(objADComputersConnection)
                            End If
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then
                        mGlob.CloseConnection(objConnection)
                    Else
                        mGlob.CloseDBConnectionEx(objConnection)
                    End If
                End If

            Catch exp As Exception
                WriteToLog(Err.Number, exp.Message, mstrModuleName, "GetIntegerationServicesReport2")
            End Try
        End Sub
        ''' <summary>
        ''' Reports every VM on the single host in mstrHostName. It probes the host first and sizes
        ''' the progress bar from the VM count, then writes one row per VM through a schema-only
        ''' recordset. An unreachable host is recorded as an error and nothing is written. An empty
        ''' VM list ends the method before any database work.
        ''' </summary>
        Private Sub GetIntegerationServicesReportForHost(ByVal strdatabase As String)
            Dim objRS As Object = Nothing
            Dim objConnection As Object = Nothing
            Dim strDomainName As String
            Dim blnConnectionExists As Boolean
            Dim blnRSObjectOpend As Boolean
            Dim iCount As Integer
            Dim iMaxCount As Integer
            Dim strVMName As String = ""
            Dim strOSVer As String

            Dim H = New Dictionary(Of String, String)
            Dim lblnIsHostingComputerSystem As Boolean
            Dim mstrHostName As String = String.Empty
            Dim strOSShutdown As String = String.Empty
            Dim strTimeSync As String = String.Empty
            Dim strDataExchange As String = String.Empty
            Dim strHeartBeat As String = String.Empty
            Dim strBackup As String = String.Empty
            Dim straDminstration() As String = Nothing

            Dim objPath As ManagementPath
            Dim objScope As ManagementScope = Nothing
            Dim enConnectionStatus As ConMGRConnectionStatus

            Try
                enConnectionStatus = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
                Dim intIsHostPinging As Long = 0
                objScope = Nothing
                objPath = Nothing

                ' Copies the fields into locals so the rest of the method works on fixed values
                ' for the one host.
                mstrHostName = Me.mstrHostName
                strDomainName = mstrDomainName
                If mWMIFunctions.IsHostPinging(mstrHostName, intIsHostPinging) = True Then
                    'Check is host managing WMI
                    lblnIsHostingComputerSystem = mWMIFunctions.IsHostingComputerSystem(mstrHostName, mstrUserName, mstrPassword, strDomainName)
                    If lblnIsHostingComputerSystem Then
                        strOSVer = mWMIFunctions.GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)
                        If strOSVer.StartsWith("6.0") Or strOSVer.StartsWith("6.1") Then
                            objScope = New ManagementScope("\\" & mstrHostName & "\root\virtualization")
                        Else
                            objScope = New ManagementScope("\\" & mstrHostName & "\root\virtualization\v2")
                        End If
                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not mstrHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                            'Set Connection options and also verify remote host is pinging or not
                            objScope.Options.Username = mstrUserName
                            objScope.Options.Password = mstrPassword
                        End If
                        objScope.Connect()
                        If objScope.IsConnected Then
                            H = mWMIFunctions.GetVMState(mstrHostName, mstrUserName, mstrPassword, strOSVer, , Nothing)
                            If H IsNot Nothing AndAlso H.Count > 0 Then
                                ' The progress maximum is H.Count, which includes a host-named
                                ' entry if GetVMState returns one. The count is still advanced for
                                ' that entry, so the bar reaches its maximum. For example, three
                                ' VMs set the maximum to 3.
                                iMaxCount = H.Count
                            Else
                                Exit Sub
                            End If
                        End If
                    End If
                Else
                    mWMIFunctions.SetErrorInfo(strdatabase, mstrHostName, mstrTabName, mstrTabName, intIsHostPinging, "Unable to Bind to computer", mstrModuleName, "GetIntegerationServicesReportForHost", "IntegrationServices", TimeStamp)
                    Exit Sub
                End If

                objProcessingDlg.SetMaxProgressBarValue(iMaxCount)
                objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
                iCount = 0
                objProcessingDlg.SetProgress(iCount, iMaxCount)


                If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then

                    blnConnectionExists = mGlob.OpenConnection(objConnection, strdatabase)
                    blnRSObjectOpend = mGlob.OpenRecordSet(objRS, "select * from " & mGlob.GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblIntegerationServices where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    blnConnectionExists = mGlob.OpenDBConnectionEx(objConnection, strdatabase)
                    blnRSObjectOpend = mGlob.OpenRecordsetEx(objConnection, objRS, "select * from " & mGlob.GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblIntegerationServices where 1=2")
                End If
                If blnConnectionExists Then

                    If blnRSObjectOpend Then
                        Try
                            If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()

                            ' A single Try wraps the whole loop, so an error on one VM records the
                            ' error against the host and stops the remaining VMs. Rows already
                            ' updated stay in the table.
                            For Each x As KeyValuePair(Of String, String) In H
                                If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                                ' After a cancel, the loop still runs through the remaining
                                ' entries but writes nothing and stops advancing the progress
                                ' count.
                                If Not mblnReportCollectionCanceled Then

                                    strVMName = x.Key
                                    If Not String.Equals(strVMName, mstrHostName, StringComparison.InvariantCultureIgnoreCase) Then

                                        'Add new record to the table  
                                        objRS.AddNew()

                                        'Read data
                                        'Add domain name and computer name information
                                        objRS("DomainName").Value = strDomainName
                                        straDminstration = Nothing : ReDim straDminstration(0) : straDminstration(0) = strVMName
                                        strOSShutdown = "" : strTimeSync = "" : strDataExchange = "" : strHeartBeat = "" : strBackup = ""
                                        ' Only a VM in the exact "Running" state has its
                                        ' integration services queried. Other VMs keep the empty
                                        ' values set just above.
                                        If x.Value = "Running" Then
                                            mWMIFunctions.GetVMIntegerationServices(mstrHostName, strVMName, mstrUserName, mstrPassword, strOSShutdown, strTimeSync, strDataExchange, strHeartBeat, strBackup)
                                        End If
                                        objRS("Host Name").Value = mstrHostName
                                        objRS("VM Name").Value = strVMName
                                        objRS("State").Value = x.Value
                                        objRS("Operating system shutdown").Value = strOSShutdown
                                        objRS("Time synchronization").Value = strTimeSync
                                        objRS("Data Exchange").Value = strDataExchange
                                        objRS("Heartbeat").Value = strHeartBeat
                                        objRS("Backup (Volume snapshot)").Value = strBackup
                                        objRS("Status Recorded as on").Value = Date.Now

                                        objRS.Update()
                                    End If


                                    iCount = iCount + 1
                                    objProcessingDlg.SetProgress(iCount, iMaxCount)
                                End If
                            Next

                        Catch exp As Exception
                            mWMIFunctions.SetErrorInfo(strdatabase, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetIntegerationServicesReportForHost", "IntegrationServices", TimeStamp)

                            WriteToLog(Err.Number, exp.Message & " - " & mstrHostName, mstrModuleName, "GetIntegerationServicesReportForHost1")
                        End Try

                        If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then
                            mGlob.CloseRecordset(objRS, True)
                        Else
                            mGlob.CloseRecordsetEx(objRS)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then
                        mGlob.CloseConnection(objConnection)
                    Else
                        mGlob.CloseDBConnectionEx(objConnection)
                    End If
                End If

            Catch exp As Exception
                WriteToLog(Err.Number, exp.Message, mstrModuleName, "GetIntegerationServicesReportForHost2")
            End Try
        End Sub
        ''' <summary>
        ''' Reports one VM, named by the mstrVMName field, on the host in mstrHostName. It probes
        ''' the host and reads every VM's state, then writes at most one row. PrepareReport calls it
        ''' once per scheduled VM name, so each call pings and connects to the host again.
        ''' </summary>
        Private Sub GetIntegerationServicesReportforVM(ByVal strdatabase As String)
            Dim objRS As Object = Nothing
            Dim objConnection As Object = Nothing
            Dim strDomainName As String
            Dim blnConnectionExists As Boolean
            Dim blnRSObjectOpend As Boolean
            Dim iCount As Integer
            Dim iMaxCount As Integer
            Dim strOSVer As String

            Dim H = New Dictionary(Of String, String)
            Dim lblnIsHostingComputerSystem As Boolean
            Dim mstrHostName As String = String.Empty
            ' These locals copy the fields, so the field assignment PrepareReport makes before
            ' each call decides which VM is reported.
            Dim mstrVMName As String = String.Empty
            Dim strOSShutdown As String = String.Empty
            Dim strTimeSync As String = String.Empty
            Dim strDataExchange As String = String.Empty
            Dim strHeartBeat As String = String.Empty
            Dim strBackup As String = String.Empty
            Dim straDminstration() As String = Nothing

            Dim objPath As ManagementPath
            Dim objScope As ManagementScope = Nothing
            Dim enConnectionStatus As ConMGRConnectionStatus

            Try
                enConnectionStatus = ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
                Dim intIsHostPinging As Long = 0
                objScope = Nothing
                objPath = Nothing

                mstrHostName = Me.mstrHostName
                strDomainName = mstrDomainName
                mstrVMName = Me.mstrVMName
                If mWMIFunctions.IsHostPinging(mstrHostName, intIsHostPinging) = True Then
                    'Check is host managing WMI
                    lblnIsHostingComputerSystem = mWMIFunctions.IsHostingComputerSystem(mstrHostName, mstrUserName, mstrPassword, strDomainName)
                    If lblnIsHostingComputerSystem Then
                        strOSVer = mWMIFunctions.GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)
                        If strOSVer.StartsWith("6.0") Or strOSVer.StartsWith("6.1") Then
                            objScope = New ManagementScope("\\" & mstrHostName & "\root\virtualization")
                        Else
                            objScope = New ManagementScope("\\" & mstrHostName & "\root\virtualization\v2")
                        End If
                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not mstrHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                            'Set Connection options and also verify remote host is pinging or not
                            objScope.Options.Username = mstrUserName
                            objScope.Options.Password = mstrPassword
                        End If
                        objScope.Connect()
                        If objScope.IsConnected Then
                            H = mWMIFunctions.GetVMState(mstrHostName, mstrUserName, mstrPassword, strOSVer, , Nothing)
                            If H IsNot Nothing AndAlso H.Count > 0 Then
                                ' Only one VM is written, so the progress maximum is 1 whatever
                                ' the host's VM count.
                                iMaxCount = 1
                            Else
                                Exit Sub
                            End If
                        Else

                            ' A failed namespace connection is recorded with a fixed message, and
                            ' the method ends before any database work.
                            mWMIFunctions.SetErrorInfo(strdatabase, mstrHostName, mstrTabName, mstrTabName, Err.Number, "Unable to connect to the WMI namespace", mstrModuleName, "GetIntegerationServicesReportforVM", "IntegrationServices", TimeStamp)
                            Exit Sub
                        End If
                    End If
                Else
                    mWMIFunctions.SetErrorInfo(strdatabase, mstrHostName, mstrTabName, mstrTabName, intIsHostPinging, "Unable to Bind to computer", mstrModuleName, "GetIntegerationServicesReportforVM", "IntegrationServices", TimeStamp)
                    Exit Sub
                End If

                objProcessingDlg.SetMaxProgressBarValue(iMaxCount)
                objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrVMName) & "...")
                iCount = 0
                objProcessingDlg.SetProgress(iCount, iMaxCount)


                If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then

                    blnConnectionExists = mGlob.OpenConnection(objConnection, strdatabase)
                    blnRSObjectOpend = mGlob.OpenRecordSet(objRS, "select * from " & mGlob.GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblIntegerationServices where 1=2", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    blnConnectionExists = mGlob.OpenDBConnectionEx(objConnection, strdatabase)
                    blnRSObjectOpend = mGlob.OpenRecordsetEx(objConnection, objRS, "select * from " & mGlob.GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblIntegerationServices where 1=2")
                End If
                If blnConnectionExists Then

                    If blnRSObjectOpend Then
                        Try
                            If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()

                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbNewLine, mstrVMName))


                            ' This comparison is ordinal and case-sensitive, unlike the
                            ' case-insensitive checks in the other two collectors. A VM whose name
                            ' differs from the host only in letter case is therefore still
                            ' written.
                            If Not String.Equals(mstrVMName, mstrHostName) And Not mblnReportCollectionCanceled Then

                                'Add new record to the table  
                                objRS.AddNew()

                                'Read data
                                'Add domain name and computer name information
                                objRS("DomainName").Value = strDomainName
                                straDminstration = Nothing : ReDim straDminstration(0) : straDminstration(0) = mstrVMName
                                strOSShutdown = "" : strTimeSync = "" : strDataExchange = "" : strHeartBeat = "" : strBackup = ""
                                ' H is indexed directly by the VM name. If the host reports no VM
                                ' with that name, the lookup throws, and the inner Catch records
                                ' the error against the host.
                                If H(mstrVMName).ToString = "Running" Then
                                    mWMIFunctions.GetVMIntegerationServices(mstrHostName, mstrVMName, mstrUserName, mstrPassword, strOSShutdown, strTimeSync, strDataExchange, strHeartBeat, strBackup)
                                End If
                                objRS("Host Name").Value = mstrHostName
                                objRS("VM Name").Value = mstrVMName
                                objRS("State").Value = H(mstrVMName).ToString()
                                objRS("Operating system shutdown").Value = strOSShutdown
                                objRS("Time synchronization").Value = strTimeSync
                                objRS("Data Exchange").Value = strDataExchange
                                objRS("Heartbeat").Value = strHeartBeat
                                objRS("Backup (Volume snapshot)").Value = strBackup
                                objRS("Status Recorded as on").Value = Date.Now

                                objRS.Update()

                                ' The progress count moves only when a row is written, so a
                                ' skipped or canceled VM leaves the bar at 0 of 1.
                                iCount = iCount + 1
                                objProcessingDlg.SetProgress(iCount, iMaxCount)
                            End If


                        Catch exp As Exception
                            ' The error is recorded against the host name, not the VM name, since
                            ' the VM name appears only in the log text of the call that follows.
                            mWMIFunctions.SetErrorInfo(strdatabase, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetIntegerationServicesReportforVM", "IntegrationServices", TimeStamp)

                            WriteToLog(Err.Number, exp.Message & " - " & mstrHostName, mstrModuleName, "GetIntegerationServicesReportForVM1")
                        End Try

                        If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then
                            mGlob.CloseRecordset(objRS, True)
                        Else
                            mGlob.CloseRecordsetEx(objRS)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = eBackEndDB.Access Then
                        mGlob.CloseConnection(objConnection)
                    Else
                        mGlob.CloseDBConnectionEx(objConnection)
                    End If
                End If

            Catch exp As Exception
                WriteToLog(Err.Number, exp.Message, mstrModuleName, "GetIntegerationServicesReportForVM2")

            End Try
        End Sub
    End Class
