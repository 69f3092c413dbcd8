' Shared database helpers for two back ends, chosen per call by
' ADConnectionManager.BackEndDatabase: a Jet database file opened through late-bound ADODB
' objects, and SQL Server reached through the Ex helpers or SqlClient. The Open and Close helpers
' create objects when needed and release them by setting the caller's ByRef reference to Nothing.
' They log failures through WriteToLog instead of raising them. HasData, GetFilter and GetCustom
' each choose a back end, build a query, read a recordset and close through the matching pair of
' helpers. The Zap family and CreateSQLDatabase run statements with adExecuteNoRecords, while
' Quotes escapes the string literals used in the WHERE clauses built here.
Imports SELLETOHyper_VMonitorDataCom.DataCom
Imports ADODB
Imports Hyper_V_Suite_Common

Module modGlob

    Public GStr_AppPath As String
    Public GStr_ResourceName As String

    ''' <summary>
    ''' Source name passed to WriteToLog by several handlers in this module; others pass the literal
    ''' "modGlob" instead.
    ''' </summary>
    Public Const MODULE_NAME As String = "SELLETOHyper-V-Analyzer-modglob"

    Public Const DB_NAME_ENUMERATION_DATABASE As String = "HyperVMain.lst"
    Private Const REPORT_FIELD_LEN As Short = 90

    ''' <summary>
    ''' Values follow ADO's own numbering, so they can be handed straight to the late-bound ADODB
    ''' objects; the next two enums and the constants below do the same.
    ''' </summary>
    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Const adExecuteNoRecords As Short = 128
    Public Const adAsyncFetchNonBlocking As Short = 64
    Public Const adCmdText As Short = 1

    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer

    ''' <summary>
    ''' Deletes rows from a table in a Jet file and returns True when the delete runs or False on
    ''' any failure; an empty condition deletes every row. For example, table tblX with condition
    ''' ID=3 executes "Delete from tblX Where ID=3". The condition is inserted as raw SQL text, so
    ''' any string value in it must already be quoted, as Quotes does.
    ''' </summary>
    Public Function Zap(Astr_TableName As String, Astr_DbName As String, Optional astrCondition As String = "") As Boolean


        On Error GoTo ErrorHandler
        Dim lobj_conn
        lobj_conn = CreateObject("ADODB.Connection")

        lobj_conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Astr_DbName)

        lobj_conn.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), , adExecuteNoRecords)

        lobj_conn.Close()
        lobj_conn = Nothing

        Return True
ErrorHandler:

        ' Reached on any failure, including a failed Open; CloseConnection closes only an open
        ' connection and then releases the reference.
        CloseConnection(lobj_conn)
        Return False

    End Function


    ''' <summary>
    ''' Creates a new empty Jet database file at the path through ADOX.Catalog. The result is set to
    ''' True first so a normal Exit Function returns True; the error path returns Nothing, which
    ''' converts to False for a Boolean.
    ''' </summary>
    Public Function CreateMDB(ByRef AStr_Path As String) As Boolean
        On Error GoTo ErrorHandler

        CreateMDB = True

        Dim lobj_Cat As Object
        lobj_Cat = CreateObject("ADOX.Catalog")

        lobj_Cat.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AStr_Path)

        lobj_Cat = Nothing

        Exit Function
ErrorHandler:

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns True when the query yields at least one row. For Access the second argument is a Jet
    ''' file path; for SQL Server it is passed on to OpenDBConnectionEx. Only EOF after opening is
    ''' checked, so no rows are read, and any exception is logged while the result stays False.
    ''' </summary>
    Public Function HasData(ByRef AStr_Query As String, ByRef AStr_DbFullName As String) As Boolean
        Dim lobj_RS As Object = Nothing
        Dim lobj_Conn As Object = Nothing

        Try
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                lobj_Conn = CreateObject("ADODB.Connection")
                lobj_RS = CreateObject("ADODB.Recordset")

                lobj_Conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AStr_DbFullName)

                ' Any nonzero State, such as adStateOpen (1), counts as open, so the query runs
                ' only on an open connection.
                If lobj_Conn.State Then
                    lobj_RS.Open(AStr_Query, lobj_Conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)

                    If lobj_RS.State Then
                        HasData = Not lobj_RS.EOF

                        lobj_RS.Close()
                    End If
                    lobj_Conn.Close()
                End If

                CloseRecordset(lobj_RS)
                CloseConnection(lobj_Conn)

                ' Exit Try skips the SQL Server branch, but the Finally block still runs and
                ' clears both references.
                Exit Try
            End If

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                If OpenDBConnectionEx(lobj_Conn, AStr_DbFullName) Then

                    If OpenRecordsetEx(lobj_Conn, lobj_RS, AStr_Query) Then
                        If lobj_RS.State Then
                            HasData = Not lobj_RS.EOF

                            CloseRecordsetEx(lobj_RS)
                        End If
                    End If
                    CloseDBConnectionEx(lobj_Conn)
                End If

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "HasData")
        Finally
            ' Finally runs on both normal and exception exits, so on SQL Server the objects reach
            ' the Ex close helpers here as well as in the body.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                lobj_Conn = Nothing
                lobj_RS = Nothing
            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                CloseRecordsetEx(lobj_RS)
                CloseDBConnectionEx(lobj_Conn)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Wraps a value as a SQL string literal and doubles each embedded single quote, so it's
    ''' becomes 'it''s'.
    ''' </summary>
    Public Function Quotes(ByVal Data) As String
        Quotes = "'" & Replace(Data, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Same idea with double quotes: a"b becomes "a""b".
    ''' </summary>
    Public Function DoubleQuotes(ByVal Data) As String
        DoubleQuotes = """" & Replace(Data, """", """""") & """"
    End Function

    ''' <summary>
    ''' Substitutes the default only for DBNull.Value, as read from a recordset field; Nothing and
    ''' empty strings pass through unchanged.
    ''' </summary>
    Public Function Nvl(ByRef AData As Object, ByRef AStr_Default As String) As Object
        If IsDBNull(AData) Then
            Nvl = AStr_Default
        Else
            Nvl = AData
        End If
    End Function

    ''' <summary>
    ''' Builds a path under the application's startup folder. With IncludeBackSlash, a separator is
    ''' added only when StartupPath lacks a trailing backslash, so a folder ending in App plus x.lst
    ''' gives App\x.lst. With False, the name is appended as is and must carry its own separator.
    ''' </summary>
    Public Function ProgramFilePath(ByRef AStr_FileName As String, Optional IncludeBackSlash As Boolean = True) As String
        If IncludeBackSlash = True Then
            ProgramFilePath = Application.StartupPath & IIf(Right(Application.StartupPath, 1) <> "\", "\", "") & AStr_FileName
        Else
            ProgramFilePath = Application.StartupPath & AStr_FileName
        End If
    End Function

    ''' <summary>
    ''' Opens a Jet connection and creates the ADODB object when the caller passes Nothing. Provider
    ''' is set before Open, so strDatabaseName can be a plain file path. On failure the error is
    ''' logged, False is returned and the caller's reference is set to Nothing through ByRef.
    ''' </summary>
    Public Function OpenConnection(ByRef objConnection As Object, _
                                   ByVal strDatabaseName As String) As Boolean
        Dim err_happen As Boolean = False

        On Error GoTo ErrorHandler

        OpenConnection = False

        If objConnection Is Nothing Then

            objConnection = CreateObject("ADODB.Connection")

        End If

        If Not objConnection Is Nothing Then

            With objConnection

                .Provider = "Microsoft.Jet.OLEDB.4.0"
                .Open(strDatabaseName)

            End With

            OpenConnection = True

        End If

ExitProc:

        ' err_happen is set only in the handler, so a successful open keeps the object alive for
        ' the caller.
        If err_happen Then
            If Not objConnection Is Nothing Then

                objConnection = Nothing

            End If
        End If

        Exit Function

ErrorHandler:
        OpenConnection = False
        err_happen = True
        WriteToLog(Err.Number, Err.Description, "modGlob", "OpenConnection")

        Resume ExitProc
    End Function

    ''' <summary>
    ''' Opens a recordset on an existing connection and creates the object when Nothing is passed.
    ''' The defaults give a dynamic, pessimistic, server-side cursor. On error the caller's
    ''' reference is cleared, as in OpenConnection.
    ''' </summary>
    Public Function OpenRecordSet(ByRef objRecordset As Object, _
                                  ByVal strQuery As String, _
                                  ByVal objConnection As Object, _
                                  Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenDynamic, _
                                  Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockPessimistic, _
                                  Optional ByVal CurorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer) As Boolean

        Dim err_happen As Boolean = False

        On Error GoTo ErrorHandler

        OpenRecordSet = False

        If objRecordset Is Nothing Then

            objRecordset = CreateObject("ADODB.Recordset")

        End If

        If Not objRecordset Is Nothing Then

            With objRecordset

                ' Cursor and lock settings take effect only when set before Open.
                .LockType = LockType
                .CursorType = CursorType
                .CursorLocation = CurorLocation
                .ActiveConnection = objConnection
                .Open(strQuery)

            End With

            OpenRecordSet = True

        End If

ExitProc:

        If err_happen Then
            If Not objRecordset Is Nothing Then

                objRecordset = Nothing

            End If
        End If

        Exit Function

ErrorHandler:
        OpenRecordSet = False
        err_happen = True

        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OpenRecordset")

        Resume ExitProc
    End Function

    ''' <summary>
    ''' Closes the connection only when State is adStateOpen, then clears the caller's reference;
    ''' Nothing is ignored. Errors are logged and Resume Next carries on, so the reference is still
    ''' cleared after a failed Close.
    ''' </summary>
    Public Sub CloseConnection(ByRef objConnection As Object)

        On Error GoTo ErrorHandler

        If objConnection Is Nothing Then Exit Sub

        If objConnection.State = ADODB.ObjectStateEnum.adStateOpen Then

            objConnection.Close()

        End If

        objConnection = Nothing

        Exit Sub
ErrorHandler:

        WriteToLog(Err.Number, Err.Description, "modGlob", "CloseConnection")
        Resume Next

    End Sub

    ''' <summary>
    ''' Closes an open recordset and checks State again afterwards, closing once more if it is still
    ''' open. Passing blnSetNothing as False leaves the caller holding the closed object for reuse;
    ''' Nothing is ignored.
    ''' </summary>
    Public Sub CloseRecordset(ByRef objRecordset As Object, _
                              Optional ByRef blnSetNothing As Boolean = True)

        On Error GoTo ErrorHandler

        If objRecordset Is Nothing Then Exit Sub

        If objRecordset.State = ADODB.ObjectStateEnum.adStateOpen Then

            objRecordset.Close()

            If Err.Number <> 0 Then
                objRecordset.CancelUpdate()
            End If

            If objRecordset.State = ADODB.ObjectStateEnum.adStateOpen Then

                objRecordset.Close()

            End If

        End If

        If blnSetNothing = True Then

            objRecordset = Nothing

        End If

        Exit Sub
ErrorHandler:

        WriteToLog(Err.Number, Err.Description, "modGlob", "CloseRecordset")
        Resume Next

    End Sub

    ''' <summary>
    ''' True for strings that are empty or all spaces; Trim turns Nothing into an empty string, so
    ''' Nothing also counts as empty.
    ''' </summary>
    Public Function ISEmpty(ByVal strName As String) As Boolean

        If Trim(strName) = "" Then
            ISEmpty = True
        Else
            ISEmpty = False
        End If

    End Function

    ''' <summary>
    ''' Asks the master database whether a database with the given name exists by counting matching
    ''' rows in sys.databases. The name goes in as a parameter, with Nothing replaced by an empty
    ''' string. The result is False when the back end is not SQL Server, when the connection does
    ''' not open, or on any exception, which is logged.
    ''' </summary>
    Public Function CheckSQLExistence(ByVal SQLDBName As String) As Boolean

        Dim lobj_SQLConnection As New SqlClient.SqlConnection
        Dim lstr_Query As String = String.Empty
        Dim lobj_Command As Object = Nothing
        Dim lint_Results As Integer = 0

        CheckSQLExistence = False

        Try

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then

                lstr_Query = "Select count(*) from sys.databases where name= @name"

                If OpenSQLConnection(lobj_SQLConnection, "Master") Then
                    lobj_Command = New SqlClient.SqlCommand(lstr_Query, lobj_SQLConnection)
                    lobj_Command.Parameters.AddWithValue("@name", If(SQLDBName, String.Empty))

                    ' COUNT(*) yields one integer, and any value above 0 means the name was found.
                    lint_Results = lobj_Command.ExecuteScalar()

                    If lint_Results > 0 Then
                        CheckSQLExistence = True
                    Else
                        CheckSQLExistence = False
                    End If

                End If

                CloseSQLConnection(lobj_SQLConnection, False)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckSQLExistence")
            CloseSQLConnection(lobj_SQLConnection, False)
        Finally
            lobj_SQLConnection = Nothing
            lobj_Command = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Creates a SQL Server database over a master connection. The name is bracket-quoted with each
    ''' ] doubled, so a]b becomes [a]]b]. True means the statement ran without an exception.
    ''' </summary>
    Public Function CreateSQLDatabase(ByVal SQLDBName As String) As Boolean

        Dim lobj_SQLConnection As Object = Nothing
        Dim lstr_Query As String = String.Empty

        CreateSQLDatabase = False

        Try

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then

                If OpenDBConnectionEx(lobj_SQLConnection, "Master") Then

                    lstr_Query = "Create database [" & Replace(SQLDBName, "]", "]]") & "]"

                    lobj_SQLConnection.Execute(lstr_Query, , adExecuteNoRecords)

                    CreateSQLDatabase = True

                End If

                CloseDBConnectionEx(lobj_SQLConnection)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CreateSQLDatabase")
        Finally
            ' Runs after both the normal close and any exception, so the connection is closed even
            ' when the Create fails.
            CloseDBConnectionEx(lobj_SQLConnection)
            lobj_SQLConnection = Nothing
        End Try

    End Function

    ''' <summary>
    ''' SQL Server counterpart of Zap that opens its own connection through OpenDBConnectionEx. The
    ''' same optional WHERE rule applies, and the result is False when the open fails or the delete
    ''' throws.
    ''' </summary>
    Public Function ZapSQLTable(Astr_TableName As String, Astr_DbName As String, Optional astrCondition As String = "") As Boolean

        Dim lobj_Conn As Object = Nothing

        ZapSQLTable = False

        Try

            If OpenDBConnectionEx(lobj_Conn, Astr_DbName) Then
                ' The connection is closed here, or in the Catch when the delete fails.
                lobj_Conn.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), , adExecuteNoRecords)
                ZapSQLTable = True

                CloseDBConnectionEx(lobj_Conn)
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ZapSQLTable")
            CloseDBConnectionEx(lobj_Conn)
        End Try
    End Function

    ''' <summary>
    ''' Deletes through a connection the caller already holds and leaves it open. The ADO State is
    ''' compared with ConnectionState.Open, whose value 1 equals adStateOpen; a closed connection
    ''' returns False without running anything.
    ''' </summary>
    Public Function ZapSQLTableWithConnection(objConnection As Object, Astr_TableName As String, Astr_DbName As String, Optional astrCondition As String = "") As Boolean

        ZapSQLTableWithConnection = False

        Try

            If objConnection.State = ConnectionState.Open Then
                objConnection.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), , adExecuteNoRecords)

                ZapSQLTableWithConnection = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ZapSQLTableWithConnection")
        End Try
    End Function

    ''' <summary>
    ''' A server name is always required. With SQL authentication (IsWindows False), user name and
    ''' password must also be non-empty; with Windows authentication they are ignored.
    ''' </summary>
    Public Function IsValidDBInputs(ServerName As String, IsWindows As Boolean, Username As String, password As String)
        Dim InputsValid As Boolean = False

        Try

            If Not String.IsNullOrEmpty(ServerName) Then
                If IsWindows = False Then
                    If Not String.IsNullOrEmpty(Username) Then
                        If Not String.IsNullOrEmpty(password) Then
                            InputsValid = True
                        End If
                    End If
                Else
                    InputsValid = True
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsValidDBInputs")
        End Try

        Return InputsValid
    End Function

    ''' <summary>
    ''' Builds the saved filter expression for the resource and tab held in the DataHandler, and
    ''' also for its domain when GStr_Domain is not empty. The Conditions text of each matching row
    ''' is joined in recordset order with no separator and wrapped in parentheses, so rows A=1 and "
    ''' Or B=2" give (A=1 Or B=2), while no rows give an empty string. Access reads tblFilter from
    ''' HyperVInfo.src under GStr_Path; SQL Server prefixes the table with GetSQLTablesName plus
    ''' Info.
    ''' </summary>
    Public Function GetFilter(ByRef AObj_DataHandler As DataHandler) As String

        On Error GoTo ErrorHandler

        Dim lobj_Conn As Object = Nothing, lobj_RS As Object = Nothing
        Dim lstr_SQLQuery As String
        Dim lstr_FilterCondition As String
        Dim lstr_TablePrefix As String = String.Empty


        With AObj_DataHandler

            lstr_FilterCondition = ""

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then

                lobj_Conn = CreateObject("ADODB.Connection")
                lobj_RS = CreateObject("ADODB.Recordset")

                lobj_Conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & .GStr_Path & "HyperVInfo.src")
            Else
                OpenDBConnectionEx(lobj_Conn, ADConnectionManager.GetSQLDBName())
                lstr_TablePrefix = ADConnectionManager.GetSQLTablesName & "Info"
            End If

            If lobj_Conn.State Then

                ' Values go through Quotes so that embedded apostrophes do not end the literal
                ' early.
                lstr_SQLQuery = "Select * from [" & lstr_TablePrefix & "tblFilter] Where RLevel=" & Quotes(.GStr_Resource) & " And STab=" & Quotes(.GStr_Tab)
                ' Get filter based on specified domain.
                lstr_SQLQuery = lstr_SQLQuery & IIf(Len(.GStr_Domain) = 0, "", " And [Domain Name]=" & Quotes(.GStr_Domain))

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    lobj_RS.Open(lstr_SQLQuery, lobj_Conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                Else
                    OpenRecordsetEx(lobj_Conn, lobj_RS, lstr_SQLQuery)
                End If

                If lobj_RS.State Then

                    Do Until lobj_RS.EOF
                        lstr_FilterCondition = lstr_FilterCondition & lobj_RS("Conditions").Value
                        lobj_RS.MoveNext()
                    Loop

                    lobj_RS.Close()
                End If

                lobj_Conn.Close()

            End If

            ' Clearing the references here means the Cleanup close helpers receive Nothing on the
            ' normal path; after an error they still hold the objects, and Cleanup closes them.
            lobj_Conn = Nothing : lobj_RS = Nothing

        End With

Cleanup:
        If (Len(lstr_FilterCondition) <> 0) Then
            lstr_FilterCondition = "(" & lstr_FilterCondition & ")"
        End If
        GetFilter = lstr_FilterCondition

        If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
            CloseRecordset(lobj_RS)
            CloseConnection(lobj_Conn)
        Else
            CloseRecordsetEx(lobj_RS)
            CloseDBConnectionEx(lobj_Conn)
        End If

        Exit Function
ErrorHandler:

        WriteToLog(Err.Number, Err.Description, "modGlob", "GetFilter")

        ' Resume Cleanup returns whatever conditions were gathered before the error, wrapped as
        ' usual, and then closes the objects.
        Resume Cleanup

    End Function

    ''' <summary>
    ''' Reads the custom field list from tblCustomview, keyed on the same resource, tab and optional
    ''' domain as GetFilter. Only the first matching row's SFields value is used; no row or an error
    ''' gives an empty string.
    ''' </summary>
    Public Function GetCustom(ByRef AObj_DataHandler As DataHandler) As String

        On Error GoTo ErrorHandler

        Dim lobj_Conn As Object = Nothing, lobj_RS As Object = Nothing
        Dim lstr_SQLQuery As String
        Dim lstr_CustomFields As String
        Dim lstr_TablePrefix As String = String.Empty

        With AObj_DataHandler

            lstr_CustomFields = ""

            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then

                lobj_Conn = CreateObject("ADODB.Connection")
                lobj_RS = CreateObject("ADODB.Recordset")

                lobj_Conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & .GStr_Path & "HyperVInfo.src")
            Else
                OpenDBConnectionEx(lobj_Conn, ADConnectionManager.GetSQLDBName())
                lstr_TablePrefix = ADConnectionManager.GetSQLTablesName & "Info"
            End If

            If lobj_Conn.State Then

                lstr_SQLQuery = "Select SFields from [" & lstr_TablePrefix & "tblCustomview] Where RLevel=" & Quotes(.GStr_Resource) & " And STab=" & Quotes(.GStr_Tab)
                '  Get custom fields based on specified domain.
                lstr_SQLQuery = lstr_SQLQuery & IIf(Len(.GStr_Domain) = 0, "", " And [Domain Name]=" & Quotes(.GStr_Domain))

                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    lobj_RS.Open(lstr_SQLQuery, lobj_Conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                Else
                    OpenRecordsetEx(lobj_Conn, lobj_RS, lstr_SQLQuery)
                End If

                If lobj_RS.State Then
                    If Not lobj_RS.EOF Then
                        lstr_CustomFields = lobj_RS("SFields").Value
                    End If

                    lobj_RS.Close()
                End If

                lobj_Conn.Close()

            End If

            ' As in GetFilter, clearing the references here leaves the Cleanup close calls with
            ' nothing to do on the normal path.
            lobj_Conn = Nothing : lobj_RS = Nothing

        End With

Cleanup:
        GetCustom = lstr_CustomFields

        If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
            CloseRecordset(lobj_RS)
            CloseConnection(lobj_Conn)
        Else
            CloseRecordsetEx(lobj_RS)
            CloseDBConnectionEx(lobj_Conn)
        End If

        Exit Function
ErrorHandler:

        WriteToLog(Err.Number, Err.Description, "modGlob", "GetCustom")

        Resume Cleanup

    End Function

End Module
