' Collects per-VM networking status and adapter feature settings from virtualization hosts over
' WMI and appends them as rows to report tables whose names come from
' GetSQLTablesPrefixName("Networking", TimeStamp). A caller sets the connection properties and
' then calls CollectData, which stores the report parameters and shows a progress dialog that
' holds a reference back to this object. PrepareReport, which needs the dialog that CollectData
' created, picks one of six collectors by tab name and resource kind and then records the final
' report status. Domain-wide collectors walk a server-list table host by host, host collectors
' walk every VM that GetVMState returns for mstrHostName, and VM collectors write a single row for
' mstrVMName. The collectors share the credential and name fields set through the write-only
' properties, and they stop early through the cancel flag that CancelCollection sets.
Imports System.Management
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
''' <summary>
''' Exposed to COM under the ProgId in the attribute. Most of the state the collectors read, such as
''' mstrHostName, mstrUserName, miScanOption and mstrTabName, is filled by the properties below and
''' by CollectData before PrepareReport runs.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.ComputerStatusInfo")> Public Class VMNetworkingStatusInfo

    Inherits DataCollectionBase
    ''' <summary>
    ''' Passed as the source name to every WriteToLog and SetErrorInfo call in this class, so each
    ''' log entry and error row can be traced back to this collector.
    ''' </summary>
    Private Const css As String = "DataCollection-VMNetworkingStatusInfo"
    ''' <summary>
    ''' Declared WithEvents so that CancelCollection can handle its onReportCollectionCanceled
    ''' event. It is created only in CollectData, so PrepareReport and every collector that calls
    ''' SetProgress or SetReportDescription depend on CollectData having run first on the same
    ''' instance.
    ''' </summary>
    Private WithEvents objProcessingDlg As clsProcessingDlgAPI
    ''' <summary>
    ''' Filled from CollectData's optional last argument, which defaults to an empty string. It is
    ''' read only when the scan option is 2, where it adds a [Profile Name] filter to the
    ''' server-list query.
    ''' </summary>
    Private profileName As String       'Local varibale to save profile name.
    Private xConnectionMGRKey As Object            'Local variable/property to keep track of ConnectionManager Key information 
    Private xConnStatusCode As Integer             'Local variable to save the connection status code
    Private _EnumMode As Integer
    ''' <summary>
    ''' Read only by the two domain-wide collectors, and only when the scan option is 0. A value of
    ''' 0 refreshes the domain computer list through GetComputersInDomain and then reads tblServers.
    ''' Any other value reads tblADServers as it stands, without a refresh.
    ''' </summary>
    Public Property EnumMode() As Integer
        Get
            Return _EnumMode
        End Get
        Set(ByVal value As Integer)
            _EnumMode = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty list. For a host resource, a list with one or more names switches
    ''' PrepareReport from whole-host collection to one per-VM collection for each name.
    ''' </summary>
    Private vSchedVMCollection As New List(Of String)

    ''' <summary>
    ''' Stores the caller's list reference as given. Setting it to Nothing is allowed: PrepareReport
    ''' checks for Nothing and then falls back to whole-host collection, the same as it does for an
    ''' empty list.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            vSchedVMCollection = value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            xConnectionMGRKey = value
        End Set
    End Property


    ''' <summary>
    ''' The getter returns mstrAppPath. The setter also copies the value into mGeneral.gstrAppPath,
    ''' so code that reads the global path sees the same folder that CurrentPath uses.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal value As String)
            mstrAppPath = value
            mGeneral.gstrAppPath = value
        End Set
    End Property
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal value As String)
            mstrErrorLogFile = value
        End Set
    End Property

    ''' <summary>
    ''' mstrHostName is the machine contacted by every host-level and VM-level collector. The
    ''' domain-wide collectors ignore it and take each host name from the server-list rows instead.
    ''' It is also the status key when the resource is a host.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal value As String)
            mstrHostName = value
        End Set
    End Property

    ''' <summary>
    ''' mstrPassword and mstrUserName are passed to every remote helper call. They are applied to
    ''' the WMI scope only when both are non-empty and the target is not the local machine.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property

    ''' <summary>
    ''' mstrDomainName builds the domain-wide where clause, fills the DomainName column for host and
    ''' VM rows, and is the status key when the resource is a domain.
    ''' </summary>
    Public WriteOnly Property DomainName() As String
        Set(ByVal value As String)
            mstrDomainName = value
        End Set
    End Property

    ''' <summary>
    ''' The VM-level collectors key on mstrVMName. PrepareReport overwrites it while it walks the
    ''' scheduled VM list, so after that loop it holds the last scheduled name.
    ''' </summary>
    Public WriteOnly Property VMName() As String
        Set(ByVal value As String)
            mstrVMName = value
        End Set
    End Property

    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal value As String)
            mstrUserName = value
        End Set
    End Property

    ''' <summary>
    ''' Joins mstrAppPath and the file name and inserts exactly one backslash between them. For
    ''' example, "C:\App" with "x.log" and "C:\App\" with "x.log" both give "C:\App\x.log". An empty
    ''' mstrAppPath gives "\x.log". The ByRef argument is only read.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        Dim strUserDefPath As String
        strUserDefPath = mstrAppPath & IIf(Right(mstrAppPath, 1) = "\", "", "\")
        CurrentPath = strUserDefPath & strFileName
    End Function
    ''' <summary>
    ''' Copies the report parameters into the shared fields that PrepareReport and the collectors
    ''' read, then builds the processing dialog and blocks in ShowDialog until the dialog returns.
    ''' Any error is written to the log and is not raised to the caller.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        On Error GoTo ErrHandler

        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        profileName = strScanProfileName

        ' A new dialog object is created on each call. Because the field is WithEvents, assigning
        ' it moves the cancel handler onto the new instance.
        Me.objProcessingDlg = New clsProcessingDlgAPI
        Dim fProcessingDlg As New frmProcessingDlg

        ' Assign the ProgressDialog property of the clsProcessingDlg class
        objProcessingDlg.ProgressDialog = fProcessingDlg

        ' Set to reference to this class 
        objProcessingDlg.DataCollectorObject = Me

        'Check whether IsScheduleMode is enabled
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)

        'Show Cancel Button
        objProcessingDlg.ShowCancelButton(True)

        'Enable cancel button
        objProcessingDlg.CancelButtonEnabled = True

        'Show the progress dialog
        objProcessingDlg.ShowDialog()
        ' The form is disposed only after ShowDialog has returned.
        fProcessingDlg.Dispose()
        Exit Sub
ErrHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, css, "CollectData")
    End Sub
    ''' <summary>
    ''' Requires CollectData to have created objProcessingDlg. It routes on the trimmed tab name and
    ''' on the first resource flag that is true, in the order domain, host, VM, and runs the
    ''' matching collector. It then closes the dialog and writes a status of "D" or "C" keyed by the
    ''' domain, host or VM name. A tab name other than "Summary" or "Advanced Features" runs no
    ''' collector but still writes a status.
    ''' </summary>
    Public Sub PrepareReport()
        On Error GoTo ErrHandler
        Dim nRecCount As Integer
        Dim strTimeStamp As String

        objProcessingDlg.EnableCancelButton(True)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ' Trim lets a tab name with stray spaces still match one of the two cases.
        Select Case mstrTabName.Trim
            Case "Summary"
                If IS_RESOURCE_DOMAIN Then
                    GetNetworkingStatusReport(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    ' When the host resource has a scheduled VM list with at least one entry, only
                    ' those VMs are reported. A list that is Nothing or empty takes the whole-host
                    ' path.
                    If Not IsNothing(vSchedVMCollection) Then
                        If vSchedVMCollection.Count >= 1 Then
                            For Each schedVMName As String In vSchedVMCollection
                                ' The per-VM collectors read mstrVMName instead of taking a
                                ' parameter, so the field must be set before each call.
                                mstrVMName = schedVMName
                                GetSummaryReportforVM(mstrReportDBName)
                            Next
                        Else
                            GetNetworkingStatusReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetNetworkingStatusReportForHost(mstrReportDBName)
                    End If
                ElseIf IS_RESOURCE_VM Then
                    GetSummaryReportforVM(mstrReportDBName)
                End If
            ' Mirrors the Summary branch. The difference is that adapter feature settings go to
            ' tblAdvancedFeatures instead of status rows going to tblVMNetworkingStatus.
            Case "Advanced Features"
                If IS_RESOURCE_DOMAIN Then
                    GetNetworkAdapterAdvancedFeatures(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    If Not IsNothing(vSchedVMCollection) Then
                        If vSchedVMCollection.Count >= 1 Then
                            For Each schedVMName As String In vSchedVMCollection
                                mstrVMName = schedVMName
                                GetManagementReportforVM(mstrReportDBName)
                            Next
                        Else
                            GetNetworkAdapterAdvancedFeaturesForHost(mstrReportDBName)
                        End If
                    Else
                        GetNetworkAdapterAdvancedFeaturesForHost(mstrReportDBName)
                    End If
                ElseIf IS_RESOURCE_VM Then
                    GetManagementReportforVM(mstrReportDBName)
                End If
        End Select
        ' The dialog is closed before the status is written, whether collection ran to the end or
        ' stopped on cancel.
        objProcessingDlg.CloseDialog()
        ' A canceled run leaves mblnReportCollectionComplete unchanged here, so the status becomes
        ' "C" unless that flag was already True.
        If mblnReportCollectionCanceled = False Then
            mblnReportCollectionComplete = True
        End If

        '**************** Set the Report Collection Status *****************
        Dim strReportStatus As String = "D"
        If mblnReportCollectionComplete = False Then
            strReportStatus = "C"
        End If

        ' The end time is formatted as a two-digit day, an abbreviated month name, a four-digit
        ' year, then 12-hour time with an AM/PM designator.
        Dim strEndTime As String = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")

        ' The status row also carries TimeStamp, the same value that picks the table prefix.
        ' Report and status therefore stay tied to one collection run.
        If IS_RESOURCE_DOMAIN Then
            mDataCollection.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, "Networking", TimeStamp, strEndTime)
        ElseIf IS_RESOURCE_HOST Then
            mDataCollection.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, "Networking", TimeStamp, strEndTime)
        ElseIf IS_RESOURCE_VM Then
            mDataCollection.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, "Networking", TimeStamp, strEndTime)
        End If
        '*******************************************************************
ResetCursor:
        ' Both the normal path and the error path, through Resume, end here and leave the wait
        ' cursor set.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Exit Sub
ErrHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, css, "PrepareReport")
        ' An error before this point skips the status write that had not yet run; the dialog is
        ' still closed. Resume clears the error and continues at ResetCursor.
        objProcessingDlg.CloseDialog()
        Resume ResetCursor

    End Sub
    ''' <summary>
    ''' Sets the mblnReportCollectionCanceled 1 when the cancel button is pressed.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CancelCollection() Handles objProcessingDlg.onReportCollectionCanceled
        ' The collector loops read this flag between hosts or between VMs. Work already started
        ' for the current host or VM still finishes before the flag takes effect.
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Walks a server-list table selected by nMode, which comes from miScanOption, and for each
    ''' reachable host that passes IsHostingComputerSystem writes one tblVMNetworkingStatus row for
    ''' every VM that GetVMState reports. A failure on one host is recorded through SetErrorInfo and
    ''' the loop moves on to the next row. Only an error outside the per-host Try reaches the outer
    ''' Catch.
    ''' </summary>
    Private Sub GetNetworkingStatusReport(ByVal nMode As Short, ByVal strDBName As String)

        Dim strDestConStr As String = String.Empty
        Dim nCurrentRecord As Integer
        Dim nTotalRecords As Integer
        Dim strComputerNames As String
        Dim strTableNamePrefix As String

        Dim bTableHasRecords As Boolean
        Dim bHostingComputerSystem As Boolean
        Dim isConnected As Boolean

        Dim strSQLServersList As String
        Dim strDBServersList As String = ""
        Dim strWherePart As String = ""
        Dim connDest As Object
        Dim ConnectString As String
        Dim bDestDBHasData As Boolean = False
        Dim bDestRSHasData As Boolean = False
        Dim recServerList As Object   'ADODB.Recordset
        Dim connServerList As Object  'ADODB.Connection
        Dim bServerRSHasData As Boolean = False
        Dim bServerDBHasData As Boolean = False
        Dim records As Object

        nCurrentRecord = 0
        recServerList = Nothing
        connServerList = Nothing
        connDest = Nothing
        records = Nothing
        bServerRSHasData = False
        bServerDBHasData = False
        ConnectString = ""

        Dim HostName As String
        Dim domain As String
        Dim curVMName As String = ""

        Dim nRecCount As Integer

        Dim conMGRConnStatus As mGeneral.ConMGRConnectionStatus = mGeneral.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim strCIMVersion As String = Nothing
        Dim isR2CIMVersion As Boolean = False

        Dim strWMINameSpace As String = ""
        Dim wbemServices As ManagementPath = Nothing
        Dim remoteIPCheckTimeOut As Long

        ' Replaced by the result of GetVMState for each host. The initial empty dictionary is
        ' never iterated on this path.
        Dim vmStates As New Dictionary(Of String, String)
        Dim vmAdapter As String = String.Empty
        Dim vmVirtualswitch As String = String.Empty
        Dim vmStatus As String = String.Empty
        Dim vmSwitchType As String = String.Empty
        Dim vmIPAddress As String = String.Empty
        ' Passed as True to CloseRecordset on the Access path, each time just before the call.
        Dim bSetNothing As Boolean = False

        Dim IsDestinationConn As String = String.Empty
        Dim conMGRTimeOut As Boolean

        ' Rebuilt for each host, because the namespace path contains the host name.
        Dim scopeNS As System.Management.ManagementScope = Nothing
        Try


            nCurrentRecord = 0
            conMGRConnStatus = mGeneral.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            ' Every server-list query is limited to the current domain, that is "DomainName = "
            ' followed by Quotes(mstrDomainName). The profile case below appends to this clause.
            strWherePart = "DomainName = " & Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName)

            'Get Server List in DB & Screen
            If nMode = 0 Then 'All Servers
                ' With scan option 0 and EnumMode 0, the domain computer list is refreshed first,
                ' so the tblServers rows read below are current.
                If (EnumMode = 0) Then
                    mDataCollection.GetComputersInDomain(mstrDomainName, strDBName, "Networking", TimeStamp)
                    IsDestinationConn = strDBName
                    strDBServersList = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblServers"
                Else
                    IsDestinationConn = strDBName
                    strDBServersList = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblADServers"
                End If
            ElseIf nMode = 1 Then 'Summary Hosts
                IsDestinationConn = strDBName
                ' Scan option 1 reads the domain summary host list. Any nMode other than 0, 1 or 2
                ' leaves strDBServersList as an empty string.
                strDBServersList = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf nMode = 2 Then 'Profile Computers
                IsDestinationConn = strDBName
                strDBServersList = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblProfileComputerList"
                ' Profile mode also filters on the bracketed [Profile Name] column, because the
                ' column name contains a space.
                strWherePart = strWherePart & " AND [" & "Profile Name" & "]" & " = " & Hyper_V_Suite_Common.mGlob.Quotes(profileName)
            End If

            'Query for retrieving records from the server list table
            strSQLServersList = "SELECT * from " & strDBServersList & " WHERE " & strWherePart

            'Get number of records collection has
            nRecCount = mDataCollection.GetRecordCount(strDBServersList, strDBName, "Networking", strWherePart)
            ' The progress maximum is the row count of the server list. Each row advances the bar
            ' by one step, whether that host succeeded, failed or was unreachable.
            objProcessingDlg.SetMaxProgressBarValue(nRecCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(nCurrentRecord, nRecCount)

            ' The two backends use different open and close helper pairs. Every recordset and
            ' connection opened through the Access helpers must be closed through CloseRecordset
            ' and CloseConnection, and the others through the Ex variants, as the close blocks
            ' below do.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                'Open a connection & recordset to the destination database
                bDestDBHasData = Hyper_V_Suite_Common.mGlob.OpenConnection(connDest, strDBName)
                ' The condition 1=2 matches no rows. The recordset therefore carries only the
                ' table's columns, and is used purely to append new rows through AddNew and
                ' Update.
                bDestRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordSet(records, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblVMNetworkingStatus where 1=2", connDest, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)

                'Open a connection & recordset to the Server lists either tblServers or tblADServer
                bServerDBHasData = Hyper_V_Suite_Common.mGlob.OpenConnection(connServerList, strDBName)
                ' The server list is only read forward, so it is opened forward-only and
                ' read-only. The destination recordset uses optimistic locking because rows are
                ' added to it.
                bServerRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordSet(recServerList, strSQLServersList, connServerList, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                'Open a connection & recordset to the destination database
                bDestDBHasData = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(connDest, strDBName)
                bDestRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(connDest, records, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblVMNetworkingStatus where 1=2")

                'Open a connection & recordset to the Server lists either tblServers or tblADServer
                bServerDBHasData = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(connServerList, strDBName)
                bServerRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(connServerList, recServerList, strSQLServersList)
            End If

            ' Every open must have succeeded before any host is processed. The close blocks unwind
            ' in reverse order: server recordset, server connection, destination recordset,
            ' destination connection.
            If bDestDBHasData Then
                If bDestRSHasData Then
                    If bServerDBHasData Then
                        If bServerRSHasData Then
                            'Get the next record from Recordset and check whether the server accessible or not
                            While (Not mblnReportCollectionCanceled And Not recServerList.EOF)
                                Try

                                    ' Pending window messages are pumped only when input is
                                    ' waiting. This lets a click on Cancel reach CancelCollection
                                    ' during a long scan.
                                    If mGeneral.GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    ' The scope is cleared at the start of each iteration, so a
                                    ' host that fails early cannot reuse the previous host's WMI
                                    ' connection.
                                    scopeNS = Nothing
                                    wbemServices = Nothing

                                    'Get the HostName from the Server List tbleServers or tblADServers
                                    HostName = recServerList("Host Name").Value

                                    'Get the domainName
                                    domain = recServerList("Domain Name").Value

                                    ' Shows the domain and, on a second line, the host currently
                                    ' being processed.
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName), vbNewLine, HostName))

                                    remoteIPCheckTimeOut = 0
                                    ' remoteIPCheckTimeOut is reset to 0 before each check. It is
                                    ' the value passed as the error number when the host is
                                    ' recorded as unreachable.
                                    If mDataCollection.IsHostPinging(HostName, remoteIPCheckTimeOut) = True Then
                                        ' A reachable host that fails this check produces no rows
                                        ' and no error entry. Collection simply moves on to the
                                        ' next server.
                                        bHostingComputerSystem = mDataCollection.IsHostingComputerSystem(HostName, mstrUserName, mstrPassword, domain)
                                        If bHostingComputerSystem Then
                                            strCIMVersion = mDataCollection.GetWindowsVersion(HostName, mstrUserName, mstrPassword)
                                            ' The version string picks the WMI namespace. A value
                                            ' starting with "6.0" or "6.1" uses
                                            ' root\virtualization, and every other value, for
                                            ' example "6.3.9600", uses root\virtualization\v2.
                                            ' Because this is a prefix test, "6.10" also takes the
                                            ' first branch. A Nothing version makes StartsWith
                                            ' throw, and the per-host Catch records that.
                                            If strCIMVersion.StartsWith("6.0") Or strCIMVersion.StartsWith("6.1") Then
                                                strWMINameSpace = "\\" & HostName & "\root\virtualization"
                                                scopeNS = New System.Management.ManagementScope(strWMINameSpace)
                                                isR2CIMVersion = False
                                            Else
                                                strWMINameSpace = "\\" & HostName & "\root\virtualization\v2"
                                                scopeNS = New System.Management.ManagementScope(strWMINameSpace)
                                                isR2CIMVersion = True
                                            End If

                                            ' WMI does not accept explicit user credentials on a
                                            ' connection to the local machine. Credentials are
                                            ' therefore set only for a remote host, and only when
                                            ' both the user name and the password are non-empty.
                                            ' Otherwise the scope connects as the current
                                            ' identity.
                                            If (Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And (Not HostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase))) Then
                                                scopeNS.Options.Username = mstrUserName
                                                scopeNS.Options.Password = mstrPassword
                                            End If

                                            ' A failed connection normally throws, which sends the
                                            ' host to the per-host Catch. The IsConnected test
                                            ' below guards the remaining case.
                                            scopeNS.Connect()

                                            If scopeNS.IsConnected = True Then

                                                ' GetVMState returns a map from VM name to state
                                                ' text. A Nothing or empty map adds no rows for this
                                                ' host.
                                                vmStates = mDataCollection.GetVMState(HostName, mstrUserName, mstrPassword, strCIMVersion, "", Nothing)

                                                If vmStates IsNot Nothing AndAlso vmStates.Count > 0 Then
                                                    For Each oKVP As KeyValuePair(Of String, String) In vmStates
                                                        curVMName = oKVP.Key
                                                        ' An entry whose name equals the host name, compared
                                                        ' case-insensitively, is skipped, so the host itself
                                                        ' never gets a VM row.
                                                        If Not String.Equals(curVMName, HostName, StringComparison.InvariantCultureIgnoreCase) Then
                                                            ' DomainName comes from the server-list row, not
                                                            ' from mstrDomainName. A host listed under another
                                                            ' domain keeps that domain in the report.
                                                            records.AddNew()
                                                            records("DomainName") = domain
                                                            ' These values are cleared for each VM. Without
                                                            ' this, a VM that is not running, or whose queries
                                                            ' fail, would carry the previous VM's adapter,
                                                            ' switch and IP values.
                                                            vmAdapter = ""
                                                            vmVirtualswitch = ""
                                                            vmStatus = ""
                                                            vmIPAddress = ""
                                                            vmSwitchType = ""

                                                            ' Only a VM whose state text is exactly "Running" is
                                                            ' queried for its adapter, switch and IP. Every
                                                            ' other state still gets a row, with these fields
                                                            ' blank.
                                                            If (oKVP.Value = "Running") Then
                                                                Try
                                                                    ' The v2 namespace returns switch name, switch type
                                                                    ' and status in one call. The older namespace
                                                                    ' returns only switch name and status, so the switch
                                                                    ' type is looked up separately by switch name.
                                                                    If (isR2CIMVersion = True) Then
                                                                        VMSummaryInformation.GetAdapterInformation(curVMName, scopeNS, vmAdapter)
                                                                        VMSummaryInformation.GetVirtualSwitch(curVMName, scopeNS, vmVirtualswitch, vmSwitchType, vmStatus)
                                                                        vmIPAddress = mDataCollection.GetVMIPAddress(curVMName, HostName, mstrUserName, mstrPassword)
                                                                    Else
                                                                        VMSummaryInformation.GetAdapterInformation(curVMName, scopeNS, vmAdapter)
                                                                        VMSummaryInformation.GetVirtualSwitchForV(curVMName, scopeNS, vmVirtualswitch, vmStatus)
                                                                        vmIPAddress = mDataCollection.GetVMIPAddress(curVMName, HostName, mstrUserName, mstrPassword)
                                                                        vmSwitchType = mDataCollection.GetVirtualSwitchType(curVMName, HostName, mstrUserName, mstrPassword, vmVirtualswitch)
                                                                    End If
                                                                Catch ex As Exception
                                                                    ' A failure here is recorded against the VM name.
                                                                    ' The row is then still completed and saved, with
                                                                    ' the fields as they stand at that point.
                                                                    mDataCollection.SetErrorInfo(strDBName, curVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, css, "GetNetworkingStatusReport", "Networking", TimeStamp)
                                                                End Try
                                                            End If
                                                            records("Host Name") = HostName
                                                            records("VM Name") = curVMName
                                                            records("State") = oKVP.Value
                                                            records("Adapter") = vmAdapter
                                                            records("Connection") = vmVirtualswitch
                                                            ' Connection Type is written only when a switch name
                                                            ' exists. Otherwise that column keeps the value it
                                                            ' was given when AddNew created the row.
                                                            If Not String.IsNullOrWhiteSpace(vmVirtualswitch) Then
                                                                records("Connection Type") = vmSwitchType
                                                            End If

                                                            records("IP Addresses") = vmIPAddress

                                                            records("Status") = vmStatus

                                                            ' The local time of collection is recorded on each
                                                            ' row separately, so rows from one run can differ by
                                                            ' the length of the scan.
                                                            records("Status Recorded as on") = DateTime.Now
                                                            records.Update()
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' An unreachable host is recorded with the fixed text
                                        ' "Unable to Bind to computer" and with
                                        ' remoteIPCheckTimeOut as its error number.
                                        mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, remoteIPCheckTimeOut, "Unable to Bind to computer", css, "GetNetworkingStatusReport", "Networking", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Any other failure for this host, such as a WMI connect error
                                    ' or a missing column, is recorded with the host name and the
                                    ' loop continues.
                                    mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, Err.Number, Err.Description, css, "GetNetworkingStatusReport", "Networking", TimeStamp)
                                End Try
                                ' Progress and MoveNext sit outside the Try. Because of this, a
                                ' host that throws still advances the list and cannot stall the
                                ' loop.
                                nCurrentRecord = nCurrentRecord + 1
                                objProcessingDlg.SetProgress(nCurrentRecord, nRecCount)
                                recServerList.MoveNext()
                            End While

                            ' The server-list recordset is closed only on the path where it was
                            ' opened successfully.
                            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                                bSetNothing = True
                                Hyper_V_Suite_Common.mGlob.CloseRecordset(recServerList, bSetNothing)

                            Else
                                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(recServerList)

                            End If

                        End If

                        ' The server-list connection is closed whenever its open succeeded, even
                        ' if its recordset failed to open.
                        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                            Hyper_V_Suite_Common.mGlob.CloseConnection(connServerList)

                        Else
                            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connServerList)

                        End If

                    End If

                    ' The destination recordset is closed after all hosts have been processed.
                    ' Each row was already saved by its own Update call.
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                        bSetNothing = True
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(records, bSetNothing)

                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(records)
                    End If

                End If

                ' The destination connection is closed last, after everything that used it.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(connDest)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connDest)
                End If

            End If
            ' When either destination open failed, the nested blocks above skipped the server-list
            ' cleanup entirely, so it is done here. When both succeeded, the server list was
            ' already closed inside those blocks.
            If Not (bDestDBHasData And bDestRSHasData) Then
                CloseServerList(recServerList, connServerList, bServerDBHasData, bServerRSHasData)
            End If
        Catch ex As Exception
            ' Only errors outside the per-host Try reach this point, for example an error while
            ' building the query or opening the tables. They go to the log instead of the report's
            ' error table.
            mGlob.WriteToLog(Err.Number, ex.Message, css, "GetNetworkingStatusReport")
        End Try

    End Sub

    ''' <summary>
    ''' Reports every VM on mstrHostName into tblVMNetworkingStatus. The host is checked for
    ''' reachability first, then its VM states are read, and only after that is the destination
    ''' table opened and one row written per VM. An unreachable host records an error and returns. A
    ''' connected host with no VMs returns before opening the database.
    ''' </summary>
    Private Sub GetNetworkingStatusReportForHost(ByVal strDBName As String)
        Dim strDestConStr As String = String.Empty
        Dim nCurrentRecord As Integer
        Dim nTotalRecords As Integer
        Dim strComputerNames As String
        Dim strTableNamePrefix As String

        Dim bTableHasRecords As Boolean
        Dim bHostingComputerSystem As Boolean
        Dim isConnected As Boolean

        Dim strSQLServersList As String
        Dim strDBServersList As String
        Dim strWherePart As String = ""
        Dim connDest As Object
        Dim ConnectString As String
        Dim bDestDBHasData As Boolean = False

        Dim bDestRSHasData As Boolean = False
        Dim recServerList As Object   'ADODB.Recordset
        Dim connServerList As Object  'ADODB.Connection
        Dim bServerRSHasData As Boolean = False
        Dim bServerDBHasData As Boolean = False
        Dim records As Object

        nCurrentRecord = 0
        recServerList = Nothing
        connServerList = Nothing
        connDest = Nothing
        records = Nothing
        bServerRSHasData = False
        bServerDBHasData = False
        ConnectString = ""

        Dim HostName As String
        Dim domain As String
        Dim curVMName As String = ""

        Dim nRecCount As Integer

        Dim conMGRConnStatus As mGeneral.ConMGRConnectionStatus = mGeneral.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim strCIMVersion As String = Nothing
        Dim isR2CIMVersion As Boolean = False

        Dim strWMINameSpace As String = ""
        Dim wbemServices As ManagementPath = Nothing
        Dim remoteIPCheckTimeOut As Long


        Dim vmStates As New Dictionary(Of String, String)
        Dim vmAdapter As String = String.Empty
        Dim vmVirtualswitch As String = String.Empty
        Dim vmStatus As String = String.Empty
        Dim vmSwitchType As String = String.Empty
        Dim vmIPAddress As String = String.Empty
        Dim bSetNothing As Boolean = False


        Dim IsDestinationConn As String = String.Empty
        Dim conMGRTimeOut As Boolean

        Dim scopeNS As System.Management.ManagementScope = Nothing
        Try


            nCurrentRecord = 0
            conMGRConnStatus = mGeneral.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            wbemServices = Nothing
            scopeNS = Nothing
            ' The host and domain come from the properties, not from a server list.
            HostName = mstrHostName
            domain = mstrDomainName


            remoteIPCheckTimeOut = 0
            ' An unreachable host returns here, before the progress bar is set or the database is
            ' opened.
            If mDataCollection.IsHostPinging(HostName, remoteIPCheckTimeOut) = True Then

                bHostingComputerSystem = mDataCollection.IsHostingComputerSystem(HostName, mstrUserName, mstrPassword, domain)
                ' A host that fails this check skips the WMI steps. vmStates stays the empty
                ' dictionary it started as and nTotalRecords stays 0, so the table is opened but
                ' no rows are written.
                If bHostingComputerSystem Then

                    strCIMVersion = mDataCollection.GetWindowsVersion(HostName, mstrUserName, mstrPassword)
                    If strCIMVersion.StartsWith("6.0") Or strCIMVersion.StartsWith("6.1") Then
                        strWMINameSpace = "\\" & HostName & "\root\virtualization"
                        scopeNS = New System.Management.ManagementScope(strWMINameSpace)
                        isR2CIMVersion = False
                    Else
                        strWMINameSpace = "\\" & HostName & "\root\virtualization\v2"
                        scopeNS = New System.Management.ManagementScope(strWMINameSpace)
                        isR2CIMVersion = True
                    End If

                    If (Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And (Not HostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase))) Then
                        scopeNS.Options.Username = mstrUserName
                        scopeNS.Options.Password = mstrPassword
                    End If

                    scopeNS.Connect()

                    If scopeNS.IsConnected = True Then
                        vmStates = mDataCollection.GetVMState(HostName, mstrUserName, mstrPassword, strCIMVersion, "", Nothing)

                        If vmStates IsNot Nothing AndAlso vmStates.Count > 0 Then
                            ' The progress maximum is the full VM count, including any entry that
                            ' the loop later skips because it matches the host name.
                            nTotalRecords = vmStates.Count
                        Else

                            ' A connected host with no VMs returns without a status row, an error
                            ' entry or any change to the progress bar.
                            Exit Sub
                        End If


                        '**************************
                    End If
                    ''*******************************************

                End If
            Else
                mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, remoteIPCheckTimeOut, "Unable to Bind to computer", css, "GetNetworkingStatusReportForHost", "Networking", TimeStamp)
                Exit Sub
            End If
            ' If the scope did not connect, nTotalRecords is still 0 here and the loop below runs
            ' over an empty dictionary.
            objProcessingDlg.SetMaxProgressBarValue(nTotalRecords)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(nCurrentRecord, nTotalRecords)

            ' The same backend split as the domain collector applies. Only the destination table
            ' is opened, because there is no server list on this path.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                'Open a connection & recordset to the destination database
                bDestDBHasData = Hyper_V_Suite_Common.mGlob.OpenConnection(connDest, strDBName)
                bDestRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordSet(records, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblVMNetworkingStatus where 1=2", connDest, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                'Open a connection & recordset to the destination database
                bDestDBHasData = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(connDest, strDBName)
                bDestRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(connDest, records, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblVMNetworkingStatus where 1=2")
            End If

            If bDestDBHasData Then
                If bDestRSHasData Then

                    Try

                        If mGeneral.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        ' vmStates is the map from VM name to state that was read before the table
                        ' was opened.
                        For Each oKVP As KeyValuePair(Of String, String) In vmStates
                            ' Messages are pumped once per VM, so a Cancel click can take effect
                            ' between VMs.
                            If mGeneral.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                            ' Once cancel is flagged, the remaining VMs are not queried. They are
                            ' still counted, so the progress bar reaches its maximum.
                            If Not mblnReportCollectionCanceled Then
                                curVMName = oKVP.Key
                                Try
                                    ' The host's own entry is skipped with a case-insensitive name
                                    ' match, the same rule the domain collector uses.
                                    If Not String.Equals(curVMName, HostName, StringComparison.InvariantCultureIgnoreCase) Then
                                        records.AddNew()
                                        records("DomainName") = domain
                                        ' The values are reset for each VM, so a non-running or
                                        ' failing VM does not inherit the previous VM's values.
                                        vmAdapter = ""
                                        vmVirtualswitch = ""
                                        vmStatus = ""
                                        vmIPAddress = ""
                                        vmSwitchType = ""

                                        ' Only a VM whose state text is exactly "Running" is
                                        ' queried. Other VMs get a row with only host, VM name,
                                        ' state and time filled in.
                                        If (oKVP.Value = "Running") Then
                                            Try
                                                If (isR2CIMVersion = True) Then
                                                    VMSummaryInformation.GetAdapterInformation(curVMName, scopeNS, vmAdapter)
                                                    VMSummaryInformation.GetVirtualSwitch(curVMName, scopeNS, vmVirtualswitch, vmSwitchType, vmStatus)
                                                    vmIPAddress = mDataCollection.GetVMIPAddress(curVMName, HostName, mstrUserName, mstrPassword)
                                                Else
                                                    VMSummaryInformation.GetAdapterInformation(curVMName, scopeNS, vmAdapter)
                                                    VMSummaryInformation.GetVirtualSwitchForV(curVMName, scopeNS, vmVirtualswitch, vmStatus)
                                                    vmIPAddress = mDataCollection.GetVMIPAddress(curVMName, HostName, mstrUserName, mstrPassword)
                                                    vmSwitchType = mDataCollection.GetVirtualSwitchType(curVMName, HostName, mstrUserName, mstrPassword, vmVirtualswitch)
                                                End If
                                            Catch ex As Exception
                                                ' A query failure is logged against the VM, and the
                                                ' row is still completed below.
                                                mDataCollection.SetErrorInfo(strDBName, curVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, css, "GetNetworkingStatusReportForHost", "Networking", TimeStamp)

                                            End Try
                                        End If

                                        records("Host Name") = HostName
                                        records("VM Name") = curVMName
                                        records("State") = oKVP.Value
                                        records("Adapter") = vmAdapter
                                        records("Connection") = vmVirtualswitch
                                        If Not String.IsNullOrWhiteSpace(vmVirtualswitch) Then
                                            records("Connection Type") = vmSwitchType
                                        End If

                                        records("IP Addresses") = vmIPAddress
                                        records("Status") = vmStatus

                                        records("Status Recorded as on") = DateTime.Now

                                        ' A nonzero Err.Number, which the inner Catch can leave
                                        ' set, makes this step cancel the pending row and write a
                                        ' log entry before Update runs.
                                        If (Err.Number) Then
                                            records.CancelUpdate()
                                            mGlob.WriteToLog(Err.Number, Err.Description, css, "FillDataTableinDB")
                                        End If
                                        records.Update()
                                    End If
                                Catch ex As Exception
                                    ' A failure while filling or saving the row discards the
                                    ' pending row, so the next AddNew starts clean. It is logged,
                                    ' and the loop then moves on to the next VM.
                                    records.CancelUpdate()
                                    mGlob.WriteToLog(Err.Number, ex.Message, css, "GetNetworkingStatusReportForHost")
                                End Try
                            End If
                            ' Progress counts every entry, including the host's own entry and the
                            ' entries skipped after a cancel.
                            nCurrentRecord = nCurrentRecord + 1
                            objProcessingDlg.SetProgress(nCurrentRecord, nTotalRecords)
                        Next
                    Catch ex As Exception
                        ' Reached only by an error outside the per-VM Try, such as a failure while
                        ' iterating. That error is recorded against the host, and the remaining
                        ' VMs are not processed.
                        mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, Err.Number, Err.Description, css, "GetNetworkingStatusReportForHost", "Networking", TimeStamp)
                    End Try

                    ' The destination recordset is closed only when it was opened, and with the
                    ' helper that matches the backend.
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                        bSetNothing = True
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(records, bSetNothing)

                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(records)

                    End If

                End If

                ' The destination connection is closed whenever its open succeeded, even if the
                ' recordset did not open.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(connDest)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connDest)
                End If

            End If

        Catch ex As Exception
            ' Errors from the ping, version or WMI steps land here and go to the log. Nothing is
            ' written to the report's error table for them.
            mGlob.WriteToLog(Err.Number, ex.Message, css, "GetNetworkingStatusReportForHost")
        End Try

    End Sub

    ''' <summary>
    ''' Writes one tblVMNetworkingStatus row for the VM named in mstrVMName on host mstrHostName.
    ''' The host must answer and return a non-empty VM map, and the VM's state is then looked up in
    ''' that map by exact key. PrepareReport calls this once per scheduled VM and also for a VM
    ''' resource.
    ''' </summary>
    Private Sub GetSummaryReportforVM(ByVal strDBName As String)

        Dim strDestConStr As String = String.Empty
        Dim nCurrentRecord As Integer
        Dim nTotalRecords As Integer
        Dim strComputerNames As String
        Dim strTableNamePrefix As String

        Dim bTableHasRecords As Boolean
        Dim bHostingComputerSystem As Boolean
        Dim isConnected As Boolean

        Dim strSQLServersList As String
        Dim strDBServersList As String
        Dim strWherePart As String = ""
        Dim connDest As Object
        Dim ConnectString As String
        Dim bDestDBHasData As Boolean = False

        Dim bDestRSHasData As Boolean = False
        Dim recServerList As Object   'ADODB.Recordset
        Dim connServerList As Object  'ADODB.Connection
        Dim bServerRSHasData As Boolean = False
        Dim bServerDBHasData As Boolean = False
        Dim records As Object

        nCurrentRecord = 0
        recServerList = Nothing
        connServerList = Nothing
        connDest = Nothing
        records = Nothing
        bServerRSHasData = False
        bServerDBHasData = False
        ConnectString = ""

        Dim HostName As String
        Dim domain As String
        Dim curVMName As String = ""

        Dim nRecCount As Integer

        Dim conMGRConnStatus As mGeneral.ConMGRConnectionStatus = mGeneral.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim strCIMVersion As String = Nothing
        Dim isR2CIMVersion As Boolean = False

        Dim strWMINameSpace As String = ""
        Dim wbemServices As ManagementPath = Nothing
        Dim remoteIPCheckTimeOut As Long

        Dim vmStates As New Dictionary(Of String, String)
        Dim vmAdapter As String = String.Empty
        Dim vmVirtualswitch As String = String.Empty
        Dim vmStatus As String = String.Empty
        Dim vmSwitchType As String = String.Empty
        Dim vmIPAddress As String = String.Empty
        Dim bSetNothing As Boolean = False


        Dim IsDestinationConn As String = String.Empty
        Dim conMGRTimeOut As Boolean

        Dim scopeNS As System.Management.ManagementScope = Nothing
        Try


            nCurrentRecord = 0
            conMGRConnStatus = mGeneral.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            wbemServices = Nothing
            scopeNS = Nothing
            HostName = mstrHostName
            domain = mstrDomainName
            ' The name of the VM to report is read from the field once, at the start.
            curVMName = mstrVMName


            remoteIPCheckTimeOut = 0
            If mDataCollection.IsHostPinging(HostName, remoteIPCheckTimeOut) = True Then

                bHostingComputerSystem = mDataCollection.IsHostingComputerSystem(HostName, mstrUserName, mstrPassword, domain)
                ' A host that fails this check falls through with vmStates still empty. The state
                ' lookup below then throws, and the inner Catch records an error against the host.
                If bHostingComputerSystem Then

                    strCIMVersion = mDataCollection.GetWindowsVersion(HostName, mstrUserName, mstrPassword)
                    If strCIMVersion.StartsWith("6.0") Or strCIMVersion.StartsWith("6.1") Then
                        strWMINameSpace = "\\" & HostName & "\root\virtualization"
                        scopeNS = New System.Management.ManagementScope(strWMINameSpace)
                        isR2CIMVersion = False
                    Else
                        strWMINameSpace = "\\" & HostName & "\root\virtualization\v2"
                        scopeNS = New System.Management.ManagementScope(strWMINameSpace)
                        isR2CIMVersion = True
                    End If

                    If (Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And (Not HostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase))) Then
                        scopeNS.Options.Username = mstrUserName
                        scopeNS.Options.Password = mstrPassword
                    End If

                    scopeNS.Connect()

                    If scopeNS.IsConnected = True Then
                        vmStates = mDataCollection.GetVMState(HostName, mstrUserName, mstrPassword, strCIMVersion, "", Nothing)

                        If vmStates IsNot Nothing AndAlso vmStates.Count > 0 Then
                            ' Exactly one row is expected, so the progress maximum is 1.
                            nTotalRecords = 1
                        Else
                            Exit Sub
                        End If
                    Else
                        ' When the scope is not connected, the error is recorded with the current
                        ' Err.Number and the method returns without opening the table.
                        mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, Err.Number, "Unable to connect to the WMI namespace", css, "GetSummaryReportforVM", "Networking", TimeStamp)
                        Exit Sub
                    End If
                End If
            Else
                ' An unreachable host returns before the table is opened, with
                ' remoteIPCheckTimeOut as the error number.
                mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, remoteIPCheckTimeOut, "Unable to Bind to computer", css, "GetSummaryReportforVM", "Networking", TimeStamp)
                Exit Sub
            End If
            objProcessingDlg.SetMaxProgressBarValue(nTotalRecords)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Hyper_V_Suite_Common.mGlob.Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(nCurrentRecord, nTotalRecords)

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                'Open a connection & recordset to the destination database
                bDestDBHasData = Hyper_V_Suite_Common.mGlob.OpenConnection(connDest, strDBName)
                bDestRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordSet(records, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblVMNetworkingStatus where 1=2", connDest, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                'Open a connection & recordset to the destination database
                bDestDBHasData = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(connDest, strDBName)
                bDestRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(connDest, records, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblVMNetworkingStatus where 1=2")
            End If

            If bDestDBHasData Then
                If bDestRSHasData Then

                    Try

                        If mGeneral.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        ' Shows the host and, on a second line, the VM being processed.
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Hyper_V_Suite_Common.mGlob.Quotes(mstrHostName), vbNewLine, mstrVMName))

                        ' This comparison is case-sensitive, unlike the host-level collectors. A
                        ' cancel that is already flagged skips the row entirely.
                        If (Not String.Equals(mstrVMName, HostName)) And (Not mblnReportCollectionCanceled) Then
                            records.AddNew()
                            records("DomainName") = domain
                            vmAdapter = ""
                            vmVirtualswitch = ""
                            vmStatus = ""
                            vmIPAddress = ""
                            vmSwitchType = ""

                            ' The state is looked up by exact key. A name that is missing from the
                            ' map throws KeyNotFoundException after AddNew has run, and the Catch
                            ' below records it against the host.
                            If (vmStates(mstrVMName).ToString() = "Running") Then
                                Try
                                    If (isR2CIMVersion = True) Then
                                        ' As on the host path, the v2 namespace returns the switch
                                        ' type from the same call that returns the switch, while
                                        ' the older one needs a separate lookup by switch name.
                                        VMSummaryInformation.GetAdapterInformation(curVMName, scopeNS, vmAdapter)
                                        VMSummaryInformation.GetVirtualSwitch(curVMName, scopeNS, vmVirtualswitch, vmSwitchType, vmStatus)
                                        vmIPAddress = mDataCollection.GetVMIPAddress(curVMName, HostName, mstrUserName, mstrPassword)
                                    Else
                                        VMSummaryInformation.GetAdapterInformation(curVMName, scopeNS, vmAdapter)
                                        VMSummaryInformation.GetVirtualSwitchForV(curVMName, scopeNS, vmVirtualswitch, vmStatus)
                                        vmIPAddress = mDataCollection.GetVMIPAddress(curVMName, HostName, mstrUserName, mstrPassword)
                                        vmSwitchType = mDataCollection.GetVirtualSwitchType(curVMName, HostName, mstrUserName, mstrPassword, vmVirtualswitch)
                                    End If
                                Catch ex As Exception
                                    ' The row is still completed and saved after a failed adapter,
                                    ' switch or IP query.
                                    mDataCollection.SetErrorInfo(strDBName, curVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, css, "GetNetworkingStatusReportForHost", "Networking", TimeStamp)
                                End Try
                            End If

                            records("Host Name") = HostName
                            records("VM Name") = curVMName
                            ' State is read from the map again, so the row shows the same text
                            ' that was tested above.
                            records("State") = vmStates(mstrVMName).ToString()
                            records("Adapter") = vmAdapter
                            records("Connection") = vmVirtualswitch
                            ' Connection Type is written only when a switch name was found.
                            If Not String.IsNullOrWhiteSpace(vmVirtualswitch) Then
                                records("Connection Type") = vmSwitchType
                            End If
                            records("IP Addresses") = vmIPAddress
                            records("Status") = vmStatus

                            records("Status Recorded as on") = DateTime.Now
                            records.Update()
                            ' Progress reaches 1 only after a successful Update. A skipped or
                            ' failed VM leaves the bar at 0.
                            nCurrentRecord = nCurrentRecord + 1
                            objProcessingDlg.SetProgress(nCurrentRecord, nTotalRecords)
                        End If

                    Catch ex As Exception
                        ' Covers the state lookup and the save, and records any failure against
                        ' the host name.
                        mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, Err.Number, Err.Description, css, "GetSummaryReportforVM", "Networking", TimeStamp)
                    End Try

                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                        bSetNothing = True
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(records, bSetNothing)

                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(records)

                    End If

                End If

                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(connDest)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connDest)
                End If

            End If

        Catch ex As Exception
            ' Errors before the table was opened, such as a ping, version or WMI connect failure,
            ' are logged here instead of recorded in the report.
            mGlob.WriteToLog(Err.Number, ex.Message, css, "GetNetworkingStatusReportForForVM")
        End Try

    End Sub

    ''' <summary>
    ''' Walks the same server-list choices as the networking status collector. For each reachable
    ''' host that passes IsHostingComputerSystem, it writes one tblAdvancedFeatures row per VM with
    ''' MAC spoofing, DHCP guard, router guard, mirroring mode and NIC teaming values. Unlike the
    ''' status report, every VM is queried, whatever its state.
    ''' </summary>
    Private Sub GetNetworkAdapterAdvancedFeatures(ByVal nMode As Short, ByVal strDBName As String)

        Dim strDestConStr As String = String.Empty
        Dim nCurrentRecord As Integer
        Dim nTotalRecords As Integer
        Dim strComputerNames As String
        Dim strTableNamePrefix As String

        Dim bTableHasRecords As Boolean
        Dim bHostingComputerSystem As Boolean
        Dim isConnected As Boolean

        Dim strSQLServersList As String
        Dim strDBServersList As String = ""
        Dim strWherePart As String = ""
        Dim connDest As Object
        Dim ConnectString As String
        Dim bDestDBHasData As Boolean = False
        Dim bDestRSHasData As Boolean = False
        Dim recServerList As Object   'ADODB.Recordset
        Dim connServerList As Object  'ADODB.Connection
        Dim bServerRSHasData As Boolean = False
        Dim bServerDBHasData As Boolean = False
        Dim records As Object

        nCurrentRecord = 0
        recServerList = Nothing
        connServerList = Nothing
        connDest = Nothing
        records = Nothing
        bServerRSHasData = False
        bServerDBHasData = False
        ConnectString = ""

        Dim HostName As String
        Dim domain As String
        Dim curVMName As String = ""

        Dim nRecCount As Integer

        Dim conMGRConnStatus As mGeneral.ConMGRConnectionStatus = mGeneral.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim strCIMVersion As String = Nothing
        Dim isR2CIMVersion As Boolean = False

        Dim strWMINameSpace As String = ""
        Dim wbemServices As ManagementPath = Nothing
        Dim remoteIPCheckTimeOut As Long

        Dim vmStates As New Dictionary(Of String, String)
        Dim macSpoof As String = String.Empty
        Dim dhcpguard As String = String.Empty
        Dim routerguard As String = String.Empty
        Dim mirrorMode As String = String.Empty
        Dim nicteam As String = String.Empty
        Dim bSetNothing As Boolean = False

        Dim IsDestinationConn As String = String.Empty
        Dim conMGRTimeOut As Boolean

        Dim scopeNS As System.Management.ManagementScope = Nothing
        Try


            nCurrentRecord = 0
            conMGRConnStatus = mGeneral.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Every server-list query is limited to the current domain. Profile mode below appends
            ' the [Profile Name] filter.
            strWherePart = "DomainName = " & Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName)

            'Get Server List in DB & Screen
            If nMode = 0 Then 'All Servers
                ' With scan option 0, EnumMode 0 refreshes the domain computer list and reads
                ' tblServers, while any other value reads tblADServers as it is.
                If (EnumMode = 0) Then
                    mDataCollection.GetComputersInDomain(mstrDomainName, strDBName, "Networking", TimeStamp)
                    IsDestinationConn = strDBName
                    strDBServersList = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblServers"
                Else
                    IsDestinationConn = strDBName
                    strDBServersList = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblADServers"
                End If
            ElseIf nMode = 1 Then 'Summary Hosts
                IsDestinationConn = strDBName
                strDBServersList = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf nMode = 2 Then 'Profile Computers
                IsDestinationConn = strDBName
                strDBServersList = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblProfileComputerList"
                strWherePart = strWherePart & " AND [" & "Profile Name" & "]" & " = " & Hyper_V_Suite_Common.mGlob.Quotes(profileName)
            End If

            'Query for retrieving records from the server list table
            strSQLServersList = "SELECT * from " & strDBServersList & " WHERE " & strWherePart

            'Get number of records collection has
            nRecCount = mDataCollection.GetRecordCount(strDBServersList, strDBName, "Networking", strWherePart)
            ' The progress maximum is the server-list row count, and each row advances one step
            ' whatever its outcome.
            objProcessingDlg.SetMaxProgressBarValue(nRecCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(nCurrentRecord, nRecCount)

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                'Open a connection & recordset to the destination database
                bDestDBHasData = Hyper_V_Suite_Common.mGlob.OpenConnection(connDest, strDBName)
                ' The condition 1=2 yields an empty recordset with the feature table's columns,
                ' used only to append rows.
                bDestRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordSet(records, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblAdvancedFeatures where 1=2", connDest, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)

                'Open a connection & recordset to the Server lists either tblServers or tblADServer
                bServerDBHasData = Hyper_V_Suite_Common.mGlob.OpenConnection(connServerList, strDBName)
                bServerRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordSet(recServerList, strSQLServersList, connServerList, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                'Open a connection & recordset to the destination database
                bDestDBHasData = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(connDest, strDBName)
                bDestRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(connDest, records, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblAdvancedFeatures where 1=2")

                'Open a connection & recordset to the Server lists either tblServers or tblADServer
                bServerDBHasData = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(connServerList, strDBName)
                bServerRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(connServerList, recServerList, strSQLServersList)
            End If 'BACKENDDATABSE

            ' All four opens must succeed before hosts are processed. The closes below unwind in
            ' reverse order of opening.
            If bDestDBHasData Then
                If bDestRSHasData Then
                    If bServerDBHasData Then
                        If bServerRSHasData Then
                            'Get the next record from Recordset and check whether the server accessible or not
                            While (Not mblnReportCollectionCanceled And Not recServerList.EOF)
                                Try

                                    If mGeneral.GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    ' Cleared for each host so that no earlier host's WMI scope is
                                    ' reused.
                                    scopeNS = Nothing
                                    wbemServices = Nothing

                                    'Get the HostName from the Server List tbleServers or tblADServers
                                    HostName = recServerList("Host Name").Value

                                    'Get the domainName
                                    domain = recServerList("Domain Name").Value

                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName), vbNewLine, HostName))

                                    remoteIPCheckTimeOut = 0
                                    ' remoteIPCheckTimeOut starts at 0 for each host and is
                                    ' reported as the error number if the host does not answer.
                                    If mDataCollection.IsHostPinging(HostName, remoteIPCheckTimeOut) = True Then
                                        bHostingComputerSystem = mDataCollection.IsHostingComputerSystem(HostName, mstrUserName, mstrPassword, domain)
                                        If bHostingComputerSystem Then
                                            strCIMVersion = mDataCollection.GetWindowsVersion(HostName, mstrUserName, mstrPassword)

                                            ' A version string starting with "6.0" or "6.1" uses
                                            ' the older namespace and the matching ForV feature
                                            ' call. Any other string uses the v2 namespace.
                                            If strCIMVersion.StartsWith("6.0") Or strCIMVersion.StartsWith("6.1") Then
                                                strWMINameSpace = "\\" & HostName & "\root\virtualization"
                                                scopeNS = New System.Management.ManagementScope(strWMINameSpace)
                                                isR2CIMVersion = False
                                            Else
                                                strWMINameSpace = "\\" & HostName & "\root\virtualization\v2"
                                                scopeNS = New System.Management.ManagementScope(strWMINameSpace)
                                                isR2CIMVersion = True
                                            End If

                                            ' Explicit credentials are applied only for a remote
                                            ' host, and only when both the user name and the
                                            ' password are set, because WMI does not take them for
                                            ' local connections.
                                            If (Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And (Not HostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase))) Then
                                                scopeNS.Options.Username = mstrUserName
                                                scopeNS.Options.Password = mstrPassword
                                            End If

                                            scopeNS.Connect()

                                            If scopeNS.IsConnected = True Then
                                                ' A Nothing or empty map adds no rows for this host
                                                ' and no error entry.
                                                vmStates = mDataCollection.GetVMState(HostName, mstrUserName, mstrPassword, strCIMVersion, "", Nothing)
                                                If vmStates IsNot Nothing AndAlso vmStates.Count > 0 Then
                                                    For Each oKVP As KeyValuePair(Of String, String) In vmStates
                                                        curVMName = oKVP.Key
                                                        ' The host's own entry is skipped with a
                                                        ' case-insensitive match.
                                                        If Not String.Equals(curVMName, HostName, StringComparison.InvariantCultureIgnoreCase) Then
                                                            records.AddNew()
                                                            records("DomainName") = domain
                                                            ' All five outputs are cleared per VM, so a failed
                                                            ' query cannot carry values over from the previous
                                                            ' VM.
                                                            macSpoof = ""
                                                            dhcpguard = ""
                                                            routerguard = ""
                                                            mirrorMode = ""
                                                            nicteam = ""
                                                            Try

                                                                ' The v2 and older namespaces are read by different
                                                                ' helpers, but both fill the same five values.
                                                                If (isR2CIMVersion = True) Then
                                                                    VMSummaryInformation.GetAdapterFeatureSettings(curVMName, scopeNS, macSpoof, dhcpguard, routerguard, mirrorMode, nicteam)
                                                                Else
                                                                    VMSummaryInformation.GetAdapterFeatureSettingsForV(curVMName, scopeNS, macSpoof, dhcpguard, routerguard, mirrorMode, nicteam)
                                                                End If
                                                            Catch ex As Exception
                                                                ' A failed settings query is recorded against the
                                                                ' VM. The row is still saved with the values present
                                                                ' at that point.
                                                                mDataCollection.SetErrorInfo(strDBName, curVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, css, "GetNetworkAdapterAdvancedFeature", "Networking", TimeStamp)
                                                            End Try

                                                            records("Host Name") = HostName
                                                            records("VM Name") = curVMName
                                                            records("MAC address spoofing") = macSpoof
                                                            records("DHCP guard") = dhcpguard
                                                            records("Router guard") = routerguard
                                                            records("Mirroring Mode") = mirrorMode
                                                            records("NIC Teaming") = nicteam
                                                            ' Each row carries its own collection time.
                                                            records("Status Recorded as on") = DateTime.Now
                                                            records.Update()
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' An unreachable host is recorded with
                                        ' remoteIPCheckTimeOut as the error number.
                                        mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, remoteIPCheckTimeOut, "Unable to Bind to computer", css, "GetNetworkAdapterAdvancedFeature", "Networking", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Any other failure for this host is recorded against the host
                                    ' name, and the loop continues with the next server.
                                    mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, Err.Number, Err.Description, css, "GetNetworkAdapterAdvancedFeature", "Networking", TimeStamp)
                                End Try
                                ' These steps sit outside the Try, so a failing host still
                                ' advances both the progress bar and the server list.
                                nCurrentRecord = nCurrentRecord + 1
                                objProcessingDlg.SetProgress(nCurrentRecord, nRecCount)
                                recServerList.MoveNext()
                            End While

                            ' The server-list recordset is closed only on the path where it opened
                            ' successfully.
                            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                                bSetNothing = True
                                Hyper_V_Suite_Common.mGlob.CloseRecordset(recServerList, bSetNothing)

                            Else
                                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(recServerList)

                            End If

                        End If

                        ' The server-list connection is closed whenever it opened, even if its
                        ' recordset did not.
                        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                            Hyper_V_Suite_Common.mGlob.CloseConnection(connServerList)

                        Else
                            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connServerList)

                        End If

                    End If

                    ' The destination recordset is closed after all hosts, using the helper that
                    ' matches the backend.
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                        bSetNothing = True
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(records, bSetNothing)

                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(records)

                    End If

                End If

                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(connDest)

                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connDest)

                End If

            End If
            ' When either destination open failed, the server-list cleanup above was skipped, so
            ' CloseServerList performs it here.
            If Not (bDestDBHasData And bDestRSHasData) Then
                CloseServerList(recServerList, connServerList, bServerDBHasData, bServerRSHasData)
            End If

        Catch ex As Exception
            ' Only errors outside the per-host Try reach this log entry.
            mGlob.WriteToLog(Err.Number, ex.Message, css, "GetNetworkAdapterAdvancedFeatures")
        End Try

    End Sub

    ''' <summary>
    ''' Writes one tblAdvancedFeatures row for each VM on mstrHostName, whatever the VM's state. The
    ''' host is checked and its VM map read before the table is opened. An unreachable host records
    ''' an error and returns, and a connected host with no VMs returns without touching the
    ''' database.
    ''' </summary>
    Private Sub GetNetworkAdapterAdvancedFeaturesForHost(ByVal strDBName As String)

        Dim strDestConStr As String = String.Empty
        Dim nCurrentRecord As Integer
        Dim nTotalRecords As Integer
        Dim strComputerNames As String
        Dim strTableNamePrefix As String

        Dim bTableHasRecords As Boolean
        Dim bHostingComputerSystem As Boolean
        Dim isConnected As Boolean

        Dim strSQLServersList As String
        Dim strDBServersList As String
        Dim strWherePart As String = ""
        Dim connDest As Object
        Dim ConnectString As String
        Dim bDestDBHasData As Boolean = False

        Dim bDestRSHasData As Boolean = False
        Dim recServerList As Object   'ADODB.Recordset
        Dim connServerList As Object  'ADODB.Connection
        Dim bServerRSHasData As Boolean = False
        Dim bServerDBHasData As Boolean = False
        Dim records As Object

        nCurrentRecord = 0
        recServerList = Nothing
        connServerList = Nothing
        connDest = Nothing
        records = Nothing
        bServerRSHasData = False
        bServerDBHasData = False
        ConnectString = ""

        Dim HostName As String
        Dim domain As String
        Dim curVMName As String = ""

        Dim nRecCount As Integer

        Dim conMGRConnStatus As mGeneral.ConMGRConnectionStatus = mGeneral.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim strCIMVersion As String = Nothing
        Dim isR2CIMVersion As Boolean = False

        Dim strWMINameSpace As String = ""
        Dim wbemServices As ManagementPath = Nothing
        Dim remoteIPCheckTimeOut As Long

        Dim vmStates As New Dictionary(Of String, String)
        Dim macSpoof As String = String.Empty
        Dim dhcpguard As String = String.Empty
        Dim routerguard As String = String.Empty
        Dim mirrorMode As String = String.Empty
        Dim nicteam As String = String.Empty
        Dim bSetNothing As Boolean = False


        Dim IsDestinationConn As String = String.Empty
        Dim conMGRTimeOut As Boolean

        Dim scopeNS As System.Management.ManagementScope = Nothing
        Try


            nCurrentRecord = 0
            conMGRConnStatus = mGeneral.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            wbemServices = Nothing
            scopeNS = Nothing
            ' The host and domain come from the properties, not from a server list.
            HostName = mstrHostName
            domain = mstrDomainName



            remoteIPCheckTimeOut = 0
            ' An unreachable host is recorded and the method returns before the table is opened.
            If mDataCollection.IsHostPinging(HostName, remoteIPCheckTimeOut) = True Then

                bHostingComputerSystem = mDataCollection.IsHostingComputerSystem(HostName, mstrUserName, mstrPassword, domain)
                ' A host that fails this check leaves vmStates empty and nTotalRecords at 0, so
                ' the table is opened but nothing is written.
                If bHostingComputerSystem Then
                    strCIMVersion = mDataCollection.GetWindowsVersion(HostName, mstrUserName, mstrPassword)
                    If strCIMVersion.StartsWith("6.0") Or strCIMVersion.StartsWith("6.1") Then
                        strWMINameSpace = "\\" & HostName & "\root\virtualization"
                        scopeNS = New System.Management.ManagementScope(strWMINameSpace)
                        isR2CIMVersion = False
                    Else
                        strWMINameSpace = "\\" & HostName & "\root\virtualization\v2"
                        scopeNS = New System.Management.ManagementScope(strWMINameSpace)
                        isR2CIMVersion = True
                    End If

                    If (Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And (Not HostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase))) Then
                        scopeNS.Options.Username = mstrUserName
                        scopeNS.Options.Password = mstrPassword
                    End If

                    scopeNS.Connect()

                    If scopeNS.IsConnected = True Then
                        vmStates = mDataCollection.GetVMState(HostName, mstrUserName, mstrPassword, strCIMVersion, "", Nothing)
                        If vmStates IsNot Nothing AndAlso vmStates.Count > 0 Then
                            ' The progress maximum includes any entry that matches the host name,
                            ' even though that entry is skipped below.
                            nTotalRecords = vmStates.Count
                        Else
                            ' With no VMs the method returns without writing a status or an error.
                            Exit Sub
                        End If


                        '**************************
                    End If
                    ''*******************************************

                End If
            Else
                mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, remoteIPCheckTimeOut, "Unable to Bind to computer", css, "GetManagementReportForHost", "Networking", TimeStamp)
                Exit Sub
            End If
            objProcessingDlg.SetMaxProgressBarValue(nTotalRecords)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(nCurrentRecord, nTotalRecords)

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                'Open a connection & recordset to the destination database
                bDestDBHasData = Hyper_V_Suite_Common.mGlob.OpenConnection(connDest, strDBName)
                bDestRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordSet(records, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblAdvancedFeatures where 1=2", connDest, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                'Open a connection & recordset to the destination database
                bDestDBHasData = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(connDest, strDBName)
                bDestRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(connDest, records, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblAdvancedFeatures where 1=2")
            End If

            If bDestDBHasData Then
                If bDestRSHasData Then

                    Try

                        If mGeneral.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        ' Each VM in the map that was read before the table opened is processed in
                        ' turn.
                        For Each oKVP As KeyValuePair(Of String, String) In vmStates
                            ' Messages are pumped once per VM so a Cancel click can take effect
                            ' between VMs.
                            If mGeneral.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                            ' After a cancel, the remaining VMs are only counted toward progress
                            ' and are not queried.
                            If Not mblnReportCollectionCanceled Then
                                curVMName = oKVP.Key
                                ' The host's own entry is skipped with a case-insensitive match.
                                If Not String.Equals(curVMName, HostName, StringComparison.InvariantCultureIgnoreCase) Then
                                    records.AddNew()
                                    records("DomainName") = domain
                                    ' The outputs are reset so that a failing VM does not inherit
                                    ' the previous VM's settings.
                                    macSpoof = ""
                                    dhcpguard = ""
                                    routerguard = ""
                                    mirrorMode = ""
                                    nicteam = ""
                                    Try

                                        ' The helper used depends on the namespace chosen from the
                                        ' version prefix. Both fill the same five values.
                                        If (isR2CIMVersion = True) Then
                                            VMSummaryInformation.GetAdapterFeatureSettings(curVMName, scopeNS, macSpoof, dhcpguard, routerguard, mirrorMode, nicteam)
                                        Else
                                            VMSummaryInformation.GetAdapterFeatureSettingsForV(curVMName, scopeNS, macSpoof, dhcpguard, routerguard, mirrorMode, nicteam)
                                        End If
                                    Catch ex As Exception
                                        ' A failed settings query is recorded against the VM, and
                                        ' the row is still saved.
                                        mDataCollection.SetErrorInfo(strDBName, curVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, css, "GetNetworkAdapterAdvancedFeature", "Networking", TimeStamp)
                                    End Try

                                    records("Host Name") = HostName
                                    records("VM Name") = curVMName
                                    records("MAC address spoofing") = macSpoof
                                    records("DHCP guard") = dhcpguard
                                    records("Router guard") = routerguard
                                    records("Mirroring Mode") = mirrorMode
                                    records("NIC Teaming") = nicteam
                                    records("Status Recorded as on") = DateTime.Now
                                    ' There is no per-VM Try around the save. An error here leaves
                                    ' this VM's row pending, and the outer Catch ends the loop.
                                    records.Update()

                                End If

                            End If
                            ' Every map entry advances progress, including the skipped and
                            ' canceled ones.
                            nCurrentRecord = nCurrentRecord + 1
                            objProcessingDlg.SetProgress(nCurrentRecord, nTotalRecords)
                        Next

                    Catch ex As Exception
                        ' Records any error that escapes the loop against the host, and stops
                        ' processing the remaining VMs.
                        mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, Err.Number, Err.Description, css, "GetSummaryReportForHost", "Networking", TimeStamp)
                    End Try

                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                        bSetNothing = True
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(records, bSetNothing)

                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(records)

                    End If

                End If

                ' The destination connection is closed whenever it opened successfully.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(connDest)

                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connDest)

                End If

            End If

        Catch ex As Exception
            ' Errors from the ping, version or WMI steps are logged here and not written to the
            ' report.
            mGlob.WriteToLog(Err.Number, ex.Message, css, "GetNetworkAdapterAdvancedFeaturesForHost")
        End Try

    End Sub

    ''' <summary>
    ''' Writes one tblAdvancedFeatures row for the VM named in mstrVMName on mstrHostName. It
    ''' requires a reachable host that passes IsHostingComputerSystem, a connected WMI scope and a
    ''' non-empty VM map. Unlike GetSummaryReportforVM, it never looks the VM up in that map.
    ''' </summary>
    Private Sub GetManagementReportforVM(ByVal strDBName As String)

        Dim strDestConStr As String = String.Empty
        Dim nCurrentRecord As Integer
        Dim nTotalRecords As Integer
        Dim strComputerNames As String
        Dim strTableNamePrefix As String

        Dim bTableHasRecords As Boolean
        Dim bHostingComputerSystem As Boolean
        Dim isConnected As Boolean

        Dim strSQLServersList As String
        Dim strDBServersList As String
        Dim strWherePart As String = ""
        Dim connDest As Object
        Dim ConnectString As String
        Dim bDestDBHasData As Boolean = False

        Dim bDestRSHasData As Boolean = False
        Dim recServerList As Object   'ADODB.Recordset
        Dim connServerList As Object  'ADODB.Connection
        Dim bServerRSHasData As Boolean = False
        Dim bServerDBHasData As Boolean = False
        Dim records As Object

        nCurrentRecord = 0
        recServerList = Nothing
        connServerList = Nothing
        connDest = Nothing
        records = Nothing
        bServerRSHasData = False
        bServerDBHasData = False
        ConnectString = ""

        Dim HostName As String
        Dim domain As String
        Dim curVMName As String = ""

        Dim nRecCount As Integer

        Dim conMGRConnStatus As mGeneral.ConMGRConnectionStatus = mGeneral.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim strCIMVersion As String = Nothing
        Dim isR2CIMVersion As Boolean = False

        Dim strWMINameSpace As String = ""
        Dim wbemServices As ManagementPath = Nothing
        Dim remoteIPCheckTimeOut As Long

        Dim vmStates As New Dictionary(Of String, String)
        Dim macSpoof As String = String.Empty
        Dim dhcpguard As String = String.Empty
        Dim routerguard As String = String.Empty
        Dim mirrorMode As String = String.Empty
        Dim nicteam As String = String.Empty
        Dim bSetNothing As Boolean = False


        Dim IsDestinationConn As String = String.Empty
        Dim conMGRTimeOut As Boolean

        Dim scopeNS As System.Management.ManagementScope = Nothing
        Try


            nCurrentRecord = 0
            conMGRConnStatus = mGeneral.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

            wbemServices = Nothing
            scopeNS = Nothing
            HostName = mstrHostName
            ' The host and domain come from the properties. The VM name is read directly from
            ' mstrVMName below.
            domain = mstrDomainName

            remoteIPCheckTimeOut = 0
            If mDataCollection.IsHostPinging(HostName, remoteIPCheckTimeOut) = True Then

                bHostingComputerSystem = mDataCollection.IsHostingComputerSystem(HostName, mstrUserName, mstrPassword, domain)
                If bHostingComputerSystem Then

                    strCIMVersion = mDataCollection.GetWindowsVersion(HostName, mstrUserName, mstrPassword)
                    If strCIMVersion.StartsWith("6.0") Or strCIMVersion.StartsWith("6.1") Then
                        strWMINameSpace = "\\" & HostName & "\root\virtualization"
                        scopeNS = New System.Management.ManagementScope(strWMINameSpace)
                        isR2CIMVersion = False
                    Else
                        strWMINameSpace = "\\" & HostName & "\root\virtualization\v2"
                        scopeNS = New System.Management.ManagementScope(strWMINameSpace)
                        isR2CIMVersion = True
                    End If

                    If (Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And (Not HostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase))) Then
                        scopeNS.Options.Username = mstrUserName
                        scopeNS.Options.Password = mstrPassword
                    End If

                    scopeNS.Connect()

                    If scopeNS.IsConnected = True Then
                        vmStates = mDataCollection.GetVMState(HostName, mstrUserName, mstrPassword, strCIMVersion, "", Nothing)

                        If vmStates IsNot Nothing AndAlso vmStates.Count > 0 Then
                            ' Exactly one row is expected, so the progress maximum is 1.
                            nTotalRecords = 1
                        Else

                            Exit Sub
                        End If
                    Else
                        ' When the scope is not connected, the error is recorded with the current
                        ' Err.Number and the method returns.
                        mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, Err.Number, "Unable to connect to the WMI namespace", css, "GetManagementReportforVM", "Networking", TimeStamp)
                        Exit Sub
                    End If

                Else
                    ' Unlike the summary VM path, a host that fails IsHostingComputerSystem
                    ' returns here, so no table is opened.
                    Exit Sub
                End If
            Else
                ' An unreachable host is recorded with remoteIPCheckTimeOut as the error number,
                ' and the method returns.
                mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, remoteIPCheckTimeOut, "Unable to Bind to computer", css, "GetManagementReportforVM", "Networking", TimeStamp)
                Exit Sub
            End If
            objProcessingDlg.SetMaxProgressBarValue(nTotalRecords)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Hyper_V_Suite_Common.mGlob.Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(nCurrentRecord, nTotalRecords)

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                'Open a connection & recordset to the destination database
                bDestDBHasData = Hyper_V_Suite_Common.mGlob.OpenConnection(connDest, strDBName)
                bDestRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordSet(records, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblAdvancedFeatures where 1=2", connDest, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                'Open a connection & recordset to the destination database
                bDestDBHasData = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(connDest, strDBName)
                bDestRSHasData = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(connDest, records, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Networking", TimeStamp) & "tblAdvancedFeatures where 1=2")
            End If

            If bDestDBHasData Then
                If bDestRSHasData Then

                    Try

                        If mGeneral.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        ' Shows the host and, on a second line, the VM being processed.
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Hyper_V_Suite_Common.mGlob.Quotes(mstrHostName), vbNewLine, mstrVMName))

                        ' This is a case-sensitive comparison with the host name. The map is only
                        ' required to be non-empty, so mstrVMName does not need to be one of its
                        ' keys.
                        If (Not String.Equals(mstrVMName, HostName)) And (Not mblnReportCollectionCanceled) Then
                            records.AddNew()
                            records("DomainName") = domain

                            ' The five outputs still hold their initial empty strings, since only
                            ' one VM is processed. A failed query therefore leaves the affected
                            ' columns blank.
                            Try
                                If (isR2CIMVersion = True) Then
                                    VMSummaryInformation.GetAdapterFeatureSettings(mstrVMName, scopeNS, macSpoof, dhcpguard, routerguard, mirrorMode, nicteam)
                                Else
                                    VMSummaryInformation.GetAdapterFeatureSettingsForV(mstrVMName, scopeNS, macSpoof, dhcpguard, routerguard, mirrorMode, nicteam)
                                End If
                            Catch ex As Exception
                                ' A failed settings query is recorded against the VM, and the row
                                ' is still saved below.
                                mDataCollection.SetErrorInfo(strDBName, mstrVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, css, "GetNetworkAdapterAdvancedFeature", "Networking", TimeStamp)
                            End Try


                            records("Host Name") = HostName
                            records("VM Name") = mstrVMName
                            records("MAC address spoofing") = macSpoof
                            records("DHCP guard") = dhcpguard
                            records("Router guard") = routerguard
                            records("Mirroring Mode") = mirrorMode
                            records("NIC Teaming") = nicteam
                            records("Status Recorded as on") = DateTime.Now

                            records.Update()

                            ' Progress reaches 1 only after a successful Update.
                            nCurrentRecord = nCurrentRecord + 1
                            objProcessingDlg.SetProgress(nCurrentRecord, nTotalRecords)
                        End If
                    Catch ex As Exception
                        ' A failure while filling or saving the row is recorded against the host.
                        mDataCollection.SetErrorInfo(strDBName, HostName, mstrTabName, mstrTabName, Err.Number, Err.Description, css, "GetManagementReportforVM", "Networking", TimeStamp)
                    End Try

                    ' The destination recordset is closed only when it was opened, using the
                    ' backend's matching helper.
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                        bSetNothing = True
                        Hyper_V_Suite_Common.mGlob.CloseRecordset(records, bSetNothing)

                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(records)

                    End If

                End If

                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(connDest)

                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connDest)

                End If

            End If

        Catch ex As Exception
            ' Errors before the table opened, such as a ping or WMI failure, are logged here
            ' instead of recorded in the report.
            mGlob.WriteToLog(Err.Number, ex.Message, css, "GetNetworkAdapterAdvancedFeaturesForVM")
        End Try

    End Sub

    ''' <summary>
    ''' Closes the server list recordset and connection when their opens succeeded.
    ''' </summary>
    Private Sub CloseServerList(ByRef recServerList As Object, ByRef connServerList As Object, ByVal bServerDBHasData As Boolean, ByVal bServerRSHasData As Boolean)
        ' Always passed as True to CloseRecordset on the Access path.
        Dim bSetNothing As Boolean = True
        If bServerDBHasData Then
            ' The recordset is closed only when its connection and the recordset both opened
            ' successfully. The connection is closed whenever it opened, even if the recordset did
            ' not.
            If bServerRSHasData Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(recServerList, bSetNothing)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(recServerList)
                End If
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DBLocationEnum.LocationAccess Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(connServerList)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(connServerList)
            End If
        End If
    End Sub

End Class
