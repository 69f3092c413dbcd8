#Region " IMPORTS "
Imports System.Management
Imports System.Runtime.InteropServices

Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
#End Region

'**********************************************************************
' Class Name : VMProcessorInfo
'
' Purpose : This class is to handle virtual machine Processor info
'
' Public methods/properties :
'       1. CollectData
'       2. PrepareReport
'       3. All other properties
'
' 
'**********************************************************************
<ProgId("ComputerStatusInfo_NET.ComputerStatusInfo")> Public Class VMProcessorInfo
    Inherits DataCollectionBase

#Region "Class Constants and Variables"
    '//constants (errors specific to this class)
    Private Const THIS_CLASS_NAME As String = "DataCollection-VMProcessorInfo"

    'Progress dialog
    Private WithEvents objProcessingDlg As IDataCollectionProgressSink
    ''' <summary>
    ''' The scan profile name. It filters the host list by [Profile Name] when the scan option is 2.
    ''' </summary>
    Private mScheduleName As String

    Private xConnectionMGR As Object

    Private mintEnumMode As Integer
    ''' <summary>
    ''' Starts empty, so host mode covers the whole host unless a VM list is assigned.
    ''' </summary>
    Private listVMCollection As New List(Of String)
#End Region

#Region "Class Properties and Methods"

    ''' <summary>
    ''' 0 makes the domain scan fill tblServers first. Any other value reads tblADServers.
    ''' </summary>
    Public Property EnumMode() As Integer

    ''' <summary>
    ''' PrepareReport reads this list only for a host resource. Each listed name is copied into
    ''' mstrVMName before the matching per-VM collector runs, so after the loop mstrVMName holds the
    ''' last name: for a list of "vmA" then "vmB" it ends as "vmB". Duplicate names are not removed,
    ''' so a name listed twice is collected twice and gets two rows.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            ' The list reference is stored as given. Nothing or an empty list makes host mode
            ' collect every VM on the host.
            listVMCollection = value
        End Set
    End Property
    ''' <summary>
    ''' The object is stored as given in xConnectionMGR. Because the property is typed Object, any
    ''' value is accepted without a type check.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            xConnectionMGR = Value

        End Set
    End Property
    ''' <summary>
    ''' The getter returns the member value. CurrentPath builds file paths from the same member, so
    ''' the two agree as long as the path is set through this property.
    ''' </summary>
    Public Property AppPath() As String
        Get

            Return (mstrAppPath)
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            ' The path is also copied to the global modGlobals.gstrAppPath so other modules see
            ' the same application path.
            modGlobals.gstrAppPath = Value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property

    ''' <summary>
    ''' The host for the single-host and single-VM collectors, and the status key for host
    ''' collections.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            ' The single-host and single-VM collectors copy this value into a local strHostName
            ' for the ping, the scope path and the Host Name column. Several of them pass
            ' mstrHostName itself to GetWindowsVersion and GetVMState, and both hold the same
            ' text. The domain collectors take each host from the host-list rows instead.
            mstrHostName = Value
        End Set
    End Property

    ''' <summary>
    ''' The password is applied to WMI only together with a user name, and only for remote hosts.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            ' Besides the scope options, the password is passed for every host to
            ' IsHostingComputerSystem, GetWindowsVersion, GetVMState and the per-VM helpers,
            ' including when the host is the local machine.
            mstrPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' The domain name is used as the host-list filter and as the status key for domain
    ''' collections.
    ''' </summary>
    Public WriteOnly Property DomainName() As String
        Set(ByVal Value As String)
            ' The value is wrapped with Quotes and compared with the DomainName column of the
            ' host-list table, so only rows for this domain are scanned. The single-host and
            ' single-VM collectors also write it into each row's DomainName column, while the
            ' domain collectors write the host row's own Domain Name value.
            mstrDomainName = Value
        End Set
    End Property

    ''' <summary>
    ''' The target VM for VM mode. Host mode with a VM list overwrites it for each listed VM.
    ''' </summary>
    Public WriteOnly Property VMName() As String
        Set(ByVal Value As String)
            ' The single-VM collectors read this field directly rather than taking a parameter. It
            ' also keys the lookup in the host's VM-state dictionary, so it must match a key
            ' there, as that dictionary compares keys, for a row to be written.
            mstrVMName = Value
        End Set
    End Property

    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            ' Credentials reach the ManagementScope only when this value and ConnectAsPassword are
            ' both non-empty. A user name alone leaves the scope using the process identity.
            mstrUserName = Value
        End Set
    End Property

    ''' <summary>
    ''' When mstrAppPath is empty, Right returns an empty string, which is not a backslash, so one
    ''' is still added: "a.mdb" becomes "\a.mdb". strFileName is declared ByRef but is only read.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        ' A backslash is inserted only when the path lacks one. For example, "Tools" with "a.mdb"
        ' gives "Tools\a.mdb", and "Tools\" with "a.mdb" gives the same result.
        Return (mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName)
    End Function

    '**********************************************************************
    ' Procedure Name : CollectData()
    '
    ' Purpose : It kicks off the background thread to collect the report data 
    '
    ' Inputs : strReportID - Report ID 
    '          strResourceName - Resource Name
    '          strTabName - Report Tab Name
    '          iScanOption - Scan Option (All resources in the Domain/Selected Hosts in the Domain/Selected Profile)
    '          blnRefreshData - true   : full data collection on all servers
    '                           false  : get current status for previously collected servers
    '          lngWndHandle - Handle of the window that invoked this method 
    '
    ' Outputs : None
    '
    'Member of : DataCollection
    ' Reference :    
    '**********************************************************************

    Public Overloads Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        ' Errors here are only logged. The caller gets no error back, and the dialog may not have
        ' been shown.
        On Error GoTo PROC_ERR

        ' The report ID is kept for PrepareReport, which passes it to SetReportCollectionStatus
        ' together with the tab name and the database name.
        mstrReportID = strReportID
        ' In this class, only the zero test below reads this handle.
        mClientWndHandle = lngWndHandle

        ' The domain collectors receive this value as their iScanOption parameter. 0 reads the
        ' whole-domain server table, 1 reads the domain summary host list and 2 reads the scan
        ' profile list. Any other value matches no Case, so the table name stays empty.
        miScanOption = iScanOption
        ' Every collector opens its connections on this database, and the status write at the end
        ' of PrepareReport targets it too.
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        ' PrepareReport trims this value and compares it with the three tab texts. It also appears
        ' in the progress descriptions, and it is passed twice to SetErrorInfo for each recorded
        ' error.
        mstrTabName = strTabName
        ' Only scan option 2 reads this name, where it becomes a [Profile Name] condition added to
        ' the domain filter.
        mScheduleName = strScanProfileName

        '// instantiate Progress interface-based dialog class
        objProcessingDlg = New IDataCollectionProgressSink
        '//instantiate progress dialog form class and assign to Progress interface-based class
        Dim frmProcessingDialog = New ProgressDialog
        ' The form is created here and disposed right after ShowDialog returns, so each
        ' CollectData call builds a fresh dialog and a fresh progress sink.
        objProcessingDlg.ProgressDialog = frmProcessingDialog
        ' The dialog gets this collector through DataCollectorObject. PrepareReport reports
        ' progress through objProcessingDlg, so both must be assigned before ShowDialog.
        objProcessingDlg.DataCollectorObject = Me
        ' A window handle of 0 means no client window invoked the collection, so the dialog runs
        ' in schedule mode.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)

        ' The Cancel button is shown and enabled so the user can raise onReportCollectionCanceled,
        ' the event that sets the flag every collection loop checks.
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True

        ' ShowDialog is modal, so CollectData returns only after the dialog closes. PrepareReport
        ' calls CloseDialog on both its normal path and its error path.
        objProcessingDlg.ShowDialog()
        ' An error raised while the dialog is shown goes straight to PROC_ERR, so this Dispose
        ' call is reached only on the normal path.
        frmProcessingDialog.Dispose()


        ' Keeps the normal path from falling into the logging block below.
        Exit Sub
PROC_ERR:
        ' The VB Err object still holds the failing error's number and text here. They are logged
        ' under this class name and the CollectData procedure name.
        WriteToLog(Err.Number, Err.Description, THIS_CLASS_NAME, "CollectData")
    End Sub

    '**********************************************************************
    ' Procedure Name : PrepareReport()
    '
    ' Purpose : It collects the report data and then updates the appropriate tables
    '           in the temporary database (Tools database)
    '
    ' Inputs : None
    '
    ' Outputs : None
    '
    'Member of : DataCollection
    ' Reference :    
    '**********************************************************************
    Public Overloads Sub PrepareReport()
        ' Any error not handled inside the collectors jumps to PROC_ERR. That skips the status
        ' write, so no collection status is recorded for the run.
        On Error GoTo PROC_ERR

        ' Assigned "D" or "C" below, before it is passed to SetReportCollectionStatus.
        Dim strCollectionStatus As String = String.Empty
        ' Serves as the For Each variable in the three VM-list loops.
        Dim strVMName As String

        ' Display status bar
        objProcessingDlg.EnableCancelButton(True)
        ' Summary, NUMA Topology and Configuration each collect one domain, one host, or one or
        ' more VMs, depending on the resource kind. The dialog is used throughout for progress and
        ' cancellation.
        objProcessingDlg.SetReportDescription("Preparing to collect report...")
        ' The default cursor is shown while collecting. PROC_EXIT switches to the wait cursor when
        ' this method leaves.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        ' The tab name is trimmed and must match one of these exact texts. Any other tab collects
        ' nothing, but it still reaches the status write below.
        Select Case mstrTabName.Trim()
            ' The resource checks are tested in the order domain, host, VM, and only the first
            ' true branch runs. If none is true, this tab collects nothing but still reaches the
            ' status write.
            Case "Summary"
                If IS_RESOURCE_DOMAIN Then
                    ' miScanOption is passed explicitly even though it is also a field. It decides
                    ' which host-list table is read and filtered.
                    GetProcessorReport(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    ' It is possible that the user has not selected an Active Directory COmponent
                    If Not IsNothing(listVMCollection) Then
                        ' A list of, say, three names makes three separate calls to the per-VM
                        ' collector. Each call pings the host, connects to WMI again, reads the
                        ' host's VM states, and opens and closes its own recordset.
                        If listVMCollection.Count >= 1 Then
                            For Each strVMName In listVMCollection
                                ' The per-VM collector takes no VM argument and reads mstrVMName,
                                ' so this assignment must come before each call.
                                mstrVMName = strVMName
                                ' An error for one VM is caught inside the collector, so the next
                                ' listed VM is still attempted.
                                GetProcessorReportForVM(mstrReportDBName)

                            Next

                        Else
                            ' An empty list falls back to collecting every guest VM on the host in
                            ' mstrHostName.
                            GetProcessorReportForHost(mstrReportDBName)
                        End If
                    Else
                        ' A list reference of Nothing, as left by setting ScheduleVMCollection to
                        ' Nothing, gets the same host-wide collection as an empty list.
                        GetProcessorReportForHost(mstrReportDBName)
                    End If
                ElseIf IS_RESOURCE_VM Then
                    ' For a VM resource, the name set through VMName is used unchanged.
                    GetProcessorReportForVM(mstrReportDBName)
                End If
            ' Same dispatch as Summary, but the collectors write to tblNUMATopology.
            Case "NUMA Topology"
                If IS_RESOURCE_DOMAIN Then
                    ' Domain-wide NUMA collection reads the same host-list tables as Summary,
                    ' chosen by the same scan option.
                    GetNUMATopology(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    ' It is possible that the user has not selected an Active Directory COmponent
                    If Not IsNothing(listVMCollection) Then
                        If listVMCollection.Count >= 1 Then
                            For Each strVMName In listVMCollection
                                mstrVMName = strVMName
                                ' As with Summary, each listed name is placed in mstrVMName before
                                ' the call.
                                GetNUMATopologyForVM(mstrReportDBName)
                            Next
                        Else
                            ' An empty list collects NUMA data for every guest VM on mstrHostName.
                            GetNUMATopologyForHost(mstrReportDBName)
                        End If
                    Else
                        ' A Nothing list gets the same host-wide NUMA collection.
                        GetNUMATopologyForHost(mstrReportDBName)
                    End If
                ElseIf IS_RESOURCE_VM Then
                    ' A VM resource collects NUMA data for mstrVMName only.
                    GetNUMATopologyForVM(mstrReportDBName)
                End If
            ' Same dispatch again, with the collectors writing tblConfiguration rows.
            Case "Configuration"
                If IS_RESOURCE_DOMAIN Then
                    ' Domain-wide Configuration collection uses the same host-list selection as
                    ' the other two tabs.
                    GetProcessorConfiguration(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    ' It is possible that the user has not selected an Active Directory COmponent
                    If Not IsNothing(listVMCollection) Then
                        If listVMCollection.Count >= 1 Then
                            For Each strVMName In listVMCollection
                                mstrVMName = strVMName
                                ' Each listed VM gets its own Configuration call, with mstrVMName
                                ' set first.
                                GetProcessorConfigurationForVM(mstrReportDBName)
                            Next
                        Else
                            ' An empty list collects Configuration rows for every guest VM on the
                            ' host.
                            GetProcessorConfigurationForHost(mstrReportDBName)
                        End If
                    Else
                        ' A Nothing list gets the same host-wide Configuration collection.
                        GetProcessorConfigurationForHost(mstrReportDBName)
                    End If

                ElseIf IS_RESOURCE_VM Then
                    ' A VM resource collects the Configuration row for mstrVMName only.
                    GetProcessorConfigurationForVM(mstrReportDBName)
                End If
        End Select
        ' The dialog is closed before the status is written, so the status write shows no
        ' progress.
        objProcessingDlg.CloseDialog()
        ' A run counts as complete only if it was not canceled. It is stored as "D" when complete
        ' and "C" otherwise.
        If mblnReportCollectionCanceled = False Then
            ' A canceled run leaves this flag as it was. Only a run that was not canceled sets it
            ' to True here.
            mblnReportCollectionComplete = True
        End If
        ' For example, a run that finishes without a cancel sets the complete flag and stores "D".
        ' A canceled run whose flag is still False stores "C".
        strCollectionStatus = "D"
        If mblnReportCollectionComplete = False Then
            strCollectionStatus = "C"
        End If

        ' Holds the formatted collection time, passed as the last argument of the status write.
        Dim strLastCollDate As String

        ' The stored text has a two-digit day, an abbreviated month, a four-digit year and a
        ' 12-hour time with an AM/PM designator. Month names and the designator follow the current
        ' culture.
        strLastCollDate = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
        ' The status is keyed by the domain, host or VM name, matching the resource kind collected
        ' above.
        If IS_RESOURCE_DOMAIN Then
            ' The status carries the fixed "Processor" category and the same TimeStamp that
            ' prefixes every table this class writes.
            modDataCollection.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strCollectionStatus, "Processor", TimeStamp, strLastCollDate)
        ElseIf IS_RESOURCE_HOST Then
            ' Host runs key the status by mstrHostName, even when a VM list was collected.
            modDataCollection.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strCollectionStatus, "Processor", TimeStamp, strLastCollDate)
        ElseIf IS_RESOURCE_VM Then
            ' VM runs key the status by mstrVMName.
            modDataCollection.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strCollectionStatus, "Processor", TimeStamp, strLastCollDate)
        End If

PROC_EXIT:
        ' Every exit path, including the error path, leaves with the wait cursor set.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        ' Leaves after the cursor change, before the error block.
        Exit Sub
PROC_ERR:
        ' Errors are logged under the PrepareReport procedure name with this class name.
        WriteToLog(Err.Number, Err.Description, THIS_CLASS_NAME, "PrepareReport")
        ' Closing the dialog here as well lets the modal ShowDialog in CollectData return after a
        ' failure.
        objProcessingDlg.CloseDialog()
        ' Resume clears the error and continues at PROC_EXIT, so the cursor is set the same way as
        ' on success.
        Resume PROC_EXIT
    End Sub

#End Region

#Region "Private Subroutines and Functions"

    ''' <summary>
    ''' This only sets the flag. Each collector checks it between hosts or VMs, so work already in
    ''' progress finishes first.
    ''' </summary>
    Private Sub renderReportCollectionCancel() Handles objProcessingDlg.onReportCollectionCanceled
        ' Within this class only this handler sets the flag. PrepareReport then reads it to choose
        ' between "D" and "C".
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Domain-wide Summary collection. It reads the host list chosen by iScanOption, and for each
    ''' reachable hosting system it writes one tblProcessorInfo row per guest VM. Hosts are visited
    ''' in recordset order until the list ends or the user cancels.
    ''' </summary>
    Private Sub GetProcessorReport(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        ' The outer Try logs errors that escape the per-host handling, such as failures while
        ' counting host rows or opening recordsets. Such an error skips every close call further
        ' down.
        Try
            ' Counts the host rows visited, including skipped ones. It starts at 0 and drives the
            ' progress bar together with iEndCount.
            Dim i As Integer
            Dim iEndCount As Integer
            ' These are late-bound Objects, so the same variables can carry whatever the ADO
            ' helpers or the Ex helpers return. Members such as AddNew, EOF and MoveNext are
            ' resolved at run time.
            Dim ADODBconnProcessorInfo As Object = Nothing
            Dim ADODBrsProcessorInfo As Object = Nothing 'Recordset
            Dim ADODBconnHostList As Object = Nothing
            Dim ADODBrsHostList As Object = Nothing
            Dim objObject As Object = Nothing
            ' The Opened flags track the insert connection and recordset. The Open flags track the
            ' host-list connection and recordset.
            Dim blnRecordsetOpened As Boolean = False
            Dim blnConnectionOpened As Boolean = False
            Dim blnRecordsetOpen As Boolean = False
            Dim blnConnectionOpen As Boolean = False

            Dim objConnection As ConnectionStatus
            Dim strFilter As String
            Dim strConnectAsDomain As String
            ' Starts empty, so the error entry written by the per-host Catch still has a host
            ' value if the first row fails before its name is read.
            Dim strHostName As String = String.Empty
            Dim vmName As String = String.Empty
            Dim strSQLStmt As String
            Dim TableName As String = String.Empty
            Dim strGuestOSVersion As String
            Dim strVMState As String
            ' Maps each VM name to its state text. The text "Running" decides which columns are
            ' filled.
            Dim dcVM_VMState As New Dictionary(Of String, String)
            Dim dcL As New Dictionary(Of String, UInt64)
            ' A one-element array, rebuilt for each VM, for GetSummaryInformation.
            Dim strGuestOSArray() As String = Nothing

            Dim strProcessorCompatibility As String = String.Empty
            Dim strAssignedMemory As String = String.Empty
            Dim strEnabledStateDetail As String = String.Empty
            Dim strbootOrder As String = String.Empty
            Dim strFirmware As String = String.Empty
            Dim strProcArchitecture As String = String.Empty
            Dim strNumaNode As String = String.Empty
            ' These types match the outputs of the VMSummaryInformation calls, which fill them in
            ' place.
            Dim iCurrentNumberOfProcessors As Integer = 0
            Dim iCurrentNumberOfLogicalProcessors As UShort = 0
            Dim iCurrentNumberOfSockets As UShort = 0
            Dim iNumberOfNumaNode As UShort = 0
            Dim iNumberOfSockets As UShort = 0
            Dim ivmReserve As UInt64 = 0
            Dim ivmLimit As UInt64 = 0
            Dim iRelativeWeight As UInteger = 0
            Dim blnInterruptRemapping As Boolean
            Dim strArchitecture As String = String.Empty
            Dim strProcessorFeatures As String = String.Empty
            Dim strCharacteristics As String = String.Empty
            Dim strCurrentClockspeed As String = String.Empty
            Dim strExternalBusClockspeed As String = String.Empty

            ' Rebuilt for every host row, because the namespace path embeds the host name.
            Dim IScanComputerSystemProperties As System.Management.ManagementScope
            Dim objKeyVMState As KeyValuePair(Of String, String)

            objConnection = ConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Every scan option limits hosts to the current domain. Scan option 2 also limits them
            ' to the scan profile named in mScheduleName.
            strFilter = "DomainName = " & Quotes(mstrDomainName)

            ' Chooses which host-list table is read. Every one of these tables needs DomainName,
            ' Host Name and Domain Name columns, since the same filter and column reads serve
            ' every option.
            Select Case iScanOption
                Case 0 ' All Resources in the Domain
                    ' With EnumMode 0, GetComputersInDomain fills tblServers before it is read.
                    ' Any other EnumMode reads tblADServers as it already stands.
                    If EnumMode = 0 Then
                        ' GetComputersInDomain receives the same "Processor" category and
                        ' TimeStamp, so it fills the prefixed tblServers that the next line names.
                        GetComputersInDomain(mstrDomainName, strDatabaseName, "Processor", TimeStamp)
                        ' Every table name in this class gets its prefix from the same
                        ' GetSQLTablesPrefixName call, so host lists and output tables share one
                        ' prefix.
                        TableName = GetSQLTablesPrefixName("Processor", TimeStamp) & "tblServers"
                    Else
                        TableName = GetSQLTablesPrefixName("Processor", TimeStamp) & "tblADServers"
                    End If

                Case 1 ' Selected Domain summary hosts
                    ' Scan option 1 reads a host list already stored in the database and adds no
                    ' condition beyond the domain.
                    TableName = GetSQLTablesPrefixName("Processor", TimeStamp) & "tblDomainSummaryHostsList"

                Case 2 ' All Resources in the Scan Profile
                    ' The profile list is narrowed by both domain and profile. For domain "corp"
                    ' and profile "Weekly", the filter tests DomainName against "corp" and
                    ' [Profile Name] against "Weekly", with Quotes wrapping each value.
                    TableName = GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProfileComputerList"
                    strFilter = strFilter & " AND [Profile Name] = " & Quotes(mScheduleName)
            End Select


            ' The count below uses the same table and filter as this SELECT, so the progress
            ' maximum equals the number of host rows the loop will visit.
            strSQLStmt = "SELECT * from " & TableName & " WHERE " & strFilter
            ' The count uses the table name and filter without the SELECT, so it equals the rows
            ' the loop sees as long as the table does not change between the two queries.
            iEndCount = mfunctions.GetRecordCount(TableName, strDatabaseName, "Processor", strFilter)
            'Set progress bar properties
            objProcessingDlg.SetMaxProgressBarValue(iEndCount)
            ' The first description names only the domain. The loop later replaces it with the
            ' host being processed.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            ' i is still 0 here, so the bar starts empty at 0 of iEndCount.
            objProcessingDlg.SetProgress(i, iEndCount)
            ' BackEndDatabase 0 uses the ADO helpers with a client-side cursor. Any other value
            ' goes through the Ex helpers. Both paths run the same two queries.
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' The insert connection and the host-list connection both go to the same database.
                blnConnectionOpened = OpenConnection(ADODBconnProcessorInfo, strDatabaseName)
                ' The WHERE 1=2 clause returns no rows. The recordset is opened only to get the
                ' table's columns for AddNew, so existing rows are never loaded and each Update
                ' appends a new row.
                blnRecordsetOpened = OpenRecordSet(ADODBrsProcessorInfo, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProcessorInfo where 1=2", ADODBconnProcessorInfo, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                blnConnectionOpen = OpenConnection(ADODBconnHostList, strDatabaseName)
                ' A second connection holds the read-only host list, so the host cursor and the
                ' insert recordset on ADODBconnProcessorInfo stay independent while rows are added inside the
                ' loop.
                blnRecordsetOpen = OpenRecordSet(ADODBrsHostList, strSQLStmt, ADODBconnHostList, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpened = OpenDBConnectionEx(ADODBconnProcessorInfo, strDatabaseName)
                ' The Ex path opens the same empty query. How that recordset behaves is left to
                ' OpenRecordsetEx.
                blnRecordsetOpened = OpenRecordsetEx(ADODBconnProcessorInfo, ADODBrsProcessorInfo, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProcessorInfo where 1=2")

                blnConnectionOpen = OpenDBConnectionEx(ADODBconnHostList, strDatabaseName)
                ' The host-list SELECT is the same text on both back ends.
                blnRecordsetOpen = OpenRecordsetEx(ADODBconnHostList, ADODBrsHostList, strSQLStmt)
            End If

            ' The closes are nested to match the opens. Each recordset or connection is closed
            ' only if its own open succeeded, and a connection whose recordset failed to open is
            ' still closed.
            If blnConnectionOpened = True Then
                ' The loop runs only when all four opens succeeded.
                If blnRecordsetOpened = True Then
                    If blnConnectionOpen = True Then
                        If blnRecordsetOpen = True Then

                            ' The cancel flag is checked once per host row, so a cancel takes
                            ' effect only after the current host's WMI queries and inserts finish.
                            ' Hosts already written stay in the table.
                            While Not mblnReportCollectionCanceled And Not ADODBrsHostList.EOF

                                Try
                                    ' Pending messages are pumped only when input is waiting, so
                                    ' the dialog's Cancel click can reach
                                    ' renderReportCollectionCancel during this long loop. A
                                    ' blocking loop without it would leave the flag unset until
                                    ' the end.
                                    If GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    ' Cleared at the start of each row, so the previous host's
                                    ' scope is not carried into this one.
                                    IScanComputerSystemProperties = Nothing


                                    ' Host Name and Domain Name are read from the current
                                    ' host-list row. Domain Name is then used for the hosting
                                    ' check and as each output row's DomainName.
                                    strHostName = ADODBrsHostList("Host Name").Value
                                    strConnectAsDomain = ADODBrsHostList("Domain Name").Value
                                    ' vbNewLine splits the description into a domain line and a
                                    ' Processing line that names the host.
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))
                                    ' The ping status code filled in here is what SetErrorInfo
                                    ' records as the error number when the host does not answer.
                                    Dim objStatus As Long = Nothing
                                    ' objStatus is the value handed to SetErrorInfo as the error
                                    ' number when the host does not answer.
                                    If Not IsHostPinging(strHostName, objStatus) Then
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, objStatus, "Unable to Bind to computer", THIS_CLASS_NAME, "GetCurrentStatusReport", "Processor", TimeStamp)
                                        GoTo PROC_NEXT
                                    End If
                                    ' A host that answers but is not a hosting system is skipped
                                    ' with no error entry. It only advances the progress bar.
                                    If Not IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strConnectAsDomain) Then
                                        GoTo PROC_NEXT
                                    End If

                                    ' The version text is read with the class credentials. It
                                    ' decides the namespace and is also passed to GetVMState.
                                    strGuestOSVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                    ' Hosts whose version string starts with "6.0" or "6.1" only
                                    ' have the older root\virtualization namespace. All other
                                    ' versions are queried through root\virtualization\v2. This is
                                    ' a prefix match, so any version text starting with those
                                    ' characters takes the older namespace.
                                    If strGuestOSVersion.StartsWith("6.0") Or strGuestOSVersion.StartsWith("6.1") Then
                                        IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                                    Else
                                        IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                    End If
                                    ' Explicit credentials are set only when both user name and
                                    ' password are given and the target is not the local machine,
                                    ' because WMI refuses explicit credentials on local
                                    ' connections. For the local host the process identity is
                                    ' used.
                                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                        ' Both options are set together from the class
                                        ' credentials.
                                        IScanComputerSystemProperties.Options.Username = mstrUserName
                                        IScanComputerSystemProperties.Options.Password = mstrPassword
                                    End If
                                    ' ManagementScope.Connect throws when the host refuses or
                                    ' cannot be reached. The per-host Catch below records that
                                    ' against this host, and the loop goes on with the next row.
                                    IScanComputerSystemProperties.Connect()
                                    ' Connect either throws into the per-host Catch or returns.
                                    ' Only a connected scope leads to the VM query.
                                    If IScanComputerSystemProperties.IsConnected = True Then
                                        ' The VM-state dictionary comes from GetVMState, called
                                        ' with an empty string and Nothing as its last two
                                        ' arguments.
                                        dcVM_VMState = GetVMState(strHostName, mstrUserName, mstrPassword, strGuestOSVersion, "", Nothing)
                                        ' A Nothing or empty dictionary writes no rows for this
                                        ' host, but the host still advances the progress bar.
                                        If Not dcVM_VMState Is Nothing Then
                                            If dcVM_VMState.Count > 0 Then
                                                For Each objKeyVMState In dcVM_VMState
                                                    vmName = objKeyVMState.Key
                                                    ' GetVMState's dictionary can hold an entry named
                                                    ' like the host itself. That entry is skipped,
                                                    ' case-insensitively, so only guest VMs get rows.
                                                    If String.Equals(vmName, strHostName, StringComparison.InvariantCultureIgnoreCase) = False Then
                                                        ' AddNew starts one pending row. The columns below
                                                        ' are set on it, and Update writes it.
                                                        ADODBrsProcessorInfo.AddNew()
                                                        ' DomainName in the output comes from the host row,
                                                        ' not from mstrDomainName.
                                                        ADODBrsProcessorInfo("DomainName") = strConnectAsDomain
                                                        ' GetSummaryInformation takes an array of VM names.
                                                        ' A one-element array holding just this VM limits
                                                        ' the query to it.
                                                        ReDim strGuestOSArray(0)
                                                        strGuestOSArray(0) = vmName

                                                        ' Every ByRef output is reset before the getters
                                                        ' run, so a value left from the previous VM cannot
                                                        ' land in this VM's row when a getter leaves its
                                                        ' output untouched.
                                                        strProcessorCompatibility = ""
                                                        strEnabledStateDetail = ""
                                                        strbootOrder = ""
                                                        strFirmware = ""
                                                        strProcArchitecture = ""
                                                        iCurrentNumberOfProcessors = 0
                                                        iCurrentNumberOfLogicalProcessors = 0
                                                        iCurrentNumberOfSockets = 0
                                                        strAssignedMemory = ""
                                                        strNumaNode = ""
                                                        iNumberOfNumaNode = 0
                                                        ivmReserve = 0
                                                        ivmLimit = 0
                                                        iRelativeWeight = 0
                                                        iNumberOfSockets = 0
                                                        strVMState = ""

                                                        ' strVMState is filled for every VM but is written
                                                        ' to the Status column only for a running VM.
                                                        GetVMProcessorStatus(strHostName, vmName, mstrUserName, mstrPassword, strVMState)

                                                        ' Summary and processor-setting queries run only for
                                                        ' VMs whose state text is exactly "Running". Other
                                                        ' VMs get only their identity, state and timestamp
                                                        ' columns.
                                                        If objKeyVMState.Value = "Running" Then

                                                            ' Of this call's outputs, only
                                                            ' iCurrentNumberOfLogicalProcessors reaches a
                                                            ' column, as "Number of Processors".
                                                            VMSummaryInformation.GetSummaryInformation(strGuestOSArray, IScanComputerSystemProperties, strProcessorCompatibility, strAssignedMemory, strEnabledStateDetail, strbootOrder, strFirmware, strProcArchitecture, iCurrentNumberOfProcessors, iCurrentNumberOfLogicalProcessors, iCurrentNumberOfSockets, strNumaNode)

                                                            ' This call takes the single VM name rather than the
                                                            ' array. Its outputs fill the percentage, weight and
                                                            ' socket columns.
                                                            VMSummaryInformation.GetProcessorInformation(strGuestOSArray(0), IScanComputerSystemProperties, ivmReserve, ivmLimit, iRelativeWeight, iNumberOfSockets, blnInterruptRemapping)

                                                        End If
                                                        ' The NUMA count and processor details are fetched
                                                        ' for every VM, but the block below writes them only
                                                        ' when the VM is running.
                                                        iNumberOfNumaNode = GetNumberofNUMAnodes(strHostName, vmName, mstrUserName, mstrPassword)
                                                        ' Its five text outputs fill the Role,
                                                        ' Characteristics, CurrentClockSpeed,
                                                        ' ExternalBusClockSpeed and LoadPercentage columns
                                                        ' of a running VM.
                                                        GetVMProcessorInfo(strHostName, vmName, mstrUserName, mstrPassword, strArchitecture, strProcessorFeatures, strCharacteristics, strCurrentClockspeed, strExternalBusClockspeed)

                                                        ' These three identity columns are written for every
                                                        ' VM, whatever its state.
                                                        ADODBrsProcessorInfo("Host Name") = strHostName
                                                        ADODBrsProcessorInfo("VM Name") = vmName
                                                        ' State holds the dictionary value, such as
                                                        ' "Running" or whatever other state text GetVMState
                                                        ' returned.
                                                        ADODBrsProcessorInfo("State") = objKeyVMState.Value

                                                        If objKeyVMState.Value = "Running" Then

                                                            ' The "Number of Processors" column takes the
                                                            ' logical-processor count, not
                                                            ' iCurrentNumberOfProcessors.
                                                            ADODBrsProcessorInfo("Number of Processors") = iCurrentNumberOfLogicalProcessors.ToString()
                                                            ADODBrsProcessorInfo("Role") = strArchitecture
                                                            ADODBrsProcessorInfo("Characteristics") = strCharacteristics
                                                            ' Status takes the text from GetVMProcessorStatus,
                                                            ' while State above takes the dictionary value.
                                                            ADODBrsProcessorInfo("Status") = strVMState
                                                            ADODBrsProcessorInfo("CurrentClockSpeed") = strCurrentClockspeed
                                                            ADODBrsProcessorInfo("ExternalBusClockSpeed") = strExternalBusClockspeed
                                                            ADODBrsProcessorInfo("LoadPercentage") = strProcessorFeatures
                                                            ADODBrsProcessorInfo("Virtual machine limit (Percentage)") = ivmReserve.ToString()
                                                            ADODBrsProcessorInfo("Virtual machine reserve (Percentage)") = ivmLimit.ToString()
                                                            ' Numeric outputs are stored as their decimal text,
                                                            ' so a weight of 100 is written as "100".
                                                            ADODBrsProcessorInfo("Relative weight") = iRelativeWeight.ToString()
                                                            ADODBrsProcessorInfo("Number of NUMA nodes") = iNumberOfNumaNode.ToString()

                                                            ' The socket count comes from
                                                            ' GetProcessorInformation, not from the
                                                            ' iCurrentNumberOfSockets that GetSummaryInformation
                                                            ' fills.
                                                            ADODBrsProcessorInfo("Number of Sockets") = iNumberOfSockets.ToString()

                                                        End If

                                                        ' Each row gets the time it was written, so rows
                                                        ' from one host can carry slightly different times.
                                                        ADODBrsProcessorInfo("Status Recorded as on") = Date.Now

                                                        ' Update commits the pending row. An exception
                                                        ' before it leaves this VM without a written row,
                                                        ' and the per-host Catch then ends this host's
                                                        ' remaining VMs.
                                                        ADODBrsProcessorInfo.Update()
                                                    End If
                                                Next

                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' An exception anywhere in one host's processing is recorded
                                    ' for that host only. Execution then falls through to
                                    ' PROC_NEXT, so the remaining hosts are still scanned.
                                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, THIS_CLASS_NAME, "GetCurrentStatusReport", "Processor", TimeStamp)
                                End Try


' Both GoTo jumps from the reachability checks land here, so an unreachable or non-hosting host
' still counts toward the progress bar and the cursor still advances. Skipping MoveNext would make
' the While loop read the same host row again and never end.
PROC_NEXT:
                                ' For example, with five host rows where the second does not
                                ' answer, i still steps from 1 to 5 and the bar ends at 5 of 5.
                                i = i + 1
                                objProcessingDlg.SetProgress(i, iEndCount)


                                ' MoveNext runs after every row, whether the row was scanned,
                                ' skipped or failed.
                                ADODBrsHostList.MoveNext()

                            End While
                            ' The host-list recordset is closed with the helper for the back end
                            ' that opened it.
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                ' The flag passed to CloseRecordset is set to True, matching this
                                ' branch, where the recordset is known to be open.
                                blnRecordsetOpen = True
                                CloseRecordset(ADODBrsHostList, blnRecordsetOpen)
                            Else
                                CloseRecordsetEx(ADODBrsHostList)
                            End If
                        End If
                        ' The host-list connection is closed here whenever it opened, even if its
                        ' recordset did not open.
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseConnection(ADODBconnHostList)
                        Else
                            CloseDBConnectionEx(ADODBconnHostList)
                        End If

                    End If
                    ' The insert recordset is closed after the host list.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnRecordsetOpened = True
                        CloseRecordset(ADODBrsProcessorInfo, blnRecordsetOpened)
                    Else
                        CloseRecordsetEx(ADODBrsProcessorInfo)
                    End If
                End If
                ' The insert connection is the last to close.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ADODBconnProcessorInfo)
                Else
                    CloseDBConnectionEx(ADODBconnProcessorInfo)
                End If
            End If

            ' Covers the host-list connection when the insert side failed. For example, with the
            ' insert connection open, its recordset failed and the host connection open, the test
            ' is True And Not (True And False), so the host connection closes here instead of in
            ' the nested block.
            If blnConnectionOpen = True And Not (blnConnectionOpened = True And blnRecordsetOpened = True) Then
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ADODBconnHostList)
                Else
                    CloseDBConnectionEx(ADODBconnHostList)
                End If
            End If

        Catch ex As Exception
            ' Err.Number comes from the VB error state set when the exception was caught, and
            ' ex.Message supplies the text.
            WriteToLog(Err.Number, ex.Message, THIS_CLASS_NAME, "GetProcessorReport")
        End Try
    End Sub

    ''' <summary>
    ''' Summary collection for the single host in mstrHostName. PrepareReport uses it when no VM
    ''' list was given. It writes one tblProcessorInfo row per guest VM on that host.
    ''' </summary>
    Private Sub GetProcessorReportForHost(ByVal strDatabaseName As String)
        ' There is no host list here. The single host comes from the fields, and errors that
        ' escape the VM loop's Try are only logged by the outer Catch.
        Try
            ' Counts the dictionary entries processed, starting at 0.
            Dim iStartCount As Integer
            Dim iEndCount As Integer
            Dim ADODBconnProcessorInfo As Object = Nothing
            Dim ADODBrsProcessorInfo As Object = Nothing 'Recordset
            Dim blnRecordsetOpened As Boolean = False
            Dim blnConnectionOpened As Boolean = False
            Dim blnRecordsetOpen As Boolean = False
            Dim blnConnectionOpen As Boolean = False

            Dim objConnection As ConnectionStatus
            Dim strConnectAsDomain As String
            Dim strHostName As String
            Dim vmName As String = String.Empty
            Dim strGuestOSVersion As String
            Dim strVMState As String
            Dim dcVM_VMState As New Dictionary(Of String, String)
            Dim dcL As New Dictionary(Of String, UInt64)
            Dim strGuestOSArray() As String = Nothing

            Dim strProcessorCompatibility As String = String.Empty
            Dim strAssignedMemory As String = String.Empty
            Dim strEnabledStateDetail As String = String.Empty
            Dim strbootOrder As String = String.Empty
            Dim strFirmware As String = String.Empty
            Dim strProcArchitecture As String = String.Empty
            Dim strNumaNode As String = String.Empty
            Dim iCurrentNumberOfProcessors As Integer = 0
            Dim iCurrentNumberOfLogicalProcessors As UShort = 0
            Dim iCurrentNumberOfSockets As UShort = 0
            Dim iNumberOfNumaNode As UShort = 0
            Dim iNumberOfSockets As UShort = 0
            Dim ivmReserve As UInt64 = 0
            Dim ivmLimit As UInt64 = 0
            Dim iRelativeWeight As UInteger = 0
            Dim blnInterruptRemapping As Boolean
            Dim strArchitecture As String = String.Empty
            Dim strProcessorFeatures As String = String.Empty
            Dim strCharacteristics As String = String.Empty
            Dim strCurrentClockspeed As String = String.Empty
            Dim strExternalBusClockspeed As String = String.Empty

            Dim IScanComputerSystemProperties As System.Management.ManagementScope
            Dim objKeyVMState As KeyValuePair(Of String, String)

            objConnection = ConnectionStatus.ConMGRConnectionStatusNotConnected
            IScanComputerSystemProperties = Nothing


            ' The host and domain come from the HostName and DomainName properties.
            strHostName = mstrHostName
            strConnectAsDomain = mstrDomainName
            Dim objStatus As Long = Nothing
            ' An unreachable host is recorded, and the method returns before the progress bar or
            ' the database is touched.
            If Not IsHostPinging(strHostName, objStatus) Then
                SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, objStatus, "Unable to Bind to computer", THIS_CLASS_NAME, "GetProcessorReportForHost", "Processor", TimeStamp)
                Exit Sub
            End If
            ' When the host is not a hosting system, the whole If body is skipped and iEndCount
            ' stays 0, so the bar maximum is set to 0.
            If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strConnectAsDomain) Then
                ' The version is read for mstrHostName, which is the same host as strHostName.
                strGuestOSVersion = GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)

                If strGuestOSVersion.StartsWith("6.0") Or strGuestOSVersion.StartsWith("6.1") Then
                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                Else
                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                End If
                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                    IScanComputerSystemProperties.Options.Username = mstrUserName
                    IScanComputerSystemProperties.Options.Password = mstrPassword
                End If
                ' Here Connect is not wrapped in its own Try. A failure jumps to the outer Catch,
                ' which only writes to the log and records no per-host error.
                IScanComputerSystemProperties.Connect()
                ' A scope that reports not connected skips the VM query and leaves the dictionary
                ' empty.
                If IScanComputerSystemProperties.IsConnected = True Then
                    dcVM_VMState = GetVMState(mstrHostName, mstrUserName, mstrPassword, strGuestOSVersion, "", Nothing)
                    ' With no VMs the method returns before opening the database, so nothing is
                    ' written. If the host is not a hosting system, or the scope does not connect,
                    ' dcVM_VMState keeps its empty initial dictionary and the loop below adds no
                    ' rows.
                    If Not dcVM_VMState Is Nothing AndAlso dcVM_VMState.Count > 0 Then
                        ' The count includes any entry named like the host. That entry is skipped
                        ' below but still advances progress, so the bar still ends full.
                        iEndCount = dcVM_VMState.Count()
                        ' Display status bar
                    Else
                        Exit Sub
                    End If
                End If
            End If

            'Set progress bar properties
            objProcessingDlg.SetMaxProgressBarValue(iEndCount)
            ' The description names the domain, not the host, because it is built from
            ' mstrDomainName.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(iStartCount, iEndCount)


            ' The output recordset opens only after the VM list is known.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnConnectionOpened = OpenConnection(ADODBconnProcessorInfo, strDatabaseName)
                blnRecordsetOpened = OpenRecordSet(ADODBrsProcessorInfo, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProcessorInfo where 1=2", ADODBconnProcessorInfo, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpened = OpenDBConnectionEx(ADODBconnProcessorInfo, strDatabaseName)
                blnRecordsetOpened = OpenRecordsetEx(ADODBconnProcessorInfo, ADODBrsProcessorInfo, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProcessorInfo where 1=2")
            End If

            If blnConnectionOpened = True Then
                If blnRecordsetOpened = True Then
                    ' This Try encloses the whole VM loop, so an exception on one VM stops the
                    ' remaining VMs of this host. Rows already updated stay written.
                    Try
                        ' Input is pumped once before the loop, so a pending Cancel click is seen
                        ' before the first VM.
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ' Messages are also pumped for each VM, so a cancel sets the flag that is
                        ' checked for each VM.
                        For Each objKeyVMState In dcVM_VMState
                            If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                            ' After a cancel, the remaining VMs are skipped but still counted, so
                            ' the progress bar still reaches iEndCount.
                            If mblnReportCollectionCanceled = False Then
                                ' The dictionary key is the VM name used for every query and
                                ' column below.
                                vmName = objKeyVMState.Key

                                ' The comparison ignores case, so an entry "HOST1" is skipped when
                                ' the host is "host1".
                                If String.Equals(vmName, strHostName, StringComparison.InvariantCultureIgnoreCase) = False Then
                                    ' Each guest VM gets one tblProcessorInfo row, built the same
                                    ' way as in the domain-wide Summary.
                                    ADODBrsProcessorInfo.AddNew()
                                    ADODBrsProcessorInfo("DomainName") = strConnectAsDomain
                                    ReDim strGuestOSArray(0)
                                    strGuestOSArray(0) = vmName
                                    strProcessorCompatibility = ""
                                    strEnabledStateDetail = ""
                                    strbootOrder = ""
                                    strFirmware = ""
                                    strProcArchitecture = ""
                                    iCurrentNumberOfProcessors = 0
                                    iCurrentNumberOfLogicalProcessors = 0
                                    iCurrentNumberOfSockets = 0
                                    strAssignedMemory = ""
                                    strNumaNode = ""
                                    iNumberOfNumaNode = 0
                                    ivmReserve = 0
                                    ivmLimit = 0
                                    iRelativeWeight = 0
                                    iNumberOfSockets = 0
                                    strVMState = ""

                                    ' The status text is read for every VM, but the Status column
                                    ' takes it only when the VM is running.
                                    GetVMProcessorStatus(strHostName, vmName, mstrUserName, mstrPassword, strVMState)


                                    ' GuestOS holding data 
                                    If objKeyVMState.Value = "Running" Then
                                        ' Only running VMs are queried for summary and processor
                                        ' settings. For other VMs the reset values stay and are
                                        ' not written.
                                        VMSummaryInformation.GetSummaryInformation(strGuestOSArray, IScanComputerSystemProperties, strProcessorCompatibility, strAssignedMemory, strEnabledStateDetail, strbootOrder, strFirmware, strProcArchitecture, iCurrentNumberOfProcessors, iCurrentNumberOfLogicalProcessors, iCurrentNumberOfSockets, strNumaNode)

                                        VMSummaryInformation.GetProcessorInformation(strGuestOSArray(0), IScanComputerSystemProperties, ivmReserve, ivmLimit, iRelativeWeight, iNumberOfSockets, blnInterruptRemapping)

                                    End If
                                    ' The NUMA count is read for every VM but written only for
                                    ' running ones below.
                                    iNumberOfNumaNode = GetNumberofNUMAnodes(strHostName, vmName, mstrUserName, mstrPassword)
                                    GetVMProcessorInfo(strHostName, vmName, mstrUserName, mstrPassword, strArchitecture, strProcessorFeatures, strCharacteristics, strCurrentClockspeed, strExternalBusClockspeed)

                                    ADODBrsProcessorInfo("Host Name") = strHostName
                                    ADODBrsProcessorInfo("VM Name") = vmName
                                    ADODBrsProcessorInfo("State") = objKeyVMState.Value

                                    If objKeyVMState.Value = "Running" Then

                                        ' For a running VM, Number of Processors holds the
                                        ' logical-processor count from GetSummaryInformation.
                                        ADODBrsProcessorInfo("Number of Processors") = iCurrentNumberOfLogicalProcessors.ToString()
                                        ADODBrsProcessorInfo("Role") = strArchitecture
                                        ADODBrsProcessorInfo("Characteristics") = strCharacteristics
                                        ADODBrsProcessorInfo("Status") = strVMState
                                        ADODBrsProcessorInfo("CurrentClockSpeed") = strCurrentClockspeed
                                        ADODBrsProcessorInfo("ExternalBusClockSpeed") = strExternalBusClockspeed
                                        ADODBrsProcessorInfo("LoadPercentage") = strProcessorFeatures
                                        ADODBrsProcessorInfo("Virtual machine limit (Percentage)") = ivmReserve.ToString()
                                        ADODBrsProcessorInfo("Virtual machine reserve (Percentage)") = ivmLimit.ToString()
                                        ADODBrsProcessorInfo("Relative weight") = iRelativeWeight.ToString()
                                        ADODBrsProcessorInfo("Number of NUMA nodes") = iNumberOfNumaNode.ToString()
                                        ADODBrsProcessorInfo("Number of Sockets") = iNumberOfSockets.ToString()


                                    End If
                                    ' The timestamp is written for every VM, running or not.
                                    ADODBrsProcessorInfo("Status Recorded as on") = Date.Now

                                    ' Each Update writes one row as soon as that VM is done, so
                                    ' rows written before a later failure remain.
                                    ADODBrsProcessorInfo.Update()
                                End If
                            End If
                            ' For example, a dictionary holding the host entry and two VMs gives
                            ' iEndCount 3. The host entry is skipped but still counted, so the bar
                            ' ends at 3 of 3.
                            iStartCount = iStartCount + 1
                            objProcessingDlg.SetProgress(iStartCount, iEndCount)


                        Next
                    Catch ex As Exception
                        ' The error entry names this method and the host. VMs before the failing
                        ' one already have their rows.
                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, THIS_CLASS_NAME, "GetProcessorReportForHost", "Processor", TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnRecordsetOpened = True
                        CloseRecordset(ADODBrsProcessorInfo, blnRecordsetOpened)
                    Else
                        CloseRecordsetEx(ADODBrsProcessorInfo)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ADODBconnProcessorInfo)
                Else
                    CloseDBConnectionEx(ADODBconnProcessorInfo)
                End If
            End If


        Catch ex As Exception
            ' Errors logged here, such as a failed Connect, leave no entry in the report's error
            ' table.
            WriteToLog(Err.Number, ex.Message, THIS_CLASS_NAME, "GetProcessorReportForHost")
        End Try
    End Sub
    ''' <summary>
    ''' Summary collection for the single VM in mstrVMName on mstrHostName. It runs once per name in
    ''' host mode with a VM list, and once for a VM resource. GetVMState is still called for the
    ''' whole host, to read this VM's state.
    ''' </summary>
    Private Sub GetProcessorReportForVM(ByVal strDatabaseName As String)
        ' Follows the structure of the host-level method but writes at most one row, for
        ' mstrVMName.
        Try
            Dim iStartCount As Integer
            Dim iEndCount As Integer
            Dim ADODBconnProcessorInfo As Object = Nothing
            Dim ADODBrsProcessorInfo As Object = Nothing 'Recordset
            Dim blnRecordsetOpened As Boolean = False
            Dim blnConnectionOpened As Boolean = False
            Dim blnRecordsetOpen As Boolean = False
            Dim blnConnectionOpen As Boolean = False

            Dim objConnection As ConnectionStatus
            Dim strConnectAsDomain As String
            Dim strHostName As String
            Dim strGuestOSVersion As String
            Dim strVMState As String
            Dim dcVM_VMState As New Dictionary(Of String, String)
            Dim dcL As New Dictionary(Of String, UInt64)
            Dim strGuestOSArray() As String = Nothing

            Dim strProcessorCompatibility As String = String.Empty
            Dim strAssignedMemory As String = String.Empty
            Dim strEnabledStateDetail As String = String.Empty
            Dim strbootOrder As String = String.Empty
            Dim strFirmware As String = String.Empty
            Dim strProcArchitecture As String = String.Empty
            Dim strNumaNode As String = String.Empty
            Dim iCurrentNumberOfProcessors As Integer = 0
            Dim iCurrentNumberOfLogicalProcessors As UShort = 0
            Dim iCurrentNumberOfSockets As UShort = 0
            Dim iNumberOfNumaNode As UShort = 0
            Dim iNumberOfSockets As UShort = 0
            Dim ivmReserve As UInt64 = 0
            Dim ivmLimit As UInt64 = 0
            Dim iRelativeWeight As UInteger = 0
            Dim blnInterruptRemapping As Boolean
            Dim strArchitecture As String = String.Empty
            Dim strProcessorFeatures As String = String.Empty
            Dim strCharacteristics As String = String.Empty
            Dim strCurrentClockspeed As String = String.Empty
            Dim strExternalBusClockspeed As String = String.Empty

            Dim IScanComputerSystemProperties As System.Management.ManagementScope

            objConnection = ConnectionStatus.ConMGRConnectionStatusNotConnected
            IScanComputerSystemProperties = Nothing


            ' The host comes from the HostName property; the VM itself comes from mstrVMName.
            strHostName = mstrHostName
            strConnectAsDomain = mstrDomainName
            Dim objStatus As Long = Nothing
            ' Each call pings the host again, so in host mode with a VM list an unreachable host
            ' is recorded once for each listed VM.
            If Not IsHostPinging(strHostName, objStatus) Then
                SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, objStatus, "Unable to Bind to computer", THIS_CLASS_NAME, "GetProcessorReportForVM", "Processor", TimeStamp)
                Exit Sub
            End If
            ' If the host is not a hosting system, the dictionary stays empty. The later lookup by
            ' VM name then throws, and the inner Catch records it.
            If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strConnectAsDomain) Then
                strGuestOSVersion = GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)

                If strGuestOSVersion.StartsWith("6.0") Or strGuestOSVersion.StartsWith("6.1") Then
                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                Else
                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                End If
                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                    IScanComputerSystemProperties.Options.Username = mstrUserName
                    IScanComputerSystemProperties.Options.Password = mstrPassword
                End If
                ' A Connect that throws goes to the outer Catch and is only logged. The namespace
                ' error entry below is written only when Connect returns without connecting.
                IScanComputerSystemProperties.Connect()
                If IScanComputerSystemProperties.IsConnected = True Then
                    ' The whole host's VM-state dictionary is read so that this VM's state can be
                    ' looked up by name.
                    dcVM_VMState = GetVMState(mstrHostName, mstrUserName, mstrPassword, strGuestOSVersion, "", Nothing)
                    If Not dcVM_VMState Is Nothing AndAlso dcVM_VMState.Count > 0 Then
                        ' Only one VM is collected, so the progress bar runs from 0 to 1.
                        iEndCount = 1
                        ' Display status bar
                    Else
                        ' A Nothing or empty dictionary ends the method before the database is
                        ' opened.
                        Exit Sub
                    End If
                Else
                    ' A scope that did not connect gets its own error entry, worded for the WMI
                    ' namespace.
                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, "Unable to connect to the WMI namespace", THIS_CLASS_NAME, "GetProcessorReportForVM", "Processor", TimeStamp)
                    Exit Sub

                End If
            End If

            'Set progress bar properties
            objProcessingDlg.SetMaxProgressBarValue(iEndCount)
            ' Unlike the host-level methods, the description names the VM.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            ' The bar starts at 0 of 1.
            objProcessingDlg.SetProgress(iStartCount, iEndCount)


            If ADConnectionManager.BackEndDatabase = 0 Then
                blnConnectionOpened = OpenConnection(ADODBconnProcessorInfo, strDatabaseName)
                blnRecordsetOpened = OpenRecordSet(ADODBrsProcessorInfo, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProcessorInfo where 1=2", ADODBconnProcessorInfo, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpened = OpenDBConnectionEx(ADODBconnProcessorInfo, strDatabaseName)
                blnRecordsetOpened = OpenRecordsetEx(ADODBconnProcessorInfo, ADODBrsProcessorInfo, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProcessorInfo where 1=2")
            End If

            If blnConnectionOpened = True Then
                If blnRecordsetOpened = True Then
                    Try
                        ' Input is pumped once, so a pending Cancel click can set the flag tested
                        ' just below.
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ' The description names the host and the VM, while the line above names
                        ' only the VM.
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))

                        ' This comparison with the host name is case-sensitive, unlike the
                        ' case-insensitive checks in the host-wide loops.
                        If Not String.Equals(mstrVMName, strHostName) And mblnReportCollectionCanceled = False Then


                            ' AddNew runs only after the host-name and cancel checks pass, so a
                            ' skipped VM leaves no pending row.
                            ADODBrsProcessorInfo.AddNew()
                            ADODBrsProcessorInfo("DomainName") = strConnectAsDomain
                            ReDim strGuestOSArray(0)
                            ' The array holds only this VM, so GetSummaryInformation is limited to
                            ' it.
                            strGuestOSArray(0) = mstrVMName
                            strProcessorCompatibility = ""
                            strEnabledStateDetail = ""
                            strbootOrder = ""
                            strFirmware = ""
                            strProcArchitecture = ""
                            iCurrentNumberOfProcessors = 0
                            iCurrentNumberOfLogicalProcessors = 0
                            iCurrentNumberOfSockets = 0
                            strAssignedMemory = ""
                            strNumaNode = ""
                            iNumberOfNumaNode = 0
                            ivmReserve = 0
                            ivmLimit = 0
                            iRelativeWeight = 0
                            iNumberOfSockets = 0
                            strVMState = ""

                            ' The status text is read before the state lookup, so it is fetched
                            ' even when the lookup then throws.
                            GetVMProcessorStatus(strHostName, mstrVMName, mstrUserName, mstrPassword, strVMState)

                            ' GuestOS holding data
                            If dcVM_VMState(mstrVMName).ToString = "Running" Then
                                VMSummaryInformation.GetSummaryInformation(strGuestOSArray, IScanComputerSystemProperties, strProcessorCompatibility, strAssignedMemory, strEnabledStateDetail, strbootOrder, strFirmware, strProcArchitecture, iCurrentNumberOfProcessors, iCurrentNumberOfLogicalProcessors, iCurrentNumberOfSockets, strNumaNode)

                                VMSummaryInformation.GetProcessorInformation(strGuestOSArray(0), IScanComputerSystemProperties, ivmReserve, ivmLimit, iRelativeWeight, iNumberOfSockets, blnInterruptRemapping)

                            End If
                            ' The NUMA count is read whatever the VM's state, and written only
                            ' when it is running.
                            iNumberOfNumaNode = GetNumberofNUMAnodes(strHostName, mstrVMName, mstrUserName, mstrPassword)
                            GetVMProcessorInfo(strHostName, mstrVMName, mstrUserName, mstrPassword, strArchitecture, strProcessorFeatures, strCharacteristics, strCurrentClockspeed, strExternalBusClockspeed)

                            ADODBrsProcessorInfo("Host Name") = strHostName
                            ADODBrsProcessorInfo("VM Name") = mstrVMName
                            ' The state is looked up by the exact VM name as given, each time the
                            ' value is needed.
                            ADODBrsProcessorInfo("State") = dcVM_VMState(mstrVMName).ToString

                            If dcVM_VMState(mstrVMName).ToString = "Running" Then

                                ADODBrsProcessorInfo("Number of Processors") = iCurrentNumberOfLogicalProcessors.ToString()
                                ADODBrsProcessorInfo("Role") = strArchitecture
                                ADODBrsProcessorInfo("Characteristics") = strCharacteristics
                                ' Status takes the GetVMProcessorStatus text, while State holds
                                ' the dictionary value.
                                ADODBrsProcessorInfo("Status") = strVMState
                                ADODBrsProcessorInfo("CurrentClockSpeed") = strCurrentClockspeed
                                ADODBrsProcessorInfo("ExternalBusClockSpeed") = strExternalBusClockspeed
                                ADODBrsProcessorInfo("LoadPercentage") = strProcessorFeatures
                                ADODBrsProcessorInfo("Virtual machine limit (Percentage)") = ivmReserve.ToString()
                                ADODBrsProcessorInfo("Virtual machine reserve (Percentage)") = ivmLimit.ToString()
                                ADODBrsProcessorInfo("Relative weight") = iRelativeWeight.ToString()
                                ADODBrsProcessorInfo("Number of NUMA nodes") = iNumberOfNumaNode.ToString()
                                ADODBrsProcessorInfo("Number of Sockets") = iNumberOfSockets.ToString()


                            End If
                            ADODBrsProcessorInfo("Status Recorded as on") = Date.Now

                            ' A single Update writes this VM's only row.
                            ADODBrsProcessorInfo.Update()
                            ' Progress moves only when a row was written. If the VM is skipped or
                            ' canceled, the bar stays at 0.
                            iStartCount = iStartCount + 1
                            objProcessingDlg.SetProgress(iStartCount, iEndCount)
                        End If

                    Catch ex As Exception
                        ' The error entry names this method and the host, not the VM.
                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, THIS_CLASS_NAME, "GetProcessorReportForVM", "Processor", TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnRecordsetOpened = True
                        CloseRecordset(ADODBrsProcessorInfo, blnRecordsetOpened)
                    Else
                        CloseRecordsetEx(ADODBrsProcessorInfo)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ADODBconnProcessorInfo)
                Else
                    CloseDBConnectionEx(ADODBconnProcessorInfo)
                End If
            End If


        Catch ex As Exception
            ' Only errors outside the inner Try, such as a failed Connect, reach this log.
            WriteToLog(Err.Number, ex.Message, THIS_CLASS_NAME, "GetProcessorReportForVM")
        End Try

    End Sub

    ''' <summary>
    ''' Domain-wide NUMA Topology collection. For each reachable hosting system in the chosen host
    ''' list, it writes one tblNUMATopology row per guest VM, whatever that VM's state.
    ''' </summary>
    Private Sub GetNUMATopology(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        ' Errors outside the per-host Try are logged by the outer Catch and skip the close calls
        ' below.
        Try
            ' Counts host rows visited, for the progress bar.
            Dim i As Integer
            Dim iEndCount As Integer
            Dim ADODBconnNUMATopology As Object = Nothing
            Dim ADODBrsNUMATopology As Object = Nothing 'Recordset
            Dim ADODBconnHostList As Object = Nothing
            Dim ADODBrsHostList As Object = Nothing
            Dim objObject As Object = Nothing
            Dim blnRecordsetOpened As Boolean = False
            Dim blnConnectionOpened As Boolean = False
            Dim blnRecordsetOpen As Boolean = False
            Dim blnConnectionOpen As Boolean = False

            Dim objConnection As ConnectionStatus
            Dim strFilter As String
            Dim strConnectAsDomain As String
            Dim strTableName As String = ""
            Dim strHostName As String = String.Empty
            Dim strVMName As String = String.Empty
            Dim strSQLStmt As String
            Dim strGuestOSVersion As String
            Dim dcVM_VMState As New Dictionary(Of String, String)
            Dim dcL As New Dictionary(Of String, UInt64)
            Dim strGuestOSArray() As String = Nothing
            Dim strNumaSourceProcessorCore As String = String.Empty

            ' These three UInt64 variables are filled by the VMSummaryInformation NUMA calls and
            ' written straight into columns.
            Dim strMaxMemoryforNumaNumber As UInt64 = 0
            Dim strNumaSourceSocket As UInt64 = 0
            Dim strNumaSocket As UInt64 = 0

            Dim IScanComputerSystemProperties As System.Management.ManagementScope
            Dim objKeyVMState As KeyValuePair(Of String, String)

            objConnection = ConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Uses the same domain filter and scan-option choice as GetProcessorReport.
            strFilter = "DomainName = " & Quotes(mstrDomainName)

            Select Case iScanOption
                Case 0 ' All Resources in the Domain
                    If EnumMode = 0 Then
                        GetComputersInDomain(mstrDomainName, strDatabaseName, "Processor", TimeStamp)
                        strTableName = GetSQLTablesPrefixName("Processor", TimeStamp) & "tblServers"
                    Else
                        strTableName = GetSQLTablesPrefixName("Processor", TimeStamp) & "tblADServers"
                    End If

                Case 1 ' Selected Domain summary hosts
                    strTableName = GetSQLTablesPrefixName("Processor", TimeStamp) & "tblDomainSummaryHostsList"

                Case 2 ' All Resources in the Scan Profile
                    strTableName = GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProfileComputerList"
                    strFilter = strFilter & " AND [Profile Name] = " & Quotes(mScheduleName)
            End Select
            strSQLStmt = "SELECT * from " & strTableName & " WHERE " & strFilter
            ' The count uses the same table and filter as the SELECT above.
            iEndCount = mfunctions.GetRecordCount(strTableName, strDatabaseName, "Processor", strFilter)
            'Set progress bar properties
            objProcessingDlg.SetMaxProgressBarValue(iEndCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(i, iEndCount)
            ' The output recordset opens on tblNUMATopology with no rows. The host list opens on
            ' its own connection, as in the Summary collector.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnConnectionOpened = OpenConnection(ADODBconnNUMATopology, strDatabaseName)
                blnRecordsetOpened = OpenRecordSet(ADODBrsNUMATopology, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblNUMATopology where 1=2", ADODBconnNUMATopology, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                blnConnectionOpen = OpenConnection(ADODBconnHostList, strDatabaseName)
                blnRecordsetOpen = OpenRecordSet(ADODBrsHostList, strSQLStmt, ADODBconnHostList, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpened = OpenDBConnectionEx(ADODBconnNUMATopology, strDatabaseName)
                blnRecordsetOpened = OpenRecordsetEx(ADODBconnNUMATopology, ADODBrsNUMATopology, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblNUMATopology where 1=2")

                blnConnectionOpen = OpenDBConnectionEx(ADODBconnHostList, strDatabaseName)
                blnRecordsetOpen = OpenRecordsetEx(ADODBconnHostList, ADODBrsHostList, strSQLStmt)

            End If

            If blnConnectionOpened = True Then
                If blnRecordsetOpened = True Then
                    If blnConnectionOpen = True Then
                        If blnRecordsetOpen = True Then

                            ' The cancel flag and EOF are checked once for each host row.
                            While Not mblnReportCollectionCanceled And Not ADODBrsHostList.EOF

                                Try
                                    If GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    IScanComputerSystemProperties = Nothing
                                    ' Host Name and Domain Name come from the current host-list
                                    ' row.
                                    strHostName = ADODBrsHostList("Host Name").Value
                                    strConnectAsDomain = ADODBrsHostList("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))
                                    Dim objStatus As Long = Nothing
                                    ' An unreachable host is recorded and then counted at
                                    ' PROC_NEXT.
                                    If Not IsHostPinging(strHostName, objStatus) Then
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, objStatus, "Unable to Bind to computer", THIS_CLASS_NAME, "GetCurrentStatusReport", "Processor", TimeStamp)
                                        GoTo PROC_NEXT
                                    End If
                                    ' A host that is not a hosting system jumps to PROC_NEXT with
                                    ' no error entry.
                                    If Not IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strConnectAsDomain) Then
                                        GoTo PROC_NEXT
                                    End If


                                    ' Unlike the other collectors, this method always binds to
                                    ' root\virtualization\v2 and checks no version. The version is
                                    ' read only after connecting, and only to pass to GetVMState.
                                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")


                                    ' Credentials go on the scope only for a remote host when both
                                    ' values are present.
                                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                        IScanComputerSystemProperties.Options.Username = mstrUserName
                                        IScanComputerSystemProperties.Options.Password = mstrPassword
                                    End If
                                    ' A failed Connect throws into the per-host Catch.
                                    IScanComputerSystemProperties.Connect()
                                    If IScanComputerSystemProperties.IsConnected = True Then


                                        ' The version is read only after a successful connection.
                                        strGuestOSVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                        ' The dictionary gives each VM's name and its state text.
                                        dcVM_VMState = GetVMState(strHostName, mstrUserName, mstrPassword, strGuestOSVersion, "", Nothing)
                                        If Not dcVM_VMState Is Nothing Then

                                            If dcVM_VMState.Count > 0 Then
                                                For Each objKeyVMState In dcVM_VMState
                                                    strVMName = objKeyVMState.Key
                                                    ' Entries named like the host are left out, ignoring
                                                    ' case.
                                                    If String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) = False Then
                                                        ' A row is written for every guest VM state. No
                                                        ' Running test applies here.
                                                        ADODBrsNUMATopology.AddNew()
                                                        ADODBrsNUMATopology("DomainName") = strConnectAsDomain
                                                        ReDim strGuestOSArray(0)
                                                        strGuestOSArray(0) = strVMName

                                                        'NUMA Toplogy Initialization

                                                        strNumaSourceProcessorCore = ""
                                                        strNumaSourceSocket = 0
                                                        strNumaSocket = 0
                                                        strMaxMemoryforNumaNumber = 0


                                                        ' The NUMA limits are read for every VM, running or
                                                        ' not, into counters reset just above. A value the
                                                        ' query does not fill stays 0 in the row.
                                                        VMSummaryInformation.GetNUMATopology(strVMName, IScanComputerSystemProperties, strNumaSourceSocket, strNumaSocket)
                                                        ' GetMaxMemoyForNUMA fills the memory figure that
                                                        ' becomes the MaxMemoryPerNumaNode text.
                                                        VMSummaryInformation.GetMaxMemoyForNUMA(strVMName, IScanComputerSystemProperties, strMaxMemoryforNumaNumber)


                                                        ' The identity and state columns are set after both
                                                        ' NUMA reads.
                                                        ADODBrsNUMATopology("Host Name") = strHostName
                                                        ADODBrsNUMATopology("VM Name") = strVMName
                                                        ADODBrsNUMATopology("State") = objKeyVMState.Value

                                                        ' The UInt64 values are assigned directly, not
                                                        ' converted to text as in the processor tables.
                                                        ADODBrsNUMATopology("MaxNumaNodesPerSocket") = strNumaSourceSocket
                                                        ADODBrsNUMATopology("MaxProcessorsPerNumaNode") = strNumaSocket
                                                        ' The number is turned into its digits before the
                                                        ' blank test, and digits are never blank, so this
                                                        ' column is written for every VM. An unfilled value
                                                        ' gives "0 MB".
                                                        If Not String.IsNullOrWhiteSpace(strMaxMemoryforNumaNumber) Then
                                                            ' The memory limit is stored as text with a unit.
                                                            ' For example, 2048 is written as "2048 MB".
                                                            ADODBrsNUMATopology("MaxMemoryPerNumaNode") = strMaxMemoryforNumaNumber.ToString() & " MB"

                                                        End If
                                                        ' Each row is stamped with the time it was written.
                                                        ADODBrsNUMATopology("Status Recorded as on") = Date.Now

                                                        ' A failure before Update leaves this row unwritten,
                                                        ' and the per-host Catch ends this host's remaining
                                                        ' VMs.
                                                        ADODBrsNUMATopology.Update()
                                                    End If
                                                Next

                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' Per-host failures are recorded and the scan goes on with the
                                    ' next host row.
                                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, THIS_CLASS_NAME, "GetCurrentStatusReport", "Processor", TimeStamp)
                                End Try


' This is the shared target of the GoTo jumps above, as in GetProcessorReport. The row still
' counts and the cursor still moves, so the loop cannot stall on an unreachable host.
PROC_NEXT:
                                ' Progress counts host rows, not VMs.
                                i = i + 1
                                objProcessingDlg.SetProgress(i, iEndCount)


                                ' The cursor moves on for every row, so the loop ends at EOF.
                                ADODBrsHostList.MoveNext()

                            End While
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                blnRecordsetOpen = True
                                CloseRecordset(ADODBrsHostList, blnRecordsetOpen)
                            Else
                                CloseRecordsetEx(ADODBrsHostList)
                            End If
                        End If
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseConnection(ADODBconnHostList)
                        Else
                            CloseDBConnectionEx(ADODBconnHostList)
                        End If

                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnRecordsetOpened = True
                        CloseRecordset(ADODBrsNUMATopology, blnRecordsetOpened)
                    Else
                        CloseRecordsetEx(ADODBrsNUMATopology)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ADODBconnNUMATopology)
                Else
                    CloseDBConnectionEx(ADODBconnNUMATopology)
                End If
            End If

        Catch ex As Exception
            ' Logged errors here leave no error-table entry for any host.
            WriteToLog(Err.Number, ex.Message, THIS_CLASS_NAME, "GetNUMATopology")
        End Try
    End Sub

    ''' <summary>
    ''' NUMA Topology collection for every guest VM on the single host in mstrHostName.
    ''' </summary>
    Private Sub GetNUMATopologyForHost(ByVal strDatabaseName As String)
        ' Handles the one host in mstrHostName, with progress counted per dictionary entry.
        Try
            Dim iStartCount As Integer
            Dim iEndCount As Integer
            Dim ADODBconnNUMATopology As Object = Nothing
            Dim ADODBrsNUMATopology As Object = Nothing 'Recordset
            Dim blnRecordsetOpened As Boolean = False
            Dim blnConnectionOpened As Boolean = False
            Dim blnRecordsetOpen As Boolean = False
            Dim blnConnectionOpen As Boolean = False

            Dim objConnection As ConnectionStatus
            Dim strConnectAsDomain As String
            Dim strHostName As String
            Dim strVMName As String = String.Empty
            Dim strGuestOSVersion As String
            Dim dcVM_VMState As New Dictionary(Of String, String)
            Dim dcL As New Dictionary(Of String, UInt64)
            Dim strGuestOSArray() As String = Nothing
            Dim strNumaSourceProcessorCore As String = String.Empty

            Dim strMaxMemoryforNumaNumber As UInt64 = 0
            Dim strNumaSourceSocket As UInt64 = 0
            Dim strNumaSocket As UInt64 = 0

            Dim IScanComputerSystemProperties As System.Management.ManagementScope
            Dim objKeyVMState As KeyValuePair(Of String, String)

            objConnection = ConnectionStatus.ConMGRConnectionStatusNotConnected
            IScanComputerSystemProperties = Nothing


            ' The host and domain come from the HostName and DomainName properties.
            strHostName = mstrHostName
            strConnectAsDomain = mstrDomainName
            Dim objStatus As Long = Nothing
            ' An unreachable host is recorded, and the method returns before any database work.
            If Not IsHostPinging(strHostName, objStatus) Then
                SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, objStatus, "Unable to Bind to computer", THIS_CLASS_NAME, "GetNUMATopologyForHost", "Processor", TimeStamp)
                Exit Sub
            End If
            ' A host that is not a hosting system goes straight to the database steps with an
            ' empty dictionary, so the recordset opens and closes without rows.
            If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strConnectAsDomain) Then
                strGuestOSVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                ' Here the namespace depends on the version, unlike the domain-wide NUMA method.
                If strGuestOSVersion.StartsWith("6.0") Or strGuestOSVersion.StartsWith("6.1") Then
                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                Else
                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                End If
                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                    IScanComputerSystemProperties.Options.Username = mstrUserName
                    IScanComputerSystemProperties.Options.Password = mstrPassword
                End If
                ' A Connect failure is only logged here. The IsConnected check below then sees
                ' False, so nothing is collected, and the database is still opened and closed with
                ' no rows.
                Try
                    IScanComputerSystemProperties.Connect()
                Catch ex As Exception
                    WriteToLog(Err.Number, ex.Message, THIS_CLASS_NAME, "GetNUMATopologyForHost")
                End Try
                If IScanComputerSystemProperties.IsConnected = True Then
                    ' The version is read a second time after connecting, and that value is what
                    ' GetVMState receives.
                    strGuestOSVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' GetVMState gets the version read after connecting.
                    dcVM_VMState = GetVMState(strHostName, mstrUserName, mstrPassword, strGuestOSVersion, "", Nothing)
                    If Not dcVM_VMState Is Nothing AndAlso dcVM_VMState.Count > 0 Then
                        ' iEndCount counts every entry, including one named like the host.
                        iEndCount = dcVM_VMState.Count()
                        ' Display status bar
                    Else
                        ' With no VMs, the method returns before opening the database.
                        Exit Sub
                    End If
                End If
            End If

            'Set progress bar properties
            objProcessingDlg.SetMaxProgressBarValue(iEndCount)
            ' The description names the domain rather than the host.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(iStartCount, iEndCount)

            ' The output recordset is the same empty query on tblNUMATopology as in the domain
            ' method.
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnConnectionOpened = OpenConnection(ADODBconnNUMATopology, strDatabaseName)
                blnRecordsetOpened = OpenRecordSet(ADODBrsNUMATopology, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblNUMATopology where 1=2", ADODBconnNUMATopology, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpened = OpenDBConnectionEx(ADODBconnNUMATopology, strDatabaseName)
                blnRecordsetOpened = OpenRecordsetEx(ADODBconnNUMATopology, ADODBrsNUMATopology, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblNUMATopology where 1=2")
            End If

            If blnConnectionOpened = True Then
                If blnRecordsetOpened = True Then
                    Try
                        ' A Cancel click waiting before the loop is processed here.
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ' As in the other host-wide methods, one exception here ends the loop for
                        ' the rest of this host's VMs.
                        For Each objKeyVMState In dcVM_VMState
                            ' Messages are pumped again for each VM, so a Cancel click can set the
                            ' flag tested on the next line.
                            If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                            ' After a cancel, the remaining entries are passed over but still
                            ' counted.
                            If mblnReportCollectionCanceled = False Then
                                strVMName = objKeyVMState.Key
                                ' The host's own entry is skipped, ignoring case.
                                If String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) = False Then


                                    ' One pending row per guest VM, committed by the Update below.
                                    ADODBrsNUMATopology.AddNew()
                                    ADODBrsNUMATopology("DomainName") = strConnectAsDomain
                                    ReDim strGuestOSArray(0)
                                    strGuestOSArray(0) = strVMName
                                    'NUMA Toplogy Initialization

                                    strNumaSourceProcessorCore = ""
                                    strNumaSourceSocket = 0
                                    strNumaSocket = 0
                                    strMaxMemoryforNumaNumber = 0

                                    ' The NUMA limits are read for every VM, whatever its state.
                                    VMSummaryInformation.GetNUMATopology(strVMName, IScanComputerSystemProperties, strNumaSourceSocket, strNumaSocket)
                                    VMSummaryInformation.GetMaxMemoyForNUMA(strVMName, IScanComputerSystemProperties, strMaxMemoryforNumaNumber)
                                    ADODBrsNUMATopology("Host Name") = strHostName
                                    ADODBrsNUMATopology("VM Name") = strVMName
                                    ADODBrsNUMATopology("State") = objKeyVMState.Value

                                    ADODBrsNUMATopology("MaxNumaNodesPerSocket") = strNumaSourceSocket
                                    ADODBrsNUMATopology("MaxProcessorsPerNumaNode") = strNumaSocket
                                    ' As in the domain version, the number's text is never blank,
                                    ' so the memory column is always set with the " MB" suffix.
                                    If Not String.IsNullOrWhiteSpace(strMaxMemoryforNumaNumber) Then
                                        ADODBrsNUMATopology("MaxMemoryPerNumaNode") = strMaxMemoryforNumaNumber.ToString() & " MB"

                                    End If

                                    ADODBrsNUMATopology("Status Recorded as on") = Date.Now

                                    ' Each VM's row is written before the next VM starts.
                                    ADODBrsNUMATopology.Update()


                                End If
                            End If

                            ' Progress advances for skipped and canceled entries too, so the bar
                            ' reaches the dictionary count.
                            iStartCount = iStartCount + 1
                            objProcessingDlg.SetProgress(iStartCount, iEndCount)


                        Next
                    Catch ex As Exception
                        ' The error entry names this method and the host. Rows already updated
                        ' stay written.
                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, THIS_CLASS_NAME, "GetNUMATopologyForHost", "Processor", TimeStamp)

                    End Try

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnRecordsetOpened = True
                        CloseRecordset(ADODBrsNUMATopology, blnRecordsetOpened)
                    Else
                        CloseRecordsetEx(ADODBrsNUMATopology)
                    End If

                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ADODBconnNUMATopology)
                Else
                    CloseDBConnectionEx(ADODBconnNUMATopology)
                End If
            End If
        Catch ex As Exception
            ' Only errors outside the loop's Try reach this log.
            WriteToLog(Err.Number, ex.Message, THIS_CLASS_NAME, "GetNUMATopologyForHost")

        End Try

    End Sub
    ''' <summary>
    ''' NUMA Topology collection for the single VM in mstrVMName on mstrHostName.
    ''' </summary>
    Private Sub GetNUMATopologyForVM(ByVal strDatabaseName As String)
        ' Writes at most one tblNUMATopology row, for mstrVMName on mstrHostName.
        Try
            Dim iStartCount As Integer
            Dim iEndCount As Integer
            Dim ADODBconnNUMATopology As Object = Nothing
            Dim ADODBrsNUMATopology As Object = Nothing 'Recordset
            Dim blnRecordsetOpened As Boolean = False
            Dim blnConnectionOpened As Boolean = False
            Dim blnRecordsetOpen As Boolean = False
            Dim blnConnectionOpen As Boolean = False

            Dim objConnection As ConnectionStatus
            Dim strConnectAsDomain As String
            Dim strHostName As String
            Dim strGuestOSVersion As String
            Dim dcVM_VMState As New Dictionary(Of String, String)
            Dim dcL As New Dictionary(Of String, UInt64)
            Dim strGuestOSArray() As String = Nothing
            Dim strNumaSourceProcessorCore As String = String.Empty

            Dim strMaxMemoryforNumaNumber As UInt64 = 0
            Dim strNumaSourceSocket As UInt64 = 0
            Dim strNumaSocket As UInt64 = 0

            Dim IScanComputerSystemProperties As System.Management.ManagementScope

            objConnection = ConnectionStatus.ConMGRConnectionStatusNotConnected
            IScanComputerSystemProperties = Nothing

            ' The host comes from mstrHostName; the VM comes from mstrVMName.
            strHostName = mstrHostName
            strConnectAsDomain = mstrDomainName
            Dim objStatus As Long = Nothing
            ' The host is pinged again on each call, so a VM list against an unreachable host
            ' records one entry per listed VM.
            If Not IsHostPinging(strHostName, objStatus) Then
                SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, objStatus, "Unable to Bind to computer", THIS_CLASS_NAME, "GetNUMATopologyForVM", "Processor", TimeStamp)
                Exit Sub
            End If
            ' A host that is not a hosting system skips the connection, so the later state lookup
            ' throws and the inner Catch records it.
            If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strConnectAsDomain) Then
                strGuestOSVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                If strGuestOSVersion.StartsWith("6.0") Or strGuestOSVersion.StartsWith("6.1") Then
                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                Else
                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                End If
                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                    IScanComputerSystemProperties.Options.Username = mstrUserName
                    IScanComputerSystemProperties.Options.Password = mstrPassword
                End If
                ' A Connect failure is logged here. The IsConnected check then records an error
                ' for the host and leaves the method.
                Try
                    ' A Connect failure is only logged here. The IsConnected test below then
                    ' writes the namespace error entry.
                    IScanComputerSystemProperties.Connect()
                Catch ex As Exception
                    WriteToLog(Err.Number, ex.Message, THIS_CLASS_NAME, "GetNUMATopologyForVM")
                End Try
                If IScanComputerSystemProperties.IsConnected = True Then
                    ' The version is read again after connecting and passed to GetVMState.
                    strGuestOSVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    dcVM_VMState = GetVMState(strHostName, mstrUserName, mstrPassword, strGuestOSVersion, "", Nothing)
                    If Not dcVM_VMState Is Nothing AndAlso dcVM_VMState.Count > 0 Then
                        ' One VM gives a progress maximum of 1.
                        iEndCount = 1
                        ' Display status bar
                    Else
                        Exit Sub
                    End If
                Else
                    ' A scope that is not connected is recorded, and the method returns before
                    ' opening the database.
                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, "Unable to connect to the WMI namespace", THIS_CLASS_NAME, "GetNUMATopologyForVM", "Processor", TimeStamp)
                    Exit Sub

                End If
            End If

            'Set progress bar properties
            objProcessingDlg.SetMaxProgressBarValue(iEndCount)
            ' The description names the VM being collected.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(iStartCount, iEndCount)

            If ADConnectionManager.BackEndDatabase = 0 Then
                blnConnectionOpened = OpenConnection(ADODBconnNUMATopology, strDatabaseName)
                blnRecordsetOpened = OpenRecordSet(ADODBrsNUMATopology, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblNUMATopology where 1=2", ADODBconnNUMATopology, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpened = OpenDBConnectionEx(ADODBconnNUMATopology, strDatabaseName)
                blnRecordsetOpened = OpenRecordsetEx(ADODBconnNUMATopology, ADODBrsNUMATopology, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblNUMATopology where 1=2")
            End If

            If blnConnectionOpened = True Then
                If blnRecordsetOpened = True Then
                    Try
                        ' A pending Cancel click is processed before the flag is tested below.
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ' The second description names the host and, on a new line, the VM.
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))

                        ' This host-name comparison is case-sensitive.
                        If Not String.Equals(mstrVMName, strHostName) And mblnReportCollectionCanceled = False Then


                            ' AddNew runs only when the name check and the cancel check both pass.
                            ADODBrsNUMATopology.AddNew()
                            ADODBrsNUMATopology("DomainName") = strConnectAsDomain
                            ReDim strGuestOSArray(0)
                            strGuestOSArray(0) = mstrVMName

                            'NUMA Toplogy Initialization

                            strNumaSourceProcessorCore = ""
                            strNumaSourceSocket = 0
                            strNumaSocket = 0
                            strMaxMemoryforNumaNumber = 0


                            ' Both NUMA reads use the VM name directly, not the array.
                            VMSummaryInformation.GetNUMATopology(mstrVMName, IScanComputerSystemProperties, strNumaSourceSocket, strNumaSocket)
                            VMSummaryInformation.GetMaxMemoyForNUMA(mstrVMName, IScanComputerSystemProperties, strMaxMemoryforNumaNumber)

                            ADODBrsNUMATopology("Host Name") = strHostName
                            ADODBrsNUMATopology("VM Name") = mstrVMName
                            ' A VM name missing from dcVM_VMState makes this lookup throw. The
                            ' Catch below records it, and Update is skipped.
                            ADODBrsNUMATopology("State") = dcVM_VMState(mstrVMName).ToString

                            ' The limits are stored as numbers, as in the host-wide method.
                            ADODBrsNUMATopology("MaxNumaNodesPerSocket") = strNumaSourceSocket
                            ADODBrsNUMATopology("MaxProcessorsPerNumaNode") = strNumaSocket

                            ' The number's text is never blank, so the memory column gets its "
                            ' MB" text whenever execution reaches this point.
                            If Not String.IsNullOrWhiteSpace(strMaxMemoryforNumaNumber) Then
                                ADODBrsNUMATopology("MaxMemoryPerNumaNode") = strMaxMemoryforNumaNumber.ToString() & " MB"

                            End If
                            ADODBrsNUMATopology("Status Recorded as on") = Date.Now

                            ' Update writes the single row only if every step above succeeded.
                            ADODBrsNUMATopology.Update()
                            ' Progress reaches 1 only after the row is written. A skipped or
                            ' failed VM leaves the bar at 0.
                            iStartCount = iStartCount + 1
                            objProcessingDlg.SetProgress(iStartCount, iEndCount)
                        End If

                    Catch ex As Exception
                        ' The error entry names this method and the host.
                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, THIS_CLASS_NAME, "GetNUMATopologyForVM", "Processor", TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnRecordsetOpened = True
                        CloseRecordset(ADODBrsNUMATopology, blnRecordsetOpened)
                    Else
                        CloseRecordsetEx(ADODBrsNUMATopology)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ADODBconnNUMATopology)
                Else
                    CloseDBConnectionEx(ADODBconnNUMATopology)
                End If
            End If


        Catch ex As Exception
            ' Errors logged here leave no entry in the report's error table.
            WriteToLog(Err.Number, ex.Message, THIS_CLASS_NAME, "GetNUMATopologyForVM")
        End Try

    End Sub

    ''' <summary>
    ''' Domain-wide processor Configuration collection. Unlike Summary, it queries every guest VM
    ''' whatever its state, and it writes the interrupt-remapping flag as Processor Compatibility.
    ''' </summary>
    Private Sub GetProcessorConfiguration(ByVal iScanOption As Short, ByVal strDatabaseName As String)

        ' Errors outside the per-host Try are only logged, and the close calls below are skipped.
        Try
            Dim i As Integer
            Dim iEndCount As Integer
            Dim ADODBconnConfiguration As Object = Nothing
            Dim ADODBrsConfiguration As Object = Nothing 'Recordset
            Dim ADODBconnHostList As Object = Nothing
            Dim ADODBrsHostList As Object = Nothing
            Dim objObject As Object = Nothing
            Dim blnRecordsetOpened As Boolean = False
            Dim blnConnectionOpened As Boolean = False
            Dim blnRecordsetOpen As Boolean = False
            Dim blnConnectionOpen As Boolean = False

            Dim objConnection As ConnectionStatus
            Dim strFilter As String
            Dim strConnectAsDomain As String
            Dim strHostName As String = String.Empty
            Dim strVMName As String = String.Empty
            Dim strSQLStmt As String
            Dim TableName As String = String.Empty
            Dim strGuestOSVersion As String
            Dim dcVM_VMState As New Dictionary(Of String, String)
            Dim dcL As New Dictionary(Of String, UInt64)
            Dim strGuestOSArray() As String = Nothing

            Dim strProcessorCompatibility As String = String.Empty
            Dim strAssignedMemory As String = String.Empty
            Dim strEnabledStateDetail As String = String.Empty
            Dim strbootOrder As String = String.Empty
            Dim strFirmware As String = String.Empty
            Dim strProcArchitecture As String = String.Empty
            Dim strNumaNode As String = String.Empty
            Dim iCurrentNumberOfProcessors As Integer = 0
            Dim iCurrentNumberOfLogicalProcessors As UShort = 0
            Dim iCurrentNumberOfSockets As UShort = 0
            Dim iNumberOfNumaNode As UShort = 0
            Dim iNumberOfSockets As UShort = 0
            Dim ivmReserve As UInt64 = 0
            Dim ivmLimit As UInt64 = 0
            Dim iRelativeWeight As UInteger = 0
            Dim blnInterruptRemapping As Boolean
            Dim strArchitecture As String = String.Empty
            Dim strProcessorFeatures As String = String.Empty
            Dim strCharacteristics As String = String.Empty
            Dim strCurrentClockspeed As String = String.Empty
            Dim strExternalBusClockspeed As String = String.Empty

            Dim IScanComputerSystemProperties As System.Management.ManagementScope
            Dim objKeyVMState As KeyValuePair(Of String, String)

            objConnection = ConnectionStatus.ConMGRConnectionStatusNotConnected
            ' The filter and host-list choice match the other domain collectors.
            strFilter = "DomainName = " & Quotes(mstrDomainName)

            Select Case iScanOption
                Case 0 ' All Resources in the Domain
                    If EnumMode = 0 Then
                        GetComputersInDomain(mstrDomainName, strDatabaseName, "Processor", TimeStamp)
                        TableName = GetSQLTablesPrefixName("Processor", TimeStamp) & "tblServers"
                    Else
                        TableName = GetSQLTablesPrefixName("Processor", TimeStamp) & "tblADServers"
                    End If

                Case 1 ' Selected Domain summary hosts
                    TableName = GetSQLTablesPrefixName("Processor", TimeStamp) & "tblDomainSummaryHostsList"

                Case 2 ' All Resources in the Scan Profile
                    TableName = GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProfileComputerList"
                    strFilter = strFilter & " AND [Profile Name] = " & Quotes(mScheduleName)
            End Select

            strSQLStmt = "SELECT * from " & TableName & " WHERE " & strFilter
            ' The progress maximum is the number of host rows in the chosen list.
            iEndCount = mfunctions.GetRecordCount(TableName, strDatabaseName, "Processor", strFilter)
            'Set progress bar properties
            objProcessingDlg.SetMaxProgressBarValue(iEndCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(i, iEndCount)
            If ADConnectionManager.BackEndDatabase = 0 Then
                blnConnectionOpened = OpenConnection(ADODBconnConfiguration, strDatabaseName)
                blnRecordsetOpened = OpenRecordSet(ADODBrsConfiguration, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblConfiguration where 1=2", ADODBconnConfiguration, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                blnConnectionOpen = OpenConnection(ADODBconnHostList, strDatabaseName)
                blnRecordsetOpen = OpenRecordSet(ADODBrsHostList, strSQLStmt, ADODBconnHostList, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpened = OpenDBConnectionEx(ADODBconnConfiguration, strDatabaseName)
                blnRecordsetOpened = OpenRecordsetEx(ADODBconnConfiguration, ADODBrsConfiguration, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblConfiguration where 1=2")

                blnConnectionOpen = OpenDBConnectionEx(ADODBconnHostList, strDatabaseName)
                blnRecordsetOpen = OpenRecordsetEx(ADODBconnHostList, ADODBrsHostList, strSQLStmt)
            End If

            If blnConnectionOpened = True Then
                If blnRecordsetOpened = True Then
                    If blnConnectionOpen = True Then
                        If blnRecordsetOpen = True Then
                            ' Cancellation is checked once per host row, as in the other domain
                            ' collectors.
                            While Not mblnReportCollectionCanceled And Not ADODBrsHostList.EOF
                                Try
                                    If GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    IScanComputerSystemProperties = Nothing


                                    strHostName = ADODBrsHostList("Host Name").Value
                                    strConnectAsDomain = ADODBrsHostList("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))
                                    Dim objStatus As Long = Nothing
                                    If Not IsHostPinging(strHostName, objStatus) Then
                                        ' The error entry here names GetProcessorConfiguration.
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, objStatus, "Unable to Bind to computer", THIS_CLASS_NAME, "GetProcessorConfiguration", "Processor", TimeStamp)
                                        GoTo PROC_NEXT
                                    End If
                                    ' A host that is not a hosting system is skipped without an
                                    ' error entry.
                                    If Not IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strConnectAsDomain) Then
                                        GoTo PROC_NEXT
                                    End If


                                    ' The version picks the namespace and is passed on to
                                    ' GetVMState.
                                    strGuestOSVersion = GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                    ' Version text starting with "6.0" or "6.1" selects the older
                                    ' namespace, as in the Summary collector.
                                    If strGuestOSVersion.StartsWith("6.0") Or strGuestOSVersion.StartsWith("6.1") Then
                                        IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                                    Else
                                        IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                    End If

                                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                        IScanComputerSystemProperties.Options.Username = mstrUserName
                                        IScanComputerSystemProperties.Options.Password = mstrPassword
                                    End If
                                    ' A refused connection throws into the per-host Catch, and the
                                    ' scan moves on to the next row.
                                    IScanComputerSystemProperties.Connect()


                                    If IScanComputerSystemProperties.IsConnected = True Then

                                        ' One dictionary entry per VM name, with its state text.
                                        dcVM_VMState = GetVMState(strHostName, mstrUserName, mstrPassword, strGuestOSVersion, "", Nothing)
                                        If Not dcVM_VMState Is Nothing Then
                                            If dcVM_VMState.Count > 0 Then
                                                ' Every entry except the host's own gets a
                                                ' Configuration row.
                                                For Each objKeyVMState In dcVM_VMState
                                                    strVMName = objKeyVMState.Key
                                                    ' Not Required for Host
                                                    If String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) = False Then


                                                        ' The pending row is committed by the Update at the
                                                        ' end of this block.
                                                        ADODBrsConfiguration.AddNew()
                                                        ADODBrsConfiguration("DomainName") = strConnectAsDomain
                                                        ReDim strGuestOSArray(0)
                                                        strGuestOSArray(0) = strVMName
                                                        strProcessorCompatibility = ""
                                                        strEnabledStateDetail = ""
                                                        strbootOrder = ""
                                                        strFirmware = ""
                                                        strProcArchitecture = ""
                                                        iCurrentNumberOfProcessors = 0
                                                        iCurrentNumberOfLogicalProcessors = 0
                                                        iCurrentNumberOfSockets = 0
                                                        strAssignedMemory = ""
                                                        strNumaNode = ""
                                                        iNumberOfNumaNode = 0
                                                        ivmReserve = 0
                                                        ivmLimit = 0
                                                        iRelativeWeight = 0
                                                        iNumberOfSockets = 0
                                                        ' The remapping flag is reset for each VM because it
                                                        ' is written for every row. Without the reset, a VM
                                                        ' whose GetProcessorInformation call fails would
                                                        ' show the previous VM's Enabled or Disabled value.
                                                        blnInterruptRemapping = False

                                                        ' Failures in these two WMI reads are discarded, so
                                                        ' the row is still written with the reset values. If
                                                        ' GetProcessorInformation throws,
                                                        ' GetSummaryInformation is not called for this VM.
                                                        Try
                                                            ' GetProcessorInformation runs first, so the
                                                            ' remapping flag and the socket count are filled
                                                            ' even when GetSummaryInformation then fails.
                                                            VMSummaryInformation.GetProcessorInformation(strGuestOSArray(0), IScanComputerSystemProperties, ivmReserve, ivmLimit, iRelativeWeight, iNumberOfSockets, blnInterruptRemapping)
                                                            VMSummaryInformation.GetSummaryInformation(strGuestOSArray, IScanComputerSystemProperties, strProcessorCompatibility, strAssignedMemory, strEnabledStateDetail, strbootOrder, strFirmware, strProcArchitecture, iCurrentNumberOfProcessors, iCurrentNumberOfLogicalProcessors, iCurrentNumberOfSockets, strNumaNode)
                                                        Catch ex As Exception
                                                        End Try

                                                        ' Unlike the Summary tab, these reads run for every
                                                        ' VM, running or not.
                                                        iNumberOfNumaNode = GetNumberofNUMAnodes(strHostName, strVMName, mstrUserName, mstrPassword)
                                                        GetVMProcessorInfo(strHostName, strVMName, mstrUserName, mstrPassword, strArchitecture, strProcessorFeatures, strCharacteristics, strCurrentClockspeed, strExternalBusClockspeed)

                                                        ' The identity and state columns come from the host
                                                        ' row and the dictionary.
                                                        ADODBrsConfiguration("Host Name") = strHostName
                                                        ADODBrsConfiguration("VM Name") = strVMName
                                                        ADODBrsConfiguration("State") = objKeyVMState.Value

                                                        ' These columns are written for every VM state. For
                                                        ' a VM whose queries returned nothing they hold the
                                                        ' zeros set above.
                                                        ADODBrsConfiguration("Number of Processors") = iCurrentNumberOfLogicalProcessors.ToString()
                                                        ' The NUMA count comes from GetNumberofNUMAnodes and
                                                        ' is written as text.
                                                        ADODBrsConfiguration("Number of NUMA nodes") = iNumberOfNumaNode.ToString()
                                                        ADODBrsConfiguration("Number of Sockets") = iNumberOfSockets.ToString()
                                                        ' The text written is "Enabled" or "Disabled", taken
                                                        ' from the flag GetProcessorInformation sets.
                                                        If blnInterruptRemapping Then
                                                            ADODBrsConfiguration("Processor Compatibility") = "Enabled"
                                                        Else
                                                            ADODBrsConfiguration("Processor Compatibility") = "Disabled"
                                                        End If

                                                        ' The row's time is the moment it is written.
                                                        ADODBrsConfiguration("Status Recorded as on") = Date.Now

                                                        ' Each VM's row is committed before the next entry
                                                        ' is read.
                                                        ADODBrsConfiguration.Update()
                                                    End If
                                                Next

                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' One host's failure is recorded against that host, and the
                                    ' scan continues at PROC_NEXT.
                                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, THIS_CLASS_NAME, "GetProcessorConfiguration", "Processor", TimeStamp)

                                End Try


' This is the shared target of the GoTo jumps, so skipped hosts still count and the cursor still
' advances.
PROC_NEXT:
                                ' The count moves on for every host row, whether it was scanned,
                                ' skipped or failed.
                                i = i + 1
                                objProcessingDlg.SetProgress(i, iEndCount)


                                ADODBrsHostList.MoveNext()

                            End While
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                blnRecordsetOpen = True
                                CloseRecordset(ADODBrsHostList, blnRecordsetOpen)
                            Else
                                CloseRecordsetEx(ADODBrsHostList)
                            End If
                        End If
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            CloseConnection(ADODBconnHostList)
                        Else
                            CloseDBConnectionEx(ADODBconnHostList)
                        End If

                    End If
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnRecordsetOpened = True
                        CloseRecordset(ADODBrsConfiguration, blnRecordsetOpened)
                    Else
                        CloseRecordsetEx(ADODBrsConfiguration)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ADODBconnConfiguration)
                Else
                    CloseDBConnectionEx(ADODBconnConfiguration)
                End If
            End If

        Catch ex As Exception
            ' The log entry names this method. No host is recorded for it.
            WriteToLog(Err.Number, ex.Message, THIS_CLASS_NAME, "GetProcessorConfiguration")
        End Try
    End Sub

    ''' <summary>
    ''' Processor Configuration collection for every guest VM on the single host in mstrHostName.
    ''' </summary>
    Private Sub GetProcessorConfigurationForHost(ByVal strDatabaseName As String)
        ' Configuration rows for every guest VM on mstrHostName, with progress counted per
        ' dictionary entry.
        Try
            Dim iStartCount As Integer
            Dim iEndCount As Integer
            Dim ADODBconnConfiguration As Object = Nothing
            Dim ADODBrsConfiguration As Object = Nothing 'Recordset
            Dim blnRecordsetOpened As Boolean = False
            Dim blnConnectionOpened As Boolean = False
            Dim blnRecordsetOpen As Boolean = False
            Dim blnConnectionOpen As Boolean = False

            Dim objConnection As ConnectionStatus
            Dim strConnectAsDomain As String
            Dim strHostName As String
            Dim strVMName As String = String.Empty
            Dim strGuestOSVersion As String
            Dim dcVM_VMState As New Dictionary(Of String, String)
            Dim dcL As New Dictionary(Of String, UInt64)
            Dim strGuestOSArray() As String = Nothing

            Dim strProcessorCompatibility As String = String.Empty
            Dim strAssignedMemory As String = String.Empty
            Dim strEnabledStateDetail As String = String.Empty
            Dim strbootOrder As String = String.Empty
            Dim strFirmware As String = String.Empty
            Dim strProcArchitecture As String = String.Empty
            Dim strNumaNode As String = String.Empty
            Dim iCurrentNumberOfProcessors As Integer = 0
            Dim iCurrentNumberOfLogicalProcessors As UShort = 0
            Dim iCurrentNumberOfSockets As UShort = 0
            Dim iNumberOfNumaNode As UShort = 0
            Dim iNumberOfSockets As UShort = 0
            Dim ivmReserve As UInt64 = 0
            Dim ivmLimit As UInt64 = 0
            Dim iRelativeWeight As UInteger = 0
            Dim blnInterruptRemapping As Boolean
            Dim strArchitecture As String = String.Empty
            Dim strProcessorFeatures As String = String.Empty
            Dim strCharacteristics As String = String.Empty
            Dim strCurrentClockspeed As String = String.Empty
            Dim strExternalBusClockspeed As String = String.Empty

            Dim IScanComputerSystemProperties As System.Management.ManagementScope
            Dim objKeyVMState As KeyValuePair(Of String, String)

            objConnection = ConnectionStatus.ConMGRConnectionStatusNotConnected
            IScanComputerSystemProperties = Nothing


            strHostName = mstrHostName
            strConnectAsDomain = mstrDomainName
            Dim objStatus As Long = Nothing
            If Not IsHostPinging(strHostName, objStatus) Then
                SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, objStatus, "Unable to Bind to computer", THIS_CLASS_NAME, "GetProcessorConfigurationForHost", "Processor", TimeStamp)
                Exit Sub
            End If
            ' If the host is not a hosting system, the dictionary stays empty and the loop writes
            ' nothing.
            If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strConnectAsDomain) Then
                strGuestOSVersion = GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)

                If strGuestOSVersion.StartsWith("6.0") Or strGuestOSVersion.StartsWith("6.1") Then
                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                Else
                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                End If
                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                    IScanComputerSystemProperties.Options.Username = mstrUserName
                    IScanComputerSystemProperties.Options.Password = mstrPassword
                End If
                ' A Connect failure here is not caught locally. It ends the method through the
                ' outer Catch, which only logs it.
                IScanComputerSystemProperties.Connect()
                If IScanComputerSystemProperties.IsConnected = True Then
                    ' The VM states come from GetVMState for mstrHostName.
                    dcVM_VMState = GetVMState(mstrHostName, mstrUserName, mstrPassword, strGuestOSVersion, "", Nothing)
                    If Not dcVM_VMState Is Nothing AndAlso dcVM_VMState.Count > 0 Then
                        ' iEndCount includes any entry named like the host.
                        iEndCount = dcVM_VMState.Count()
                        ' Display status bar
                    Else
                        Exit Sub
                    End If
                End If
            End If

            'Set progress bar properties
            objProcessingDlg.SetMaxProgressBarValue(iEndCount)
            ' The description names the domain rather than the host.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(iStartCount, iEndCount)


            If ADConnectionManager.BackEndDatabase = 0 Then
                blnConnectionOpened = OpenConnection(ADODBconnConfiguration, strDatabaseName)
                blnRecordsetOpened = OpenRecordSet(ADODBrsConfiguration, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblConfiguration where 1=2", ADODBconnConfiguration, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpened = OpenDBConnectionEx(ADODBconnConfiguration, strDatabaseName)
                blnRecordsetOpened = OpenRecordsetEx(ADODBconnConfiguration, ADODBrsConfiguration, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblConfiguration where 1=2")
            End If

            If blnConnectionOpened = True Then
                If blnRecordsetOpened = True Then
                    ' The whole VM loop is inside one Try, so an exception that escapes the inner
                    ' Try ends this host's remaining VMs.
                    Try
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ' Messages are pumped for each VM, and the cancel flag is checked before
                        ' each one is collected.
                        For Each objKeyVMState In dcVM_VMState
                            If GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                            ' After a cancel, the remaining VMs are only counted.
                            If mblnReportCollectionCanceled = False Then
                                strVMName = objKeyVMState.Key

                                ' The host's own entry is skipped, ignoring case.
                                If String.Equals(strVMName, strHostName, StringComparison.InvariantCultureIgnoreCase) = False Then
                                    ' One pending Configuration row for this VM.
                                    ADODBrsConfiguration.AddNew()
                                    ADODBrsConfiguration("DomainName") = strConnectAsDomain
                                    ReDim strGuestOSArray(0)
                                    strGuestOSArray(0) = strVMName
                                    strProcessorCompatibility = ""
                                    strEnabledStateDetail = ""
                                    strbootOrder = ""
                                    strFirmware = ""
                                    strProcArchitecture = ""
                                    iCurrentNumberOfProcessors = 0
                                    iCurrentNumberOfLogicalProcessors = 0
                                    iCurrentNumberOfSockets = 0
                                    strAssignedMemory = ""
                                    strNumaNode = ""
                                    iNumberOfNumaNode = 0
                                    ivmReserve = 0
                                    ivmLimit = 0
                                    iRelativeWeight = 0
                                    iNumberOfSockets = 0
                                    ' Reset for each VM, as in the domain method, so a failed
                                    ' processor query shows "Disabled" rather than the previous
                                    ' VM's value.
                                    blnInterruptRemapping = False

                                    Try
                                        ' Both WMI reads share one Try, so an exception in the
                                        ' first read skips the second for this VM.
                                        VMSummaryInformation.GetProcessorInformation(strGuestOSArray(0), IScanComputerSystemProperties, ivmReserve, ivmLimit, iRelativeWeight, iNumberOfSockets, blnInterruptRemapping)

                                        VMSummaryInformation.GetSummaryInformation(strGuestOSArray, IScanComputerSystemProperties, strProcessorCompatibility, strAssignedMemory, strEnabledStateDetail, strbootOrder, strFirmware, strProcArchitecture, iCurrentNumberOfProcessors, iCurrentNumberOfLogicalProcessors, iCurrentNumberOfSockets, strNumaNode)
                                    Catch ex As Exception

                                    End Try

                                    ' The NUMA count is read for every VM state.
                                    iNumberOfNumaNode = GetNumberofNUMAnodes(strHostName, strVMName, mstrUserName, mstrPassword)
                                    GetVMProcessorInfo(strHostName, strVMName, mstrUserName, mstrPassword, strArchitecture, strProcessorFeatures, strCharacteristics, strCurrentClockspeed, strExternalBusClockspeed)


                                    ADODBrsConfiguration("Host Name") = strHostName
                                    ADODBrsConfiguration("VM Name") = strVMName
                                    ' State is the dictionary text for this VM.
                                    ADODBrsConfiguration("State") = objKeyVMState.Value

                                    ' Number of Processors holds the logical-processor count, or 0
                                    ' when the summary read failed.
                                    ADODBrsConfiguration("Number of Processors") = iCurrentNumberOfLogicalProcessors.ToString()
                                    ADODBrsConfiguration("Number of NUMA nodes") = iNumberOfNumaNode.ToString()
                                    ADODBrsConfiguration("Number of Sockets") = iNumberOfSockets.ToString()
                                    ' For example, a remapping flag of True writes "Enabled", and
                                    ' a failed read leaves it False, which writes "Disabled".
                                    If blnInterruptRemapping Then
                                        ADODBrsConfiguration("Processor Compatibility") = "Enabled"
                                    Else
                                        ADODBrsConfiguration("Processor Compatibility") = "Disabled"
                                    End If

                                    ADODBrsConfiguration("Status Recorded as on") = Date.Now

                                    ' Each row is written as soon as its VM is done.
                                    ADODBrsConfiguration.Update()
                                End If
                            End If
                            ' Progress advances once per dictionary entry, including the skipped
                            ' host entry and canceled VMs.
                            iStartCount = iStartCount + 1
                            objProcessingDlg.SetProgress(iStartCount, iEndCount)


                        Next
                    Catch ex As Exception
                        ' The error entry names this method and the host. VMs before the failing
                        ' one keep their rows.
                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, THIS_CLASS_NAME, "GetProcessorConfigurationForHost", "Processor", TimeStamp)
                    End Try


                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnRecordsetOpened = True
                        CloseRecordset(ADODBrsConfiguration, blnRecordsetOpened)
                    Else
                        CloseRecordsetEx(ADODBrsConfiguration)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ADODBconnConfiguration)
                Else
                    CloseDBConnectionEx(ADODBconnConfiguration)
                End If
            End If


        Catch ex As Exception
            ' Errors outside the loop's Try, such as a failed Connect, reach only this log.
            WriteToLog(Err.Number, ex.Message, THIS_CLASS_NAME, "GetProcessorConfigurationForHost")
        End Try

    End Sub

    ''' <summary>
    ''' Processor Configuration collection for the single VM in mstrVMName on mstrHostName.
    ''' </summary>
    Private Sub GetProcessorConfigurationForVM(ByVal strDatabaseName As String)
        ' Writes at most one tblConfiguration row, for mstrVMName on mstrHostName.
        Try
            Dim iStartCount As Integer
            Dim iEndCount As Integer
            Dim ADODBconnConfiguration As Object = Nothing
            Dim ADODBrsConfiguration As Object = Nothing 'Recordset
            Dim blnRecordsetOpened As Boolean = False
            Dim blnConnectionOpened As Boolean = False
            Dim blnRecordsetOpen As Boolean = False
            Dim blnConnectionOpen As Boolean = False

            Dim objConnection As ConnectionStatus
            Dim strConnectAsDomain As String
            Dim strHostName As String
            Dim strGuestOSVersion As String
            Dim dcVM_VMState As New Dictionary(Of String, String)
            Dim dcL As New Dictionary(Of String, UInt64)
            Dim strGuestOSArray() As String = Nothing

            Dim strProcessorCompatibility As String = String.Empty
            Dim strAssignedMemory As String = String.Empty
            Dim strEnabledStateDetail As String = String.Empty
            Dim strbootOrder As String = String.Empty
            Dim strFirmware As String = String.Empty
            Dim strProcArchitecture As String = String.Empty
            Dim strNumaNode As String = String.Empty
            Dim iCurrentNumberOfProcessors As Integer = 0
            Dim iCurrentNumberOfLogicalProcessors As UShort = 0
            Dim iCurrentNumberOfSockets As UShort = 0
            Dim iNumberOfNumaNode As UShort = 0
            Dim iNumberOfSockets As UShort = 0
            Dim ivmReserve As UInt64 = 0
            Dim ivmLimit As UInt64 = 0
            Dim iRelativeWeight As UInteger = 0
            Dim blnInterruptRemapping As Boolean
            Dim strArchitecture As String = String.Empty
            Dim strProcessorFeatures As String = String.Empty
            Dim strCharacteristics As String = String.Empty
            Dim strCurrentClockspeed As String = String.Empty
            Dim strExternalBusClockspeed As String = String.Empty

            Dim IScanComputerSystemProperties As System.Management.ManagementScope

            objConnection = ConnectionStatus.ConMGRConnectionStatusNotConnected
            IScanComputerSystemProperties = Nothing


            strHostName = mstrHostName
            strConnectAsDomain = mstrDomainName
            Dim objStatus As Long = Nothing
            If Not IsHostPinging(strHostName, objStatus) Then
                SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, objStatus, "Unable to Bind to computer", THIS_CLASS_NAME, "GetProcessorConfigurationForVM", "Processor", TimeStamp)
                Exit Sub
            End If
            ' A host that is not a hosting system leaves the dictionary empty, and the state
            ' lookup below then throws into the inner Catch.
            If IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strConnectAsDomain) Then
                strGuestOSVersion = GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)

                If strGuestOSVersion.StartsWith("6.0") Or strGuestOSVersion.StartsWith("6.1") Then
                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                Else
                    IScanComputerSystemProperties = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                End If
                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                    IScanComputerSystemProperties.Options.Username = mstrUserName
                    IScanComputerSystemProperties.Options.Password = mstrPassword
                End If
                ' A Connect that throws goes to the outer Catch and is only logged. The namespace
                ' error entry below is written only when Connect returns without connecting.
                IScanComputerSystemProperties.Connect()
                If IScanComputerSystemProperties.IsConnected = True Then
                    dcVM_VMState = GetVMState(mstrHostName, mstrUserName, mstrPassword, strGuestOSVersion, "", Nothing)
                    If Not dcVM_VMState Is Nothing AndAlso dcVM_VMState.Count > 0 Then
                        iEndCount = 1
                        ' Display status bar
                    Else
                        Exit Sub
                    End If
                Else
                    ' A scope that did not connect is recorded, and the method returns before
                    ' opening the database.
                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, "Unable to connect to the WMI namespace", THIS_CLASS_NAME, "GetProcessorConfigurationForVM", "Processor", TimeStamp)
                    Exit Sub

                End If
            End If

            'Set progress bar properties
            objProcessingDlg.SetMaxProgressBarValue(iEndCount)
            ' The description names the VM.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(iStartCount, iEndCount)


            If ADConnectionManager.BackEndDatabase = 0 Then
                blnConnectionOpened = OpenConnection(ADODBconnConfiguration, strDatabaseName)
                blnRecordsetOpened = OpenRecordSet(ADODBrsConfiguration, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblConfiguration where 1=2", ADODBconnConfiguration, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpened = OpenDBConnectionEx(ADODBconnConfiguration, strDatabaseName)
                blnRecordsetOpened = OpenRecordsetEx(ADODBconnConfiguration, ADODBrsConfiguration, "select * from " & GetSQLTablesPrefixName("Processor", TimeStamp) & "tblConfiguration where 1=2")
            End If

            If blnConnectionOpened = True Then
                If blnRecordsetOpened = True Then
                    Try
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ' The second description names both the host and the VM.
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))

                        ' This host-name comparison is case-sensitive.
                        If Not String.Equals(mstrVMName, strHostName) And mblnReportCollectionCanceled = False Then


                            ' AddNew runs only after the name and cancel checks pass.
                            ADODBrsConfiguration.AddNew()
                            ADODBrsConfiguration("DomainName") = strConnectAsDomain
                            ReDim strGuestOSArray(0)
                            strGuestOSArray(0) = mstrVMName
                            strProcessorCompatibility = ""
                            strEnabledStateDetail = ""
                            strbootOrder = ""
                            strFirmware = ""
                            strProcArchitecture = ""
                            iCurrentNumberOfProcessors = 0
                            iCurrentNumberOfLogicalProcessors = 0
                            iCurrentNumberOfSockets = 0
                            strAssignedMemory = ""
                            strNumaNode = ""
                            iNumberOfNumaNode = 0
                            ivmReserve = 0
                            ivmLimit = 0
                            iRelativeWeight = 0
                            iNumberOfSockets = 0


                            ' As in the host-wide version, failed WMI reads are ignored so the row
                            ' is still written with default values.
                            Try
                                ' blnInterruptRemapping is not reset here, but it is a local that
                                ' starts False and this call handles only one VM, so a failed read
                                ' is stored as "Disabled".
                                VMSummaryInformation.GetProcessorInformation(strGuestOSArray(0), IScanComputerSystemProperties, ivmReserve, ivmLimit, iRelativeWeight, iNumberOfSockets, blnInterruptRemapping)

                                VMSummaryInformation.GetSummaryInformation(strGuestOSArray, IScanComputerSystemProperties, strProcessorCompatibility, strAssignedMemory, strEnabledStateDetail, strbootOrder, strFirmware, strProcArchitecture, iCurrentNumberOfProcessors, iCurrentNumberOfLogicalProcessors, iCurrentNumberOfSockets, strNumaNode)
                            Catch ex As Exception
                            End Try


                            ' The NUMA count is read whatever the VM's state.
                            iNumberOfNumaNode = GetNumberofNUMAnodes(strHostName, mstrVMName, mstrUserName, mstrPassword)

                            GetVMProcessorInfo(strHostName, mstrVMName, mstrUserName, mstrPassword, strArchitecture, strProcessorFeatures, strCharacteristics, strCurrentClockspeed, strExternalBusClockspeed)

                            ADODBrsConfiguration("Host Name") = strHostName
                            ADODBrsConfiguration("VM Name") = mstrVMName
                            ' This lookup throws when mstrVMName is not in the host's VM
                            ' dictionary. The Catch below records it, and Update is skipped.
                            ADODBrsConfiguration("State") = dcVM_VMState(mstrVMName).ToString

                            ' These counts are written as text for every state, with 0 when a read
                            ' failed.
                            ADODBrsConfiguration("Number of Processors") = iCurrentNumberOfLogicalProcessors.ToString()
                            ADODBrsConfiguration("Number of NUMA nodes") = iNumberOfNumaNode.ToString()
                            ADODBrsConfiguration("Number of Sockets") = iNumberOfSockets.ToString()
                            If blnInterruptRemapping Then
                                ADODBrsConfiguration("Processor Compatibility") = "Enabled"
                            Else
                                ADODBrsConfiguration("Processor Compatibility") = "Disabled"
                            End If

                            ADODBrsConfiguration("Status Recorded as on") = Date.Now

                            ' Update writes the single row only when the state lookup and all
                            ' column writes succeeded.
                            ADODBrsConfiguration.Update()
                            ' Progress reaches 1 only after the row is written.
                            iStartCount = iStartCount + 1
                            objProcessingDlg.SetProgress(iStartCount, iEndCount)
                        End If

                    Catch ex As Exception
                        ' The error entry names this method and the host.
                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, THIS_CLASS_NAME, "GetProcessorConfigurationForVM", "Processor", TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase = 0 Then
                        blnRecordsetOpened = True
                        CloseRecordset(ADODBrsConfiguration, blnRecordsetOpened)
                    Else
                        CloseRecordsetEx(ADODBrsConfiguration)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(ADODBconnConfiguration)
                Else
                    CloseDBConnectionEx(ADODBconnConfiguration)
                End If
            End If


        Catch ex As Exception
            ' Only errors outside the inner Try reach this log.
            WriteToLog(Err.Number, ex.Message, THIS_CLASS_NAME, "GetProcessorConfigurationForVM")
        End Try

    End Sub

#End Region
End Class
