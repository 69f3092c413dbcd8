' Builds summarized performance report tables for a host or its virtual machines. CollectData
' copies its arguments into fields, resets the per-run lists and shows a modal ProcessingDialog
' that is given this object as its data collector. PrepareReport reads those fields together with
' Counters, lstReport, ISFromVM and lstHost or lstVM, which CollectData does not set, so they must
' be assigned through the properties first. For each report type PrepareReport first calls
' CheckAndCreateDBForReport, which creates the target table and returns its name by reference,
' then hands that name to a matching collect, aggregate or summarize method, and finally closes
' the dialog.
Imports Hyper_V_Suite_Common
Imports System.Management
Imports System.Data.SqlClient
Imports OleDb

Partial Public Class PerformanceReport : Inherits DataCollectionBase

#Region " \ ---------------- CONSTANT(S) ---------------- "

    Public Const adExecuteNoRecords As Int16 = 128
    ''' <summary>
    ''' Passed as the module argument of the log entries written by CheckAndCreateDBForReport.
    ''' </summary>
    Private Const MODULE_NAME As String = "DataCollection-PerformanceReports"

#End Region

#Region " \ ---------------- MODULE LEVEL VARIABLE(S) ---------------- "
    Private _valuelist As List(Of KeyValuePair(Of String, Double))
    Private mstrHostName As String

    Private mstrVMName As String

    ''' <summary>
    ''' Chooses the VM path: PrepareReport passes lstVM instead of lstHost, and
    ''' CheckAndCreateDBForReport adds a [VM Name] column.
    ''' </summary>
    Private blnFromVM As Boolean
    ''' <summary>
    ''' Keys are counter paths that CheckAndCreateDBForReport turns into numeric column names.
    ''' Values are matched by prefix against report names in the Day of week case.
    ''' </summary>
    Private _Counters As Dictionary(Of String, String)
    Private _CounterInstance As List(Of CounterInstance)
    Private _TaskName As String
    ''' <summary>
    ''' Data handed to the collector methods when ISFromVM is False; lstVM below is handed over when
    ''' it is True.
    ''' </summary>
    Private _lstHost As List(Of PerformanceCollection)
    Private _lstVM As List(Of PerformanceCollection)

    ''' <summary>
    ''' Only the keys are read, in the Day of week case, where each key becomes the report name of
    ''' its own table.
    ''' </summary>
    Private _lstReport As Dictionary(Of String, String)

    Private _SelectedCounterCategory As String
    Public Property lstReport() As Dictionary(Of String, String)
        Get
            Return _lstReport
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _lstReport = value
        End Set
    End Property

    Public Property lstHost() As List(Of PerformanceCollection)
        Get
            Return _lstHost
        End Get
        Set(ByVal value As List(Of PerformanceCollection))
            _lstHost = value
        End Set
    End Property

    Public Property lstVM() As List(Of PerformanceCollection)
        Get
            Return _lstVM
        End Get
        Set(ByVal value As List(Of PerformanceCollection))
            _lstVM = value
        End Set
    End Property

    Public Property Valuelist() As List(Of KeyValuePair(Of String, Double))
        Get
            Return _valuelist
        End Get
        Set(ByVal value As List(Of KeyValuePair(Of String, Double)))
            _valuelist = value
        End Set
    End Property
    Public Property HostName() As String

        Get
            Return mstrHostName
        End Get

        Set(ByVal Value As String)

            mstrHostName = Value

        End Set

    End Property
    Public Property VMName() As String

        Get
            Return mstrVMName
        End Get

        Set(ByVal Value As String)

            mstrVMName = Value

        End Set

    End Property
    Public Property ISFromVM() As Boolean

        Get
            Return blnFromVM
        End Get

        Set(ByVal Value As Boolean)

            blnFromVM = Value

        End Set

    End Property

    Public Property Counters() As Dictionary(Of String, String)
        Get
            Return _Counters
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _Counters = value
        End Set
    End Property


    Public Property CounterInstance() As List(Of CounterInstance)
        Get
            Return _CounterInstance
        End Get
        Set(ByVal value As List(Of CounterInstance))
            _CounterInstance = value
        End Set
    End Property
    Public Property TaskName() As String
        Get
            Return _TaskName
        End Get
        Set(ByVal value As String)
            _TaskName = value
        End Set
    End Property
    Public Property SelectedCounterCategory() As String
        Get
            Return _SelectedCounterCategory
        End Get
        Set(ByVal value As String)
            _SelectedCounterCategory = value
        End Set
    End Property

#End Region

#Region " \ ---------------- WITH EVENTS OBJECT(S) ---------------- "

    ''' <summary>
    ''' Created by CollectData and used by PrepareReport, so PrepareReport depends on CollectData
    ''' having run first in this instance.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDialog

#End Region

#Region " \ ---------------- MODULE LEVEL FIELD(S) ---------------- "

    ''' <summary>
    ''' Run settings copied from the CollectData arguments; PrepareReport reads ReportName,
    ''' ReportType, PerformanceDB, CompareField and InstanceName from here.
    ''' </summary>
    Private dtStartDate As Date
    Private dtEndDate As Date
    Private PerformanceDB As String
    Private CollectDB As String
    Private ReportName As String
    Private CompareField As String
    Private InstanceName As String
    Private ReportType As String

#End Region

#Region " \ ---------------- FUNCTION(S) ---------------- "

#Region " \ ---------------- PUBLIC FUNCTION(S) ---------------- "

    ''' <summary>
    ''' Stores the run settings, gives CounterInstance and Valuelist new empty lists, and then
    ''' blocks in ShowDialog until the dialog is closed. PrepareReport's CloseDialog call is one way
    ''' that happens. The progress form is disposed only after ShowDialog returns.
    ''' </summary>
    Public Sub CollectData(ByVal strReportName As String, ByVal strCompareField As String, ByVal strInstanceName As String, ByVal strReportType As String, ByVal strDatabaseName As String, ByVal strCollectorDB As String, ByVal StartDate As Date, ByVal EndDate As Date)
        dtStartDate = StartDate
        dtEndDate = EndDate
        CollectDB = strCollectorDB
        PerformanceDB = strDatabaseName
        ReportName = strReportName
        CompareField = strCompareField
        InstanceName = strInstanceName
        ' New lists on each call keep entries from an earlier run out of this one.
        CounterInstance = New List(Of CounterInstance)
        ReportType = strReportType
        Valuelist = New List(Of KeyValuePair(Of String, Double))
        objProcessingDlg = New ProcessingDialog
        Dim objForm = New frmProgressDialog
        objProcessingDlg.ProgressDialog = objForm
        ' Lets the dialog call back into this object.
        objProcessingDlg.DataCollectorObject = Me
        objProcessingDlg.IsScheduleMode = False
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = True
        objProcessingDlg.ShowDialog()
        objForm.Dispose()
    End Sub

    ''' <summary>
    ''' Runs one summarization, chosen by ReportType. Each case uses the same pattern: create the
    ''' table with a "Summarize(...)" column label, then call the VM Summary variant when ISFromVM
    ''' is True and ReportName equals "VM Summary" ignoring case, or the general method otherwise.
    ''' If ReportType matches no case, no table is created and the dialog is still closed.
    ''' </summary>
    Public Sub PrepareReport()
        objProcessingDlg.EnableCancelButton(True)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ' Filled ByRef by CheckAndCreateDBForReport. It stays empty if that call fails before the
        ' name is assigned, and the collector still receives it.
        Dim sTableName As String = ""
        Select Case ReportType
            Case "Every 15 minutes of the day"
                CheckAndCreateDBForReport(ReportName, PerformanceDB, ReportType, Counters, sTableName, "Summarize(By Every 15 minutes of the day)")
                If ISFromVM = True Then
                    If (String.Equals(ReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase)) Then
                        CollectVMSummaryFifteenMinutesofDay(sTableName, ReportName, ISFromVM, lstVM)
                    Else
                        CollectFifteenMinutesofDay(sTableName, ReportName, ISFromVM, lstVM)
                    End If
                Else
                    CollectFifteenMinutesofDay(sTableName, ReportName, ISFromVM, lstHost)
                End If
            Case "Every Half hour of the day"
                CheckAndCreateDBForReport(ReportName, PerformanceDB, ReportType, Counters, sTableName, "Summarize(By Every Half hour of the day)")
                If ISFromVM = True Then
                    If (String.Equals(ReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase)) Then
                        CollectVMSummaryHalfanHourofDay(sTableName, ReportName, ISFromVM, lstVM)
                    Else
                        CollectHalfanHourofDay(sTableName, ReportName, ISFromVM, lstVM)
                    End If
                Else
                    CollectHalfanHourofDay(sTableName, ReportName, ISFromVM, lstHost)
                End If
            Case "Every Hour of the day"
                CheckAndCreateDBForReport(ReportName, PerformanceDB, ReportType, Counters, sTableName, "Summarize(By Every Hour of the day)")
                If ISFromVM = True Then
                    If (String.Equals(ReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase)) Then
                        CollectVMSummaryHourofDay(sTableName, ReportName, ISFromVM, lstVM)
                    Else
                        CollectHourofDay(sTableName, ReportName, ISFromVM, lstVM)
                    End If
                Else
                    CollectHourofDay(sTableName, ReportName, ISFromVM, lstHost)
                End If
            ' Day and Do Not Summarize pass CompareField and InstanceName to their methods; the
            ' time-slot reports do not.
            Case "Day"
                CheckAndCreateDBForReport(ReportName, PerformanceDB, ReportType, Counters, sTableName, "Summarize(By Day)")
                If ISFromVM = True Then
                    If (String.Equals(ReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase)) Then
                        AggregateVMSummaryByDaily(ReportName, CompareField, InstanceName, ISFromVM, sTableName, lstVM)
                    Else
                        AggregateByDaily(ReportName, CompareField, InstanceName, ISFromVM, sTableName, lstVM)
                    End If
                Else
                    AggregateByDaily(ReportName, CompareField, InstanceName, ISFromVM, sTableName, lstHost)
                End If
            ' The only case that builds several tables: one for each key of lstReport, each with
            ' only the counters whose value starts with that key. ReportName is overwritten on
            ' each pass, so afterwards it holds the last key. An empty lstReport creates nothing.
            Case "Day of week"
                Dim key As String
                For Each key In lstReport.Keys
                    ReportName = key
                    ' Only the counters of the current report are used: Counters maps each
                    ' counter to its report, e.g. "Host Memory" picks up the counters whose value
                    ' begins with "Host Memory". The query is enumerated again by each call that
                    ' receives it.
                    Dim Counter As Object = (From kvp In Counters Where kvp.Value.StartsWith(ReportName) Select kvp)
                    CheckAndCreateDBForReport(ReportName, PerformanceDB, ReportType, Counter, sTableName, "Summarize(By Day of week)")
                    If ISFromVM = True Then
                        If (String.Equals(ReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase)) Then
                            CollectVMSummaryDayofWeekReport(sTableName, ReportName, ISFromVM, Counter, lstVM)
                        Else
                            CollectDayofWeekReport(sTableName, ReportName, ISFromVM, Counter, lstVM)
                        End If
                    Else
                        CollectDayofWeekReport(sTableName, ReportName, ISFromVM, Counter, lstHost)
                    End If
                Next
            Case "Week"
                CheckAndCreateDBForReport(ReportName, PerformanceDB, ReportType, Counters, sTableName, "Summarize(By Week)")
                If ISFromVM = True Then
                    If (String.Equals(ReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase)) Then
                        CollectVMSummaryWeeklyReport(sTableName, ReportName, ISFromVM, lstVM)
                    Else
                        CollectWeeklyReport(sTableName, ReportName, ISFromVM, lstVM)
                    End If
                Else
                    CollectWeeklyReport(sTableName, ReportName, ISFromVM, lstHost)
                End If
            Case "Month"
                CheckAndCreateDBForReport(ReportName, PerformanceDB, ReportType, Counters, sTableName, "Summarize(By Month)")
                If ISFromVM = True Then
                    If (String.Equals(ReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase)) Then
                        CollectVMSummaryMonthReport(sTableName, ReportName, ISFromVM, lstVM)
                    Else
                        CollectMonthReport(sTableName, ReportName, ISFromVM, lstVM)
                    End If
                Else
                    CollectMonthReport(sTableName, ReportName, ISFromVM, lstHost)
                End If
            Case "Do Not Summarize"
                CheckAndCreateDBForReport(ReportName, PerformanceDB, ReportType, Counters, sTableName, "Summarize(Raw Data)")
                If ISFromVM = True Then
                    If (String.Equals(ReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase)) Then
                        SummarizeVMSummaryReport(ReportName, CompareField, InstanceName, ISFromVM, sTableName, lstVM)
                    Else
                        SummarizeReport(ReportName, CompareField, InstanceName, ISFromVM, sTableName, lstVM)
                    End If
                Else
                    SummarizeReport(ReportName, CompareField, InstanceName, ISFromVM, sTableName, lstHost)
                End If
        End Select

        ' Reached only when every call above returns without an exception, because PrepareReport
        ' has no Try block.
        objProcessingDlg.CloseDialog()

    End Sub

    ''' <summary>
    ''' Maps a report name to a table-name prefix by exact match. A name not listed leaves
    ''' strTableName as Nothing, which adds nothing when concatenated. For example, "Host Memory"
    ''' with report type "Day" gives "tblHostMemoryDaily" in CheckAndCreateDBForReport.
    ''' </summary>
    Public Function GetTableNameForSelectedReport(ByVal strReportName As String) As String
        Dim strTableName As String
        Select Case strReportName
            Case "Host Memory"
                strTableName = "tblHostMemory"
            Case "Host Processor"
                strTableName = "tblHostProcessor"
            Case "Host Network"
                strTableName = "tblHostNetwork"
            Case "Host Storage"
                strTableName = "tblHostStorage"
            Case "VM Memory"
                strTableName = "tblVMMemory"
            Case "VM Processor"
                strTableName = "tblVMProcessor"
            Case "VM Network"
                strTableName = "tblVMNetwork"
            Case "VM Storage"
                strTableName = "tblVMStorage"
            Case "VM Summary"
                strTableName = "tblVMSummary"
        End Select
        Return strTableName
    End Function

    ''' <summary>
    ''' Maps a report type to the table-name suffix that follows the report prefix. An unlisted type
    ''' returns Nothing, as in the function above.
    ''' </summary>
    Public Function GetTableNameForReportType(ByVal strReportType As String) As String
        Dim strTableName As String
        Select Case strReportType
            Case "Every 15 minutes of the day"
                strTableName = "FifteenMinutesofday"
            Case "Every Half hour of the day"
                strTableName = "HalfHourofday"
            Case "Every Hour of the day"
                strTableName = "Hourofday"
            Case "Day"
                strTableName = "Daily"
            Case "Day of week"
                strTableName = "DayofWeek"
            Case "Week"
                strTableName = "Weekly"
            Case "Month"
                strTableName = "Montly"
            Case "Do Not Summarize"
                strTableName = "Summarize"
        End Select
        Return strTableName

    End Function

    ''' <summary>
    ''' Builds a column list for the backend in use and creates the table through CreateTableForMDB
    ''' or CreateTableForSQL. The list starts with the fixed text columns, followed by one numeric
    ''' column per counter. lstCounter is typed Object and read late-bound, so any enumerable whose
    ''' items expose Key works, such as the Counters dictionary or the filtered query from the Day
    ''' of week case. Any exception is logged and not rethrown.
    ''' </summary>
    Public Sub CheckAndCreateDBForReport(ByVal strReportName As String, ByVal strDatabaseName As String, ByVal strReportType As String, ByVal lstCounter As Object, ByRef strTableName As String, ByVal ReportTypeFeild As String)
        Dim strQuery As String = ""
        Dim counter As Object
        Dim strCounter As String
        Try
            ' ReportTypeFeild becomes a bracketed column name, e.g. "[Summarize(By Day)]". Access
            ' uses Text(255) and memo, SQL Server uses nvarchar. VM Summary gets [Hard Disk Name]
            ' where the other reports get [Instance Name].
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                If ISFromVM Then
                    If (String.Equals(strReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase)) Then
                        strQuery = "[Host Name] Text(255),[VM Name] Text(255),[" & ReportTypeFeild & "] Text(255),[Hard Disk Name] memo,"
                    Else
                        strQuery = "[Host Name] Text(255),[VM Name] Text(255),[" & ReportTypeFeild & "] Text(255),[Instance Name] memo,"
                    End If
                Else
                    strQuery = "[Host Name] Text(255), [" & ReportTypeFeild & "] Text(255),[Instance Name] memo,"
                End If
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                If ISFromVM Then
                    If (String.Equals(strReportName, "VM Summary", StringComparison.InvariantCultureIgnoreCase)) Then
                        strQuery = "[Host Name] nvarchar(255),[VM Name] nvarchar(255), [" & ReportTypeFeild & "] nvarchar(255) , [Hard Disk Name] nvarchar(max),"
                    Else
                        strQuery = "[Host Name] nvarchar(255),[VM Name] nvarchar(255), [" & ReportTypeFeild & "] nvarchar(255) , [Instance Name] nvarchar(max),"
                    End If
                Else
                    strQuery = "[Host Name] nvarchar(255), [" & ReportTypeFeild & "] nvarchar(255) , [Instance Name] nvarchar(max),"
                End If
            End If
            ' Each counter name becomes a Double (Access) or Float (SQL Server) column. Every
            ' backslash, dot and slash is turned into a space, so "\Memory\Available MBytes"
            ' becomes the column "[ Memory Available MBytes]", leading space included.
            For Each counter In lstCounter
                strCounter = CStr(counter.Key)
                ' The Contains test only skips the Replace calls; running them on a name without
                ' these characters returns the same string.
                If strCounter.Contains("\") Or strCounter.Contains(".") Or strCounter.Contains("/") Then
                    strCounter = strCounter.Replace("\", " ")
                    strCounter = strCounter.Replace(".", " ")
                    strCounter = strCounter.Replace("/", " ")
                End If
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    strQuery = strQuery & "[" & strCounter & "] " & "Double" & ","
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    strQuery = strQuery & "[" & strCounter & "] " & "Float" & ","
                End If
            Next
            ' Drops the comma left by the last column appended. With no counters, it drops the
            ' comma after the fixed columns instead. If the backend is neither Access nor SQL
            ' Server, strQuery is still empty and no table is created.
            strQuery = strQuery.TrimEnd(","c)
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                ' E.g. "VM Summary" with "Week" gives "tblVMSummaryWeekly". The ByRef assignment
                ' is what PrepareReport later passes to the collector methods.
                strTableName = GetTableNameForSelectedReport(strReportName) & GetTableNameForReportType(strReportType)
                CreateTableForMDB(strDatabaseName, strTableName, strQuery)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                ' The SQL Server table name gets the prefix returned by GetSQLTablesName, placed
                ' before the same report and type parts used for Access.
                strTableName = ADConnectionManager.GetSQLTablesName() & GetTableNameForSelectedReport(strReportName) & GetTableNameForReportType(strReportType)
                CreateTableForSQL(strDatabaseName, strTableName, strQuery)
            End If
        Catch ex As Exception
            ' Logs the VB Err number together with the exception message. Because the exception is
            ' swallowed, PrepareReport goes on to the collector with whatever table name was set
            ' before the failure.
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CheckAndCreateDBForReport")
        End Try
    End Sub

#End Region

#End Region

End Class
