' Collects environment settings from the registries of remote Windows hosts in one domain and
' stores one row per host in a report table, while a processing dialog shows progress and accepts
' a cancel request. CollectData stores the report parameters in fields, then shows a
' ProcessingDialog that has this object as its data collector. PrepareReport then runs
' GetEnvironMentInfo, on a BackgroundWorker when interactive or inline in schedule mode.
' GetEnvironMentInfo builds or selects a host list, checks each host, and calls
' StoreEnviornmentInfo to read the registry and insert the row. Every path ends by writing a "D"
' or "C" collection status. The cancel flag and the fields set in CollectData are shared by all of
' these steps.
Imports ARKWECommon

Public Class Environmentinfo
Inherits DataCollectionBase
    ''' <summary>
    ''' Passed as the class argument of every WriteToLog and SetErrorInfo call, so log entries from
    ''' this collector can be traced back to it.
    ''' </summary>
    Const strClassName = "EnvironmentInfoCollection"

    ''' <summary>
    ''' Declared WithEvents so that objProcessingDlg_onReportCollectionCanceled receives the
    ''' dialog's cancel event; CollectData creates a new dialog on every call.
    ''' </summary>
    WithEvents objProcessingDlg As ProcessingDialog

#Region "##########   variable Declaration ###################"

    ''' <summary>
    ''' This class's own worker field; GetEnvironMentInfo sets its progress and cancellation flags,
    ''' while PrepareReport starts the shared ProcessingDialog.mBackGroundWorker.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As New System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Backing fields for the three host-kind switches that are passed unchanged to the host-list
    ''' builders when the scan option is 0.
    ''' </summary>
    Private _DC As Boolean
    Private _Servers As Boolean
    Private _Computers As Boolean

    ''' <summary>
    ''' Passed as the first of the three filter flags to GetSelectedComputerinDomains or
    ''' CollectADComputersInDomainForSchedule.
    ''' </summary>
    Public Property DC() As Boolean
        Get
            Return Me._DC
        End Get
        Set(ByVal Value As Boolean)
            Me._DC = Value
        End Set
    End Property


    Public Property Servers() As Boolean
        Get
            Return Me._Servers
        End Get
        Set(ByVal Value As Boolean)
            Me._Servers = Value
        End Set
    End Property


    Public Property Computers() As Boolean
        Get
            Return Me._Computers
        End Get
        Set(ByVal Value As Boolean)
            Me._Computers = Value
        End Set
    End Property


    Private mConnectionMGRObject As Object
    ''' <summary>
    ''' Only used when the scan option is 2, to filter tblProfileComputerList by its [Profile Name]
    ''' column.
    ''' </summary>
    Private mstrScanProfileName As String
    ''' <summary>
    ''' Holds the raw IsInteractive text; only the exact value "N" switches the dialog into schedule
    ''' mode.
    ''' </summary>
    Private mstrIsIneractive As String
    ''' <summary>
    ''' Consulted only when the scan option is 0: 0 builds the host list with
    ''' GetSelectedComputerinDomains, and any other value reads saved connection details and
    ''' collects computers through ADConnectionManager.
    ''' </summary>
    Private miEnumerationMode As Integer

#End Region

#Region "           Environment Properties Collection "
    Public Property EnumMode() As Integer
        Get
            EnumMode = miEnumerationMode
        End Get
        Set(ByVal Value As Integer)
            miEnumerationMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored for GetEnvironmentinfo1, which asks it for a per-domain connection object and reads
    ''' the user name and password from that object.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal vNewValue As Object)
            mConnectionMGRObject = vNewValue
        End Set
    End Property


    ''' <summary>
    ''' The setter also copies the value into modGlobals.gstrAppPath, so code that reads the global
    ''' sees the same folder as this instance.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            modGlobals.gstrAppPath = Value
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
    ''' The user name and password set here are used for the WMI connection, for the session made by
    ''' Utilities.EstablishSession, and for the OS version, DNS domain and system drive lookups.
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
    ''' Joins the application folder and a file name with exactly one backslash between them:
    ''' "C:\App" with "a.xml" gives "C:\App\a.xml", and "C:\App\" gives the same result because the
    ''' trailing backslash is detected and no second one is added.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        Dim strFQFName As String
        strFQFName = mstrAppPath & IIf(Right(mstrAppPath, 1) = "\", "", "\") & strFileName
        CurrentPath = strFQFName
    End Function
#End Region


    ''' <summary>
    ''' Only the exact string "N" counts as non-interactive in CollectData; any other value, Nothing
    ''' included, runs the dialog in interactive mode.
    ''' </summary>
    Property IsInteractive() As String
        Get
            IsInteractive = mstrIsIneractive
        End Get
        Set(ByVal Value As String)
            mstrIsIneractive = Value
        End Set
    End Property


    ''' <summary>
    ''' Copies the report parameters into fields that PrepareReport, the worker handlers and
    ''' GetEnvironMentInfo read later. It then blocks inside ShowDialog until the dialog is closed.
    ''' Errors go to the log through the On Error handler rather than back to the caller.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String,
                           ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")

        On Error GoTo GetenvironMentInfoErrHandler
        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrScanProfileName = strScanProfileName

        ' A new dialog per call replaces any earlier one, and the WithEvents field moves the
        ' cancel handler onto the new instance.
        objProcessingDlg = New ProcessingDialog
        Dim oProgressDlg As New ProgressDialog
        objProcessingDlg.ProgressDialog = oProgressDlg
        objProcessingDlg.DataCollectorObject = Me
        ' Schedule mode decides later whether PrepareReport collects inline or on a background
        ' worker.
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
        objProcessingDlg.ShowCancelButton(True)
        ' The cancel button is shown but kept disabled; GetEnvironMentInfo enables it once the
        ' host recordset is open.
        objProcessingDlg.CancelButtonEnabled = False
        objProcessingDlg.ShowDialog()
        ' Runs only after ShowDialog returns, which happens once the dialog has been closed by
        ' PrepareReport or the worker completion handler.
        oProgressDlg.Dispose()
        Exit Sub
GetenvironMentInfoErrHandler:
        SELLETOCommon.mGlob.WriteToLog(Err.Number, Err.Description, strClassName, "CollectData")
    End Sub

    ''' <summary>
    ''' Starts collection for the current tab. In interactive mode it hands the work to a
    ''' BackgroundWorker and returns at once, leaving the dialog close and status write to
    ''' mBackGroundWorker_RunWorkerCompleted. In schedule mode it runs GetEnvironMentInfo on the
    ''' calling thread, closes the dialog and writes the status itself.
    ''' </summary>
    Public Sub PrepareReport()
        Dim strTimeStamp As String
        Dim strReportCollectionStatus As String
        Try

            strTimeStamp = String.Empty
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.SetReportDescription("Preparing to collect report...")
            ' Restores the normal cursor while the dialog is prepared; the last statement of the
            ' method switches to the wait cursor.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            If objProcessingDlg.IsScheduleMode = False Then
                ' A new worker is created and stored in ProcessingDialog's shared field for each
                ' run, so its handlers are attached to a fresh instance and not added a second
                ' time to an earlier one.
                ProcessingDialog.mBackGroundWorker = New System.ComponentModel.BackgroundWorker()
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf mBackGroundWorker_DoWork
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf mBackGroundWorker_RunWorkerCompleted
                ' RunWorkerAsync returns immediately; DoWork runs the collection on a pool thread
                ' and RunWorkerCompleted later finishes the report.
                ProcessingDialog.mBackGroundWorker.RunWorkerAsync()
                Dim objProcessingDialog As New ProgressDialog()
                If objProcessingDialog.InvokeRequired Then
                    objProcessingDialog.Invoke(New MethodInvoker(Sub() objProcessingDialog = New ProgressDialog()))
                Else
                    objProcessingDialog = New ProgressDialog()
                End If
            Else
                ' Only the "Summary" tab triggers collection. For any other tab name the dialog is
                ' still closed and a status row is still written.
                Select Case mstrTabName
                    Case "Summary"
                        GetEnvironMentInfo(miScanOption, mstrReportDBName)
                End Select

                objProcessingDlg.CloseDialog()

                ' The complete flag is set here only when no cancellation was recorded, so a
                ' cancelled or failed run leaves it as it was.
                If mblnReportCollectionCanceled = False Then
                    mblnReportCollectionComplete = True
                End If

                ' The status defaults to "D" and becomes "C" only when the complete flag is still
                ' false at this point.
                strReportCollectionStatus = "D"
                If mblnReportCollectionComplete = False Then
                    strReportCollectionStatus = "C"
                End If
                ' Produces the day, the abbreviated month name, a four-digit year and a 12-hour
                ' clock time with an AM/PM designator, separated by commas and spaces.
                strTimeStamp = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
                ' The TimeStamp property is passed along with the formatted time text;
                ' GetEnvironMentInfo passes the same property into its table-prefix and error
                ' calls.
                SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionStatus, "EnvironmentInfos", TimeStamp, strTimeStamp)
            End If
        Catch Excp As Exception
            WriteToLog(Err.Number, Excp.Message, strClassName, "PrepareReport")
        End Try

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
    End Sub

    ''' <summary>
    ''' Raised by the dialog when the user cancels. The flag it sets is read at the top of each
    ''' host-loop pass in GetEnvironMentInfo and by the status logic afterwards.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Builds or picks the host list for the scan option, then visits each listed host in turn.
    ''' Reachable hosts with WMI and registry access go to StoreEnviornmentInfo, and every other
    ''' host gets an error row through SetErrorInfo. The second parameter receives the report
    ''' database name from the callers and is used both as the connection target and as a table
    ''' argument.
    ''' </summary>
    Private Function GetEnvironMentInfo(ByVal iMode As Integer, ByVal strTimeStamp As String) As Boolean
        Dim vntConnection As Object
        Dim rsHostList As Object
        Dim strConnString As String
        Dim bIsHostPinging As Boolean
        Dim bIsFirstRecord As Boolean
        Dim lngErrNumber As Long
        Dim strSQLString As String
        Dim vntRecordSet As Object
        Dim strHostName As String
        Dim strDomainName As String
        Dim vntConnectionMGr As Object = Nothing
        Dim lngRecordCount As Integer
        Dim lngRecordCounter As Integer
        Dim bIsSchedule As Boolean
        Dim vntConnectionObject As Object = Nothing
        Dim enWMIConnectionStatus As mDeclarations.ConMGRConnectionStatus
        enWMIConnectionStatus = mDeclarations.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        ' The base filter keeps only rows for the configured domain; scan option 2 appends a
        ' profile-name condition to it below.
        strConnString = "DomainName = " & Quotes(mstrDomainName)
        bIsSchedule = False
        bIsFirstRecord = False
        lngRecordCount = 0
        lngRecordCounter = 0
        rsHostList = Nothing
        vntConnection = Nothing
        vntRecordSet = Nothing
        Dim strTableName As String = String.Empty
        Dim strDomainTable As String = ""
        Dim strHostNameTable As String = String.Empty
        Try
            ' Only on the interactive path are progress reporting and cancellation turned on for
            ' this class's worker field.
            If objProcessingDlg.IsScheduleMode = False Then
                mBackGroundWorker.WorkerReportsProgress = True
                mBackGroundWorker.WorkerSupportsCancellation = True
            End If
            ' Scan option 0 builds a fresh host list before reading it, while options 1 and 2 read
            ' lists that already exist. Each table name gets the same "EnvironmentInfos" prefix
            ' from GetSQLTablesPrefixName.
            If iMode = 0 Then
                If Me.EnumMode = 0 Then
                    GetSelectedComputerinDomains(mstrDomainName, strTimeStamp, "EnvironmentInfos", Me.TimeStamp, DC, Servers, Computers)
                    strTableName = strTimeStamp
                    strDomainTable = mGlob.GetSQLTablesPrefixName("EnvironmentInfos", Me.TimeStamp) & "tblServers"
                Else
                    Dim strFileName As String = IO.Path.Combine(mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml")
                    mGlob.ReadExistingConnection(strFileName)
                    ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strTimeStamp, mGlob.GetSQLTablesPrefixName("EnvironmentInfos", Me.TimeStamp), Me.DC, Me.Servers, Me.Computers)
                    strTableName = strTimeStamp
                    strDomainTable = mGlob.GetSQLTablesPrefixName("EnvironmentInfos", Me.TimeStamp) & "tblADServers"

                End If
            ElseIf iMode = 1 Then
                strTableName = strTimeStamp
                strDomainTable = mGlob.GetSQLTablesPrefixName("EnvironmentInfos", Me.TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iMode = 2 Then
                strTableName = strTimeStamp
                strDomainTable = mGlob.GetSQLTablesPrefixName("EnvironmentInfos", Me.TimeStamp) & "tblProfileComputerList"
                ' For example, domain "CORP" and profile "P1" give the filter: DomainName =
                ' Quotes("CORP") AND [Profile Name] = Quotes("P1").
                strConnString = strConnString & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End If

            ' The same WHERE text is used for the row count below, so the progress maximum matches
            ' the number of rows the loop will visit.
            strSQLString = "SELECT * from " & strDomainTable & " WHERE " & strConnString
            bIsFirstRecord = True
            lngRecordCount = GetRecordCount(strDomainTable, strTimeStamp, "EnvironmentInfos", strConnString)
            ' The progress bar maximum is the host count and the counter starts at 0, so each
            ' processed host advances the bar by one step.
            objProcessingDlg.SetMaxProgressBarValue(lngRecordCount)
            objProcessingDlg.SetReportDescription("Collecting Environment  " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngRecordCounter, lngRecordCount)
            objProcessingDlg.EnableCancelButton(False)
            Dim bIsConnectionOK As Boolean = False
            Dim bIsRecordSetOpen As Boolean = False
            ' The SQL Server backend uses OpenConnection and OpenRecordSet, and every other
            ' backend uses the Ex variants; each close further down makes the same choice so that
            ' handles are released by the matching family.
            If ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                bIsConnectionOK = OpenConnection(vntConnection, strTimeStamp)
            Else
                bIsConnectionOK = OpenDBConnectionEx(vntConnection, strTimeStamp)
            End If
            If (bIsConnectionOK = True) Then

                If ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                    ' A static, read-only, client-side cursor is requested because the host list
                    ' is only read forward and never edited.
                    bIsRecordSetOpen = OpenRecordSet(vntRecordSet, strSQLString, vntConnection, SELLETOCommon.mGlob.CursorTypeEnum.adOpenStatic, SELLETOCommon.mGlob.LockTypeEnum.adLockReadOnly, SELLETOCommon.mGlob.CursorLocationEnum.adUseClient)
                Else
                    bIsRecordSetOpen = OpenRecordsetEx(vntConnection, vntRecordSet, strSQLString)
                End If
                If bIsRecordSetOpen = True Then
                    ' Cancelling becomes possible only now, when there is a host loop that can act
                    ' on the request.
                    objProcessingDlg.EnableCancelButton(True)
                    While mblnReportCollectionCanceled = False And Not vntRecordSet.EOF
                        ' GetInputState reports pending mouse or keyboard input in the thread's
                        ' queue; pumping messages only then keeps the dialog responsive without
                        ' calling DoEvents on every host.
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ' The dialog's own cancel flag is copied in each pass, so a cancel click
                        ' stops the loop before the next host is touched.
                        mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                        If mblnReportCollectionCanceled = True Then
                            Exit While
                        End If
                        strHostName = vntRecordSet("Host Name").value
                        strDomainName = vntRecordSet("DomainName").value
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))
                        ' A failed reachability check puts its error code into lngErrNumber, which
                        ' becomes the code of the "Unable to bind to computer" error row.
                        bIsHostPinging = IsHostPinging(strHostName, lngErrNumber)

                        If bIsHostPinging = True Then
                            ' Opens WMI in the root\default namespace with the supplied
                            ' credentials. On failure vntConnectionMGr may hold an error code at
                            ' index 0 and a message at index 1, which are written to the error
                            ' table below.
                            If (WMIOpenObjectEx(strHostName, "root\default", mstrUserName, mstrPassword, rsHostList, vntConnectionMGr)) Then

                                strHostNameTable = "SYSTEM\CurrentControlSet\Control\Session Manager\Environment"
                                ' A session is established only when both the user name and the
                                ' password are non-empty; otherwise the current process
                                ' credentials are used for the registry access that follows.
                                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) Then
                                    Utilities.EstablishSession(strHostName, mstrUserName, mstrPassword, lngErrNumber, 0)
                                End If
                                ' Access to the Session Manager Environment key is tested first,
                                ' so hosts that refuse remote registry access get a single clear
                                ' error row instead of a partly filled environment row.
                                If IsRegistryAccessAllowed(strHostName, strHostNameTable, 0) Then
                                    Call StoreEnviornmentInfo(strTimeStamp, strDomainName, strHostName, mstrUserName, mstrPassword)
                                Else
                                    SetErrorInfo(strTimeStamp, strHostName, mstrTabName, "Environment Info", -1, "No Access to the Remote Registry", strClassName, "Getenvironment Info", "EnvironmentInfos", TimeStamp)
                                End If
                            Else
                                ' If the WMI open failed without error details, no error row is
                                ' written for that host.
                                If Not IsNothing(vntConnectionMGr) Then
                                    SetErrorInfo(strTimeStamp, strHostName, mstrTabName, "Connect to computer", CInt(vntConnectionMGr(0)), vntConnectionMGr(1), strClassName, "Getenvironment Info", "EnvironmentInfos", TimeStamp)
                                    vntConnectionMGr = Nothing
                                End If
                            End If

                        Else
                            SetErrorInfo(strTimeStamp, strHostName, mstrTabName, "Connect to computer", CInt(lngErrNumber), "Unable to bind to computer", strClassName, "GetEnvironmentInfo", "EnvironmentInfos", TimeStamp)
                        End If
                        ' The counter and cursor advance for every host whatever the outcome, so
                        ' progress reaches the count when the loop ends without cancellation.
                        lngRecordCounter = lngRecordCounter + 1
                        vntRecordSet.MoveNext()
                        objProcessingDlg.SetProgress(lngRecordCounter, lngRecordCount)

                        ' Called on every pass, including for hosts where no session was
                        ' established.
                        Utilities.RemoveSession(strHostName, lngErrNumber)
                    End While

                    If ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                        CloseRecordset(vntRecordSet, True)
                    Else
                        CloseRecordsetEx(vntRecordSet)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                    CloseConnection(vntConnection)
                Else
                    CloseDBConnectionEx(vntConnection)
                End If
            End If
        Catch Excep As Exception
            WriteToLog(Err.Number, Err.Description, strClassName, "GetEnvironmentinfo")
            ' Any exception marks the run as cancelled, so the completion logic writes status "C"
            ' for it.
            mblnReportCollectionCanceled = True
        Finally
            ' Covers exits where an exception skipped the close calls inside the try block.
            If Not vntConnection Is Nothing Then
                If ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                    CloseConnection(vntConnection)
                Else
                    CloseDBConnectionEx(vntConnection)
                End If
                vntConnection = Nothing
            End If

            If Not vntRecordSet Is Nothing Then
                If ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                    CloseRecordset(vntRecordSet, True)
                Else
                    CloseRecordsetEx(vntRecordSet)
                End If
                vntRecordSet = Nothing
            End If
            rsHostList = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads environment values for one host from its remote HKEY_LOCAL_MACHINE hive and from the
    ''' OS version, DNS domain and system drive helpers, then inserts them as a single new row.
    ''' Missing keys and helper failures are written as error rows while the remaining columns are
    ''' still filled. The single Update near the end commits the row.
    ''' </summary>
    Private Sub StoreEnviornmentInfo(ByVal strTimeStampValue As String, ByVal strDomainname As String, ByVal strComputerName As String, ByVal UserName As String, ByVal Password As String)
        Dim vntConnection As Object
        Dim vntErrorInfo As Object = Nothing
        Dim registryHKCC As Microsoft.Win32.RegistryKey = Nothing
        Dim registryHKU As Microsoft.Win32.RegistryKey = Nothing
        Dim registryHKCR As Microsoft.Win32.RegistryKey = Nothing
        Dim registryHKCU As Microsoft.Win32.RegistryKey = Nothing
        Dim registry As Microsoft.Win32.RegistryKey = Nothing
        Dim registryAppPaths As Microsoft.Win32.RegistryKey = Nothing
        Dim registryBase As Microsoft.Win32.RegistryKey = Nothing
        Dim OSInfo As String = Nothing
        Dim PathExt As String = Nothing
        Dim Path As String = Nothing
        Dim CmdPrompt As String = Nothing
        Dim TEMP As String = Nothing
        Dim Tmp As String = Nothing
        Dim UserDomain As String = Nothing
        Dim UserDNSDomain As String = Nothing
        Dim ProgramFiles As String = Nothing
        Dim CommonFiles As String = Nothing
        Dim SystemDrive As String = Nothing
        Dim SystemRoot As String = Nothing
        Dim AllUsers_AppData As String = Nothing
        Dim AllUsers_profile As String = Nothing
        Dim OSVer As String = Nothing
        Dim ComputerName As Microsoft.Win32.RegistryKey = Nothing
        Dim ActiveComputerName As String = Nothing
        Dim strSessionManagerKey As String = ""
        Dim strWindowsKey As String = ""
        Dim strMicrosoftKey As String = ""
        Dim strCurrentVersionKey As String = ""
        Dim strCurrentNTVersionKey As String = ""
        Dim strProfileDirectory As String = ""
        Dim strShellFolders As String = ""
        Dim strActiveComputerName As String = ""
        Dim strTerminalServerConsole As String = ""
        Dim rsEnviron As Object = Nothing
        Dim bIsConnectionOK As Boolean = False
        Dim bIsRecordSetOpen As Boolean = False
        Dim lngNumber As Long
        Try
            If ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                bIsConnectionOK = OpenConnection(vntConnection, strTimeStampValue)
            Else
                bIsConnectionOK = OpenDBConnectionEx(vntConnection, strTimeStampValue)
            End If

            If bIsConnectionOK = True Then
                If ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                    ' The WHERE 1=2 condition returns no rows but gives a recordset with the
                    ' table's columns, which AddNew needs to build the insert. An optimistic lock
                    ' is requested because this recordset is written to. Only the non-SQL Server
                    ' branch adds the table prefix.
                    bIsRecordSetOpen = OpenRecordSet(rsEnviron, "SELECT * From tblEnvironmentInfo WHERE 1=2", vntConnection, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    bIsRecordSetOpen = OpenRecordsetEx(vntConnection, rsEnviron, "SELECT * From " & GetSQLTablesPrefixName("EnvironmentInfos", TimeStamp) & "tblEnvironmentInfo WHERE 1=2")
                End If
                If (bIsRecordSetOpen) Then
                    strSessionManagerKey = "SYSTEM\CurrentControlSet\Control\Session Manager\Environment"
                    strWindowsKey = "SOFTWARE\Microsoft\Windows NT\currentversion\winlogon"
                    strMicrosoftKey = "SOFTWARE\Microsoft\Windows NT\currentversion\winlogon\DomainCache"
                    strCurrentVersionKey = "SOFTWARE\MICROSOFT\WINDOWS\CurrentVersion"
                    strCurrentNTVersionKey = "SOFTWARE\Microsoft\Windows NT\currentversion"
                    strProfileDirectory = "SOFTWARE\Microsoft\Windows NT\currentversion\ProfileList"
                    strShellFolders = "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders"
                    strActiveComputerName = "SYSTEM\CurrentControlSet\Control\ComputerName\ActiveComputerName"
                    strTerminalServerConsole = "SYSTEM\CurrentControlSet\Control\Terminal Server\WinStations\Console"

                    Dim strValue As String = Nothing

                    ' All keys below are subkeys of the remote LocalMachine hive, whatever their
                    ' variable names suggest. For example, registryHKCU holds the CurrentVersion
                    ' key and registryHKU holds Explorer\Shell Folders.
                    registryBase = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, strComputerName)
                    registry = registryBase.OpenSubKey(strSessionManagerKey, False)
                    registryAppPaths = registryBase.OpenSubKey(strWindowsKey, False)
                    registryHKCU = registryBase.OpenSubKey(strCurrentVersionKey, False)
                    registryHKCR = registryBase.OpenSubKey(strCurrentNTVersionKey, False)
                    registryHKCC = registryBase.OpenSubKey(strProfileDirectory, False)
                    registryHKU = registryBase.OpenSubKey(strShellFolders, False)
                    ComputerName = registryBase.OpenSubKey(strActiveComputerName, False)

                    ' The domain and host columns are set first, so every row can be matched to
                    ' its host even when later lookups fail.
                    rsEnviron.AddNew
                    rsEnviron("DomainName") = strDomainname
                    rsEnviron("Host Name") = strComputerName
                    If Not registry Is Nothing Then
                        OSInfo = registry.GetValue("OS")
                        If Not IsDBNull(OSInfo) Then
                            rsEnviron("OS") = OSInfo
                        End If

                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -Session Manager 'OS INFO' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing

                        End If
                        PathExt = registry.GetValue("PATHEXT")
                        If Not IsDBNull(PathExt) Then
                            rsEnviron("Path Extension") = PathExt
                        End If

                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -Session Manager 'PATHTEXT' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If

                        Path = registry.GetValue("Path")
                        If Not IsDBNull(Path) Then
                            rsEnviron("Path") = Path

                        End If
                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -Session Manager 'Path' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If

                        TEMP = registry.GetValue("TEMP")
                        If Not IsDBNull(TEMP) Then
                            rsEnviron("Temp(System)") = TEMP

                        End If
                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -Session Manager 'TEMP SYSTEM' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If

                        Tmp = registry.GetValue("TMP")
                        If Not IsDBNull(Tmp) Then
                            rsEnviron("Tmp(System)") = Tmp
                        End If
                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -Session Manager 'TMP System' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If


                        CmdPrompt = registry.GetValue("ComSpec")
                        If Not IsDBNull(CmdPrompt) Then
                            rsEnviron("Command Prompt Location") = CmdPrompt

                        End If
                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -Session Manager 'MSDOS LOCATION' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If

                        ' The windir value is put into the System Drive column here, and the
                        ' GetSystemDriveInfo result further down writes that column again, so the
                        ' later value is the one kept.
                        SystemDrive = registry.GetValue("windir")
                        If Not IsDBNull(SystemDrive) Then
                            rsEnviron("System Drive") = SystemDrive

                        End If
                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -Session Manager 'SYSTEM DRIVE' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If
                    Else
                        SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -Session Manager Key Returned Error", -1, "Registry key not found", strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                        vntErrorInfo = Nothing
                    End If
                    If Not registryAppPaths Is Nothing Then

                        UserDomain = registryAppPaths.GetValue("DefaultDomainName")
                        If Not IsDBNull(UserDomain) Then
                            rsEnviron("Default User Domain") = UserDomain
                        End If
                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info  'DOMAIN NAME ' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing

                        End If

                    Else
                        SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -DOMAIN KEY  Returned Error", -1, "Registry key not found", strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                        vntErrorInfo = Nothing
                    End If
                    ' OSVer comes only from this call and decides below which profile value is
                    ' read for the All User Profile column.
                    If Not GetOSVersion(strComputerName, UserName, Password, vntErrorInfo, OSVer) Then
                        If Not IsNothing(vntErrorInfo) Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment Info OS VERSION CHECK", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If
                    End If
                    If Not GetUserDNSDomain(strComputerName, UserName, Password, UserDNSDomain, vntErrorInfo) Then
                        If Not IsNothing(vntErrorInfo) Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment Info User DNS DOMAIN", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If
                    End If
                    ' The DNS domain is written even if the helper failed, using whatever value
                    ' UserDNSDomain holds at that point.
                    If Not IsDBNull(UserDNSDomain) Then
                        rsEnviron("User DNS Domain") = UserDNSDomain
                    End If
                    If Err.Number <> 0 Then
                        SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info  'DOMAIN  DNS' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                        vntErrorInfo = Nothing
                    End If

                    If Not registryHKCU Is Nothing Then
                        ' The Common Program Files and Program Files columns come from the
                        ' CommonFilesDir and ProgramFilesDir values under Windows\CurrentVersion.
                        CommonFiles = registryHKCU.GetValue("CommonFilesDir")
                        If Not IsDBNull(CommonFiles) Then
                            rsEnviron("Common Program Files") = CommonFiles

                        End If
                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info  'common program file path' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If
                        ProgramFiles = registryHKCU.GetValue("ProgramFilesDir")
                        If Not IsDBNull(ProgramFiles) Then
                            rsEnviron("Program Files") = ProgramFiles

                        End If
                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info  'prog file path' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If
                    Else
                        SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -PRORGRAM FILE PATH KEY KEY  Returned Error", -1, "Registry key not found", strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                        vntErrorInfo = Nothing
                    End If
                    ' SystemDrive is passed in already holding the windir value read above and is
                    ' overwritten by whatever the helper returns.
                    If Not GetSystemDriveInfo(strComputerName, UserName, Password, vntErrorInfo, SystemDrive) Then
                        If Not IsNothing(vntErrorInfo) Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment Info System Drive Information", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If
                    End If
                    If Not IsDBNull(SystemDrive) Then
                        rsEnviron("System Drive") = SystemDrive
                    End If
                    If Err.Number <> 0 Then
                        SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info  'SYSTEM DRIVE INFO' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                        vntErrorInfo = Nothing
                    End If


                    ' registryHKCR holds the Windows NT\CurrentVersion key; its SystemRoot value
                    ' fills the System Root column.
                    If Not registryHKCR Is Nothing Then
                        SystemRoot = registryHKCR.GetValue("SystemRoot")

                        If Not IsDBNull(SystemRoot) Then
                            rsEnviron("System Root") = SystemRoot

                        End If
                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info  'SYSTEM ROOT' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If
                    Else
                        SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -root key path PATH KEY KEY  Returned Error", -1, "Registry key not found", strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                        vntErrorInfo = Nothing
                    End If
                    If Not registryHKCC Is Nothing Then
                        ' A major version of 5 or lower, for example OSVer "5", takes the first
                        ' case and joins ProfilesDirectory and AllUsersProfile with a backslash. A
                        ' higher value such as "6" reads programdata from the ProfileList key
                        ' instead.
                        lngNumber = CInt(OSVer)
                        Select Case lngNumber
                            Case Is <= 5

                                AllUsers_profile = registryHKCC.GetValue("ProfilesDirectory") & "\" & registryHKCC.GetValue("AllUsersProfile")
                            Case Else
                                AllUsers_profile = registryHKCC.GetValue("programdata")

                        End Select
                        If Not IsDBNull(AllUsers_profile) Then
                            rsEnviron("All User Profile") = AllUsers_profile

                        End If
                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info  'ALL USER PROFILE' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If


                    Else
                        SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -ALL USER PROFILE DIRECTORY KEY path  Returned Error", -1, "Registry key not found", strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                        vntErrorInfo = Nothing
                    End If
                    If Not registryHKU Is Nothing Then
                        AllUsers_AppData = registryHKU.GetValue("Common AppData")
                        If Not IsDBNull(AllUsers_AppData) Then
                            rsEnviron("All Users APP Data") = AllUsers_AppData

                        End If
                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info  'common app data' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If
                    Else
                        SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -ALL APP DATA KEY path  Returned Error", -1, "Registry key not found", strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                        vntErrorInfo = Nothing
                    End If
                    ' The active computer name is read from ComputerName\ActiveComputerName rather
                    ' than from the host name taken from the list.
                    If Not ComputerName Is Nothing Then
                        ActiveComputerName = ComputerName.GetValue("ComputerName")
                        If Not IsDBNull(AllUsers_AppData) Then
                            rsEnviron("Computer Name") = ActiveComputerName

                        End If
                        If Err.Number <> 0 Then
                            SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info  'computer name' Returned Error", vntErrorInfo(0), vntErrorInfo(1), strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                            vntErrorInfo = Nothing
                        End If
                    Else
                        SetErrorInfo(strTimeStampValue, strComputerName, mstrTabName, "Environment info -COMPUTER NAME KEY path  Returned Error", -1, "Registry key not found", strClassName, "Store Environment Info", "EnvironmentInfos", TimeStamp)
                        vntErrorInfo = Nothing
                    End If

                    ' Commits the one row built by AddNew; if an error number is set afterwards,
                    ' the pending edit is cancelled so no partial row stays open on the recordset.
                    rsEnviron.Update()
                    If Err.Number <> 0 Then
                        WriteToLog(Err.Number, Err.Description, strClassName, "GetEnvironMentInfo Data Store Returned Error")
                        rsEnviron.CancelUpdate()
                    End If
                    If ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                        CloseRecordset(rsEnviron, True)
                    Else
                        CloseRecordsetEx(rsEnviron)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                    CloseConnection(vntConnection)
                Else
                    CloseDBConnectionEx(vntConnection)
                End If
            End If
        Catch Excep As Exception
            WriteToLog(Err.Number, Err.Description, strClassName, "StoreEnvironMentInfo-EXCEPTION Returned Error")
        Finally
            ' The connection and recordset are closed here as well, which covers exits where an
            ' exception skipped the close calls in the try block.
            If Not vntConnection Is Nothing Then
                If ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                    CloseConnection(vntConnection)
                Else
                    CloseDBConnectionEx(vntConnection)
                End If
                vntConnection = Nothing
            End If
            If Not rsEnviron Is Nothing Then
                If ADConnectionManager.BackEndDatabase = DatabaseType.SQLServer Then
                    CloseRecordset(rsEnviron, True)
                Else
                    CloseRecordsetEx(rsEnviron)
                End If
            End If
            ' The subkeys are closed before registryBase, and the base key connection to the
            ' remote hive is released last.
            If Not registry Is Nothing Then registry.Close()
            If Not registryAppPaths Is Nothing Then registryAppPaths.Close()
            If Not registryHKCU Is Nothing Then registryHKCU.Close()
            If Not registryHKCR Is Nothing Then registryHKCR.Close()
            If Not registryHKCC Is Nothing Then registryHKCC.Close()
            If Not registryHKU Is Nothing Then registryHKU.Close()
            If Not ComputerName Is Nothing Then ComputerName.Close()
            If Not registryBase Is Nothing Then registryBase.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Walks the same host-list tables without a table prefix and only through OpenConnection and
    ''' OpenRecordSet. Whether a host is stored depends on bIsSchedule, which is set when
    ''' Connectivity.ShowWindowsConnectionDialog returns true for that host. When bIsHostAlive is
    ''' true, credentials come from the connection manager object instead of the write-only
    ''' properties.
    ''' </summary>
    Private Function GetEnvironmentinfo1(ByVal iMode As Integer, ByVal strTimeStamp As String) As Boolean
        Dim vntConnection As Object
        Dim rsHostList As Object
        Dim strConnString As String
        Dim bIsHostAlive As Boolean
        Dim bIsFirstRecord As Boolean
        Dim strSQLString As String
        Dim vntRecordSet As Object
        Dim strHostName As String
        Dim strDomainName As String
        Dim vntConnectionMGr As Object = Nothing
        Dim lngRecordCount As Integer
        Dim lngRecordCounter As Integer
        Dim bIsSchedule As Boolean
        Dim vntConnectionObject As Object = Nothing
        Dim enWMIConnectionStatus As mDeclarations.ConMGRConnectionStatus
        Dim strTableName As String = String.Empty
        Dim strDomainTable As String = ""
        Dim strHostNameTable As String
        rsHostList = Nothing
        vntConnection = Nothing
        vntRecordSet = Nothing
        Try
            enWMIConnectionStatus = mDeclarations.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            strConnString = "DomainName = " & Quotes(mstrDomainName)

            If iMode = 0 Then
                ' Scan option 0 fills the host list through GetComputersInDomain; unlike
                ' GetEnvironMentInfo, this path does not pass the DC, Servers and Computers
                ' switches.
                GetComputersInDomain(mstrDomainName, strTimeStamp, "EnvironmentInfos", Me.TimeStamp)
                strTableName = strTimeStamp
                strDomainTable = "tblServers"
            ElseIf iMode = 1 Then
                strTableName = strTimeStamp
                strDomainTable = "tblDomainSummaryHostsList"

            ElseIf iMode = 2 Then
                strTableName = strTimeStamp
                strDomainTable = "tblProfileComputerList"
                strConnString = strConnString & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End If

            strSQLString = "SELECT * from " & strDomainTable & " WHERE " & strConnString
            bIsFirstRecord = True

            lngRecordCount = GetRecordCount(strDomainTable, strTimeStamp, "EnvironmentInfos", strConnString)

            objProcessingDlg.SetMaxProgressBarValue(lngRecordCount)
            objProcessingDlg.SetReportDescription("Collecting Environment  " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")

            objProcessingDlg.SetProgress(lngRecordCounter, lngRecordCount)
            objProcessingDlg.EnableCancelButton(False)

            If OpenConnection(vntConnection, strTimeStamp) = True Then
                If OpenRecordSet(vntRecordSet, strSQLString, vntConnection, mGlob.CursorTypeEnum.adOpenStatic, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient) = True Then
                    While mblnReportCollectionCanceled = False And Not vntRecordSet.EOF
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        strHostName = vntRecordSet("Host Name").value
                        strDomainName = vntRecordSet("Domain Name").value

                        If Connectivity.ShowWindowsConnectionDialog(mClientWndHandle, strHostName) = True Then
                            bIsSchedule = True
                        End If

                        If bIsHostAlive Then
                            ' The connection manager returns a per-domain connection object whose
                            ' user name and password replace the stored credentials before
                            ' StoreEnviornmentInfo runs.
                            If mConnectionMGRObject.GetConnectionObject(strDomainName, vntConnectionObject) Then
                                mstrUserName = vntConnectionObject.GetInfo(mDeclarations.ConMGRProperty.ConMGRPropertyUserName)
                                mstrPassword = vntConnectionObject.GetInfo(mDeclarations.ConMGRProperty.ConMGRPropertyPassword)
                                vntConnectionObject = Nothing
                            End If
                        End If

                        If bIsSchedule = True Then
                            objProcessingDlg.EnableCancelButton(True)
                            strHostNameTable = "SYSTEM\CurrentControlSet\Control\Session Manager\Environment"
                            If bIsSchedule = True Then
                                Call StoreEnviornmentInfo(strTimeStamp, strDomainName, strHostName, mstrUserName, mstrPassword)
                            Else
                                SetErrorInfo(strTimeStamp, strHostName, mstrTabName, "Environment Info", -1, "No Access to the Remote Registry", strClassName, "Getenvironment Info", "EnvironmentInfos", TimeStamp)
                            End If
                        Else
                            SetErrorInfo(strTimeStamp, strHostName, mstrTabName, "Environment Info", vntConnectionMGr(0), vntConnectionMGr(1), strClassName, "GetEnvironmentInfo", "EnvironmentInfos", TimeStamp)
                            vntConnectionMGr = Nothing
                        End If
                        lngRecordCounter = lngRecordCounter + 1
                        vntRecordSet.MoveNext()
                        objProcessingDlg.SetProgress(lngRecordCounter, lngRecordCount)

                    End While
                    CloseRecordset(vntRecordSet, True)
                End If
                CloseConnection(vntConnection)
            End If
        Catch Excep As Exception
            WriteToLog(Err.Number, Err.Description, strClassName, "GetEnvironmentinfo")
        Finally
            If Not vntConnection Is Nothing Then
                CloseConnection(vntConnection)
                vntConnection = Nothing
            End If
            If Not vntRecordSet Is Nothing Then
                CloseRecordset(vntRecordSet, True)
                vntRecordSet = Nothing
            End If
            rsHostList = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs on the worker thread. It stores the sender in the shared ProcessingDialog field and
    ''' returns before any work if cancellation is already pending. Otherwise it runs the same
    ''' Summary-only collection that schedule mode runs inline.
    ''' </summary>
    Private Sub mBackGroundWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        ProcessingDialog.mBackGroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True
        If ProcessingDialog.mBackGroundWorker.CancellationPending Then
            mblnReportCollectionCanceled = True
            Exit Sub
        End If
        Select Case mstrTabName
            Case "Summary"
                GetEnvironMentInfo(miScanOption, mstrReportDBName)
        End Select
    End Sub

    ''' <summary>
    ''' Runs after DoWork finishes. A cancelled worker only closes the dialog and writes no status.
    ''' Otherwise it closes the dialog, works out "D" or "C" from the cancel and complete flags, and
    ''' writes the status with the current time, as the schedule path in PrepareReport does.
    ''' </summary>
    Private Sub mBackGroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim vntConnection As Object = Nothing
        Dim rsCustomerList As Object = Nothing
        Dim strReportCollectionStatus As String
        Dim strTimeStamp As String = String.Empty
        If e.Cancelled Then
            objProcessingDlg.CloseDialog()
            Exit Sub
        End If
        ' Closing the dialog lets ShowDialog in CollectData return, after which CollectData
        ' disposes the progress dialog.
        objProcessingDlg.CloseDialog()

        If mblnReportCollectionCanceled = False Then
            mblnReportCollectionComplete = True
        End If

        strReportCollectionStatus = "D"
        If mblnReportCollectionComplete = False Then
            strReportCollectionStatus = "C"
        End If
        strTimeStamp = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")

        Call SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionStatus, "EnvironmentInfos", TimeStamp, strTimeStamp)

    End Sub

End Class
