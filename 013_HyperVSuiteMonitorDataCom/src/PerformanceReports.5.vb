Imports OleDb
Imports System.Data.SqlClient
Imports System.Management.Automation
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.Performance

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

#Region "Variable Declaration"

    ''' <summary>
    ''' Collect DB name
    ''' </summary>

#End Region

#Region "Function "

    ''' <summary>
    ''' This function to give string value from collector table
    ''' </summary>
    ''' <param name="strTableName"></param>
    ''' <param name="strTaskName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SQLTableName(ByVal strTableName As String, ByVal strTaskName As String) As String
        ' Any caption other than the nine below returns an empty string, so callers get ""
        ' rather than an error for an unknown table.
        SQLTableName = ""
        Select Case strTableName
            Case "Host Memory"
                ' For task "T1" this gives "[" & prefix &
                ' "CollectorInfoT1_tblHostMonitorMemory]", where prefix is what
                ' GetSQLTablesName returns and "CollectorInfo" comes from
                ' GetTableResName("DataCollector").
                SQLTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskName & "_tblHostMonitorMemory]"
            Case "Host Processor"
                SQLTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskName & "_tblHostMonitorProcessor]"
            Case "Host Network"
                SQLTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskName & "_tblHostMonitorNetwork]"
            Case "Host Storage"
                SQLTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskName & "_tblHostMonitorStorage]"
            Case "VM Memory"
                SQLTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskName & "_tblVMMonitorMemory]"
            Case "VM Processor"
                SQLTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskName & "_tblVMMonitorProcessor]"
            Case "VM Network"
                SQLTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskName & "_tblVMMonitorNetwork]"
            Case "VM Storage"
                SQLTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskName & "_tblVMMonitorStorage]"
            Case "VM Summary"
                SQLTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & GetTableResName("DataCollector") & strTaskName & "_tblVMSummaryMonitor]"
        End Select
    End Function

    ''' <summary>
    ''' This function for new performance report for History tab
    ''' </summary>
    ''' <param name="dtTable"></param>
    ''' <param name="strQuery"></param>
    ''' <param name="strHostName"></param>
    ''' <param name="Values">Values of the query's @P0, @P1, ... markers, in order</param>
    ''' <remarks></remarks>
    Private Sub FillChartDataFromDB(ByRef dtTable As DataTable, ByVal strQuery As String, ByVal strHostName As String, ByVal ParamArray Values() As String)
        Dim adapter As OleDbDataAdapter
        Dim strCollectDBName As String = ""
        Dim sqlcon As Object = Nothing
        Dim objCmd As OleDbCommandBuilder
        Dim sconstring As String
        Dim sqlAdapter As SqlDataAdapter
        Dim SQLcmd As SqlCommand
        Try
            ' Backend 0 reads the Access file in CollectDB and backend 1 reads SQL Server; any
            ' other value leaves the caller's dtTable untouched.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                sconstring = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & CollectDB
                adapter = New OleDbDataAdapter(strQuery, sconstring)
                AddQueryParameters(adapter.SelectCommand, Values)
                objCmd = New OleDbCommandBuilder(adapter)
                ' dtTable is ByRef, so the caller's reference is replaced here. If Fill fails,
                ' the error is only logged and the caller keeps this new, possibly partial
                ' table.
                dtTable = New DataTable
                adapter.Fill(dtTable)
            ElseIf ADConnectionManager.BackEndDatabase = 1 Then
                mGlob.OpenSQLConnection(sqlcon, ADConnectionManager.GetSQLDBName())
                SQLcmd = New SqlCommand(strQuery, sqlcon)
                AddQueryParameters(SQLcmd, Values)
                sqlAdapter = New SqlDataAdapter(SQLcmd)
                dtTable = New DataTable
                sqlAdapter.Fill(dtTable)
                mGlob.CloseSQLConnection(sqlcon, False)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "FillChartDataFromDB")
        Finally
            mGlob.CloseSQLConnection(sqlcon, False)
        End Try
    End Sub

    ''' <summary>
    ''' This sub routine returns the actual DB table name corresponding to the Resource name
    ''' provided as input to this subroutine 
    ''' </summary>
    ''' <param name="strResourceName"></param>
    ''' <returns></returns>
    ''' <remarks>This subroutine fetches the tablename based on the resource name passed to it.</remarks>
    Function GetTableResName(ByVal strResourceName As String) As String

        ' Only "DataCollector" is mapped; any other name leaves the result Nothing.
        Select Case strResourceName
            Case "DataCollector"
                GetTableResName = "CollectorInfo"
        End Select

    End Function


    ''' <summary>
    ''' This function is for creating table for MDB datasource 
    ''' </summary>
    ''' <param name="DBFullPath" ></param>
    ''' <param name="strTableName" ></param>
    ''' <param name="strValue" ></param>
    ''' <remarks></remarks>
    Private Sub CreateTableForMDB(ByVal DBFullPath As String, ByVal strTableName As String, ByVal strValue As String)
        Dim con As Object = Nothing
        Try
            ' The existence check opens its own connection and closes it before this sub opens
            ' one for the Create Table.
            If TableExists(DBFullPath, strTableName) Then
                mGlob.ZapTable(strTableName, DBFullPath)
            End If
            con = CreateObject("ADODB.Connection")
            con.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBFullPath)
            ' 128 is the ADO adExecuteNoRecords option, so no recordset is built for the DDL.
            ' strValue is the column list placed inside the parentheses, for example "[Time]
            ' DateTime, [Value] Double". The table name is wrapped in brackets, so it must not
            ' carry brackets of its own.
            con.execute("Create Table [" & strTableName & "] (" & strValue & ")", , adExecuteNoRecords)
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CreateTableForMDB")
        Finally
            If con IsNot Nothing AndAlso con.State <> 0 Then con.Close()
        End Try
    End Sub

    ''' <summary>
    ''' This sub creates table template for SQL database.
    ''' </summary>
    ''' <param name="DBFullPath"></param>
    ''' <param name="strTableName"></param>
    ''' <param name="strFields"></param>
    ''' <remarks></remarks>
    Private Sub CreateTableForSQL(ByVal DBFullPath As String, ByVal strTableName As String, ByVal strFields As String)
        Dim Lobj_Cn As Object = Nothing
        Try
            ' If the connection cannot be opened, nothing is created and nothing is logged.
            If mGlob.OpenDBConnectionEx(Lobj_Cn, DBFullPath) Then
                If TableExistsScheduleSQL(Lobj_Cn, strTableName) Then
                    mGlob.ZapTableSQL(strTableName, DBFullPath)
                End If
                ' 128 is adExecuteNoRecords, as in CreateTableForMDB.
                Lobj_Cn.Execute("Create Table [" & strTableName & "] (" & strFields & ")", , adExecuteNoRecords)
                Call mGlob.CloseDBConnectionEx(Lobj_Cn)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CreateTableForSql")
        Finally
            Call mGlob.CloseDBConnectionEx(Lobj_Cn)
        End Try
    End Sub

    ''' <summary>
    ''' returns true if table already exists in database. The parameter tablename should be passed as 
    ''' actual tablename in database plus DB name on source needs to be passed, not the generic names 
    ''' </summary>
    ''' <param name="strDBName">database sourcename</param>
    ''' <param name="AStr_Table">name of the table to be checked</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TableExists(ByVal strDBName As String, ByRef AStr_Table As String) As Boolean
        Dim cat As Object
        Dim obj_table As Object
        Dim Lobj_Cn As Object = Nothing
        TableExists = False
        ' Len is used as a Boolean, so an empty or Nothing path skips the catalog and returns
        ' False.
        If Len(strDBName) Then
            cat = CreateObject("ADOX.Catalog")
            obj_table = CreateObject("ADOX.Table")
            Lobj_Cn = CreateObject("ADODB.Connection")
            Lobj_Cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBName)
            cat.ActiveConnection = Lobj_Cn
            For Each obj_table In cat.Tables
                ' ADOX reports views and system tables with other Type values, so only user
                ' tables can match. The loop does not exit early and scans every table.
                If obj_table.Type = "TABLE" Then
                    If obj_table.Name = AStr_Table Then
                        TableExists = True
                    End If
                End If
            Next
            cat = Nothing
            obj_table = Nothing
            CloseConnection(Lobj_Cn)
            Lobj_Cn = Nothing
        End If
    End Function

    ''' <summary>
    ''' returns true if table already exists in SQL Database(Schedule Module)
    ''' </summary>
    ''' <param name="Lobj_Cn">SQL Connection object.</param>
    ''' <param name="AStr_Table">Table name to check.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TableExistsScheduleSQL(ByVal Lobj_Cn As Object, ByRef AStr_Table As String) As Boolean
        Dim Lobj_RSet As Object = Nothing
        Dim SQLStr As String
        TableExistsScheduleSQL = False
        Lobj_RSet = CreateObject("ADODB.Recordset")
        ' sys.objects matches any object type with this name in any schema, not only tables. A
        ' count above zero is reported as an existing table.
        SQLStr = "Select count(*) as FldCount from sys.objects where name = " & mGlob.Quotes(AStr_Table)
        Lobj_RSet = Lobj_Cn.Execute(SQLStr)
        ' A closed recordset leaves the result False.
        If Lobj_RSet.state Then
            If Lobj_RSet("FldCount").Value = 0 Then
                TableExistsScheduleSQL = False
            ElseIf Lobj_RSet("FldCount").Value > 0 Then
                TableExistsScheduleSQL = True
            End If
        End If
        Call mGlob.CloseRecordsetEx(Lobj_RSet)
    End Function

    ''' <summary>
    ''' Returns day of the week as per integer value passed. 0-sunday, 1- monday, ....
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DayOfWeek(ByVal value As Integer) As String

        Try
            ' Numbering follows System.DayOfWeek, with Sunday as 0. Values outside 0 to 6
            ' return Nothing.
            Select Case value
                Case 0
                    Return "Sunday"
                Case 1
                    Return "Monday"
                Case 2
                    Return "Tuesday"
                Case 3
                    Return "Wednesday"
                Case 4
                    Return "Thursday"
                Case 5
                    Return "Friday"
                Case 6
                    Return "Saturday"
            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "DayOfWeek")
        End Try
    End Function

    ''' <summary>
    ''' This function returns the which month name base on month number.
    ''' </summary>
    ''' <param name="intMonth">Month number.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DayofMonth(ByVal intMonth As Integer) As String
        ' Values outside 1 to 12 return Nothing.
        Select Case intMonth
            Case 1
                Return "January"
            Case 2
                Return "February"
            Case 3
                Return "March"
            Case 4
                Return "April"
            Case 5
                Return "May"
            Case 6
                Return "June"
            Case 7
                Return "July"
            Case 8
                Return "August"
            Case 9
                Return "September"
            Case 10
                Return "October"
            Case 11
                Return "November"
            Case 12
                Return "December"
        End Select
    End Function

    ''' <summary>
    ''' Purpose : This function  filling datatable in a RecordSet
    ''' </summary>
    ''' <param name="objdata">Datatable to fill in recordset.</param>
    ''' <param name="strDatabaseName">Output Database Name.</param>
    ''' <param name="MainTable">Table name to fill.</param>
    ''' <remarks></remarks>
    Private Sub FillDataTableinDB(ByVal objdata As DataTable, ByVal strDatabaseName As String, ByVal MainTable As String)
        Dim blnUpdated As Boolean = False
        Dim Lobj_RsetMain As Object = Nothing
        Dim Lobj_CnMain As Object = Nothing
        Dim SQlStr As String = ""
        Try
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then

                If mGlob.OpenConnection(Lobj_CnMain, strDatabaseName) Then
                    ' "Where 1=2" returns no rows. It opens an empty, updatable recordset
                    ' carrying the table's columns, used only for AddNew.
                    SQlStr = "SELECT * FROM [" & MainTable & "] Where 1=2"
                    If mGlob.OpenRecordSet(Lobj_RsetMain, SQlStr, Lobj_CnMain, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        Dim dr As DataRow
                        For Each dr In objdata.Rows
                            Lobj_RsetMain.AddNew()
                            Try
                            Dim idx As Integer = 0
                            Dim strval As String
                            For idx = 0 To objdata.Columns.Count - 1 Step 1
                                strval = dr.ItemArray(idx).ToString

                                ' Empty values are stored as the string "0" in every column
                                ' except "Instance Name", which keeps its empty text. In
                                ' effect every other column is treated as numeric.
                                If ((String.IsNullOrEmpty(strval)) And objdata.Columns(idx).ColumnName <> "Instance Name") Then
                                    strval = 0.0
                                End If
                                ' Fields are matched by name, so every column name in objdata
                                ' must exist in MainTable.
                                Lobj_RsetMain(objdata.Columns(idx).ColumnName) = strval
                            Next
                            If Err.Number <> 0 Then
                                blnUpdated = False
                                Lobj_RsetMain.CancelUpdate()
                                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FillDataTableinDB")
                            End If
                            Lobj_RsetMain.Update()
                            blnUpdated = True
                            Catch exRow As Exception
                                blnUpdated = False
                                Lobj_RsetMain.CancelUpdate()
                                WriteToLog(Err.Number, exRow.Message, MODULE_NAME, "FillDataTableinDB")
                            End Try
                        Next
                    End If
                    Call mGlob.CloseRecordset(Lobj_RsetMain, True)
                End If
                mGlob.CloseConnection(Lobj_CnMain)
            Else
                ' Any backend value other than 0 takes the SQL path, including values other
                ' than 1.
                FillDataTableinSQLDB(objdata, strDatabaseName, MainTable)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "fillDataTableinDB")
        End Try
    End Sub

    ''' <summary>
    ''' This funcation is for filling sql database.
    ''' </summary>
    ''' <param name="objdata">Datatable source.</param>
    ''' <param name="strDataBaseName">SQL DB Name.</param>
    ''' <param name="MainTable">Main Table name.</param>
    ''' <remarks></remarks>
    Private Sub FillDataTableinSQLDB(ByVal objdata As DataTable, ByVal strDataBaseName As String, ByVal MainTable As String)
        Dim sqlconnection As New SqlConnection
        Dim sqlcmd As SqlCommand
        Dim blnUpdated As Boolean = False
        Dim strQuery As String = String.Empty
        Dim Selectstmt As String = String.Empty
        Dim Insertstmt As String = String.Empty
        Dim strfield As String = ""
        Dim strValu As String = ""
        Try
            Selectstmt = "SELECT * FROM [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "].dbo.[" & MainTable & "] Where 1=2"
            If Hyper_V_Suite_Common.mGlob.OpenSQLConnection(sqlconnection, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()) Then
                Dim dr As DataRow
                For Each dr In objdata.Rows
                    strfield = ""
                    strValu = ""
                    Dim idx As Integer = 0
                    Dim strval As String
                    For idx = 0 To objdata.Columns.Count - 1
                        ' For columns "Time" and "Value" this builds "[Time],[Value],"; the
                        ' trailing comma is trimmed below.
                        strfield = strfield & "[" & objdata.Columns(idx).ColumnName & "]" & ","
                        ' Every value, numeric ones included, is passed as a text parameter
                        ' @p0, @p1, ... Unlike the Access path, empty values are not replaced by
                        ' zero.
                        strValu = strValu & "@p" & idx & ","
                    Next

                    ' With zero columns both lists end up empty and the INSERT has "()" for
                    ' fields and values.
                    strfield = strfield.TrimEnd(",")
                    strValu = strValu.TrimEnd(",")
                    ' One INSERT is sent per row into the dbo schema of the database named by
                    ' GetSQLDBName. A large table means one round trip per row.
                    Insertstmt = "Insert into " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "].dbo.[" & MainTable & "](" & strfield & ") Values" & " (" & strValu & ")"
                    Try
                    sqlcmd = New SqlCommand(Insertstmt, sqlconnection)
                    For idx = 0 To objdata.Columns.Count - 1
                        sqlcmd.Parameters.AddWithValue("@p" & idx, dr.ItemArray(idx).ToString())
                    Next
                    sqlcmd.ExecuteNonQuery()
                    If Err.Number <> 0 Then
                        blnUpdated = False
                        sqlcmd.Cancel()
                        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FillDataTableinSQLDB")
                    End If
                    blnUpdated = True
                    Catch exRow As Exception
                        blnUpdated = False
                        WriteToLog(Err.Number, exRow.Message, MODULE_NAME, "FillDataTableinSQLDB")
                    End Try
                Next
                Hyper_V_Suite_Common.mGlob.CloseSQLConnection(sqlconnection, True)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "FillDataTableinSQLDB")
        End Try
    End Sub

    ''' <summary>
    ''' This subroutine loads counter instance from database
    '''</summary>
    ''' <param name="strDatabaseName">Database Name as String</param>
    ''' <param name="strQuery">Query To get Instance Name</param>
    ''' <param name="lstInstance">List of Counter Instance</param>
    ''' <param name="Values">Values of the query's "?" markers, in order</param>
    ''' <remarks></remarks>
    Private Sub GetCounterInstanceFromDB(ByVal strDatabaseName As String, ByVal strQuery As String, ByRef lstInstance As List(Of String), ByVal ParamArray Values() As String)
        Dim Lobj_Cn As Object = Nothing
        Dim blnOpenConnection As Boolean = False
        Dim Lobj_RSet As Object = Nothing
        Dim blnOpenRecordset As Boolean = False
        Try
            ' The same backend test selects matching open and close calls twice below. Both
            ' must change together, because the Access and SQL helpers are not interchangeable.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                Lobj_Cn = CreateObject("ADODB.Connection")
                blnOpenConnection = Hyper_V_Suite_Common.mGlob.OpenConnection(Lobj_Cn, strDatabaseName)
            Else
                blnOpenConnection = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(Lobj_Cn, strDatabaseName)
            End If
            If blnOpenConnection Then
                Lobj_RSet = mGlob.OpenRecordsetWithValues(Lobj_Cn, strQuery, New List(Of String)(Values))
                blnOpenRecordset = True
                If blnOpenRecordset Then
                    While Not Lobj_RSet.EOF
                        ' The caller's list is appended to, not cleared, and must already
                        ' exist. Contains keeps each instance once, in first-seen order. The
                        ' query must return a column named "Instance Name". Any failure ends
                        ' the read and is logged, and the list keeps the instances added so far.
                        If Not lstInstance.Contains(CStr(Lobj_RSet("Instance Name").Value)) Then
                            lstInstance.Add(CStr(Lobj_RSet("Instance Name").Value))
                        End If
                        Lobj_RSet.MoveNext()
                    End While
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                        Call mGlob.CloseRecordset(Lobj_RSet, True)
                    Else
                        Call mGlob.CloseRecordsetEx(Lobj_RSet)
                    End If
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0 Then
                    Call mGlob.CloseConnection(Lobj_Cn)
                Else
                    Call mGlob.CloseDBConnectionEx(Lobj_Cn)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetCounterInstanceFromDB")
            If Lobj_RSet IsNot Nothing AndAlso Lobj_RSet.State <> 0 Then Lobj_RSet.Close()
            If Lobj_Cn IsNot Nothing AndAlso Lobj_Cn.State <> 0 Then Lobj_Cn.Close()
        End Try
    End Sub

#End Region

End Class
