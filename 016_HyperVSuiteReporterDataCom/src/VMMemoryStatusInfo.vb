' Collects memory status for Hyper-V virtual machines over WMI and stores one row per VM in the
' run's tblMemoryStatus table. CollectData stores the caller's arguments in base-class fields and
' shows a modal ProcessingDlg. PrepareReport reads those fields, chooses the domain, host or
' single-VM collector according to the resource flags, and then records a "D" or "C" collection
' status. Each collector opens its own database connection and reuses the shared credential and
' name fields. The dialog's cancel event sets a base-class flag that every collector checks
' between hosts or VMs.
Imports System.Management
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities

''' <summary>
''' The ProgId attribute gives COM clients a registered name for creating this collector.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.ComputerStatusInfo")> _
Public Class VMMemoryStatusInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' Source tag passed to WriteToLog and SetErrorInfo so that entries from this collector can be
    ''' told apart from other collectors' entries.
    ''' </summary>
    Private Const SIT_SUB As String = "DataCollection-VMMemoryStatusInfo"

    ''' <summary>
    ''' Declared WithEvents so that objProcessingDlg_onReportCollectionCanceled is bound to the
    ''' dialog's cancel event. Each CollectData call assigns a new dialog, and the handler follows
    ''' the new instance.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDlg
    ''' <summary>
    ''' Copied from the CollectData argument and read only under scan option 2, where it filters
    ''' tblProfileComputerList by [Profile Name].
    ''' </summary>
    Private strScanProfileName As String
    Private objConnectionMGR As Object
    Private iRecordCount As Integer
    ''' <summary>
    ''' Read by GetCurrentStatusReport under scan option 0. A value of 0 fills and reads tblServers
    ''' through GetComputersInDomain, and any other value reads tblADServers as it already stands.
    ''' </summary>
    Public Property EnumMode As Integer
    ''' <summary>
    ''' When the resource is a host and this list has at least one name, PrepareReport collects each
    ''' listed VM separately instead of every VM on the host.
    ''' </summary>
    Private lstScheduleVMs As New List(Of String)
    ''' <summary>
    ''' Sets List of VM List
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property ScheduleVMCollection As List(Of String)
        Set(value As List(Of String))
            ' The caller's list reference is stored as given. Nothing is accepted, and
            ' PrepareReport then falls back to whole-host collection.
            lstScheduleVMs = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the Connection Manager Object
    ''' </summary>
    ''' <value>ConnectionMGR Object</value>
    ''' <remarks></remarks>
    Public WriteOnly Property ConnectionMGRObject As Object
        Set(value As Object)
            objConnectionMGR = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the App Path value
    ''' </summary>
    ''' <value>Application path</value>
    ''' <returns>Application Path</returns>
    ''' <remarks></remarks>
    Public Overloads Property AppPath As String
        Set(value As String)
            ' Written to both the instance field and the global gstrAppPath, so code outside this
            ' class that reads the global sees the same path.
            mstrAppPath = value
            gstrAppPath = value
        End Set
        Get
            Return mstrAppPath
        End Get
    End Property

    ''' <summary>
    '''  Sets the Current path value
    ''' </summary>
    ''' <param name="strFileName">File Name eg INI file, Log File or Error Log File</param>
    ''' <value></value>
    ''' <returns>Current Path name (eg: The path where INI file, Log File or Error Log File is stored)</returns>
    ''' <remarks></remarks>
    Public Function CurrentPath(ByRef strFileName As String) As String
        ' A backslash is added only when the stored path lacks one. For example, "C:\App" with
        ' "x.ini" gives "C:\App\x.ini", and "C:\App\" gives the same result without doubling the
        ' separator. strFileName is not modified despite being ByRef.
        CurrentPath = mstrAppPath & IIf(Right$(mstrAppPath, 1) = "\", "", "\") & strFileName
    End Function

    ''' <summary>
    ''' Sets the error log file name
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property ErrorLogFileName As String
        Set(value As String)
            mstrErrorLogFile = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the connection password
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property ConnectAsPassword As String
        Set(value As String)
            ' The password, like the user name, is passed to every WMI helper call. It is set on
            ' the ManagementScope only when both values are non-empty and the target is not the
            ' local machine.
            mstrPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the domain name
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property DomainName() As String
        Set(value As String)
            mstrDomainName = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the Host name
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overloads WriteOnly Property HostName() As String
        Set(value As String)
            ' Read by the host and VM collectors as the machine to query, and by PrepareReport as
            ' the status key when the resource is a host.
            mstrHostName = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the VM name
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property VMName As String
        Set(value As String)
            ' PrepareReport overwrites this field while it walks lstScheduleVMs, so after a
            ' scheduled host run it holds the last VM in the list.
            mstrVMName = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the User name for connection
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property ConnectAsUser As String
        Set(value As String)
            mstrUserName = value
        End Set
    End Property

    ''' <summary>
    ''' Performs Collection of data from various sources either
    ''' in response to user request or in response to scheduled
    ''' task request, depending on the ScanOption parameter. It
    ''' creates and displays the progress of scan to the user
    ''' using ProcessingDlg form. This in turn calls PrepareReport
    ''' which uses WMI to collect report data
    ''' </summary>
    Public Overloads Sub CollectData(ByVal strReportID As String, _
                           ByVal strResourceName As String, _
                           ByVal strTabName As String, _
                           ByVal strDatabaseName As String, _
                           ByVal iScanOption As Short, _
                           ByVal blnRefreshData As Boolean, _
                           ByVal lngWndHandle As Integer, _
                           Optional ByVal strScanProfileName As String = "")

        ' Any error raised while the dialog is built or shown is logged under "CollectData", and
        ' the Sub ends without rethrowing.
        On Error GoTo CollectData_Error
        Dim objBuffer As ProgressDialog

        ' These base-class fields carry the request to PrepareReport and the collectors, which
        ' take no parameters for them.
        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        Me.strScanProfileName = strScanProfileName

        objProcessingDlg = New ProcessingDlg

        objBuffer = New ProgressDialog

        objProcessingDlg.ProgressDialog = objBuffer
        objProcessingDlg.DataCollectorObject = Me
        ' A zero window handle means no client window is attached, so the dialog is told it is
        ' running for a scheduled task.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)

        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True

        ' ShowDialog blocks here until the dialog closes. PrepareReport closes it with CloseDialog
        ' on both its normal and error paths.
        objProcessingDlg.ShowDialog()
        ' The progress buffer is disposed only after the modal dialog has returned and nothing
        ' else uses it.
        objBuffer.Dispose()

        Exit Sub
CollectData_Error:
        ' The error is logged and swallowed, so callers get no indication that collection did not
        ' start.
        WriteToLog(Err.Number, Err.Description, SIT_SUB, "CollectData")
    End Sub

    ''' <summary>
    ''' Runs collection for the current tab and closes the dialog. It then writes a completion
    ''' record keyed by the domain, host or VM name, depending on which resource flag is set. Only
    ''' the "Summary" tab, trimmed, triggers collection; any other tab name still closes the dialog
    ''' and records status.
    ''' </summary>
    Public Sub PrepareReport()

        On Error GoTo PrepareReport_Error

        Dim eStatus As String
        Dim sMsg As String = String.Empty

        ' The cancel button is enabled before work starts so that the event handler can set
        ' mblnReportCollectionCanceled while the collectors pump messages.
        objProcessingDlg.EnableCancelButton(True)

        objProcessingDlg.SetReportDescription("Preparing to collect report...")
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ' Trim makes a tab name with leading or trailing spaces still match "Summary".
        Select Case mstrTabName.Trim

            Case "Summary"
                ' The resource flags are tested in order: domain, then host, then VM. Only the
                ' first true flag is acted on, both here and in the status block below.
                If IS_RESOURCE_DOMAIN Then
                    GetCurrentStatusReport(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    ' A host resource with a non-empty schedule list is collected one VM at a
                    ' time. A Nothing or empty list collects every VM on the host.
                    If IsNothing(lstScheduleVMs) = False Then
                        If lstScheduleVMs.Count >= 1 Then
                            For Each itemVMName As String In lstScheduleVMs
                                ' GetCurrentStatusReportForVM reads mstrVMName rather than taking
                                ' a parameter, so the field has to be set before each call. Each
                                ' call opens and closes its own connection and resets the progress
                                ' bar to a maximum of 1.
                                mstrVMName = itemVMName
                                GetCurrentStatusReportForVM(mstrReportDBName)
                            Next
                        Else
                            ' The list exists but is empty, so all VMs on mstrHostName are
                            ' collected.
                            GetCurrentStatusReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetCurrentStatusReportForHost(mstrReportDBName)
                    End If

                ElseIf IS_RESOURCE_VM Then
                    GetCurrentStatusReportForVM(mstrReportDBName)
                End If

        End Select

        ' The dialog is closed before the status is written, and ShowDialog in CollectData then
        ' returns.
        objProcessingDlg.CloseDialog()

        ' The completion flag is set only when no cancel event arrived during collection; a
        ' cancelled run leaves the flag as it was.
        If Not mblnReportCollectionCanceled Then
            mblnReportCollectionComplete = True
        End If

        ' "D" is recorded when the completion flag is true and "C" otherwise, so a run cancelled
        ' before the flag was ever set is stored as "C".
        eStatus = "D"
        If Not mblnReportCollectionComplete Then
            eStatus = "C"
        End If

        ' The message is the current local time on a 12-hour clock with an AM/PM marker, a format
        ' that depends on the culture for month names.
        sMsg = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")

        ' The status row is keyed by the same resource name the collectors used, under the
        ' "Memory" report type and the shared TimeStamp.
        If IS_RESOURCE_DOMAIN Then
            SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, eStatus, _
                                      "Memory", TimeStamp, sMsg)
        ElseIf IS_RESOURCE_HOST Then
            SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, eStatus, _
                                      "Memory", TimeStamp, sMsg)
        ElseIf IS_RESOURCE_VM Then
            SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, eStatus, _
                                      "Memory", TimeStamp, sMsg)
        End If

Cleanup:
        ' Both the normal and error paths pass through Cleanup, which leaves the cursor set to
        ' WaitCursor when the Sub returns.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Exit Sub

PrepareReport_Error:

        ' After logging, the dialog is closed so that CollectData's ShowDialog returns. Resume
        ' Cleanup skips the status write on this path.
        WriteToLog(Err.Number, Err.Description, SIT_SUB, "PrepareReport")
        objProcessingDlg.CloseDialog()
        Resume Cleanup
    End Sub

    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        ' The dialog raises this event when the user cancels. The collectors check the flag at the
        ' head of each loop iteration.
        mblnReportCollectionCanceled = True
    End Sub


    ''' <summary>
    ''' Collects memory rows for every host listed for the domain. It reads the host list through
    ''' one connection and writes status rows through another, so the list can be walked while rows
    ''' are added. For each host that answers a ping and is a hosting system, every VM reported by
    ''' GetVMState becomes one tblMemoryStatus row. Errors for a single host are recorded with
    ''' SetErrorInfo, and the loop moves on to the next host.
    ''' </summary>
    Private Sub GetCurrentStatusReport(ByVal p_iScanOption As Short, ByVal sDatabase As String)

        Dim iProcessedCount As Integer
        Dim sHostName As String
        Dim sQuery As String
        Dim sComputerList As String
        Dim sComputerListTableName As String = ""
        Dim strSelectQuery As String
        Dim iTotalCount As Integer

        Dim lRetVal As Long
        'Connection handle to the SQL server database
        Dim lngDBHandle As Object = Nothing

        Dim lRecordset As Object = Nothing
        'Connection handle to the SQL server database
        Dim lngDBHandleInfo As Object = Nothing
        'Recordsets used for storing the computer list
        Dim lRecordsetInfo As Object = Nothing

        Dim blnConncReopen As Boolean = False
        Dim blnRecordsetOpen As Boolean = False
        Dim blnInfoConncOpen As Boolean = False
        Dim blnInfoRecordsetOpen As Boolean = False

        Dim dictVMList As New Dictionary(Of String, String)
        Dim lNameSpaceHandle As System.Management.ManagementScope

        Dim sVMName As String = String.Empty
        Dim sVMState As String = String.Empty
        Dim sDynamicMemoryState As String = String.Empty
        Dim sMemoryHandle As String = String.Empty
        Dim sMemoryAvailable As String = String.Empty
        Dim sMemoryUsage As String = String.Empty
        Dim iProcessorLoad As Integer = 0
        Dim iHeartbeat As UShort = 0
        Dim iHealthState As UShort = 0

        Dim sStartupMemory As UInt64 = Nothing
        Dim sMemoryMinimum As UInt64 = Nothing
        Dim sMemoryMaximum As UInt64 = Nothing
        Dim bDynamicMemoryEnabled As Boolean
        Dim sMemoryBuffer As UInt32 = Nothing
        Dim iMemoryWeight As UInt32 = Nothing
        Dim sDomainNameVM As String
        Dim sWindowsVersion As String
        Dim actualVMMemoryStatus As String = String.Empty
        Dim sVMGuid As String = String.Empty
        Dim sSummaryStatus As String = String.Empty
        Dim sMemoryDemand As UInt64 = Nothing

        Dim arrVMNames() As String = Nothing

        Try
            ' Every scan option filters the host list by the current domain. Option 2 adds a
            ' profile-name condition to this base filter.
            sQuery = "DomainName = " & Quotes(mstrDomainName)

            ' The scan option chooses which prefixed table supplies the host list: 0 reads the
            ' server tables, 1 reads the domain summary host list, and 2 reads a profile's
            ' computer list.
            If p_iScanOption = 0 Then
                'Get all the servers in that Domain
                If EnumMode = 0 Then
                    ' GetComputersInDomain is called before the read so that tblServers holds this
                    ' domain's computers under the current TimeStamp prefix.
                    GetComputersInDomain(mstrDomainName, sDatabase, "Memory", TimeStamp)
                    sComputerList = sDatabase
                    sComputerListTableName = GetSQLTablesPrefixName("Memory", TimeStamp) & "tblServers"
                Else
                    sComputerList = sDatabase
                    ' tblADServers is read as it stands, and nothing is enumerated first.
                    sComputerListTableName = GetSQLTablesPrefixName("Memory", TimeStamp) & "tblADServers"
                End If
            ElseIf p_iScanOption = 1 Then
                sComputerList = sDatabase
                sComputerListTableName = GetSQLTablesPrefixName("Memory", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf p_iScanOption = 2 Then
                sComputerList = sDatabase
                sComputerListTableName = GetSQLTablesPrefixName("Memory", TimeStamp) & "tblProfileComputerList"
                ' The profile filter is appended with AND, so only rows that match both the domain
                ' and strScanProfileName are processed.
                sQuery = sQuery & " AND [Profile Name] = " & Quotes(strScanProfileName)
            End If

            ' The same WHERE clause drives the record count and the read, so the progress maximum
            ' matches the number of rows walked.
            strSelectQuery = "SELECT * from " & sComputerListTableName & " WHERE " & sQuery

            ' iTotalCount becomes the progress-bar maximum. For example, with 5 matching hosts the
            ' bar advances 1/5 per host, whether or not that host succeeds.
            iTotalCount = mfunctions.GetRecordCount(sComputerListTableName, sDatabase, "Memory", sQuery)
            objProcessingDlg.SetMaxProgressBarValue(iTotalCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            ' iProcessedCount is still 0 here, so the bar starts empty.
            objProcessingDlg.SetProgress(iProcessedCount, iTotalCount)

            'Get the handle to the Server List recordset
            If ADConnectionManager.BackEndDatabase = 0 Then

                'Open the database connection
                blnConncReopen = OpenConnection(lngDBHandle, sDatabase)
                ' The condition 1=2 matches no rows, which opens an empty, updatable recordset on
                ' tblMemoryStatus that exists only for AddNew and Update. The host list gets its
                ' own read-only, forward-only recordset on a second connection.
                blnRecordsetOpen = OpenRecordSet(lRecordset, "select * from " & GetSQLTablesPrefixName("Memory", TimeStamp) & "tblMemoryStatus where 1=2", lngDBHandle, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)


                'Opens a database connection and assigns it to the handle passed
                blnInfoConncOpen = OpenConnection(lngDBHandleInfo, sDatabase)

                'Open the recordset containing the list of computers
                blnInfoRecordsetOpen = OpenRecordSet(lRecordsetInfo, strSelectQuery, lngDBHandleInfo, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)

            Else 'Open SQL Server/MySql db connection 
                blnConncReopen = OpenDBConnectionEx(lngDBHandle, sDatabase)
                blnRecordsetOpen = OpenRecordsetEx(lngDBHandle, lRecordset, "select * from " & GetSQLTablesPrefixName("Memory", TimeStamp) & "tblMemoryStatus where 1=2")

                'Opens a database connection and assigns it to the handle passed
                blnInfoConncOpen = OpenDBConnectionEx(lngDBHandleInfo, sDatabase)
                blnInfoRecordsetOpen = OpenRecordsetEx(lngDBHandleInfo, lRecordsetInfo, strSelectQuery)
            End If
            'ADO connection object to the database is opened only if 
            'it was configured
            If blnConncReopen Then
                'ADO recordset object is opened only if recordset exists
                If blnRecordsetOpen Then
                    If blnInfoConncOpen Then
                        If blnInfoRecordsetOpen Then
                            ' The loop ends at end of file or when a cancel has been received. The
                            ' flag is checked before each host, so the host being processed always
                            ' finishes.
                            While Not mblnReportCollectionCanceled And Not lRecordsetInfo.EOF
                                Try
                                    ' Messages are pumped only when input is pending, which lets
                                    ' the cancel button raise its event without pumping on every
                                    ' row.
                                    If GetInputState() Then System.Windows.Forms.Application.DoEvents()
                                    lNameSpaceHandle = Nothing
                                    ' The host's own Domain Name column, not mstrDomainName, is
                                    ' used for the hosting check and for each row's DomainName.
                                    sHostName = lRecordsetInfo("Host Name").Value
                                    sDomainNameVM = lRecordsetInfo("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, sHostName))
                                    lRetVal = 0
                                    ' A host that does not answer the ping is recorded with
                                    ' lRetVal as the error code under "Unable to Bind to
                                    ' computer". A host that answers but is not a hosting system
                                    ' is passed over silently.
                                    If IsHostPinging(sHostName, lRetVal) Then
                                        If IsHostingComputerSystem(sHostName, mstrUserName, mstrPassword, sDomainNameVM) Then
                                            sWindowsVersion = GetWindowsVersion(sHostName, mstrUserName, mstrPassword)
                                            ' Version strings beginning "6.0" or "6.1" select the
                                            ' older root\virtualization namespace, and every other
                                            ' version, such as "6.3", selects
                                            ' root\virtualization\v2.
                                            If (sWindowsVersion.StartsWith("6.0") Or sWindowsVersion.StartsWith("6.1")) Then
                                                lNameSpaceHandle = New System.Management.ManagementScope("\\" & sHostName & "\root\virtualization")
                                            Else
                                                lNameSpaceHandle = New System.Management.ManagementScope("\\" & sHostName & "\root\virtualization\v2")
                                            End If
                                            ' WMI rejects explicit credentials on a local
                                            ' connection, so user name and password are set only
                                            ' for a remote host and only when both are non-empty.
                                            ' Otherwise the current identity is used.
                                            If (Not String.IsNullOrEmpty(mstrUserName)) And (Not String.IsNullOrEmpty(mstrPassword)) And sHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False Then
                                                lNameSpaceHandle.Options.Username = mstrUserName
                                                lNameSpaceHandle.Options.Password = mstrPassword
                                            End If
                                            ' Connect is called explicitly so that IsConnected can
                                            ' be tested before the scope is handed to the
                                            ' VMSummaryInformation calls below.
                                            lNameSpaceHandle.Connect()
                                            If lNameSpaceHandle.IsConnected Then
                                                ' The dictionary is keyed by the VM identifier,
                                                ' which is written to "VM Name", and its value is
                                                ' the state text that is compared with "Running" and
                                                ' written to "State".
                                                dictVMList = GetVMState(sHostName, mstrUserName, mstrPassword, sWindowsVersion, "", Nothing)
                                                If dictVMList IsNot Nothing AndAlso dictVMList.Count > 0 Then
                                                    For Each eleVM As KeyValuePair(Of String, String) In dictVMList
                                                        sVMGuid = eleVM.Key
                                                        ' An entry whose key equals the host name, compared
                                                        ' without regard to case, refers to the host itself
                                                        ' and gets no row.
                                                        If Not String.Equals(sVMGuid, sHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                                            ' AddNew comes first so that the row exists before
                                                            ' any column is assigned. The new row is committed
                                                            ' by Update at the end of this block.
                                                            lRecordset.AddNew()

                                                            lRecordset("DomainName") = sDomainNameVM
                                                            arrVMNames = Nothing
                                                            arrVMNames = New String() {sVMGuid}
                                                            ' Every per-VM output is reset before the helper
                                                            ' calls so that a value left by the previous VM is
                                                            ' never written into this VM's row when a helper
                                                            ' does not set it.
                                                            sVMName = ""
                                                            sVMState = ""
                                                            sMemoryHandle = ""
                                                            sMemoryAvailable = ""
                                                            sMemoryUsage = ""
                                                            iProcessorLoad = 0
                                                            iHeartbeat = 0
                                                            iHealthState = 0
                                                            sMemoryMaximum = 0
                                                            sMemoryMinimum = 0
                                                            sStartupMemory = 0
                                                            bDynamicMemoryEnabled = False
                                                            iMemoryWeight = 0
                                                            sMemoryBuffer = 0
                                                            sDynamicMemoryState = ""
                                                            sSummaryStatus = ""
                                                            actualVMMemoryStatus = ""
                                                            sMemoryDemand = 0
                                                            ' The memory status text comes from a separate
                                                            ' helper keyed by host and VM identifier, and it
                                                            ' fills the "Status" column.
                                                            GetVMMemoryStatus(sHostName, sVMGuid, mstrUserName, mstrPassword, actualVMMemoryStatus)
                                                            ' Configuration values (maximum, minimum, startup,
                                                            ' dynamic flag, buffer, weight) are fetched for
                                                            ' every VM, whatever its state.
                                                            VMSummaryInformation.GetMemoryInformation(arrVMNames, lNameSpaceHandle, sMemoryMaximum, sMemoryMinimum, sStartupMemory, bDynamicMemoryEnabled, sMemoryBuffer, iMemoryWeight, sDynamicMemoryState)

                                                            ' Live figures such as assigned and available memory
                                                            ' are fetched only for running VMs. Other VMs keep
                                                            ' the reset values for these fields.
                                                            If eleVM.Value = "Running" Then
                                                                VMSummaryInformation.GetSummaryInformation(arrVMNames, lNameSpaceHandle, sVMName, "", sVMState, sMemoryHandle, sMemoryAvailable, sMemoryUsage, iProcessorLoad, iHeartbeat, iHealthState, sSummaryStatus)
                                                            End If
                                                            Try
                                                                ' Demand is the assigned memory multiplied by the
                                                                ' share in use. For example, 4096 assigned with 25
                                                                ' available gives 4096 * 75 / 100 = 3072. When the
                                                                ' strings cannot be converted, as for a VM that is
                                                                ' not running, the exception is swallowed here and
                                                                ' demand stays 0.
                                                                sMemoryDemand = sMemoryHandle * (100 - sMemoryAvailable) / 100
                                                            Catch ex As Exception
                                                            End Try

                                                            lRecordset("Host Name") = sHostName
                                                            lRecordset("VM Name") = sVMGuid
                                                            lRecordset("State") = eleVM.Value
                                                            lRecordset("Startup Memory (MB)") = sStartupMemory
                                                            lRecordset("Dynamic Memory Enabled") = bDynamicMemoryEnabled.ToString
                                                            lRecordset("Minimum Memory (MB)") = sMemoryMinimum
                                                            lRecordset("Maximum Memory (MB)") = sMemoryMaximum
                                                            ' Assigned Memory is set only when sMemoryHandle has
                                                            ' text, so for a VM that is not running the column
                                                            ' is left at its default.
                                                            If Not String.IsNullOrEmpty(sMemoryHandle.ToString) Then
                                                                lRecordset("Assigned Memory (MB)") = sMemoryHandle
                                                            End If
                                                            lRecordset("Memory Buffer (%)") = sMemoryBuffer
                                                            lRecordset("Memory Weight") = iMemoryWeight
                                                            lRecordset("Memory Demand (MB)") = sMemoryDemand
                                                            lRecordset("Status") = actualVMMemoryStatus
                                                            ' Each row carries its own local write time, not the
                                                            ' run's TimeStamp.
                                                            lRecordset("Status Recorded as on") = Date.Now()
                                                            ' Update commits this row before the next AddNew. An
                                                            ' exception before this point sends control to the
                                                            ' per-host Catch.
                                                            lRecordset.Update()
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                        ' Both outcomes of the ping check reach NextRecord, so
                                        ' progress and MoveNext run once for every listed host.
                                        GoTo NextRecord
                                    Else
                                        ' The host is recorded as unreachable, and control falls
                                        ' through to NextRecord.
                                        SetErrorInfo(sDatabase, sHostName, mstrTabName, mstrTabName, lRetVal, "Unable to Bind to computer", SIT_SUB, "GetCurrentStatusReport", "Memory", TimeStamp)
                                    End If

                                Catch ex As Exception
                                    ' Any exception while processing one host is recorded against
                                    ' that host and logged. Control then continues at NextRecord,
                                    ' so the remaining hosts are still processed.
                                    SetErrorInfo(sDatabase, sHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, SIT_SUB, "GetCurrentStatusReport", "Memory", TimeStamp)
                                    WriteToLog(Err.Number, ex.Message & " - " & sHostName, SIT_SUB, "GetCurrentStatusReport")
                                End Try

NextRecord:
                                ' For example, after the third of five hosts this call reports 3
                                ' of 5, counting hosts that failed or were skipped.
                                iProcessedCount += 1
                                objProcessingDlg.SetProgress(iProcessedCount, iTotalCount)

                                'Move to next record
                                lRecordsetInfo.MoveNext()

                            End While

                            'Close the recordset for computers that was opened
                            'for processing
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                ' The host-list recordset is closed only inside the branch that
                                ' confirmed it opened. Each later close likewise sits inside the
                                ' check for its own open flag.
                                CloseRecordset(lRecordsetInfo, True)
                            Else
                                CloseRecordsetEx(lRecordsetInfo)
                            End If

                        End If
                        'Close the connection to the database
                        'if it had been opened for computer info
                        If ADConnectionManager.BackEndDatabase = 0 Then
                            ' The read connection is closed whether or not its recordset opened.
                            CloseConnection(lngDBHandleInfo)
                        Else
                            CloseDBConnectionEx(lngDBHandleInfo)
                        End If
                    End If
                    'Close the recordset that was opened for the memory status
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(lRecordset, True)
                    Else
                        CloseRecordsetEx(lRecordset)
                    End If
                ElseIf blnInfoConncOpen Then
                    ' When the write recordset did not open, the read connection may still be open
                    ' and is closed here without any hosts being read.
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseConnection(lngDBHandleInfo)
                    Else
                        CloseDBConnectionEx(lngDBHandleInfo)
                    End If
                End If
                ' The write connection is closed last and only when it opened. No handle is closed
                ' twice on any path.
                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(lngDBHandle)
                Else
                    CloseDBConnectionEx(lngDBHandle)
                End If
            End If

        Catch ex As Exception
            ' An exception outside the per-host Try, such as a failure building the query or
            ' opening a connection, ends the whole domain collection after logging, with no
            ' SetErrorInfo record.
            WriteToLog(Err.Number, ex.Message, SIT_SUB, "GetCurrentStatusReport")
        End Try
    End Sub

    ''' <summary>
    ''' Collects memory rows for every VM on mstrHostName. The host is probed and the VM list is
    ''' built first, and a database connection is opened only after that. Progress counts VM
    ''' entries, not hosts. A single Try wraps the whole write loop, so an exception for one VM
    ''' stops the remaining VMs on this host.
    ''' </summary>
    Private Sub GetCurrentStatusReportForHost(ByVal sDatabase As String)

        Dim iProcessedCount As Integer
        Dim lRetVal As Long
        'Connection handle to the SQL server database
        Dim lngDBHandle As Object = Nothing
        Dim lRecordset As Object = Nothing
        Dim iTotalCount As Integer = Nothing

        Dim blnConncReopen As Boolean = False
        Dim blnRecordsetOpen As Boolean = False

        Dim sVMName As String = String.Empty
        Dim sVMState As String = String.Empty
        Dim sDynamicMemoryState As String = String.Empty
        Dim sMemoryHandle As String = String.Empty
        Dim sMemoryAvailable As String = String.Empty
        Dim sMemoryUsage As String = String.Empty
        Dim iProcessorLoad As Integer = 0
        Dim iHeartbeat As UShort = 0
        Dim iHealthState As UShort = 0
        Dim sMemoryDemand As UInt64 = Nothing

        Dim sStartupMemory As UInt64 = Nothing
        Dim sMemoryMinimum As UInt64 = Nothing
        Dim sMemoryMaximum As UInt64 = Nothing
        Dim bDynamicMemoryEnabled As Boolean
        Dim sMemoryBuffer As UInt32 = Nothing
        Dim iMemoryWeight As UInt32 = Nothing
        Dim actualVMMemoryStatus As String = String.Empty
        Dim sSummaryStatus As String = String.Empty

        Dim arrVMNames() As String = Nothing
        Dim dictVMList As New Dictionary(Of String, String)
        Dim sHostName As String
        Dim sDomainNameVM As String
        Dim sWindowsVersion As String
        Dim lNameSpaceHandle As System.Management.ManagementScope
        Dim sVMGuid As String = String.Empty

        Try
            lNameSpaceHandle = Nothing

            ' The host and domain come from the fields set through HostName and DomainName, not
            ' from a database list.
            sHostName = mstrHostName
            sDomainNameVM = mstrDomainName

            'Update the counters
            lRetVal = 0
            ' A ping failure is recorded under the procedure name "GetCurrentStatusReport" and
            ' returns before any database connection is opened.
            If IsHostPinging(sHostName, lRetVal) Then
                If IsHostingComputerSystem(sHostName, mstrUserName, mstrPassword, sDomainNameVM) Then
                    sWindowsVersion = GetWindowsVersion(sHostName, mstrUserName, mstrPassword)
                    If (sWindowsVersion.StartsWith("6.0") Or sWindowsVersion.StartsWith("6.1")) Then
                        lNameSpaceHandle = New System.Management.ManagementScope("\\" & sHostName & "\root\virtualization")
                    Else
                        lNameSpaceHandle = New System.Management.ManagementScope("\\" & sHostName & "\root\virtualization\v2")
                    End If
                    If (Not String.IsNullOrEmpty(mstrUserName)) And (Not String.IsNullOrEmpty(mstrPassword)) And sHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False Then
                        lNameSpaceHandle.Options.Username = mstrUserName
                        lNameSpaceHandle.Options.Password = mstrPassword
                    End If
                    lNameSpaceHandle.Connect()
                    ' If the scope does not connect, or the host is not a hosting system,
                    ' iTotalCount stays 0 and dictVMList stays empty. The database is then opened
                    ' and closed with nothing written and no error recorded.
                    If lNameSpaceHandle.IsConnected Then
                        dictVMList = GetVMState(sHostName, mstrUserName, mstrPassword, sWindowsVersion, "", Nothing)
                        If dictVMList IsNot Nothing AndAlso dictVMList.Count > 0 Then
                            ' The count includes an entry named after the host itself. That entry
                            ' gets no row, but it still advances progress below.
                            iTotalCount = dictVMList.Count
                        Else
                            ' Exit Sub here returns from inside the Try. No connection has been
                            ' opened yet, so nothing needs closing.
                            Exit Sub
                        End If
                    End If
                End If

            Else
                SetErrorInfo(sDatabase, sHostName, mstrTabName, mstrTabName, lRetVal, "Unable to Bind to computer", SIT_SUB, "GetCurrentStatusReport", "Memory", TimeStamp)
                Exit Sub
            End If

            ' The progress maximum is the VM count found above. For example, 4 VM entries give a
            ' bar that advances 1/4 per entry.
            objProcessingDlg.SetMaxProgressBarValue(iTotalCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(iProcessedCount, iTotalCount)

            If ADConnectionManager.BackEndDatabase = 0 Then

                'Open the database connection
                blnConncReopen = OpenConnection(lngDBHandle, sDatabase)
                ' As in the domain collector, the 1=2 condition opens an empty updatable recordset
                ' used only to add rows.
                blnRecordsetOpen = OpenRecordSet(lRecordset, "select * from " & GetSQLTablesPrefixName("Memory", TimeStamp) & "tblMemoryStatus where 1=2", lngDBHandle, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else
                'Open SQL Server/MySql db connection 
                blnConncReopen = OpenDBConnectionEx(lngDBHandle, sDatabase)
                blnRecordsetOpen = OpenRecordsetEx(lngDBHandle, lRecordset, "select * from " & GetSQLTablesPrefixName("Memory", TimeStamp) & "tblMemoryStatus where 1=2")
            End If

            'ADO connection object to the database is opened only if 
            'it was configured
            If blnConncReopen Then
                'ADO recordset object is opened only if recordset exists
                If blnRecordsetOpen Then

                    Try
                        ' This pump before the loop lets a cancel pressed during the WMI probing
                        ' register before the first VM.
                        If GetInputState() Then System.Windows.Forms.Application.DoEvents()

                        For Each eleVM As KeyValuePair(Of String, String) In dictVMList
                            If GetInputState() Then System.Windows.Forms.Application.DoEvents()
                            ' After a cancel, the loop keeps iterating but does nothing for the
                            ' remaining entries, so no new rows are added and progress stops
                            ' advancing.
                            If Not mblnReportCollectionCanceled Then
                                sVMGuid = eleVM.Key
                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, sVMGuid))

                                ' The host's own entry is skipped with a case-insensitive
                                ' comparison, the same rule the domain collector uses.
                                If Not String.Equals(sVMGuid, sHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                    lRecordset.AddNew()
                                    lRecordset("DomainName") = sDomainNameVM
                                    arrVMNames = Nothing
                                    arrVMNames = New String() {sVMGuid}
                                    sVMName = ""
                                    sVMState = ""
                                    sMemoryHandle = ""
                                    sMemoryAvailable = ""
                                    sMemoryUsage = ""
                                    iProcessorLoad = 0
                                    iHeartbeat = 0
                                    iHealthState = 0
                                    sMemoryMaximum = 0
                                    sMemoryMinimum = 0
                                    sStartupMemory = 0
                                    bDynamicMemoryEnabled = False
                                    iMemoryWeight = 0
                                    sMemoryBuffer = 0
                                    sDynamicMemoryState = ""
                                    sSummaryStatus = ""
                                    actualVMMemoryStatus = ""
                                    sMemoryDemand = 0
                                    GetVMMemoryStatus(sHostName, sVMGuid, mstrUserName, mstrPassword, actualVMMemoryStatus)
                                    VMSummaryInformation.GetMemoryInformation(arrVMNames, lNameSpaceHandle, sMemoryMaximum, sMemoryMinimum, sStartupMemory, bDynamicMemoryEnabled, sMemoryBuffer, iMemoryWeight, sDynamicMemoryState)

                                    If eleVM.Value = "Running" Then
                                        VMSummaryInformation.GetSummaryInformation(arrVMNames, lNameSpaceHandle, sVMName, "", sVMState, sMemoryHandle, sMemoryAvailable, sMemoryUsage, iProcessorLoad, iHeartbeat, iHealthState, sSummaryStatus)
                                    End If
                                    Try
                                        ' The demand calculation matches the domain collector, but
                                        ' a conversion failure is also logged under
                                        ' "GetCurrentStatusReportForHost-MemoryDemand". Demand
                                        ' then stays 0.
                                        sMemoryDemand = sMemoryHandle * (100 - sMemoryAvailable) / 100
                                    Catch ex As Exception
                                        WriteToLog(Err.Number, ex.Message, "DataCollection-VMMemoryStatusInfo", "GetCurrentStatusReportForHost-MemoryDemand")
                                    End Try

                                    lRecordset("Host Name") = sHostName
                                    lRecordset("VM Name") = sVMGuid
                                    lRecordset("State") = eleVM.Value
                                    lRecordset("Startup Memory (MB)") = sStartupMemory
                                    lRecordset("Dynamic Memory Enabled") = bDynamicMemoryEnabled.ToString
                                    lRecordset("Minimum Memory (MB)") = sMemoryMinimum
                                    lRecordset("Maximum Memory (MB)") = sMemoryMaximum
                                    If Not String.IsNullOrEmpty(sMemoryHandle.ToString) Then
                                        lRecordset("Assigned Memory (MB)") = sMemoryHandle
                                    End If
                                    lRecordset("Memory Buffer (%)") = sMemoryBuffer
                                    lRecordset("Memory Weight") = iMemoryWeight
                                    lRecordset("Memory Demand (MB)") = sMemoryDemand
                                    lRecordset("Status") = actualVMMemoryStatus
                                    lRecordset("Status Recorded as on") = Date.Now()
                                    lRecordset.Update()
                                End If

                                ' Progress advances for every entry processed before a cancel,
                                ' including the skipped host entry. The bar therefore reaches its
                                ' maximum only when nothing is cancelled.
                                iProcessedCount += 1
                                objProcessingDlg.SetProgress(iProcessedCount, iTotalCount)
                            End If
                        Next

                    Catch ex As Exception
                        ' The first exception in the loop is recorded against the host, and the
                        ' remaining VMs are abandoned. The recordset and connection are still
                        ' closed below.
                        SetErrorInfo(sDatabase, sHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, SIT_SUB, "GetCurrentStatusReport", "Memory", TimeStamp)
                        WriteToLog(Err.Number, ex.Message & " - " & sHostName, SIT_SUB, "GetCurrentStatusReportForHost")
                    End Try

                    'Close the recordset that was opened
                    'for processing
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' The write recordset is closed only when it opened, and the connection
                        ' below only when it opened.
                        CloseRecordset(lRecordset, True)
                    Else
                        CloseRecordsetEx(lRecordset)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(lngDBHandle)
                Else
                    CloseDBConnectionEx(lngDBHandle)
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, SIT_SUB, "GetCurrentStatusReportForHost")
        End Try
    End Sub

    ''' <summary>
    ''' Collects a single row for the VM named in mstrVMName on mstrHostName. It probes the host the
    ''' same way as the host collector, then looks up the VM's state in the dictionary from
    ''' GetVMState to decide whether live figures are fetched. The progress maximum is fixed at 1.
    ''' </summary>
    Private Sub GetCurrentStatusReportForVM(ByVal sDatabase As String)

        Dim iProcessedCount As Integer
        Dim lRetVal As Long
        'Connection handle to the SQL server database
        Dim lngDBHandle As Object = Nothing
        Dim lRecordset As Object = Nothing
        Dim iTotalCount As Integer = Nothing

        Dim blnConncReopen As Boolean = False
        Dim blnRecordsetOpen As Boolean = False

        Dim sVMName As String = String.Empty
        Dim sVMState As String = String.Empty
        Dim sDynamicMemoryState As String = String.Empty
        Dim sMemoryHandle As String = String.Empty
        Dim sMemoryAvailable As String = String.Empty
        Dim sMemoryUsage As String = String.Empty
        Dim iProcessorLoad As Integer = 0
        Dim iHeartbeat As UShort = 0
        Dim iHealthState As UShort = 0
        Dim sMemoryDemand As UInt64 = Nothing

        Dim sStartupMemory As UInt64 = Nothing
        Dim sMemoryMinimum As UInt64 = Nothing
        Dim sMemoryMaximum As UInt64 = Nothing
        Dim bDynamicMemoryEnabled As Boolean
        Dim sMemoryBuffer As UInt32 = Nothing
        Dim iMemoryWeight As UInt32 = Nothing
        Dim actualVMMemoryStatus As String = String.Empty
        Dim sSummaryStatus As String = String.Empty

        Dim arrVMNames() As String
        Dim dictVMList As New Dictionary(Of String, String)
        Dim sHostName As String
        Dim sDomainNameVM As String
        Dim sWindowsVersion As String
        Dim lNameSpaceHandle As System.Management.ManagementScope

        Try
            lNameSpaceHandle = Nothing

            sHostName = mstrHostName
            sDomainNameVM = mstrDomainName

            ' This copy of the VM name is overwritten by the reset below, and the row uses
            ' mstrVMName directly.
            sVMName = mstrVMName
            'Update the counters
            lRetVal = 0
            If IsHostPinging(sHostName, lRetVal) Then
                If IsHostingComputerSystem(sHostName, mstrUserName, mstrPassword, sDomainNameVM) Then
                    sWindowsVersion = GetWindowsVersion(sHostName, mstrUserName, mstrPassword)
                    If (sWindowsVersion.StartsWith("6.0") Or sWindowsVersion.StartsWith("6.1")) Then
                        lNameSpaceHandle = New System.Management.ManagementScope("\\" & sHostName & "\root\virtualization")
                    Else
                        lNameSpaceHandle = New System.Management.ManagementScope("\\" & sHostName & "\root\virtualization\v2")
                    End If
                    If (Not String.IsNullOrEmpty(mstrUserName)) And (Not String.IsNullOrEmpty(mstrPassword)) And sHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False Then
                        lNameSpaceHandle.Options.Username = mstrUserName
                        lNameSpaceHandle.Options.Password = mstrPassword
                    End If
                    lNameSpaceHandle.Connect()
                    If lNameSpaceHandle.IsConnected Then
                        dictVMList = GetVMState(sHostName, mstrUserName, mstrPassword, sWindowsVersion, "", Nothing)
                        If dictVMList IsNot Nothing AndAlso dictVMList.Count > 0 Then
                            ' Only one VM is collected, so the maximum is 1 whatever the number of
                            ' VMs on the host.
                            iTotalCount = 1
                        Else
                            ' An empty VM list returns before any connection is opened.
                            Exit Sub
                        End If
                    Else
                        ' Unlike the host collector, a WMI connection failure is recorded here
                        ' before returning.
                        SetErrorInfo(sDatabase, sHostName, mstrTabName, mstrTabName, Err.Number, "Unable to connect to the WMI namespace", SIT_SUB, "GetCurrentStatusReport", "Memory", TimeStamp)
                        Exit Sub
                    End If
                End If

            Else
                SetErrorInfo(sDatabase, sHostName, mstrTabName, mstrTabName, lRetVal, "Unable to Bind to computer", SIT_SUB, "GetCurrentStatusReport", "Memory", TimeStamp)
                Exit Sub
            End If

            ' The description names the VM rather than the domain, because only this one VM is
            ' processed.
            objProcessingDlg.SetMaxProgressBarValue(iTotalCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(iProcessedCount, iTotalCount)

            If ADConnectionManager.BackEndDatabase = 0 Then

                'Open the database connection
                blnConncReopen = OpenConnection(lngDBHandle, sDatabase)
                blnRecordsetOpen = OpenRecordSet(lRecordset, "select * from " & GetSQLTablesPrefixName("Memory", TimeStamp) & "tblMemoryStatus where 1=2", lngDBHandle, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else
                'Open SQL Server/MySql db connection 
                blnConncReopen = OpenDBConnectionEx(lngDBHandle, sDatabase)
                blnRecordsetOpen = OpenRecordsetEx(lngDBHandle, lRecordset, "select * from " & GetSQLTablesPrefixName("Memory", TimeStamp) & "tblMemoryStatus where 1=2")
            End If

            'ADO connection object to the database is opened only if 
            'it was configured
            If blnConncReopen Then
                'ADO recordset object is opened only if recordset exists
                If blnRecordsetOpen Then

                    Try
                        If GetInputState() Then System.Windows.Forms.Application.DoEvents()

                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, mstrVMName))

                        ' The row is written only when the VM name differs from the host name,
                        ' compared here with case-sensitive equality, and no cancel has arrived.
                        ' In either other case progress stays at 0.
                        If Not String.Equals(mstrVMName, sHostName) And Not mblnReportCollectionCanceled Then
                            lRecordset.AddNew()
                            lRecordset("DomainName") = sDomainNameVM
                            arrVMNames = Nothing
                            arrVMNames = New String() {mstrVMName}
                            sVMName = ""
                            sVMState = ""
                            sMemoryHandle = ""
                            sMemoryAvailable = ""
                            sMemoryUsage = ""
                            iProcessorLoad = 0
                            iHeartbeat = 0
                            iHealthState = 0
                            sMemoryMaximum = 0
                            sMemoryMinimum = 0
                            sStartupMemory = 0
                            bDynamicMemoryEnabled = False
                            iMemoryWeight = 0
                            sMemoryBuffer = 0
                            sDynamicMemoryState = ""
                            sSummaryStatus = ""
                            actualVMMemoryStatus = ""
                            sMemoryDemand = 0
                            ' The status and configuration helpers are called with mstrVMName,
                            ' which is treated as a key of the GetVMState dictionary.
                            GetVMMemoryStatus(sHostName, mstrVMName, mstrUserName, mstrPassword, actualVMMemoryStatus)
                            VMSummaryInformation.GetMemoryInformation(arrVMNames, lNameSpaceHandle, sMemoryMaximum, sMemoryMinimum, sStartupMemory, bDynamicMemoryEnabled, sMemoryBuffer, iMemoryWeight, sDynamicMemoryState)

                            ' The state comes from the GetVMState dictionary. If mstrVMName is not
                            ' one of its keys, this lookup throws KeyNotFoundException and the
                            ' inner Catch records the error against the host. That includes a host
                            ' that failed the hosting check, whose dictionary stays empty.
                            If dictVMList(mstrVMName).ToString = "Running" Then
                                VMSummaryInformation.GetSummaryInformation(arrVMNames, lNameSpaceHandle, sVMName, "", sVMState, sMemoryHandle, sMemoryAvailable, sMemoryUsage, iProcessorLoad, iHeartbeat, iHealthState, sSummaryStatus)
                            End If
                            Try
                                sMemoryDemand = sMemoryHandle * (100 - sMemoryAvailable) / 100
                            Catch ex As Exception
                                WriteToLog(Err.Number, ex.Message, "DataCollection-VMMemoryStatusInfo", "GetCurrentStatusReportForVM-MemoryDemand")
                            End Try

                            lRecordset("Host Name") = sHostName
                            lRecordset("VM Name") = mstrVMName
                            ' The same dictionary value decides whether live figures were fetched
                            ' and fills "State", so the two always agree.
                            lRecordset("State") = dictVMList(mstrVMName).ToString
                            lRecordset("Startup Memory (MB)") = sStartupMemory
                            lRecordset("Dynamic Memory Enabled") = bDynamicMemoryEnabled.ToString
                            lRecordset("Minimum Memory (MB)") = sMemoryMinimum
                            lRecordset("Maximum Memory (MB)") = sMemoryMaximum
                            If Not String.IsNullOrEmpty(sMemoryHandle.ToString) Then
                                lRecordset("Assigned Memory (MB)") = sMemoryHandle
                            End If
                            lRecordset("Memory Buffer (%)") = sMemoryBuffer
                            lRecordset("Memory Weight") = iMemoryWeight
                            lRecordset("Memory Demand (MB)") = sMemoryDemand
                            lRecordset("Status") = actualVMMemoryStatus
                            lRecordset("Status Recorded as on") = Date.Now()
                            lRecordset.Update()

                            ' Progress reaches 1 of 1 only after the row has been committed.
                            iProcessedCount += 1
                            objProcessingDlg.SetProgress(iProcessedCount, iTotalCount)
                        End If

                    Catch ex As Exception
                        ' A failure for the VM is recorded against the host with the current error
                        ' number. The recordset and connection are then closed below.
                        SetErrorInfo(sDatabase, sHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, SIT_SUB, "GetCurrentStatusReport", "Memory", TimeStamp)
                        WriteToLog(Err.Number, ex.Message & " - " & sHostName, SIT_SUB, "GetCurrentStatusReportForVM")
                    End Try

                    'Close the recordset that was opened
                    'for processing
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        CloseRecordset(lRecordset, True)
                    Else
                        CloseRecordsetEx(lRecordset)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = 0 Then
                    CloseConnection(lngDBHandle)
                Else
                    CloseDBConnectionEx(lngDBHandle)
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, SIT_SUB, "GetCurrentStatusReportForVM")
        End Try
    End Sub
End Class
