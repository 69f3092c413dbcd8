' Members of the partial DataHandler class that turn a resource name into a per-machine SQL
' database name, fill a primary-key lookup table, create default tables and check whether a table,
' database object or column exists. SQLDbName reads the shared GStr_Resource when it is passed "."
' instead of a name. SeedPrimaryKeyList2, MakeDefaultSQLTables and ObjectExists work on a
' connection the caller has already opened. TableExists2 and CanReadColumn open and close their
' own connection from a connection string.
Imports ARKWECommon
Imports Utilities.DatabaseHelpers
Partial Public Class DataHandler

#Region "Constants"
#End Region

#Region "Event Handler"
    ''' <summary>
    ''' Picks a base database name from a fixed table of resource names, then appends the machine
    ''' name. For example, "Domains" on a computer named SRV1 gives "ARKDom-SRV1", and "Users and
    ''' Groups" gives "User-SRV1".
    ''' </summary>
    Public Function SQLDbName(ByVal AStr_Resource As String) As String
        ' The "." argument stands for the current resource, so callers can ask for the active
        ' resource's database without naming it.
        If AStr_Resource = "." Then AStr_Resource = GStr_Resource
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                SQLDbName = "SELLETOInfo"
            Case "DomainList", "ServerList"
                SQLDbName = "ARKMainDB"
            Case "Domains"
                SQLDbName = "ARKDom"
            Case "Resources", "Shares and Resources"
                SQLDbName = "ARkResource"
            Case "Reports"
                SQLDbName = "ARKBR"
            Case "TempScheduleInfo"
                SQLDbName = "ARKWEtmpSchduleInfo"
            Case "Enumerator"
                SQLDbName = "ArkEnumeration"
            Case "EvalSettings"
                SQLDbName = "ARkEval"
            Case "Archive"
                SQLDbName = "ARkArchive"
            Case "Users", "Users and Groups"
                SQLDbName = "User"
            ' An unmatched name yields an empty string, and the guard below skips the suffix, so
            ' callers can test the result for empty.
            Case Else
                SQLDbName = ""
        End Select
        ' The suffix gives each machine its own database name for the same resource.
        If Not String.IsNullOrEmpty(SQLDbName) Then SQLDbName = SQLDbName & "-" & My.Computer.Name
    End Function

    ''' <summary>
    ''' Fills tblPrimaryKeyList with fixed rows, but only when the table is empty. The same cmd
    ''' object is the connection for the recordset and the target of every Execute. Each row holds a
    ''' view or report name, a kind ('Standard', 'Server' or 'Built-in'), and ten key-column slots
    ''' padded with empty strings.
    ''' </summary>
    Private Sub SeedPrimaryKeyList2(ByRef cmd As Object)
        Dim aRS As Object = CreateObject("ADODB.Recordset")
        Try
        With aRS
            .Open("Select * from tblPrimaryKeyList", cmd, RecordsetCursorType.adOpenForwardOnly, RecordsetLockType.adLockOptimistic)
            ' EOF and BOF together mean the table has no rows. If even one row exists, none of
            ' these inserts run, even when some of the listed rows are absent.
            If .EOF And .bof Then
                ' The inserts pass twelve values with no column list, so they rely on the table
                ' having exactly twelve columns in this order.
                cmd.execute("insert into tblPrimaryKeyList values ('Domains-Shares','Standard','Host Name','Share Name','Path','User Name','Security','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Shares','Server','Share Name','Path','','','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Current Sessions','Server','Client','User','','','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Open Files','Server','Share Name','Folder or File Path','Folder or File Name','','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Others','Server','Resource Name','','','','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('Shares and Resources-Printers','Server','Printer Name','Share Name','','','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('List of permissions for specific users and groups on folders','Built-in','Folderpath','b','c','d','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('List of permissions for folders','Built-in','Folderpath','','','','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('List of all permissions for folders (Inherited & Explicit)','Built-in','Folderpath','b','c','d','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('List of permissions for specific users and groups on files','Built-in','Folder or File Path','b','c','d','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('List of permissions for files','Built-in','Folder or File Path','','','','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('List of effective permissions for users and groups on folders','Built-in','Folder Path','Sub-Folders','Owner','User/Group Name','Type (Inherited & Explicit)','Effective Permissions','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('List of effective permissions for users and groups on files','Built-in','Folder or File Path','','','','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('List of effective permissions for specific users and groups on folders','Built-in','Folder Path','Sub-Folders','Owner','User/Group Name','Type (Inherited & Explicit)','Effective Permissions','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('List of effective permissions for specific users and groups on files','Built-in','Folder or File Path','Folder or File Name','Folder or File Type','Owner','User/Group Name','Type (Inherited & Explicit)','Effective Permissions','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('List of Shares','Built-in','Domain or Server','Share Name','','','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('List of Shares with permissions','Built-in','Domain or Server','Share Name','','','','','','','','')", , adExecuteNoRecords)
                cmd.execute("insert into tblPrimaryKeyList values ('List of printers','Built-in','Domain or Server','Printer Name','c','d','','','','','','')", , adExecuteNoRecords)
            End If
        End With
        Finally
            ' The recordset is closed even if an insert throws, and the exception still reaches
            ' the caller.
            Utilities.DatabaseHelpers.CloseRecordset(aRS)
        End Try
    End Sub

    ''' <summary>
    ''' Each create has its own Try, so a failure does not stop the others. Errors are logged, not
    ''' raised to the caller.
    ''' </summary>
    Public Sub MakeDefaultSQLTables(ByRef ObjSqlConnection As Object, ByVal stDBName As String)
        ' Create Table fails when the table already exists, so calling this on an existing
        ' database only logs one error per table that is already there.
        Try
            ObjSqlConnection.Execute("Create Table [tblError]  (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber bigint, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))", , adExecuteNoRecords)
        Catch ex As Exception
            ' Inside a Catch block, VB sets the Err object from the caught exception, so
            ' Err.Number and Err.Description describe this failure.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTables")
        End Try
        Try
            ObjSqlConnection.Execute("Create Table [tblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2),[ReportDate] nvarchar(100))", , adExecuteNoRecords)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTables")
        End Try
        Try
            ObjSqlConnection.Execute("Create Table [tblComparison] (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)", , adExecuteNoRecords)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTables")
        End Try
    End Sub

    ''' <summary>
    ''' Opens a connection from the string and walks the ADOX catalog. It returns True when an entry
    ''' has type "TABLE" and exactly the given name, so views and system tables never match. An
    ''' empty connection string returns False without connecting.
    ''' </summary>
    Private Function TableExists2(ByVal astrConnection As String, ByRef TableName As String) As Boolean
        Dim objCatalog As Object, aCon As Object
        Dim objTable As Object

        TableExists2 = False
        ' Len is used as a truth value, so any non-zero length counts as present.
        If Len(astrConnection) Then
            objCatalog = CreateObject("ADOX.Catalog")
            objTable = CreateObject("ADOX.Table")

            If OpenDBConnectionEx(aCon, astrConnection) Then
                With objCatalog
                    .ActiveConnection = aCon
                    ' The loop does not stop at a match, and the result stays True once set.
                    For Each objTable In .Tables
                        If objTable.Type = "TABLE" And objTable.Name = TableName Then
                            TableExists2 = True
                        End If
                    Next objTable
                End With
                objCatalog = Nothing
                objTable = Nothing
            End If

            ' The connection is closed whether or not it opened.
            CloseDBConnectionEx(aCon)
            aCon = Nothing
        End If
    End Function

    ''' <summary>
    ''' Counts rows in SQL Server's sys.objects with the given name on the caller's open connection.
    ''' Any object kind with that name (table, view, procedure and so on) makes the result True.
    ''' </summary>
    Private Function ObjectExists(ByVal pConn As Object, ByRef astrviewname As String) As Boolean
        Dim lStr_Query As String = ""
        Dim rsType As Object = Nothing
        ObjectExists = False
        rsType = CreateObject("ADODB.Recordset")
        lStr_Query = "Select count(*) as FldCount from sys.objects where name = " & Quotes(astrviewname)

        rsType = pConn.Execute(lStr_Query)
        ' A non-zero State means Execute returned an open recordset. Otherwise the result stays
        ' False.
        If rsType.state Then
            If rsType.Fields("FldCount").Value = 0 Then
                ObjectExists = False
            ElseIf rsType.Fields("FldCount").Value > 0 Then
                ObjectExists = True
            End If
        End If
        CloseRecordsetEx(rsType)
    End Function

    ''' <summary>
    ''' Tests whether a column can be read by actually selecting it from the table. The result is
    ''' True only when OpenRecordsetEx reports success. It uses its own connection, which is closed
    ''' on both the normal path and the error path.
    ''' </summary>
    Private Function CanReadColumn(ByVal strConnection As String, ByRef strTableName As String, ByRef strcolumname As String) As Boolean

        On Error GoTo errHandle
        Dim pConn As Object = Nothing
        Dim rsType As Object = Nothing
        ' The result starts as False, so any error that jumps to errHandle returns False.
        CanReadColumn = False
        If OpenDBConnectionEx(pConn, strConnection) Then
            If OpenRecordsetEx(pConn, rsType, "Select " & strcolumname & " from " & strTableName) Then
                CanReadColumn = True
            Else
                CanReadColumn = False
            End If
        Else
            CanReadColumn = False
        End If
        CloseRecordsetEx(rsType)
        CloseConnection(pConn)
        pConn = Nothing
        rsType = Nothing
        Exit Function
errHandle:
        If Err.Number = -2147217904 Then
            CanReadColumn = False
        End If

        ' Cleanup after an error closes the recordset and connection only if they exist and are
        ' still open (State <> 0).
        If Not rsType Is Nothing Then
            If rsType.State <> 0 Then
                rsType.Close()
            End If

            rsType = Nothing
        End If
        If Not pConn Is Nothing Then
            If pConn.State <> 0 Then
                pConn.Close()
            End If
            pConn = Nothing
        End If
    End Function

#End Region
End Class
