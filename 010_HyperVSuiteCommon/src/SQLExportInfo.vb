' Copies report results into SQL Server tables named after each report. InitializeSQlConnection
' builds a connection string from ADConnectionManager settings, opens it and calls
' CreateSQLExportTables so the destination table exists with the expected columns before any rows
' arrive; it also normalizes one Shares report name through its ByRef argument. The export methods
' then stream rows with SqlBulkCopy from a query reader, a DataTable or a DataGridView, tagging
' rows with a Source Name and a Task Run Time. Errors are logged through WriteToLog and swallowed,
' so callers never receive an exception from these methods.
Imports System.Data.SqlClient
Imports System.Windows.Forms

Public Class SQLExportInfo

    ''' <summary>
    ''' Module tag passed to every WriteToLog call in this class, paired with a per-method label, so
    ''' log entries can be traced back to this class.
    ''' </summary>
    Public Const MODULE_NAME As String = "SQLExportInfo"
    ''' <summary>
    ''' When True, SavePermissionDataInTableForReportViwer copies at most 10 grid rows into the
    ''' export table; when False the whole grid is copied.
    ''' </summary>
    Public Property IsEval As Boolean
    ''' <summary>
    ''' Starts as an empty DataTable rather than Nothing, so code reading it can touch Columns and
    ''' Rows without a null check.
    ''' </summary>
    Public Property ScheduleExportTable As DataTable = New DataTable

    ''' <summary>
    ''' Maps either a short report key such as Report211 or the full report title to the full title,
    ''' which CreateSQLExportTables uses as the SQL table name. Matching is exact and
    ''' case-sensitive. An unknown input falls through every branch and returns String.Empty.
    ''' Example: Report214 and its own title both return 'List of effective permissions for users
    ''' and groups on folders'.
    ''' </summary>
    Public Function GetReportName(ByVal ReportID As String) As String
        Dim ReportName As String = String.Empty
        Try
            If ReportID = "Report222" OrElse ReportID = "List of permissions for specific users and groups on folders" Then
                ReportName = "List of permissions for specific users and groups on folders"
                ' Exit Try jumps straight past End Try to the Return, so no later branch is tested
                ' once a match is found.
                Exit Try
            ElseIf ReportID = "Report211" OrElse ReportID = "List of permissions for folders" Then
                ReportName = "List of permissions for folders"
                Exit Try
            ElseIf ReportID = "Report213" OrElse ReportID = "List of all permissions for folders (Inherited & Explicit)" Then
                ReportName = "List of all permissions for folders (Inherited & Explicit)"
                Exit Try
            ElseIf ReportID = "Report223" OrElse ReportID = "List of permissions for specific users and groups on files" Then
                ReportName = "List of permissions for specific users and groups on files"
                Exit Try
            ElseIf ReportID = "Report212" OrElse ReportID = "List of permissions for files" Then
                ReportName = "List of permissions for files"
                Exit Try
            ElseIf ReportID = "Report214" OrElse ReportID = "List of effective permissions for users and groups on folders" Then
                ReportName = "List of effective permissions for users and groups on folders"
                Exit Try
            ElseIf ReportID = "Report215" OrElse ReportID = "List of effective permissions for users and groups on files" Then
                ReportName = "List of effective permissions for users and groups on files"
                Exit Try
            ElseIf ReportID = "Report224" OrElse ReportID = "List of effective permissions for specific users and groups on folders" Then
                ReportName = "List of effective permissions for specific users and groups on folders"
                Exit Try
            ElseIf ReportID = "Report225" OrElse ReportID = "List of effective permissions for specific users and groups on files" Then
                ReportName = "List of effective permissions for specific users and groups on files"
                Exit Try
            ElseIf ReportID = "Report226" OrElse ReportID = "Effective DAC permissions for specific users and groups on folders" Then
                ReportName = "Effective DAC permissions for specific users and groups on folders"
                Exit Try
            ElseIf ReportID = "Report216" OrElse ReportID = "Effective DAC permissions for Accounts having permissions on specific folders" Then
                ReportName = "Effective DAC permissions for Accounts having permissions on specific folders"
                Exit Try
            ElseIf ReportID = "Report217" OrElse ReportID = "List of Central Access Policies (CAP) and Central Access Rules on the Domain" Then
                ReportName = "List of Central Access Policies (CAP) and Central Access Rules on the Domain"
                Exit Try
            ElseIf ReportID = "Report218" OrElse ReportID = "Folders affected/not affected by DAC Central Access Policies" OrElse ReportID = "Folders affected_not affected by DAC Central Access Policies" Then
                ReportName = "Folders affected_not affected by DAC Central Access Policies"
            End If
        Catch ex As Exception
            ' A failure here is only logged; the caller still receives whatever ReportName held,
            ' normally String.Empty.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetReportName")
        End Try
        Return ReportName
    End Function

#Region "Creates SQL Database Tables"

    ''' <summary>
    ''' Asks sys.objects how many objects carry the given name and returns True when the count is
    ''' above zero. The name travels as a parameter, so spaces, brackets and quotes in report titles
    ''' need no escaping. Any object type with that name counts, not only tables. The connection
    ''' must already be open.
    ''' </summary>
    Private Function TableExistsScheduleSQL(ByRef Connection As SqlConnection, ByRef TableName As String) As Boolean
        ' Assigning Nothing to a Boolean gives False, so if the query throws, the method logs and
        ' returns False and CreateSQLExportTables takes its create branch.
        Dim Exstatus As Boolean = Nothing
        Try

            Dim Exstr As String = "Select count(*) as FldCount from sys.objects where name = @TableName"
            Dim ExCmd As SqlCommand = New SqlCommand(Exstr, Connection)
            ExCmd.Parameters.AddWithValue("@TableName", TableName)
            Dim intCnt As Integer
            ' ExecuteScalar returns the single count cell and Convert.ToInt32 turns it into an
            ' Integer; a count is never negative, so one of the two branches below always sets the
            ' status.
            intCnt = Convert.ToInt32(ExCmd.ExecuteScalar())
            If intCnt = 0 Then
                '''''''''''' Table not found
                Exstatus = False
            ElseIf intCnt > 0 Then
                '''' Table found!
                Exstatus = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "TableExistsScheduleSQL")
        End Try

        Return Exstatus

    End Function

    ''' <summary>
    ''' Makes sure the destination table for one report exists before a bulk copy writes into it.
    ''' When the table is missing it is created with a fixed column list that starts with Source
    ''' Name and Task Run Time; when it exists, most report blocks alter it so its columns match the
    ''' create statement. ReportID is ByRef and may be rewritten in place. DBConnection is
    ''' late-bound and must be an open SqlConnection. GrdData matters only for Compare Report. Any
    ''' failure skips the remaining steps and is only logged.
    ''' </summary>
    Public Sub CreateSQLExportTables(ByRef ReportID As String, ByRef DBConnection As Object, Optional ByRef GrdData As DataGridView = Nothing)

        Dim SQLCmd As SqlCommand
        Dim ScriptQuery As String = String.Empty
        Dim strScript As String = String.Empty

        Try

            '(Domains - Shares)
            If ReportID = "Domains - Shares" Then
                ' The Shares and list reports name their tables directly in the CREATE text;
                ' GetReportName would return String.Empty for these IDs.
                If Not (TableExistsScheduleSQL(DBConnection, "Domains - Shares")) Then
                    SQLCmd = New SqlCommand("Create table [Domains - Shares] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Share Name] nvarchar(255), Path nvarchar(max), [User Name] nvarchar(255), [Security] nvarchar(255), [Maximum Uses] nvarchar(15), Comment nvarchar(max))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If
            End If

            '(Shares and Resources-Shares)
            If ReportID = "Shares and Resources-Shares" OrElse ReportID = "Shares and Resources - Shares" Then
                ' Accepts both the unspaced and the spaced hyphen spelling; both share the single
                ' table 'Shares and Resources-Shares'.
                If Not (TableExistsScheduleSQL(DBConnection, "Shares and Resources-Shares")) Then
                    ' Because ReportID is ByRef, the caller's variable now holds the table's real
                    ' name. This rename only happens when the table is missing;
                    ' InitializeSQlConnection repeats it after this method returns, so the caller
                    ' sees the normalized name either way.
                    If ReportID = "Shares and Resources - Shares" Then
                        ReportID = "Shares and Resources-Shares"
                    End If
                    SQLCmd = New SqlCommand("Create table [Shares and Resources-Shares] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Share Name] nvarchar(255),Path nvarchar(max),[User Name] nvarchar(255),[Security] nvarchar(255),[Maximum Uses] nvarchar(15),Comment nvarchar(max))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If
            End If

            '(Shares and Resources - Folders)
            If ReportID = "Shares and Resources - Folders" Then
                If Not (TableExistsScheduleSQL(DBConnection, "Shares and Resources - Folders")) Then
                    SQLCmd = New SqlCommand("Create table [Shares and Resources - Folders] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Share Name] nvarchar(255),[Folder Path] nvarchar(255),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[User Name] nvarchar(255),[Security] nvarchar(255),[Inherited]nvarchar(15),[Apply To] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If
            End If

            '(Shares and Resources - Files)
            If ReportID = "Shares and Resources - Files" Then
                If Not (TableExistsScheduleSQL(DBConnection, "Shares and Resources - Files")) Then
                    SQLCmd = New SqlCommand("Create table [Shares and Resources - Files] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Share Name] nvarchar(255),[Folder or File Path] nvarchar(255),[Folder or File Name] nvarchar(255),[Folder or File Type] nvarchar(255),[Owner] nvarchar(255),[User Name] nvarchar(255),[Security] nvarchar(255),[Inherited] nvarchar(15),[Apply To] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If
            End If

            '(List of Shares)
            If ReportID = "List of Shares" Then
                If Not (TableExistsScheduleSQL(DBConnection, "List of Shares")) Then
                    SQLCmd = New SqlCommand("Create table [List of Shares] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Domain or Server] nvarchar(255),[Share Name] nvarchar(255),Path nvarchar(max),[Maximum Uses] nvarchar(15),Comment nvarchar(max))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If
            End If

            '(List of Shares with permissions)
            If ReportID = "List of Shares with permissions" Then
                If Not (TableExistsScheduleSQL(DBConnection, "List of Shares with permissions")) Then
                    SQLCmd = New SqlCommand("Create table [List of Shares with permissions] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Domain or Server] nvarchar(255),[Share Name] nvarchar(255),[User Name] nvarchar(255),[Security] nvarchar(255),Path nvarchar(max),[Maximum Uses] nvarchar(15),[Comment] nvarchar(max))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If
            End If

            'Compare Report
            If ReportID = "Compare Report" Then
                ' The Compare Report schema follows the grid handed in, so GrdData must not be
                ' Nothing when this ID arrives and the table does not yet exist.
                If Not (TableExistsScheduleSQL(DBConnection, ReportID)) Then
                    ScriptQuery = "Create table [" & ReportID & " ] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),"
                    ' Every grid column becomes an nvarchar(max) column named after
                    ' DataGridViewColumn.Name, not its header text. Example: columns ColA and ColB
                    ' append '[ColA] nvarchar(max),[ColB] nvarchar(max),' after the Task Run Time
                    ' column.
                    For Each GrdCols As DataGridViewColumn In GrdData.Columns
                        ScriptQuery = ScriptQuery & "[" & GrdCols.Name & "] nvarchar(max),"
                    Next
                    ' TrimEnd drops the trailing comma left by the loop before the closing
                    ' parenthesis is added; with no grid columns it drops the comma after Task Run
                    ' Time, leaving a two-column table.
                    ScriptQuery = ScriptQuery.TrimEnd(",") & ")"
                    SQLCmd = New SqlCommand(ScriptQuery, DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If
            End If

            'Report 22- List of permissions for specific users and groups on folders concatenated for export' 
            If (ReportID = "Report222") OrElse (ReportID = "List of permissions for specific users and groups on folders") Then

                ' From here on each report block resolves its table name through GetReportName, so
                ' the short key and the full title reach the same table.
                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[User Name] nvarchar(255),[Folder Path] nvarchar(max),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Access Type] nvarchar(255),[Inherited] nvarchar(255),[Security] nvarchar(255),[Apply To] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    ' An existing table gets Folder Path set to nvarchar(max), matching the create
                    ' statement above; repeating it on a table that already has that type changes
                    ' nothing, so every call can run it.
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If

            End If

            'Report 21 -List of permissions for folders concatenated for export' 
            If (ReportID = "Report211") OrElse (ReportID = "List of permissions for folders") Then

                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(max),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[User Name] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Access Type] nvarchar(255),[Inherited] nvarchar(255),[Security] nvarchar(255),[Apply To] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If

            End If


            'Report 23- List of all permissions for folders (Inherited & Explicit) concatenated for export' 
            If (ReportID = "Report213") OrElse (ReportID = "List of all permissions for folders (Inherited & Explicit)") Then

                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    ' Account Type and Access Type sit at the end of the column list, which is
                    ' where the ALTER below appends them on tables that lack them, so both paths
                    ' give the same column order.
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(max),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[User Name] nvarchar(255),[Security] nvarchar(255),[Inherited] nvarchar(15),[Apply To] nvarchar(255),[Type(Inherited & Explicit)] nvarchar(max), [Account Type] nvarchar(255), [Access Type] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)

                    SQLCmd.ExecuteNonQuery()

                    ' Adds Account Type and Access Type only when INFORMATION_SCHEMA.columns shows
                    ' no Account Type column for this table. Without the guard a repeat run would
                    ' raise a duplicate column error and land in the Catch. Only Account Type is
                    ' tested, so a table holding just that one column is left as it is.
                    strScript = "IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "] " & " add [Account Type] nvarchar(255), [Access Type] nvarchar(255)"

                    SQLCmd = New SqlCommand(strScript, DBConnection)

                    SQLCmd.ExecuteNonQuery()

                End If
            End If

            'Report 22- List of permissions for specific users and groups on files concatenated for export' 
            If (ReportID = "Report223") OrElse (ReportID = "List of permissions for specific users and groups on files") Then

                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[User Name] nvarchar(255),[Folder or File Path] nvarchar(max),[Folder or File Name] nvarchar(255),[Folder or File Type] nvarchar(255),[Owner] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Access Type] nvarchar(255),[Inherited] nvarchar(255),[Security] nvarchar(255),[Apply To] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    ' File reports widen Folder or File Path instead of Folder Path, because that
                    ' is the path column their tables carry.
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN [Folder or File Path] nvarchar(max)", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If

            End If

            'Report 21 -List of permissions for files concatenated for export' 
            If (ReportID = "Report212") OrElse (ReportID = "List of permissions for files") Then

                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder or File Path] nvarchar(max),[Folder or File Name] nvarchar(255),[Folder or File Type] nvarchar(255),[Owner] nvarchar(255),[User Name] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Access Type] nvarchar(255),[Inherited] nvarchar(255),[Security] nvarchar(255),[Apply To] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN [Folder or File Path] nvarchar(max)", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If

            End If

            ' Effective permission tables use a single User/Group Name column in place of User
            ' Name and SID, and end with Account Type, which the ALTER below adds to tables
            ' lacking it.
            If (ReportID = "Report214") OrElse (ReportID = "List of effective permissions for users and groups on folders") Then

                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(max),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[User/Group Name] nvarchar(255),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Type (Inherited & Explicit)] nvarchar(max),[Effective Permissions] nvarchar(max), [Account Type] nvarchar(255) )", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    SQLCmd.ExecuteNonQuery()

                    ' Same guarded add as the inherited and explicit report, but only for Account
                    ' Type, the one trailing column these tables need.
                    strScript = "IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "] " & " add [Account Type] nvarchar(255)"

                    SQLCmd = New SqlCommand(strScript, DBConnection)

                    SQLCmd.ExecuteNonQuery()

                End If
            End If

            If (ReportID = "Report215") OrElse (ReportID = "List of effective permissions for users and groups on files") Then

                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder or File Path] nvarchar(max),[Folder or File Name] nvarchar(255),[Folder or File Type] nvarchar(255),[Owner] nvarchar(255),[User/Group Name] nvarchar(255),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Type (Inherited & Explicit)] nvarchar(max),[Effective Permissions] nvarchar(max), [Account Type] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN [Folder or File Path] nvarchar(max)", DBConnection)
                    SQLCmd.ExecuteNonQuery()

                    strScript = "IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "] " & " add [Account Type] nvarchar(255)"

                    SQLCmd = New SqlCommand(strScript, DBConnection)

                    SQLCmd.ExecuteNonQuery()
                End If
            End If

            'Report 24-9 List of effective permissions of specific users or groups on folders' 
            If (ReportID = "Report224") OrElse (ReportID = "List of effective permissions for specific users and groups on folders") Then

                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(max),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[User/Group Name]nvarchar(255),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Type (Inherited & Explicit)] nvarchar(max),[Effective Permissions] nvarchar(max), [Account Type] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    SQLCmd.ExecuteNonQuery()

                    strScript = "IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "] " & " add [Account Type] nvarchar(255)"

                    SQLCmd = New SqlCommand(strScript, DBConnection)

                    SQLCmd.ExecuteNonQuery()
                End If
            End If

            If (ReportID = "Report225") OrElse (ReportID = "List of effective permissions for specific users and groups on files") Then

                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder or File Path] nvarchar(max),[Folder or File Name] nvarchar(255),[Folder or File Type] nvarchar(255),[Owner] nvarchar(255),[User/Group Name] nvarchar(255),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Type (Inherited & Explicit)] nvarchar(max),[Effective Permissions] nvarchar(max), [Account Type] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN [Folder or File Path] nvarchar(max)", DBConnection)
                    SQLCmd.ExecuteNonQuery()

                    strScript = "IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "] " & " add [Account Type] nvarchar(255)"

                    SQLCmd = New SqlCommand(strScript, DBConnection)

                    SQLCmd.ExecuteNonQuery()
                End If
            End If

            'Report 26-1 Effective permissions of specific users or groups on folders' 
            If (ReportID = "Report226") OrElse (ReportID = "Effective DAC permissions for specific users and groups on folders") Then

                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    ' The two DAC permission reports share an identical column layout and differ
                    ' only in table name.
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(max),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[Applied Policy] nvarchar(255),[User Name] nvarchar(255),[Account Type] nvarchar(255),[Access Limited by] nvarchar(255),[Security] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    SQLCmd.ExecuteNonQuery()

                    strScript = "IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "] " & " add [Account Type] nvarchar(255)"

                    SQLCmd = New SqlCommand(strScript, DBConnection)

                    SQLCmd.ExecuteNonQuery()
                End If

            End If

            'Report 26 Effective permissions Users or Groups' 
            If (ReportID = "Report216") OrElse (ReportID = "Effective DAC permissions for Accounts having permissions on specific folders") Then

                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(max),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[Applied Policy] nvarchar(255),[User Name] nvarchar(255),[Account Type] nvarchar(255),[Access Limited by] nvarchar(255),[Security] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    SQLCmd.ExecuteNonQuery()

                    strScript = "IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "] " & " add [Account Type] nvarchar(255)"

                    SQLCmd = New SqlCommand(strScript, DBConnection)

                    SQLCmd.ExecuteNonQuery()
                End If

            End If

            'Report 27Central Access Policies (CAP) and Central Access Rules on the Domain' 
            If (ReportID = "Report217") OrElse (ReportID = "List of Central Access Policies (CAP) and Central Access Rules on the Domain") Then

                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),DomainName nvarchar(255),[Policy Name] nvarchar(255),[Rule Name] nvarchar(255),[Rule Condition] nvarchar(max),[User Name] nvarchar(255),[Access Type] nvarchar(255),[Security] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    ' For an existing table DomainName is reset to nvarchar(255), the same size
                    ' the create statement gives it.
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN DomainName nvarchar(255)", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If

            End If

            'Report 28 List of Folders Affected by Central Access Policies (CAP) on a Folder' 
            If (ReportID = "Report218") OrElse (ReportID = "Folders affected/not affected by DAC Central Access Policies") OrElse (ReportID = "Folders affected_not affected by DAC Central Access Policies") Then

                If Not (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID))) Then
                    ' This report keeps Folder Path at nvarchar(255), and its existing-table
                    ' branch sets that same size rather than nvarchar(max).
                    SQLCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(255), [Sub-Folders] nvarchar(255), [Owner] nvarchar(255), [Applied Policy] nvarchar(255))", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                Else
                    SQLCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "] " & " ALTER COLUMN [Folder Path] nvarchar(255)", DBConnection)
                    SQLCmd.ExecuteNonQuery()
                End If

            End If

        Catch ex As Exception
            ' Logged under the label GetSQLExportTablesQuery rather than this method's name, so
            ' search the log for that label when tracing table creation errors.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetSQLExportTablesQuery")
        Finally
            ' SQLCmd stays Nothing when no report block matched, so the check avoids calling
            ' Dispose on Nothing.
            If SQLCmd IsNot Nothing Then SQLCmd.Dispose()
        End Try
    End Sub

#End Region

#Region "Export to SQL"

    ''' <summary>
    ''' Opens a connection to the configured SQL Server database and prepares the report's
    ''' destination table on it. Only when ADConnectionManager.BackEndDatabase is 1 is anything
    ''' configured; otherwise a new, closed SqlConnection comes back, which is why every caller
    ''' checks State before using it. ReportID is ByRef: CreateSQLExportTables may rename it and so
    ''' does the step below, so callers reading ReportID afterwards get the table's real name.
    ''' ResultGridView is passed on for Compare Report.
    ''' </summary>
    Public Function InitializeSQlConnection(ByRef ReportID As String, Optional ByVal ResultGridView As DataGridView = Nothing) As SqlConnection

        Dim Connection As SqlConnection
        Dim SQLConnString As String = String.Empty
        Try

            Connection = New SqlConnection

            If ADConnectionManager.BackEndDatabase = 1 Then
                ' Mode 1 uses a SQL login: user name and password are set through
                ' SqlConnectionStringBuilder properties, which escape separators such as
                ' semicolons, and If(x, "") turns Nothing into an empty string.
                If ADConnectionManager.CurrentAuthMode = 1 Then
                    Dim objBuilder As New SqlConnectionStringBuilder("Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & ADConnectionManager.GetSQLDBName())
                    objBuilder.UserID = If(ADConnectionManager.SQLServerUserName, "")
                    objBuilder.Password = If(ADConnectionManager.SQLServerUserPassword, "")
                    SQLConnString = objBuilder.ConnectionString
                ElseIf ADConnectionManager.CurrentAuthMode = 0 Then
                    ' Mode 0 uses Windows integrated security. Any other mode leaves SQLConnString
                    ' empty, so Open below throws, the error is logged and the connection comes
                    ' back closed.
                    SQLConnString = "Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & ADConnectionManager.GetSQLDBName() & ";Integrated Security=SSPI"
                End If
                ' Parsing the text through SqlConnectionStringBuilder again rejects a malformed
                ' string with an exception before Open is attempted.
                Dim connectionBuilder = New SqlConnectionStringBuilder(SQLConnString)
                Connection.ConnectionString = connectionBuilder.ConnectionString
                'Opens the SQL connection
                Connection.Open()
                If Connection.State = ConnectionState.Open Then

                    ' Table preparation runs on this same connection, so each connection opened
                    ' here also checks, creates or alters the report's table; export methods that
                    ' open two connections do this twice, and the existence check keeps the second
                    ' pass from creating the table again.
                    CreateSQLExportTables(ReportID, Connection, ResultGridView)

                    ' Applied after table preparation even when the table already existed, so the
                    ' caller's ReportID reads 'Shares and Resources-Shares' in every case.
                    If ReportID = "Shares and Resources - Shares" Then
                        ReportID = "Shares and Resources-Shares"
                    End If
                End If
            End If

        Catch ex As Exception
            ' On failure the connection object is still returned, closed or half-configured;
            ' callers rely on the State check rather than a Nothing test.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InitializeSQlConnection")
        End Try
        Return Connection
    End Function

    ''' <summary>
    ''' Closes the connection if one was given; Close on an already closed SqlConnection does
    ''' nothing, so Finally blocks can call this without tracking state.
    ''' </summary>
    Public Sub TerminateSQlConnection(ByRef SQlConnection As SqlConnection)
        Try
            If SQlConnection IsNot Nothing Then
                SQlConnection.Close()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "TerminateSQlConnection")
        End Try
    End Sub

    ''' <summary>
    ''' Streams the rows of SelectQuery from SQlConnection into the table named by ReportID on
    ''' SQlDestinationConnection. Two connections are used because an open SqlDataReader keeps its
    ''' connection busy until it is closed. Both connections must already be open; this method
    ''' neither opens nor closes them. The query is first rewritten to prepend Source Name and Task
    ''' Run Time, and MappingColums lists the column names to copy, matched by the same name on both
    ''' sides.
    ''' </summary>
    Public Sub ExportTOSQLUsingBulkCopy(ByVal ReportID As String, ByVal SelectQuery As String, ByVal TimeStamp As String, ByVal TaskName As String, ByRef SQlConnection As SqlConnection, ByRef SQlDestinationConnection As SqlConnection, ByRef MappingColums() As String)
        Try

            Dim TableName As String = String.Empty
            Dim bulkCopy As SqlBulkCopy
            ' If the source connection is not open, the method does nothing and logs nothing.
            If SQlConnection.State = ConnectionState.Open Then
                ' SelectQuery is a ByVal copy, so the rewrite changes only the local string sent
                ' to the server, not the caller's.
                UpdateSelectQueryWithCustomDetails(SelectQuery, TimeStamp, TaskName)
                Dim SQLCmd As New SqlCommand(SelectQuery, SQlConnection)
                ' Zero removes the command time limit, so long permission queries are not cut off
                ' while the reader starts.
                SQLCmd.CommandTimeout = 0
                Dim ReportReader As SqlDataReader = SQLCmd.ExecuteReader
                TableName = ReportID
                Try
                    If SQlDestinationConnection.State = ConnectionState.Open Then
                        bulkCopy = New SqlBulkCopy(SQlDestinationConnection)
                        Dim Count As Integer = 1
                        ' The name is bracketed because report titles contain spaces and
                        ' punctuation.
                        bulkCopy.DestinationTableName = "dbo.[" + TableName + "]"
                        For Each col As String In MappingColums
                            Dim mapping As New SqlBulkCopyColumnMapping()
                            ' Each name is trimmed so a list split from 'Owner, Path' maps 'Path'
                            ' rather than ' Path'; source and destination use the same name, so
                            ' the query's column aliases must equal the table's column names.
                            mapping.SourceColumn = col.Trim()
                            mapping.DestinationColumn = col.Trim()
                            bulkCopy.ColumnMappings.Add(mapping)
                        Next
                        ' A BulkCopyTimeout of 0 means no time limit, and rows are sent to the
                        ' server in batches of 1000.
                        bulkCopy.BulkCopyTimeout = 0
                        bulkCopy.BatchSize = 1000
                        bulkCopy.WriteToServer(ReportReader)
                        ReportReader.Close()
                    End If
                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLUsingBULKCopy1")
                Finally
                    ' The reader is closed here as well as after the write, so it is released even
                    ' when WriteToServer throws; Close on an already closed reader does nothing.
                    ReportReader.Close()
                    bulkCopy.Close()
                End Try
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLUsingBULKCopy")
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites a query that begins with sourcestring, normally 'Select', so it also returns Source
    ''' Name and Task Run Time ahead of its own columns. Split with a limit of 2 and text comparison
    ''' cuts at the first match, ignoring case; for a query starting with the word the first piece
    ''' is empty, and the non-empty pieces are joined back. Example: 'Select a, b from T', task
    ''' Nightly, machine PC1 gives 'Select [Source Name] = ' plus Quotes of 'PC1-Nightly', then
    ''' ',[Task Run Time] = ' plus Quotes of the timestamp, then ', a, b from T'.
    ''' </summary>
    Public Function RemoveFirstOccurence(ByVal inputstring As String, ByVal sourcestring As String, ByVal TimeStamp As String, ByVal TaskName As String) As String

        Dim result As String = String.Empty
        Dim inputString1 As String = String.Empty
        Try
            inputString1 = inputstring
            ' Both checks are case-sensitive, so 'select ...' or a query with leading blanks skips
            ' the rewrite and comes back unchanged through the fallback below.
            If (inputString1.Contains("Select")) Then
                If (inputString1.StartsWith("Select")) Then

                    ' Only the first occurrence is cut, so a later SELECT, such as one in a
                    ' subquery, stays intact in the second piece.
                    Dim stringArr As String() = Split(inputString1, sourcestring, 2, CompareMethod.Text)
                    If stringArr IsNot Nothing Then
                        If stringArr.Length = 0 Then
                            result = stringArr(0)
                        Else
                            Dim temp As String = String.Empty
                            For i As Integer = 0 To stringArr.Length - 1
                                If Not String.IsNullOrEmpty(stringArr(i)) Then
                                    temp = temp + stringArr(i)
                                End If
                            Next
                            result = temp
                        End If
                    End If
                    ' An empty TaskName leaves Source Name as the bare machine name; otherwise the
                    ' task follows after a hyphen. TimeStamp goes in as given, so its format is
                    ' whatever the caller chose.
                    result = "Select [Source Name] = " & Quotes(My.Computer.Name & IIf(TaskName = "", "", "-" & TaskName)) & ",[Task Run Time] = " & Quotes(TimeStamp) & "," & result
                End If

            End If
            ' Any input that was not rewritten, or a rewrite that produced nothing, falls back to
            ' the original query text.
            If String.IsNullOrEmpty(result) Then
                result = inputstring
            End If
        Catch ex As Exception
            ' Errors here show a message box instead of writing to the log, and the dialog blocks
            ' until it is dismissed.
            MessageBox.Show(ex.Message, "RemoveFirstOccurence")
        End Try

        Return result

    End Function

    ''' <summary>
    ''' ByRef wrapper used by the export methods: replaces the caller's query with the form
    ''' RemoveFirstOccurence produces, always splitting on 'Select'.
    ''' </summary>
    Public Sub UpdateSelectQueryWithCustomDetails(ByRef InputQuery As String, ByVal TimeStamp As String, ByVal TaskName As String)
        Try

            InputQuery = RemoveFirstOccurence(InputQuery, "Select", TimeStamp, TaskName)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "UpdateSelectQueryWithCustomDetails")
        End Try
    End Sub

    ''' <summary>
    ''' Splits a comma-separated column list into names for the MappingColums parameters. The pieces
    ''' are not trimmed here; the export methods trim each name when they build the mappings. A
    ''' Nothing input raises inside the Try and the method returns Nothing.
    ''' </summary>
    Function GetFieldMapping(ByVal Input As String) As String()
        Dim FieldArray As String()
        Try
            FieldArray = Input.Split(",").ToArray
        Catch ex As Exception
        End Try
        Return FieldArray
    End Function

    ''' <summary>
    ''' Bulk copies an in-memory DataTable into the report's table. InitializeSQlConnection runs
    ''' first so the table exists, and because it takes ReportID ByRef, TableName is read only
    ''' afterwards and picks up a renamed ID. Without MappingColums SqlBulkCopy matches columns by
    ''' position, so ResultTable's columns must then follow the table's column order. TimeStamp and
    ''' TaskName are not used here, so any tag values must already be in ResultTable. The connection
    ''' is closed in Finally.
    ''' </summary>
    Public Sub ExportDataTableTOSQL(ByRef ResultTable As DataTable, ByVal ReportID As String, ByVal TimeStamp As String, ByVal TaskName As String, Optional ByRef MappingColums As String() = Nothing)
        Dim TableName As String = String.Empty
        Try
            Dim Connection As SqlConnection
            Connection = New SqlConnection
            Connection = InitializeSQlConnection(ReportID)
            Dim bulkCopy As SqlBulkCopy

            TableName = ReportID
            Try
                If Connection.State = ConnectionState.Open Then
                    bulkCopy = New SqlBulkCopy(Connection)
                    Dim Count As Integer = 1
                    bulkCopy.DestinationTableName = "dbo.[" + TableName + "]"
                    If MappingColums IsNot Nothing Then
                        For Each col As String In MappingColums
                            Dim mapping As New SqlBulkCopyColumnMapping()
                            mapping.SourceColumn = col.Trim()
                            mapping.DestinationColumn = col.Trim()
                            bulkCopy.ColumnMappings.Add(mapping)
                        Next
                    End If
                    bulkCopy.BulkCopyTimeout = 0
                    bulkCopy.BatchSize = 1000
                    bulkCopy.WriteToServer(ResultTable)
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLUsingBULKCopy1")
            Finally
                ' bulkCopy is Nothing when the connection did not open, hence the check before
                ' Close.
                If bulkCopy IsNot Nothing Then bulkCopy.Close()
                TerminateSQlConnection(Connection)
            End Try

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportDataTableTOSQL")
        End Try

    End Sub

    ''' <summary>
    ''' Copies what a DataGridView holds into the report's SQL table. The grid is turned into a
    ''' DataTable whose columns are Source Name, Task Run Time and then each column's header text,
    ''' and those names also drive the column mappings, so header texts must equal the table's
    ''' column names. ReportID is ByRef through InitializeSQlConnection, so the caller sees the
    ''' normalized Shares name. When the mappings are built here, MappingColums is ByRef and the
    ''' caller receives them.
    ''' </summary>
    Public Sub ExportDataGridContentsToSQL(ByRef ResultGridView As DataGridView, ByRef ReportID As String, ByVal TimeStamp As String, ByVal TaskName As String, Optional ByRef MappingColums As String() = Nothing)
        Dim TableName As String = String.Empty
        Try
            Dim Connection As SqlConnection
            Connection = New SqlConnection
            Connection = InitializeSQlConnection(ReportID)
            Dim bulkCopy As SqlBulkCopy
            TableName = ReportID
            Try
                If Connection.State = ConnectionState.Open Then
                    bulkCopy = New SqlBulkCopy(Connection)
                    Dim Count As Integer = 1
                    bulkCopy.DestinationTableName = "dbo.[" + TableName + "]"
                    If MappingColums IsNot Nothing Then
                        For Each col As String In MappingColums
                            Dim mapping As New SqlBulkCopyColumnMapping()
                            mapping.SourceColumn = col.Trim()
                            mapping.DestinationColumn = col.Trim()
                            bulkCopy.ColumnMappings.Add(mapping)
                        Next
                    Else
                        Dim ColumnNames As String = GetColumnsHeader(ResultGridView, True)
                        ' The two tag columns are prefixed unless either name already appears in
                        ' the header list; Contains matches substrings, so a header like 'Old
                        ' Source Name' also suppresses the prefix.
                        If Not ColumnNames.Contains("Source Name") AndAlso Not ColumnNames.Contains("Task Run Time") Then
                            ColumnNames = "Source Name,Task Run Time," & ColumnNames
                        End If
                        ' Headers are split on commas, so a header text that itself contains a
                        ' comma becomes two mapping names.
                        MappingColums = ColumnNames.Split(",")
                        For Each col As String In MappingColums
                            Dim mapping As New SqlBulkCopyColumnMapping()
                            mapping.SourceColumn = col.Trim()
                            mapping.DestinationColumn = col.Trim()
                            bulkCopy.ColumnMappings.Add(mapping)
                        Next
                    End If
                    Dim ResultTable = New System.Data.DataTable
                    ' Source Name uses the same machine-hyphen-task format as the query rewrite,
                    ' so grid exports and query exports tag rows alike. With IsEval set, only the
                    ' first 10 grid rows reach ResultTable.
                    SavePermissionDataInTableForReportViwer(ResultGridView, ResultTable, TimeStamp, My.Computer.Name & IIf(TaskName = String.Empty, "", "-" & TaskName.ToString()))
                    ' No timeout or batch size is set on this path, so SqlBulkCopy's defaults
                    ' apply: a 30-second timeout and all rows sent as one batch.
                    bulkCopy.WriteToServer(ResultTable)
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportDataGridContentsToSQL")
            Finally
                If bulkCopy IsNot Nothing Then bulkCopy.Close()
                TerminateSQlConnection(Connection)
            End Try

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportDataTableTOSQL")
        End Try

    End Sub

    ''' <summary>
    ''' Joins a grid's column header texts with commas, in column order. For display use
    ''' (IsSQLExport False) each header is bracketed, for example '[Owner],[Path]'; for SQL export
    ''' plain texts come back, for example 'Owner,Path'. A grid with no columns returns Nothing, and
    ''' with one column the loop from 1 to 0 never runs. The Int16 counter caps the usable column
    ''' count at the Int16 range.
    ''' </summary>
    Private Function GetColumnsHeader(ByRef objGrid As DataGridView, Optional ByVal IsSQLExport As Boolean = False) As String
        Dim lngCnt As Int16
        Dim retVal As String = Nothing
        Dim tmpVal As String = Nothing
        If objGrid.ColumnCount > 0 Then
            If IsSQLExport = False Then
                tmpVal = tmpVal & "[" & objGrid.Columns(0).HeaderText & "]"
                For lngCnt = CShort(1) To CShort(objGrid.ColumnCount - 1)
                    tmpVal = tmpVal & ",[" & objGrid.Columns(lngCnt).HeaderText & "]"
                Next
            Else
                tmpVal = tmpVal & objGrid.Columns(0).HeaderText
                For lngCnt = CShort(1) To CShort(objGrid.ColumnCount - 1)
                    tmpVal = tmpVal & "," & objGrid.Columns(lngCnt).HeaderText
                Next
            End If
        End If
        retVal = tmpVal
        Return retVal
    End Function

    ''' <summary>
    ''' Fills ResultTable with one DataRow per grid row: column 0 holds SourceName, column 1
    ''' TimeStamp, and grid cell n goes to column n + 2. Columns are added only when ResultTable has
    ''' none, so a table passed in with columns must already follow this layout. Example: a
    ''' three-column grid row (A, B, C) becomes (SourceName, TimeStamp, A, B, C). Returns True when
    ''' the loop ends and False when the Catch runs.
    ''' </summary>
    Function SavePermissionDataInTableForReportViwer(ByVal objGrid As DataGridView, ByRef ResultTable As System.Data.DataTable, ByVal TimeStamp As String, ByVal SourceName As String) As Boolean
        Dim lngRowCnt As Integer = 0
        Dim lngColCnt As Integer = 0
        Dim row As System.Data.DataRow = Nothing
        Dim headerValues As String() = Nothing
        Dim SavedRowCount As Integer = 0

        Dim retStatus As Boolean = False
        Try

            Dim strHeader As String = GetColumnsHeader(objGrid, True)
            ' The prefix is added unconditionally here, so the DataTable always has the two tag
            ' columns first, matching row(0) and row(1) below.
            strHeader = "Source Name,Task Run Time," & strHeader
            If strHeader IsNot Nothing Then
                headerValues = strHeader.Split(",")
                If ResultTable.Columns.Count = 0 Then
                    For Each Objstring As String In headerValues
                        ResultTable.Columns.Add(Objstring)
                    Next
                End If

                For lngRowCnt = 0 To objGrid.RowCount - 1
                    ' SavedRowCount only grows when IsEval is True, by one per row before it is
                    ' copied; after the tenth row it reaches 10 and the next pass exits, so at
                    ' most 10 rows are kept. With IsEval False it stays 0 and every row is copied.
                    If SavedRowCount >= 10 Then Exit For
                    ' Err is cleared per row so the check after Rows.Add sees only an error raised
                    ' while building this row.
                    Err.Clear()
                    row = ResultTable.NewRow

                    If IsEval Then SavedRowCount += 1
                    For lngColCnt = 0 To objGrid.ColumnCount - 1
                        'For Source Name
                        row(0) = SourceName.ToString
                        'For Task Run Time
                        row(1) = TimeStamp.ToString
                        ' row(0) and row(1) receive the same values on each column pass; the
                        ' cell's Value, not its formatted display text, is what reaches the
                        ' DataTable.
                        row(lngColCnt + 2) = objGrid.Rows.Item(lngRowCnt).Cells.Item(lngColCnt).Value
                    Next
                    ResultTable.Rows.Add(row)
                    If Not (Err.Number = 0) Then
                        retStatus = False
                        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveDataInDataTable1")
                        Exit For
                    End If
                Next
                retStatus = True
            End If
        Catch
            ' Logged under SaveDataInTableForSQLExport; rows already added stay in ResultTable.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveDataInTableForSQLExport")
            retStatus = False
        Finally
            ' Assigning to the function name from Finally makes retStatus the return value,
            ' whichever path ran.
            SavePermissionDataInTableForReportViwer = retStatus
        End Try
    End Function

    ''' <summary>
    ''' Scheduled export of one query: runs strQuery on one connection and bulk copies its reader
    ''' into the report's table over a second connection, both opened by InitializeSQlConnection and
    ''' closed in Finally. Unlike the interactive path, the query is sent unchanged, so any Source
    ''' Name and Task Run Time values must already be in it; TimeStamp and TaskName are not used.
    ''' ReportID is a ByVal copy that the initialization may normalize, and ReadTableName is taken
    ''' from it afterwards.
    ''' </summary>
    Public Sub ExportTOSQLInScheduleMode(ByVal ReportID As String, ByVal strQuery As String, ByVal TimeStamp As String, ByVal TaskName As String, Optional ByRef MappingColums As String() = Nothing)
        Dim TempSQLConnection As SqlConnection
        Dim ReadTableName As String
        Dim bulkCopy As SqlBulkCopy = Nothing

        ReadTableName = String.Empty
        Dim table As New DataTable()
        Dim SourceConnection As SqlConnection
        Try

            SourceConnection = New SqlConnection
            SourceConnection = InitializeSQlConnection(ReportID)
            TempSQLConnection = New SqlConnection
            ' The second connection carries the writes, because the reader opened on the first
            ' keeps that connection busy during WriteToServer. Each initialization also runs the
            ' table checks.
            TempSQLConnection = InitializeSQlConnection(ReportID)
            If SourceConnection.State = ConnectionState.Open Then
                Dim SQLCmd As New SqlCommand(strQuery, SourceConnection)
                SQLCmd.CommandTimeout = 0
                Dim ReportReader As SqlDataReader = SQLCmd.ExecuteReader

                ReadTableName = ReportID

                Try
                    If TempSQLConnection.State = ConnectionState.Open Then
                        bulkCopy = New SqlBulkCopy(TempSQLConnection)
                        Dim Count As Integer = 1
                        bulkCopy.DestinationTableName = "dbo.[" + ReadTableName + "]"
                        If MappingColums IsNot Nothing Then
                            For Each col As String In MappingColums
                                Dim mapping As New SqlBulkCopyColumnMapping()
                                mapping.SourceColumn = col.Trim()
                                mapping.DestinationColumn = col.Trim()
                                bulkCopy.ColumnMappings.Add(mapping)
                            Next
                        End If
                        bulkCopy.BulkCopyTimeout = 0
                        bulkCopy.BatchSize = 1000
                        ' WriteToServer pulls rows from the reader as they arrive, so the result
                        ' set is not loaded into a DataTable first.
                        bulkCopy.WriteToServer(ReportReader)
                        ReportReader.Close()
                    End If
                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLInScheduleMode1")
                Finally
                    ' Closing the reader in Finally frees SourceConnection even when the bulk copy
                    ' fails.
                    ReportReader.Close()
                    If bulkCopy IsNot Nothing Then bulkCopy.Close()
                End Try

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLInScheduleMode")
        Finally
            ' Both connections are closed whatever happened; TerminateSQlConnection also accepts
            ' Nothing.
            TerminateSQlConnection(SourceConnection)
            TerminateSQlConnection(TempSQLConnection)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as ExportTOSQLInInteractiveMode, except that the grid is passed to
    ''' InitializeSQlConnection, so a missing Compare Report table is created with one column per
    ''' grid column. Each query in SelectQueryList is rewritten to add Source Name and Task Run
    ''' Time, run on SourceConnection and appended to the same table over TempSQLConnection, one
    ''' query at a time.
    ''' </summary>
    Public Sub ExportTOSQLInInteractiveModeForCompareReport(ByRef ResultDataGridview As DataGridView, ByVal ReportID As String, ByVal SelectQueryList As List(Of String), ByVal TimeStamp As String, ByVal TaskName As String, Optional ByRef MappingColums As String() = Nothing)
        Dim TableName As String = String.Empty
        Dim TempSQLConnection As SqlConnection
        Dim ReadTableName As String
        Dim bulkCopy As SqlBulkCopy
        ReadTableName = String.Empty
        Dim table As New DataTable()
        Dim SourceConnection As SqlConnection
        Try

            SourceConnection = New SqlConnection
            SourceConnection = InitializeSQlConnection(ReportID, ResultDataGridview)
            TempSQLConnection = New SqlConnection
            TempSQLConnection = InitializeSQlConnection(ReportID, ResultDataGridview)
            If SourceConnection.State = ConnectionState.Open Then
                For Each strQuery As String In SelectQueryList
                    ' strQuery is the loop's own copy, so the rewrite leaves the entries in
                    ' SelectQueryList unchanged.
                    UpdateSelectQueryWithCustomDetails(strQuery, TimeStamp, TaskName)
                    Dim SQLCmd As New SqlCommand(strQuery, SourceConnection)
                    SQLCmd.CommandTimeout = 0
                    Dim ReportReader As SqlDataReader = SQLCmd.ExecuteReader

                    ReadTableName = ReportID

                    Try
                        If TempSQLConnection.State = ConnectionState.Open Then
                            ' A new SqlBulkCopy is made for each query and closed in Finally, so
                            ' mappings do not pile up across queries.
                            bulkCopy = New SqlBulkCopy(TempSQLConnection)
                            Dim Count As Integer = 1
                            bulkCopy.DestinationTableName = "dbo.[" + ReadTableName + "]"
                            If MappingColums IsNot Nothing Then
                                For Each col As String In MappingColums
                                    Dim mapping As New SqlBulkCopyColumnMapping()
                                    mapping.SourceColumn = col.Trim()
                                    mapping.DestinationColumn = col.Trim()
                                    bulkCopy.ColumnMappings.Add(mapping)
                                Next
                            End If
                            bulkCopy.BulkCopyTimeout = 0
                            bulkCopy.BatchSize = 1000
                            bulkCopy.WriteToServer(ReportReader)
                            ReportReader.Close()
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLinInteractiveMode1")
                    Finally
                        ' The reader has to be closed before the next iteration, because
                        ' SourceConnection carries one open reader at a time.
                        ReportReader.Close()
                        If bulkCopy IsNot Nothing Then bulkCopy.Close()
                    End Try

                Next
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLinInteractiveMode")
        Finally
            TerminateSQlConnection(SourceConnection)
            TerminateSQlConnection(TempSQLConnection)
        End Try

    End Sub
    ''' <summary>
    ''' Interactive export of several queries into one report table. Each query is rewritten by
    ''' UpdateSelectQueryWithCustomDetails to prepend Source Name (machine plus optional task) and
    ''' Task Run Time, executed on SourceConnection, and streamed with SqlBulkCopy into the table
    ''' over TempSQLConnection. A failure inside one query's copy is logged and the loop moves on to
    ''' the next query; a failure while running a query ends the whole export. Both connections are
    ''' closed in Finally.
    ''' </summary>
    Public Sub ExportTOSQLInInteractiveMode(ByVal ReportID As String, ByVal SelectQueryList As List(Of String), ByVal TimeStamp As String, ByVal TaskName As String, Optional ByRef MappingColums As String() = Nothing)
        Dim TableName As String = String.Empty
        Dim TempSQLConnection As SqlConnection
        Dim ReadTableName As String
        Dim bulkCopy As SqlBulkCopy
        ReadTableName = String.Empty
        Dim table As New DataTable()
        Dim SourceConnection As SqlConnection
        Try

            SourceConnection = New SqlConnection
            SourceConnection = InitializeSQlConnection(ReportID)
            TempSQLConnection = New SqlConnection
            TempSQLConnection = InitializeSQlConnection(ReportID)
            If SourceConnection.State = ConnectionState.Open Then
                For Each strQuery As String In SelectQueryList
                    ' The rewrite adds the two tag columns, so each copied row records the
                    ' machine, task and run time it came from.
                    UpdateSelectQueryWithCustomDetails(strQuery, TimeStamp, TaskName)
                    Dim SQLCmd As New SqlCommand(strQuery, SourceConnection)
                    SQLCmd.CommandTimeout = 0
                    Dim ReportReader As SqlDataReader = SQLCmd.ExecuteReader

                    ReadTableName = ReportID

                    Try
                        If TempSQLConnection.State = ConnectionState.Open Then
                            bulkCopy = New SqlBulkCopy(TempSQLConnection)
                            Dim Count As Integer = 1
                            bulkCopy.DestinationTableName = "dbo.[" + ReadTableName + "]"
                            ' Without MappingColums SqlBulkCopy maps by position, so the rewritten
                            ' query's columns must line up with the table's: Source Name, Task Run
                            ' Time, then the report columns in order.
                            If MappingColums IsNot Nothing Then
                                For Each col As String In MappingColums
                                    Dim mapping As New SqlBulkCopyColumnMapping()
                                    mapping.SourceColumn = col.Trim()
                                    mapping.DestinationColumn = col.Trim()
                                    bulkCopy.ColumnMappings.Add(mapping)
                                Next
                            End If
                            bulkCopy.BulkCopyTimeout = 0
                            bulkCopy.BatchSize = 1000
                            bulkCopy.WriteToServer(ReportReader)
                            ReportReader.Close()
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLinInteractiveMode1")
                    Finally
                        ReportReader.Close()
                        If bulkCopy IsNot Nothing Then bulkCopy.Close()
                    End Try

                Next
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLinInteractiveMode")
        Finally
            TerminateSQlConnection(SourceConnection)
            TerminateSQlConnection(TempSQLConnection)
        End Try

    End Sub

#End Region

End Class
