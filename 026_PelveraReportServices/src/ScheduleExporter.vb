' Exports the result of a query against SQL Server, an Access MDB file or an SQLite file into an
' HTML, CSV or Excel report. The constructor creates the export object for the chosen format,
' hands it back through objCustomformat and starts report processing on it. The caller then passes
' that same object to one or more ScheduleReportExport calls, and finally to
' EndCustomExportprocess. Each export call opens a connection, runs the query, reads the column
' names and hands the open reader to one of the object's Append methods. The format, product name,
' evaluation limit and counter, and connection details live in the mGlob module, so every exporter
' shares them and the last call to write them wins. The constructor and the export methods catch
' exceptions and log them through WriteToLog, so a caller gets no error back.
Imports OleDb
Imports System.Data.SqlClient
Imports System.Windows.Forms

Public Class ScheduleExporter
    ''' <summary>
    ''' Passed as the Source of every log entry this class writes; the failing method's name is
    ''' given separately.
    ''' </summary>
    Private strMethodName As String = "Pelvera.ReportServices - ScheduleExporter"
    Dim ScheduleCustomCSVExport As New CustomCSVExport
    Dim ScheduleCustomHTMLExport As New CustomHTMLExport
    Dim ScheduleCustomExcelExport As New CustomExcelExport
    ''' <summary>
    ''' Rebuilt at the start of each export call from this object's properties; it holds a reference
    ''' to the same header dictionary, not a copy.
    ''' </summary>
    Dim ExportSettings As ExportSettingsInfo = Nothing
    Dim ScheduleReportFiles As Object = Nothing
    Dim ScheduleExport As Object = Nothing
    ''' <summary>
    ''' To hold the ScheduleExporter Report generate date
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ReportGenerateDate As String
    ''' <summary>
    ''' To hold the Evalversion's Status
    ''' </summary>
    ''' <remarks></remarks>
    Public IsEval As Boolean
    ''' <summary>
    ''' To hold the Evalversion's Message
    ''' </summary>
    ''' <remarks></remarks>
    Public EvalMessage As String
    ''' <summary>
    ''' To hold the Evalversion's Record Count
    ''' </summary>
    ''' <remarks></remarks>
    Public MaxEvalRecordCount As Integer
    ''' <summary>
    ''' To hold the Application's Directory Path
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ApplicationDirectoryPath As String
    ''' <summary>
    ''' To hold the Application's Version
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ApplicationVersion As String
    ''' <summary>
    ''' To hold the Application's Name
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ApplicationName As String
    ''' <summary>
    ''' To hold the Application's Short Name
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ApplicationShortName As String
    ''' <summary>
    ''' To hold the scheduled file Name
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ReportName As String
    ''' <summary>
    ''' To hold the Errorlog file path
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ErrorLogFilePath As String
    ''' <summary>
    ''' To hols the Current date time
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CurrentDateTime As String
    ''' <summary>
    ''' To hold the Report header values
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ReportHeadervalues As New Dictionary(Of String, String)
    ''' <summary>
    ''' Sets up the properties and module globals, merges the headers, then creates the export
    ''' object and starts it. A MaxiEvalRecordCount of -1 means no record limit. If any step throws,
    ''' the error is logged and construction still completes, so the instance can be partly set up
    ''' and objCustomformat may be left as the caller passed it.
    ''' </summary>
    Public Sub New(ByVal strapplicationName As String, ByVal strApplicationShortName As String, ByVal strapplicationVersion As String, ByVal strapplicationDirectoryPath As String, ByVal strerrorLogFilePath As String, ByVal isEvalVersion As Boolean,
                   ByVal strReportName As String, ByVal strReportGeneratedDate As String, ByVal strReportFormat As String, ByRef objCustomformat As Object,
                   Optional ByVal ReportHeaders As Dictionary(Of String, String) = Nothing, Optional ByVal MaxiEvalRecordCount As Long = 10, Optional ByVal ColumnCount As Integer = 0, Optional ByVal strLicenseType As String = "")
        Try
            Me.ApplicationName = strapplicationName
            Me.ApplicationVersion = strapplicationVersion
            Me.ApplicationDirectoryPath = strapplicationDirectoryPath
            Me.ReportName = strReportName
            ' Sets the module global that WriteToLog reads; the ErrorLogFilePath property is never
            ' assigned. WriteToLog appends "ErrorLog.log" straight onto this value, so it must end
            ' with a directory separator.
            ErrLogFilePath = strerrorLogFilePath
            Me.ReportGenerateDate = strReportGeneratedDate
            Me.IsEval = isEvalVersion
            ' Now() is converted to a string using the current culture's date format.
            Me.CurrentDateTime = Now()
            Me.MaxEvalRecordCount = MaxiEvalRecordCount
            Productname = strapplicationName
            productVersion = strapplicationVersion
            ' These are module globals, so building a second ScheduleExporter overwrites them for
            ' every instance.
            EVAL_RECORD_COUNT = MaxiEvalRecordCount
            ' ReportFormat keeps the format exactly as passed, before XLS is mapped to XLSX below.
            ' An XLS report therefore still has ReportFormat "XLS" when the export methods compare
            ' it to "XLSX".
            ReportFormat = strReportFormat
            LicenseType = strLicenseType
            EvalCounter = 0
            ExcelColumnCount = ColumnCount
            ' Added first, so a caller header also named "Report Name" fails the ContainsKey test
            ' below and never replaces this value.
            ReportHeadervalues.Add("Report Name", strReportName)
            ' CheckDictinary returns False only when ReportHeaders is Nothing. An empty dictionary
            ' passes this test, and the Count test then skips the loop.
            If CheckDictinary(ReportHeaders) Then
                If ReportHeaders.Count() <> 0 Then
                    Dim value = String.Empty
                    For Each key As String In ReportHeaders.Keys()
                        If Not ReportHeadervalues.ContainsKey(key) Then
                            ' TryGetValue always finds the key here because it comes from the same
                            ' dictionary's Keys.
                            ReportHeaders.TryGetValue(key, value)
                            ReportHeadervalues.Add(key, value)
                        End If
                    Next
                End If
            End If
            'New codes to use single library for both xls and xlsx format , if xls means we create xlsx file and then convert it to xls.
            If strReportFormat = "HTML" Then
                ' The format test is case-sensitive. For example, "html" or any other value
                ' creates no object, and the With block below then works on whatever
                ' objCustomformat the caller passed in.
                objCustomformat = New CustomHTMLExport()
            ElseIf strReportFormat = "CSV" Then
                objCustomformat = New CustomCSVExport()
            ElseIf strReportFormat = "XLS" Or strReportFormat = "XLSX" Then
                objCustomformat = New CustomExcelExport()
            End If
            ' Only the file extension below sees this mapping. For example, with format XLS and
            ' ReportName "Audit", InputFileName becomes the application directory combined with
            ' "Audit.XLSX".
            If strReportFormat = "XLS" Then
                strReportFormat = "XLSX"
            End If
            ' objCustomformat is typed Object, so these members are late-bound and resolved at run
            ' time. An object lacking one raises an error, which the Catch below logs.
            With objCustomformat
                ' Receives the caller's original dictionary, which may be Nothing, and not
                ' ReportHeadervalues with "Report Name" added.
                .ReportHeaders = ReportHeaders
                .ReportName = ReportName
                .Productname = Me.ApplicationName
                .ProductVersion = Me.ApplicationVersion
                .InputFileName = IO.Path.Combine(Me.ApplicationDirectoryPath, ReportName & "." & strReportFormat)
                ' Evaluation mode reaches the export object only when a limit exists. For example,
                ' IsEval True with MaxiEvalRecordCount -1 gives False, while IsEval True with 10
                ' gives True.
                .IsEval = Me.IsEval AndAlso MaxiEvalRecordCount <> -1
                ' Called after every property above is set, so the export object starts with the
                ' final values.
                .StartReportProcessing()
            End With
        Catch ex As Exception
            ' Err.Number is filled from the caught exception, so the log records its number
            ' alongside the message.
            WriteToLog(Err.Number.ToString(), ex.Message, strMethodName, "New")
        End Try
    End Sub
    ''' <summary>
    ''' Returns True for any dictionary, empty or not, and False only for Nothing.
    ''' </summary>
    Public Function CheckDictinary(ByVal Dictionaryvalues As Dictionary(Of String, String)) As Boolean
        'Added to avoid a second loop checking 
        On Error GoTo L0
        ' Count >= 0 holds for every dictionary. When the argument is Nothing, Count throws and On
        ' Error jumps to L0, which returns False.
        If Dictionaryvalues.Count() >= 0 Then
            Return True
        End If
        Return True
L0:
        Return False
    End Function
    ''' <summary>
    ''' Call this once after all export calls on the same object so that report processing is ended;
    ''' Legends is passed through unchanged.
    ''' </summary>
    Public Sub EndCustomExportprocess(ByVal objCustomformat As Object, Optional Legends As String = "")
        Try
            ' The call is late-bound, so any object exposing EndReportProcessing with one argument
            ' is accepted.
            objCustomformat.EndReportProcessing(Legends)
        Catch ex As Exception
            WriteToLog(Err.Number.ToString(), ex.Message, strMethodName, "EndCustomExportprocess")
        End Try
    End Sub
    'SQL
    Public Sub ScheduleReportExportSQL(ByVal CustomformatObject As Object, ByVal SQLQuery As String, ByVal DatabaseName As String, ByVal SqlServername As String, ByVal AuthenticationMode As AuthenticationMode, ByVal UserName As String, ByVal Password As String,
                                       Optional IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ColumnName As String = "", Optional ByVal IncludeGrouping As Boolean = False)
        ' In an evaluation build, once EvalCounter reaches EVAL_RECORD_COUNT (-1: no limit) the
        ' whole query is skipped before connecting. The counter lives in mGlob, is shared by all
        ' exporters and is reset by the constructor.
        Try
            ' Referring to License Validation in Assembly
            If IsEval Then
                If EVAL_RECORD_COUNT <> -1 AndAlso EvalCounter >= EVAL_RECORD_COUNT Then
                    Exit Sub
                End If
            End If
            Dim ExtraStrings As String = String.Empty
            Dim strMessage As New Object
            Dim HighlightFieldtype As String = ""
            Dim HighlightCondition() As String = Nothing
            Dim addNewColumn As Boolean = False
            Dim Columncount As Int16 = 0
            ' These globals are overwritten on every call, including the password, and are shared
            ' with every other exporter.
            strSQLDBname = DatabaseName
            strSQLServerName = SqlServername
            strSQLServerUserName = UserName
            strSQLServerUserPassword = Password
            CurrentAuthMode = AuthenticationMode
            strSqlQuery = SQLQuery
            ExportSettings = New ExportSettingsInfo
            ExportSettings.ReportName = Me.ReportName
            ExportSettings.ReportGenerateDate = Me.ReportGenerateDate
            ExportSettings.ErrorLogFilePath = ErrLogFilePath
            ExportSettings.ApplicationName = Me.ApplicationName
            ExportSettings.ApplicationVersion = Me.ApplicationVersion
            ExportSettings.ApplicationDirectoryPath = Me.ApplicationDirectoryPath
            ExportSettings.IsEval = Me.IsEval
            ExportSettings.MaxEvalRecordCount = Me.MaxEvalRecordCount
            ExportSettings.CurrentDateTime = Me.CurrentDateTime
            ExportSettings.ReportHeadervalues = Me.ReportHeadervalues
            Dim SQLDataReader As SqlDataReader = Nothing
            Dim SQLConnectionstring = String.Empty
            Dim MyCommand As New System.Data.SqlClient.SqlCommand
            Dim Conn As New SqlConnection
            Dim Columnnames As New List(Of String)
            If CurrentAuthMode = AuthenticationMode.SQLAuthentication Then
                ' With SQL authentication, the builder sets the user name and password as separate
                ' properties, while the server and database names are concatenated into the
                ' starting string. If(x, "") turns a Nothing credential into an empty string.
                Dim objBuilder As New SqlConnectionStringBuilder("Data Source=" & strSQLServerName & ";Initial Catalog=" & DatabaseName)
                objBuilder.UserID = If(strSQLServerUserName, "")
                objBuilder.Password = If(strSQLServerUserPassword, "")
                SQLConnectionstring = objBuilder.ConnectionString
            Else
                ' Any mode other than SQLAuthentication, including a value outside the enum,
                ' connects with Windows integrated security.
                SQLConnectionstring = "Data Source=" & strSQLServerName & ";Initial Catalog=" & DatabaseName & ";Integrated Security=SSPI"
            End If
            ' Replaces the empty connection created in the declaration above.
            Conn = New SqlConnection(SQLConnectionstring)
            Try
                ' If Open throws, SQLDataReader is still Nothing and is skipped in Finally.
                ' Conn.Close still runs, and the outer Catch then logs the error.
                Conn.Open()
                MyCommand = New SqlCommand()
                MyCommand.Connection = Conn
                MyCommand.CommandText = SQLQuery
                SQLDataReader = MyCommand.ExecuteReader()
                If SQLDataReader IsNot Nothing Then
                    ' Column names are collected in reader order, so entry i names field i. For
                    ' example, a three-column SELECT gives indexes 0 to 2. A statement that
                    ' returns no result set has FieldCount 0, and nothing is appended.
                    For i As Integer = 0 To SQLDataReader.FieldCount - 1
                        Columnnames.Add(SQLDataReader.GetName(i))
                    Next
                    If Columnnames.Count > 0 Then
                        ' Compare-ACL mode takes precedence over the report format.
                        If IsCompareACLs Then
                            CustomformatObject.AppendDatareaderforCompareACLUsingSQL(SQLDataReader, Columnnames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
                        ElseIf (ReportFormat = "XLSX") Then
                            CustomformatObject.AppendDatareaderforSQL(SQLDataReader, Columnnames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, ItemstoHighlightwithBackColor, IncludeGrouping)
                        Else
                            CustomformatObject.AppendDatareaderforSQL(SQLDataReader, Columnnames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, ItemstoHighlightwithBackColor)
                        End If
                    End If
                End If
            Finally
                ' The reader is closed before its connection, and both close even when the Append
                ' call throws; that exception then reaches the outer Catch.
                If SQLDataReader IsNot Nothing Then SQLDataReader.Close()
                Conn.Close()
            End Try
            ' Reached only when the export did not throw. The MDB and SQLite exports set the wait
            ' cursor before connecting instead.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Catch ex As Exception
            WriteToLog(Err.Number.ToString(), ex.Message, strMethodName, "ScheduleReportExportSQL")
        End Try
    End Sub
    'MDB
    Public Sub ScheduleReportExportMDB(ByVal CustomformatObject As Object, ByVal MDBFilename As String, ByVal StrQuery As String,
                                       Optional IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ColumnName As String = "", Optional ByVal IncludeGrouping As Boolean = False)
        Dim ExtraStrings As String = String.Empty
        Dim strMessage As New Object
        Dim HighlightFieldtype As String = ""
        Dim HighlightCondition() As String = Nothing
        Dim addNewColumn As Boolean = False
        Dim Columncount As Int16 = 0
        Try
            ' Referring to License Validation in Assembly
            If IsEval Then
                ' Same evaluation cut-off as the SQL export, checked before the file is opened.
                If EVAL_RECORD_COUNT <> -1 AndAlso EvalCounter >= EVAL_RECORD_COUNT Then
                    Exit Sub
                End If
            End If
            Columncount = 0
            ExportSettings = New ExportSettingsInfo
            ExportSettings.ReportName = Me.ReportName
            ExportSettings.ReportGenerateDate = Me.ReportGenerateDate
            ExportSettings.ErrorLogFilePath = ErrLogFilePath
            ExportSettings.ApplicationName = Me.ApplicationName
            ExportSettings.ApplicationVersion = Me.ApplicationVersion
            ExportSettings.ApplicationDirectoryPath = Me.ApplicationDirectoryPath
            ExportSettings.IsEval = Me.IsEval
            ExportSettings.MaxEvalRecordCount = Me.MaxEvalRecordCount
            ExportSettings.CurrentDateTime = Me.CurrentDateTime
            ExportSettings.ReportHeadervalues = Me.ReportHeadervalues
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Dim MyConnection As New OleDbConnection
            Dim MyCommand As New OleDbCommand
            Dim Columnnames As New List(Of String)
            Dim ConnectionString As String = String.Empty
            ' Uses the Jet 4.0 OLE DB provider, which exists only for 32-bit processes. The file
            ' path is concatenated directly into the string.
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & MDBFilename & ";"
            MyConnection.ConnectionString = ConnectionString
            Dim MyReader As OleDbDataReader = Nothing
            Try
                ' If Open throws, MyReader stays Nothing. Finally then only closes the connection,
                ' and the outer Catch logs the error.
                MyConnection.Open()
                MyCommand.Connection = MyConnection
                MyCommand.CommandText = StrQuery
                MyCommand.CommandType = CommandType.Text
                MyReader = MyCommand.ExecuteReader()
                If MyReader IsNot Nothing Then
                    For i = 0 To MyReader.FieldCount - 1
                        Columnnames.Add(MyReader.GetName(i))
                    Next
                    If Columnnames.Count > 0 Then
                        If IsCompareACLs Then
                            ' Compare-ACL mode takes precedence, as in the SQL export;
                            ' IncludeGrouping is passed only for XLSX.
                            CustomformatObject.AppendDatareaderforCompareACLUsingMDB(MyReader, Columnnames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
                        ElseIf ReportFormat = "XLSX" Then
                            CustomformatObject.AppendDatareaderforMDB(MyReader, Columnnames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, ItemstoHighlightwithBackColor, IncludeGrouping)
                        Else
                            CustomformatObject.AppendDatareaderforMDB(MyReader, Columnnames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, ItemstoHighlightwithBackColor)
                        End If
                    End If
                End If
            Finally
                ' Runs even when the Append call throws, closing the reader before the connection.
                If MyReader IsNot Nothing Then MyReader.Close()
                MyConnection.Close()
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number.ToString(), ex.Message, strMethodName, "ScheduleReportExportMDB")
        End Try
    End Sub
    'SQLite
    Public Sub ScheduleReportExportSQLite(ByVal CustomformatObject As Object, ByVal ApplicationDBFilename As String, ByVal StrQuery As String,
                                       Optional IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ColumnName As String = "", Optional ByVal IncludeGrouping As Boolean = False)
        Dim ExtraStrings As String = String.Empty
        Dim strMessage As New Object
        Dim HighlightFieldtype As String = ""
        Dim HighlightCondition() As String = Nothing
        Dim addNewColumn As Boolean = False
        Dim Columncount As Int16 = 0
        Try
            ' Referring to License Validation in Assembly
            If IsEval Then
                ' Same evaluation cut-off as the other exports, checked before the database file
                ' is opened.
                If EVAL_RECORD_COUNT <> -1 AndAlso EvalCounter >= EVAL_RECORD_COUNT Then
                    Exit Sub
                End If
            End If
            Columncount = 0
            ExportSettings = New ExportSettingsInfo
            ExportSettings.ReportName = Me.ReportName
            ExportSettings.ReportGenerateDate = Me.ReportGenerateDate
            ExportSettings.ErrorLogFilePath = ErrLogFilePath
            ExportSettings.ApplicationName = Me.ApplicationName
            ExportSettings.ApplicationVersion = Me.ApplicationVersion
            ExportSettings.ApplicationDirectoryPath = Me.ApplicationDirectoryPath
            ExportSettings.IsEval = Me.IsEval
            ExportSettings.MaxEvalRecordCount = Me.MaxEvalRecordCount
            ExportSettings.CurrentDateTime = Me.CurrentDateTime
            ExportSettings.ReportHeadervalues = Me.ReportHeadervalues
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Dim MyConnection As New System.Data.SQLite.SQLiteConnection
            Dim MyCommand As New System.Data.SQLite.SQLiteCommand
            Dim Columnnames As New List(Of String)
            Dim ConnectionString As String = String.Empty
            ' Version=3 selects the SQLite 3 format. datetimeformat=CurrentCulture makes
            ' System.Data.SQLite convert DateTime values using the current culture.
            ConnectionString = String.Format("Data Source={0};Version=3;datetimeformat=CurrentCulture", ApplicationDBFilename)
            MyConnection.ConnectionString = ConnectionString
            Dim MyReader As System.Data.SQLite.SQLiteDataReader = Nothing
            Try
                MyConnection.Open()
                MyCommand.Connection = MyConnection
                MyCommand.CommandText = StrQuery
                MyCommand.CommandType = CommandType.Text
                MyReader = MyCommand.ExecuteReader()
                If MyReader IsNot Nothing Then
                    For i = 0 To MyReader.FieldCount - 1
                        Columnnames.Add(MyReader.GetName(i))
                    Next
                    If Columnnames.Count > 0 Then
                        If IsCompareACLs Then
                            ' The SQLite reader is handed to the same compare-ACL routine the SQL
                            ' Server export uses. Because the call is late-bound, that routine
                            ' receives a SQLiteDataReader here.
                            CustomformatObject.AppendDatareaderforCompareACLUsingSQL(MyReader, Columnnames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
                        ElseIf ReportFormat = "XLSX" Then
                            ' As in the other exports, only a ReportFormat of exactly "XLSX"
                            ' passes IncludeGrouping.
                            CustomformatObject.AppendDatareaderforSQLite(MyReader, Columnnames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, ItemstoHighlightwithBackColor, IncludeGrouping)
                        Else
                            CustomformatObject.AppendDatareaderforSQLite(MyReader, Columnnames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, ItemstoHighlightwithBackColor)
                        End If

                    End If
                End If
            Finally
                ' Closes the reader before the connection, even when the Append call throws.
                If MyReader IsNot Nothing Then MyReader.Close()
                MyConnection.Close()
            End Try
        Catch ex As Exception
            ' Exceptions from opening, querying or appending end up here and are logged, not
            ' rethrown.
            WriteToLog(Err.Number.ToString(), ex.Message, strMethodName, "ScheduleReportExportSQLite")
        End Try
    End Sub

End Class
