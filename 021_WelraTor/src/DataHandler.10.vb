' Probes whether a Jet database table can be queried for a given field list. It opens an ADODB
' connection and recordset, runs a select, then closes both through helper methods.
Option Strict Off
Option Explicit On

Partial Public Class DataHandler

    Private Function QueryJetTable(ByVal databasePath As String, ByRef tableName As String, ByRef fieldList As String) As Boolean
        On Error GoTo ErrorHandler
        Dim db As Object
        Dim rs As Object
        Dim WorkForList As Boolean
        db = Nothing
        rs = Nothing

        QueryJetTable = True
        ' Returns True without opening anything when the back end is 0 and no path is given.
        If (SELLETOCommon.ADConnectionManager.BackEndDatabase = 0 And Len(databasePath) = 0) Then Exit Function

        db = CreateObject("ADODB.Connection")
        rs = CreateObject("ADODB.Recordset")

        db.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & databasePath)
        ' Opens with a static cursor (3) and pessimistic locking (2).
        Call rs.Open("Select " & fieldList & " from " & tableName, db, 3, 2)
        WorkForList = True
        Call Utilities.DatabaseHelpers.CloseRecordset(rs, WorkForList)
        Call Utilities.DatabaseHelpers.CloseConnection(db)
        db = Nothing
        rs = Nothing
        Exit Function


ErrorHandler:

        ' Only this error code yields False, so any other failure still returns True.
        If Err.Number = -2147217904 Then
            QueryJetTable = False
        End If


        ' Any step may have failed, so each object is checked for Nothing and closed only if it is
        ' still open.
        If Not (rs Is Nothing) Then
            If Not rs.State = 0 Then rs.Close()
            rs = Nothing
        End If

        If Not (db Is Nothing) Then
            If Not db.State = 0 Then db.Close()
            db = Nothing
        End If

    End Function


End Class
