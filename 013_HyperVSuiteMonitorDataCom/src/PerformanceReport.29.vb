' Writes single aggregated performance-counter values into SQL Server report tables, one row per
' call, and supplies fixed time-slot labels and a category-to-table lookup for the report. The
' three Store methods share one path: the table name is bracket-quoted, a connection is opened
' through mGlob against the database named by ADConnectionManager, an INSERT column list is chosen
' from whether a VM name is given and whether the row is a VM summary, values are bound by
' AddInsertParameters, and the connection is closed. They differ only in the period column they
' fill: Month, HourDay or Week. Identifiers pass through BracketName, while every value goes in as
' a parameter.
Imports Hyper_V_Suite_Common
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.ComponentModel


Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' Inserts one row holding strCounterValue in the column named by strCounter, tagged with host,
    ''' instance and the Montly label in [Month]. The counter column is chosen at run time, so
    ''' strCounter must name an existing column of the target table or the insert throws and is
    ''' logged by the Catch. Example: host H1, VM V1, counter Avg CPU, table tblX, IsVMSummary False
    ''' gives INSERT INTO [database].dbo.[tblX]([Avg CPU],[Host Name],[VM Name],[Instance
    ''' Name],[Month]) with five bound values.
    ''' </summary>
    Private Sub StoreMontlyPropertiesIntoSQLDB(ByVal strHostName As String, ByVal strVMName As String,
                                               ByVal strCounter As String, ByVal strCounterValue As Double,
                                               ByVal strinstanceName As String, ByVal Montly As String,
                                               ByVal strDataBaseName As String, ByVal strTableName As String,
                                               Optional ByVal IsVMSummary As Boolean = False)
        ' Created unopened and handed to OpenSQLConnection to open, so the Catch below can reach
        ' it to close it.
        Dim sqlConWrite As New SqlConnection
        Dim sqlComWrite As SqlCommand
        Dim blnStoreDataAsync As Boolean = False

        Try
            'Store vm properties and counters into SQL database
            Dim strSqlHostInstanceCheck, strSqlHostInstanceWrite As String
            Dim strQryString As String = String.Empty
            Dim strSqlVMInstanceCheck As String = String.Empty
            Dim strSqlVMInstanceWrite As String = String.Empty

            strSqlHostInstanceCheck = "" : strSqlHostInstanceWrite = ""

            ' Quoted in place so every statement built below uses the bracketed form; a table name
            ' containing ] is escaped rather than ending the identifier early.
            strTableName = BracketName(strTableName)
            strQryString = "SELECT * FROM " & BracketName(ADConnectionManager.GetSQLDBName()) & ".dbo." & strTableName & " Where 1=2"

            ' If the connection cannot be opened, the method returns without inserting anything
            ' and without logging here.
            If mGlob.OpenSQLConnection(sqlConWrite, ADConnectionManager.GetSQLDBName) Then

                ' A null or empty VM name selects the host-level column list, which has no [VM
                ' Name] column; IsVMSummary only matters when a VM name is present.
                If Not String.IsNullOrEmpty(strVMName) Then

                    ' VM summary rows put the instance value into [Hard Disk Name] instead of
                    ' [Instance Name]; the placeholder stays @InstanceName, so the same parameter
                    ' binding serves both shapes.
                    If IsVMSummary = True Then
                        strSqlVMInstanceWrite = "Insert into " & BracketName(ADConnectionManager.GetSQLDBName()) & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[VM Name],[Hard Disk Name],[Month]) Values (" & _
                                            "@CounterValue,@HostName,@VMName,@InstanceName,@Period)"
                    Else
                        strSqlVMInstanceWrite = "Insert into " & BracketName(ADConnectionManager.GetSQLDBName()) & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[VM Name],[Instance Name],[Month]) Values (" & _
                                            "@CounterValue,@HostName,@VMName,@InstanceName,@Period)"
                    End If
                Else
                    ' This host-level statement does not reference @VMName, so the @VMName value
                    ' that AddInsertParameters still adds plays no part in the insert.
                    strSqlVMInstanceWrite = "Insert into " & BracketName(ADConnectionManager.GetSQLDBName()) & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[Instance Name],[Month]) Values (" & _
                                            "@CounterValue,@HostName,@InstanceName,@Period)"
                End If

                ' Only quoted identifiers are concatenated into the command text; host, VM,
                ' instance, period and counter value arrive through parameters.
                sqlComWrite = New SqlCommand(strSqlVMInstanceWrite, sqlConWrite)
                AddInsertParameters(sqlComWrite, strCounterValue, strHostName, strVMName, strinstanceName, Montly)
                ' An unknown counter column, a missing period column or a type mismatch throws
                ' here and jumps straight to the Catch, skipping the lines below.
                sqlComWrite.ExecuteNonQuery()
                If Err.Number <> 0 Then
                    blnStoreDataAsync = False
                    sqlComWrite.Cancel()
                    mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreMontlyPropertiesIntoSQLDB")
                End If

                blnStoreDataAsync = True
                ' The connection is closed here after a successful insert, and in the Catch after a failure.
                mGlob.CloseSQLConnection(sqlConWrite, True)

            End If

        Catch ex As Exception
            ' In a VB Catch block the Err object is filled from the caught exception, so its
            ' number and description are what get logged. Close does not throw on a connection
            ' that never opened.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreMontlyPropertiesIntoSQLDB")
            sqlConWrite.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Same insert path as the monthly store, but the period label goes into [HourDay]; the target
    ''' table must carry that column alongside the counter column named by strCounter.
    ''' </summary>
    Private Sub StoreDayofHourPropertiesIntoSQLDB(ByVal strHostName As String, ByVal strVMName As String,
                                                   ByVal strCounter As String, ByVal strCounterValue As Double,
                                                   ByVal strInstance As String, ByVal hourday As String,
                                                   ByVal strDatabaseName As String, ByVal strTableName As String,
                                                   Optional ByVal IsVMSummary As Boolean = False)
        Dim sqlConWrite As New SqlConnection
        Dim sqlComWrite As SqlCommand
        Dim blnStoreDataAsync As Boolean = False

        Try
            'Store vm properties and counters into SQL database
            Dim strSqlHostInstanceCheck, strSqlHostInstanceWrite As String
            Dim strQryString As String = String.Empty
            Dim strSqlVMInstanceCheck As String = String.Empty
            Dim strSqlVMInstanceWrite As String = String.Empty

            strSqlHostInstanceCheck = "" : strSqlHostInstanceWrite = ""

            strTableName = BracketName(strTableName)
            strQryString = "SELECT * FROM " & BracketName(ADConnectionManager.GetSQLDBName()) & ".dbo." & strTableName & " Where 1=2"
            If mGlob.OpenSQLConnection(sqlConWrite, ADConnectionManager.GetSQLDBName) Then

                ' The column list follows the same three cases as the monthly store: host only,
                ' VM, or VM summary using [Hard Disk Name].
                If Not String.IsNullOrEmpty(strVMName) Then
                    If IsVMSummary = True Then
                        strSqlVMInstanceWrite = "Insert into " & BracketName(ADConnectionManager.GetSQLDBName()) & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[VM Name],[Hard Disk Name],[HourDay]) Values (" & _
                                            "@CounterValue,@HostName,@VMName,@InstanceName,@Period)"
                    Else
                        strSqlVMInstanceWrite = "Insert into " & BracketName(ADConnectionManager.GetSQLDBName()) & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[VM Name],[Instance Name],[HourDay]) Values (" & _
                                            "@CounterValue,@HostName,@VMName,@InstanceName,@Period)"
                    End If
                Else
                    strSqlVMInstanceWrite = "Insert into " & BracketName(ADConnectionManager.GetSQLDBName()) & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[Instance Name],[HourDay]) Values (" & _
                                           "@CounterValue,@HostName,@InstanceName,@Period)"
                End If

                sqlComWrite = New SqlCommand(strSqlVMInstanceWrite, sqlConWrite)
                ' hourday is bound as @Period, the only value whose destination column differs
                ' from the monthly store.
                AddInsertParameters(sqlComWrite, strCounterValue, strHostName, strVMName, strInstance, hourday)
                sqlComWrite.ExecuteNonQuery()
                If Err.Number <> 0 Then
                    blnStoreDataAsync = False
                    sqlComWrite.Cancel()
                    mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreDayofHourPropertiesIntoSQLDB")
                End If

                blnStoreDataAsync = True
                mGlob.CloseSQLConnection(sqlConWrite, True)

            End If

        Catch ex As Exception
            ' Logged under this method's own name so its failures can be told apart from the
            ' monthly and weekly stores.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreDayofHourPropertiesIntoSQLDB")
            sqlConWrite.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Same insert path as the monthly store, but the period label goes into [Week]; strCounter
    ''' must still name an existing column of the table.
    ''' </summary>
    Private Sub StoreWeeklyPropertiesIntoSQLDB(ByVal strHostName As String, ByVal strVMName As String,
                                             ByVal strCounter As String, ByVal strCounterValue As Double,
                                             ByVal strInstance As String, ByVal weekly As String,
                                             ByVal strDatabaseName As String, ByVal strTableName As String,
                                             Optional ByVal IsVMSummary As Boolean = False)
        Dim sqlConWrite As New SqlConnection
        Dim sqlComWrite As SqlCommand
        Dim blnStoreDataAsync As Boolean = False

        Try
            'Store vm properties and counters into SQL database
            Dim strSqlHostInstanceCheck, strSqlHostInstanceWrite As String
            Dim strQryString As String = String.Empty
            Dim strSqlVMInstanceCheck As String = String.Empty
            Dim strSqlVMInstanceWrite As String = String.Empty

            strSqlHostInstanceCheck = "" : strSqlHostInstanceWrite = ""

            strTableName = BracketName(strTableName)
            strQryString = "SELECT * FROM " & BracketName(ADConnectionManager.GetSQLDBName()) & ".dbo." & strTableName & " Where 1=2"
            If mGlob.OpenSQLConnection(sqlConWrite, ADConnectionManager.GetSQLDBName) Then

                ' Column choice again depends on the VM name first and on IsVMSummary second.
                If Not String.IsNullOrEmpty(strVMName) Then
                    If IsVMSummary = True Then
                        strSqlVMInstanceWrite = "Insert into " & BracketName(ADConnectionManager.GetSQLDBName()) & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[VM Name],[Hard Disk Name],[Week]) Values (" & _
                                            "@CounterValue,@HostName,@VMName,@InstanceName,@Period)"
                    Else
                        strSqlVMInstanceWrite = "Insert into " & BracketName(ADConnectionManager.GetSQLDBName()) & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[VM Name],[Instance Name],[Week]) Values (" & _
                                            "@CounterValue,@HostName,@VMName,@InstanceName,@Period)"
                    End If
                Else
                    strSqlVMInstanceWrite = "Insert into " & BracketName(ADConnectionManager.GetSQLDBName()) & ".dbo." & strTableName & "(" & BracketName(strCounter) & ",[Host Name],[Instance Name],[Week]) Values (" & _
                                           "@CounterValue,@HostName,@InstanceName,@Period)"
                End If

                sqlComWrite = New SqlCommand(strSqlVMInstanceWrite, sqlConWrite)
                ' weekly is bound as @Period and lands in [Week].
                AddInsertParameters(sqlComWrite, strCounterValue, strHostName, strVMName, strInstance, weekly)
                sqlComWrite.ExecuteNonQuery()
                If Err.Number <> 0 Then
                    blnStoreDataAsync = False
                    sqlComWrite.Cancel()
                    mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreWeeklyPropertiesIntoSQLDB")
                End If

                blnStoreDataAsync = True
                mGlob.CloseSQLConnection(sqlConWrite, True)

            End If

        Catch ex As Exception
            ' As in the other stores, a failed insert is logged and the connection closed without
            ' rethrowing, so the caller sees no error.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoreWeeklyPropertiesIntoSQLDB")
            sqlConWrite.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Appends the 24 one-hour slot labels of a day, from midnight on, in 12-hour clock form; the
    ''' last slot wraps to 12:00 AM. Index n covers hour n to n+1, so index 13 is 1:00 PM-2:00 PM.
    ''' The list is added to, not cleared, so two calls give 48 entries with each label twice. A
    ''' null list makes the first Add throw, which the empty Catch swallows.
    ''' </summary>
    Private Sub HourList(ByRef lsthours As List(Of String))

        Try

            lsthours.Add("12:00 AM-1:00 AM")
            lsthours.Add("1:00 AM-2:00 AM")
            lsthours.Add("2:00 AM-3:00 AM")
            lsthours.Add("3:00 AM-4:00 AM")
            lsthours.Add("4:00 AM-5:00 AM")
            lsthours.Add("5:00 AM-6:00 AM")
            lsthours.Add("6:00 AM-7:00 AM")
            lsthours.Add("7:00 AM-8:00 AM")
            lsthours.Add("8:00 AM-9:00 AM")
            lsthours.Add("9:00 AM-10:00 AM")
            lsthours.Add("10:00 AM-11:00 AM")
            lsthours.Add("11:00 AM-12:00 PM")
            lsthours.Add("12:00 PM-1:00 PM")
            lsthours.Add("1:00 PM-2:00 PM")
            lsthours.Add("2:00 PM-3:00 PM")
            lsthours.Add("3:00 PM-4:00 PM")
            lsthours.Add("4:00 PM-5:00 PM")
            lsthours.Add("5:00 PM-6:00 PM")
            lsthours.Add("6:00 PM-7:00 PM")
            lsthours.Add("7:00 PM-8:00 PM")
            lsthours.Add("8:00 PM-9:00 PM")
            lsthours.Add("9:00 PM-10:00 PM")
            lsthours.Add("10:00 PM-11:00 PM")
            lsthours.Add("11:00 PM-12:00 AM")
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Appends 48 half-hour labels; index n starts n times 30 minutes after midnight, so index 27
    ''' starts at 810 minutes, 1:30 PM, and reads 1:30 PM-2:00 PM. As with the hourly list, existing
    ''' entries are kept and exceptions are swallowed.
    ''' </summary>
    Private Sub HalfHourList(ByRef lsthalfhour As List(Of String))

        Try

            lsthalfhour.Add("12:00 AM-12:30 AM")
            lsthalfhour.Add("12:30 AM-1:00 AM")
            lsthalfhour.Add("1:00 AM-1:30 AM")
            lsthalfhour.Add("1:30 AM-2:00 AM")
            lsthalfhour.Add("2:00 AM-2:30 AM")
            lsthalfhour.Add("2:30 AM-3:00 AM")
            lsthalfhour.Add("3:00 AM-3:30 AM")
            lsthalfhour.Add("3:30 AM-4:00 AM")
            lsthalfhour.Add("4:00 AM-4:30 AM")
            lsthalfhour.Add("4:30 AM-5:00 AM")
            lsthalfhour.Add("5:00 AM-5:30 AM")
            lsthalfhour.Add("5:30 AM-6:00 AM")
            lsthalfhour.Add("6:00 AM-6:30 AM")
            lsthalfhour.Add("6:30 AM-7:00 AM")
            lsthalfhour.Add("7:00 AM-7:30 AM")
            lsthalfhour.Add("7:30 AM-8:00 AM")
            lsthalfhour.Add("8:00 AM-8:30 AM")
            lsthalfhour.Add("8:30 AM-9:00 AM")
            lsthalfhour.Add("9:00 AM-9:30 AM")
            lsthalfhour.Add("9:30 AM-10:00 AM")
            lsthalfhour.Add("10:00 AM-10:30 AM")
            lsthalfhour.Add("10:30 AM-11:00 AM")
            lsthalfhour.Add("11:00 AM-11:30 AM")
            lsthalfhour.Add("11:30 AM-12:00 PM")
            lsthalfhour.Add("12:00 PM-12:30 PM")
            lsthalfhour.Add("12:30 PM-1:00 PM")
            lsthalfhour.Add("1:00 PM-1:30 PM")
            lsthalfhour.Add("1:30 PM-2:00 PM")
            lsthalfhour.Add("2:00 PM-2:30 PM")
            lsthalfhour.Add("2:30 PM-3:00 PM")
            lsthalfhour.Add("3:00 PM-3:30 PM")
            lsthalfhour.Add("3:30 PM-4:00 PM")
            lsthalfhour.Add("4:00 PM-4:30 PM")
            lsthalfhour.Add("4:30 PM-5:00 PM")
            lsthalfhour.Add("5:00 PM-5:30 PM")
            lsthalfhour.Add("5:30 PM-6:00 PM")
            lsthalfhour.Add("6:00 PM-6:30 PM")
            lsthalfhour.Add("6:30 PM-7:00 PM")
            lsthalfhour.Add("7:00 PM-7:30 PM")
            lsthalfhour.Add("7:30 PM-8:00 PM")
            lsthalfhour.Add("8:00 PM-8:30 PM")
            lsthalfhour.Add("8:30 PM-9:00 PM")
            lsthalfhour.Add("9:00 PM-9:30 PM")
            lsthalfhour.Add("9:30 PM-10:00 PM")
            lsthalfhour.Add("10:00 PM-10:30 PM")
            lsthalfhour.Add("10:30 PM-11:00 PM")
            lsthalfhour.Add("11:00 PM-11:30 PM")
            lsthalfhour.Add("11:30 PM-12:00 AM")
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Appends 96 quarter-hour labels; index n starts n times 15 minutes after midnight, so index
    ''' 53 starts at 795 minutes, 1:15 PM, and reads 1:15 PM-1:30 PM. The final slot wraps to 12:00
    ''' AM, and a failure leaves the list as far as it got.
    ''' </summary>
    Private Sub FifteenMinutesList(ByRef lstfifteenMinutes As List(Of String))
        Try
            lstfifteenMinutes.Add("12:00 AM-12:15 AM")
            lstfifteenMinutes.Add("12:15 AM-12:30 AM")
            lstfifteenMinutes.Add("12:30 AM-12:45 AM")
            lstfifteenMinutes.Add("12:45 AM-1:00 AM")
            lstfifteenMinutes.Add("1:00 AM-1:15 AM")
            lstfifteenMinutes.Add("1:15 AM-1:30 AM")
            lstfifteenMinutes.Add("1:30 AM-1:45 AM")
            lstfifteenMinutes.Add("1:45 AM-2:00 AM")
            lstfifteenMinutes.Add("2:00 AM-2:15 AM")
            lstfifteenMinutes.Add("2:15 AM-2:30 AM")
            lstfifteenMinutes.Add("2:30 AM-2:45 AM")
            lstfifteenMinutes.Add("2:45 AM-3:00 AM")
            lstfifteenMinutes.Add("3:00 AM-3:15 AM")
            lstfifteenMinutes.Add("3:15 AM-3:30 AM")
            lstfifteenMinutes.Add("3:30 AM-3:45 AM")
            lstfifteenMinutes.Add("3:45 AM-4:00 AM")
            lstfifteenMinutes.Add("4:00 AM-4:15 AM")
            lstfifteenMinutes.Add("4:15 AM-4:30 AM")
            lstfifteenMinutes.Add("4:30 AM-4:45 AM")
            lstfifteenMinutes.Add("4:45 AM-5:00 AM")
            lstfifteenMinutes.Add("5:00 AM-5:15 AM")
            lstfifteenMinutes.Add("5:15 AM-5:30 AM")
            lstfifteenMinutes.Add("5:30 AM-5:45 AM")
            lstfifteenMinutes.Add("5:45 AM-6:00 AM")
            lstfifteenMinutes.Add("6:00 AM-6:15 AM")
            lstfifteenMinutes.Add("6:15 AM-6:30 AM")
            lstfifteenMinutes.Add("6:30 AM-6:45 AM")
            lstfifteenMinutes.Add("6:45 AM-7:00 AM")
            lstfifteenMinutes.Add("7:00 AM-7:15 AM")
            lstfifteenMinutes.Add("7:15 AM-7:30 AM")
            lstfifteenMinutes.Add("7:30 AM-7:45 AM")
            lstfifteenMinutes.Add("7:45 AM-8:00 AM")
            lstfifteenMinutes.Add("8:00 AM-8:15 AM")
            lstfifteenMinutes.Add("8:15 AM-8:30 AM")
            lstfifteenMinutes.Add("8:30 AM-8:45 AM")
            lstfifteenMinutes.Add("8:45 AM-9:00 AM")
            lstfifteenMinutes.Add("9:00 AM-9:15 AM")
            lstfifteenMinutes.Add("9:15 AM-9:30 AM")
            lstfifteenMinutes.Add("9:30 AM-9:45 AM")
            lstfifteenMinutes.Add("9:45 AM-10:00 AM")
            lstfifteenMinutes.Add("10:00 AM-10:15 AM")
            lstfifteenMinutes.Add("10:15 AM-10:30 AM")
            lstfifteenMinutes.Add("10:30 AM-10:45 AM")
            lstfifteenMinutes.Add("10:45 AM-11:00 AM")
            lstfifteenMinutes.Add("11:00 AM-11:15 AM")
            lstfifteenMinutes.Add("11:15 AM-11:30 AM")
            lstfifteenMinutes.Add("11:30 AM-11:45 AM")
            lstfifteenMinutes.Add("11:45 AM-12:00 PM")
            lstfifteenMinutes.Add("12:00 PM-12:15 PM")
            lstfifteenMinutes.Add("12:15 PM-12:30 PM")
            lstfifteenMinutes.Add("12:30 PM-12:45 PM")
            lstfifteenMinutes.Add("12:45 PM-1:00 PM")
            lstfifteenMinutes.Add("1:00 PM-1:15 PM")
            lstfifteenMinutes.Add("1:15 PM-1:30 PM")
            lstfifteenMinutes.Add("1:30 PM-1:45 PM")
            lstfifteenMinutes.Add("1:45 PM-2:00 PM")
            lstfifteenMinutes.Add("2:00 PM-2:15 PM")
            lstfifteenMinutes.Add("2:15 PM-2:30 PM")
            lstfifteenMinutes.Add("2:30 PM-2:45 PM")
            lstfifteenMinutes.Add("2:45 PM-3:00 PM")
            lstfifteenMinutes.Add("3:00 PM-3:15 PM")
            lstfifteenMinutes.Add("3:15 PM-3:30 PM")
            lstfifteenMinutes.Add("3:30 PM-3:45 PM")
            lstfifteenMinutes.Add("3:45 PM-4:00 PM")
            lstfifteenMinutes.Add("4:00 PM-4:15 PM")
            lstfifteenMinutes.Add("4:15 PM-4:30 PM")
            lstfifteenMinutes.Add("4:30 PM-4:45 PM")
            lstfifteenMinutes.Add("4:45 PM-5:00 PM")
            lstfifteenMinutes.Add("5:00 PM-5:15 PM")
            lstfifteenMinutes.Add("5:15 PM-5:30 PM")
            lstfifteenMinutes.Add("5:30 PM-5:45 PM")
            lstfifteenMinutes.Add("5:45 PM-6:00 PM")
            lstfifteenMinutes.Add("6:00 PM-6:15 PM")
            lstfifteenMinutes.Add("6:15 PM-6:30 PM")
            lstfifteenMinutes.Add("6:30 PM-6:45 PM")
            lstfifteenMinutes.Add("6:45 PM-7:00 PM")
            lstfifteenMinutes.Add("7:00 PM-7:15 PM")
            lstfifteenMinutes.Add("7:15 PM-7:30 PM")
            lstfifteenMinutes.Add("7:30 PM-7:45 PM")
            lstfifteenMinutes.Add("7:45 PM-8:00 PM")
            lstfifteenMinutes.Add("8:00 PM-8:15 PM")
            lstfifteenMinutes.Add("8:15 PM-8:30 PM")
            lstfifteenMinutes.Add("8:30 PM-8:45 PM")
            lstfifteenMinutes.Add("8:45 PM-9:00 PM")
            lstfifteenMinutes.Add("9:00 PM-9:15 PM")
            lstfifteenMinutes.Add("9:15 PM-9:30 PM")
            lstfifteenMinutes.Add("9:30 PM-9:45 PM")
            lstfifteenMinutes.Add("9:45 PM-10:00 PM")
            lstfifteenMinutes.Add("10:00 PM-10:15 PM")
            lstfifteenMinutes.Add("10:15 PM-10:30 PM")
            lstfifteenMinutes.Add("10:30 PM-10:45 PM")
            lstfifteenMinutes.Add("10:45 PM-11:00 PM")
            lstfifteenMinutes.Add("11:00 PM-11:15 PM")
            lstfifteenMinutes.Add("11:15 PM-11:30 PM")
            lstfifteenMinutes.Add("11:30 PM-11:45 PM")
            lstfifteenMinutes.Add("11:45 PM-12:00 AM")
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Maps a report category label to its table name, returned already in brackets. A label that
    ''' matches no Case leaves the function's implicit return value unset, so the caller receives
    ''' Nothing.
    ''' </summary>
    Private Function DbTableName(ByVal strTableName As String) As String

        Select Case strTableName
            Case "Host Memory"
                DbTableName = "[tblHostMonitorMemory]"
            Case "Host Processor"
                DbTableName = "[tblHostMonitorProcessor]"
            Case "Host Network"
                DbTableName = "[tblHostMonitorNetwork]"
            Case "Host Storage"
                DbTableName = "[tblHostMonitorStorage]"
            Case "VM Memory"
                DbTableName = "[tblVMMonitorMemory]"
            Case "VM Processor"
                DbTableName = "[tblVMMonitorProcessor]"
            Case "VM Network"
                DbTableName = "[tblVMMonitorNetwork]"
            Case "VM Storage"
                DbTableName = "[tblVMMonitorStorage]"
            Case "VM Summary"
                DbTableName = "[tblVMSummaryMonitor]"
        End Select
    End Function


    ''' <summary>
    ''' Quotes a SQL Server identifier: each closing bracket is doubled and the result wrapped, so
    ''' My]Table becomes [My]]Table], which SQL Server reads back as the single name My]Table. A
    ''' null name is treated as empty before wrapping.
    ''' </summary>
    Private Shared Function BracketName(ByVal strName As String) As String
        Return "[" & If(strName, String.Empty).Replace("]", "]]") & "]"
    End Function


    ''' <summary>
    ''' Binds the five named values the insert statements refer to; a statement that omits a
    ''' placeholder simply ignores that value. CObj lets the If operator mix a String with DBNull,
    ''' and a null string becomes DBNull.Value because a parameter whose value is Nothing is not
    ''' sent and the command would fail for a missing parameter, while an empty string is passed
    ''' through unchanged.
    ''' </summary>
    Private Shared Sub AddInsertParameters(ByVal sqlCom As SqlCommand, ByVal dblCounterValue As Double,
                                           ByVal strHostName As String, ByVal strVMName As String,
                                           ByVal strInstance As String, ByVal strPeriod As String)
        ' The counter value is a Double and never null, so it is bound directly; AddWithValue
        ' infers the SQL type from the .NET value, float here and nvarchar for the strings below.
        sqlCom.Parameters.AddWithValue("@CounterValue", dblCounterValue)
        sqlCom.Parameters.AddWithValue("@HostName", If(CObj(strHostName), DBNull.Value))
        sqlCom.Parameters.AddWithValue("@VMName", If(CObj(strVMName), DBNull.Value))
        sqlCom.Parameters.AddWithValue("@InstanceName", If(CObj(strInstance), DBNull.Value))
        sqlCom.Parameters.AddWithValue("@Period", If(CObj(strPeriod), DBNull.Value))
    End Sub

End Class
