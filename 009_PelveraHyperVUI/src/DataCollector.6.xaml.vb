' Builds the per-host database tables that store collected performance counters, writing to either
' an Access file or SQL Server according to ADConnectionManager.BackEndDatabase (0 selects
' Access). FormTableCreateQuery filters the event DataTable by host and report attribute, adds
' each matching report to lstReport, and passes the matching rows to the builder for the chosen
' back end. The SQL builder either adds missing Float columns to an existing table or creates the
' table with a fixed set of leading columns that depends on the report kind. SQL table names come
' from GetSQLTableName, which reads the shared field Astr_HostTableName, so that field must be set
' before any table is built. The remaining helpers report which reports have rows, check whether a
' table exists, list its columns or drop it, and most of them log failures through WriteToLog
' instead of rethrowing.
#Region "Imports"

Imports SELLETO_Hyper_ReporterAnalyzer
Imports SELLETO_Hyper_Monitor_Analyzer
Imports TaskScheduler
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports System.Management.Automation
Imports Hyper_V_Models
Imports Pelvera.Hyper_V.Monitor
Imports Pelvera.Hyper_V.Extensions
Imports Hyper_V_Suite_Common
Imports System.Data.OleDb
Imports PinvokeWindowsNative
Imports System.ComponentModel
Imports System.Management
Imports System.Data.Common
Imports System.Data
Imports System.ServiceProcess
Imports System.Windows.Interop
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Pelvera.Risk

#End Region

''' <summary>
''' Interaction logic for DataCollector.xaml
''' </summary>
Partial Public Class DataCollector
    Inherits System.Windows.Window

    #Region "Variables"
    ''' <summary>
    ''' Host-specific part of every SQL table name that GetSQLTableName builds. If it is still
    ''' Nothing, the concatenation treats it as empty, so the name runs straight from the prefix
    ''' parts into the "_tbl..." suffix.
    ''' </summary>
    Dim Astr_HostTableName As String



#End Region

    ''' <summary>
    ''' Astr_SQLColumnName is ByRef and collects the column definitions, which end up in the
    ''' executed DDL. Callers pass it empty. Each CounterVariable value becomes one Float column
    ''' with its dots removed, so "Pages.sec" becomes "[Pagessec] Float,". An existing table only
    ''' gets an ALTER for the columns it lacks; a new table gets a CREATE TABLE.
    ''' </summary>
    Private Sub FormTableCreateQueryForSQL(ByVal Astr_DBPath As String, ByVal Astr_HostName As String, ByRef Astr_SQLColumnName As String, ByVal ARows_EventTableColumns() As DataRow, ByVal Astr_Table As String)
        Dim Acp_Temp As List(Of String)
        Dim Acon_HyereV As Object
        Dim Astr_ColumnName As String
        Dim AstrTable_Name As String = ""
        Acon_HyereV = Nothing
        Acp_Temp = Nothing
        Astr_ColumnName = ""
        Dim Arow_Vm, Arow_Column As DataRow
        Try
            ' The name is built before the connection opens, so it always depends on
            ' Astr_HostTableName as it stands at this moment.
            AstrTable_Name = GetSQLTableName(Astr_Table, Astr_HostName)
            If OpenDBConnectionEx(Acon_HyereV, Astr_DBPath) Then
                If IsTableExistsInSQL(Acon_HyereV, AstrTable_Name) Then
                    ' The column list is read over a separate connection to the database that
                    ' SingleSQLDbName("DataCollector") names, not over Acon_HyereV. If that read
                    ' fails, Acp_Temp is Nothing, the Contains call below throws, the Catch logs
                    ' it, and the table is left unaltered.
                    Acp_Temp = GetAllColumnsNamesFromTableSQL(AstrTable_Name)
                    For Each Arow_Vm In ARows_EventTableColumns
                        ' Every row must have a CounterVariable column; a row without it throws,
                        ' and the whole table build is abandoned through the Catch.
                        Astr_ColumnName = Arow_Vm("CounterVariable").ToString()
                        If Astr_ColumnName.Contains(".") Then
                            Astr_ColumnName = Astr_ColumnName.Replace(".", "")
                        End If
                        ' Names are compared without regard to case, as SQL Server compares
                        ' column names, so a column that differs from the counter only by case is
                        ' not added again.
                        If Not Acp_Temp.Contains(Astr_ColumnName, StringComparer.OrdinalIgnoreCase) Then
                            ' The name is also added to Acp_Temp so that a counter repeated later
                            ' in the same batch is not put into the ALTER a second time.
                            Acp_Temp.Add(Astr_ColumnName)
                            Astr_SQLColumnName = Astr_SQLColumnName & "[" & Astr_ColumnName & "] Float,"
                        End If
                    Next
                    ' The ALTER runs only when at least one new column was found. When every
                    ' counter already exists, the string stays empty and no statement runs.
                    If Not String.IsNullOrEmpty(Astr_SQLColumnName) Then
                        Astr_SQLColumnName = Astr_SQLColumnName.TrimEnd(",")
                        ' All new columns go into one ALTER. The bracket lets "Add" join the list
                        ' without a space, for example "Alter Table [T]  Add[Pagessec]
                        ' Float,[Bytes] Float".
                        Acon_HyereV.execute("Alter Table [" & AstrTable_Name & "]  Add" & Astr_SQLColumnName & "", , adExecuteNoRecords)
                    End If
                Else
                    ' This assignment replaces whatever the caller passed. Host reports begin with
                    ' Counter Category, the four VM reports with VM Name, and any other report
                    ' (such as "VM Summary") with VM Name plus an nvarchar(max) Hard Disk Name
                    ' column.
                    If Astr_Table = "Host Memory" Or Astr_Table = "Host Processor" Or Astr_Table = "Host Network" Or Astr_Table = "Host Storage" Then
                        Astr_SQLColumnName = "[Domain Name] nvarchar(255),[Host Name] nvarchar(255),[Counter Category] nvarchar(255),[Instance Name] nvarchar(255),[Time Stamped Recorded] DateTime,"
                    ElseIf Astr_Table = "VM Memory" Or Astr_Table = "VM Processor" Or Astr_Table = "VM Network" Or Astr_Table = "VM Storage" Then
                        Astr_SQLColumnName = "[Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Instance Name] nvarchar(255),[Time Stamped Recorded] DateTime,"
                    Else
                        Astr_SQLColumnName = "[Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255),[Time Stamped Recorded] DateTime,[Hard Disk Name] nvarchar(max),"
                    End If
                    For Each Arow_Column In ARows_EventTableColumns
                        Astr_ColumnName = Arow_Column("CounterVariable").ToString()
                        If Astr_ColumnName.Contains(".") Then
                            Astr_ColumnName = Astr_ColumnName.Replace(".", "")
                        End If
                        ' Counters can repeat, and two names can become equal once the dots are
                        ' removed ("a.b" and "ab"). Skipping names already in the list, whatever
                        ' their case, keeps CREATE TABLE free of duplicate columns.
                        If Astr_SQLColumnName.IndexOf("[" & Astr_ColumnName & "] Float", StringComparison.OrdinalIgnoreCase) >= 0 Then
                            Continue For
                        End If
                        Astr_SQLColumnName = Astr_SQLColumnName & "[" & Astr_ColumnName & "] Float,"
                    Next
                    ' The fixed prefix already ends in a comma, so even with no counters the trim
                    ' leaves a valid column list.
                    Astr_SQLColumnName = Astr_SQLColumnName.TrimEnd(",")
                    Acon_HyereV.execute("Create Table [" & AstrTable_Name & "](" & Astr_SQLColumnName & ")", , adExecuteNoRecords)
                End If
            End If
        Catch ex As Exception
            ' The error is logged and swallowed, so the caller cannot tell whether the table was
            ' created or altered.
            WriteToLog(Err.Number, Err.Description, "Hyper-V_Suite-Main-DataCollector", "FormTableCreateQueryForSQL")
        Finally
            ' The connection is closed on every path where OpenDBConnectionEx left a non-Nothing
            ' object, including when it returned False or a statement threw.
            If Acon_HyereV IsNot Nothing Then
                CloseDBConnectionEx(Acon_HyereV)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs once for each report named by GetHostReportList. The filter matches on HostName and
    ''' Attributes only, so rows with or without a VM name both count toward a report.
    ''' </summary>
    Private Sub FormTableCreateQuery(ByVal Astr_DBPath As String, ByVal Astr_HostName As String, ByVal ATable_EventTable As DataTable)
        Dim Tlst_ReportList As New List(Of String)
        Dim Astr_SQLColumnName As String
        Dim Astr_ConditionSelect As String = ""
        Astr_SQLColumnName = ""
        Dim Arows_SelectedChildItems As DataRow()
        Try
            GetHostReportList(Tlst_ReportList)
            For Each Astr_Report As String In Tlst_ReportList
                Arows_SelectedChildItems = Nothing
                Astr_ConditionSelect = ""
                ' The column string is ByRef in both builders and grows inside them. Resetting it
                ' for each report keeps one report's columns out of the next table's definition.
                Astr_SQLColumnName = String.Empty
                Astr_ConditionSelect = "HostName ='" & Astr_HostName & "' And  Attributes = '" & Astr_Report & "'"
                Arows_SelectedChildItems = ATable_EventTable.Select(Astr_ConditionSelect)
                If Arows_SelectedChildItems.Length > 0 Then
                    ' The report is listed before its table is built, so it stays in lstReport
                    ' even when the build fails. Nothing here clears the list, so repeated calls
                    ' add to it.
                    lstReport.Add(Astr_Report)
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                        FormTableCreateQueryForMDB(Astr_DBPath, Astr_SQLColumnName, Arows_SelectedChildItems, Astr_Report)
                    Else
                        FormTableCreateQueryForSQL(Astr_DBPath, Astr_HostName, Astr_SQLColumnName, Arows_SelectedChildItems, Astr_Report)
                    End If
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "GetSelectedReportFromDataTable")
        End Try
    End Sub

    ''' <summary>
    ''' Checks only the four host reports. Requiring VMName = '' counts only rows with an empty VM
    ''' name, so VM rows on the same host do not mark a host report as selected. Results are
    ''' appended to Alst_Reports, which is not cleared first.
    ''' </summary>
    Private Sub GetSelectedReportForHost(ByRef Alst_Reports As List(Of String), ByVal Astr_HostName As String, ByVal ATable_EventTable As DataTable)
        Dim Tlst_ReportList As New List(Of String)
        Dim Astr_ConditionSelect As String = ""
        Dim Arows_SelectedChildItems As DataRow()
        Try
            Tlst_ReportList.Add("Host Memory")
            Tlst_ReportList.Add("Host Processor")
            Tlst_ReportList.Add("Host Network")
            Tlst_ReportList.Add("Host Storage")
            For Each Astr_Report As String In Tlst_ReportList
                Arows_SelectedChildItems = Nothing
                Astr_ConditionSelect = ""
                Astr_ConditionSelect = "HostName ='" & Astr_HostName & "' And VMName = '" & String.Empty & "' And Attributes = '" & Astr_Report & "'"
                Arows_SelectedChildItems = ATable_EventTable.Select(Astr_ConditionSelect)
                If Arows_SelectedChildItems.Length > 0 Then
                    Alst_Reports.Add(Astr_Report)
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "GetSelectedReportForHost")
        End Try
    End Sub

    ''' <summary>
    ''' Checks the four VM reports plus "VM Summary" for a single VM. Single quotes in the VM name
    ''' are doubled, so "O'Neil" is filtered as 'O''Neil' and the expression still parses.
    ''' </summary>
    Private Sub GetSelectedReportForVM(ByRef Alst_Reports As List(Of String), ByVal Astr_HostName As String, ByVal Astr_VMName As String, ByVal ATable_EventTable As DataTable)
        Dim Tlst_ReportList As New List(Of String)
        Dim Astr_ConditionSelect As String = ""
        Dim Arows_SelectedChildItems As DataRow()
        Try
            Tlst_ReportList.Add("VM Memory")
            Tlst_ReportList.Add("VM Processor")
            Tlst_ReportList.Add("VM Network")
            Tlst_ReportList.Add("VM Storage")
            Tlst_ReportList.Add("VM Summary")
            For Each Astr_Report As String In Tlst_ReportList
                Arows_SelectedChildItems = Nothing
                Astr_ConditionSelect = ""
                Astr_ConditionSelect = "HostName ='" & Astr_HostName & "' And VMName = '" & Astr_VMName.Replace("'", "''") & "' And Attributes = '" & Astr_Report & "'"
                Arows_SelectedChildItems = ATable_EventTable.Select(Astr_ConditionSelect)
                If Arows_SelectedChildItems.Length > 0 Then
                    Alst_Reports.Add(Astr_Report)
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "GetSelectedReportForHost")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same filter as FormTableCreateQuery but only collects the names of matching reports
    ''' and builds no tables. Astr_SQLColumnName is reset on each pass but is never used.
    ''' </summary>
    Private Sub GetSelectedReportFromDataTable(ByRef Alst_Reports As List(Of String), ByVal Astr_HostName As String, ByVal ATable_EventTable As DataTable)
        Dim Tlst_ReportList As New List(Of String)
        Dim Astr_SQLColumnName As String
        Dim Astr_ConditionSelect As String = ""
        Astr_SQLColumnName = ""
        Dim Arows_SelectedChildItems As DataRow()
        Try
            GetHostReportList(Tlst_ReportList)
            For Each Astr_Report As String In Tlst_ReportList
                Arows_SelectedChildItems = Nothing
                Astr_ConditionSelect = ""
                Astr_SQLColumnName = String.Empty
                Astr_ConditionSelect = "HostName ='" & Astr_HostName & "' And  Attributes = '" & Astr_Report & "'"
                Arows_SelectedChildItems = ATable_EventTable.Select(Astr_ConditionSelect)
                If Arows_SelectedChildItems.Length > 0 Then
                    Alst_Reports.Add(Astr_Report)
                End If
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Data Collector", "GetSelectedReportFromDataTable")
        End Try
    End Sub

    ''' <summary>
    ''' Maps a report name to its unprefixed Access table name. Any report not listed leaves the
    ''' local unassigned, so the function returns Nothing.
    ''' </summary>
    Private Function GetTableName(ByVal Astr_Report As String) As String
        Dim Astr_TableName As String
        Select Case Astr_Report
            Case "Host Memory"
                Astr_TableName = "tblHostMonitorMemory"
            Case "Host Processor"
                Astr_TableName = "tblHostMonitorProcessor"
            Case "Host Network"
                Astr_TableName = "tblHostMonitorNetwork"
            Case "Host Storage"
                Astr_TableName = "tblHostMonitorStorage"
            Case "VM Memory"
                Astr_TableName = "tblVMMonitorMemory"
            Case "VM Processor"
                Astr_TableName = "tblVMMonitorProcessor"
            Case "VM Network"
                Astr_TableName = "tblVMMonitorNetwork"
            Case "VM Storage"
                Astr_TableName = "tblVMMonitorStorage"
            Case "VM Summary"
                Astr_TableName = "tblVMSummaryMonitor"
        End Select
        Return Astr_TableName
    End Function

    ''' <summary>
    ''' Each name is the common SQL table prefix, then the DataCollector resource name, then
    ''' Astr_HostTableName, then a suffix fixed by the report. With parts "P", "R" and "H1", "Host
    ''' Memory" gives "PRH1_tblHostMonitorMemory". An unknown report returns "".
    ''' </summary>
    Private Function GetSQLTableName(ByVal Astr_Report As String, ByVal Astr_HostName As String) As String
        Dim Astr_TableName As String = ""
        Select Case Astr_Report
            Case "Host Memory"
                Astr_TableName = Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & Astr_HostTableName & "_tblHostMonitorMemory"
            Case "Host Processor"
                Astr_TableName = Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & Astr_HostTableName & "_tblHostMonitorProcessor"
            Case "Host Network"
                Astr_TableName = Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & Astr_HostTableName & "_tblHostMonitorNetwork"
            Case "Host Storage"
                Astr_TableName = Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & Astr_HostTableName & "_tblHostMonitorStorage"
            Case "VM Memory"
                Astr_TableName = Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & Astr_HostTableName & "_tblVMMonitorMemory"
            Case "VM Processor"
                Astr_TableName = Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & Astr_HostTableName & "_tblVMMonitorProcessor"
            Case "VM Network"
                Astr_TableName = Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & Astr_HostTableName & "_tblVMMonitorNetwork"
            Case "VM Storage"
                Astr_TableName = Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & Astr_HostTableName & "_tblVMMonitorStorage"
            Case "VM Summary"
                Astr_TableName = Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & mGlob.GObj_Monitor_DataHandler.GetTableResName("DataCollector") & Astr_HostTableName & "_tblVMSummaryMonitor"
        End Select
        Return Astr_TableName
    End Function

    ''' <summary>
    ''' Any error after On Error jumps to L0, and the function returns False. The success path
    ''' returns True before reaching L0, so the cleanup there runs only after a failure.
    ''' </summary>
    Public Function ZapTable(ByVal Astr_TableName As String, ByVal Astr_DbName As String) As Boolean
        On Error GoTo L0
        Dim Acon_Db As Object = CreateObject("ADODB.Connection")
        mGloblive.OpenConnection(Acon_Db, Astr_DbName)
        ' The opening bracket delimits the name, so the missing space after DROP TABLE is still
        ' valid. Brackets also allow names that contain spaces.
        Acon_Db.Execute("DROP TABLE[" & Astr_TableName & "]", , adExecuteNoRecords)
        CloseConnection(Acon_Db)
        Return True
L0:
        ' ADO State 0 means closed. The connection is closed only if it was opened before the
        ' failure.
        If Acon_Db IsNot Nothing AndAlso Acon_Db.State <> 0 Then CloseConnection(Acon_Db)
        Return False
    End Function

    ''' <summary>
    ''' The name is concatenated without brackets, so the caller must pass it in a form SQL accepts
    ''' as written. The result is False if the connection fails to open or the DROP throws.
    ''' </summary>
    Public Function ZapTableSQL(ByVal Astr_TableName As String, ByVal Astr_DbName As String) As Boolean
        Dim Abln_Result As Boolean
        Dim Acon_Db As Object = Nothing
        Try
            If OpenDBConnectionEx(Acon_Db, Astr_DbName) Then
                Acon_Db.Execute("DROP TABLE " & Astr_TableName, , adExecuteNoRecords)
                Abln_Result = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Hyper-V_Suite-Main-DataCollector", "ZapSQLTable")
        Finally
            If Acon_Db IsNot Nothing Then
                CloseDBConnectionEx(Acon_Db)
            End If
        End Try
        Return Abln_Result
    End Function

    ''' <summary>
    ''' Opens its own Jet 4.0 connection and walks the ADOX catalog, counting only entries of type
    ''' "TABLE" whose name equals Astr_TableName. An empty path returns False without opening
    ''' anything. There is no Try, so an open or catalog failure reaches the caller. Astr_TableName
    ''' is ByRef but is never changed.
    ''' </summary>
    Private Function IsTableExistsInMDB(ByVal Astr_DBPath As String, ByRef Astr_TableName As String) As Boolean
        Dim Acat_Catalog As Object
        Dim Acon_Db As Object = Nothing
        Dim Atbl_Table As Object
        Dim Abln_Exists As Boolean = False
        If Len(Astr_DBPath) <> 0 Then
            Acat_Catalog = CreateObject("ADOX.Catalog")
            Atbl_Table = CreateObject("ADOX.Table")
            Acon_Db = CreateObject("ADODB.Connection")
            Acon_Db.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Astr_DBPath)
            Acat_Catalog.ActiveConnection = Acon_Db
            ' The loop does not stop at the first match; it only ever sets the flag to True.
            For Each Atbl_Table In Acat_Catalog.Tables
                If Atbl_Table.Type = "TABLE" AndAlso Atbl_Table.Name = Astr_TableName Then
                    Abln_Exists = True
                End If
            Next
            Acat_Catalog = Nothing
            Atbl_Table = Nothing
            CloseConnection(Acon_Db)
            Acon_Db = Nothing
        End If
        Return Abln_Exists
    End Function

    ''' <summary>
    ''' Runs on the caller's already open connection. sys.objects is searched by name only, so a
    ''' view or other object with the same name also counts as existing, whatever its schema.
    ''' </summary>
    Private Function IsTableExistsInSQL(ByVal Acon_Db As Object, ByRef Astr_TableName As String) As Boolean
        Dim Ars_Record As Object = Nothing
        Dim Astr_SQL As String
        Dim Abln_Exists As Boolean = False
        Ars_Record = CreateObject("ADODB.Recordset")
        Astr_SQL = "Select count(*) as FldCount from sys.objects where name = " & Quotes(Astr_TableName)
        Ars_Record = Acon_Db.Execute(Astr_SQL)
        ' A nonzero State means the query returned an open recordset. Otherwise the result stays
        ' False.
        If Ars_Record.state Then
            If Ars_Record("FldCount").Value = 0 Then
                Abln_Exists = False
            ElseIf Ars_Record("FldCount").Value > 0 Then
                Abln_Exists = True
            End If
        End If
        ' Without a Try, an exception from Execute skips this close and propagates to the caller.
        CloseRecordsetEx(Ars_Record)
        Return Abln_Exists
    End Function

    ''' <summary>
    ''' Needs an ADO connection that is open (State 1). It opens a separate OleDb connection from
    ''' that connection's ConnectionString. It returns Nothing when the connection is not open or
    ''' any step fails, and otherwise returns one entry per column of the table.
    ''' </summary>
    Private Function GetAllColumnsFromTableMDB(ByRef Acon_Db As Object, ByVal Astr_TableName As String) As List(Of String)
        Dim Acmd_Command As OleDbCommand
        Dim Acon_OleDb As OleDbConnection
        Dim Ardr_Reader As OleDbDataReader
        Dim Alst_Columns As List(Of String) = Nothing
        Acmd_Command = Nothing
        Ardr_Reader = Nothing
        Acon_OleDb = Nothing
        Try
            If Acon_Db IsNot Nothing AndAlso Acon_Db.State = ConnectionState.Open Then
                Acon_OleDb = New OleDbConnection(CStr(Acon_Db.ConnectionString))
                Acon_OleDb.Open()
                ' The query text only supplies the result schema; no rows are read. CommandTimeout
                ' 0 removes the time limit, and the unbracketed name must be valid as written.
                Acmd_Command = New OleDbCommand("SELECT * FROM " & Astr_TableName, Acon_OleDb)
                Acmd_Command.CommandTimeout = 0
                Ardr_Reader = Acmd_Command.ExecuteReader()
                Dim Acol_ColumnName As DataColumn
                Dim Atbl_Schema As DataTable = Ardr_Reader.GetSchemaTable()
                Alst_Columns = New List(Of String)
                ' GetSchemaTable has one row per result column, and its ColumnName field holds
                ' that column's name.
                Acol_ColumnName = Atbl_Schema.Columns("ColumnName")
                For Each Arow_Column As DataRow In Atbl_Schema.Rows
                    Alst_Columns.Add(Arow_Column(Acol_ColumnName).ToString())
                Next
                Acmd_Command.Dispose()
                Acon_OleDb.Close()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "GetAllColumnsFromTableMDB")
        Finally
            If Ardr_Reader IsNot Nothing Then
                Ardr_Reader.Close()
                Ardr_Reader = Nothing
            End If
            If Acmd_Command IsNot Nothing Then
                Acmd_Command.Dispose()
            End If
            If Acon_OleDb IsNot Nothing Then
                Acon_OleDb.Close()
                Acon_OleDb = Nothing
            End If
        End Try
        Return Alst_Columns
    End Function

    ''' <summary>
    ''' Reads column names through a parameterized query on information_schema.columns, filtered by
    ''' table name only. Same-named tables in different schemas therefore have their columns merged.
    ''' A missing table returns an empty list; a failed open or query returns Nothing.
    ''' </summary>
    Private Function GetAllColumnsNamesFromTableSQL(ByVal Astr_TableName As String) As List(Of String)
        Dim Acon_SQL As SqlConnection
        Dim Acmd_Command As SqlCommand = Nothing
        Dim Ardr_Reader As SqlDataReader = Nothing
        Dim Alst_Columns As List(Of String) = Nothing
        Dim Astr_DBName As String = ""
        Try
            Astr_DBName = mGlob.GObj_Monitor_DataHandler.SingleSQLDbName("DataCollector")
            If OpenSQLConnection(Acon_SQL, Astr_DBName) AndAlso Acon_SQL.State = ConnectionState.Open Then
                Acmd_Command = New SqlCommand("SELECT COLUMN_NAME FROM information_schema.columns WHERE TABLE_NAME=@TableName", Acon_SQL)
                ' If() turns a Nothing name into an empty string, which matches no table and
                ' produces an empty list.
                Acmd_Command.Parameters.AddWithValue("@TableName", If(Astr_TableName, String.Empty))
                Ardr_Reader = Acmd_Command.ExecuteReader()
                Alst_Columns = New List(Of String)
                While Ardr_Reader.Read()
                    Alst_Columns.Add(Ardr_Reader(0).ToString())
                End While
                Acmd_Command.Dispose()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Hyper-V_Suite-Main-DataCollector", "GetAllColumnsNamesFromTableSQL")
        Finally
            If Ardr_Reader IsNot Nothing Then
                Ardr_Reader.Close()
                Ardr_Reader = Nothing
            End If
            If Acmd_Command IsNot Nothing Then
                Acmd_Command.Dispose()
            End If
            If Acon_SQL IsNot Nothing Then
                ' The Finally block closes the reader, command and connection on every path,
                ' including after a logged exception.
                CloseSQLConnection(Acon_SQL, False)
            End If
        End Try
        Return Alst_Columns
    End Function

    ''' <summary>
    ''' PreviewKeyDown is a tunnelling event, so Escape closes the window before the focused child
    ''' control sees the key. Any exception during Close is swallowed.
    ''' </summary>
    Private Sub DataCollector_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            If e.Key = System.Windows.Input.Key.Escape Then
                Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
