' Wraps a record-by-record insert session around two late-bound objects. OpenDB hands the database
' name, query and both fields to OpenDatabaseConnectionForInsert. Callers then use AddNewData,
' SetData for each field and UpDateData on the shared Recordset, and CloseDB passes both fields to
' CloseDatabaseConnectionForInsert. Every method catches its own exceptions and logs them through
' WriteToLog instead of throwing.
Imports System.Data.SqlClient
Imports System
Imports System.Data.OleDb

Public Class DatabaseInfo

    Private rsDbInfo As Object
    Private Recordset As Object

    Private Const MODULE_NAME As String = "DatabaseInfo"

    Public Sub New()
        rsDbInfo = Nothing
        Recordset = Nothing
    End Sub

    Public Function OpenDB(ByVal DBName As String, ByVal Query As String) As Boolean
        ' Starts as False, so a False result or a logged exception from the open call leaves the
        ' function returning False.
        OpenDB = False

        Try
            If OpenDatabaseConnectionForInsert(DBName, Query, Recordset, rsDbInfo) = True Then
                OpenDB = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OpenDB")
        End Try
    End Function

    Public Function CloseDB() As Boolean
        Try
            Call CloseDatabaseConnectionForInsert(Recordset, rsDbInfo)
            ' Reached only when the close call doesn't throw; after a logged exception the
            ' function returns its default False.
            CloseDB = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CloseDB")
        End Try
    End Function

    Public Sub SetData(ByVal FieldName As String, ByVal FieldValue As String)
        Try
            ' Before a successful OpenDB, Recordset is Nothing and the call does nothing; a bad
            ' field name or value is logged, not thrown.
            If Not Recordset Is Nothing Then
                Recordset(FieldName) = FieldValue
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SetData")
        End Try
    End Sub

    Public Sub UpDateData()
        Try
            If Not Recordset Is Nothing Then
                Recordset.Update()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "UpdateData")
        End Try
    End Sub

    Public Sub AddNewData()
        Try
            If Not (Recordset Is Nothing) Then
                Recordset.AddNew()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddNewData")
        End Try
    End Sub

    Public Sub GetShareSecurity()

        Try
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetShareSecurity")
        End Try
    End Sub

End Class
