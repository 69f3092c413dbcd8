' A page for choosing a Hyper-V host and the performance counters to monitor on it. In edit mode
' the constructor reads a saved task's host credentials and counters from the backend, either an
' Access file or a SQL database. It copies those counters into CounterTable through LoadCounters,
' then fills the page controls and the per-host dictionaries from the task. Otherwise it only
' loads the configured hosts into the host combo. HostDomains and HostsCredentials are keyed by
' host name, and the constructor writes to them only when the key is not already present.
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports Hyper_V_Report_Analyzer.Reporter
Imports Pelvera.Windows.Application.UI
Imports System.Data
Imports System.Timers
Partial Public Class PgHostSelection
    Inherits System.Windows.Controls.Page

    Public Const MODULE_NAME As String = "DataCollector-Host Selection"
    ''' <summary>
    ''' Maps a host name to the domain taken from its user name. In edit mode one entry is added for
    ''' the task's host.
    ''' </summary>
    Public HostDomains As New Dictionary(Of String, String)
    Public HostCounter As New Dictionary(Of String, String)
    Dim lstDomainNames As New List(Of String)
    Dim dlg02 As New mGlob.GetDomainsData
    Dim mUsername As String
    Dim mPassword As String
    Dim mIsLocalCredential As Boolean
    Dim mSelectedDomain As String
    Dim lstHostNames As New List(Of String)
    Dim mSelectedHost As String
    Dim mSelectedVM As String
    Public Hostlist As New Dictionary(Of String, String)
    Public HostsDomain As New Dictionary(Of String, String)
    ''' <summary>
    ''' Maps a host name to one pipe-joined string of user name, password and local-credential flag.
    ''' For example "CORP\admin|pw|False".
    ''' </summary>
    Public HostsCredentials As New Dictionary(Of String, String)
    Dim DomainCredentials As New Dictionary(Of String, String())
    Dim HostDetails As New Dictionary(Of String, String())
    Public AlreadyExpandedList As New List(Of TreeViewItem)
    Public DomainLst As New Dictionary(Of String, String)
    Dim mScanProfileName As String
    Dim SelectedTreeItem As TreeViewItem
    Public Property PerfCounterTable As DataTable

    Public Property IS_HOST As Boolean
    Public Property IS_VM As Boolean
    Dim strCategoryName As String
    Dim strCounterName As String
    Dim strInstanceName As String
    Dim strCounterPath As String
    Dim bIsLoaded As Boolean
    Dim bIsExpanded As Boolean
    Public lstCounterCategory As New List(Of CounterCategoryClass)
    Private WithEvents objStatusUpdater As New ProcessStatusUpdater(False)

    Private Sub DelsPage_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub
    Public Property Username As String
        Get
            Return mUsername
        End Get
        Set(value As String)
            mUsername = value
        End Set
    End Property
    Public Property Password As String
        Get
            Return mPassword
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property
    Dim lstSelectedHosts As New List(Of String)
    Public Property IsLocalCredential As Boolean
        Get
            Return mIsLocalCredential
        End Get
        Set(value As Boolean)
            mIsLocalCredential = value
        End Set
    End Property
    Dim ConfiguredHosts As New Dictionary(Of String, String)
    Public Property SelectedDomain As String
        Get
            Return mSelectedDomain
        End Get
        Set(value As String)
            mSelectedDomain = value
        End Set
    End Property
    Public hostVMlist As List(Of String)
    Public Property SelectedHost As String
        Get
            Return mSelectedHost
        End Get
        Set(value As String)
            mSelectedHost = value
        End Set
    End Property
    Public Property SelectedVM As String
        Get
            Return mSelectedVM
        End Get
        Set(value As String)
            mSelectedVM = value
        End Set
    End Property
    Public Property ScanProfileName As String
        Get
            Return mScanProfileName
        End Get
        Set(value As String)
            mScanProfileName = value
        End Set
    End Property

    Dim bIsRefresh As Boolean = False

    ''' <summary>
    ''' IsEdit chooses between reloading a saved task and starting fresh. TaskName is read only in
    ''' the edit branch, so its default empty value matters only when IsEdit is True.
    ''' </summary>
    Public Sub New(ByVal IsEdit As Boolean, Optional ByVal TaskName As String = "")
        ' This call is required by the designer.
        InitializeComponent()
        akt = ConfiguredHosts
        If IsEdit Then
            Dim DomainList As New Dictionary(Of String, String)
            Dim HostNameList As New Dictionary(Of String, String)
            Dim Hostname As String = ""
            Dim HostUserName As String = ""
            Dim Password As String = ""
            Dim IsLocalUser As String = ""
            ' The storage argument depends on the backend: a ScheduleMonitor.lst path for Access,
            ' otherwise a SQL database name. IIf evaluates both branches, so CurrentPath and
            ' SingleSQLDbName are both called whichever backend is active.
            Call GetHostCredentials(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")), TaskName, Hostname, HostUserName, Password, IsLocalUser)
            cboConfiguredHost.Text = Hostname
            cboConfiguredHost.IsEnabled = False
            ' Only "Y" sets a local credential and any other non-empty value clears it. An empty
            ' value leaves IsLocalCredential at its current value, which is False on a new page.
            If Not Hyper_V_Suite_Common.mGlob.ISEmpty(IsLocalUser) Then
                If IsLocalUser = "Y" Then
                    Me.IsLocalCredential = True
                Else
                    Me.IsLocalCredential = False
                End If
            End If
            Call LoadCounters(TaskName, IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access, Hyper_V_Suite_Common.mGlob.CurrentPath("ScheduleMonitor.lst", True), mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("MonitorSchedule")))

            ' CounterTable can still be Nothing here, because LoadCounters creates it only when
            ' the task has stored counter rows.
            If Not IsNothing(Me.CounterTable) AndAlso Me.CounterTable.Rows.Count > 0 Then
                AddCounterToListViewFromDataTable(Me.CounterTable)
            End If
            Me.SelectedHost = Hostname
            Me.Username = HostUserName
            Me.Password = Password
            objStatusUpdater.StartProcess(Nothing, "LoadVMs", Nothing)
            Call LoadHost(Me.SelectedHost, "", hostVMlist)
            ' Index 2 picks the third entry of the interval combo whenever a task is edited,
            ' regardless of what the task stored.
            cbo_Interval.SelectedIndex = 2
            cboConfiguredHost.Text = Hostname
            If Not HostsCredentials.ContainsKey(Hostname) Then
                ' The flag is written with Boolean.ToString, so the third field reads "True" or
                ' "False", not the "Y" stored for the task.
                HostsCredentials.Add(Me.SelectedHost, HostUserName & "|" & Password & "|" & Me.IsLocalCredential.ToString())
            End If
            ' The domain is the text before the first backslash: "CORP\admin" gives "CORP". A user
            ' name with no backslash becomes the domain as a whole, and an empty one gives an
            ' empty domain.
            Dim DoaminDetails() As String = HostUserName.Split("\")
            Me.SelectedDomain = DoaminDetails(0).Trim.ToString()
            If Not Me.HostDomains.ContainsKey(Me.SelectedHost) Then
                Me.HostDomains.Add(Me.SelectedHost, SelectedDomain)
            End If
        Else
            Try
                ' Any failure while loading hosts is swallowed, so the page still constructs, with
                ' whatever ConfiguredHosts held when the exception occurred.
                mGlob.LoadHostFromDB(ConfiguredHosts, "VM Performance Analyzer", False)
                LoadComboData(ConfiguredHosts)
            Catch ex As Exception
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Appends every stored counter row for TaskName to CounterTable. argTableName is used only for
    ''' the Access connection. For SQL the database comes from ADConnectionManager.GetSQLDBName
    ''' instead.
    ''' </summary>
    Private Sub LoadCounters(ByVal TaskName As String, ByVal argTableName As String)
        Dim sSQL As String
        Dim cnOLEDB As OleDbConnection = Nothing
        Dim cnMSSQL As SqlConnection = Nothing
        Dim daOLEDB As OleDbDataAdapter = Nothing
        Dim daMSSQL As SqlDataAdapter = Nothing
        Dim dtCounters As DataTable = Nothing
        Dim drCounters As DataRow
        Dim bOpen As Boolean
        Dim msTableName As String ' Common for all backends
        Try
            Dim dcCounterName, dcAttributes, dchostname, dcVM, dcCounterVariable As DataColumn


            ' The table name gets the "MonitorInfo" prefix only for SQL. With Access the query
            ' reads plain [tblSelectedCounters]. With SQL the name becomes one bracketed
            ' identifier: the configured table prefix, then "MonitorInfo", then
            ' "tblSelectedCounters".
            msTableName = IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQL, "MonitorInfo", "")

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                bOpen = mGlob.OpenOLEDBConnection(cnOLEDB, argTableName)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQL Then
                bOpen = Hyper_V_Suite_Common.mGlob.OpenSQLConnection(cnMSSQL, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())
            End If
            ' If neither backend opens a connection, dtCounters stays Nothing. The row check below
            ' then raises, the Catch logs it, and CounterTable is left as it was.
            If bOpen Then ' Retrieve MonitorInfo from the DB
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.Access Then
                    sSQL = "Select [Host Name],[VM Name],[Counter Name],[Counter Variable],[Counters] From " & msTableName & "[tblSelectedCounters] Where [Task Name] = ?"
                    daOLEDB = New OleDbDataAdapter(sSQL, cnOLEDB)
                    ' OleDb binds ? placeholders by position, so the parameter name is not matched
                    ' against the SQL. A Nothing task name is sent as an empty string, which
                    ' matches only rows whose task name is empty.
                    daOLEDB.SelectCommand.Parameters.AddWithValue("@TaskName", If(TaskName, ""))
                    dtCounters = New DataTable()
                    daOLEDB.Fill(dtCounters)

                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = BackEndDatabaseKind.SQL Then
                    ' The SQL variant uses a named @TaskName parameter, which SqlClient matches by
                    ' name against the one added on the next lines.
                    sSQL = "Select [Host Name],[VM Name],[Counter Name],[Counter Variable],[Counters] From [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & msTableName & "tblSelectedCounters] Where [Task Name] = @TaskName"
                    daMSSQL = New SqlDataAdapter(sSQL, cnMSSQL)
                    daMSSQL.SelectCommand.Parameters.AddWithValue("@TaskName", If(TaskName, ""))
                    dtCounters = New DataTable()
                    daMSSQL.Fill(dtCounters)
                End If
            End If
            ' An empty result leaves CounterTable untouched, and possibly Nothing, for the
            ' constructor to test.
            If dtCounters.Rows.Count > 0 Then 'tblSelectedCounters table existing in DB 
                If IsNothing(CounterTable) Then
                    CounterTable = New DataTable
                End If

                ' Columns are added only when missing, in the fixed order HostName, VMName,
                ' CounterName, CounterVariable, Attributes. Rows.Add below fills values by
                ' position, so a pre-existing CounterTable with another column order would receive
                ' values in the wrong columns.
                If Not CounterTable.Columns.Contains("HostName") Then
                    dchostname = New DataColumn
                    dchostname.ColumnName = "HostName"
                    dchostname.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(dchostname)
                End If

                If Not CounterTable.Columns.Contains("VMName") Then
                    dcVM = New DataColumn
                    dcVM.ColumnName = "VMName"
                    dcVM.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(dcVM)
                End If


                If Not CounterTable.Columns.Contains("CounterName") Then
                    dcCounterName = New DataColumn
                    dcCounterName.ColumnName = "CounterName"
                    dcCounterName.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(dcCounterName)
                End If

                If Not CounterTable.Columns.Contains("CounterVariable") Then
                    dcCounterVariable = New DataColumn
                    dcCounterVariable.ColumnName = "CounterVariable"
                    dcCounterVariable.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(dcCounterVariable)
                End If

                If Not CounterTable.Columns.Contains("Attributes") Then
                    dcAttributes = New DataColumn
                    dcAttributes.ColumnName = "Attributes"
                    dcAttributes.DataType = System.Type.GetType("System.String")
                    CounterTable.Columns.Add(dcAttributes)
                End If

                For Each drCounters In dtCounters.Rows
                    ' The database column "Counters" lands in Attributes. Rows are appended, never
                    ' replaced, so a second call for the same task duplicates every row.
                    CounterTable.Rows.Add(drCounters("Host Name"), drCounters("VM Name"), drCounters("Counter Name"), drCounters("Counter Variable"), drCounters("Counters"))
                Next
            End If

        Catch ex As Exception
            ' Err.Number is logged together with the exception message, the module name and the
            ' method name. The exception is not rethrown, so the caller continues after any
            ' failure.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "LoadCounters")
        End Try
    End Sub


End Class
