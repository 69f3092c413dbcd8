' Ensures three per-resource SQL tables exist: an error log, a report status table and a
' comparison table. Each name is a prefix built from the resource and timestamp names plus a fixed
' suffix, and a table is created only when ObjectExists reports it missing, so repeated calls keep
' existing tables and rows.
Option Strict Off
Option Explicit On

Imports ARKWECommon

Partial Public Class DataHandler

    ''' <summary>
    ''' ObjSqlConnection is used late-bound through Execute; strDBName is not read here.
    ''' </summary>
    Public Sub MakeDefaultScheduleSQLTables(ByRef ObjSqlConnection As Object, ByVal strDBName As String, ByVal TimeStampName As String, ByVal ResourceName As String)
        Try
            'creating table to store error log
            If ObjectExists(ObjSqlConnection, mGlob.GetSQLTablesPrefixName(ResourceName, TimeStampName) & "tblError") = False Then
                ' adExecuteNoRecords tells ADO the command returns no rowset.
                ObjSqlConnection.Execute("Create Table [" & mGlob.GetSQLTablesPrefixName(ResourceName, TimeStampName) & "tblError]  (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber bigint, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))", , adExecuteNoRecords)
            End If

            'creating table to store Report Execution Status
            If ObjectExists(ObjSqlConnection, mGlob.GetSQLTablesPrefixName(ResourceName, TimeStampName) & "tblStatus") = False Then
                ' ReportStatus holds at most two characters, and ReportDate is stored as text
                ' rather than a date type.
                ObjSqlConnection.Execute("Create Table [" & mGlob.GetSQLTablesPrefixName(ResourceName, TimeStampName) & "tblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2),[ReportDate] nvarchar(100))", , adExecuteNoRecords)
            End If

            If ObjectExists(ObjSqlConnection, mGlob.GetSQLTablesPrefixName(ResourceName, TimeStampName) & "tblComparison") = False Then
                ObjSqlConnection.Execute("Create Table [" & mGlob.GetSQLTablesPrefixName(ResourceName, TimeStampName) & "tblComparison] (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)", , adExecuteNoRecords)
            End If

        Catch ex As Exception
            ' The exception is logged but not rethrown, so tables created before a failure remain
            ' and the caller carries on without knowing.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultScheduleSQLTables")
        End Try
    End Sub
End Class
