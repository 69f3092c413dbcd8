Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
Imports System.Management
Imports System.Runtime.InteropServices

''' <summary>
''' Collects the Hyper-V settings of every VM on one host into two shapes. The first is a database
''' table named after the host: each section writes a header row, one row per attribute and one
''' column per VM, ordered by S No. The second is AllSettingTable, which holds one row per VM and
''' one column per attribute. ProgId is the COM name used for late-bound creation of this class.
''' </summary>
<ProgId("VMSettingsInfo_NET.VMSettingsInfo")>
Public Class VMSettingsInfo
    Inherits DataCollectionBase

    ''' <summary>
    ''' ADO's adExecuteNoRecords value, 128. The command returns no rows, so ADO builds no recordset
    ''' for CREATE TABLE.
    ''' </summary>
    Public Const adExecuteNoRecords As Short = &H80

    ''' <summary>
    ''' Passed as the class name to every WriteToLog and SetErrorInfo call in this class, so each
    ''' log and error entry names this collector as its source.
    ''' </summary>
    Private Const CLASS_NAME As String = "DataCollection-VMSettingsInfo"
    ''' <summary>
    ''' CollectData creates a new dialog for each run. WithEvents ties its cancel event to
    ''' objProcessingDlg_onReportCollectionCanceled. PrepareReport and every section call methods on
    ''' this dialog for progress text, so none of them can run before CollectData has assigned it.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog
    Private mstrScanProfileName As String
    Private mobjConnectionMgr As Object
    Private _S_No As Int32
    Private _EnumMode As Int32
    ''' <summary>
    ''' Scratch table for the current section. It is replaced at the start of each section and
    ''' cleared after being written.
    ''' </summary>
    Private mDTReportData As DataTable = New DataTable
    ''' <summary>
    ''' Backing field of AllSettingTable. It is Nothing until a run first reaches
    ''' AddColumnsIntoDataTable. A run that stops at the ping, host or connect check in
    ''' GetVMAllSettingInfo leaves the previous run's table here unchanged.
    ''' </summary>
    Private mDTAllSettingInfo As DataTable
    ''' <summary>
    ''' VM name to state string. Only "Running" is tested. An entry matching the host name is
    ''' skipped everywhere.
    ''' </summary>
    Private mDicVMState As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private _MainTable As String
    ''' <summary>
    ''' Public as a field as well as through Field, so outside code can read or change the column
    ''' list without going through the property.
    ''' </summary>
    Public _Fields As String
    ''' <summary>
    ''' Running S No shared by every section within one run.
    ''' </summary>
    Private sno As Int32
    ''' <summary>
    ''' VM name to row index in AllSettingTable, in the order the rows were added.
    ''' </summary>
    Private mDicSnapshot As Dictionary(Of String, Int32) = New Dictionary(Of String, Int32)
    ''' <summary>
    ''' Starts as an empty list, not Nothing, so host mode passes an empty list to GetVMState until
    ''' ScheduleVMCollection assigns one. The setter keeps a reference to the caller's list object,
    ''' so later changes the caller makes to that list are seen here.
    ''' </summary>
    Private mstrVMList As List(Of String) = New List(Of String)


    Public Property EnumMode() As Int32
        Set(ByVal Value As Int32)
            _EnumMode = Value
        End Set
        Get
            EnumMode = _EnumMode
        End Get


    End Property
    ''' <summary>
    ''' AddColumnsIntoDataTable replaces this table at the start of each collection, so a table
    ''' assigned before a run is discarded. During a run every section reaches a VM's row by the
    ''' index stored in mDicSnapshot. A table swapped in mid-run must therefore keep the same rows
    ''' in the same order and the same column names.
    ''' </summary>
    Public Property AllSettingTable() As DataTable

        Set(ByVal value As DataTable)
            mDTAllSettingInfo = value
        End Set

        Get
            Return mDTAllSettingInfo
        End Get
    End Property
    ''' <summary>
    ''' Set by CreateTableForMDB or CreateTableForSql and read by the insert routines.
    ''' </summary>
    Public Property MainTable() As String

        Set(ByVal Value As String)
            _MainTable = Value
        End Set

        Get
            Return _MainTable
        End Get
    End Property
    ''' <summary>
    ''' Used only in host mode, where it is passed to GetVMState. VM mode passes Nothing instead.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal Value As List(Of String))
            mstrVMList = Value
        End Set

    End Property
    ''' <summary>
    ''' Set during collection to "[Attributes]" followed by the bracketed VM column names.
    ''' </summary>
    Public Property Field() As String
        Set(ByVal Value As String)
            _Fields = Value
        End Set
        Get
            Return _Fields
        End Get
    End Property


    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mobjConnectionMgr = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter writes the path both to mstrAppPath, which CurrentPath reads, and to
    ''' mDeclarations.gstrAppPath, so code reading the shared module value sees the same folder. The
    ''' getter returns only mstrAppPath.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            mDeclarations.gstrAppPath = Value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Used in the WMI path, the table name and the local-machine test, so it must be set before
    ''' collection.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed, together with ConnectAsUser, to the mfunctions queries. Under the rule stated in
    ''' GetVMAllSettingInfo it is also placed on each WMI scope. With either value empty, every
    ''' scope connects with the current process identity.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Shown in each section's progress text, passed to IsHostingComputerSystem, and used as the
    ''' status key when IS_RESOURCE_DOMAIN is set.
    ''' </summary>
    Public WriteOnly Property DomainName() As String
        Set(ByVal Value As String)
            mstrDomainName = Value
        End Set
    End Property
    ''' <summary>
    ''' Read only in VM mode, where PrepareReport passes it to GetVMState and uses it as the key for
    ''' the collection status.
    ''' </summary>
    Public WriteOnly Property VMName() As String
        Set(ByVal Value As String)
            mstrVMName = Value
        End Set
    End Property
    ''' <summary>
    ''' Paired with ConnectAsPassword. The two reach a WMI scope only together.
    ''' </summary>
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property

    ''' <summary>
    ''' "C:\App" and "x.mdb" give "C:\App\x.mdb", and "C:\App\" is not doubled. An empty AppPath
    ''' gives "\x.mdb".
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        '***********************************************************************
        '* Procedure: CurrentPath
        '* Type: Function
        '* Input: strFileName
        '* Output: Complete path for the file.
        '* Description: Gets the complete path for the speicified file.
        '***********************************************************************
        CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function

    ''' <summary>
    ''' Stores the run parameters in the base-class fields and shows the progress dialog modally.
    ''' ShowDialog returns only after the dialog closes. Errors are logged, not raised.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        '***********************************************************************
        '* Procedure: CollectData
        '* Type: Sub
        '* Input:
        ' Report ID, resource name, tab name, database name, ScanOption
        '* Output:
        '* Description: Main procedure which collects the report data.
        '***********************************************************************
        On Error GoTo L0
        ' These inherited fields carry the run's parameters to PrepareReport, the sections and the
        ' final status write. They are all set here, before the dialog exists, so nothing later
        ' sees values from an earlier call.
        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrScanProfileName = strScanProfileName
        ' A new dialog for each call. Assigning it to the WithEvents field detaches the cancel
        ' handler from any earlier dialog and attaches it to this one.
        objProcessingDlg = New ProcessingDialog
        ' The form the dialog wrapper displays. It is disposed once ShowDialog returns.
        Dim objFrmShowInfo As New frmProgressDialog
        objProcessingDlg.ProgressDialog = objFrmShowInfo
        ' Hands this instance to the dialog.
        objProcessingDlg.DataCollectorObject = Me
        ' A window handle of 0 puts the dialog in schedule mode.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)
        ' Showing and enabling the cancel button lets the user stop the run. PrepareReport enables
        ' it again when collection starts.
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True
        ' PrepareReport calls CloseDialog on both its normal path and its error path, which is
        ' what lets this call return.
        objProcessingDlg.ShowDialog()
        objFrmShowInfo.Dispose()
        Exit Sub
L0:
        WriteToLog(Err.Number, Err.Description, CLASS_NAME, "CollectData")
    End Sub

    ''' <summary>
    ''' Runs one collection for the tab chosen in CollectData and then records its status. It
    ''' depends on CollectData having set the tab, report, database and resource fields and created
    ''' objProcessingDlg. Errors are handled with On Error: L1 logs the error, closes the dialog and
    ''' resumes at L0, so no error reaches the caller. Both exits pass through L0, which sets the
    ''' cursor.
    ''' </summary>
    Public Sub PrepareReport()
        '***********************************************************************
        '* Procedure: PrepareReport
        '* Type: Sub
        '* Input:
        '* Output:
        '* Description: Main procedure to prepare the report data
        '***********************************************************************
        On Error GoTo L1
        Dim strCurrentStatus As String = String.Empty
        ' Re-enables cancel for the collection itself. The flag the click sets is read between
        ' sections, not inside them.
        objProcessingDlg.EnableCancelButton(True)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")
        ' The cursor is Default while sections run. L0 sets the wait cursor when the method
        ' leaves, on either path.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        ' Only the "VMSettings" and "All Settings" tab names collect data, and both do the same.
        ' Any other tab closes the dialog and records status "D" without collecting.
        Dim strOperatingSystem As String = mstrTabName.Trim
        Select Case strOperatingSystem
            Case "VMSettings"

                ' Host mode passes "" with the scheduled VM list, and VM mode passes the single VM
                ' name with Nothing. If neither flag is set, mDicVMState keeps its current
                ' contents.
                If mVariables.IS_RESOURCE_HOST Then
                    Dim strCurrentOSVersion As String

                    ' The Windows version is fetched first because GetVMState takes it as an
                    ' argument. Each section fetches it again for its own namespace choice.
                    strCurrentOSVersion = mfunctions.GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)
                    ' The returned dictionary replaces mDicVMState. Its keys become the VM columns
                    ' and AllSettingTable rows, and several sections test its values against
                    ' "Running". A key equal to the host name is skipped everywhere.
                    mDicVMState = mfunctions.GetVMState(mstrHostName, mstrUserName, mstrPassword, strCurrentOSVersion, "", mstrVMList)


                ElseIf mVariables.IS_RESOURCE_VM Then
                    Dim stroperatingsystemversion As String

                    stroperatingsystemversion = mfunctions.GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)
                    ' VM mode passes the single VM name and no schedule list. The result again
                    ' replaces mDicVMState as a whole.
                    mDicVMState = mfunctions.GetVMState(mstrHostName, mstrUserName, mstrPassword, stroperatingsystemversion, mstrVMName, Nothing)


                End If

                ' mstrReportDBName reaches every section as strBookSQL. It is the .mdb path on the
                ' Access back end and the argument for OpenDBConnectionEx on SQL Server.
                GetVMAllSettingInfo(mstrReportDBName)
            Case "All Settings"

                If mVariables.IS_RESOURCE_HOST Then
                    Dim strCurrentOSVersion As String

                    strCurrentOSVersion = mfunctions.GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)
                    mDicVMState = mfunctions.GetVMState(mstrHostName, mstrUserName, mstrPassword, strCurrentOSVersion, "", mstrVMList)


                ElseIf mVariables.IS_RESOURCE_VM Then
                    Dim stroperatingsystemversion As String

                    stroperatingsystemversion = mfunctions.GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)
                    mDicVMState = mfunctions.GetVMState(mstrHostName, mstrUserName, mstrPassword, stroperatingsystemversion, mstrVMName, Nothing)


                End If


                GetVMAllSettingInfo(mstrReportDBName)
        End Select
        ' The dialog is closed before the status is written, whether the run finished or was
        ' cancelled. GetVMAllSettingInfo returns no result, so a run that ended at its ping or
        ' host check is still counted as complete below.
        objProcessingDlg.CloseDialog()
        ' Status "D" is written only when the run was not cancelled, and "C" otherwise. An error
        ' before this point goes to L1, which logs it and writes no status.
        If Not mblnReportCollectionCanceled Then mblnReportCollectionComplete = True
        strCurrentStatus = "D"
        If Not (mblnReportCollectionComplete) Then strCurrentStatus = "C"
        Dim strCollectionEndTime As String

        ' Day before month, 12-hour clock with an AM/PM designator.
        strCollectionEndTime = Format(DateTime.Now(), "dd MMM, yyyy, hh:mm:ss tt")
        ' The status is keyed by domain, host or VM name, depending on which resource flag is set.
        If mVariables.IS_RESOURCE_DOMAIN Then
            mfunctions.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strCurrentStatus, "VMSettings", TimeStamp, strCollectionEndTime)
        ElseIf mVariables.IS_RESOURCE_HOST Then
            mfunctions.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strCurrentStatus, "VMSettings", TimeStamp, strCollectionEndTime)
        ElseIf mVariables.IS_RESOURCE_VM Then

            mfunctions.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strCurrentStatus, "VMSettings", TimeStamp, strCollectionEndTime)
        End If
' Common exit. It is reached by falling through after the status write and by Resume L0 from the
' error handler.
L0:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Exit Sub
L1:
        ' Resume L0 clears the error state and continues at L0, so the caller of PrepareReport
        ' never sees the failure.
        WriteToLog(Err.Number, Err.Description, CLASS_NAME, "PrepareReport")
        objProcessingDlg.CloseDialog()
        Resume L0
    End Sub
    ''' <summary>
    ''' Only sets the flag. Sections already running finish normally, and the flag is tested between
    ''' sections in GetVMAllSettingInfo.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub
    ''' <summary>
    ''' Checks that the host answers and is a hosting computer system, builds AllSettingTable and
    ''' the per-host database table, and then runs each section. If either check fails, or the scope
    ''' does not connect, nothing is created or collected and no error is recorded here.
    ''' </summary>
    Private Sub GetVMAllSettingInfo(ByVal strdbname As String)

        ' Any exception while the tables are built lands in the Catch below, which logs it and
        ' skips every section.
        Try
            Dim lLngNetStatus As Long = 0
            Dim strSQLColumnNames As String = ""
            Dim strColumnNames As String = ""
            Dim strHostName As String
            Dim strDomainName As String
            Dim strWindowsVersion As String = String.Empty

            ' S No restarts at 1 for each run. Every row inserted by any section takes the next
            ' number, so the rows keep their collection order when sorted.
            sno = 0
            ' This scope serves only as the gate for building the tables. It is not passed to any
            ' section.
            Dim objConnectionScope As ManagementScope = Nothing
            strHostName = mstrHostName
            strDomainName = mstrDomainName

            ' AndAlso skips the WMI host test when the ping fails, so an unreachable host costs
            ' one check only.
            If mfunctions.IsHostPinging(strHostName, lLngNetStatus) AndAlso mfunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True Then
                ' For example, a version string beginning 6.1, such as 6.1.7601, selects
                ' root\virtualization below, while 6.3.9600 or 10.0.17763 selects
                ' root\virtualization\v2.
                strWindowsVersion = mfunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                ' Version prefixes 6.0 and 6.1 (Windows Server 2008 and 2008 R2) use the original
                ' root\virtualization namespace. Every other version uses root\virtualization\v2.
                ' Each section repeats this choice and opens its own scope.
                If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                    objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                Else
                    objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                End If
                ' Credentials are set only when both user and password are given and the target is
                ' not this machine, because WMI rejects explicit credentials on a local
                ' connection. The three operands use And, so all are evaluated and mstrHostName
                ' must not be Nothing.
                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                    objConnectionScope.Options.Username = mstrUserName
                    objConnectionScope.Options.Password = mstrPassword
                End If
                ' If Connect throws, for instance on an unknown namespace or denied access, the
                ' Catch at the end logs it and no table is built.
                objConnectionScope.Connect()
                If objConnectionScope.IsConnected Then
                    ' Must come before the loop below, which adds one row per VM to the table
                    ' created here. Rows.Add with a single value fills the first column, VM Name,
                    ' by position.
                    AddColumnsIntoDataTable()
                    ' Counts the VMs added so far. Before the increment it equals the index of the
                    ' row just added to AllSettingTable.
                    Dim strColumnCount As Integer = 0
                    'Create a column for each VM name and a row for it in the settings table
                    For Each objDictionaryEntry As KeyValuePair(Of String, String) In mDicVMState
                        ' The host's own entry in the state dictionary is skipped here. Columns,
                        ' AllSettingTable rows and mDicSnapshot therefore cover only VMs.
                        If Not String.Equals(objDictionaryEntry.Key, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                            ' Builds the bracketed name list that ends up in Field. The typed
                            ' column list for CREATE TABLE is built separately below.
                            strColumnNames &= "[" + objDictionaryEntry.Key + "],"
                            ' Only VM Name is set here. The other columns stay DBNull until a
                            ' section writes them, and stay DBNull for any section that never
                            ' reaches this VM.
                            AllSettingTable.Rows.Add(objDictionaryEntry.Key)

                            ' Maps the VM name to its row index in AllSettingTable. The index is
                            ' the order of addition, so the first VM is 0 and the second is 1.
                            ' Every section finds a VM's row through this map. Dictionary.Add
                            ' throws on a key that is already present, and the outer Catch then
                            ' logs the error and ends the run.
                            mDicSnapshot.Add(objDictionaryEntry.Key, strColumnCount)
                            ' A BackEndDatabase value of 0 selects the Jet column syntax and any
                            ' other value the SQL Server syntax. The same test later picks the
                            ' create routine and the insert routine, so the three choices always
                            ' agree.
                            If ADConnectionManager.BackEndDatabase = 0 Then
                                ' Every VM column is limited to 255 characters. A longer value,
                                ' such as a long IP list or snapshot name, will not fit in its
                                ' cell.
                                strSQLColumnNames &= "[" + objDictionaryEntry.Key + "] Text(255),"
                            Else
                                ' Bracketed SQL Server identifiers escape "]" by doubling it. A VM
                                ' named a]b becomes [a]]b] nvarchar(255).
                                strSQLColumnNames &= "[" + objDictionaryEntry.Key.Replace("]", "]]") + "] nvarchar(255),"
                            End If
                            ' Raised only inside the non-host branch, so it keeps matching the
                            ' rows actually added.
                            strColumnCount += 1
                        End If
                    Next
                    ' Drops the separator after the last name, so "[web01] Text(255),[db01]
                    ' Text(255)," ends at ")". With no VMs both strings end up empty.
                    strSQLColumnNames = strSQLColumnNames.TrimEnd(",")
                    strColumnNames = strColumnNames.TrimEnd(",")
                    ' Example: VMs web01 and db01 give "[Attributes],[web01],[db01]".
                    Field = "[Attributes]," & strColumnNames
                    'CreateTable in Microsoft Access Reports
                    If ADConnectionManager.BackEndDatabase = 0 Then
                        ' Both create routines also set MainTable, which every section's insert
                        ' targets. They only log a failure, so the sections below still run after
                        ' an unsuccessful create.
                        CreateTableForMDB(strdbname, strSQLColumnNames)
                    Else
                        CreateTableForSql(strdbname, strSQLColumnNames)
                    End If
                    ' Sections run in a fixed order, each on its own connection, and cancellation
                    ' is checked only between them. A cancel click therefore takes effect once the
                    ' current section has finished and written its rows.
                    If Not mblnReportCollectionCanceled Then GetVirtualMachineMemoryStatus(0, strdbname)
                    If Not mblnReportCollectionCanceled Then GetVirtualMAchineProcessor_State(0, strdbname)
                    If Not mblnReportCollectionCanceled Then GetNetworkingStatusReport(0, strdbname)
                    If Not mblnReportCollectionCanceled Then GetReplicationStatusReport(0, strdbname)
                    If Not mblnReportCollectionCanceled Then GetHardDiskReport(0, strdbname)
                    If Not mblnReportCollectionCanceled Then GetIntegrationServicesReport(0, strdbname)
                    If Not mblnReportCollectionCanceled Then GetDVDDriveReport(0, strdbname)
                    If Not mblnReportCollectionCanceled Then GetSnapshotsReport(0, strdbname)


                End If

            End If
        Catch ex As Exception
            ' VB fills the Err object when a Catch block is entered, so Err.Number here belongs to
            ' ex.
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetVMAllSettingInfo")
        End Try

    End Sub
    ''' <summary>
    ''' Column names must match the strings the sections write into AllSettingTable exactly.
    ''' "Current File Size (GB)" has no type argument, and DataColumn then defaults to String like
    ''' the rest.
    ''' </summary>
    Private Sub AddColumnsIntoDataTable()
        ' A failure while adding columns is logged and the method returns normally, so the caller
        ' goes on with whatever columns were added up to that point.
        Try

            ' A new table on every run, so the row indexes in mDicSnapshot refer to rows added
            ' after this point.
            AllSettingTable = New DataTable
            ' This must be the first column, because the caller's Rows.Add(name) fills it by
            ' position.
            AllSettingTable.Columns.Add("VM Name", GetType(String))
            ' Memory columns, written by GetVirtualMachineMemoryStatus with the same values as its
            ' scratch table.
            AllSettingTable.Columns.Add("Startup Memory (MB)", GetType(String))
            AllSettingTable.Columns.Add("Dynamic Memory Enabled", GetType(String))
            AllSettingTable.Columns.Add("Minimum Memory (MB)", GetType(String))
            AllSettingTable.Columns.Add("Maximum Memory (MB)", GetType(String))
            AllSettingTable.Columns.Add("Assigned Memory (MB)", GetType(String))
            AllSettingTable.Columns.Add("Memory Buffer (%)", GetType(String))
            AllSettingTable.Columns.Add("Memory Demand (MB)", GetType(String))
            ' Processor columns, written by GetVirtualMAchineProcessor_State. The two limit and
            ' reserve values arrive as ULong text.
            AllSettingTable.Columns.Add("Number of Processors", GetType(String))
            AllSettingTable.Columns.Add("Role", GetType(String))
            AllSettingTable.Columns.Add("Characteristics", GetType(String))
            AllSettingTable.Columns.Add("Current Clock Speed", GetType(String))
            AllSettingTable.Columns.Add("External Bus Clock Speed", GetType(String))
            AllSettingTable.Columns.Add("Virtual machine limit (Percentage)", GetType(String))
            AllSettingTable.Columns.Add("Virtual machine reserve (Percentage)", GetType(String))
            ' Networking columns, written by GetNetworkingStatusReport and left DBNull for VMs
            ' that are not running.
            AllSettingTable.Columns.Add("Adapter", GetType(String))
            AllSettingTable.Columns.Add("Connection", GetType(String))
            AllSettingTable.Columns.Add("Connection Type", GetType(String))
            AllSettingTable.Columns.Add("IP Addresses", GetType(String))
            ' Replication columns. GetReplicationStatusReport removes all five when it cannot use
            ' the v2 namespace, so code reading AllSettingTable after a run must check that they
            ' exist.
            AllSettingTable.Columns.Add("Replication Type", GetType(String))
            AllSettingTable.Columns.Add("Replication State", GetType(String))
            AllSettingTable.Columns.Add("Replication Health", GetType(String))
            AllSettingTable.Columns.Add("Current Primary Server", GetType(String))
            AllSettingTable.Columns.Add("Current Replica Server", GetType(String))
            ' Hard-disk columns. Each holds a comma-separated list with one entry per disk, in the
            ' order the disk paths were returned. Format, Type and Location are written only by
            ' the hard-disk section.
            AllSettingTable.Columns.Add("Hard Disk Name", GetType(String))
            AllSettingTable.Columns.Add("Format", GetType(String))
            AllSettingTable.Columns.Add("Type", GetType(String))
            AllSettingTable.Columns.Add("Location", GetType(String))
            AllSettingTable.Columns.Add("Parent Path", GetType(String))
            AllSettingTable.Columns.Add("Maximum Disk Size (GB)", GetType(String))
            AllSettingTable.Columns.Add("Current File Size (GB)")
            ' Integration-services columns. VMs that are not running get "" in all five.
            AllSettingTable.Columns.Add("Operating system shutdown", GetType(String))
            AllSettingTable.Columns.Add("Time synchronization", GetType(String))
            AllSettingTable.Columns.Add("Data Exchange", GetType(String))
            AllSettingTable.Columns.Add("Heartbeat", GetType(String))
            AllSettingTable.Columns.Add("Backup (Volume snapshot)", GetType(String))
            ' DVD drive columns, written for every VM regardless of its state.
            AllSettingTable.Columns.Add("Mounted Media", GetType(String))
            AllSettingTable.Columns.Add("Controller", GetType(String))
            AllSettingTable.Columns.Add("DVD Drive Location", GetType(String))
            ' Receives the comma-joined snapshot names from GetSnapshotsReport.
            AllSettingTable.Columns.Add("Snapshots Name", GetType(String))
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "AddColumnsIntoDataTable")
        End Try
    End Sub
    ''' <summary>
    ''' Creates the per-host Access table that every section inserts into. strBookSQL is the .mdb
    ''' file path, used for the existence check, the drop and the Jet connection. Example: host HV01
    ''' with VMs web01 and db01 gives Create Table [HV01-tblAllSettingInfo] ([Attributes]
    ''' Text(255),[S No] Integer,[web01] Text(255),[db01] Text(255)). With no VMs, only Attributes
    ''' and S No are created.
    ''' </summary>
    Private Sub CreateTableForMDB(ByVal strBookSQL As String, ByVal strSQLColumnNames As String)

        ' Declared before Try so the Catch can close a connection that was opened before the
        ' failure.
        Dim objADOConnection As Object = Nothing
        Try

            ' Set before any database work, so later inserts target this name even if the create
            ' below fails.
            MainTable = mstrHostName & "-tblAllSettingInfo"

            ' An existing table with this name is removed first, because CREATE TABLE fails on a
            ' name already present. The name contains "-", so it is always bracketed.
            If IsNameExistsInMDB(strBookSQL, MainTable) Then
                ZapTable(MainTable, strBookSQL)
            End If
            ' CreateTable in Microsoft Access Reports
            objADOConnection = CreateObject("ADODB.Connection")
            ' ADO is reached late-bound through CreateObject. The Jet 4.0 OLE DB provider named
            ' here exists only for 32-bit processes.
            objADOConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strBookSQL)
            ' Creates Attributes, S No and then one 255-character text column per VM.
            objADOConnection.execute("Create Table [" & MainTable & "] ([Attributes] Text(255),[S No] Integer" & If(strSQLColumnNames = "", "", "," & strSQLColumnNames) & ")", , adExecuteNoRecords)
            mGlob.CloseConnection(objADOConnection)
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "CreateTableForMDB")
            mGlob.CloseConnection(objADOConnection)
        End Try
    End Sub

    ''' <summary>
    ''' SQL Server counterpart of CreateTableForMDB. If OpenDBConnectionEx fails, nothing happens:
    ''' MainTable keeps its earlier value and no error is logged. Here S No is the last column,
    ''' while the Access table has it second. The inserts name every column, so the position does
    ''' not affect them. Example: VMs web01 and db01 give Create Table [prefix +
    ''' HV01-tblAllSettingInfo]([Attributes] nvarchar(255),[web01] nvarchar(255),[db01]
    ''' nvarchar(255),[S No] int).
    ''' </summary>
    Private Sub CreateTableForSql(ByVal strBookSQL As String, ByVal strSQLColumnNames As String)
        Dim objDBConnection As Object = Nothing

        Dim strSqlFileName As String = ""
        Try
            If OpenDBConnectionEx(objDBConnection, strBookSQL) Then
                ' SQL Server table names carry the GetSQLTablesName prefix before the host name.
                ' The Access table name in CreateTableForMDB has no prefix.
                MainTable = ADConnectionManager.GetSQLTablesName() & mstrHostName & "-tblAllSettingInfo"
                ' The same string as MainTable. Only this copy goes to the existence check.
                strSqlFileName = ADConnectionManager.GetSQLTablesName() & mstrHostName & "-tblAllSettingInfo"
                'Drop the table if it already exists
                If IsTableExists(objDBConnection, strSqlFileName) Then
                    ' Dropped through ZapTableSQL, which receives the database argument rather
                    ' than the connection already open here.
                    ZapTableSQL(MainTable, strBookSQL)
                End If
                'Create Table in Sql Server
                objDBConnection.Execute("Create Table [" & MainTable & "]([Attributes] nvarchar(255)," & If(strSQLColumnNames = "", "", strSQLColumnNames & ",") & "[S No] int)", , adExecuteNoRecords)

                CloseDBConnectionEx(objDBConnection)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "CreateTableForSql")
            CloseDBConnectionEx(objDBConnection)
        End Try
    End Sub
    ''' <summary>
    ''' Returns False for an empty path without opening anything. Otherwise it opens the Jet file
    ''' and compares TableName with every ADOX table whose Type is "TABLE", which leaves out views
    ''' and system tables.
    ''' </summary>
    Private Function IsNameExistsInMDB(ByVal strDatabasePath As String, ByRef TableName As String) As Boolean

        Dim objCatalog As Object
        Dim objTbl As Object
        Dim cnRequest As Object = Nothing
        Dim blnTableExists As Boolean = False
        ' Len of Nothing is 0 in VB, so a Nothing path also returns False.
        If Len(strDatabasePath) = 0 Then
            Exit Function
        End If
        objCatalog = CreateObject("ADOX.Catalog")
        objTbl = CreateObject("ADOX.Table")
        ' There is no Try in this function. A missing file or a failed open throws to
        ' CreateTableForMDB, whose Catch logs it and skips the create.
        cnRequest = CreateObject("ADODB.Connection")

        'Open our database
        cnRequest.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDatabasePath)
        ' The catalog reads the table list through this open connection.
        objCatalog.ActiveConnection = cnRequest
        'Enumerate all tables
        For Each objTbl In objCatalog.Tables
            'Display only tables
            If objTbl.Type = "TABLE" Then
                ' Plain = follows the file's Option Compare setting, Binary unless changed, which
                ' makes the name match case-sensitive.
                If (objTbl.Name = TableName) Then
                    blnTableExists = True
                End If
            End If

        Next
        objCatalog = Nothing
        objTbl = Nothing
        mGlob.CloseConnection(cnRequest)
        cnRequest = Nothing
        IsNameExistsInMDB = blnTableExists
    End Function
    ''' <summary>
    ''' Reports whether any sys.objects row carries the given name. It uses the caller's open
    ''' connection and leaves it open. A count of 0, or a recordset that did not open, gives False,
    ''' and any positive count gives True.
    ''' </summary>
    Private Function IsTableExists(ByVal conSQLConnection As Object, ByRef TableName As String) As Boolean
        Dim rsTmp As Object = Nothing
        Dim strsql As String
        Dim Result As Boolean = False
        rsTmp = CreateObject("ADODB.Recordset")
        ' sys.objects matches any object type in any schema with this name, not just tables.
        strsql = "Select count(*) as FldCount from sys.objects where name = " & Quotes(TableName)
        ' Execute returns its own recordset, which replaces the one created above.
        rsTmp = conSQLConnection.Execute(strsql)
        ' A nonzero State means the recordset is open. If it is not open, the result stays False.
        If rsTmp.state Then
            If rsTmp("FldCount").Value = 0 Then
                Result = False
            ElseIf rsTmp("FldCount").Value > 0 Then
                Result = True
            End If
        End If
        ' Only the recordset is closed. The connection stays with the caller.
        Call CloseRecordsetEx(rsTmp)

        IsTableExists = Result

    End Function
    ''' <summary>
    ''' Memory section. It builds the scratch table as one Attributes label column plus one String
    ''' column per VM, and fills each VM column by walking a row cursor down the labels. It then
    ''' copies the same values into that VM's AllSettingTable row and writes the scratch table to
    ''' MainTable through FillDataTableinDB. Host failures are recorded with SetErrorInfo by the
    ''' inner Catch, and anything else is only logged by the outer one. The later sections follow
    ''' the same pattern with their own labels and data sources.
    ''' </summary>
    Private Sub GetVirtualMachineMemoryStatus(ByVal IsMDBQuery As Short, ByVal strBookSQL As String)

        Dim intCounter As Integer
        Dim strHostName As String
        Dim strList() As String = Nothing
        Dim strComputer As String = String.Empty
        Dim strStartupMemory As String = String.Empty
        Dim strMaxSize As String = String.Empty
        Dim strCurentSize As String = String.Empty
        Dim strOwner As String = String.Empty
        Dim strVirtualSwitch As String = String.Empty
        Dim intNoofProcesor As Integer = 0
        Dim shortNoOfProcessors As UInt16 = 0
        Dim uintMemoryBuffer As UInt16 = 0
        Dim ullMaxSize As ULong = 0
        Dim ullMinSize As ULong = 0
        Dim uintStartupMemory As ULong = 0
        Dim blnMemoryEnabled As Boolean
        Dim uintMemoryWeight As UInt32 = 0
        Dim uinmemoryBuffer As UInt32 = 0
        Dim strDynamicMemory As String = String.Empty
        Dim strcharackers As String = String.Empty
        Dim strVMMemoryStatus As String = String.Empty
        Dim ullMemBuffer As ULong = 0
        Try
            ' A fresh table never has an Attributes column yet, so the guarded block always runs
            ' and the header label lands in row 0.
            mDTReportData = New DataTable
            If Not mDTReportData.Columns.Contains("Attributes") Then
                mDTReportData.Columns.Add("Attributes")
                mDTReportData.Rows.Add("Memory")
            End If
            ' The inner Try covers all host work. Its Catch records the error against the host,
            ' while the outer Catch only writes to the log.
            Try

                ' Processes queued window messages so the dialog and its cancel button stay
                ' responsive between sections.
                If mDeclarations.GetInputState() <> 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If
                Dim objConnectionScope As ManagementScope = Nothing
                strHostName = mstrHostName
                Dim strDomainName As String = mstrDomainName
                Dim strWindowsVersion As String
                ' The domain name is used here only for display.
                objProcessingDlg.SetReportDescription("Collecting Memory Information for " & Quotes(strHostName) & Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")

                Dim lLngNetStatus As Long = 0
                ' lLngNetStatus receives the ping result code, which the Else branch records if
                ' the host does not answer.
                If mfunctions.IsHostPinging(strHostName, lLngNetStatus) Then
                    ' If the host fails this check, the section ends with nothing written and no
                    ' error recorded.
                    If mfunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                        strWindowsVersion = mfunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                        If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        Else
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        End If
                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then

                            objConnectionScope.Options.Username = mstrUserName
                            objConnectionScope.Options.Password = mstrPassword

                        End If
                        ' A throw from Connect goes to the inner Catch and is recorded against the
                        ' host through SetErrorInfo.
                        objConnectionScope.Connect()
                        If objConnectionScope.IsConnected Then
                            Dim intVMCount As Integer
                            intVMCount = mDicVMState.Count
                            ' The maximum counts every dictionary entry, including the skipped
                            ' host entry. intCounter also rises for every entry, so the bar
                            ' reaches the end.
                            objProcessingDlg.SetMaxProgressBarValue(intVMCount)

                            ' Header plus seven attribute rows, so each VM column is 8 rows long
                            ' in this section.
                            If Not mDicVMState Is Nothing AndAlso mDicVMState.Count > 0 Then
                                mDTReportData.Rows.Add("Startup Memory (MB)")
                                mDTReportData.Rows.Add("Dynamic Memory Enabled")
                                mDTReportData.Rows.Add("Minimum Memory (MB)")
                                mDTReportData.Rows.Add("Maximum Memory (MB)")
                                mDTReportData.Rows.Add("Assigned Memory (MB)")
                                mDTReportData.Rows.Add("Memory Buffer (%)")
                                mDTReportData.Rows.Add("Memory Demand (MB)")

                                For Each objDictionaryEntry As KeyValuePair(Of String, String) In mDicVMState
                                    strComputer = objDictionaryEntry.Key
                                    If Not String.Equals(strComputer, strHostName, StringComparison.InvariantCultureIgnoreCase) Then


                                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "Memory", Quotes(strHostName), vbNewLine, strComputer))
                                        ' Example: with dictionary entries HV01, web01 and db01
                                        ' and HV01 as the host, this passes 1 for web01 and 2 for
                                        ' db01. The host entry raises intCounter without reporting
                                        ' progress.
                                        objProcessingDlg.SetProgress(intCounter, intVMCount)
                                        ' Every VM's walk starts on row 0, the Memory header.
                                        Dim intRowCursor As Int32 = 0
                                        ' Adds this VM's column typed as String, so every value
                                        ' written below is stored as text.
                                        If Not mDTReportData.Columns.Contains(strComputer) Then mDTReportData.Columns.Add(strComputer, GetType(String))
                                        ' strList always holds just this VM's name, which is the
                                        ' form the summary calls expect.
                                        Erase strList
                                        ' A one-element array holding only this VM's name.
                                        strList = {strComputer}

                                        ' Every output is cleared per VM, so a value from the
                                        ' previous VM cannot reach a VM whose call leaves it
                                        ' untouched.
                                        strStartupMemory = ""
                                        strMaxSize = ""
                                        strCurentSize = ""
                                        strOwner = ""
                                        strVirtualSwitch = ""
                                        intNoofProcesor = 0
                                        shortNoOfProcessors = 0
                                        uintMemoryBuffer = 0
                                        ullMaxSize = 0
                                        ullMinSize = 0
                                        uintStartupMemory = 0
                                        blnMemoryEnabled = False
                                        uintMemoryWeight = 0
                                        uinmemoryBuffer = 0
                                        strDynamicMemory = ""
                                        strcharackers = ""
                                        strVMMemoryStatus = ""
                                        ullMemBuffer = 0
                                        mfunctions.GetVMMemoryStatus(strHostName, strComputer, mstrUserName, mstrPassword, strVMMemoryStatus)

                                        VMSummaryInformation.GetMemoryInformation(strList, objConnectionScope, ullMaxSize, ullMinSize, uintStartupMemory, blnMemoryEnabled, uinmemoryBuffer, uintMemoryWeight, strDynamicMemory)

                                        ' Assigned memory and the value used for demand are read
                                        ' only for running VMs. Startup, minimum, maximum, buffer
                                        ' and the dynamic flag come from GetMemoryInformation for
                                        ' every VM.
                                        If objDictionaryEntry.Value = "Running" Then
                                            ' From this call only strCurentSize and strOwner reach
                                            ' the tables, through Assigned Memory and the demand
                                            ' calculation below.
                                            VMSummaryInformation.GetSummaryInformation(strList, objConnectionScope, strStartupMemory, "", strMaxSize, strCurentSize, strOwner, strVirtualSwitch, intNoofProcesor, shortNoOfProcessors, uintMemoryBuffer, strcharackers)

                                        End If
                                        Try


                                            ' Memory demand is the assigned memory times (100
                                            ' minus strOwner), divided by 100. For example, "4096"
                                            ' and "25" give 4096 * 75 / 100 = 3072. The Double
                                            ' result is rounded into a ULong, so 3276.8 becomes
                                            ' 3277. A VM that is not running keeps strCurentSize
                                            ' as "", so CDbl throws, the empty Catch swallows it,
                                            ' and demand stays 0.
                                            ullMemBuffer = (CDbl(strCurentSize) * (100 - CDbl(strOwner))) / 100

                                        Catch ex As Exception

                                        End Try


                                        ' One row cursor walks this VM's column. Each check writes
                                        ' only when the label at the cursor matches, and only then
                                        ' advances. The checks must stay in the same order as the
                                        ' Rows.Add calls above. If one label does not match, the
                                        ' cursor stops moving and every later cell in this column
                                        ' stays empty.
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Memory" Then
                                            ' The header cell gets a single space rather than an
                                            ' empty string.
                                            mDTReportData.Rows(intRowCursor)(strComputer) = " "
                                            intRowCursor += 1
                                        End If


                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Startup Memory (MB)" Then
                                            ' A ULong goes into the String column as text, so 2048
                                            ' is stored as "2048". A VM whose memory call leaves
                                            ' the value untouched shows "0".
                                            mDTReportData.Rows(intRowCursor)(strComputer) = uintStartupMemory
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Dynamic Memory Enabled" Then
                                            ' Stored as "True" or "False".
                                            mDTReportData.Rows(intRowCursor)(strComputer) = blnMemoryEnabled.ToString
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Minimum Memory (MB)" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = ullMinSize
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Maximum Memory (MB)" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = ullMaxSize
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Assigned Memory (MB)" Then
                                            ' For a VM that is not running this is "", while
                                            ' Memory Demand below shows 0.
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strCurentSize
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Memory Buffer (%)" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = uinmemoryBuffer
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Memory Demand (MB)" Then
                                            ' The rounded demand, for example 3072 for 4096 MB
                                            ' assigned with 25 in strOwner.
                                            mDTReportData.Rows(intRowCursor)(strComputer) = ullMemBuffer
                                            intRowCursor += 1
                                        End If

                                        ' Copies the same values into this VM's row of
                                        ' AllSettingTable. The row is found by name through
                                        ' mDicSnapshot.
                                        For Each dicsnapshot As KeyValuePair(Of String, Int32) In mDicSnapshot
                                            ' An ordinal, case-sensitive match. Both maps take
                                            ' their keys from mDicVMState, so the exact name is
                                            ' found.
                                            If String.Equals(dicsnapshot.Key, strComputer) Then
                                                AllSettingTable.Rows(dicsnapshot.Value)("Startup Memory (MB)") = uintStartupMemory
                                                AllSettingTable.Rows(dicsnapshot.Value)("Dynamic Memory Enabled") = blnMemoryEnabled.ToString
                                                AllSettingTable.Rows(dicsnapshot.Value)("Minimum Memory (MB)") = ullMinSize
                                                AllSettingTable.Rows(dicsnapshot.Value)("Maximum Memory (MB)") = ullMaxSize
                                                AllSettingTable.Rows(dicsnapshot.Value)("Assigned Memory (MB)") = strCurentSize
                                                AllSettingTable.Rows(dicsnapshot.Value)("Memory Buffer (%)") = uinmemoryBuffer
                                                AllSettingTable.Rows(dicsnapshot.Value)("Memory Demand (MB)") = ullMemBuffer
                                                Exit For
                                            End If
                                        Next

                                    End If
                                    intCounter += 1

                                Next
                            End If
                            ' Runs only when the scope connected. Otherwise this section adds
                            ' nothing to the database.
                            FillDataTableinDB(mDTReportData, strBookSQL)
                            ' The next section begins with New DataTable, so nothing from this
                            ' section carries over.
                            mDTReportData = Nothing
                        End If

                    End If
                Else
                    ' An unreachable host is recorded with the network status code instead of an
                    ' exception number.
                    mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, CInt(lLngNetStatus), "Unable to Bind to computer", CLASS_NAME, "GetCurrentStatusReport", "Memory", TimeStamp)
                End If
            Catch ex As Exception
                ' The host name is the key here because the failure is not tied to a single VM.
                mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetCurrentStatusReport", "Memory", TimeStamp)
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetMemorySettingsReport")
        End Try
    End Sub
    ''' <summary>
    ''' Processor section, built on the memory section's pattern. Its seven labels are added as soon
    ''' as the scope connects, even if the VM dictionary is empty, and its header cell is "" rather
    ''' than a space. The processor count, limit and reserve come through the scope and are read
    ''' only for running VMs. Role, characteristics and clock speeds come from mfunctions with the
    ''' host and VM names and are read for every VM.
    ''' </summary>
    Private Sub GetVirtualMAchineProcessor_State(ByVal IsMDBQuery As Short, ByVal strBookSQL As String)

        Dim intCounter As Integer
        Dim blnVmEnabled As Boolean
        Dim strHostName As String
        Dim strList() As String = Nothing
        Dim strComputer As String = String.Empty
        Dim strStartupMemory As String = String.Empty
        Dim strMaxSize As String = String.Empty
        Dim strCurentSize As String = String.Empty
        Dim strOwner As String = String.Empty
        Dim strVirtualSwitch As String = String.Empty
        Dim intNoofProcesor As Integer = 0
        Dim shortNoOfProcessors As UInt16 = 0
        Dim intnumberofnumanodes As UInt16 = 0
        Dim shortProcessorEnabled As UInt16 = 0
        Dim uintMemoryBuffer As UInt16 = 0
        Dim swVerion As String = String.Empty
        Dim strcharackers As String = String.Empty
        Dim strComputerRole As String = String.Empty
        Dim strNumberofProcessor As String = String.Empty
        Dim strCharacture As String = String.Empty
        Dim strCurrentClockSpeed As String = String.Empty
        Dim strExternalclockSpeed As String = String.Empty
        Dim ullProcessorlimit As ULong = 0
        Dim ullProcessorreserve As ULong = 0
        Dim uintprocessorWeights As UInt32 = 0
        Dim intcurrentRow As Int32 = 0
        Dim strState As String
        Try
            mDTReportData = New DataTable
            If Not mDTReportData.Columns.Contains("Attributes") Then
                mDTReportData.Columns.Add("Attributes")
                mDTReportData.Rows.Add("Processor")
            End If
            Try

                If mDeclarations.GetInputState() <> 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If
                Dim objConnectionScope As ManagementScope = Nothing
                strHostName = mstrHostName
                Dim strDomainName As String = mstrDomainName
                Dim strWindowsVersion As String
                objProcessingDlg.SetReportDescription("Collecting Processor Information for " & Quotes(strHostName) & Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")

                Dim lLngNetStatus As Long = 0
                If mfunctions.IsHostPinging(strHostName, lLngNetStatus) Then
                    If mfunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                        strWindowsVersion = mfunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                        If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        Else
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        End If


                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then

                            objConnectionScope.Options.Username = mstrUserName
                            objConnectionScope.Options.Password = mstrPassword

                        End If
                        objConnectionScope.Connect()
                        If objConnectionScope.IsConnected Then
                            Dim intVMCount As Integer
                            intVMCount = mDicVMState.Count
                            objProcessingDlg.SetMaxProgressBarValue(intVMCount)

                            ' Header plus seven attribute rows for each VM.
                            mDTReportData.Rows.Add("Number of Processors")
                            mDTReportData.Rows.Add("Role")
                            mDTReportData.Rows.Add("Characteristics")
                            mDTReportData.Rows.Add("Current Clock Speed")
                            mDTReportData.Rows.Add("External Bus Clock Speed")
                            mDTReportData.Rows.Add("Virtual machine limit (Percentage)")
                            mDTReportData.Rows.Add("Virtual machine reserve (Percentage)")

                            If Not mDicVMState Is Nothing AndAlso mDicVMState.Count > 0 Then
                                For Each objDictionaryEntry As KeyValuePair(Of String, String) In mDicVMState
                                    strComputer = objDictionaryEntry.Key
                                    If Not String.Equals(strComputer, strHostName, StringComparison.InvariantCultureIgnoreCase) Then


                                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "Processor", Quotes(strHostName), vbNewLine, strComputer))
                                        objProcessingDlg.SetProgress(intCounter, intVMCount)
                                        ' Every VM column starts at the header row, so all VMs
                                        ' share the same attribute rows.
                                        Dim intRowCursor As Int32 = intcurrentRow
                                        If Not mDTReportData.Columns.Contains(strComputer) Then mDTReportData.Columns.Add(strComputer, GetType(String))
                                        Erase strList
                                        strList = {strComputer}

                                        strStartupMemory = ""
                                        strMaxSize = ""
                                        strCurentSize = ""
                                        strOwner = ""
                                        strVirtualSwitch = ""
                                        intNoofProcesor = 0
                                        shortNoOfProcessors = 0
                                        uintMemoryBuffer = 0
                                        swVerion = ""
                                        strcharackers = ""
                                        intnumberofnumanodes = 0
                                        ullProcessorlimit = 0
                                        ullProcessorreserve = 0
                                        uintprocessorWeights = 0
                                        shortProcessorEnabled = 0
                                        strState = ""


                                        mfunctions.GetVMProcessorStatus(strHostName, strComputer, mstrUserName, mstrPassword, strState)
                                        ' Processor count, limit and reserve come only from
                                        ' running VMs, so stopped VMs show 0. Role,
                                        ' characteristics and clock speeds are read for every VM.
                                        If objDictionaryEntry.Value = "Running" Then
                                            ' Fills shortNoOfProcessors, the value shown in the
                                            ' Number of Processors row.
                                            VMSummaryInformation.GetSummaryInformation(strList, objConnectionScope, strStartupMemory, swVerion, strMaxSize, strCurentSize, strOwner, strVirtualSwitch, intNoofProcesor, shortNoOfProcessors, uintMemoryBuffer, strcharackers)
                                            ' Takes the single name in strList(0) and fills the
                                            ' limit and reserve percentages.
                                            VMSummaryInformation.GetProcessorInformation(strList(0), objConnectionScope, ullProcessorlimit, ullProcessorreserve, uintprocessorWeights, shortProcessorEnabled, blnVmEnabled)
                                        End If


                                        intnumberofnumanodes = mfunctions.GetNumberofNUMAnodes(strHostName, strComputer, mstrUserName, mstrPassword)
                                        ' Fills role, characteristics and both clock speeds
                                        ' through mfunctions, whatever the VM's state, without
                                        ' using the open scope.
                                        mfunctions.GetVMProcessorInfo(strHostName, strComputer, mstrUserName, mstrPassword, strComputerRole, strNumberofProcessor, strCharacture, strCurrentClockSpeed, strExternalclockSpeed)

                                        ' The Processor header row gets an empty string in each VM
                                        ' column.
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Processor" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = ""
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Number of Processors" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = shortNoOfProcessors
                                            intRowCursor += 1
                                        End If
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Number of Processors" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = shortNoOfProcessors
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Role" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strComputerRole
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Characteristics" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strCharacture
                                            intRowCursor += 1
                                        End If
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Current Clock Speed" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strCurrentClockSpeed
                                            intRowCursor += 1
                                        End If
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "External Bus Clock Speed" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strExternalclockSpeed
                                            intRowCursor += 1
                                        End If
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Virtual machine limit (Percentage)" Then
                                            ' ToString gives "0" when the VM was not running,
                                            ' because the reset above left the value at 0.
                                            mDTReportData.Rows(intRowCursor)(strComputer) = ullProcessorlimit.ToString
                                            intRowCursor += 1
                                        End If
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Virtual machine reserve (Percentage)" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = ullProcessorreserve.ToString
                                            intRowCursor += 1
                                        End If

                                        For Each dicsnapshot As KeyValuePair(Of String, Int32) In mDicSnapshot

                                            ' Ordinal match, as in the memory section.
                                            If String.Equals(dicsnapshot.Key, strComputer) Then

                                                AllSettingTable.Rows(dicsnapshot.Value)("Number of Processors") = shortNoOfProcessors
                                                AllSettingTable.Rows(dicsnapshot.Value)("Role") = strComputerRole
                                                AllSettingTable.Rows(dicsnapshot.Value)("Characteristics") = strCharacture
                                                AllSettingTable.Rows(dicsnapshot.Value)("Current Clock Speed") = strCurrentClockSpeed
                                                AllSettingTable.Rows(dicsnapshot.Value)("External Bus Clock Speed") = strExternalclockSpeed
                                                AllSettingTable.Rows(dicsnapshot.Value)("Virtual machine limit (Percentage)") = ullProcessorlimit.ToString
                                                AllSettingTable.Rows(dicsnapshot.Value)("Virtual machine reserve (Percentage)") = ullProcessorreserve.ToString
                                                Exit For
                                            End If
                                        Next

                                    End If
                                    intCounter += 1

                                Next
                            End If
                        End If
                        ' This call sits after the IsConnected block, so it also runs when Connect
                        ' returns without connecting. In that case the table holds only the
                        ' Processor header row, which uses up one S No.
                        FillDataTableinDB(mDTReportData, strBookSQL)
                        mDTReportData = Nothing

                    End If
                Else
                    mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, CInt(lLngNetStatus), "Unable to Bind to computer", CLASS_NAME, "GetProcessorSettingsReport", "VMSettings", TimeStamp)
                End If
            Catch ex As Exception
                mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetProcessorSettingsReport", "VMSettings", TimeStamp)
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetProcessorSettingsReport")
        End Try
    End Sub
    ''' <summary>
    ''' Networking section. ullNetworkFlag records which namespace the scope uses and selects the
    ''' matching set of calls. Adapter, connection, connection type and IP addresses are read only
    ''' for running VMs, inside a per-VM Try, so one VM's failure does not end the section. Rows go
    ''' to the scratch table and to AllSettingTable as in the memory section.
    ''' </summary>
    Private Sub GetNetworkingStatusReport(ByVal IsMDBQuery As Short, ByVal strBookSQL As String)

        Dim intCounter As Integer
        Dim strHostName As String
        Dim strComputer As String = String.Empty
        Dim strNetAdapterName As String = String.Empty
        Dim strConnectionInfo As String = String.Empty
        Dim strConnectionType As String = String.Empty
        Dim strWindowsVersion As String = String.Empty
        Dim ullNetworkFlag As Boolean = False
        Dim strAdapterType As String = String.Empty
        Dim strIP4Address As String = vbNullString
        ' Each VM's walk starts from this row, which stays 0, the Network header.
        Dim intcurrentRow As Integer = 0
        Try
            mDTReportData = New DataTable
            If Not mDTReportData.Columns.Contains("Attributes") Then
                mDTReportData.Columns.Add("Attributes")
                mDTReportData.Rows.Add("Network")
            End If
            Try

                If mDeclarations.GetInputState() <> 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If
                Dim objConnectionScope As ManagementScope = Nothing
                strHostName = mstrHostName
                Dim strDomainName As String = mstrDomainName
                objProcessingDlg.SetReportDescription("Collecting Networking Information for " & Quotes(strHostName) & Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")

                Dim lLngNetStatus As Long = 0
                If mfunctions.IsHostPinging(strHostName, lLngNetStatus) Then
                    If mfunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                        strWindowsVersion = mfunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                        If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization")

                            ' The flag is set in the same branch as the namespace, so the calls
                            ' chosen below always match the scope.
                            ullNetworkFlag = False


                        Else
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                            ullNetworkFlag = True
                        End If
                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                            objConnectionScope.Options.Username = mstrUserName
                            objConnectionScope.Options.Password = mstrPassword
                        End If
                        objConnectionScope.Connect()
                        If objConnectionScope.IsConnected Then
                            Dim intVMCount As Integer
                            intVMCount = mDicVMState.Count
                            objProcessingDlg.SetMaxProgressBarValue(intVMCount)


                            If Not mDicVMState Is Nothing AndAlso mDicVMState.Count > 0 Then
                                ' Header plus four attribute rows for each VM.
                                mDTReportData.Rows.Add("Adapter")
                                mDTReportData.Rows.Add("Connection")
                                mDTReportData.Rows.Add("Connection Type")
                                mDTReportData.Rows.Add("IP Addresses")

                                For Each objDictionaryEntry As KeyValuePair(Of String, String) In mDicVMState

                                    strComputer = objDictionaryEntry.Key
                                    If Not String.Equals(strComputer, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "Networking", Quotes(strHostName), vbNewLine, strComputer))
                                        objProcessingDlg.SetProgress(intCounter, intVMCount)

                                        Dim intRowCursor As Int32 = intcurrentRow

                                        If Not mDTReportData.Columns.Contains(strComputer) Then mDTReportData.Columns.Add(strComputer, GetType(String))
                                        ' Cleared for each VM, so a stopped VM, or one whose query
                                        ' fails early, does not inherit the previous VM's values.
                                        strNetAdapterName = ""
                                        strConnectionInfo = ""
                                        strConnectionType = ""
                                        strIP4Address = ""
                                        ' strAdapterType is reset as well, because it is filled by
                                        ' GetVirtualSwitch on the v2 path and by a separate call
                                        ' on the older path.
                                        strAdapterType = ""
                                        ' Network details are read only for running VMs. Others
                                        ' show empty cells. A failure is recorded against the VM
                                        ' name, and the row is still written with whatever was
                                        ' gathered.
                                        If objDictionaryEntry.Value = "Running" Then
                                            Try
                                                ' True selects the v2 calls. There the connection
                                                ' type comes from GetVirtualSwitch, and on older
                                                ' hosts it is queried separately from the connection
                                                ' name. The "Connection Type" row is filled from
                                                ' strAdapterType in both cases.
                                                If (ullNetworkFlag = True) Then
                                                    VMSummaryInformation.GetAdapterInformation(strComputer, objConnectionScope, strNetAdapterName)
                                                    VMSummaryInformation.GetVirtualSwitch(strComputer, objConnectionScope, strConnectionInfo, strAdapterType, strConnectionType)
                                                    ' The IP list comes through mfunctions with the host
                                                    ' name and credentials, not through the scope.
                                                    strIP4Address = mfunctions.GetVMIPAddress(strComputer, strHostName, mstrUserName, mstrPassword)
                                                Else
                                                    ' The adapter call is the same on both paths. Only
                                                    ' the switch lookup and the connection-type source
                                                    ' differ.
                                                    VMSummaryInformation.GetAdapterInformation(strComputer, objConnectionScope, strNetAdapterName)
                                                    VMSummaryInformation.GetVirtualSwitchForV(strComputer, objConnectionScope, strConnectionInfo, strConnectionType)
                                                    strIP4Address = mfunctions.GetVMIPAddress(strComputer, strHostName, mstrUserName, mstrPassword)
                                                    strAdapterType = mfunctions.GetVirtualSwitchType(strComputer, strHostName, mstrUserName, mstrPassword, strConnectionInfo)
                                                End If
                                            Catch ex As Exception
                                                mfunctions.SetErrorInfo(strBookSQL, strComputer, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetNetworkingStatusReport", "Networking", TimeStamp)

                                            End Try

                                        End If
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Network" Then
                                            ' The header cell is set to "", as in the processor
                                            ' section.
                                            mDTReportData.Rows(intRowCursor)(strComputer) = ""
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Adapter" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strNetAdapterName
                                            intRowCursor += 1
                                        End If


                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Connection" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strConnectionInfo
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Connection Type" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strAdapterType
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "IP Addresses" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strIP4Address
                                            intRowCursor += 1
                                        End If

                                        For Each dicSnapshot As KeyValuePair(Of String, Int32) In mDicSnapshot
                                            ' Unlike the memory section, this match ignores case.
                                            If String.Equals(dicSnapshot.Key, strComputer, StringComparison.InvariantCultureIgnoreCase) Then
                                                AllSettingTable.Rows(dicSnapshot.Value)("Adapter") = strNetAdapterName
                                                AllSettingTable.Rows(dicSnapshot.Value)("Connection") = strConnectionInfo
                                                AllSettingTable.Rows(dicSnapshot.Value)("Connection Type") = strAdapterType
                                                AllSettingTable.Rows(dicSnapshot.Value)("IP Addresses") = strIP4Address
                                                Exit For
                                            End If
                                        Next


                                    End If
                                    intCounter += 1
                                Next

                            End If

                            FillDataTableinDB(mDTReportData, strBookSQL)
                            mDTReportData = Nothing
                        End If


                    End If
                Else
                    mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, CInt(lLngNetStatus), "Unable to Bind to computer", CLASS_NAME, "GetNetworkingSettingsReport", "VMSettings", TimeStamp)
                End If

            Catch ex As Exception
                mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetNetworkingSettingsReport", "VMSettings", TimeStamp)
            End Try

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetNetworkingSettingsReport")
        End Try

    End Sub
    ''' <summary>
    ''' Replication section. It always connects to the v2 namespace, and a failed connection takes
    ''' the five replication columns out of AllSettingTable and writes no scratch table. When the
    ''' scope does connect, it serves only as that gate, because the values come from mfunctions
    ''' with the host and VM names. Values are read for every VM, whatever its state.
    ''' </summary>
    Private Sub GetReplicationStatusReport(ByVal IsMDBQuery As Short, ByVal strBookSQL As String)

        Dim intCounter As Integer
        Dim strHostName As String = String.Empty
        Dim strComputer As String = String.Empty
        Dim strreplicationHealth As String = String.Empty
        Dim strstatus As String = String.Empty
        Dim strreplicationKey As String = String.Empty
        Dim strreplicationType As String = String.Empty
        Dim strPrimaryServer As String = String.Empty
        Dim strReplicaServer As String = String.Empty
        Dim intcurrentRow As Integer = 0
        Try
            mDTReportData = New DataTable
            If Not mDTReportData.Columns.Contains("Attributes") Then
                mDTReportData.Columns.Add("Attributes")
                mDTReportData.Rows.Add("Replication")
            End If
            Try

                If mDeclarations.GetInputState() <> 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If
                Dim objConnectionScope As ManagementScope = Nothing
                strHostName = mstrHostName
                Dim strDomainName As String = mstrDomainName
                objProcessingDlg.SetReportDescription("Collecting Replication Information for " & Quotes(strHostName) & Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")

                Dim lLngNetStatus As Long = 0
                If mfunctions.IsHostPinging(strHostName, lLngNetStatus) Then
                    If mfunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                        ' Replication is always read from the v2 namespace, whatever the Windows
                        ' version. On hosts where that namespace cannot be reached, no replication
                        ' rows reach the database.
                        objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                            objConnectionScope.Options.Username = mstrUserName
                            objConnectionScope.Options.Password = mstrPassword

                        End If
                        Try
                            objConnectionScope.Connect()
                        Catch ex As Exception
                            ' Connect throws when the host has no root\virtualization\v2
                            ' namespace. The five replication columns are then dropped from
                            ' AllSettingTable so they never appear empty. The Contains guards let
                            ' the Else branch below run the same removals without failing on
                            ' columns already gone.
                            If AllSettingTable.Columns.Contains("Replication Type") Then
                                AllSettingTable.Columns.Remove("Replication Type")
                            End If
                            If AllSettingTable.Columns.Contains("Replication State") Then
                                AllSettingTable.Columns.Remove("Replication State")
                            End If
                            If AllSettingTable.Columns.Contains("Replication Health") Then
                                AllSettingTable.Columns.Remove("Replication Health")
                            End If
                            If AllSettingTable.Columns.Contains("Current Primary Server") Then
                                AllSettingTable.Columns.Remove("Current Primary Server")
                            End If
                            If AllSettingTable.Columns.Contains("Current Replica Server") Then
                                AllSettingTable.Columns.Remove("Current Replica Server")
                            End If
                        End Try
                        If objConnectionScope.IsConnected Then
                            Dim intVMCount As Integer
                            intVMCount = mDicVMState.Count
                            objProcessingDlg.SetMaxProgressBarValue(intVMCount)


                            If Not mDicVMState Is Nothing AndAlso mDicVMState.Count > 0 Then
                                ' Header plus five attribute rows for each VM.
                                mDTReportData.Rows.Add("Replication Type")
                                mDTReportData.Rows.Add("Replication State")
                                mDTReportData.Rows.Add("Replication Health")
                                mDTReportData.Rows.Add("Current Primary Server")
                                mDTReportData.Rows.Add("Current Replica Server")
                                For Each objDictionaryEntry As KeyValuePair(Of String, String) In mDicVMState

                                    strComputer = objDictionaryEntry.Key
                                    If Not String.Equals(strComputer, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "Replication", Quotes(strHostName), vbNewLine, strComputer))
                                        objProcessingDlg.SetProgress(intCounter, intVMCount)
                                        Dim intRowCursor As Int32 = intcurrentRow

                                        If Not mDTReportData.Columns.Contains(strComputer) Then mDTReportData.Columns.Add(strComputer, GetType(String))
                                        ' All six outputs are cleared, so a VM whose lookup fails
                                        ' shows empty cells rather than the previous VM's values.
                                        strreplicationHealth = String.Empty
                                        strstatus = String.Empty
                                        strreplicationKey = String.Empty
                                        strreplicationType = String.Empty
                                        strPrimaryServer = String.Empty
                                        strReplicaServer = String.Empty
                                        ' Replication values are read for every VM regardless of
                                        ' state. A failure is logged with the VM name and leaves
                                        ' its cells empty.
                                        Try
                                            ' Fills state, health and type through mfunctions.
                                            ' This call does not use the open scope.
                                            mfunctions.GetReplicationInfo(strHostName, strComputer, mstrUserName, mstrPassword, strstatus, strreplicationHealth, strreplicationType, strreplicationKey)
                                            ' Fills the current primary and replica server names
                                            ' for the VM.
                                            mfunctions.GetReplicationSettings(strHostName, strComputer, mstrUserName, mstrPassword, strPrimaryServer, strReplicaServer)

                                        Catch ex As Exception
                                            ' Only logged, not recorded through SetErrorInfo. The
                                            ' loop goes on to the next VM with empty values for
                                            ' this one.
                                            WriteToLog(Err.Number, ex.Message & " Collecting data for " & strComputer, CLASS_NAME, "GetReplicationStatusReport")
                                        End Try


                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Replication" Then
                                            ' The header cell is a single space.
                                            mDTReportData.Rows(intRowCursor)(strComputer) = " "
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Replication Type" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strreplicationType
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Replication State" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strstatus
                                            intRowCursor += 1
                                        End If
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Replication Health" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strreplicationHealth
                                            intRowCursor += 1
                                        End If
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Current Primary Server" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strPrimaryServer
                                            intRowCursor += 1
                                        End If
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Current Replica Server" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strReplicaServer
                                            intRowCursor += 1
                                        End If


                                        For Each dicSnapshot As KeyValuePair(Of String, Int32) In mDicSnapshot
                                            ' A case-insensitive match, as in the networking
                                            ' section.
                                            If String.Equals(dicSnapshot.Key, strComputer, StringComparison.InvariantCultureIgnoreCase) Then
                                                AllSettingTable.Rows(dicSnapshot.Value)("Replication Type") = strreplicationType
                                                AllSettingTable.Rows(dicSnapshot.Value)("Replication State") = strstatus
                                                AllSettingTable.Rows(dicSnapshot.Value)("Replication Health") = strreplicationHealth
                                                AllSettingTable.Rows(dicSnapshot.Value)("Current Primary Server") = strPrimaryServer
                                                AllSettingTable.Rows(dicSnapshot.Value)("Current Replica Server") = strReplicaServer
                                                Exit For
                                            End If
                                        Next


                                    End If
                                    intCounter += 1
                                Next

                            End If
                            ' Writes the replication rows. This is the only path on which they
                            ' reach the database.
                            FillDataTableinDB(mDTReportData, strBookSQL)
                            ' The Else below handles a scope that reports not connected without
                            ' throwing, and drops the same columns.
                            mDTReportData = Nothing
                        Else
                            If AllSettingTable.Columns.Contains("Replication Type") Then
                                AllSettingTable.Columns.Remove("Replication Type")
                            End If
                            If AllSettingTable.Columns.Contains("Replication State") Then
                                AllSettingTable.Columns.Remove("Replication State")
                            End If
                            If AllSettingTable.Columns.Contains("Replication Health") Then
                                AllSettingTable.Columns.Remove("Replication Health")
                            End If
                            If AllSettingTable.Columns.Contains("Current Primary Server") Then
                                AllSettingTable.Columns.Remove("Current Primary Server")
                            End If
                            If AllSettingTable.Columns.Contains("Current Replica Server") Then
                                AllSettingTable.Columns.Remove("Current Replica Server")
                            End If
                        End If


                    End If
                Else
                    mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, CInt(lLngNetStatus), "Unable to Bind to computer", CLASS_NAME, "GetReplicationSettingsReport", "VMSettings", TimeStamp)
                End If

            Catch ex As Exception
                mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetReplicationSettingsReport", "VMSettings", TimeStamp)
            End Try

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetReplicationSettingsReport")
        End Try

    End Sub
    ''' <summary>
    ''' Hard-disk section. blnVhdxVersion follows the namespace choice and selects the v2 calls or
    ''' the ForV calls. Each disk of a VM takes one block of seven labelled rows in the scratch
    ''' table, which grows as needed. AllSettingTable gets one comma-separated list per column
    ''' covering all of the VM's disks. A per-VM Try lets the section continue past one VM's
    ''' failure.
    ''' </summary>
    Private Sub GetHardDiskReport(ByVal IsMDBQuery As Short, ByVal strBookSQL As String)

        Dim intCounter As Integer
        Dim strHostName As String = ""
        Dim strComputer As String = String.Empty
        Dim strArraydriver As List(Of String) = Nothing
        Dim strDiskName As String = String.Empty
        Dim strDiskType As String = String.Empty
        Dim strDiskFormat As String = String.Empty
        Dim strDiskLocation As String = String.Empty
        Dim lngMaximumDisk As Long = 0
        Dim strDiskParent As String = String.Empty
        Dim strWindowsVersion As String = String.Empty
        Dim blnVhdxVersion As Boolean = False
        Dim lngCurrentFilesize As Long = 0
        Dim intcurrentRow As Integer = 0

        Try
            mDTReportData = New DataTable
            If Not mDTReportData.Columns.Contains("Attributes") Then
                mDTReportData.Columns.Add("Attributes")
                mDTReportData.Rows.Add("Hard Disk")
            End If
            Try
                If mDeclarations.GetInputState() <> 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If
                Dim objConnectionScope As ManagementScope = Nothing
                strHostName = mstrHostName
                Dim strDomainName As String = mstrDomainName
                objProcessingDlg.SetReportDescription("Collecting HardDisk Information for " & Quotes(strHostName) & Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")

                Dim lLngNetStatus As Long = 0
                If mfunctions.IsHostPinging(strHostName, lLngNetStatus) Then
                    If mfunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                        strWindowsVersion = mfunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                        If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                            ' Set together with the namespace, so the disk calls below always
                            ' match the scope.
                            blnVhdxVersion = False
                        Else
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                            blnVhdxVersion = True
                        End If
                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                            objConnectionScope.Options.Username = mstrUserName
                            objConnectionScope.Options.Password = mstrPassword
                        End If
                        objConnectionScope.Connect()
                        If objConnectionScope.IsConnected Then
                            Dim intVMCount As Integer
                            intVMCount = mDicVMState.Count
                            objProcessingDlg.SetMaxProgressBarValue(intVMCount)


                            If Not mDicVMState Is Nothing AndAlso mDicVMState.Count > 0 Then
                                ' Header plus seven rows for the first disk. More disks extend the
                                ' table, as shown below.
                                mDTReportData.Rows.Add("Hard Disk Name")
                                mDTReportData.Rows.Add("Format")
                                mDTReportData.Rows.Add("Type")
                                mDTReportData.Rows.Add("Location")
                                mDTReportData.Rows.Add("Parent Path")
                                mDTReportData.Rows.Add("Maximum Disk Size (GB)")
                                mDTReportData.Rows.Add("Current File Size (GB)")
                                For Each objDictionaryEntry As KeyValuePair(Of String, String) In mDicVMState
                                    Try
                                        strComputer = objDictionaryEntry.Key


                                        If Not String.Equals(strComputer, strHostName, StringComparison.InvariantCultureIgnoreCase) Then
                                            objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "HardDisk", Quotes(strHostName), vbNewLine, strComputer))
                                            objProcessingDlg.SetProgress(intCounter, intVMCount)
                                            ' Every VM's walk starts on row 0, the Hard Disk
                                            ' header.
                                            Dim intRowCursor As Int32 = intcurrentRow


                                            If Not mDTReportData.Columns.Contains(strComputer) Then mDTReportData.Columns.Add(strComputer, GetType(String))
                                            ' Cleared so a path lookup that leaves the list unset
                                            ' cannot replay the previous VM's disks.
                                            strArraydriver = Nothing
                                            strDiskName = String.Empty
                                            strDiskType = String.Empty
                                            strDiskFormat = String.Empty
                                            strDiskLocation = String.Empty
                                            lngMaximumDisk = 0
                                            strDiskParent = String.Empty
                                            lngCurrentFilesize = 0
                                            ' Declared inside the loop with initial values, so
                                            ' each VM starts with empty comma lists.
                                            Dim strHardDiskName As String = String.Empty
                                            Dim strHardDiskType As String = String.Empty
                                            Dim strDriveFormat As String = String.Empty
                                            Dim strHardDiskLocation As String = String.Empty
                                            Dim strHardDiskMaximumSize As String = String.Empty
                                            Dim strHardDiskParent As String = String.Empty
                                            Dim strHardDiskcurrentSize As String = String.Empty

                                            ' True means the host uses the v2 namespace. Disk
                                            ' paths and settings then come from the v2 calls, and
                                            ' from the ...ForV calls otherwise.
                                            If blnVhdxVersion Then


                                                ' Fills the list of disk paths for the VM. An empty
                                                ' list makes the For Each below run zero times. The
                                                ' VM's column then gets no cells, not even the
                                                ' header space, and each disk column of its
                                                ' AllSettingTable row gets "".
                                                VMSummaryInformation.GetvirtualHardDiskPath(strComputer, objConnectionScope, strArraydriver)
                                                ' If the path list comes back Nothing, the For Each
                                                ' throws. The per-VM Catch below logs it and moves
                                                ' to the next VM, and that VM gets no disk cells.
                                                For Each loopstring As String In strArraydriver
                                                    ' A VM with more than one disk needs a fresh block
                                                    ' of seven attribute rows for each extra disk,
                                                    ' appended once the cursor reaches the end of the
                                                    ' table. Example: the first disk fills rows 1 to 7,
                                                    ' leaving the cursor at 8 with 8 rows. The second
                                                    ' disk appends rows 8 to 14, and a third disk
                                                    ' appends rows 15 to 21. Blocks already appended are
                                                    ' reused by later VMs.
                                                    If strArraydriver.Count > 1 AndAlso intRowCursor >= mDTReportData.Rows.Count Then
                                                        mDTReportData.Rows.Add("Hard Disk Name")
                                                        mDTReportData.Rows.Add("Format")
                                                        mDTReportData.Rows.Add("Type")
                                                        mDTReportData.Rows.Add("Location")
                                                        mDTReportData.Rows.Add("Parent Path")
                                                        mDTReportData.Rows.Add("Maximum Disk Size (GB)")
                                                        mDTReportData.Rows.Add("Current File Size (GB)")
                                                    End If
                                                    ' If an earlier VM had more disks, the extra blocks
                                                    ' stay DBNull in this VM's column, and the insert
                                                    ' stores them as "".
                                                    VMSummaryInformation.GetVirtualHardDiskSettings(strComputer, objConnectionScope, loopstring, strDiskName, strDiskFormat, strDiskType, strDiskLocation, lngMaximumDisk, strDiskParent, lngCurrentFilesize)

                                                    ' Example: disks a.vhdx and b.vhdx build
                                                    ' "a.vhdx,b.vhdx,", which is trimmed later to
                                                    ' "a.vhdx,b.vhdx".
                                                    strHardDiskName &= strDiskName & ","
                                                    strDriveFormat &= strDiskFormat & ","
                                                    strHardDiskType &= strDiskType & ","
                                                    strHardDiskLocation &= strDiskLocation & ","
                                                    strHardDiskParent &= strDiskParent & ","
                                                    ' Byte counts are turned into GB by dividing by
                                                    ' 1073741824, and "/" yields a Double. 42949672960
                                                    ' bytes gives 40 and 1610612736 gives 1.5. 1024 *
                                                    ' 1024 * 1024 still fits in Integer, but another
                                                    ' factor of 1024 would overflow.
                                                    strHardDiskMaximumSize &= CStr(lngMaximumDisk / (1024 * 1024 * 1024)) & ","
                                                    strHardDiskcurrentSize &= CStr(lngCurrentFilesize / (1024 * 1024 * 1024)) & ","
                                                    ' Matches only for the first disk, while the cursor
                                                    ' is still on row 0. Later disks start directly on a
                                                    ' Hard Disk Name row.
                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Hard Disk" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = " "
                                                        intRowCursor += 1
                                                    End If
                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Hard Disk Name" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = strDiskName
                                                        intRowCursor += 1
                                                    End If


                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Format" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = strDiskFormat
                                                        intRowCursor += 1
                                                    End If

                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Type" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = strDiskType
                                                        intRowCursor += 1
                                                    End If

                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Location" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = strDiskLocation
                                                        intRowCursor += 1
                                                    End If


                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Parent Path" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = strDiskParent
                                                        intRowCursor += 1
                                                    End If

                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Maximum Disk Size (GB)" Then
                                                        ' The Double quotient goes straight into the scratch
                                                        ' cell and the String column converts it to text.
                                                        ' AllSettingTable gets the CStr form collected
                                                        ' above.
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = lngMaximumDisk / (1024 * 1024 * 1024)
                                                        intRowCursor += 1
                                                    End If


                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Current File Size (GB)" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = lngCurrentFilesize / (1024 * 1024 * 1024)
                                                        intRowCursor += 1
                                                    End If
                                                Next
                                            Else
                                                ' Path lookup for the original namespace. The loop
                                                ' below matches the v2 loop except for the settings
                                                ' call.
                                                VMSummaryInformation.GetVirtualHardDiskPathforV(strComputer, objConnectionScope, strArraydriver)
                                                For Each virtualdrive As String In strArraydriver
                                                    If strArraydriver.Count > 1 AndAlso intRowCursor >= mDTReportData.Rows.Count Then
                                                        mDTReportData.Rows.Add("Hard Disk Name")
                                                        mDTReportData.Rows.Add("Format")
                                                        mDTReportData.Rows.Add("Type")
                                                        mDTReportData.Rows.Add("Location")
                                                        mDTReportData.Rows.Add("Parent Path")
                                                        mDTReportData.Rows.Add("Maximum Disk Size (GB)")
                                                        mDTReportData.Rows.Add("Current File Size (GB)")
                                                    End If
                                                    VMSummaryInformation.GetVirtualHardDiskInfoForV(strComputer, objConnectionScope, virtualdrive, strDiskName, strDiskFormat, strDiskType, strDiskLocation, lngMaximumDisk, strDiskParent, lngCurrentFilesize)

                                                    strHardDiskName &= strDiskName & ","
                                                    strDriveFormat &= strDiskFormat & ","
                                                    strHardDiskType &= strDiskType & ","
                                                    strHardDiskLocation &= strDiskLocation & ","
                                                    strHardDiskParent &= strDiskParent & ","
                                                    strHardDiskMaximumSize &= CStr(lngMaximumDisk / (1024 * 1024 * 1024)) & ","
                                                    strHardDiskcurrentSize &= CStr(lngCurrentFilesize / (1024 * 1024 * 1024)) & ","
                                                    ' As in the v2 loop, only the first disk writes the
                                                    ' header space.
                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Hard Disk" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = " "
                                                        intRowCursor += 1
                                                    End If
                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Hard Disk Name" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = strDiskName
                                                        intRowCursor += 1
                                                    End If


                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Format" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = strDiskFormat
                                                        intRowCursor += 1
                                                    End If

                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Type" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = strDiskType
                                                        intRowCursor += 1
                                                    End If

                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Location" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = strDiskLocation
                                                        intRowCursor += 1
                                                    End If


                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Parent Path" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = strDiskParent
                                                        intRowCursor += 1
                                                    End If

                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Maximum Disk Size (GB)" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = lngMaximumDisk / (1024 * 1024 * 1024)
                                                        intRowCursor += 1
                                                    End If


                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Current File Size (GB)" Then
                                                        mDTReportData.Rows(intRowCursor)(strComputer) = lngCurrentFilesize / (1024 * 1024 * 1024)
                                                        intRowCursor += 1
                                                    End If
                                                Next

                                            End If


                                            ' Ordinal match.
                                            For Each dicSnapshot As KeyValuePair(Of String, Int32) In mDicSnapshot
                                                If String.Equals(dicSnapshot.Key, strComputer) Then
                                                    ' Each column holds one comma-separated entry per
                                                    ' disk, in disk order. TrimEnd strips every trailing
                                                    ' comma, so empty values at the end vanish. Two
                                                    ' disks without parents give ",," and are stored as
                                                    ' "".
                                                    AllSettingTable.Rows(dicSnapshot.Value)("Hard Disk Name") = strHardDiskName.TrimEnd(",")
                                                    AllSettingTable.Rows(dicSnapshot.Value)("Format") = strDriveFormat.TrimEnd(",")
                                                    AllSettingTable.Rows(dicSnapshot.Value)("Type") = strHardDiskType.TrimEnd(",")
                                                    AllSettingTable.Rows(dicSnapshot.Value)("Location") = strHardDiskLocation.TrimEnd(",")
                                                    AllSettingTable.Rows(dicSnapshot.Value)("Parent Path") = strHardDiskParent.TrimEnd(",")
                                                    AllSettingTable.Rows(dicSnapshot.Value)("Maximum Disk Size (GB)") = strHardDiskMaximumSize.TrimEnd(",")
                                                    AllSettingTable.Rows(dicSnapshot.Value)("Current File Size (GB)") = strHardDiskcurrentSize.TrimEnd(",")
                                                    Exit For
                                                End If
                                            Next

                                        End If

                                    Catch ex As Exception
                                        ' A failure is logged for one VM only. intCounter is
                                        ' advanced outside this Try, so progress keeps moving.
                                        WriteToLog(Err.Number, Err.Description, CLASS_NAME, "GetHardDiskReport")
                                    End Try
                                    intCounter += 1
                                Next


                            End If
                            FillDataTableinDB(mDTReportData, strBookSQL)
                            mDTReportData = Nothing

                        End If

                    End If
                Else
                    mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, CInt(lLngNetStatus), "Unable to Bind to computer", CLASS_NAME, "GetHardDiskSettingsReport", "VMSettings", TimeStamp)
                End If
            Catch ex As Exception
                mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetHardDiskSettingsReport", "VMSettings", TimeStamp)
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetHardDiskSettingsReport")
        End Try
    End Sub
    ''' <summary>
    ''' Integration-services section. The five states are read through mfunctions with the host and
    ''' VM names, and only for running VMs, so the scope opened here acts only as a gate. Labels,
    ''' header space and the AllSettingTable copy follow the memory section's pattern.
    ''' </summary>
    Private Sub GetIntegrationServicesReport(ByVal IsMDBQuery As Short, ByVal strBookSQL As String)

        Dim intCounter As Integer
        ' Declared at method level because the final SetProgress after the inner Try reads it. It
        ' stays 0 when the section never reaches the VM loop.
        Dim intVMCount As Integer
        Dim strHostName As String = String.Empty
        Dim strComputer As String = String.Empty
        Dim strOperatingSystemsDown As String = String.Empty
        Dim strtimesynchronization As String = String.Empty
        Dim strDataexchange As String = String.Empty
        Dim strHeartBeat As String = String.Empty
        Dim strVolume As String = String.Empty
        Dim intcurrentRow As Integer = 0
        Try
            mDTReportData = New DataTable
            If Not mDTReportData.Columns.Contains("Attributes") Then
                mDTReportData.Columns.Add("Attributes")
                mDTReportData.Rows.Add("Integration Services")
            End If
            Try

                If mDeclarations.GetInputState() <> 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If
                Dim objConnectionScope As ManagementScope = Nothing
                strHostName = mstrHostName
                Dim strDomainName As String = mstrDomainName
                Dim strWindowsVersion As String
                objProcessingDlg.SetReportDescription("Collecting Integration Services Information for " & Quotes(strHostName) & Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")

                Dim lLngNetStatus As Long = 0
                If mfunctions.IsHostPinging(strHostName, lLngNetStatus) Then
                    If mfunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                        strWindowsVersion = mfunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                        If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        Else
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        End If
                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then


                            objConnectionScope.Options.Username = mstrUserName
                            objConnectionScope.Options.Password = mstrPassword
                        End If
                        objConnectionScope.Connect()

                        If objConnectionScope.IsConnected Then
                            intVMCount = mDicVMState.Count
                            objProcessingDlg.SetMaxProgressBarValue(intVMCount)


                            If Not mDicVMState Is Nothing AndAlso mDicVMState.Count > 0 Then
                                ' Header plus five attribute rows for each VM.
                                mDTReportData.Rows.Add("Operating system shutdown")
                                mDTReportData.Rows.Add("Time synchronization")
                                mDTReportData.Rows.Add("Data Exchange")
                                mDTReportData.Rows.Add("Heartbeat")
                                mDTReportData.Rows.Add("Backup (Volume snapshot)")
                                For Each objDictionaryEntry As KeyValuePair(Of String, String) In mDicVMState
                                    strComputer = objDictionaryEntry.Key

                                    If Not String.Equals(strComputer, strHostName, StringComparison.InvariantCultureIgnoreCase) Then


                                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "Integration Services", Quotes(strHostName), vbNewLine, strComputer))
                                        objProcessingDlg.SetProgress(intCounter, intVMCount)
                                        Dim intRowCursor As Int32 = intcurrentRow


                                        If Not mDTReportData.Columns.Contains(strComputer) Then mDTReportData.Columns.Add(strComputer, GetType(String))
                                        strOperatingSystemsDown = ""
                                        strtimesynchronization = ""
                                        strDataexchange = ""
                                        strHeartBeat = ""
                                        strVolume = ""


                                        ' Integration-service states are read only for running
                                        ' VMs. Stopped VMs get "" in all five rows.
                                        If objDictionaryEntry.Value = "Running" Then

                                            ' Fills the five strings in the same order as the
                                            ' labels.
                                            mfunctions.GetVMIntegerationServices(strHostName, strComputer, mstrUserName, mstrPassword, strOperatingSystemsDown, strtimesynchronization, strDataexchange, strHeartBeat, strVolume)

                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Integration Services" Then
                                            ' The header cell is a single space.
                                            mDTReportData.Rows(intRowCursor)(strComputer) = " "
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Operating system shutdown" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strOperatingSystemsDown
                                            intRowCursor += 1
                                        End If
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Time synchronization" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strtimesynchronization
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Data Exchange" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strDataexchange
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Heartbeat" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strHeartBeat
                                            intRowCursor += 1
                                        End If


                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Backup (Volume snapshot)" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strVolume
                                            intRowCursor += 1
                                        End If

                                        For Each dicSnapshot As KeyValuePair(Of String, Int32) In mDicSnapshot
                                            ' Ordinal match.
                                            If String.Equals(dicSnapshot.Key, strComputer) Then
                                                AllSettingTable.Rows(dicSnapshot.Value)("Operating system shutdown") = strOperatingSystemsDown
                                                AllSettingTable.Rows(dicSnapshot.Value)("Time synchronization") = strtimesynchronization
                                                AllSettingTable.Rows(dicSnapshot.Value)("Data Exchange") = strDataexchange
                                                AllSettingTable.Rows(dicSnapshot.Value)("Heartbeat") = strHeartBeat
                                                AllSettingTable.Rows(dicSnapshot.Value)("Backup (Volume snapshot)") = strVolume

                                                Exit For
                                            End If
                                        Next

                                    End If
                                    intCounter += 1
                                Next
                            End If
                            FillDataTableinDB(mDTReportData, strBookSQL)
                            mDTReportData = Nothing

                        End If

                    End If
                Else
                    mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, CInt(lLngNetStatus), "Unable to Bind to computer", CLASS_NAME, "GetIntegrationServicesReport", "VMSettings", TimeStamp)
                End If
            Catch ex As Exception
                mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetIntegrationServicesReport", "VMSettings", TimeStamp)
            End Try
            ' Final progress update. It runs even when the section above failed.
            objProcessingDlg.SetProgress(intCounter, intVMCount)
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetIntegrationServicesReport")
        End Try
    End Sub
    ''' <summary>
    ''' DVD drive section. blnVhdxVersion selects GetMountedMedia for the v2 namespace and
    ''' GetMountedMediaforV for the original one, and both use the scope. Media, controller and
    ''' location are read for every VM, whatever its state, inside a per-VM Try.
    ''' </summary>
    Private Sub GetDVDDriveReport(ByVal IsMDBQuery As Short, ByVal strBookSQL As String)

        Dim intCounter As Integer
        Dim strHostName As String = String.Empty
        Dim strComputer As String = String.Empty
        Dim strWindowsVersion As String = String.Empty
        Dim blnVhdxVersion As Boolean = False
        Dim strMountedMedia As String = String.Empty
        Dim strDVDDriveContoller As String = String.Empty
        Dim strDVDDriveLocation As String = String.Empty
        Dim intcurrentRow As Integer = 0

        Try
            mDTReportData = New DataTable
            If Not mDTReportData.Columns.Contains("Attributes") Then
                mDTReportData.Columns.Add("Attributes")
                mDTReportData.Rows.Add("DVD Drives")
            End If
            Try

                If mDeclarations.GetInputState() <> 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If
                Dim objConnectionScope As ManagementScope = Nothing
                strHostName = mstrHostName
                Dim strDomainName As String = mstrDomainName
                objProcessingDlg.SetReportDescription("Collecting DVD Drive Information for " & Quotes(strHostName) & Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")

                Dim lLngNetStatus As Long = 0
                If mfunctions.IsHostPinging(strHostName, lLngNetStatus) Then
                    If mfunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                        strWindowsVersion = mfunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                        If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization")

                            ' Set together with the namespace, as in the hard-disk section.
                            blnVhdxVersion = False
                        Else


                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")

                            blnVhdxVersion = True
                        End If
                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                            objConnectionScope.Options.Username = mstrUserName
                            objConnectionScope.Options.Password = mstrPassword
                        End If
                        objConnectionScope.Connect()
                        If objConnectionScope.IsConnected Then
                            Dim intVMCount As Integer
                            intVMCount = mDicVMState.Count
                            objProcessingDlg.SetMaxProgressBarValue(intVMCount)


                            If Not mDicVMState Is Nothing AndAlso mDicVMState.Count > 0 Then
                                ' Header plus three attribute rows for each VM.
                                mDTReportData.Rows.Add("Mounted Media")
                                mDTReportData.Rows.Add("Controller")
                                ' The label is "Location", as in the hard-disk section. See the
                                ' DVD Drive Location note below for the AllSettingTable column.
                                mDTReportData.Rows.Add("Location")
                                For Each objDictionaryEntry As KeyValuePair(Of String, String) In mDicVMState
                                    strComputer = objDictionaryEntry.Key

                                    If Not String.Equals(strComputer, strHostName, StringComparison.InvariantCultureIgnoreCase) Then

                                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "DVD Drive", Quotes(strHostName), vbNewLine, strComputer))
                                        objProcessingDlg.SetProgress(intCounter, intVMCount)
                                        Dim intRowCursor As Int32 = intcurrentRow


                                        If Not mDTReportData.Columns.Contains(strComputer) Then mDTReportData.Columns.Add(strComputer, GetType(String))
                                        strMountedMedia = ""
                                        strDVDDriveContoller = ""
                                        strDVDDriveLocation = ""
                                        Try
                                            ' The v2 and original namespaces need different calls
                                            ' for mounted media. A failure is recorded against the
                                            ' VM and its cells stay "".
                                            If blnVhdxVersion Then
                                                VMSummaryInformation.GetMountedMedia(strComputer, objConnectionScope, strMountedMedia, strDVDDriveContoller, strDVDDriveLocation)

                                            Else
                                                VMSummaryInformation.GetMountedMediaforV(strComputer, objConnectionScope, strMountedMedia, strDVDDriveContoller, strDVDDriveLocation)

                                            End If

                                        Catch ex As Exception
                                            mfunctions.SetErrorInfo(strBookSQL, strComputer, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetDVDDriveReport", "DVDDrive", TimeStamp)
                                        End Try


                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "DVD Drives" Then
                                            ' The header cell is a single space.
                                            mDTReportData.Rows(intRowCursor)(strComputer) = " "
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Mounted Media" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strMountedMedia
                                            intRowCursor += 1
                                        End If
                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Controller" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strDVDDriveContoller
                                            intRowCursor += 1
                                        End If

                                        If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "Location" Then
                                            mDTReportData.Rows(intRowCursor)(strComputer) = strDVDDriveLocation
                                            intRowCursor += 1
                                        End If


                                        For Each dicsnapshot As KeyValuePair(Of String, Int32) In mDicSnapshot
                                            ' Ordinal match.
                                            If String.Equals(dicsnapshot.Key, strComputer) Then
                                                AllSettingTable.Rows(dicsnapshot.Value)("Mounted Media") = strMountedMedia
                                                AllSettingTable.Rows(dicsnapshot.Value)("Controller") = strDVDDriveContoller
                                                ' The target column is "DVD Drive Location", not
                                                ' "Location". AllSettingTable already uses
                                                ' "Location" for the disk location, so the two
                                                ' values need different column names here. In the
                                                ' per-host table both appear as rows labelled
                                                ' "Location", told apart by the header row above
                                                ' each and by S No.
                                                AllSettingTable.Rows(dicsnapshot.Value)("DVD Drive Location") = strDVDDriveLocation

                                                Exit For
                                            End If
                                        Next

                                    End If
                                    intCounter += 1
                                Next
                            End If
                            FillDataTableinDB(mDTReportData, strBookSQL)
                            mDTReportData = Nothing
                        End If

                    End If
                Else
                    mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, CInt(lLngNetStatus), "Unable to Bind to computer", CLASS_NAME, "GetDVDDriveReport", "VMSettings", TimeStamp)
                End If
            Catch ex As Exception
                mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetDVDDriveReport", "VMSettings", TimeStamp)
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetDVDDriveReport")
        End Try
    End Sub
    ''' <summary>
    ''' Snapshots section. Each VM's snapshot names run down its column, one per row, so the table
    ''' grows to the largest snapshot count plus the header row. Extra rows have no Attributes label
    ''' and are stored with an empty one. AllSettingTable gets the names joined with commas. The
    ''' lookup is wrapped, so one VM's failure is logged and that VM is shown with an empty entry.
    ''' </summary>
    Private Sub GetSnapshotsReport(ByVal IsMDBQuery As Short, ByVal strBookSQL As String)

        Dim intCounter As Integer
        Dim strHostName As String = String.Empty
        ' Holds the VM name in this section.
        Dim strSnapshotsHostName As String = String.Empty
        Dim intcurrentRow As Integer = 0

        Try
            mDTReportData = New DataTable
            If Not mDTReportData.Columns.Contains("Attributes") Then
                mDTReportData.Columns.Add("Attributes")
                mDTReportData.Rows.Add("SnapShots")
            End If
            Try

                If mDeclarations.GetInputState() <> 0 Then
                    System.Windows.Forms.Application.DoEvents()
                End If
                Dim objConnectionScope As ManagementScope = Nothing
                strHostName = mstrHostName
                Dim strDomainName As String = mstrDomainName
                Dim strWindowsVersion As String
                objProcessingDlg.SetReportDescription("Collecting Snapshots Information for " & Quotes(strHostName) & Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")

                Dim lLngNetStatus As Long = 0
                If mfunctions.IsHostPinging(strHostName, lLngNetStatus) Then
                    If mfunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                        strWindowsVersion = mfunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                        If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        Else
                            objConnectionScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        End If
                        If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                            objConnectionScope.Options.Username = mstrUserName
                            objConnectionScope.Options.Password = mstrPassword
                        End If
                        objConnectionScope.Connect()
                        If objConnectionScope.IsConnected Then
                            Dim intVMCount As Integer
                            intVMCount = mDicVMState.Count
                            objProcessingDlg.SetMaxProgressBarValue(intVMCount)


                            If Not mDicVMState Is Nothing AndAlso mDicVMState.Count > 0 Then
                                ' Header plus one row. Extra rows are appended when a VM has more
                                ' snapshots than the table has rows.
                                mDTReportData.Rows.Add("Snapshots Name")
                                For Each objDictionaryEntry As KeyValuePair(Of String, String) In mDicVMState
                                    strSnapshotsHostName = objDictionaryEntry.Key

                                    If Not String.Equals(strSnapshotsHostName, strHostName, StringComparison.InvariantCultureIgnoreCase) Then

                                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "SnapShots", Quotes(strHostName), vbNewLine, strSnapshotsHostName))
                                        objProcessingDlg.SetProgress(intCounter, intVMCount)
                                        ' The = Nothing initializer matters here. In VB, a Dim
                                        ' inside a loop body keeps its value from the previous
                                        ' pass unless it has an initializer, so without it a
                                        ' failed lookup would show the previous VM's snapshots.
                                        Dim arrSnapshots As ManagementBaseObject() = Nothing
                                        Dim intRowCursor As Int32 = intcurrentRow
                                        ' Reset to "" on each pass by the same rule.
                                        Dim strSnapshotNames As String = ""
                                        If Not mDTReportData.Columns.Contains(strSnapshotsHostName) Then mDTReportData.Columns.Add(strSnapshotsHostName, GetType(String))

                                        Try
                                            ' Fills arrSnapshots with the VM's snapshot objects
                                            ' through the scope.
                                            VMSummaryInformation.GetSnapshotsInformation(strSnapshotsHostName, objConnectionScope, arrSnapshots)
                                        Catch ex As Exception

                                            ' Only logged. The VM then takes the no-snapshot
                                            ' branch below.
                                            WriteToLog(Err.Number, ex.Message & " Collecting data for " & strSnapshotsHostName, CLASS_NAME, "GetSnapshotsReport")
                                        End Try
                                        ' arrSnapshots stays Nothing when the lookup failed or
                                        ' returned nothing. Both cases take the Else branch.
                                        If Not IsNothing(arrSnapshots) Then
                                            ' Example on a fresh two-row table: web01 with
                                            ' snapshots s1 and s2 writes the header space in row 0
                                            ' and s1 in row 1. s2 then appends row 2 and is
                                            ' written there, which leaves three rows.
                                            For Each arrStrVMsnapshots As ManagementBaseObject In arrSnapshots
                                                ' ElementName holds each snapshot's display name.
                                                ' The names are also joined with commas for the VM's
                                                ' row in AllSettingTable.
                                                strSnapshotNames += arrStrVMsnapshots("ElementName") & ","
                                                ' While the cursor is inside the existing rows, the
                                                ' snapshot goes into the next row. Past the end, a
                                                ' new row is appended first, and it has no
                                                ' Attributes label. The first VM with N snapshots
                                                ' grows the table to N + 1 rows, and later VMs reuse
                                                ' those rows.
                                                If intRowCursor < mDTReportData.Rows.Count Then
                                                    ' Matches only on row 0, so only the first snapshot
                                                    ' writes the header space.
                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "SnapShots" Then
                                                        mDTReportData.Rows(intRowCursor)(strSnapshotsHostName) = " "
                                                        intRowCursor += 1
                                                    End If
                                                    mDTReportData.Rows(intRowCursor)(strSnapshotsHostName) = arrStrVMsnapshots("ElementName")
                                                    intRowCursor += 1
                                                Else
                                                    ' The appended row becomes the cursor row. Its
                                                    ' Attributes cell is DBNull and is stored as "".
                                                    mDTReportData.Rows.Add()
                                                    ' Never matches here, because a row is appended only
                                                    ' once the cursor is past row 0.
                                                    If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "SnapShots" Then
                                                        mDTReportData.Rows(intRowCursor)(strSnapshotsHostName) = " "
                                                        intRowCursor += 1
                                                    End If
                                                    mDTReportData.Rows(intRowCursor)(strSnapshotsHostName) = arrStrVMsnapshots("ElementName")
                                                    intRowCursor += 1

                                                End If

                                            Next
                                        Else
                                            ' A VM with no snapshots, or whose lookup failed,
                                            ' still gets its header cell and one "" cell. The same
                                            ' cursor rules apply, so its column lines up with the
                                            ' others.
                                            If intRowCursor < mDTReportData.Rows.Count Then
                                                ' Writes the header space, then "" in the Snapshots
                                                ' Name row.
                                                If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "SnapShots" Then
                                                    mDTReportData.Rows(intRowCursor)(strSnapshotsHostName) = " "
                                                    intRowCursor += 1
                                                End If
                                                mDTReportData.Rows(intRowCursor)(strSnapshotsHostName) = ""
                                                intRowCursor += 1
                                            Else
                                                mDTReportData.Rows.Add()
                                                If mDTReportData.Rows(intRowCursor)("Attributes").ToString = "SnapShots" Then
                                                    mDTReportData.Rows(intRowCursor)(strSnapshotsHostName) = " "
                                                    intRowCursor += 1
                                                End If
                                                mDTReportData.Rows(intRowCursor)(strSnapshotsHostName) = ""
                                                intRowCursor += 1

                                            End If
                                        End If

                                        For Each dicSnapshot As KeyValuePair(Of String, Int32) In mDicSnapshot
                                            ' Ordinal match.
                                            If String.Equals(dicSnapshot.Key, strSnapshotsHostName) Then
                                                ' TrimEnd removes the final comma. "a,b," becomes
                                                ' "a,b", and a VM with no snapshots gets "".
                                                AllSettingTable.Rows(dicSnapshot.Value)("Snapshots Name") = strSnapshotNames.TrimEnd(",")
                                                Exit For
                                            End If
                                        Next


                                    End If
                                    intCounter += 1
                                Next
                            End If
                            FillDataTableinDB(mDTReportData, strBookSQL)
                            mDTReportData = Nothing

                        End If

                    End If
                Else
                    mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, CInt(lLngNetStatus), "Unable to Bind to computer", CLASS_NAME, "GetSnapshotsReport", "VMSettings", TimeStamp)
                End If
            Catch ex As Exception
                mfunctions.SetErrorInfo(strBookSQL, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetSnapshotsReport", "VMSettings", TimeStamp)
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetSnapshotsReport")
        End Try
    End Sub

#Region "Write data into table ---------"
    ''' <summary>
    ''' Writes one section's rows to MainTable. Access goes through an ADO recordset and SQL Server
    ''' through FillDataTableinSQLDB. Both raise the shared S No counter once per row.
    ''' </summary>
    Private Sub FillDataTableinDB(ByVal dt As DataTable, ByVal strReportDBName As String)

        Dim objADOConnectionBackup As Object
        Dim objADORecordset As Object
        Dim blnDataInserted As Boolean = False
        objADOConnectionBackup = Nothing
        objADORecordset = Nothing
        Dim SqlQuery As String = ""

        Try
            ' 0 is the Access back end, matching the test that chose CreateTableForMDB.
            If ADConnectionManager.BackEndDatabase = 0 Then
                ' If the connection does not open, the section's rows are dropped without a log
                ' entry. CloseConnection still runs below.
                If mGlob.OpenConnection(objADOConnectionBackup, strReportDBName) Then
                    ' The condition is never true. It opens an empty recordset that carries the
                    ' table's schema, used only for AddNew.
                    SqlQuery = "SELECT * FROM [" & MainTable & "] Where 1=2"
                    ' A forward-only, optimistic, client-side recordset on the empty result. If it
                    ' does not open, no rows are written, and the recordset and connection are
                    ' still closed below.
                    If mGlob.OpenRecordSet(objADORecordset, SqlQuery, objADOConnectionBackup, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then

                        ' Rows go in table order, so each section's header row gets the lowest S
                        ' No of that section. Example: the memory section writes 8 rows and takes
                        ' S No 1 to 8, so the processor header becomes 9.
                        For Each rowData As DataRow In dt.Rows
                            ' Starts a new record. Its fields are set by column name below and
                            ' committed by Update.
                            objADORecordset.AddNew()
                            Dim RowCount As Int32 = 0
                            For RowCount = 0 To dt.Columns.Count - 1
                                ' Columns are matched to the database by name. Every column of dt
                                ' must therefore be Attributes or a VM name that was created in
                                ' MainTable. ToString turns DBNull cells, such as the unlabelled
                                ' extra snapshot rows, into "".
                                objADORecordset(dt.Columns(RowCount).ColumnName) = rowData.ItemArray(RowCount).ToString
                            Next
                            'Fill data for sno which we use to sort the records
                            sno += 1
                            ' The running S No goes on every row so the report can sort rows back
                            ' into collection order.
                            objADORecordset("S No") = sno

                            If Err.Number <> 0 Then
                                blnDataInserted = False
                                objADORecordset.CancelUpdate()
                                WriteToLog(Err.Number, Err.Description, CLASS_NAME, "FillDataTableinDB")
                            End If
                            ' Commits the record before the next AddNew. An error here jumps to
                            ' the Catch, which cancels the pending record and closes everything,
                            ' so later rows of this section are not written.
                            objADORecordset.Update()
                            blnDataInserted = True
                        Next

                    End If


                    'Close recordset
                    mGlob.CloseRecordset(objADORecordset, True)

                End If
                'Close Booklet SQL Connection
                mGlob.CloseConnection(objADOConnectionBackup)

            Else
                'this is for SQL Server
                FillDataTableinSQLDB(dt, strReportDBName)


            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "fillDataTableinDB")
            ' State 0 means closed in ADO, so only an open recordset gets CancelUpdate and a
            ' close.
            If objADORecordset IsNot Nothing AndAlso objADORecordset.State <> 0 Then
                objADORecordset.CancelUpdate()
                mGlob.CloseRecordset(objADORecordset, True)
            End If
            mGlob.CloseConnection(objADOConnectionBackup)
        End Try
    End Sub


    ''' <summary>
    ''' Inserts each row of dt into MainTable with its own parameterized command. The target is
    ''' qualified with GetSQLDBName and the dbo schema.
    ''' </summary>
    Private Sub FillDataTableinSQLDB(ByVal dt As DataTable, ByVal strBookSQL As String)
        ' Opened by mGlob.OpenSQLConnection against GetSQLDBName. The same name qualifies the
        ' target table below.
        Dim sqlConnBackup As New SqlClient.SqlConnection
        Dim sqlCommBackup As SqlClient.SqlCommand = Nothing
        Dim blnDataInserted As Boolean = False
        Dim strSQLColumns As String = String.Empty
        Dim strSQLValues As String = String.Empty
        Dim strSQLQuery As String = String.Empty
        Dim SqlQuery As String = ""

        Try
            SqlQuery = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & MainTable & "] Where 1=2"

            ' If the connection does not open, nothing is written or logged.
            If mGlob.OpenSQLConnection(sqlConnBackup, ADConnectionManager.GetSQLDBName()) Then
                ' One INSERT per row and no transaction. Rows written before a failing one stay in
                ' the table, and the Catch skips the rest.
                For Each rowData As DataRow In dt.Rows
                    ' Both lists are rebuilt for each row, although they come out the same for
                    ' every row of one table.
                    strSQLColumns = "" : strSQLValues = ""
                    Dim RowCount As Int32 = 0
                    For RowCount = 0 To dt.Columns.Count - 1
                        ' Column names are escaped the same way as in the CREATE TABLE, so a VM
                        ' name containing "]" matches its column.
                        strSQLColumns &= "[" & dt.Columns(RowCount).ColumnName.Replace("]", "]]") & "],"
                        ' Parameter names follow the column index: @p0 for Attributes, @p1 for the
                        ' first VM, and so on.
                        strSQLValues &= "@p" & RowCount & ","
                    Next
                    ' Raised before the insert runs, so each row's number is fixed even if that
                    ' insert then fails.
                    sno += 1
                    strSQLColumns = strSQLColumns.TrimEnd(",")
                    strSQLValues = strSQLValues.TrimEnd(",")
                    ' Two VMs give: Insert into [db].dbo.[table]([Attributes],[web01],[db01],[S
                    ' No]) Values (@p0,@p1,@p2,@SNo). Each parameter is matched to its column by
                    ' index.
                    strSQLQuery = "Insert into [" & ADConnectionManager.GetSQLDBName() & "].dbo.[" & MainTable & "](" & strSQLColumns & ",[S No]) Values (" & strSQLValues & ",@SNo)"
                    sqlCommBackup = New SqlClient.SqlCommand(strSQLQuery, sqlConnBackup)
                    ' AddWithValue infers NVarChar from a String value, matching the table's
                    ' nvarchar columns.
                    For RowCount = 0 To dt.Columns.Count - 1
                        ' Every value is sent as a string, so the nvarchar columns receive text.
                        ' DBNull cells arrive as "".
                        sqlCommBackup.Parameters.AddWithValue("@p" & RowCount, rowData.ItemArray(RowCount).ToString)
                    Next
                    ' An Int32 value, so @SNo is sent as int to match the S No column.
                    sqlCommBackup.Parameters.AddWithValue("@SNo", sno)
                    ' Throws on failure. The Catch then logs, disposes the command and closes the
                    ' connection.
                    sqlCommBackup.ExecuteNonQuery()

                    If Err.Number <> 0 Then
                        blnDataInserted = False
                        sqlCommBackup.Cancel()
                        WriteToLog(Err.Number, Err.Description, CLASS_NAME, "FillDataTableinSQLDB")
                    End If
                    blnDataInserted = True
                    ' Each row's command is disposed before the next one is built. The connection
                    ' stays open for the whole table.
                    sqlCommBackup.Dispose()
                Next
                mGlob.CloseSQLConnection(sqlConnBackup, True)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "FillDataTableinSQLDB")
            If sqlCommBackup IsNot Nothing Then sqlCommBackup.Dispose()
            mGlob.CloseSQLConnection(sqlConnBackup, True)
        End Try
    End Sub

#End Region


End Class
