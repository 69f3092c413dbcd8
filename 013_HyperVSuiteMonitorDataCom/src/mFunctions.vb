' Reads counter selections from the tblSelectedCounters table for a domain, task, host and
' counter, and merges them into a collection the caller supplies. Each of the four functions
' repeats one sequence. It opens a connection for the back end that ADConnectionManager reports:
' ADO COM objects for Access, the Ex helpers for SQL Server. It then builds the table name and
' WHERE clause, reads [Counter Name] and [Counter Variable] row by row, and closes the recordset
' and connection with the helpers that match the back end. The functions differ in what they
' collect (a variable-to-name dictionary, a list of joined pairs, or a list of names) and in
' whether a [VM Name] filter is added. Errors are logged and not rethrown, so callers keep
' whatever was added before a failure.
Imports Pelvera.Win.Application
Imports System.Data.SqlClient
Imports System.Management
Imports System.Threading
Imports Hyper_V_Suite_Common
Module mFunctions
    ''' <summary>
    ''' Module label passed to WriteToLog, so log entries from these functions can be traced to this
    ''' module.
    ''' </summary>
    Public Const MODULE_NAME = "Monitor-mfunctions"
    ''' <summary>
    ''' Adds one entry per distinct [Counter Variable] to HostCounters, keyed by the variable with
    ''' the counter name as the value, and returns that same dictionary. Keys already present are
    ''' left alone, so the first name seen for a variable wins: rows (X, A) then (X, B) leave X
    ''' mapped to A. Entries the caller put in beforehand are kept, not cleared.
    ''' </summary>
    Public Function GetCountersVariablesFromDB(ByVal strDataBaseName As String, ByVal strDomainName As String,
                                         ByVal strHostName As String, ByVal CounterName As String, ByVal strTaskName As String, ByRef HostCounters As Dictionary(Of String, String))

        Dim blnRetValue As Boolean
        ' Declared as Object so one variable can hold either back end's connection; every member
        ' access on it and on the recordset is late-bound.
        Dim objDBConnection As Object = Nothing
        Dim objDBRecordset As Object = Nothing
        Dim blnRecordset As Boolean = False
        Dim strExStr As String = String.Empty
        Dim strTableName As String = ""
        Dim strWhere As String = ""
        Try
            'Create database connection object
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                ' The Access path creates the ADO connection itself before OpenConnection, while
                ' the SQL Server path hands OpenDBConnectionEx the variable while it is still
                ' Nothing.
                objDBConnection = CreateObject("ADODB.Connection")
                'Open the connection
                blnRetValue = OpenConnection(objDBConnection, strDataBaseName)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                ' No ADO object is created on this path; opening is left entirely to
                ' OpenDBConnectionEx.
                blnRetValue = OpenDBConnectionEx(objDBConnection, strDataBaseName)
                ' SQL Server table names carry an extra "MonitorInfo" between the prefix and the
                ' base name. With a prefix P, Access reads [PtblSelectedCounters] and SQL Server
                ' reads [PMonitorInfotblSelectedCounters].
                strExStr = "MonitorInfo"
            End If

            ' blnRetValue stays False when the connection fails or the back end is neither Access
            ' nor SQL Server. Nothing is queried then, and HostCounters is returned
            ' unchanged.
            If blnRetValue Then
                strTableName = "[" & ADConnectionManager.GetSQLTablesName() & strExStr & "tblSelectedCounters]"

                strWhere = " WHERE [Domain Name]=" & Quotes(strDomainName) & ""

                ' The task, host and counter filters are only added when ISEmpty reports a domain
                ' name. Otherwise the WHERE clause keeps just the [Domain Name] condition, and rows
                ' for every task, host and counter under it are read.
                If Not ISEmpty(strDomainName) Then strWhere = strWhere & " AND [Task Name] = " & Quotes(strTaskName) & " AND [Host Name] = " & Quotes(strHostName) & " AND [Counters] = " & Quotes(CounterName)

                'Create database recordset object
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    ' Forward-only, read-only, client-side cursor, using the values 0, 1 and 3
                    ' from mVariables. The rows are read once, in order, and never written.
                    objDBRecordset = CreateObject("ADODB.Recordset")

                    'Open the recordset
                    blnRecordset = OpenRecordSet(objDBRecordset, "SELECT [Counter Name],[Counter Variable] FROM " & strTableName & strWhere, objDBConnection, _
                                                 CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    ' OpenRecordsetEx takes the connection first and the recordset second, the
                    ' reverse of OpenRecordSet, and is given no cursor or lock options.
                    blnRecordset = OpenRecordsetEx(objDBConnection, objDBRecordset, "SELECT [Counter Name],[Counter Variable] FROM " & strTableName & strWhere)
                End If

                ' The recordset is only walked and closed when it opened; a failed open falls
                ' through to closing just the connection.
                If blnRecordset Then
                    Do While Not objDBRecordset.EOF
                        ' The field's Value arrives as Object and is converted to String for the
                        ' key at run time. A DBNull field fails that conversion and lands in the
                        ' Catch block, which ends the read early.
                        If Not HostCounters.ContainsKey(objDBRecordset("Counter Variable").Value) Then
                            HostCounters.Add(objDBRecordset("Counter Variable").Value, objDBRecordset("Counter Name").Value)
                        End If
                        ' MoveNext has to run on every pass, including rows skipped as duplicates,
                        ' or the loop would never reach EOF.
                        objDBRecordset.MoveNext()
                    Loop
                    ' Each object must be closed by the helper family that opened it: the plain
                    ' helpers for Access, the Ex helpers otherwise.
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        CloseRecordset(objDBRecordset, True)
                    Else
                        CloseRecordsetEx(objDBRecordset)
                    End If
                End If
                ' The connection is closed whether or not the recordset opened.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    CloseConnection(objDBConnection)
                Else
                    CloseDBConnectionEx(objDBConnection)
                End If
            End If

        Catch objException As Exception
            ' Logs first, then closes both objects. The Close helpers are called even when the
            ' recordset or connection was never created, so in that case they receive Nothing.
            WriteToLog(Err.Number, objException.Message, MODULE_NAME, "GetCountersVariablesFromDB")
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseRecordset(objDBRecordset, True)
            Else
                CloseRecordsetEx(objDBRecordset)
            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseConnection(objDBConnection)
            Else
                CloseDBConnectionEx(objDBConnection)
            End If
        End Try
        ' Reached after success, after a failed connection and after a caught error alike. Each
        ' time it is the caller's own dictionary, holding whatever was added before any failure.
        Return HostCounters
    End Function

    ''' <summary>
    ''' Runs the same query as GetCountersVariablesFromDB, but stores each row as one string, the
    ''' variable and the name joined by a pipe, in a list. Duplicates are judged on the whole pair,
    ''' so rows (X, A) and (X, B) give both "X|A" and "X|B", where the dictionary version keeps only
    ''' X mapped to A. Returns the caller's list with the additions.
    ''' </summary>
    Public Function GetProcessorCountersVariablesFromDB(ByVal strDataBaseName As String, ByVal strDomainName As String,
                                         ByVal strHostName As String, ByVal CounterName As String, ByVal strTaskName As String, ByRef HostCounters As List(Of String))

        Dim blnRetValue As Boolean
        Dim objDBConnection As Object = Nothing
        Dim objDBRecordset As Object = Nothing
        Dim blnRecordset As Boolean = False
        Dim strExStr As String = String.Empty
        Dim strTableName As String = ""
        Dim strWhere As String = ""
        Try
            'Create database connection object
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                objDBConnection = CreateObject("ADODB.Connection")
                'Open the connection
                blnRetValue = OpenConnection(objDBConnection, strDataBaseName)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                blnRetValue = OpenDBConnectionEx(objDBConnection, strDataBaseName)
                strExStr = "MonitorInfo"
            End If

            If blnRetValue Then
                strTableName = "[" & ADConnectionManager.GetSQLTablesName() & strExStr & "tblSelectedCounters]"

                strWhere = " WHERE [Domain Name]=" & Quotes(strDomainName) & ""

                If Not ISEmpty(strDomainName) Then strWhere = strWhere & " AND [Task Name] = " & Quotes(strTaskName) & " AND [Host Name] = " & Quotes(strHostName) & " AND [Counters] = " & Quotes(CounterName)

                'Create database recordset object
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    objDBRecordset = CreateObject("ADODB.Recordset")

                    'Open the recordset
                    blnRecordset = OpenRecordSet(objDBRecordset, "SELECT [Counter Name],[Counter Variable] FROM " & strTableName & strWhere, objDBConnection,
                                                 CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    blnRecordset = OpenRecordsetEx(objDBConnection, objDBRecordset, "SELECT [Counter Name],[Counter Variable] FROM " & strTableName & strWhere)
                End If

                If blnRecordset Then
                    Do While Not objDBRecordset.EOF
                        ' The joined string is built twice, once for the check and once for the
                        ' add. List.Contains is a linear scan, so each row costs time in
                        ' proportion to the entries already in the list.
                        If Not HostCounters.Contains(objDBRecordset("Counter Variable").Value & "|" & objDBRecordset("Counter Name").Value) Then
                            HostCounters.Add(objDBRecordset("Counter Variable").Value & "|" & objDBRecordset("Counter Name").Value)
                        End If
                        objDBRecordset.MoveNext()
                    Loop
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        CloseRecordset(objDBRecordset, True)
                    Else
                        CloseRecordsetEx(objDBRecordset)
                    End If
                End If
                ' As in the other functions, the connection is closed here even when no recordset
                ' was opened.
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    CloseConnection(objDBConnection)
                Else
                    CloseDBConnectionEx(objDBConnection)
                End If
            End If

        Catch objException As Exception
            WriteToLog(Err.Number, objException.Message, MODULE_NAME, "GetCountersVariablesFromDB")
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseRecordset(objDBRecordset, True)
            Else
                CloseRecordsetEx(objDBRecordset)
            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseConnection(objDBConnection)
            Else
                CloseDBConnectionEx(objDBConnection)
            End If
        End Try
        Return HostCounters
    End Function

    ''' <summary>
    ''' Uses the same connection, table and filter, but collects only [Counter Name], adding each
    ''' distinct name once to lstCategory. The collected names reach the caller only through the
    ''' ByRef lstCategory.
    ''' </summary>
    Public Function GetCountersCategoryFromDB(ByVal strDatabaseName As String, ByVal strDomainName As String, ByVal strHostName As String, ByVal Counter As String, ByVal strTaskName As String, ByRef lstCategory As List(Of String))
        Dim blnRetValue As Boolean
        Dim objDBConnection As Object = Nothing
        Dim objDBRecordset As Object = Nothing
        Dim blnRecordset As Boolean = False
        Dim strExStr As String = String.Empty
        Dim strTableName As String = ""
        Dim strWhere As String = ""
        Try
            'Create database connection object
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                objDBConnection = CreateObject("ADODB.Connection")
                'Open the connection
                blnRetValue = OpenConnection(objDBConnection, strDatabaseName)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                blnRetValue = OpenDBConnectionEx(objDBConnection, strDatabaseName)
                strExStr = "MonitorInfo"
            End If

            If blnRetValue Then
                strTableName = "[" & ADConnectionManager.GetSQLTablesName() & strExStr & "tblSelectedCounters]"

                strWhere = " WHERE [Domain Name]=" & Quotes(strDomainName) & ""

                If Not ISEmpty(strDomainName) Then strWhere = strWhere & " AND [Task Name] = " & Quotes(strTaskName) & " AND [Host Name] = " & Quotes(strHostName) & " AND [Counters] = " & Quotes(Counter)

                'Create database recordset object
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    objDBRecordset = CreateObject("ADODB.Recordset")

                    'Open the recordset
                    blnRecordset = OpenRecordSet(objDBRecordset, "SELECT [Counter Name],[Counter Variable] FROM " & strTableName & strWhere, objDBConnection,
                                                 CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    blnRecordset = OpenRecordsetEx(objDBConnection, objDBRecordset, "SELECT [Counter Name],[Counter Variable] FROM " & strTableName & strWhere)
                End If

                If blnRecordset Then
                    Do While Not objDBRecordset.EOF
                        ' Deduplicates on the name alone, keeping first-seen order. For example,
                        ' rows (X, A), (Y, A) and (Z, B) give [A, B].
                        If Not lstCategory.Contains(objDBRecordset("Counter Name").Value) Then
                            lstCategory.Add(objDBRecordset("Counter Name").Value)
                        End If
                        objDBRecordset.MoveNext()
                    Loop
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        CloseRecordset(objDBRecordset, True)
                    Else
                        CloseRecordsetEx(objDBRecordset)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    CloseConnection(objDBConnection)
                Else
                    CloseDBConnectionEx(objDBConnection)
                End If
            End If
        Catch objException As Exception
            ' Logs the failure, then releases whichever objects exist, using the same back-end
            ' split as the success path.
            WriteToLog(Err.Number, objException.Message, MODULE_NAME, "GetCountersCategoryFromDB")
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseRecordset(objDBRecordset, True)
            Else
                CloseRecordsetEx(objDBRecordset)
            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseConnection(objDBConnection)
            Else
                CloseDBConnectionEx(objDBConnection)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds the same variable-to-name dictionary as GetCountersVariablesFromDB, with an added [VM
    ''' Name] condition matching strVMName. Only rows selected for that name on the host are merged,
    ''' and the first name seen for a variable still wins.
    ''' </summary>
    Public Function GetCountersVariablesForVMInDB(ByVal strDataBaseName As String, ByVal strDomainName As String,
                                         ByVal strHostName As String, ByVal strVMName As String, ByVal CounterName As String, ByVal strTaskName As String, ByRef HostCounters As Dictionary(Of String, String))

        Dim blnRetValue As Boolean
        Dim objDBConnection As Object = Nothing
        Dim objDBRecordset As Object = Nothing
        Dim blnRecordset As Boolean = False
        Dim strExStr As String = String.Empty
        Dim strTableName As String = ""
        Dim strWhere As String = ""
        Try
            'Create database connection object
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                objDBConnection = CreateObject("ADODB.Connection")
                'Open the connection
                blnRetValue = OpenConnection(objDBConnection, strDataBaseName)
            ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                blnRetValue = OpenDBConnectionEx(objDBConnection, strDataBaseName)
                strExStr = "MonitorInfo"
            End If

            If blnRetValue Then
                strTableName = "[" & ADConnectionManager.GetSQLTablesName() & strExStr & "tblSelectedCounters]"

                strWhere = " WHERE [Domain Name]=" & Quotes(strDomainName) & ""

                If Not ISEmpty(strDomainName) Then strWhere = strWhere & "AND [Task Name] = " & Quotes(strTaskName) & " AND [Host Name] = " & Quotes(strHostName) & "AND [VM Name] = " & Quotes(strVMName) & " AND [Counters] = " & Quotes(CounterName)

                'Create database recordset object
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    objDBRecordset = CreateObject("ADODB.Recordset")

                    'Open the recordset
                    blnRecordset = OpenRecordSet(objDBRecordset, "SELECT [Counter Name],[Counter Variable] FROM " & strTableName & strWhere, objDBConnection,
                                                 CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.SQLServer Then
                    blnRecordset = OpenRecordsetEx(objDBConnection, objDBRecordset, "SELECT [Counter Name],[Counter Variable] FROM " & strTableName & strWhere)
                End If

                If blnRecordset Then
                    Do While Not objDBRecordset.EOF
                        If Not HostCounters.ContainsKey(objDBRecordset("Counter Variable").Value) Then
                            HostCounters.Add(objDBRecordset("Counter Variable").Value, objDBRecordset("Counter Name").Value)
                        End If
                        objDBRecordset.MoveNext()
                    Loop
                    If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                        CloseRecordset(objDBRecordset, True)
                    Else
                        CloseRecordsetEx(objDBRecordset)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                    CloseConnection(objDBConnection)
                Else
                    CloseDBConnectionEx(objDBConnection)
                End If
            End If

        Catch objException As Exception
            ' Unlike the other functions here, this one closes the recordset and connection before
            ' writing the log entry.
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseRecordset(objDBRecordset, True)
            Else
                CloseRecordsetEx(objDBRecordset)
            End If
            If ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access Then
                CloseConnection(objDBConnection)
            Else
                CloseDBConnectionEx(objDBConnection)
            End If
            WriteToLog(Err.Number, objException.Message, MODULE_NAME, "GetCountersVariablesFromDB")
        End Try
        ' Returns the caller's dictionary, with any entries added before a failure.
        Return HostCounters
    End Function
End Module
