' Writes one performance-counter reading for a host, VM and instance into a report table, tagged
' with a period label such as a month, hour of day, week, fifteen-minute slot, half hour or
' weekday. When the back end is Access, each Store…IntoDB method opens a connection, opens an
' empty recordset on the target table, adds a single row and saves it; for any other back end it
' passes the same arguments to the matching …IntoSQLDB method. The SQL methods build a
' parameterized INSERT against the database named by ADConnectionManager.GetSQLDBName and choose
' the column list from the VM name and the IsVMSummary flag. AddReadingParameters then binds the
' values. Every call opens and closes its own connection, and failures are logged through
' mGlob.WriteToLog rather than rethrown, so a failed reading is dropped without stopping the
' caller.
Option Strict Off
Option Explicit On

Imports System.Management
Imports OleDb
Imports System.Data.SqlClient
Imports Microsoft.Win32

Imports System.Management.Automation
Imports System.Management.Automation.Runspaces

Imports Hyper_V_Suite_Common

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    Private Shared Sub AddReadingParameters(ByVal objCmdSQL As SqlCommand, ByVal strCounterValue As Double, ByVal strHostName As String, ByVal strVMName As String, ByVal strInstance As String, ByVal strPeriod As String)
        objCmdSQL.Parameters.AddWithValue("@CounterValue", strCounterValue)
        ' Nothing is replaced with an empty string because ADO.NET treats a parameter whose value
        ' is Nothing as not supplied, which would make the statement fail instead of storing a
        ' blank.
        objCmdSQL.Parameters.AddWithValue("@HostName", If(strHostName, String.Empty))
        objCmdSQL.Parameters.AddWithValue("@VMName", If(strVMName, String.Empty))
        objCmdSQL.Parameters.AddWithValue("@Instance", If(strInstance, String.Empty))
        objCmdSQL.Parameters.AddWithValue("@Period", If(strPeriod, String.Empty))
    End Sub

#Region "Used for preparing and processing all the Instances for the Counters Stores in the Data base "
    ''' <summary>
    ''' Stores one reading labelled with a month value in the Month column. The Access path writes
    ''' the row through a recordset, and any other back end is handed to
    ''' StoreMontlyPropertiesIntoSQLDB with the same arguments.
    ''' </summary>
    Private Sub StoreMontlyPropertiesIntoDB _
    (ByVal strHostName As String, ByVal strVMName As String, ByVal strCounter As String, ByVal strCounterValue As Double, ByVal strInstance As String, ByVal Montly As String, ByVal strDatabaseName As String, ByVal strTableName As String, Optional ByVal IsVMSummary As Boolean = False)
        Dim blnValidated As Boolean = False
        ' Declared without a type, so these are late-bound Objects; Option Strict Off is what
        ' allows calls such as AddNew and field indexing on them.
        Dim objCnDB = Nothing ' Database connection
        Dim objRs = Nothing 'Database recordset
        Dim strSQL As String = "" 'SQL Query

        Try
            ' The back-end type is read from shared configuration on every call, so one process
            ' writes to whichever store is configured at that moment.
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                'open connection to report database
                If mGlob.OpenConnection(objCnDB, strDatabaseName) Then

                    'Create SQL string for the recordset

                    strSQL = "SELECT * FROM " & strTableName & " Where 1=2"

                    ' The query's "Where 1=2" matches no rows, so the recordset carries only the
                    ' table's column layout, which is all AddNew needs. A client-side cursor with
                    ' optimistic locking makes the recordset updatable.
                    If mGlob.OpenRecordSet(objRs, strSQL, objCnDB, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then

                        ' Starts a new row; the field assignments below fill it, and nothing
                        ' reaches the table until Update is called.
                        objRs.AddNew()
                        'Save collected properties to the recordset
                        objRs(strCounter) = strCounterValue
                        ' The counter name is used directly as a column name, so the table must
                        ' already have a column whose name equals strCounter.
                        objRs("Host Name") = strHostName
                        ' When no VM name is given, the VM Name field is left unassigned, so
                        ' host-level readings keep whatever the column holds by default.
                        If String.IsNullOrEmpty(strVMName) = False Then
                            objRs("VM Name") = strVMName
                        End If
                        'this changes are done for displaying in report for vmsummary
                        If IsVMSummary = True Then
                            ' For VM summary reports the instance text goes into Hard Disk Name;
                            ' otherwise it goes into Instance Name, and the other column is left
                            ' unassigned.
                            objRs("Hard Disk Name") = strInstance
                        Else
                            objRs("Instance Name") = strInstance
                        End If
                        ' The period label is stored exactly as the caller formatted it; no date
                        ' parsing happens here.
                        objRs("Month") = Montly

                        'handle error while adding collected data to the recordset
                        If Err.Number Then
                            ' If the Err object reports an error, the pending row is cancelled and
                            ' the error is logged under this method's name.
                            blnValidated = False
                            objRs.CancelUpdate()
                            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreMontlyPropertiesIntoDB")
                        End If

                        ' Writes the new row to the table; any exception here goes to the Catch
                        ' block below.
                        objRs.Update()


                        blnValidated = True
                    End If

                    'Close the database
                    mGlob.CloseRecordset(objRs, True)

                End If

                'close database conneciton
                mGlob.CloseConnection(objCnDB)
            Else
                ' Non-Access back ends receive every argument unchanged, including IsVMSummary, so
                ' the same column choice applies there.
                StoreMontlyPropertiesIntoSQLDB(strHostName, strVMName, strCounter, strCounterValue, strInstance, Montly, strDatabaseName, strTableName, IsVMSummary)
            End If
        Catch ex As Exception
            ' Logs the exception and closes the recordset and connection, so an exception raised
            ' partway through the row does not leave the connection open.
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "StoreMontlyPropertiesIntoDB")
            mGlob.CloseRecordset(objRs, True)
            mGlob.CloseConnection(objCnDB)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the monthly method, but the period label goes into the HourDay column, and the
    ''' SQL branch goes to StoreDayofHourPropertiesIntoSQLDB.
    ''' </summary>
    Private Sub StoreDayofHourPropertiesIntoDB _
    (ByVal strHostName As String, ByVal strVMName As String, ByVal strCounter As String, ByVal strCounterValue As Double, ByVal strInstance As String, ByVal hourday As String, ByVal strDatabaseName As String, ByVal strTableName As String, Optional ByVal IsVMSummary As Boolean = False)
        Dim blnValidated As Boolean = False
        Dim objCnDB = Nothing 'Database connection
        Dim objRs = Nothing 'Database recordset
        Dim strSQL As String = "" 'SQL Query

        Try
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then

                'open connection to report database
                If mGlob.OpenConnection(objCnDB, strDatabaseName) Then

                    'Create SQL string for the recordset


                    strSQL = "SELECT * FROM " & strTableName & " Where 1=2"

                    ' As in the monthly method, the query selects no rows and is opened only so
                    ' AddNew can build a row with the table's columns.
                    If mGlob.OpenRecordSet(objRs, strSQL, objCnDB, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        objRs.AddNew()
                        'Save collected properties to the recordset
                        objRs(strCounter) = strCounterValue
                        objRs("Host Name") = strHostName
                        If String.IsNullOrEmpty(strVMName) = False Then
                            objRs("VM Name") = strVMName
                        End If
                        'this changes are done for displaying in report for vmsummary
                        If IsVMSummary = True Then
                            ' VM summary rows put the instance text in Hard Disk Name; all other
                            ' rows use Instance Name.
                            objRs("Hard Disk Name") = strInstance
                        Else
                            objRs("Instance Name") = strInstance
                        End If
                        ' HourDay receives the caller's label as given, with no formatting
                        ' applied.
                        objRs("HourDay") = hourday

                        'handle error while adding collected data to the recordset
                        If Err.Number Then
                            blnValidated = False
                            objRs.CancelUpdate()

                            ' Log entries from this method carry the label
                            ' "StoreDayofWeekPropertiesIntoDB", so search the log for that text
                            ' when tracing its failures.
                            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreDayofWeekPropertiesIntoDB")
                        End If

                        objRs.Update()

                        blnValidated = True
                    End If

                    'Close the database
                    mGlob.CloseRecordset(objRs, True)

                End If

                'close database conneciton
                mGlob.CloseConnection(objCnDB)
            Else
                ' Non-Access back ends receive all arguments unchanged.
                StoreDayofHourPropertiesIntoSQLDB(strHostName, strVMName, strCounter, strCounterValue, strInstance, hourday, strDatabaseName, strTableName, IsVMSummary)
            End If
            
        Catch ex As Exception
            ' The catch also logs under "StoreDayofWeekPropertiesIntoDB" and then closes the
            ' recordset and connection.
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "StoreDayofWeekPropertiesIntoDB")
            mGlob.CloseRecordset(objRs, True)
            mGlob.CloseConnection(objCnDB)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the monthly method, but the period label goes into the Week column, and the
    ''' SQL branch goes to StoreWeeklyPropertiesIntoSQLDB.
    ''' </summary>
    Private Sub StoreWeeklyPropertiesIntoDB _
    (ByVal strHostName As String, ByVal strVMName As String, ByVal strCounter As String, ByVal strCounterValue As Double, ByVal strInstanceName As String, ByVal weekly As String, ByVal strDatabaseName As String, ByVal strTableName As String, Optional ByVal IsVMSummary As Boolean = False)
        Dim blnValidated As Boolean = False
        Dim objCnDB = Nothing 'Database connection
        Dim objRs = Nothing 'Database recordset
        Dim strSQL As String = "" 'SQL Query

        Try
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                'open connection to report database
                If mGlob.OpenConnection(objCnDB, strDatabaseName) Then

                    'Create SQL string for the recordset


                    strSQL = "SELECT * FROM " & strTableName & " Where 1=2"


                    ' Opens an empty, updatable recordset on the target table so that one row can
                    ' be added.
                    If mGlob.OpenRecordSet(objRs, strSQL, objCnDB, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        objRs.AddNew()
                        'Save collected properties to the recordset
                        objRs(strCounter) = strCounterValue
                        objRs("Host Name") = strHostName
                        If String.IsNullOrEmpty(strVMName) = False Then
                            objRs("VM Name") = strVMName
                        End If
                        'this changes are done for displaying in report for vmsummary
                        If IsVMSummary = True Then
                            ' The instance text goes into Hard Disk Name for VM summaries and into
                            ' Instance Name otherwise.
                            objRs("Hard Disk Name") = strInstanceName
                        Else
                            objRs("Instance Name") = strInstanceName
                        End If
                        ' Week holds the caller-supplied label unchanged.
                        objRs("Week") = weekly

                        'handle error while adding collected data to the recordset
                        If Err.Number Then
                            blnValidated = False
                            objRs.CancelUpdate()

                            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreWeeklyPropertiesIntoDB")
                        End If

                        objRs.Update()

                        blnValidated = True
                    End If

                    'Close the database
                    mGlob.CloseRecordset(objRs, True)

                End If

                'close database conneciton
                mGlob.CloseConnection(objCnDB)
            Else
                ' Non-Access back ends receive all arguments unchanged, including the instance
                ' name and week label.
                StoreWeeklyPropertiesIntoSQLDB(strHostName, strVMName, strCounter, strCounterValue, strInstanceName, weekly, strDatabaseName, strTableName, IsVMSummary)
            End If
            
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "StoreWeeklyPropertiesIntoDB")
            mGlob.CloseRecordset(objRs, True)
            mGlob.CloseConnection(objCnDB)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one reading with a fifteen-minute-of-day label into a SQL Server table. The target
    ''' database always comes from GetSQLDBName; the strDatabaseName argument is not consulted.
    ''' </summary>
    Private Sub StoreFifteenMinutesofDayPropertiesIntoSQLDB _
    (ByVal strHostName As String, ByVal strVMName As String, ByVal strCounter As String, ByVal strCounterValue As Double, ByVal strInstance As String, ByVal halfanhourday As String, ByVal strDatabaseName As String, ByVal strTableName As String, Optional ByVal IsVMSummary As Boolean = False)

        Dim blnValidated As Boolean = False
        Dim objCnDB As New SqlConnection() ' Database connection
        Dim objCmdSQL As SqlCommand ' SQL command
        Dim strSQLInsert As String
        Dim strSQL As String = String.Empty
        Dim strSQLColumn As String = String.Empty
        Dim strTempString As String = String.Empty
        Dim strColumn As String = "" 'SQL Query
        Dim strValues As String = ""

        Try
            'Open Connection to SQL database

            'Create SQL string for the recordset
            strTableName = BracketName(strTableName)
            ' The table name has already gone through BracketName, and the three-part name
            ' database.dbo.table is spelled out so the statement does not depend on the
            ' connection's default database.
            strSQL = "SELECT * FROM " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & strTableName & " Where 1=2"

            ' Nothing is inserted unless the connection opens; in that case the method simply
            ' returns.
            If mGlob.OpenSQLConnection(objCnDB, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()) Then

                'Create SQL string to add new record

                If (String.IsNullOrEmpty(strVMName) = False) Then 'VM Summary
                    ' A VM name selects the five-column form. IsVMSummary then decides whether
                    ' @Instance lands in Hard Disk Name or Instance Name.
                    If IsVMSummary = True Then
                        ' The counter name becomes a column name through BracketName. Only the
                        ' values travel as parameters; table and column names are concatenated
                        ' into the statement text.
                        strSQLInsert = "Insert into " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[VM Name],[Hard Disk Name],[FifteenMinutesofDay]) " & "Values (@CounterValue,@HostName,@VMName,@Instance,@Period)"
                    Else
                        strSQLInsert = "Insert into " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[VM Name],[Instance Name],[FifteenMinutesofDay]) " & "Values (@CounterValue,@HostName,@VMName,@Instance,@Period)"
                    End If
                Else
                    ' Example: with an empty strVMName the statement lists four columns (counter,
                    ' Host Name, Instance Name, FifteenMinutesofDay) and never refers to @VMName,
                    ' although AddReadingParameters still binds it. IsVMSummary has no effect in
                    ' this form.
                    strSQLInsert = "Insert into " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[Instance Name],[FifteenMinutesofDay]) " & "Values (@CounterValue,@HostName,@Instance,@Period)"
                End If


                ' The command is tied to the connection just opened, and the period label is
                ' passed as @Period.
                objCmdSQL = New SqlCommand(strSQLInsert, objCnDB)
                AddReadingParameters(objCmdSQL, strCounterValue, strHostName, strVMName, strInstance, halfanhourday)
                'Execute SQL statement
                objCmdSQL.ExecuteNonQuery()

                'handle error while adding collected data to the recordset
                If Err.Number Then
                    blnValidated = False
                    ' On an error reported by the Err object, the command is cancelled and the
                    ' error is logged under this method's name.
                    objCmdSQL.Cancel()

                    mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreFifteenMinutesofDayPropertiesIntoSQLDB")
                End If

                ' The connection is closed directly after the insert, so each reading costs one
                ' open and one close.
                blnValidated = True


                'Close the database
                mGlob.CloseSQLConnection(objCnDB, True)
            End If
        Catch ex As Exception
            ' Logs and closes the connection; the SqlConnection was created up front, so Close
            ' here always has an object to act on.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreFifteenMinutesofDayPropertiesIntoSQLDB")
            objCnDB.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one reading with a half-hour label into the HalfanHour column, following the same
    ''' steps as the fifteen-minute method.
    ''' </summary>
    Private Sub StoreHalfanHourPropertiesIntoSQLDB _
    (ByVal strHostName As String, ByVal strVMName As String, ByVal strCounter As String, ByVal strCounterValue As Double, ByVal strInstance As String, ByVal halfanhourday As String, ByVal strDatabaseName As String, ByVal strTableName As String, Optional ByVal IsVMSummary As Boolean = False)
        Dim blnValidated As Boolean = False
        Dim objCnDB As New SqlConnection() ' Database connection
        Dim objCmdSQL As SqlCommand ' SQL command
        Dim strSQLInsert As String
        Dim strSQL As String = String.Empty
        Dim strSQLColumn As String = String.Empty
        Dim strTempString As String = String.Empty
        Dim strColumn As String = "" 'SQL Query
        Dim strValues As String = ""
        Try
            'Open Connection to SQL database
            'Create SQL string for the recordset
            strTableName = BracketName(strTableName)
            strSQL = "SELECT * FROM " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & strTableName & " Where 1=2"

            ' Like the other SQL methods, this connects to the database named by GetSQLDBName
            ' rather than to strDatabaseName.
            If mGlob.OpenSQLConnection(objCnDB, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()) Then

                'Create SQL string to add new record

                If (String.IsNullOrEmpty(strVMName) = False) Then 'VM Summary
                    If IsVMSummary = True Then
                        ' VM summary rows store the instance text in Hard Disk Name; with a VM
                        ' name but no summary flag, it goes into Instance Name.
                        strSQLInsert = "Insert into " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[VM Name],[Hard Disk Name],[HalfanHour]) " & "Values (@CounterValue,@HostName,@VMName,@Instance,@Period)"
                    Else
                        strSQLInsert = "Insert into " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[VM Name],[Instance Name],[HalfanHour]) " & "Values (@CounterValue,@HostName,@VMName,@Instance,@Period)"
                    End If
                Else
                    ' Host-level readings without a VM name get the four-column form, in which
                    ' @VMName is bound but never used.
                    strSQLInsert = "Insert into " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[Instance Name],[HalfanHour]) " & "Values (@CounterValue,@HostName,@Instance,@Period)"
                End If


                objCmdSQL = New SqlCommand(strSQLInsert, objCnDB)
                ' The half-hour label is passed as @Period.
                AddReadingParameters(objCmdSQL, strCounterValue, strHostName, strVMName, strInstance, halfanhourday)
                'Execute SQL statement
                objCmdSQL.ExecuteNonQuery()

                'handle error while adding collected data to the recordset
                If Err.Number Then
                    blnValidated = False
                    objCmdSQL.Cancel()

                    ' Log entries from this method carry the label
                    ' "StoreDayofHourPropertiesIntoSQLDB" rather than this method's own name.
                    mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreDayofHourPropertiesIntoSQLDB")
                End If

                blnValidated = True


                'Close the database
                mGlob.CloseSQLConnection(objCnDB, True)
            End If
        Catch ex As Exception
            ' The catch also logs under "StoreDayofHourPropertiesIntoSQLDB" and then closes the
            ' connection.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreDayofHourPropertiesIntoSQLDB")
            objCnDB.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one reading labelled with a weekday into the WeekDay column, following the same
    ''' steps as the other SQL methods. strDataBaseName is passed in but the database comes from
    ''' GetSQLDBName.
    ''' </summary>
    Private Sub StoreDayofWeekPropertiesIntoSQLDB _
    (ByVal strHostName As String, ByVal strVMName As String, ByVal strCounter As String, ByVal strCounterValue As Double, ByVal strinstanceName As String, ByVal strWeekday As String, ByVal strDataBaseName As String, ByVal strTableName As String, Optional ByVal IsVMSummary As Boolean = False)
        Dim blnValidated As Boolean = False
        Dim objCnDB As New SqlConnection() ' Database connection
        Dim objCmdSQL As SqlCommand ' SQL command
        Dim strSQLInsert As String
        Dim strSQL As String = String.Empty
        Dim strSQLColumn As String = String.Empty
        Dim strTempString As String = String.Empty
        Dim strColumn As String = "" 'SQL Query
        Dim strValues As String = ""
        Try
            'Open Connection to SQL database
            'Create SQL string for the recordset
            strTableName = BracketName(strTableName)
            strSQL = "SELECT * FROM " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & strTableName & " Where 1=2"

            If mGlob.OpenSQLConnection(objCnDB, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()) Then

                'Create SQL string to add new record

                If (String.IsNullOrEmpty(strVMName) = False) Then 'VM Summary
                    If IsVMSummary = True Then
                        ' With a VM name and IsVMSummary set, the instance text is stored as the
                        ' hard disk name.
                        strSQLInsert = "Insert into " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[VM Name],[Hard Disk Name],[WeekDay]) " & "Values (@CounterValue,@HostName,@VMName,@Instance,@Period)"
                    Else
                        strSQLInsert = "Insert into " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[VM Name],[Instance Name],[WeekDay]) " & "Values (@CounterValue,@HostName,@VMName,@Instance,@Period)"
                    End If
                Else
                    ' Without a VM name, the column list drops VM Name, and the IsVMSummary flag
                    ' has no effect.
                    strSQLInsert = "Insert into " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[Instance Name],[WeekDay]) " & "Values (@CounterValue,@HostName,@Instance,@Period)"
                End If


                objCmdSQL = New SqlCommand(strSQLInsert, objCnDB)
                ' The weekday text is bound as @Period, and the instance name as @Instance.
                AddReadingParameters(objCmdSQL, strCounterValue, strHostName, strVMName, strinstanceName, strWeekday)
                'Execute SQL statement
                objCmdSQL.ExecuteNonQuery()

                'handle error while adding collected data to the recordset
                If Err.Number Then
                    blnValidated = False
                    objCmdSQL.Cancel()

                    mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreDayofWeekPropertiesIntoSQLDB")
                End If

                blnValidated = True


                'Close the database
                mGlob.CloseSQLConnection(objCnDB, True)
            End If
        Catch ex As Exception
            ' Failures are logged under this method's name and the connection is closed; the
            ' exception is not passed on to the caller.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreDayofWeekPropertiesIntoSQLDB")
            objCnDB.Close()
        End Try
    End Sub
#End Region

End Class
