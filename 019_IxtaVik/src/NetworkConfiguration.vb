' Collects one tab of a network-configuration report over WMI for every host listed for a domain,
' and stores the rows in report tables. The tab is IP configuration, login profiles, network
' adapters or network protocols. CollectData records the request in inherited fields and shows a
' modal ProcessingDialog that is handed this object. PrepareReport then either starts a
' BackgroundWorker whose DoWork handler, objBGWorker, runs the collector that matches mstrTabName,
' or, in schedule mode, runs that collector directly. Each collector reads hosts from a table
' chosen by the scan option, pings each host, opens WMI with the configured credentials and
' appends rows through a separate database connection. Cancellation is shared through
' mblnReportCollectionCanceled, and the end state and collection time go to
' SetReportCollectionStatus.
Imports System.ComponentModel  ''To load the Background Worker
Imports ARKWECommon

''' <summary>
''' The COM ProgId lets this data collector be created by name from COM clients. Most request state
''' (mstrReportID, mstrTabName, mstrUserName and the like) lives in fields inherited from
''' DataCollectionBase, which the property setters and CollectData fill before any collector runs.
''' </summary>
<System.Runtime.InteropServices.ProgId("NetworkConfiguration_NET.NetworkConfiguration")> Public Class NetworkConfiguration
    Inherits SELLETOCommon.DataCollectionBase

    ''' <summary>
    ''' Passed as the class tag to WriteToLog by CollectData and PrepareReport. The collector
    ''' methods pass the literal "NetworkConfiguration" instead, so both spellings end up in the
    ''' log.
    ''' </summary>
    Const cstrClassName As String = "NetworkConfiguration"

    'Properties to set the Data Collector Mode
    Public Property IsInteractive As String
    ''' <summary>
    ''' When EnumMode is 0, scan option 0 builds its host list with GetSelectedComputerinDomains
    ''' into the tblServers table. Any other value reloads the saved connection details and lists
    ''' hosts from the directory into tblADServers.
    ''' </summary>
    Public Property EnumMode As Integer
    'Variable contains the field processingdialog
    Private WithEvents objProcessingDlg As ProcessingDialog

#Region "Public Properties and Variables"
    ''' <summary>
    ''' The collectors set WorkerReportsProgress and WorkerSupportsCancellation on this field when
    ''' not in schedule mode. The worker PrepareReport actually starts is the one stored in
    ''' ProcessingDialog.mBackGroundWorker.
    ''' </summary>
    Friend WithEvents mBackGroundWorker As New BackgroundWorker

    Private mObjConMGRObject As Object
    ''' <summary>
    ''' Write-only, so callers can hand over a connection-manager object without being able to read
    ''' it back. The value is only kept in mObjConMGRObject.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            mObjConMGRObject = value
        End Set
    End Property

    'properties to filter the Enum Mode Data Collection
    Public Property DC As Boolean
    ''' <summary>
    ''' DC, Servers and Computers are passed unchanged to both host-list builders for scan option 0
    ''' and act as filters on which kinds of machine get listed. They have no effect for scan
    ''' options 1 and 2, which read already-filled tables.
    ''' </summary>
    Public Property Servers As Boolean
    Public Property Computers As Boolean

    ''' <summary>
    ''' The getter returns the inherited mstrAppPath, which CurrentPath uses to build file paths.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal value As String)
            mstrAppPath = value
            ' The same value is mirrored into the module-level gstrAppPath, so module code that
            ' reads that global sees the path set here. Setting only mstrAppPath would leave the
            ' global out of step.
            modDeclarations.gstrAppPath = value
        End Set
    End Property
    ''' <summary>
    ''' Stored for the inherited logging code. Nothing shown in this class reads it back.
    ''' </summary>
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal value As String)
            mstrErrorLogFile = value
        End Set
    End Property

    ''' <summary>
    ''' This host name is used only in the status row written by SetReportCollectionStatus. It is
    ''' not the machine being scanned; each scanned host comes from the "Host Name" column of the
    ''' host table.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal value As String)
            mstrHostName = value
        End Set
    End Property

    ''' <summary>
    ''' Passed with ConnectAsUser to WMIOpenObjectEx and to every per-adapter helper
    ''' (GetIPAddressOfComputer, GetAdapterID and the others), so one credential pair is used for
    ''' all hosts in a run.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property

    ''' <summary>
    ''' The domain name drives three things: the DomainName filter in every host-list query, the
    ''' quoted name in the progress text, and the domain in the status row. For scan option 0 it
    ''' also tells the host-list builders which domain to enumerate.
    ''' </summary>
    Public WriteOnly Property DomainName() As String
        Set(ByVal value As String)
            mstrDomainName = value
        End Set
    End Property

    ''' <summary>
    ''' The account name used for all remote WMI connections in a run. It is paired with
    ''' ConnectAsPassword.
    ''' </summary>
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal value As String)
            mstrUserName = value
        End Set
    End Property
    ''' <summary>
    ''' Set by CollectData and read only for scan option 2, where it narrows the host table to one
    ''' profile through the [Profile Name] condition.
    ''' </summary>
    Private strScanProfileName As String
#End Region
    ''' <summary>
    ''' Adds a backslash between the app path and the file name only when the path does not already
    ''' end with one. For example, "C:\App" with "a.log" gives "C:\App\a.log", while "C:\App\" gives
    ''' the same result. With an empty app path, Right returns "", so the result is "\a.log".
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        ''To get the current path

        CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName

    End Function

    ''' <summary>
    ''' Entry point for one collection run. It copies the request into instance fields that
    ''' PrepareReport and the collectors read later, then blocks on the modal processing dialog
    ''' until the run ends. Any error is sent to LocalError and logged rather than raised to the
    ''' caller. strScanProfileName is only consulted when iScanOption is 2.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")

        'Function starts the aspect collection

        On Error GoTo LocalError

        ' These fields must be set before the dialog is shown, because PrepareReport, objBGWorker
        ' and the collectors read the tab name, scan option, database name and report ID from them
        ' rather than from parameters.
        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        ' Me is needed because the optional parameter has the same name as the field, and without
        ' it the assignment would only touch the parameter.
        Me.strScanProfileName = strScanProfileName

        'Display the processing dialog here
        objProcessingDlg = New ProcessingDialog
        ' The progress form is given to the dialog as its progress display. It is disposed here
        ' once ShowDialog returns.
        Dim oProgressForm As New ProgressForm


        objProcessingDlg.ProgressDialog = oProgressForm
        objProcessingDlg.DataCollectorObject = Me
        ' Only the exact value "N" selects schedule mode; any other value, including Nothing,
        ' leaves the run interactive. PrepareReport and every collector branch on the resulting
        ' IsScheduleMode.
        objProcessingDlg.IsScheduleMode = IIf(IsInteractive = "N", True, False)
        objProcessingDlg.ShowCancelButton(True)
        ' The Cancel button is visible but disabled at first. PrepareReport keeps it disabled
        ' while preparing, and each collector enables it only after the host count and progress
        ' range are set.
        objProcessingDlg.CancelButtonEnabled = False

        'Displaying Processing Dialog
        objProcessingDlg.ShowDialog()
        ' ShowDialog blocks until the dialog is closed. In both modes that close comes from
        ' CloseDialog, either in PrepareReport or in BackGroundWorkerComplete, so disposing the
        ' form here happens after collection has finished or been cancelled.
        oProgressForm.Dispose()

        Exit Sub

' The error is logged and the method returns normally, so a failure while setting up the dialog
' leaves no status row and no exception for the caller.
LocalError:
        ' Write the Error to a Log file
        mGlob.WriteToLog(Err.Number, Err.Description, cstrClassName, "CollectData")

    End Sub
    ''' <summary>
    ''' Starts the actual data collection after CollectData has created objProcessingDlg. If that
    ''' object is Nothing, the first call fails and the Try block only logs the error. Interactive
    ''' runs hand the work to a new BackgroundWorker and return at once. Schedule runs collect,
    ''' close the dialog and write the status row before returning.
    ''' </summary>
    Public Sub PrepareReport()
        'Function to prepare the aspect report
        Dim strState As String, strCollectionDate As String
        Try

            strState = String.Empty
            strCollectionDate = String.Empty

            ' Cancel is held off while the host list and record count are being prepared. The
            ' collector turns it back on once SetMaxProgressBarValue has been called.
            objProcessingDlg.EnableCancelButton(False)
            objProcessingDlg.SetReportDescription("Preparing to collect report...")

            ''Default cursor
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

            ' IsScheduleMode was set in CollectData from IsInteractive. False means a user is
            ' watching, so the work is moved off the calling thread.
            If objProcessingDlg.IsScheduleMode = False Then

                ' A fresh worker is created for each run and stored in the shared ProcessingDialog
                ' field, which objBGWorker reads back through its sender.
                ProcessingDialog.mBackGroundWorker = New BackgroundWorker
                ' The DoWork and RunWorkerCompleted handlers must be attached before
                ' RunWorkerAsync. Otherwise the worker would run with nothing to do, or finish
                ' without closing the dialog and writing the status.
                AddHandler ProcessingDialog.mBackGroundWorker.DoWork, AddressOf Me.objBGWorker
                AddHandler ProcessingDialog.mBackGroundWorker.RunWorkerCompleted, AddressOf Me.BackGroundWorkerComplete
                ' RunWorkerAsync returns immediately. From here on, the closing steps (CloseDialog
                ' and SetReportCollectionStatus) are done by BackGroundWorkerComplete, not by this
                ' method.
                ProcessingDialog.mBackGroundWorker.RunWorkerAsync()

                Dim mProgressForm As ProgressForm
                mProgressForm = New ProgressForm
                If mProgressForm.InvokeRequired = True Then
                    mProgressForm.Invoke(New System.Windows.Forms.MethodInvoker(Sub() mProgressForm = New ProgressForm))
                Else
                    mProgressForm = New ProgressForm
                End If


            Else
                ' Schedule mode runs the collector on the calling thread. A tab name outside the
                ' four cases collects nothing, but still falls through to the status write below.
                Select Case mstrTabName
                    Case "IP Configuration"
                        Call GetIPConfiguration(miScanOption, mstrReportDBName)
                    Case "Login Profiles"
                        Call GetLoginProfiles(miScanOption, mstrReportDBName)
                    Case "Network Adapters"
                        Call GetNetworkAdapters(miScanOption, mstrReportDBName)
                    Case "Network Protocols"
                        Call GetNetworkProtocols(miScanOption, mstrReportDBName)
                End Select

                ' Closing the dialog is what lets ShowDialog in CollectData return.
                objProcessingDlg.CloseDialog()

                ' The complete flag is raised only when the run was not cancelled. A cancelled run
                ' leaves the flag as it was.
                If mblnReportCollectionCanceled = False Then
                    mblnReportCollectionComplete = True
                End If

                '' Error and Log reporting
                strState = "D"
                ' For example, a run cancelled by the user keeps mblnReportCollectionComplete
                ' unset, so the status row gets "C". A run that finishes gets "D".
                If mblnReportCollectionComplete = False Then
                    strState = "C"
                End If

                ' Format gives a two-digit day, abbreviated month name, four-digit year and
                ' 12-hour time with an AM/PM designator. The matching code in
                ' BackGroundWorkerComplete uses the same pattern, so both modes store dates alike.
                strCollectionDate = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")

                'Insert the status into the reportstatus table
                modFunctions.SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strState, "NetworkConfigurations", TimeStamp, strCollectionDate)

            End If

        Catch ex As Exception
            ' Err.Number is passed with the exception message, so the logged number comes from
            ' VB's error object rather than from ex.
            mGlob.WriteToLog(Err.Number, ex.Message, cstrClassName, "PrepareReport")
        End Try

        ''Set the wait cursor
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

    End Sub

    ''' <summary>
    ''' Raised by the dialog through WithEvents when Cancel is clicked. The flag it sets is checked
    ''' by each collector's host loop and per-object loops, which stop at the next check rather than
    ''' at once.
    ''' </summary>
    Private Sub ProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        'If the cancel button is clicked
        mblnReportCollectionCanceled = True
    End Sub
#Region "Report Specific Functions"
    ''' <summary>
    ''' Writes one row per IP address index for each IP-enabled adapter on each reachable host into
    ''' tblIPConfiguration. Adapter-level values are gathered once per adapter. The address, subnet,
    ''' gateway and DNS lists come from separate helpers keyed by the adapter Index, and they are
    ''' zipped row by row. On Error Resume Next keeps one bad host or property from stopping the
    ''' run, so failures are checked through Err.Number at each step.
    ''' </summary>
    Private Sub GetIPConfiguration(ByVal iScanOption As Short, ByVal strReportDBName As String)

        On Error Resume Next

        Dim strDNSServerSearchOrderArray() As String
        Dim strNSArray() As String
        Dim strIPAddressSupressed() As String
        Dim strGATEWAYArray() As String
        Dim strIPSubnetSupressed() As String
        Dim IsMachinePinging As Boolean
        Dim bTmp As Boolean
        Dim lConnectionState As mDeclarations.ConMGRConnectionStatus
        Dim dtDHCPLeaseExpires As Date, dtDHCPLeaseObtained As Date
        Dim iCtr As Short
        Dim iAdapters As Short
        Dim iRetint As Integer
        Dim lngLong As Long
        Dim lngCosto As Integer
        Dim oWbemObjectSet As Object = Nothing
        Dim rsIPConfig As Object = Nothing
        Dim oWMIObject As Object = Nothing
        Dim oServerConnection As Object = Nothing
        Dim oTempServerssRS As Object = Nothing
        Dim mConnection As Object = Nothing
        Dim oServerssRS1 As Object = Nothing
        Dim strCaption1 As String
        Dim AClass As String
        Dim strDHCPEnabled As String
        Dim strDHCPServer As String
        Dim strDNSDomain As String
        Dim ADNSServers As String
        Dim strServerName As String
        Dim Strsql1 As String
        Dim oWbemSizeObject As Object = Nothing
        Dim TmpObjConnection As String = String.Empty
        Dim strServerTable As String = CStr("" = String.Empty)
        Dim ADomainName As String = String.Empty
        strIPAddressSupressed = Nothing
        Dim sDomainName As String = String.Empty
        strIPSubnetSupressed = Nothing
        strGATEWAYArray = Nothing
        strDNSServerSearchOrderArray = Nothing
        Dim AIPAddress As String = "", ASubnetMask As String = "", ADefaultGateway As String = ""
        Dim oServerssRS As Object = Nothing
        Dim blnConnectionOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnServerConnectionOpened As Boolean = False
        Dim blnServerRecordSetOpened As Boolean = False
        lConnectionState = mDeclarations.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected

        ' This base filter limits the host table to the requested domain. Scan option 2 extends
        ' it, and the same string is passed to GetRecordCount, so the progress total and the rows
        ' iterated use the same condition.
        AClass = "DomainName = " & Quotes(mstrDomainName)

        If Not objProcessingDlg.IsScheduleMode Then
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
        End If

        ' Only 0, 1 and 2 choose a host table. Option 0 first rebuilds a host list for the domain,
        ' while options 1 and 2 read tables filled earlier. Every table name is prefixed by
        ' GetSQLTablesPrefixName for this report's TimeStamp.
        If iScanOption = 0 Then

            'Get the computers to be scanned
            If EnumMode = 0 Then
                ' This fills the timestamp-prefixed tblServers table for the domain, filtered by
                ' the DC, Servers and Computers flags. It has to run before the count and the host
                ' query below read that table.
                Call modFunctions.GetSelectedComputerinDomains(mstrDomainName, strReportDBName, "NetworkConfigurations", TimeStamp, DC, Servers, Computers)
                TmpObjConnection = strReportDBName
                strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblServers"
            Else
                ' The saved connection details must be loaded before
                ' CollectADComputersInDomainForSchedule runs, because that call fills tblADServers
                ' from the directory.
                mGlob.ReadExistingConnection(System.IO.Path.Combine(mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strReportDBName, GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp), DC, Servers, Computers)
                TmpObjConnection = strReportDBName
                strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblADServers"
            End If
            'Gets all the computers from Resources
        ElseIf iScanOption = 1 Then
            'Get the computers to be scanned
            TmpObjConnection = strReportDBName
            ' Option 1 reuses the hosts already stored in tblDomainSummaryHostsList and builds no
            ' new list.
            strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanOption = 2 Then
            'get the computers from profile
            TmpObjConnection = strReportDBName
            strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblProfileComputerList"
            ' For example, with profile "Weekly" the filter becomes DomainName = Quotes(domain)
            ' AND [Profile Name] = Quotes("Weekly"), so only that profile's computers are scanned.
            AClass = AClass & " AND [Profile Name] = " & Quotes(strScanProfileName)

        End If
        ' For option 1 the query reads "SELECT * from <prefix>tblDomainSummaryHostsList WHERE
        ' DomainName = " followed by the quoted domain.
        Strsql1 = "SELECT * from " & strServerTable & " WHERE " & AClass
        bTmp = True

        ' The host count becomes the progress maximum. For example, 4 matching hosts give a bar
        ' from 0 to 4 that moves one step after each host, whatever the outcome for that host.
        lngCosto = modFunctions.GetRecordCount(strServerTable, strReportDBName, "NetworkConfigurations", AClass)
        objProcessingDlg.SetMaxProgressBarValue(lngCosto)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        ' iRetint is still 0 here, so the bar starts empty before the first host.
        objProcessingDlg.SetProgress(iRetint, lngCosto)
        objProcessingDlg.EnableCancelButton(True)

        ' BackEndDatabase selects between the OpenConnection/OpenRecordSet pair, which take ADO
        ' cursor settings, and the Ex variants. The same choice is repeated at every close below,
        ' so the two families are never mixed on one object.
        If ADConnectionManager.BackEndDatabase = 0 Then
            blnConnectionOpened = OpenConnection(mConnection, strReportDBName)
            ' The "where 1=2" condition returns no rows. The recordset only supplies the
            ' tblIPConfiguration columns so that AddNew and Update can append rows, and the
            ' optimistic lock allows those writes.
            blnRecordSetOpened = OpenRecordSet(oServerssRS1, "select * from " & GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblIPConfiguration where 1=2", mConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            blnServerConnectionOpened = OpenConnection(oServerConnection, strReportDBName)
            ' The host list is read on its own connection with a read-only forward cursor, leaving
            ' mConnection free for the inserts made while this list is being walked.
            blnServerRecordSetOpened = OpenRecordSet(oTempServerssRS, Strsql1, oServerConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else
            blnConnectionOpened = OpenDBConnectionEx(mConnection, strReportDBName)
            blnRecordSetOpened = OpenRecordsetEx(mConnection, oServerssRS1, "select * from " & GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblIPConfiguration where 1=2")
            blnServerConnectionOpened = OpenDBConnectionEx(oServerConnection, strReportDBName)
            blnServerRecordSetOpened = OpenRecordsetEx(oServerConnection, oTempServerssRS, Strsql1)
        End If

        ' Each open is checked in order, and the closes after the loop mirror this nesting, so
        ' whatever opened at a given depth is closed at the same depth.
        If blnConnectionOpened Then
            If blnRecordSetOpened Then
                If blnServerConnectionOpened Then
                    If blnServerRecordSetOpened Then
                        ' The loop stops at the end of the host list, or before the next host once
                        ' the cancel flag is set. The host in progress still finishes its current
                        ' adapter.
                        While (Not mblnReportCollectionCanceled) And Not oTempServerssRS.EOF
                            ' When GetInputState reports pending input, DoEvents pumps the message
                            ' queue so the dialog can repaint and receive a Cancel click between
                            ' hosts.
                            If modDeclarations.GetInputState <> 0 Then System.Windows.Forms.Application.DoEvents()

                            'Reading the Host Name
                            strServerName = oTempServerssRS("Host Name").Value
                            ' The domain written to each result row comes from the host row itself
                            ' rather than from mstrDomainName.
                            ADomainName = oTempServerssRS("DomainName").Value
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strServerName))

                            ''Check if the host is pinging and get the response time
                            IsMachinePinging = modFunctions.IsHostPinging(strServerName, lngLong)

                            If IsMachinePinging = True Then

                                'Checking if the object is initialized to nothing
                                If Not IsNothing(oWbemSizeObject) Then
                                    ' Cleared before connecting, so a failed WMIOpenObjectEx
                                    ' reports only its own error details and not ones left over
                                    ' from an earlier host.
                                    oWbemSizeObject = Nothing
                                End If

                                'Opens the WMI connection to the computer
                                If WMIOpenObjectEx(strServerName, "root\cimv2", mstrUserName, mstrPassword, oWbemObjectSet, oWbemSizeObject) = True Then

                                    'Collect Data from WMI
                                    rsIPConfig = oWbemObjectSet.ExecQuery("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True")

                                    If Not rsIPConfig Is Nothing Then
                                        ' An empty result is recorded as a per-host error with
                                        ' code -1. A result of Nothing skips the host without
                                        ' recording anything.
                                        If rsIPConfig.Count > 0 Then


                                            'Browse enumerator to get data
                                            For Each oWMIObject In rsIPConfig
                                                ' The cancel flag is refreshed from the dialog
                                                ' before each adapter, so a click lands between
                                                ' adapters even when the event handler has not run
                                                ' yet.
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                'Check for user interruption
                                                If Not mblnReportCollectionCanceled Then
                                                    Err.Clear()


                                                    ' Each value is reset before it is read, so a failed
                                                    ' or null read leaves Nothing in the row instead of
                                                    ' the previous adapter's value. Err.Clear ensures
                                                    ' the check that follows sees only this read's
                                                    ' error.
                                                    strCaption1 = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObject.Caption) Then
                                                        strCaption1 = oWMIObject.Caption
                                                    End If
                                                    ' The log entry's procedure name carries a field
                                                    ' suffix such as "-Adapter Name", which shows which
                                                    ' property read failed while collection carries on.
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetIPConfiguration-Adapter Name")


                                                    strDHCPServer = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObject.DHCPServer) Then
                                                        strDHCPServer = oWMIObject.DHCPServer
                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetIPConfiguration-DHCP Server")


                                                    strDNSDomain = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObject.DNSDomain) Then
                                                        strDNSDomain = oWMIObject.DNSDomain
                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetIPConfiguration-DNS Domain")

                                                    strDHCPEnabled = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObject.DHCPEnabled) Then
                                                        ' The boolean is stored as the text "Yes" or "No". A
                                                        ' null DHCPEnabled leaves Nothing, so the column
                                                        ' stays empty.
                                                        If oWMIObject.DHCPEnabled = True Then
                                                            strDHCPEnabled = "Yes"
                                                        Else
                                                            strDHCPEnabled = "No"
                                                        End If
                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetIPConfiguration-DHCP Enabled")

                                                    ' The year-1601 date acts as a "not read" marker.
                                                    ' The row writer leaves the lease columns empty when
                                                    ' the value still equals it, for example when
                                                    ' DHCPLeaseObtained is null or fails to convert.
                                                    dtDHCPLeaseObtained = New Date(1601, 1, 1, 0, 0, 0)
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObject.DHCPLeaseObtained) Then
                                                        dtDHCPLeaseObtained = modFunctions.WMIDateToString(oWMIObject.DHCPLeaseObtained)
                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetIPConfiguration-DHCP Lease Obtained")


                                                    dtDHCPLeaseExpires = New Date(1601, 1, 1, 0, 0, 0)
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObject.DHCPLeaseExpires) Then
                                                        dtDHCPLeaseExpires = modFunctions.WMIDateToString(oWMIObject.DHCPLeaseExpires)
                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetIPConfiguration-DHCP Lease Expires")

                                                    'Collecting the IP Address, Subnet, Gateway, DNS Server

                                                    Err.Clear()

                                                    ' The four list variables are cleared before each
                                                    ' adapter, so a helper that is skipped or fails
                                                    ' cannot leave another adapter's addresses in this
                                                    ' adapter's rows.
                                                    If Not IsNothing(strIPAddressSupressed) Then
                                                        strIPAddressSupressed = Nothing
                                                    End If

                                                    If Not IsNothing(oWbemSizeObject) Then
                                                        oWbemSizeObject = Nothing
                                                    End If

                                                    ' The helper is called only when the adapter reports
                                                    ' IP addresses and an Index. It looks the addresses
                                                    ' up again on the host by that Index, using the same
                                                    ' credentials and the current cancel flag.
                                                    If Not IsDBNull(oWMIObject.IPAddress) And Not IsDBNull(oWMIObject.Index) Then
                                                        mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                        'Checking for the return value. If it failed then writing the error info
                                                        If modFunctions.GetIPAddressOfComputer(strServerName, mstrUserName, mstrPassword, oWMIObject.Index, strIPAddressSupressed, iCtr, oWbemSizeObject, mblnReportCollectionCanceled) = False Then

                                                            If Not IsNothing(oWbemSizeObject) Then
                                                                'Checks if the IP Address collection failed on the server. If it did gives an error message
                                                                SetErrorInfo(strReportDBName, strServerName, mstrTabName, "IP Address", oWbemSizeObject(0), oWbemSizeObject(1), "NetworkConfiguration", "GetIPConfiguration", "NetworkConfigurations", TimeStamp)

                                                                ' The error holder is cleared after reporting, so
                                                                ' the subnet, gateway and DNS checks that follow do
                                                                ' not report the same failure again.
                                                                oWbemSizeObject = Nothing

                                                            End If

                                                        End If
                                                    End If

                                                    Err.Clear()

                                                    If Not IsNothing(strIPSubnetSupressed) Then
                                                        strIPSubnetSupressed = Nothing
                                                    End If

                                                    ' The subnet masks are fetched by the same adapter
                                                    ' Index, so entry n lines up with address n when the
                                                    ' zip loop below writes the rows.
                                                    If Not IsDBNull(oWMIObject.IPSubnet) And Not IsDBNull(oWMIObject.Index) Then
                                                        mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled

                                                        'Checking for the return value. If it failed then writing the error info
                                                        If modFunctions.GetIPSubnetMasks(strServerName, mstrUserName, mstrPassword, oWMIObject.Index, strIPSubnetSupressed, iCtr, oWbemSizeObject, mblnReportCollectionCanceled) = False Then

                                                            If Not IsNothing(oWbemSizeObject) Then

                                                                'Checks if the Subnet Mask collection failed on the server. If it did gives an error message
                                                                SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Subnet Mask", oWbemSizeObject(0), oWbemSizeObject(1), "NetworkConfiguration", "GetIPConfiguration", "NetworkConfigurations", TimeStamp)

                                                                oWbemSizeObject = Nothing

                                                            End If

                                                        End If
                                                    End If

                                                    Err.Clear()

                                                    If Not IsNothing(strGATEWAYArray) Then
                                                        strGATEWAYArray = Nothing
                                                    End If

                                                    ' Gateways are collected the same way. On an adapter
                                                    ' with one gateway and two addresses, the second row
                                                    ' gets an empty gateway.
                                                    If Not IsDBNull(oWMIObject.DefaultIPGateway) And Not IsDBNull(oWMIObject.Index) Then
                                                        mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled

                                                        'Checking for the return value. If it failed then writing the error info
                                                        If modFunctions.GetIPDefaultGateways(strServerName, mstrUserName, mstrPassword, oWMIObject.Index, strGATEWAYArray, iCtr, oWbemSizeObject, mblnReportCollectionCanceled) = False Then


                                                            If Not IsNothing(oWbemSizeObject) Then

                                                                'Checks if the Default Gateway collection failed on the server. If it did gives an error message
                                                                SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Default Gateway", oWbemSizeObject(0), oWbemSizeObject(1), "NetworkConfiguration", "GetIPConfiguration", "NetworkConfigurations", TimeStamp)

                                                                oWbemSizeObject = Nothing

                                                            End If

                                                        End If
                                                    End If

                                                    Err.Clear()

                                                    If Not IsNothing(strDNSServerSearchOrderArray) Then
                                                        strDNSServerSearchOrderArray = Nothing
                                                    End If

                                                    ' DNS servers come in search order, and each server
                                                    ' takes its own row index, so the order survives in
                                                    ' the stored rows.
                                                    If Not IsDBNull(oWMIObject.DNSServerSearchOrder) And Not IsDBNull(oWMIObject.Index) Then
                                                        mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled

                                                        'Checking for the return value. If it failed then writing the error info
                                                        If modFunctions.GetIPDNSServers(strServerName, mstrUserName, mstrPassword, oWMIObject.Index, strDNSServerSearchOrderArray, iCtr, oWbemSizeObject, mblnReportCollectionCanceled) = False Then

                                                            If Not IsNothing(oWbemSizeObject) Then

                                                                'Checks if the DNS Servers collection failed on the server. If it did gives an error message
                                                                SetErrorInfo(strReportDBName, strServerName, mstrTabName, "DNS Servers", oWbemSizeObject(0), oWbemSizeObject(1), "NetworkConfiguration", "GetIPConfiguration", "NetworkConfigurations", TimeStamp)

                                                                oWbemSizeObject = Nothing

                                                            End If

                                                        End If
                                                    End If

                                                    'Finding the largest array
                                                    If UBound(strDNSServerSearchOrderArray) > UBound(strIPAddressSupressed) Then
                                                        iAdapters = UBound(strDNSServerSearchOrderArray)
                                                    Else
                                                        iAdapters = UBound(strIPAddressSupressed)
                                                    End If

                                                    ' Together with the comparison above, this gives
                                                    ' iAdapters the largest upper bound of the four
                                                    ' lists. For example, 2 addresses, 2 masks, 1
                                                    ' gateway and 3 DNS servers give bounds 1, 1, 0 and
                                                    ' 2, so iAdapters is 2 and three rows are written.
                                                    If iAdapters < UBound(strGATEWAYArray) Then iAdapters = UBound(strGATEWAYArray)
                                                    If iAdapters < UBound(strIPSubnetSupressed) Then iAdapters = UBound(strIPSubnetSupressed)

                                                    ' Row n takes entry n of each list. Continuing the
                                                    ' example, row 0 gets all four values, row 1 gets
                                                    ' address, mask and the second DNS server, and row 2
                                                    ' gets only the third DNS server.
                                                    For iCtr = 0 To iAdapters
                                                        If Not mblnReportCollectionCanceled Then
                                                            Err.Clear()
                                                            ' An index past the end of a shorter list stores
                                                            ' Nothing for that column, so the lists need not be
                                                            ' the same length.
                                                            If iCtr > UBound(strIPAddressSupressed) Then
                                                                AIPAddress = Nothing
                                                            Else

                                                                AIPAddress = strIPAddressSupressed(iCtr)
                                                            End If

                                                            If iCtr > UBound(strIPSubnetSupressed) Then

                                                                ASubnetMask = Nothing
                                                            Else

                                                                ASubnetMask = strIPSubnetSupressed(iCtr)
                                                            End If

                                                            If iCtr > UBound(strGATEWAYArray) Then
                                                                ADefaultGateway = Nothing
                                                            Else

                                                                ADefaultGateway = strGATEWAYArray(iCtr)
                                                            End If

                                                            If iCtr > UBound(strDNSServerSearchOrderArray) Then
                                                                ADNSServers = Nothing
                                                            Else

                                                                ADNSServers = strDNSServerSearchOrderArray(iCtr)
                                                            End If

                                                            ' Adapter-level fields (name, DHCP server, DNS
                                                            ' domain, DHCP state and lease dates) repeat on
                                                            ' every row of the adapter. Only the four list
                                                            ' columns change from row to row.
                                                            oServerssRS1.AddNew()
                                                            oServerssRS1("DomainName") = ADomainName
                                                            oServerssRS1("Host Name") = strServerName
                                                            oServerssRS1("Network Adapter Name") = strCaption1

                                                            oServerssRS1("DHCP Server") = strDHCPServer
                                                            oServerssRS1("DNS Domain") = strDNSDomain

                                                            ' A lease date is written only when it differs from
                                                            ' the year-1601 marker, so adapters without DHCP
                                                            ' data keep those columns empty.
                                                            If dtDHCPLeaseObtained <> New Date(1601, 1, 1, 0, 0, 0) Then
                                                                oServerssRS1("DHCP Lease Obtained") = dtDHCPLeaseObtained
                                                            End If

                                                            If dtDHCPLeaseExpires <> New Date(1601, 1, 1, 0, 0, 0) Then
                                                                oServerssRS1("DHCP Lease Expires") = dtDHCPLeaseExpires
                                                            End If


                                                            oServerssRS1("DHCP Enabled") = strDHCPEnabled

                                                            oServerssRS1("IP Address") = AIPAddress
                                                            oServerssRS1("Subnet Mask") = ASubnetMask
                                                            oServerssRS1("Default Gateway") = ADefaultGateway
                                                            oServerssRS1("DNS Servers") = ADNSServers

                                                            Err.Clear()

                                                            ' Err is cleared just before Update, so the check
                                                            ' below catches only a failure to save this row and
                                                            ' not an earlier field error.
                                                            oServerssRS1.Update()

                                                            'Check for the update
                                                            If Err.Number <> 0 Then
                                                                mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetIPConfiguration")
                                                                ' CancelUpdate drops the rejected row, leaving the
                                                                ' recordset ready for the next AddNew instead of
                                                                ' carrying the bad pending edit into it.
                                                                oServerssRS1.CancelUpdate()
                                                            End If
                                                        Else
                                                            Exit For
                                                        End If


                                                    Next iCtr

                                                Else
                                                    Exit For
                                                End If


                                            Next oWMIObject

                                        Else

                                            ' Reached when WMI returned a result set with no
                                            ' IP-enabled adapters. The host is logged with code -1
                                            ' and this fixed message instead of producing rows.
                                            SetErrorInfo(strReportDBName, strServerName, mstrTabName, "IP Configuration", -1, "No Network Adapter Configuration information available or WMI returned an error.", "NetworkConfiguration", "GetIPConfiguration", "NetworkConfigurations", TimeStamp)


                                        End If


                                    End If

                                Else

                                    'Checking if the object is initialized to nothing
                                    If Not IsNothing(oWbemSizeObject) Then

                                        ' The WMI connection failed. If the open left details,
                                        ' they are recorded as a "Connect to computer" error for
                                        ' this host; otherwise the host is skipped without an
                                        ' entry.
                                        SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Connect to computer", oWbemSizeObject(0), oWbemSizeObject(1), "NetworkConfiguration", "GetIPConfiguration", "NetworkConfigurations", TimeStamp)

                                        oWbemSizeObject = Nothing

                                    End If

                                End If

                            Else
                                ' lngLong holds whatever IsHostPinging returned for the
                                ' unreachable host, and it is stored as the error number beside
                                ' the bind message.
                                SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Connect to computer", lngLong, "Unable to bind to computer", "NetworkConfiguration", "GetIPConfiguration", "NetworkConfigurations", TimeStamp)
                            End If

                            ' The counter advances once per host, whether it succeeded, failed or
                            ' was skipped, so the bar reaches the GetRecordCount total when the
                            ' list is exhausted.
                            iRetint = iRetint + 1

                            objProcessingDlg.SetProgress(iRetint, lngCosto)

                            ' MoveNext sits at the end of the loop body, so every path through a
                            ' host, including error paths, advances to the next host row.
                            oTempServerssRS.MoveNext()

                        End While


                        ' The host list is closed right after the loop, on the same branch of the
                        ' backend choice that opened it.
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseRecordset(oTempServerssRS, True)
                        Else
                            CloseRecordsetEx(oTempServerssRS)
                        End If

                    End If
                    ' The read connection is closed after its recordset and before the write
                    ' recordset, the reverse of the opening order.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseConnection(oServerConnection)
                    Else
                        CloseDBConnectionEx(oServerConnection)
                    End If
                End If
                ' Closing the write recordset here releases the table used for all inserts of this
                ' run.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(oServerssRS1, True)
                Else
                    CloseRecordsetEx(oServerssRS1)
                End If
            End If

            ' mConnection is closed last because the write recordset depended on it.
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If
        End If

        ' Dropping the WMI references releases the COM objects tied to the last host before the
        ' method returns.
        oWbemObjectSet = Nothing
        oWMIObject = Nothing
        rsIPConfig = Nothing

        ' These repeat closes cover objects still referenced after an outer open failed and the
        ' nested closes were skipped, for example when the write recordset opened but the read
        ' connection did not.
        If Not oServerssRS1 Is Nothing Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(oServerssRS1, True)
            Else
                CloseRecordsetEx(oServerssRS1)
            End If

        End If

        If Not oTempServerssRS Is Nothing Then


            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(oTempServerssRS, True)
            Else
                CloseRecordsetEx(oTempServerssRS)
            End If


        End If

        If Not mConnection Is Nothing Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If


        End If

        If Not oServerConnection Is Nothing Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(oServerConnection)
            Else
                CloseDBConnectionEx(oServerConnection)
            End If


        End If

        If Not IsNothing(strDNSServerSearchOrderArray) Then
            strDNSServerSearchOrderArray = Nothing
        End If

        If Not IsNothing(strIPSubnetSupressed) Then
            strNSArray = Nothing
        End If

        If Not IsNothing(strIPAddressSupressed) Then
            strIPAddressSupressed = Nothing
        End If

        If Not IsNothing(strGATEWAYArray) Then
            strGATEWAYArray = Nothing
        End If

        If Not IsNothing(oWbemSizeObject) Then
            oWbemSizeObject = Nothing
        End If
        oServerssRS = Nothing
    End Sub

    ''' <summary>
    ''' Writes one tblLoginProfiles row per named network login profile on each reachable host, with
    ''' the account name and last logon time. Host selection, connection handling, progress and
    ''' cleanup follow the same steps as GetIPConfiguration, with On Error Resume Next and Err
    ''' checks around each WMI read and each row save.
    ''' </summary>
    Private Sub GetLoginProfiles(ByVal iScanOption As Short, ByVal strReportDBName As String)

        On Error Resume Next
        Dim IsMachinePinging As Boolean
        Dim bTmp As Boolean
        Dim lConnectionState As mDeclarations.ConMGRConnectionStatus
        Dim dtLastLogon As Date
        Dim iRetint As Integer
        Dim lngLong As Long
        Dim lngCosto As Integer
        Dim oWMIObject As Object
        Dim rsLoginProfiles As Object
        Dim oWbemObjectSet As Object = Nothing
        Dim oServerConnection As Object = Nothing
        Dim mConnection As Object = Nothing
        Dim oTempServerssRS As Object = Nothing
        Dim oServerssRS1 As Object = Nothing
        Dim strProfileName As String
        Dim AClass As String
        Dim ADomainName As String
        Dim TmpObjConnection As String
        Dim strServerTable As String = ""
        Dim strServerName As String
        Dim Strsql As String
        Dim oWbemSizeObject As Object = Nothing
        Dim oServerssRS As Object = Nothing
        Dim blnConnectionOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnServerConnectionOpened As Boolean = False
        Dim blnServerRecordSetOpened As Boolean = False
        lConnectionState = mDeclarations.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        ' This condition is written without a space before "=". It is still passed to both
        ' GetRecordCount and the host query, so the progress total and the hosts visited agree.
        AClass = "DomainName= " & Quotes(mstrDomainName)
        If Not objProcessingDlg.IsScheduleMode Then
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
        End If


        ' The same three scan options pick the host table. Option 0 rebuilds the list before
        ' reading it, and only option 2 adds the profile condition.
        If iScanOption = 0 Then

            'Get the computers to be scanned
            If EnumMode = 0 Then
                Call modFunctions.GetSelectedComputerinDomains(mstrDomainName, strReportDBName, "NetworkConfigurations", TimeStamp, DC, Servers, Computers)
                TmpObjConnection = strReportDBName
                strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblServers"
            Else
                mGlob.ReadExistingConnection(System.IO.Path.Combine(mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strReportDBName, GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp), DC, Servers, Computers)
                TmpObjConnection = strReportDBName
                strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblADServers"
            End If
            'Gets all the computers from Resources
        ElseIf iScanOption = 1 Then
            'Get the computers to be scanned
            TmpObjConnection = strReportDBName
            strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanOption = 2 Then
            'get the computers from profile
            TmpObjConnection = strReportDBName
            strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblProfileComputerList"
            AClass = AClass & " AND [Profile Name] = " & Quotes(strScanProfileName)

        End If
        ' The host query is the same SELECT as the other collectors. Only the target table in the
        ' "where 1=2" open below differs.
        Strsql = "SELECT * from " & strServerTable & " WHERE " & AClass
        bTmp = True

        ' The host count sets the progress range, and the bar advances once per host in the loop
        ' below.
        lngCosto = modFunctions.GetRecordCount(strServerTable, strReportDBName, "NetworkConfigurations", AClass)
        objProcessingDlg.SetMaxProgressBarValue(lngCosto)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        objProcessingDlg.SetProgress(iRetint, lngCosto)
        objProcessingDlg.EnableCancelButton(True)


        'Get all the Servers in the Domain
        If ADConnectionManager.BackEndDatabase = 0 Then
            blnConnectionOpened = OpenConnection(mConnection, strReportDBName)
            ' An empty recordset over tblLoginProfiles supplies the columns for the AddNew calls,
            ' as in the IP configuration collector.
            blnRecordSetOpened = OpenRecordSet(oServerssRS1, "select * from " & GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblLoginProfiles where 1=2", mConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            blnServerConnectionOpened = OpenConnection(oServerConnection, strReportDBName)
            blnServerRecordSetOpened = OpenRecordSet(oTempServerssRS, Strsql, oServerConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else
            blnConnectionOpened = OpenDBConnectionEx(mConnection, strReportDBName)
            blnRecordSetOpened = OpenRecordsetEx(mConnection, oServerssRS1, "select * from " & GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblLoginProfiles where 1=2")
            blnServerConnectionOpened = OpenDBConnectionEx(oServerConnection, strReportDBName)
            blnServerRecordSetOpened = OpenRecordsetEx(oServerConnection, oTempServerssRS, Strsql)
        End If

        If blnConnectionOpened Then
            If blnRecordSetOpened Then
                If blnServerConnectionOpened Then
                    If blnServerRecordSetOpened Then
                        ' The host loop stops before the next host once the cancel flag is set,
                        ' either by the dialog event or by the refresh inside the profile loop.
                        While (Not mblnReportCollectionCanceled) And Not oTempServerssRS.EOF
                            If modDeclarations.GetInputState <> 0 Then System.Windows.Forms.Application.DoEvents()

                            'Reading the Host Name
                            strServerName = oTempServerssRS("Host Name").Value
                            ' As in the other collectors, the row's domain is taken from the host
                            ' table, not from mstrDomainName.
                            ADomainName = oTempServerssRS("DomainName").Value
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strServerName))

                            ''Check if the host is pinging and get the response time
                            IsMachinePinging = modFunctions.IsHostPinging(strServerName, lngLong)

                            ' Unreachable hosts are reported with the ping result and skipped.
                            ' Only hosts that answer get a WMI connection.
                            If IsMachinePinging = True Then
                                'Checking if the object is initialized to nothing
                                If Not IsNothing(oWbemSizeObject) Then
                                    oWbemSizeObject = Nothing
                                End If

                                'Opens the WMI connection to the computer
                                If WMIOpenObjectEx(strServerName, "root\cimv2", mstrUserName, mstrPassword, oWbemObjectSet, oWbemSizeObject) = True Then

                                    'Collect Data from WMI
                                    rsLoginProfiles = oWbemObjectSet.ExecQuery("SELECT * FROM Win32_NetworkLoginProfile")

                                    ' All login profiles are queried without a filter. Profiles
                                    ' with an empty name are dropped further down rather than in
                                    ' the query.
                                    If Not rsLoginProfiles Is Nothing Then
                                        If rsLoginProfiles.Count > 0 Then


                                            'Browse enumerator to get data
                                            For Each oWMIObject In rsLoginProfiles
                                                ' Rows written before a cancel stay in the table, so
                                                ' a cancelled run keeps the profiles gathered up to
                                                ' that point.
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                'Check for user interruption.Since the report samples results for LoginProfile scanning can be taken even partial information, user can interrupt data collection for this scan option
                                                If Not mblnReportCollectionCanceled Then
                                                    Err.Clear()

                                                    strProfileName = Nothing
                                                    If Not IsDBNull(oWMIObject.Name) Then

                                                        strProfileName = oWMIObject.Name

                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetLoginProfiles-Account Name")

                                                    ' Profiles whose name is empty or could not be read
                                                    ' produce no row, and in that case the last-logon
                                                    ' time is not read either.
                                                    If ISEmpty(strProfileName) = False Then

                                                        ' The year-1601 date marks "no logon time read". It
                                                        ' is replaced only when LastLogon is present and
                                                        ' converts without error.
                                                        dtLastLogon = New Date(1601, 1, 1, 0, 0, 0)
                                                        Err.Clear()
                                                        If Not IsDBNull(oWMIObject.LastLogon) Then
                                                            dtLastLogon = modFunctions.WMIDateToString(oWMIObject.LastLogon)
                                                        End If
                                                        If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetLoginProfiles - Last Logon to Computer")

                                                        Err.Clear()

                                                        oServerssRS1.AddNew()
                                                        oServerssRS1("DomainName") = ADomainName
                                                        oServerssRS1("Host Name") = strServerName
                                                        oServerssRS1("Account Name") = strProfileName

                                                        ' The logon column is left empty when the marker is
                                                        ' still in place, for example when a profile has
                                                        ' never logged on to that host.
                                                        If dtLastLogon <> New Date(1601, 1, 1, 0, 0, 0) Then
                                                            oServerssRS1("Last Logon to Computer") = dtLastLogon
                                                        End If


                                                        Err.Clear()

                                                        oServerssRS1.Update()

                                                        'Check for the update
                                                        If Err.Number <> 0 Then
                                                            mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetLoginProfiles")
                                                            oServerssRS1.CancelUpdate()
                                                        End If
                                                    End If
                                                Else
                                                    Exit For
                                                End If

                                            Next oWMIObject
                                        Else

                                            ' WMI returned a result set with no login profiles, so
                                            ' the host gets a -1 entry with this message and no
                                            ' rows.
                                            SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Login Profiles", -1, "No Network Login Profile information available or WMI returned an error.", "NetworkConfiguration", "GetLoginProfiles", "NetworkConfigurations", TimeStamp)


                                        End If
                                    End If
                                Else

                                    'Checking if the object is initialized to nothing
                                    If Not IsNothing(oWbemSizeObject) Then
                                        ' Connection error details from WMIOpenObjectEx are passed
                                        ' on as number and message, then cleared for the next
                                        ' host.
                                        SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Connect to computer", oWbemSizeObject(0), oWbemSizeObject(1), "NetworkConfiguration", "GetLoginProfiles", "NetworkConfigurations", TimeStamp)
                                        oWbemSizeObject = Nothing
                                    End If
                                End If
                            Else
                                SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Connect to computer", lngLong, "Unable to bind to computer", "NetworkConfiguration", "GetLoginProfiles", "NetworkConfigurations", TimeStamp)
                            End If

                            ' Progress advances once per host whatever the outcome, matching the
                            ' count taken before the loop.
                            iRetint = iRetint + 1

                            objProcessingDlg.SetProgress(iRetint, lngCosto)


                            oTempServerssRS.MoveNext()
                        End While

                        'Close the record set to cancel out of the service properly
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseRecordset(oTempServerssRS, True)
                        Else
                            CloseRecordsetEx(oTempServerssRS)
                        End If

                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseConnection(oServerConnection)
                    Else
                        CloseDBConnectionEx(oServerConnection)
                    End If
                End If
                ' The write recordset is closed before its connection, in the reverse of the
                ' opening order.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(oServerssRS1, True)
                Else
                    CloseRecordsetEx(oServerssRS1)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If
        End If

        ' The WMI references are released before the final closes, so nothing from the last host
        ' is held after return.
        oWbemObjectSet = Nothing
        oWMIObject = Nothing
        rsLoginProfiles = Nothing

        'Make sure all record sets are closed
        If Not oServerssRS1 Is Nothing Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(oServerssRS1, True)
            Else
                CloseRecordsetEx(oServerssRS1)
            End If


        End If

        If Not oTempServerssRS Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(oTempServerssRS, True)
            Else
                CloseRecordsetEx(oTempServerssRS)
            End If


        End If

        If Not mConnection Is Nothing Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If


        End If

        If Not oServerConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(oServerConnection)
            Else
                CloseDBConnectionEx(oServerConnection)
            End If


        End If

        If Not IsNothing(oWbemSizeObject) Then
            oWbemSizeObject = Nothing
        End If
        oServerssRS = Nothing
    End Sub

    ''' <summary>
    ''' Writes one tblNetworkAdapter row per adapter returned by WMI on each reachable host,
    ''' including adapters without IP. Each row holds the adapter type, name, description, physical
    ''' address and an adapter ID looked up by Index. The surrounding host loop, progress,
    ''' cancellation and cleanup match the other collectors.
    ''' </summary>
    Private Sub GetNetworkAdapters(ByVal iScanOption As Short, ByVal strReportDBName As String)

        On Error Resume Next
        Dim IsMachinePinging As Boolean
        Dim bTmp As Boolean
        Dim lConnectionState As mDeclarations.ConMGRConnectionStatus
        Dim iRetint As Integer
        Dim lngLong As Long
        Dim lngCosto As Integer
        Dim oWMIObject As Object
        Dim rsNetworkAdapters As Object
        Dim oWbemObjectSet As Object = Nothing
        Dim oServerConnection As Object = Nothing
        Dim mConnection As Object = Nothing
        Dim oTempServerssRS As Object = Nothing
        Dim oServerssRS1 As Object = Nothing
        Dim strAdapterID, strAdapterName, strAdapterType As String
        Dim AClass As String
        Dim strDescription As String
        Dim ADomainName As String
        Dim TmpObjConnection As String
        Dim strServerTable As String = ""
        Dim strServerName As String
        Dim strPhysicalAddress As String
        Dim strSQL As String
        Dim oWbemSizeObject As Object = Nothing
        Dim oServerssRS As Object = Nothing
        Dim blnConnectionOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnServerConnectionOpened As Boolean = False
        Dim blnServerRecordSetOpened As Boolean = False
        lConnectionState = mDeclarations.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        ' The domain filter is shared by the record count and the host query, so the progress
        ' total matches the hosts visited.
        AClass = "DomainName = " & Quotes(mstrDomainName)
        If Not objProcessingDlg.IsScheduleMode Then
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
        End If


        ' Only options 0, 1 and 2 select a host table, exactly as in the other collectors.
        If iScanOption = 0 Then

            'Get the computers to be scanned
            If EnumMode = 0 Then
                Call modFunctions.GetSelectedComputerinDomains(mstrDomainName, strReportDBName, "NetworkConfigurations", TimeStamp, DC, Servers, Computers)
                TmpObjConnection = strReportDBName
                strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblServers"
            Else
                mGlob.ReadExistingConnection(System.IO.Path.Combine(mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strReportDBName, GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp), DC, Servers, Computers)
                TmpObjConnection = strReportDBName
                strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblADServers"
            End If
            'Gets all the computers from Resources
        ElseIf iScanOption = 1 Then
            'Get the computers to be scanned
            TmpObjConnection = strReportDBName
            strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanOption = 2 Then
            'get the computers from profile
            TmpObjConnection = strReportDBName
            strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblProfileComputerList"
            AClass = AClass & " AND [Profile Name] = " & Quotes(strScanProfileName)

        End If
        strSQL = "SELECT * from " & strServerTable & " WHERE " & AClass
        bTmp = True

        ' The host count becomes the progress maximum for this tab.
        lngCosto = modFunctions.GetRecordCount(strServerTable, strReportDBName, "NetworkConfigurations", AClass)
        objProcessingDlg.SetMaxProgressBarValue(lngCosto)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        objProcessingDlg.SetProgress(iRetint, lngCosto)
        objProcessingDlg.EnableCancelButton(True)

        'Get all the Servers in the Domain
        If ADConnectionManager.BackEndDatabase = 0 Then
            blnConnectionOpened = OpenConnection(mConnection, strReportDBName)
            ' An empty tblNetworkAdapter recordset is opened only so new rows can be appended to
            ' it.
            blnRecordSetOpened = OpenRecordSet(oServerssRS1, "select * from " & GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblNetworkAdapter where 1=2", mConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            blnServerConnectionOpened = OpenConnection(oServerConnection, strReportDBName)
            blnServerRecordSetOpened = OpenRecordSet(oTempServerssRS, strSQL, oServerConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else
            blnConnectionOpened = OpenDBConnectionEx(mConnection, strReportDBName)
            blnRecordSetOpened = OpenRecordsetEx(mConnection, oServerssRS1, "select * from " & GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblNetworkAdapter where 1=2")
            blnServerConnectionOpened = OpenDBConnectionEx(oServerConnection, strReportDBName)
            blnServerRecordSetOpened = OpenRecordsetEx(oServerConnection, oTempServerssRS, strSQL)
        End If


        If blnConnectionOpened Then
            If blnRecordSetOpened Then
                If blnServerConnectionOpened Then
                    If blnServerRecordSetOpened Then
                        ' The loop checks the cancel flag before each host and pumps pending input
                        ' the same way as the IP configuration collector.
                        While (Not mblnReportCollectionCanceled) And Not oTempServerssRS.EOF
                            If modDeclarations.GetInputState <> 0 Then System.Windows.Forms.Application.DoEvents()

                            'Reading the Host Name
                            strServerName = oTempServerssRS("Host Name").Value
                            ADomainName = oTempServerssRS("DomainName").Value
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strServerName))
                            ''Check if the host is pinging and get the response time
                            IsMachinePinging = modFunctions.IsHostPinging(strServerName, lngLong)

                            ' Hosts that do not answer the ping are recorded as bind failures and
                            ' skipped.
                            If IsMachinePinging = True Then
                                'Checking if the object is initialized to nothing
                                If Not IsNothing(oWbemSizeObject) Then
                                    oWbemSizeObject = Nothing
                                End If

                                'Opens the WMI connection to the computer
                                If WMIOpenObjectEx(strServerName, "root\cimv2", mstrUserName, mstrPassword, oWbemObjectSet, oWbemSizeObject) = True Then

                                    'Collect Data from WMI
                                    rsNetworkAdapters = oWbemObjectSet.ExecQuery("SELECT * FROM Win32_NetworkAdapter")

                                    ' Every Win32_NetworkAdapter instance is returned unfiltered,
                                    ' so virtual and disabled adapters get rows too.
                                    If Not rsNetworkAdapters Is Nothing Then
                                        If rsNetworkAdapters.Count > 0 Then


                                            'Browse enumerator to get data
                                            For Each oWMIObject In rsNetworkAdapters
                                                ' The cancel flag is refreshed from the dialog
                                                ' before each adapter, and rows already saved remain
                                                ' if the user stops here.
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                'Check for user interruption-since network adapters can be sampled with partial information user can cancel the data from this scan option
                                                If Not mblnReportCollectionCanceled Then
                                                    Err.Clear()
                                                    ' Each field is reset to Nothing before its read, so
                                                    ' a null or failing property leaves an empty column
                                                    ' instead of the previous adapter's value.
                                                    strAdapterType = Nothing
                                                    If Not IsDBNull(oWMIObject.Adaptertype) Then


                                                        strAdapterType = oWMIObject.Adaptertype

                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetNetworkAdapters-Adapter Type")

                                                    strAdapterName = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObject.Name) Then

                                                        strAdapterName = oWMIObject.Name

                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetNetworkAdapters-Adapter Name")

                                                    strDescription = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObject.DESCRIPTION) Then

                                                        strDescription = oWMIObject.DESCRIPTION

                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetNetworkAdapters-Description")

                                                    strPhysicalAddress = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObject.MACAddress) Then

                                                        strPhysicalAddress = oWMIObject.MACAddress

                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetNetworkAdapters-Physical Address")

                                                    strAdapterID = Nothing

                                                    ' The adapter ID is looked up again on the host by
                                                    ' the adapter's Index. A failed lookup is recorded
                                                    ' as a host error but does not stop the row from
                                                    ' being written.
                                                    Err.Clear()

                                                    'Getting the Adapter ID
                                                    If Not GetAdapterID(strServerName, mstrUserName, mstrPassword, oWMIObject.Index, strAdapterID, oWbemSizeObject) Then
                                                        ' Details are recorded only when the helper left an
                                                        ' error pair. The holder is then cleared so later
                                                        ' adapters do not repeat the error.
                                                        If Not IsNothing(oWbemSizeObject) Then
                                                            SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Network Adapters", oWbemSizeObject(0), oWbemSizeObject(1), "NetworkConfiguration", "GetNetworkAdapters", "NetworkConfigurations", TimeStamp)
                                                            oWbemSizeObject = Nothing
                                                        End If
                                                    End If

                                                    Err.Clear()
                                                    ' A row is written for every adapter, even when some
                                                    ' reads or the ID lookup failed, with Nothing stored
                                                    ' for each missing value.
                                                    oServerssRS1.AddNew()
                                                    oServerssRS1("DomainName") = ADomainName
                                                    oServerssRS1("Host Name") = strServerName
                                                    oServerssRS1("Adapter Type") = strAdapterType
                                                    oServerssRS1("Adapter Name") = strAdapterName
                                                    oServerssRS1("Description") = strDescription
                                                    oServerssRS1("Physical Address") = strPhysicalAddress
                                                    oServerssRS1("Adapter ID") = strAdapterID

                                                    Err.Clear()

                                                    oServerssRS1.Update()

                                                    'Check for the update
                                                    If Err.Number <> 0 Then
                                                        mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetNetworkAdapters")
                                                        ' A rejected row is cancelled so the next AddNew
                                                        ' starts from a clean pending edit.
                                                        oServerssRS1.CancelUpdate()
                                                    End If
                                                Else
                                                    Exit For
                                                End If


                                            Next oWMIObject
                                        Else


                                            ' A query that returns no adapters is recorded as a -1
                                            ' error with this message for the host.
                                            SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Network Adapters", -1, "No Network Adapter information available or WMI returned an error.", "NetworkConfiguration", "GetNetworkAdapters", "NetworkConfigurations", TimeStamp)


                                        End If
                                    End If
                                Else

                                    'Checking if the object is initialized to nothing
                                    If Not IsNothing(oWbemSizeObject) Then

                                        ' A WMI connection failure with details is logged as
                                        ' "Connect to computer" for this host.
                                        SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Connect to computer", oWbemSizeObject(0), oWbemSizeObject(1), "NetworkConfiguration", "GetNetworkAdapters", "NetworkConfigurations", TimeStamp)

                                        oWbemSizeObject = Nothing
                                    End If
                                End If
                            Else
                                SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Connect to computer", lngLong, "Unable to bind to computer", "NetworkConfiguration", "GetNetworkAdapters", "NetworkConfigurations", TimeStamp)
                            End If

                            ' The bar moves once per host, so its end matches the host count taken
                            ' earlier.
                            iRetint = iRetint + 1
                            objProcessingDlg.SetProgress(iRetint, lngCosto)

                            oTempServerssRS.MoveNext()


                        End While
                        ' The host list is closed on the same backend branch used to open it.
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseRecordset(oTempServerssRS, True)
                        Else
                            CloseRecordsetEx(oTempServerssRS)

                        End If

                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseConnection(oServerConnection)
                    Else
                        CloseDBConnectionEx(oServerConnection)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(oServerssRS1, True)
                Else
                    CloseRecordsetEx(oServerssRS1)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If
        End If

        ' The WMI objects from the last host are released before the final closes.
        oWbemObjectSet = Nothing
        oWMIObject = Nothing
        rsNetworkAdapters = Nothing

        'Make sure all record sets are closed
        If Not oServerssRS1 Is Nothing Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(oServerssRS1, True)
            Else
                CloseRecordsetEx(oServerssRS1)
            End If

        End If

        If Not oTempServerssRS Is Nothing Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(oTempServerssRS, True)
            Else
                CloseRecordsetEx(oTempServerssRS)
            End If

        End If


        If Not mConnection Is Nothing Then
            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If

        End If

        If Not oServerConnection Is Nothing Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(oServerConnection)
            Else
                CloseDBConnectionEx(oServerConnection)
            End If

        End If

        If Not IsNothing(oWbemSizeObject) Then
            oWbemSizeObject = Nothing
        End If
        oServerssRS = Nothing

    End Sub

    ''' <summary>
    ''' Writes one tblNetworkProtocols row per protocol reported by WMI on each reachable host, with
    ''' name, description and install date. Host selection, progress, cancellation and cleanup
    ''' follow the same steps as the other collectors.
    ''' </summary>
    Private Sub GetNetworkProtocols(ByVal iScanOption As Short, ByVal strReportDBName As String)

        On Error Resume Next
        Dim IsMachinePinging As Boolean
        Dim bTmp As Boolean
        Dim lConnectionState As mDeclarations.ConMGRConnectionStatus
        Dim strinstalldate As String
        Dim iRetint As Integer
        Dim lngLong As Long
        Dim lngCosto As Integer
        Dim oWMIObject As Object
        Dim rsNetworkProtocols As Object
        Dim oWbemObjectSet As Object = Nothing
        Dim oServerConnection As Object = Nothing
        Dim mConnection As Object = Nothing
        Dim oTempServerssRS As Object = Nothing
        Dim oServerssRS1 As Object = Nothing
        Dim AClass As String
        Dim strDescription As String
        Dim ADomainName As String
        Dim TmpObjConnection As String
        Dim strServerTable As String = ""
        Dim strServerName As String
        Dim strProtocolName As String
        Dim strsql As String
        Dim oWbemSizeObject As Object = Nothing
        Dim oServerssRS As Object = Nothing
        Dim blnConnectionOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnServerConnectionOpened As Boolean = False
        Dim blnServerRecordSetOpened As Boolean = False

        lConnectionState = mDeclarations.ConMGRConnectionStatus.ConMGRConnectionStatusNotConnected
        ' The same domain condition feeds the count and the host query, and scan option 2 adds the
        ' profile name to it.
        AClass = "DomainName = " & Quotes(mstrDomainName)
        If Not objProcessingDlg.IsScheduleMode Then
            mBackGroundWorker.WorkerReportsProgress = True
            mBackGroundWorker.WorkerSupportsCancellation = True
        End If

        If iScanOption = 0 Then

            'Get the computers to be scanned
            If EnumMode = 0 Then
                Call modFunctions.GetSelectedComputerinDomains(mstrDomainName, strReportDBName, "NetworkConfigurations", TimeStamp, DC, Servers, Computers)
                TmpObjConnection = strReportDBName
                strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblServers"
            Else
                mGlob.ReadExistingConnection(System.IO.Path.Combine(mGlob.RetrieveDataFromConfiguration(), "Settings", "ConnectionDetails.xml"))
                ADConnectionManager.CollectADComputersInDomainForSchedule(mstrDomainName, strReportDBName, GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp), DC, Servers, Computers)
                TmpObjConnection = strReportDBName
                strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblADServers"
            End If
            'Gets all the computers from Resources
        ElseIf iScanOption = 1 Then
            'Get the computers to be scanned
            TmpObjConnection = strReportDBName
            strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblDomainSummaryHostsList"
        ElseIf iScanOption = 2 Then
            'get the computers from profile
            TmpObjConnection = strReportDBName
            strServerTable = GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblProfileComputerList"
            AClass = AClass & " AND [Profile Name] = " & Quotes(strScanProfileName)
        End If
        strsql = "SELECT * from " & strServerTable & " WHERE " & AClass
        bTmp = True

        ' The host count sets the progress range for the protocol scan.
        lngCosto = modFunctions.GetRecordCount(strServerTable, strReportDBName, "NetworkConfigurations", AClass)
        objProcessingDlg.SetMaxProgressBarValue(lngCosto)
        objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
        objProcessingDlg.SetProgress(iRetint, lngCosto)
        objProcessingDlg.EnableCancelButton(True)


        'Get all the Servers in the Domain
        If ADConnectionManager.BackEndDatabase = 0 Then
            blnConnectionOpened = OpenConnection(mConnection, strReportDBName)
            ' An empty recordset over tblNetworkProtocols is opened to receive the appended rows.
            blnRecordSetOpened = OpenRecordSet(oServerssRS1, "select * from " & GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblNetworkProtocols where 1=2", mConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            blnServerConnectionOpened = OpenConnection(oServerConnection, strReportDBName)
            blnServerRecordSetOpened = OpenRecordSet(oTempServerssRS, strsql, oServerConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
        Else
            blnConnectionOpened = OpenDBConnectionEx(mConnection, strReportDBName)
            blnRecordSetOpened = OpenRecordsetEx(mConnection, oServerssRS1, "select * from " & GetSQLTablesPrefixName("NetworkConfigurations", TimeStamp) & "tblNetworkProtocols where 1=2")
            blnServerConnectionOpened = OpenDBConnectionEx(oServerConnection, strReportDBName)
            blnServerRecordSetOpened = OpenRecordsetEx(oServerConnection, oTempServerssRS, strsql)
        End If


        If blnConnectionOpened Then
            If blnRecordSetOpened Then
                If blnServerConnectionOpened Then
                    If blnServerRecordSetOpened Then
                        ' Hosts are processed until the list ends or the cancel flag is set, with
                        ' pending input pumped between hosts.
                        While (Not mblnReportCollectionCanceled) And Not oTempServerssRS.EOF
                            If modDeclarations.GetInputState <> 0 Then System.Windows.Forms.Application.DoEvents()

                            'Reading the Host Name
                            strServerName = oTempServerssRS("Host Name").Value
                            ADomainName = oTempServerssRS("DomainName").Value
                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strServerName))
                            ''Check if the host is pinging and get the response time
                            IsMachinePinging = modFunctions.IsHostPinging(strServerName, lngLong)

                            ' Only hosts that answer the ping get a WMI connection. The others are
                            ' recorded with the ping result.
                            If IsMachinePinging = True Then
                                'Checking if the object is initialized to nothing
                                If Not IsNothing(oWbemSizeObject) Then
                                    oWbemSizeObject = Nothing
                                End If

                                'Opens the WMI connection to the computer
                                If WMIOpenObjectEx(strServerName, "root\cimv2", mstrUserName, mstrPassword, oWbemObjectSet, oWbemSizeObject) = True Then

                                    'Collect Data from WMI
                                    rsNetworkProtocols = oWbemObjectSet.ExecQuery("SELECT * FROM Win32_NetworkProtocol")

                                    ' Win32_NetworkProtocol is queried without a filter, so every
                                    ' protocol entry on the host is stored.
                                    If Not rsNetworkProtocols Is Nothing Then
                                        If rsNetworkProtocols.Count > 0 Then


                                            'Browse enumerator to get data
                                            For Each oWMIObject In rsNetworkProtocols
                                                ' Protocol rows saved before a cancel stay in the
                                                ' table, so a stopped scan keeps its partial
                                                ' results.
                                                mblnReportCollectionCanceled = objProcessingDlg.mblnCollectionCanceled
                                                'Check for user interruption-since network protocols can be sampled with partial information user can cancel the data from this scan option
                                                If Not mblnReportCollectionCanceled Then
                                                    ' The name and description are reset before each
                                                    ' read, so a failed read leaves the column empty
                                                    ' instead of carrying over the previous protocol's
                                                    ' value.
                                                    strProtocolName = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObject.Name) Then

                                                        strProtocolName = oWMIObject.Name

                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetNetworkProtocols-Protocol Name")

                                                    strDescription = Nothing
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObject.DESCRIPTION) Then

                                                        strDescription = oWMIObject.DESCRIPTION

                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetNetworkProtocols-Description")

                                                    ' The install date is held in a String that starts
                                                    ' at the year-1601 marker and is replaced only when
                                                    ' InstallDate is present and converts.
                                                    strinstalldate = New Date(1601, 1, 1, 0, 0, 0)
                                                    Err.Clear()
                                                    If Not IsDBNull(oWMIObject.InstallDate) Then
                                                        strinstalldate = modFunctions.WMIDateToString(oWMIObject.InstallDate)
                                                    End If
                                                    If Err.Number <> 0 Then mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetNetworkProtocols-Installed Date")

                                                    Err.Clear()
                                                    oServerssRS1.AddNew()
                                                    oServerssRS1("DomainName") = ADomainName
                                                    oServerssRS1("Host Name") = strServerName
                                                    oServerssRS1("Description") = strDescription
                                                    oServerssRS1("Protocol Name") = strProtocolName
                                                    ' CDate turns the held text back into a date so it
                                                    ' can be compared with the marker. The column is
                                                    ' written only when a real install date was read.
                                                    If CDate(strinstalldate) <> New Date(1601, 1, 1, 0, 0, 0) Then
                                                        oServerssRS1("Installed Date") = strinstalldate
                                                    End If

                                                    Err.Clear()

                                                    ' Err is cleared just before Update, so the check
                                                    ' below sees only a failed save of this row.
                                                    oServerssRS1.Update()


                                                    'Check for the update
                                                    If Err.Number <> 0 Then
                                                        mGlob.WriteToLog(Err.Number, Err.Description, "NetworkConfiguration", "GetNetworkProtocols")
                                                        oServerssRS1.CancelUpdate()
                                                    End If
                                                Else

                                                    Exit For
                                                End If


                                            Next oWMIObject
                                        Else


                                            ' A result set with no protocols becomes a -1 error
                                            ' entry for this host.
                                            SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Network Protocols", -1, "No Network Protocol information available or WMI returned an error.", "NetworkConfiguration", "GetNetworkProtocols", "NetworkConfigurations", TimeStamp)

                                        End If
                                    End If
                                Else

                                    'Checking if the object is initialized to nothing
                                    If Not IsNothing(oWbemSizeObject) Then
                                        ' Connection error details are recorded, then cleared
                                        ' before the next host is tried.
                                        SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Connect to computer", oWbemSizeObject(0), oWbemSizeObject(1), "NetworkConfiguration", "GetNetworkProtocols", "NetworkConfigurations", TimeStamp)
                                        oWbemSizeObject = Nothing
                                    End If

                                End If
                            Else
                                SetErrorInfo(strReportDBName, strServerName, mstrTabName, "Connect to computer", lngLong, "Unable to bind to computer", "NetworkConfiguration", "GetNetworkProtocols", "NetworkConfigurations", TimeStamp)
                            End If

                            ' Progress moves once per host, matching the count taken before the
                            ' loop.
                            iRetint = iRetint + 1
                            objProcessingDlg.SetProgress(iRetint, lngCosto)

                            oTempServerssRS.MoveNext()


                        End While
                        ' The host list is closed on the backend branch that opened it, then the
                        ' read and write connections follow.
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseRecordset(oTempServerssRS, True)
                        Else
                            CloseRecordsetEx(oTempServerssRS)
                        End If

                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseConnection(oServerConnection)
                    Else
                        CloseDBConnectionEx(oServerConnection)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseRecordset(oServerssRS1, True)
                Else
                    CloseRecordsetEx(oServerssRS1)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If
        End If

        ' The WMI references are dropped before the final round of closes.
        oWbemObjectSet = Nothing
        oWMIObject = Nothing
        rsNetworkProtocols = Nothing

        'Make sure all record sets are closed
        If Not oServerssRS1 Is Nothing Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(oServerssRS1, True)
            Else
                CloseRecordsetEx(oServerssRS1)
            End If

        End If

        If Not oTempServerssRS Is Nothing Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseRecordset(oTempServerssRS, True)
            Else
                CloseRecordsetEx(oTempServerssRS)
            End If

        End If

        If Not mConnection Is Nothing Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(mConnection)
            Else
                CloseDBConnectionEx(mConnection)
            End If

        End If

        If Not oServerConnection Is Nothing Then

            If ADConnectionManager.BackEndDatabase = 0 Then
                CloseConnection(oServerConnection)
            Else
                CloseDBConnectionEx(oServerConnection)
            End If

        End If

        If Not IsNothing(oWbemSizeObject) Then
            oWbemSizeObject = Nothing
        End If
        oServerssRS = Nothing

    End Sub

#End Region

    ''' <summary>
    ''' Runs when the worker started by PrepareReport finishes, and does the closing steps that
    ''' PrepareReport does itself in schedule mode. Closing the dialog lets ShowDialog in
    ''' CollectData return. A finished run also writes the status row.
    ''' </summary>
    Private Sub BackGroundWorkerComplete(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        'Function is called when the Background worker is complete
        Dim objTempDB As Object = Nothing
        Dim objTempServerssRS As Object = Nothing
        Dim strState As String, strCollectionDate As String = String.Empty
        ' A cancelled worker only closes the dialog and writes no status row.
        If e.Cancelled = True Then

            objProcessingDlg.CloseDialog()

        Else

            objProcessingDlg.CloseDialog()

            ' As in schedule mode, only a run that was not cancelled is marked complete, and that
            ' mark decides between "D" and "C" below.
            If mblnReportCollectionCanceled = False Then
                mblnReportCollectionComplete = True
            End If


            '' Error and Log reporting
            strState = "D"
            If mblnReportCollectionComplete = False Then
                strState = "C"
            End If

            ' The date format matches the one in PrepareReport, so interactive and scheduled runs
            ' store collection times the same way.
            strCollectionDate = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")

            'Insert the status into the reportstatus table
            modFunctions.SetReportCollectionStatus(mstrDomainName, mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strState, "NetworkConfigurations", TimeStamp, strCollectionDate)

        End If

        ' The Cancel button is disabled after either outcome, since there is no longer any work to
        ' stop.
        objProcessingDlg.EnableCancelButton(False)

    End Sub

    ''' <summary>
    ''' DoWork handler attached by PrepareReport. It runs on a worker thread, and mstrTabName
    ''' chooses one of the four collectors, reading the scan option and database name that
    ''' CollectData stored.
    ''' </summary>
    Private Sub objBGWorker(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        'Function has the background worker
        ProcessingDialog.mBackGroundWorker = CType(sender, BackgroundWorker)

        ' Progress reporting and cancellation are switched on for the worker that raised this
        ' event, which is the one held in ProcessingDialog.mBackGroundWorker.
        ProcessingDialog.mBackGroundWorker.WorkerReportsProgress = True
        ProcessingDialog.mBackGroundWorker.WorkerSupportsCancellation = True


        ' If cancellation was requested before the work began, the shared flag is set and no
        ' collector runs. BackGroundWorkerComplete then sees the flag and does not mark the run
        ' complete.
        If ProcessingDialog.mBackGroundWorker.CancellationPending Then
            mblnReportCollectionCanceled = True
        Else
            ' Perform a time consuming operation and report progress.

            Select Case mstrTabName
                ' Only these four tab names start a collector. Any other name runs nothing, and
                ' BackGroundWorkerComplete still writes a status row for the run.
                Case "IP Configuration"
                    Call GetIPConfiguration(miScanOption, mstrReportDBName)
                Case "Login Profiles"
                    Call GetLoginProfiles(miScanOption, mstrReportDBName)
                Case "Network Adapters"
                    Call GetNetworkAdapters(miScanOption, mstrReportDBName)
                Case "Network Protocols"
                    Call GetNetworkProtocols(miScanOption, mstrReportDBName)
            End Select


        End If
    End Sub

End Class
