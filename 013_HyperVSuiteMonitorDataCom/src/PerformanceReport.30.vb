' Reads and writes report data for PerformanceReport, choosing at each step between an ADO path
' for an Access back end and a SqlClient path for the other back end, as
' ADConnectionManager.BackEndDatabase decides. GetHardDiskNameFromDB runs a parameterized query
' and merges distinct disk names into a list the caller passes in. FillVMSummaryDataTableinDB
' appends DataTable rows to a table, either through an empty ADO recordset or by handing off to
' FillVMSummaryDataTableinSQLDB, which runs one parameterized INSERT per row. Errors are logged or
' swallowed, not rethrown, so callers get no failure signal.
Option Strict Off
Option Explicit On

Imports System.Management
Imports Microsoft.Win32

Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.Collector_Constants

Partial Public Class PerformanceReport
    Inherits DataCollectionBase

    ''' <summary>
    ''' Adds each distinct "Hard Disk Name" value from strQuery to lstInstance, which the caller
    ''' owns and may already hold entries; names already present are not added again. Values
    ''' fill the query's "?" markers in order. Any exception is swallowed, so a failure leaves
    ''' the list with whatever was added before it.
    ''' </summary>
    Private Sub GetHardDiskNameFromDB(ByVal strDatabaseName As String, ByVal strQuery As String, ByRef lstInstance As List(Of String), ByVal ParamArray Values() As String)
        ' Declared outside the Try so the Catch block can reach them; they are still Nothing if
        ' the failure comes before a connection or recordset is opened.
        Dim conTmp As Object = Nothing
        Dim rs As Object = Nothing
        Try
            Dim blnReturn As Boolean
            blnReturn = False
            Dim rtn As Boolean = False
            ' Access needs an ADODB connection object created here; the other back end opens
            ' into the empty reference through OpenDBConnectionEx. Each later close
            ' must use the helper that matches the same back end.
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                conTmp = CreateObject("ADODB.Connection")
                blnReturn = mGlob.OpenConnection(conTmp, strDatabaseName)
            Else
                blnReturn = mGlob.OpenDBConnectionEx(conTmp, strDatabaseName)
            End If

            If blnReturn Then
                ' The ParamArray is copied into a new list; with no extra arguments the list is
                ' empty and the query is expected to have no "?" markers.
                rs = mGlob.OpenRecordsetWithValues(conTmp, strQuery, New List(Of String)(Values))
                rtn = True

                If rtn Then
                    ' Contains is a linear scan of the whole list, so if it already holds ["d1"]
                    ' and the rows are d1, d2, d2, it ends as ["d1","d2"].
                    Do While (Not rs.EOF)
                        If lstInstance.Contains(rs("Hard Disk Name").Value) = False Then
                            lstInstance.Add(rs("Hard Disk Name").Value)
                        End If
                        rs.MoveNext()
                    Loop

                    ' The recordset is closed before its connection, with the helper pair that
                    ' matches the back end used to open them.
                    If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                        mGlob.CloseRecordset(rs, True)
                    Else
                        mGlob.CloseRecordsetEx(rs)
                    End If
                End If

                If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                    mGlob.CloseConnection(conTmp)
                Else
                    mGlob.CloseDBConnectionEx(conTmp)
                End If
            End If

        Catch ex As Exception
            ' Both objects are closed here whatever step failed, again with the helpers that match
            ' the back end.
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                mGlob.CloseRecordset(rs, True)
                mGlob.CloseConnection(conTmp)
            Else
                mGlob.CloseRecordsetEx(rs)
                mGlob.CloseDBConnectionEx(conTmp)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Builds the path by plain concatenation, so GstrPath must end with a separator: "C:\Data\"
    ''' and "Task1" give "C:\Data\Task1_HyperVCollector.lst". With no As clause the function returns
    ''' Object.
    ''' </summary>
    Private Function GetDBName(ByVal strTaskName As String, ByVal ResourceName As String, ByVal GstrPath As String)
        Dim strMapFileName As String
        strMapFileName = GstrPath & strTaskName & "_HyperVCollector.lst"
        Return strMapFileName
    End Function
    ''' <summary>
    ''' Only records the cancel request; the progress dialog raises this event when its Cancel
    ''' button is clicked.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub
    ''' <summary>
    ''' Appends every row of objdata to MainTable; each DataTable column name must also be a column
    ''' of MainTable, because values are assigned by name.
    ''' </summary>
    Private Sub FillVMSummaryDataTableinDB(ByVal objdata As DataTable, ByVal strDatabaseName As String, ByVal MainTable As String)
        Dim retVal As Boolean = False
        Dim conTmp As Object = Nothing
        Dim rs As Object = Nothing
        Dim strQuery As String = ""
        Dim row As DataRow
        Dim k As Integer
        Dim ColumnValue As String

        Try
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = ADConnectionManager.BackEndDatabaseType.Access) Then
                If mGlob.OpenConnection(conTmp, strDatabaseName) Then
                    ' "Where 1=2" matches no rows, so the recordset carries only the table's
                    ' columns and serves as the target for AddNew.
                    strQuery = "SELECT * FROM [" & MainTable & "] Where 1=2"
                    If mGlob.OpenRecordSet(rs, strQuery, conTmp, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient) Then
                        For Each row In objdata.Rows
                            rs.AddNew()
                            For k = 0 To objdata.Columns.Count - 1
                                ' Every value is written as its string form. A DBNull is left
                                ' unset (Null), as an empty string does not go into a number column.
                                ColumnValue = row.ItemArray(k).ToString()
                                If Not IsDBNull(row(k)) Then rs(objdata.Columns(k).ColumnName) = ColumnValue
                            Next
                            If Err.Number <> 0 Then
                                retVal = False
                                rs.CancelUpdate()
                                mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FillDataTableinDB")
                            End If
                            ' Each row is committed as soon as it is filled, so rows written
                            ' before an exception stay in the table.
                            rs.Update()
                            retVal = True
                        Next
                        mGlob.CloseRecordset(rs, True)
                    End If

                    mGlob.CloseConnection(conTmp)
                End If
            Else
                ' The SQL path writes to the database named by ADConnectionManager.GetSQLDBName.
                FillVMSummaryDataTableinSQLDB(objdata, strDatabaseName, MainTable)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "fillVMSummaryDataTableinDB")
            mGlob.CloseRecordset(rs, True)
            mGlob.CloseConnection(conTmp)
        End Try
    End Sub

    ''' <summary>
    ''' Builds and runs one INSERT per row, with one fresh command and parameter set per row, all on
    ''' a single open connection.
    ''' </summary>
    Private Sub FillVMSummaryDataTableinSQLDB(ByVal objdata As DataTable, ByVal strDataBaseName As String, ByVal MainTable As String)
        Dim retVal As Boolean = False
        Dim conTmp As New SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand
        Dim strQuery As String = String.Empty
        Dim sSQL As String = String.Empty
        Dim strInsertInto As String = String.Empty
        Dim strValues As String = ""
        Dim sVals As String = ""
        Dim row As DataRow
        Dim k As Integer

        Try
            strQuery = "SELECT * FROM [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName & "].dbo." & MainTable & " Where 1=2"
            If mGlob.OpenSQLConnection(conTmp, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName) Then
                For Each row In objdata.Rows
                    strValues = ""
                    sVals = ""
                    cmd = New SqlClient.SqlCommand()
                    For k = 0 To objdata.Columns.Count - 1
                        ' For columns Name and CPU the loop builds "[Name],[CPU]," and "@p0,@p1,",
                        ' and TrimEnd then removes the trailing commas.
                        strValues = strValues & "[" & objdata.Columns(k).ColumnName & "],"
                        sVals = sVals & "@p" & k & ","
                        ' Every value is sent as a string; a DBNull becomes an empty string here,
                        ' while the Access path leaves the field Null.
                        cmd.Parameters.AddWithValue("@p" & k, row.ItemArray(k).ToString())
                    Next
                    strValues = strValues.TrimEnd(",")
                    sVals = sVals.TrimEnd(",")
                    ' MainTable is put after "dbo." exactly as given, with no brackets added,
                    ' unlike the column names.
                    sSQL = "Insert into [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName & "].dbo." & MainTable & "(" & strValues & ") Values (" & sVals & ")"
                    cmd.CommandText = sSQL
                    cmd.Connection = conTmp
                    cmd.ExecuteNonQuery()
                    If Err.Number <> 0 Then
                        retVal = False
                        cmd.Cancel()
                        mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FillDataTableinSQLDB")
                    End If
                    retVal = True
                Next
                ' If an INSERT throws, the Catch block closes the connection instead, and the rows
                ' already inserted remain.
                mGlob.CloseSQLConnection(conTmp, True)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "FillDataTableinSQLDB")
            mGlob.CloseSQLConnection(conTmp, True)
        End Try
    End Sub

    ''' <summary>
    ''' True when CounterInstance holds at least one entry with this instance name that also belongs
    ''' to the given VM or host.
    ''' </summary>
    Private Function IsInstanceExist(ByVal InstanceName As String, ByVal strVMName As String, ByVal strHostName As String) As Boolean
        Dim blnReturn As Boolean = False
        Dim result As List(Of Hyper_V_Suite_Common.CounterInstance) = Nothing
        Try
            ' blnFromVM selects the second key: VM name when it is set, host name otherwise; the
            ' parameter that is not used is ignored.
            If blnFromVM = True Then
                result = CounterInstance.Where(Function(CounterInst) CounterInst.InstanceName = InstanceName And CounterInst.VMName = strVMName).ToList()
            Else
                result = CounterInstance.Where(Function(CounterInst) CounterInst.InstanceName = InstanceName And CounterInst.HostName = strHostName).ToList()
            End If

            If Not IsNothing(result) Then
                If result.Count > 0 Then
                    blnReturn = True
                Else
                    blnReturn = False
                End If
            End If
        Catch ex As Exception
            ' A failed lookup counts as "not found".
            blnReturn = False
        End Try
        Return blnReturn
    End Function

End Class
