' Shared state and data-access helpers for the live-monitoring UI. Public module fields hold UI
' controls and the current host, VM, time range and report selection. The routines read
' scheduled-task details, selected counters, report names, schedule intervals and host credentials
' from the monitor database. Every database routine chooses its path from
' ADConnectionManager.BackEndDatabase: on Access it opens an ADODB connection through
' OpenConnection with the Jet provider and uses the ARKWECommon recordset helpers; otherwise it
' uses the OpenDBConnectionEx/OpenRecordsetEx pair and adds "MonitorInfo" to the table name.
' Results are returned by filling ByRef collections supplied by the caller, skipping keys already
' present, so repeated calls accumulate. Other routines bind to a domain and record the
' connection, open WMI scopes on Hyper-V hosts and list host domains, and ChartCollection keeps a
' size-bounded list of chart points.
Imports Pelvera.Hyper_V.Reports
Imports HA = Pelvera.Hyper_V.Analyzer.HostAnalysis
Imports VA = Pelvera.Hyper_V.Analyzer.VMAnalysis
Imports CA = Pelvera.Hyper_V.Analyzer.CentralServerMonitoring
Imports System.Management
Imports System.Data
Imports System.IO
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Threading.Tasks
Imports System.Windows.Controls.DataVisualization.Charting
Imports System.Windows.Controls
Imports Hyper_V_Suite_Common


Public Module mGloblive
    ''' <summary>
    ''' Main window reference. Nothing in this module assigns it, so it stays Nothing until other
    ''' code sets it.
    ''' </summary>
    Public home As MainForm = Nothing
    ''' <summary>
    ''' Created when the module is first used, on the thread that first touches it, and shared by
    ''' every caller rather than rebuilt for each report.
    ''' </summary>
    Public PReportTreeview As New TreeView
    Public PReportTab As New TabControl
#Region "Public Variables"
    ''' <summary>
    ''' Selection state written and read by other code. The routines in this module take their host,
    ''' task and time values as parameters and do not read these fields.
    ''' </summary>
    Public PSelectedHost As String
    Public PSelectedVM As String
    Public PStartTime As DateTime
    Public PEndTime As DateTime
    ''' <summary>
    ''' Label/value pairs for a chart. It is not initialised here, so it is Nothing until assigned.
    ''' </summary>
    Public ChartValue As List(Of KeyValuePair(Of String, Double))
    Public PReportType As String
    Public blnJobExist As Boolean
    ''' <summary>
    ''' WPF panel and control references assigned by other code; each starts as Nothing.
    ''' </summary>
    Public vmHome As JobPanelLiveMonitor
    Public pnlChart As StackPanel
    Public SelectedTabItem As TabItem
    Public SelectedCbItem As ComboBox
    Public gstr_MonitorModulePath As String
#End Region

#Region "Domain Connection"
    ''' <summary>
    ''' Binds to a domain with the given credentials. On success it stores the password as a
    ''' profile, clears the domain's temporary entry and records the connection in the connection
    ''' table. Returns True once the binding succeeds, even if a later profile or save step throws
    ''' and is logged; it returns False when binding fails or throws. strErrorMessage is passed
    ''' straight to the binding call to fill.
    ''' </summary>
    Public Function ConnectToDomainWithUpdater(ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strErrorMessage As String) As Boolean
        ' Assigning Nothing to the function name sets the implicit result to False; the real value
        ' is returned explicitly from blnConn at the end.
        ConnectToDomainWithUpdater = Nothing
        ' Port 0 and no SSL are the values written into the connection record, and nothing in this
        ' routine changes them.
        Dim intPortNumber As Integer = 0
        Dim blnUseSSl As Boolean = False
        Dim blnIsDefaultPort As Boolean = False
        Dim strLogin As String = String.Empty
        Dim strServer As String = String.Empty
        Dim blnConn As Boolean = False
        Dim strConStatus As String = String.Empty
        Dim blnAuthenticationType As Boolean = False
        Try
            ' The saved status is always "Connected", because saving happens only inside the
            ' successful-binding branch below.
            strConStatus = "Not Connected"

            ' The last argument passes False. strServer and blnAuthenticationType are handed to
            ' the binding call, and strServer is the value later saved with the connection.
            If ADConnectionManager.MakeDomainBindingForPopupWindow(strDomainName, strUserName, strPassword, strErrorMessage, blnAuthenticationType, strServer, False) Then
                blnConn = True
                strConStatus = "Connected"
                ' A profile is stored only when a password was supplied, and the domain's
                ' temporary entry is removed in the same step.
                If Not String.IsNullOrEmpty(strPassword) Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                    ADConnectionManager.RemoveEntryFromTempTable(strDomainName)
                ElseIf Not String.IsNullOrEmpty(strPassword) AndAlso ProfileManagment.IsProfileExists(strUserName) Then
                    ProfileManagment.AddProfile(strUserName, strPassword)
                    ADConnectionManager.RemoveEntryFromTempTable(strDomainName)
                End If

                ' The settings file lives under the Settings folder returned by CurrentPath. The
                ' connection row is saved only when that file exists or could be created, so a
                ' failure there skips the save without failing the bind.
                If CheckandCreateConnectionSettings(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "ConnectionDetails.xml"), strDomainName, intPortNumber, blnUseSSl, strUserName, True, strConStatus) Then
                    ADConnectionManager.SaveInConnectionTable(Nothing, strDomainName, strServer, intPortNumber, blnUseSSl, strUserName, True, strConStatus, strPassword, True, False)
                End If
            End If
        Catch ex As Exception
            ' Inside a Catch, the Err object carries the caught exception's number and
            ' description, and those are what get logged.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob-Live", "ConnectToDomainWithUpdater")
        End Try
        Return blnConn
    End Function
#End Region

#Region "Check and Create Connection Settings"
    ''' <summary>
    ''' Makes sure the XML file at strConnectionPath exists. Returns True when the file already
    ''' existed or was just written. Returns False only when the write throws, and that error is
    ''' logged.
    ''' </summary>
    Private Function CheckandCreateConnectionSettings(ByVal strConnectionPath As String, ByVal strDomainName As String, ByVal intPort As Integer, ByVal blnUseSsl As Boolean, ByVal strUserName As String, ByVal blnPassWord As Boolean, ByVal strConStatus As String) As Boolean
        Dim dsConnectionSettings As New DataSet("CONNECTIONPROFILE")
        CheckandCreateConnectionSettings = False
        Try
            If Not File.Exists(strConnectionPath) Then
                ' An empty DataSet named CONNECTIONPROFILE writes a file holding just that root
                ' element, with no tables or rows.
                dsConnectionSettings.WriteXml(strConnectionPath)
                CheckandCreateConnectionSettings = True
            Else
                CheckandCreateConnectionSettings = True
            End If

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob-Live", "CheckandCreateConnectionSettings")
        Finally
            ' Runs on both paths and only drops the local reference.
            dsConnectionSettings = Nothing
        End Try
    End Function
#End Region
#Region "Get Selected Hosts Name and Credentials"

    ''' <summary>
    ''' Reads rows of tblScheduleTaskDetails for a task and splits them: a row with an empty VM name
    ''' is a host row, and the rest are VM rows. lstHosts maps host name to IsHostResource, and
    ''' lstVM maps VM name to host name. The caller must create both dictionaries, and keys already
    ''' present are kept. Example: rows (H1, empty, r1), (H1, V1, r1), (H2, V2, r2) give lstHosts
    ''' {H1: r1, H2: r2} and lstVM {V1: H1, V2: H2}. blnHostResource ends as r2 because it takes the
    ''' last row's value.
    ''' </summary>
    Public Sub GetSelectedHosts(ByVal strDatabaseName As String, ByVal strTaskName As String, ByRef lstHosts As Dictionary(Of String, String), ByRef lstVM As Dictionary(Of String, String), ByRef blnHostResource As String)
        ' Any runtime error jumps to ErrHandler, which resumes at CleanUp. The sub therefore
        ' always returns normally, and the caller keeps whatever entries were added before the
        ' failure.
        On Error GoTo ErrHandler
        Dim objConnectionObject As Object = Nothing
        Dim objRecordsetObject As Object = Nothing
        Dim blnConnection As Boolean = False
        Dim blnRecordset As Boolean = False
        Dim strTablePrefixName As String = String.Empty
        Dim strTableName As String = ""
        Dim strSQLStatement As String = ""
        Dim ErrDescription As String
        ' The table name is built from the GetSQLTablesName prefix, plus "MonitorInfo" on MS SQL,
        ' plus the base name, all in brackets. On MS SQL that gives
        ' [<prefix>MonitorInfotblScheduleTaskDetails]; on Access it gives
        ' [<prefix>tblScheduleTaskDetails].
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
            strTablePrefixName = "MonitorInfo"
        End If
        strTableName = "[" & ADConnectionManager.GetSQLTablesName & strTablePrefixName & "tblScheduleTaskDetails]"
        ' With an empty task name there is no WHERE clause, so rows from every task are merged
        ' into the same dictionaries.
        If Not Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) Then
            strSQLStatement = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        End If

        ' Access uses a new ADODB connection opened by OpenConnection with the Jet provider and
        ' the database path. Any other backend lets OpenDBConnectionEx create and open the
        ' connection, which it returns by reference.
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            objConnectionObject = CreateObject("ADODB.Connection")
            blnConnection = OpenConnection(objConnectionObject, strDatabaseName)
        Else
            blnConnection = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnectionObject, strDatabaseName)
        End If

        If (blnConnection) Then
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                objRecordsetObject = CreateObject("ADODB.Recordset")
                ' Access recordsets are opened with a dynamic cursor, optimistic locking and a
                ' client-side cursor location.
                blnRecordset = ARKWECommon.mGlob.OpenRecordSet(objRecordsetObject, "SELECT [Host Name], [VM Name], [IsHostResource] FROM " & strTableName & strSQLStatement, objConnectionObject, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnRecordset = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnectionObject, objRecordsetObject, "SELECT [Host Name], [VM Name], [IsHostResource] FROM " & strTableName & strSQLStatement)
            End If
            If blnRecordset Then
                Do While Not objRecordsetObject.EOF
                    ' An empty VM name marks a row that schedules the host itself.
                    If String.IsNullOrEmpty(objRecordsetObject.Fields("VM Name").Value) Then
                        ' The ContainsKey checks keep Add from throwing on a repeated host. The
                        ' first IsHostResource value seen for a host is the one kept.
                        If Not lstHosts.ContainsKey(objRecordsetObject.Fields("Host Name").Value) Then
                            lstHosts.Add(objRecordsetObject.Fields("Host Name").Value, objRecordsetObject.Fields("IsHostResource").Value)

                        End If
                    Else
                        ' A VM name seen again keeps the host from its first row.
                        If Not lstVM.ContainsKey(objRecordsetObject.Fields("VM Name").Value) Then
                            lstVM.Add(objRecordsetObject.Fields("VM Name").Value, objRecordsetObject.Fields("Host Name").Value)
                        End If
                        ' VM rows register their host as well, so a host whose only rows are VM
                        ' rows still appears in lstHosts.
                        If Not lstHosts.ContainsKey(objRecordsetObject.Fields("Host Name").Value) Then
                            lstHosts.Add(objRecordsetObject.Fields("Host Name").Value, objRecordsetObject.Fields("IsHostResource").Value)
                        End If
                    End If
                    ' Overwritten on every row, so after the loop it holds the last row's value.
                    ' It is left unchanged when no rows match.
                    blnHostResource = objRecordsetObject.Fields("IsHostResource").Value
                    objRecordsetObject.MoveNext()
                Loop
                If ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access Then
                    ARKWECommon.mGlob.CloseRecordset(objRecordsetObject, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordsetObject)
                End If
            End If
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                ARKWECommon.mGlob.CloseConnection(objConnectionObject)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
            End If
        End If
' Reached both by falling through after the closes above and from ErrHandler. The close helpers
' therefore run here on every exit path, including a second time after a normal close.
CleanUp:
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            ARKWECommon.mGlob.CloseRecordset(objRecordsetObject, True)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordsetObject)
        End If
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            ARKWECommon.mGlob.CloseConnection(objConnectionObject)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
        End If
        Exit Sub
ErrHandler:
        ' Resume CleanUp clears the error and continues with cleanup. The description is kept only
        ' in this local variable.
        ErrDescription = Err.Description
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' Adds the non-empty VM names scheduled under a task for one host to lstVM. Each name is
    ''' mapped to strHostName as passed in, not to the stored host column. Keys already present are
    ''' left alone, and errors end in CleanUp without being reported, as in GetSelectedHosts.
    ''' </summary>
    Public Sub GetSelectedVMs(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strHostName As String, ByRef lstVM As Dictionary(Of String, String))
        On Error GoTo ErrHandler
        Dim objConnectionObject As Object = Nothing
        Dim objRecordsetObject As Object = Nothing
        Dim blnConnection As Boolean = False
        Dim blnRecordset As Boolean = False
        Dim strTablePrefixName As String = String.Empty
        Dim strTableName As String = ""
        Dim strSQLStatement As String = ""

        Dim ErrDescription As String
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
            strTablePrefixName = "MonitorInfo"
        End If
        strTableName = "[" & ADConnectionManager.GetSQLTablesName & strTablePrefixName & "tblScheduleTaskDetails]"
        ' The task filter is always applied. The host filter is appended only when the task name
        ' is not empty. Example: task T1 and host H1 give " WHERE [TaskName] = " plus quoted T1,
        ' then " AND [Host Name] = " plus quoted H1.
        strSQLStatement = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        If Not Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) Then
            strSQLStatement = strSQLStatement & " AND [Host Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strHostName)
        End If
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            objConnectionObject = CreateObject("ADODB.Connection")
            blnConnection = OpenConnection(objConnectionObject, strDatabaseName)
        Else
            blnConnection = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnectionObject, strDatabaseName)
        End If

        If (blnConnection) Then
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                objRecordsetObject = CreateObject("ADODB.Recordset")
                blnRecordset = ARKWECommon.mGlob.OpenRecordSet(objRecordsetObject, "SELECT [VM Name] FROM " & strTableName & strSQLStatement, objConnectionObject, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnRecordset = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnectionObject, objRecordsetObject, "SELECT [VM Name] FROM " & strTableName & strSQLStatement)
            End If
            If blnRecordset Then
                Do While Not objRecordsetObject.EOF
                    ' Host-level rows have an empty VM name and are skipped here.
                    If Not String.IsNullOrEmpty(objRecordsetObject.Fields("VM Name").Value) Then

                        If Not lstVM.ContainsKey(objRecordsetObject.Fields("VM Name").Value) Then
                            ' The value is the host passed by the caller, so every VM from this
                            ' call maps to the same host.
                            lstVM.Add(objRecordsetObject.Fields("VM Name").Value, strHostName)
                        End If
                    End If
                    objRecordsetObject.MoveNext()
                Loop

                If ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access Then
                    ARKWECommon.mGlob.CloseRecordset(objRecordsetObject, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordsetObject)
                End If

            End If
            If ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access Then
                ARKWECommon.mGlob.CloseConnection(objConnectionObject)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
            End If
        End If
CleanUp:
        If ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access Then
            ARKWECommon.mGlob.CloseRecordset(objRecordsetObject, True)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordsetObject)
        End If

        If ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access Then
            ARKWECommon.mGlob.CloseConnection(objConnectionObject)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
        End If
        Exit Sub
ErrHandler:
        ErrDescription = Err.Description
        Resume CleanUp
    End Sub
#End Region

#Region "Get Selected Counter for a host"
    ''' <summary>
    ''' Loads the counters selected for a task, host and counter group from tblSelectedCounters into
    ''' lstCounters. Each entry is keyed by Counter Variable with Counter Name as the value. Because
    ''' the key is only the variable, a variable listed under two counter names keeps just the first
    ''' name read; GetPerformanceCounterFromDBForPerfReports keeps both. Errors are logged, and the
    ''' Finally block closes the recordset and connection on every path.
    ''' </summary>
    Public Sub GetPerformanceCounterFromDB(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strHost As String, ByVal strCounter As String, ByRef lstCounters As Dictionary(Of String, String))
        Dim blnConnection As Boolean
        Dim objConnectionObject As Object = Nothing
        Dim objRecordSetObject As Object = Nothing
        Dim blnRecordset As Boolean
        Dim strTableName As String = ""
        Dim strSQLStatement As String = ""
        Dim strTablePrefixName As String = ""
        blnConnection = False
        blnRecordset = False
        Dim strPerformanceCounterName As String = String.Empty

        Try
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
                strPerformanceCounterName = "MonitorInfo"
            End If
            strTableName = "[" & ADConnectionManager.GetSQLTablesName & strPerformanceCounterName & "tblSelectedCounters]"
            ' This table's task column is [Task Name] with a space, unlike [TaskName] in the
            ' schedule tables.
            strSQLStatement = " WHERE [Task Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
            ' The host and [Counters] filters are added only when the task name is not empty; with
            ' an empty task, only the task filter remains.
            If Not Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) Then strSQLStatement = strSQLStatement & " AND [Host Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strHost) & " AND [Counters] = " & Hyper_V_Suite_Common.mGlob.Quotes(strCounter)
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                objConnectionObject = CreateObject("ADODB.Connection")
                blnConnection = OpenConnection(objConnectionObject, strDatabaseName)
            Else
                blnConnection = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnectionObject, strDatabaseName)
            End If

            If blnConnection Then
                If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                    objRecordSetObject = CreateObject("ADODB.Recordset")
                    blnRecordset = ARKWECommon.mGlob.OpenRecordSet(objRecordSetObject, "SELECT [Counter Name], [Counter Variable],[Counters] FROM " & strTableName & strSQLStatement, objConnectionObject, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    blnRecordset = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnectionObject, objRecordSetObject, "SELECT [Counter Name], [Counter Variable],[Counters] FROM " & strTableName & strSQLStatement)
                End If
                If blnRecordset Then

                    Do While Not objRecordSetObject.EOF
                        ' Skips variables already in the dictionary, whether from an earlier row
                        ' or from the caller. This also keeps Add from throwing on duplicates.
                        If Not lstCounters.ContainsKey(objRecordSetObject.Fields("Counter Variable").Value) Then
                            lstCounters.Add(objRecordSetObject.Fields("Counter Variable").Value, objRecordSetObject.Fields("Counter Name").Value)
                        End If

                        objRecordSetObject.MoveNext()
                    Loop

                    If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                        ARKWECommon.mGlob.CloseRecordset(objRecordSetObject, True)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordSetObject)
                    End If
                End If

                If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                    ARKWECommon.mGlob.CloseConnection(objConnectionObject)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
                End If
            End If
        Catch ex As Exception
            ' Logs the exception message; the Finally block below still closes the objects.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor", "GetPerformanceCounterFromDB")
        Finally
            ' Runs after the normal-path closes too, so the recordset and connection helpers are
            ' called on every exit, including twice after success.
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                ARKWECommon.mGlob.CloseRecordset(objRecordSetObject, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordSetObject)
            End If
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                ARKWECommon.mGlob.CloseConnection(objConnectionObject)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
            End If
        End Try
    End Sub
#End Region

#Region "Get Selected Counter for performance reports"
    ''' <summary>
    ''' Runs the same query as GetPerformanceCounterFromDB, but results go into a list of
    ''' CounterCategoryClass items. CounterCategory comes from Counter Name and CounterName from
    ''' Counter Variable. An entry counts as a duplicate only when both fields match, so one
    ''' variable listed under two counter names yields two items.
    ''' </summary>
    Public Sub GetPerformanceCounterFromDBForPerfReports(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strHost As String, ByVal strCounter As String, ByRef lstCounters As List(Of CounterCategoryClass))
        Dim blnConnection As Boolean
        Dim objConnectionObject As Object = Nothing
        Dim objRecordSetObject As Object = Nothing
        Dim blnRecordset As Boolean
        Dim strTableName As String = ""
        Dim strSQLStatement As String = ""
        Dim strTablePrefixName As String = ""
        blnConnection = False
        blnRecordset = False
        Dim strPerformanceCounterName As String = String.Empty

        Try
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
                strPerformanceCounterName = "MonitorInfo"
            End If
            strTableName = "[" & ADConnectionManager.GetSQLTablesName & strPerformanceCounterName & "tblSelectedCounters]"
            strSQLStatement = " WHERE [Task Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
            If Not Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) Then strSQLStatement = strSQLStatement & " AND [Host Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strHost) & " AND [Counters] = " & Hyper_V_Suite_Common.mGlob.Quotes(strCounter)
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                objConnectionObject = CreateObject("ADODB.Connection")
                blnConnection = OpenConnection(objConnectionObject, strDatabaseName)
            Else
                blnConnection = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnectionObject, strDatabaseName)
            End If

            If blnConnection Then
                If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                    objRecordSetObject = CreateObject("ADODB.Recordset")
                    blnRecordset = ARKWECommon.mGlob.OpenRecordSet(objRecordSetObject, "SELECT [Counter Name], [Counter Variable],[Counters] FROM " & strTableName & strSQLStatement, objConnectionObject, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    blnRecordset = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnectionObject, objRecordSetObject, "SELECT [Counter Name], [Counter Variable],[Counters] FROM " & strTableName & strSQLStatement)
                End If
                If blnRecordset Then


                    Do While Not objRecordSetObject.EOF
                        ' Searches the whole list for each row, comparing both fields against the
                        ' current row's values. Example: with the list holding (category A, name
                        ' X), a row (A, X) is skipped while a row (B, X) is added.
                        Dim result = (From Counter In lstCounters Where Counter.CounterName = objRecordSetObject.Fields("Counter Variable").Value And Counter.CounterCategory = objRecordSetObject.Fields("Counter Name").Value).ToList()
                        If result.Count > 0 Then
                            'found
                        Else
                            'Not found
                            lstCounters.Add(New CounterCategoryClass With {.CounterCategory = objRecordSetObject.Fields("Counter Name").Value, .CounterName = objRecordSetObject.Fields("Counter Variable").Value})
                        End If
                        objRecordSetObject.MoveNext()
                    Loop

                    If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                        ARKWECommon.mGlob.CloseRecordset(objRecordSetObject, True)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordSetObject)
                    End If
                End If

                If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                    ARKWECommon.mGlob.CloseConnection(objConnectionObject)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
                End If
            End If
        Catch ex As Exception
            ' The log tag here is GetPerformanceCounterFromDB, the same tag used by the dictionary
            ' version.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor", "GetPerformanceCounterFromDB")
        Finally
            ' As in the dictionary version, these closes run on every exit, including after the
            ' normal-path closes.
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                ARKWECommon.mGlob.CloseRecordset(objRecordSetObject, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordSetObject)
            End If
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                ARKWECommon.mGlob.CloseConnection(objConnectionObject)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
            End If
        End Try
    End Sub
#End Region

#Region "Get Selected Counter for a VM"
    ''' <summary>
    ''' Per-VM counterpart of GetPerformanceCounterFromDB: the query also matches [VM Name]. Results
    ''' go into lstCounters keyed by Counter Variable with Counter Name as the value, and the first
    ''' row wins for a repeated variable. Exceptions are logged under GetVMPerformanceCounterFromDB.
    ''' </summary>
    Public Sub GetVMPerformanceCounterFromDB(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strHost As String, ByVal strVMName As String, ByVal strCounter As String, ByRef lstCounters As Dictionary(Of String, String))
        Dim blnConnection As Boolean
        Dim objConnectionObject As Object = Nothing
        Dim objRecordSetObject As Object = Nothing
        Dim blnRecordset As Boolean
        Dim strTableName As String = ""
        Dim strSQLStatement As String = ""
        Dim strTablePrefixName As String = ""
        blnConnection = False
        blnRecordset = False
        Dim strPerformanceCounterName As String = String.Empty

        Try
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
                strPerformanceCounterName = "MonitorInfo"
            End If
            strTableName = "[" & ADConnectionManager.GetSQLTablesName & strPerformanceCounterName & "tblSelectedCounters]"
            strSQLStatement = " WHERE [Task Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
            ' The host, VM and counter-group filters are appended together, and only when the task
            ' name is not empty. Example: task T1, host H1, VM V1 and group G give the task filter
            ' followed by [Host Name], [VM Name] and [Counters] conditions on those quoted values.
            If Not Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) Then strSQLStatement = strSQLStatement & " AND [Host Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strHost) & " AND [VM Name] =" & Hyper_V_Suite_Common.mGlob.Quotes(strVMName) & "  AND [Counters] = " & Hyper_V_Suite_Common.mGlob.Quotes(strCounter)
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                objConnectionObject = CreateObject("ADODB.Connection")
                blnConnection = OpenConnection(objConnectionObject, strDatabaseName)
            Else
                blnConnection = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnectionObject, strDatabaseName)
            End If

            If blnConnection Then


                If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                    objRecordSetObject = CreateObject("ADODB.Recordset")
                    blnRecordset = ARKWECommon.mGlob.OpenRecordSet(objRecordSetObject, "SELECT [Counter Name], [Counter Variable],[Counters] FROM " & strTableName & strSQLStatement, objConnectionObject, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    blnRecordset = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnectionObject, objRecordSetObject, "SELECT [Counter Name], [Counter Variable],[Counters] FROM " & strTableName & strSQLStatement)
                End If
                If blnRecordset Then
                    Do While Not objRecordSetObject.EOF
                        If Not lstCounters.ContainsKey(objRecordSetObject.Fields("Counter Variable").Value) Then
                            lstCounters.Add(objRecordSetObject.Fields("Counter Variable").Value, objRecordSetObject.Fields("Counter Name").Value)
                        End If
                        objRecordSetObject.MoveNext()
                    Loop
                    ' Recordset and connection are closed here on the normal path.
                    If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                        ARKWECommon.mGlob.CloseRecordset(objRecordSetObject, True)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordSetObject)
                    End If
                End If
                If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                    ARKWECommon.mGlob.CloseConnection(objConnectionObject)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor", "GetVMPerformanceCounterFromDB")
        End Try
    End Sub
#End Region

#Region "Get Selected Reports for a Host"
    ''' <summary>
    ''' Collects the report names scheduled for a task on the host itself and appends them to
    ''' lstReports, skipping names already in it. Errors jump to ErrHandler and end in CleanUp, as
    ''' in GetSelectedHosts.
    ''' </summary>
    Public Sub GetSelectedReports(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strhost As String, ByRef lstReports As List(Of String))
        On Error GoTo ErrHandler
        Dim objConnectionObject As Object = Nothing
        Dim objRecordsetObject As Object = Nothing
        Dim blnConnection As Boolean = False
        Dim blnRecordset As Boolean = False
        Dim strTablePrefixName As String = String.Empty
        Dim strTableName As String = ""
        Dim strSQLStatement As String = ""
        Dim ErrDescription As String
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
            strTablePrefixName = "MonitorInfo"
        End If
        strTableName = "[" & ADConnectionManager.GetSQLTablesName & strTablePrefixName & "tblScheduleTaskDetails]"
        strSQLStatement = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        ' The [VM Name] condition compares against Quotes applied to an empty string, which is how
        ' this query keeps to host-level rows rather than VM rows.
        If Not Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) Then strSQLStatement = strSQLStatement & " And [Host Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strhost) & " And [VM Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(String.Empty)
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            objConnectionObject = CreateObject("ADODB.Connection")
            blnConnection = OpenConnection(objConnectionObject, strDatabaseName)
        Else
            blnConnection = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnectionObject, strDatabaseName)
        End If
        If blnConnection Then
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                objRecordsetObject = CreateObject("ADODB.Recordset")
                blnRecordset = ARKWECommon.mGlob.OpenRecordSet(objRecordsetObject, "SELECT [Report Name] FROM " & strTableName & strSQLStatement, objConnectionObject, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnRecordset = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnectionObject, objRecordsetObject, "SELECT [Report Name] FROM " & strTableName & strSQLStatement)
            End If
            If blnRecordset Then
                Do While Not objRecordsetObject.EOF
                    ' List.Contains scans the whole list, so each row costs time in proportion to
                    ' its length. Names added by earlier calls are skipped too.
                    If Not lstReports.Contains(objRecordsetObject.Fields("Report Name").Value) Then
                        lstReports.Add(objRecordsetObject.Fields("Report Name").Value)
                    End If

                    objRecordsetObject.MoveNext()
                Loop
                If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                    ARKWECommon.mGlob.CloseRecordset(objRecordsetObject, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordsetObject)
                End If
            End If
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                ARKWECommon.mGlob.CloseConnection(objConnectionObject)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
            End If
        End If
' Runs on every exit, after the normal-path closes as well as after an error.
CleanUp:
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            ARKWECommon.mGlob.CloseRecordset(objRecordsetObject, True)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordsetObject)
        End If
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            ARKWECommon.mGlob.CloseConnection(objConnectionObject)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
        End If
        Exit Sub
ErrHandler:

        ErrDescription = Err.Description
        Resume CleanUp
    End Sub

#End Region

#Region "FindScheduleInterval"
    ''' <summary>
    ''' Reads a task's Interval and Unit from tblScheduleInterval into the ByRef arguments. When
    ''' several rows match, the last one read wins. When none match or the connection fails, both
    ''' arguments keep the values the caller passed in. Only the Access and MS SQL backends are
    ''' handled; any other value leaves blnConnection False, and the sub returns without a query.
    ''' </summary>
    Public Sub FindScheduleInterval(ByVal strDatabaseName As String, ByVal strTaskName As String, ByRef strIntervals As Integer, ByRef strUnits As String)
        Dim blnConnection As Boolean
        Dim objConnectionObject As Object = Nothing
        Dim objRecordSetObject As Object = Nothing
        Dim blnRecordset As Boolean
        Dim strTableName As String = String.Empty
        Dim strSQLStatement As String = String.Empty
        blnConnection = False
        blnRecordset = False
        Dim strMonitorName As String = String.Empty

        Try
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
                strMonitorName = "MonitorInfo"
            End If
            strTableName = "[" & ADConnectionManager.GetSQLTablesName & strMonitorName & "tblScheduleInterval]"
            strSQLStatement = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                objConnectionObject = CreateObject("ADODB.Connection")
                blnConnection = OpenConnection(objConnectionObject, strDatabaseName)
            ElseIf (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
                blnConnection = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnectionObject, strDatabaseName)
            End If
            If blnConnection Then
                If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                    objRecordSetObject = CreateObject("ADODB.Recordset")
                    blnRecordset = ARKWECommon.mGlob.OpenRecordSet(objRecordSetObject, "Select [Interval],[Unit] FROM" & strTableName & strSQLStatement, objConnectionObject, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
                    blnRecordset = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnectionObject, objRecordSetObject, "Select [Interval],[Unit] FROM" & strTableName & strSQLStatement)
                End If
                If blnRecordset Then
                    Do While Not objRecordSetObject.EOF
                        ' Field values are converted to Integer and String on assignment. A value
                        ' that cannot convert raises an exception, which is caught and logged
                        ' below, and values from earlier rows stay in place.
                        strIntervals = objRecordSetObject.Fields("Interval").Value
                        strUnits = objRecordSetObject.Fields("Unit").Value
                        objRecordSetObject.MoveNext()
                    Loop
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "Live Monitor", "FindScheduleInterval")
        End Try
    End Sub
#End Region

#Region "Get Complete SQL Table Name"
    ''' <summary>
    ''' Returns the table prefix for monitor-module tables: GetSQLTablesName, followed on MS SQL by
    ''' "CollectorInfo" when ReportName is "DataCollector". Any other report name adds nothing, and
    ''' on Access only the prefix is returned. Example: on MS SQL, "DataCollector" yields prefix
    ''' plus "CollectorInfo", while "Other" yields just the prefix. No return type is declared, so
    ''' callers receive the string typed as Object.
    ''' </summary>
    Public Function GetSQLTablePrefixNameForMonitor(ReportName As String)
        Dim strTablePrefixName As String = String.Empty
        Dim strVMmonitorViewer As String = String.Empty
        Try
            Select Case ReportName
                Case "DataCollector"
                    strVMmonitorViewer = "CollectorInfo"
            End Select
            ' IIf evaluates both branches before choosing one. Both are plain strings here, so
            ' that has no side effect.
            strTablePrefixName = ADConnectionManager.GetSQLTablesName & IIf(ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL, strVMmonitorViewer, "")
        Catch ex As Exception

        End Try
        ' If GetSQLTablesName throws, the exception is swallowed and the empty string set at the
        ' start is returned.
        Return strTablePrefixName
    End Function

#End Region

#Region "Open Connection"
    ''' <summary>
    ''' Opens an ADODB connection with the Jet OLE DB 4.0 provider, passing strDatabaseName to Open
    ''' as the data source, for example a database file path. Returns True only when Open completes;
    ''' any error is logged and returns False.
    ''' </summary>
    Public Function OpenConnection(ByRef objConnection As Object, ByVal strDatabaseName As String) As Boolean
        On Error GoTo ErrHandle

LoadLoop:
        OpenConnection = False
        ' A Nothing argument is replaced by a new ADODB.Connection, and because the parameter is
        ' ByRef the caller receives that new object.
        If objConnection Is Nothing Then
            objConnection = CreateObject("ADODB.Connection")
        End If
        If Not objConnection Is Nothing Then
            With objConnection
                ' The provider is set before Open, because Open uses it to interpret the
                ' data-source string.
                .Provider = "Microsoft.Jet.OLEDB.4.0"
                .Open(strDatabaseName)
            End With
            OpenConnection = True
        End If

        Exit Function

ErrHandle:
        OpenConnection = False
        ' The error number and description come from the Err object filled by the On Error jump.
        WriteToLog(Err.Number, Err.Description, "mGlobLive", "OpenConnection")
        ' Any error is logged and the connection is reported as not opened.
        Exit Function
    End Function
#End Region

#Region "Get Selected Reports for a VM"
    ''' <summary>
    ''' VM counterpart of GetSelectedReports: collects the report names scheduled for a task, host
    ''' and VM into lstReports, skipping names already present. The host and VM filters are added
    ''' only for a non-empty task name, and errors end in CleanUp like the other On Error routines.
    ''' </summary>
    Public Sub GetSelectedReportsForVM(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strhost As String, ByVal VMName As String, ByRef lstReports As List(Of String))
        On Error GoTo ErrHandler
        Dim objConnectionObject As Object = Nothing
        Dim objRecordsetObject As Object = Nothing
        Dim blnConnection As Boolean = False
        Dim blnRecordset As Boolean = False
        Dim strTablePrefixName As String = String.Empty
        Dim strTableName As String = ""
        Dim strSQLStatement As String = ""
        Dim ErrDescription As String
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
            strTablePrefixName = "MonitorInfo"
        End If
        strTableName = "[" & ADConnectionManager.GetSQLTablesName & strTablePrefixName & "tblScheduleTaskDetails]"
        strSQLStatement = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)

        If Not Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) Then strSQLStatement = strSQLStatement & " And [Host Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strhost) & "And [VM Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(VMName)
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            objConnectionObject = CreateObject("ADODB.Connection")
            blnConnection = OpenConnection(objConnectionObject, strDatabaseName)
        Else
            blnConnection = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnectionObject, strDatabaseName)
        End If
        If blnConnection Then
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                objRecordsetObject = CreateObject("ADODB.Recordset")
                blnRecordset = ARKWECommon.mGlob.OpenRecordSet(objRecordsetObject, "SELECT [Report Name] FROM " & strTableName & strSQLStatement, objConnectionObject, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnRecordset = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnectionObject, objRecordsetObject, "SELECT [Report Name] FROM " & strTableName & strSQLStatement)
            End If
            If blnRecordset Then
                Do While Not objRecordsetObject.EOF
                    If Not lstReports.Contains(objRecordsetObject.Fields("Report Name").Value) Then
                        lstReports.Add(objRecordsetObject.Fields("Report Name").Value)
                    End If

                    objRecordsetObject.MoveNext()
                Loop
                If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                    ARKWECommon.mGlob.CloseRecordset(objRecordsetObject, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordsetObject)
                End If
            End If
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                ARKWECommon.mGlob.CloseConnection(objConnectionObject)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
            End If
        End If
' As in the host version, these closes run on every exit, including after the normal-path closes.
CleanUp:
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            ARKWECommon.mGlob.CloseRecordset(objRecordsetObject, True)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordsetObject)
        End If
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            ARKWECommon.mGlob.CloseConnection(objConnectionObject)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
        End If
        Exit Sub
ErrHandler:

        ErrDescription = Err.Description
        Resume CleanUp
    End Sub
#End Region

#Region "Credentials For Host"
    ''' <summary>
    ''' Looks up the user name and password stored in tblHostsCredential for a task and host and
    ''' writes them to the ByRef arguments as stored. If several rows match, the last one read wins.
    ''' If none match, both arguments keep the caller's values. An error goes through ErrHandler to
    ''' CleanUp without being reported.
    ''' </summary>
    Public Sub GetCredentialsForHost(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strHost As String, ByRef strUser As String, ByRef strPwd As String)
        On Error GoTo ErrHandler
        Dim objConnectionObject As Object = Nothing
        Dim objRecordsetObject As Object = Nothing
        Dim blnConnection As Boolean = False
        Dim blnRecordset As Boolean = False
        Dim strTablePrefixName As String = String.Empty
        Dim strTableName As String = ""
        Dim strSQLStatement As String = ""
        Dim ErrDescription As String
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
            strTablePrefixName = "MonitorInfo"
        End If
        strTableName = "[" & ADConnectionManager.GetSQLTablesName & strTablePrefixName & "tblHostsCredential]"
        strSQLStatement = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)

        ' The host filter is added only when the task name is not empty.
        If Not Hyper_V_Suite_Common.mGlob.ISEmpty(strTaskName) Then strSQLStatement = strSQLStatement & " And [Host Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strHost)
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            objConnectionObject = CreateObject("ADODB.Connection")
            blnConnection = OpenConnection(objConnectionObject, strDatabaseName)
        Else
            blnConnection = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnectionObject, strDatabaseName)
        End If
        If blnConnection Then
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                objRecordsetObject = CreateObject("ADODB.Recordset")
                blnRecordset = ARKWECommon.mGlob.OpenRecordSet(objRecordsetObject, "SELECT [User Name],[Password] FROM " & strTableName & strSQLStatement, objConnectionObject, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                blnRecordset = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnectionObject, objRecordsetObject, "SELECT [User Name],[Password] FROM " & strTableName & strSQLStatement)
            End If
            If blnRecordset Then

                Do While Not objRecordsetObject.EOF
                    ' Values are copied as read, with no conversion or decoding in this routine.
                    strUser = objRecordsetObject.Fields("User Name").Value
                    strPwd = objRecordsetObject.Fields("Password").Value

                    objRecordsetObject.MoveNext()
                Loop

                If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                    ARKWECommon.mGlob.CloseRecordset(objRecordsetObject, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordsetObject)
                End If
            End If
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                ARKWECommon.mGlob.CloseConnection(objConnectionObject)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
            End If
        End If
CleanUp:
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            ARKWECommon.mGlob.CloseRecordset(objRecordsetObject, True)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordsetObject)
        End If
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            ARKWECommon.mGlob.CloseConnection(objConnectionObject)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnectionObject)
        End If
        Exit Sub
ErrHandler:

        ErrDescription = Err.Description
        Resume CleanUp
    End Sub

#End Region

#Region "Establish VirtualConnection"
    ''' <summary>
    ''' Opens a WMI scope on the host's root\virtualization namespace with the given credentials.
    ''' Example: host HV01 gives the path \\HV01\root\virtualization. msc is assigned before
    ''' Connect, so the caller gets the scope object even when connecting fails. Returns True only
    ''' when Connect succeeds and IsConnected reports True; exceptions such as access denied or an
    ''' unreachable host are logged and give False.
    ''' </summary>
    Public Function EstablishVirtualConnection(ByVal HostName As String, ByVal strUser As String, ByVal strPwd As String, ByRef msc As ManagementScope) As Boolean
        Dim blnConn As Boolean = False 'Yes Server is online that is Connected Now
        Dim mPath As ManagementPath = Nothing 'System Management Path with whole namespace
        Try
            Dim Options As New ConnectionOptions
            ' WMI refuses explicit user credentials on a connection to the local machine, so a
            ' non-empty user for the local host ends in the logged-exception path.
            Options.Username = strUser
            Options.Password = strPwd
            mPath = New ManagementPath("\\" + HostName + "\root\virtualization")
            msc = New System.Management.ManagementScope(mPath, Options)
            msc.Connect()
            If msc.IsConnected Then
                blnConn = True
            Else
                blnConn = False
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlobLive", "EstablishVirtualConnection")
        End Try
        Return blnConn
    End Function
#End Region

#Region "Establish Virtual V2 Connection"
    ''' <summary>
    ''' Same as EstablishVirtualConnection, but for the root\virtualization\v2 namespace. No return
    ''' type is declared, so the Boolean result reaches callers typed as Object.
    ''' </summary>
    Public Function EstablishVirtualV2Connection(ByVal HostName As String, ByVal strUser As String, ByVal strPwd As String, ByRef msc As ManagementScope)
        Dim blnConn As Boolean = False
        Dim mPath As ManagementPath = Nothing
        Try

            Dim Options As New ConnectionOptions
            Options.Username = strUser
            Options.Password = strPwd
            mPath = New ManagementPath("\\" + HostName + "\root\virtualization\v2")

            msc = New System.Management.ManagementScope(mPath, Options)
            msc.Connect()
            If msc.IsConnected Then
                blnConn = True
            Else
                blnConn = False
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlobLive", "EstablishVirtualV2Connection")
        End Try
        Return blnConn
    End Function
#End Region

    ''' <summary>
    ''' Fills Domains with the names of domains whose IsHost flag is "Y" in tblADDomains, appending
    ''' to the caller's list and skipping names it already holds. LoadADDomainList runs first on
    ''' every call, whatever the backend. The function returns True on every path, including after
    ''' an error is logged, so a failure shows only as fewer names added.
    ''' </summary>
    Public Function GetHostFromConfigurationSettings(ByRef Domains As List(Of String)) As Boolean
        On Error GoTo ErrHandle
        Dim objConnection As Object = Nothing
        Dim objRs As Object = Nothing
        Dim tvwDomain As New System.Windows.Forms.TreeNode
        Dim blnConn As Boolean = False
        Dim blnRS As Boolean = False
        Dim strTableName As String = String.Empty
        Dim blnReturn As Boolean = True
        Dim blnhost As Boolean = False
        ' On MS SQL the table becomes [<prefix>MainDBtblADDomains] in the database named by
        ' GetSQLDBName. On Access it is plain tblADDomains in the HyperVMain.lst file found
        ' through CurrentPath.
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
            strTableName = "MainDB"
        End If
        ADConnectionManager.LoadADDomainList()
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            objConnection = CreateObject("ADODB.Connection")
            objRs = CreateObject("ADODB.Recordset")
            blnConn = OpenConnection(objConnection, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
        ElseIf (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
            blnConn = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objConnection, ADConnectionManager.GetSQLDBName())
        End If
        If blnConn Then
            'Fecth Domain Details(Domain and Connection Credencial)
            If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
                ' DISTINCT over all columns removes only rows that are identical in every field;
                ' repeated domain names are filtered by the Contains check below.
                blnRS = ARKWECommon.mGlob.OpenRecordSet(objRs, "Select distinct * from tblADDomains", objConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            ElseIf (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.MSSQL) Then
                blnRS = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objConnection, objRs, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & strTableName & "tblADDomains]")
            End If
            If blnRS Then
                Do While Not objRs.EOF
                    ' Only the exact value "Y" counts as a host domain; any other value, such as
                    ' "N", is skipped.
                    blnhost = IIf(objRs.Fields("IsHost").Value = "Y", True, False)
                    If blnhost = True Then
                        If Not Domains.Contains(objRs.Fields("Domain Name").Value) Then
                            Domains.Add(objRs.Fields("Domain Name").Value)
                        End If
                    End If
                    objRs.MoveNext()
                Loop
            End If
        End If
CleanUp:
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            ARKWECommon.mGlob.CloseRecordset(objRs, True)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRs)
        End If
        ' Both branches return here, so execution never falls into ErrHandle. ErrHandle is reached
        ' only through the On Error jump, and it then resumes at CleanUp to close and return.
        If (ADConnectionManager.BackEndDatabase = gITEnumBackEndDatabase.Access) Then
            ARKWECommon.mGlob.CloseConnection(objConnection)
            Return blnReturn
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objConnection)
            Return blnReturn
        End If
ErrHandle:
        ' Logged under the name GetDomainsAD.
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Hyper-V Suite-mGlob", "GetDomainsAD")
        Resume CleanUp
    End Function


#Region "Make ChartCollection"
    ''' <summary>
    ''' Generic list wrapper for chart data. Add keeps at most size items by dropping the oldest
    ''' first, while AddItem and RemoveItem change the list without a limit and keep their own tally
    ''' in Count1. Example with size 3: adding a, b, c gives [a, b, c], and adding d then gives [b,
    ''' c, d]. Add trims only when the count equals size exactly, so once AddItem has grown the list
    ''' past size, Add keeps appending.
    ''' </summary>
    <Serializable(), System.Diagnostics.DebuggerDisplay("Count = {Count}")>
    Public Class ChartCollection(Of T)
        ''' <summary>
        ''' Shown by the debugger display, but only Clear writes it. Add, AddItem and RemoveItem
        ''' leave it unchanged, so it does not follow queue.Count.
        ''' </summary>
        Property Count As Integer
        ''' <summary>
        ''' Public, so callers can read or change the items directly; such changes bypass both
        ''' counters.
        ''' </summary>
        Public queue As List(Of T)
        ''' <summary>
        ''' Capacity limit used only by Add. With a size of 0, the first Add calls RemoveAt(0) on an
        ''' empty list, which throws ArgumentOutOfRangeException. A negative size fails in the List
        ''' constructor.
        ''' </summary>
        Private size As Integer
        Sub New(size As Integer)
            ' size also sets the initial capacity of the List.
            queue = New List(Of T)(size)
            Me.size = size
        End Sub

        Sub Add(obj As T)
            If queue.Count = size Then
                queue.RemoveAt(0)
                queue.Add(obj)
            Else
                queue.Add(obj)
            End If
        End Sub
        ''' <summary>
        ''' Tally of AddItem calls minus RemoveItem calls; Add does not change it.
        ''' </summary>
        Property Count1 As Integer
        Sub AddItem(obj As T)
            queue.Add(obj)
            Count1 += 1
        End Sub
        Sub RemoveItem(obj As T)
            queue.Remove(obj)
            ' Decremented even when obj was not in the list, because the result of Remove is not
            ' checked, so Count1 can differ from queue.Count.
            Count1 -= 1
        End Sub
        Sub Clear()
            ' Resets both counters together with the list.
            Count = 0 : Count1 = 0
            queue.Clear()
        End Sub
    End Class
#End Region

End Module
