''' <summary>
''' Creates SQL Server tables for report exports when they are missing and bulk-loads report rows
''' into them. The rows come from a query read on a second connection, from an in-memory DataTable,
''' or from a WinForms grid. Most export paths open their connection through
''' InitializeSQlConnection, which calls CreateSQLExportTables. That method maps the caller's report
''' ID to a table name and writes the name back through the ByRef ReportID, and it issues a CREATE
''' TABLE only when TableExistsScheduleSQL finds no object by that name. The exports then use the
''' rewritten ReportID as the destination dbo.[name], so the connection must be opened before the
''' destination name is read. Every table starts with [Source Name] and [Task Run Time]: query
''' exports fill them by rewriting the leading Select in RemoveFirstOccurence, and grid exports fill
''' them in SavePermissionDataInTableForReportViwer, which the shared IsEval flag limits to ten
''' rows.
''' </summary>
Public Class SQLExportInfo

    ''' <summary>
    ''' Passed as the module label on every WriteToLog call in this class, so all log entries
    ''' written from here carry the same module name.
    ''' </summary>
    Public Const MODULE_NAME As String = "SQLExportInfo"
#Region "Private Members"
    ''' <summary>
    ''' Evaluated once when an instance is constructed, from the GB_FullVersion global; the Boolean
    ''' is copied, so later changes to that global reach an existing instance only if IsEval is set
    ''' again. When True, grid exports stop after ten rows.
    ''' </summary>
    Private _IsEval As Boolean = Not GB_FullVersion
    ''' <summary>
    ''' Each instance starts with its own empty DataTable that has no columns and no rows; the
    ''' property below can replace it outright.
    ''' </summary>
    Private _ScheduleExportTable As System.Data.DataTable = New System.Data.DataTable()
#End Region

#Region "Properties"
    ''' <summary>
    ''' Reading and writing this flag changes how many grid rows the next call to
    ''' SavePermissionDataInTableForReportViwer copies: ten at most when True, all of them when
    ''' False.
    ''' </summary>
    Public Property IsEval() As Boolean
        Get
            Return _IsEval

        End Get
        Set(ByVal value As Boolean)
            _IsEval = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the reference it is given, so a caller that assigns a table shares that
    ''' same DataTable object with this instance and sees any later changes made through it.
    ''' </summary>
    Public Property ScheduleExportTable() As System.Data.DataTable
        Get
            Return _ScheduleExportTable
        End Get
        Set(ByVal value As System.Data.DataTable)
            _ScheduleExportTable = value
        End Set
    End Property

#End Region

#Region "Public Method"

    Public strUnitDisplayName As String
    Public strTotalUnits As String
    Public lngTotalUnits As Long

    Public Function GetReportName(ByVal ReportID As String) As String
        Dim strReportName As String = String.Empty
        Try
            ' Each branch accepts either the short report ID or its full caption and returns the
            ' caption, so feeding the output back in gives the same answer: 'Report222' and 'List
            ' of permissions for specific users and groups on folders' both yield that caption.
            If ReportID = "Report222" OrElse ReportID = "List of permissions for specific users and groups on folders" Then
                strReportName = "List of permissions for specific users and groups on folders"
            ElseIf ReportID = "Report211" OrElse ReportID = "List of permissions for folders" Then
                strReportName = "List of permissions for folders"
            ElseIf ReportID = "Report213" OrElse ReportID = "List of all permissions for folders (Inherited & Explicit)" Then
                strReportName = "List of all permissions for folders (Inherited & Explicit)"
            ElseIf ReportID = "Report223" OrElse ReportID = "List of permissions for specific users and groups on files" Then
                strReportName = "List of permissions for specific users and groups on files"
            ElseIf ReportID = "Report212" OrElse ReportID = "List of permissions for files" Then
                strReportName = "List of permissions for files"
            ElseIf ReportID = "Report214" OrElse ReportID = "List of effective permissions for users and groups on folders" Then
                strReportName = "List of effective permissions for users and groups on folders"
            ElseIf ReportID = "Report215" OrElse ReportID = "List of effective permissions for users and groups on files" Then
                strReportName = "List of effective permissions for users and groups on files"
            ElseIf ReportID = "Report224" OrElse ReportID = "List of effective permissions for specific users and groups on folders" Then
                strReportName = "List of effective permissions for specific users and groups on folders"
            ElseIf ReportID = "Report225" OrElse ReportID = "List of effective permissions for specific users and groups on files" Then
                strReportName = "List of effective permissions for specific users and groups on files"
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "GetReportName")
        End Try
        ' Any input that is neither a listed short ID nor a listed caption, such as
        ' 'Domains-Summary', returns String.Empty; CreateSQLExportTables tests for that empty
        ' result to decide whether to replace ReportID with a caption.
        Return strReportName
    End Function

    ''' <summary>
    ''' TableExists
    ''' </summary>
    ''' <param name="SQlConnection">SQlConnection Connection</param>
    ''' <param name="TableName">TableName</param>
    ''' <returns>boolean</returns>
    Private Function TableExistsScheduleSQL(ByRef SQlConnection As System.Data.SqlClient.SqlConnection, ByRef TableName As String) As Boolean
        ' The function name doubles as the return variable, so an exception caught below leaves
        ' the result False, and the caller then goes on to try a CREATE TABLE for a table that may
        ' already exist.
        TableExistsScheduleSQL = False
        Try
            ' sys.objects lists every schema-scoped object, not only tables, and the name is
            ' matched without a schema, so a view or table of that name in any schema counts as
            ' existing. The name passes through mGlob.Quotes before it is concatenated into the
            ' query text.
            Dim strQuery As String = "Select count(*) as FldCount from sys.objects where name = " & mGlob.Quotes(TableName)
            Dim TableCheckCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(strQuery, SQlConnection)
            ' ExecuteScalar returns the single COUNT(*) value and Convert.ToInt32 makes it an
            ' Integer. A count is never negative, so the two branches below cover every value the
            ' query can return.
            Dim fldCount As Integer = Convert.ToInt32(TableCheckCommand.ExecuteScalar())
            If fldCount = 0 Then
                Return False
            ElseIf fldCount > 0 Then
                Return True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "TableExistsScheduleSQL")
        End Try
    End Function

    ''' <summary>
    ''' Get the Appropriate Table name for interactive Export in SQL
    ''' </summary>
    ''' <param name="tableName">Report Id from UI</param>
    ''' <returns>String of the Table name</returns>
    Private Function GetAppropriateTableNameForInteractiveSQLExport(ByVal tableName As String) As String
        Try
            ' Turns UI captions of the form 'Group - Page' into table names with the spaces around
            ' the hyphen removed, e.g. 'Hardware Info - Processors' becomes 'Hardware
            ' Info-Processors'. 'Domains - Shares' is the one listed caption that keeps its spaced
            ' form, matching the table that CreateSQLExportTables creates under that exact name.
            Select Case tableName

                Case "Domains - Shares"
                    GetAppropriateTableNameForInteractiveSQLExport = "Domains - Shares"
                Case "Domains - Summary"
                    GetAppropriateTableNameForInteractiveSQLExport = "Domains-Summary"
                Case "Domains - Applications"
                    GetAppropriateTableNameForInteractiveSQLExport = "Domains-Applications"
                Case "Domains - Trust"
                    GetAppropriateTableNameForInteractiveSQLExport = "Domains-Trust"
                Case "Users and Groups - General"
                    GetAppropriateTableNameForInteractiveSQLExport = "Users and Groups-General"
                Case "Users and Groups - Logon"
                    GetAppropriateTableNameForInteractiveSQLExport = "Users and Groups-Logon"
                Case "Users and Groups - Status"
                    GetAppropriateTableNameForInteractiveSQLExport = "Users and Groups-Status"
                Case "Users and Groups - User-Groups"
                    GetAppropriateTableNameForInteractiveSQLExport = "Users and Groups-User-Groups"
                Case "Users and Groups - Group-Members"
                    GetAppropriateTableNameForInteractiveSQLExport = "Users and Groups-Group-Members"
                Case "Users and Groups - Privileges"
                    GetAppropriateTableNameForInteractiveSQLExport = "Users and Groups-Privileges"
                Case "Current Status - Summary"
                    GetAppropriateTableNameForInteractiveSQLExport = "Current Status-Summary"
                Case "Environment Info - Summary"
                    GetAppropriateTableNameForInteractiveSQLExport = "Environment Info-Summary"
                Case "Internet Explorer Configuration - Summary"
                    GetAppropriateTableNameForInteractiveSQLExport = "Internet Explorer Configuration-Summary"
                Case "Display Configuration - Monitor Info"
                    GetAppropriateTableNameForInteractiveSQLExport = "Display Configuration-Monitor Info"
                Case "Display Configuration - Video Adapter Info"
                    GetAppropriateTableNameForInteractiveSQLExport = "Display Configuration-Video Adapter Info"
                Case "Hardware Info - Summary"
                    GetAppropriateTableNameForInteractiveSQLExport = "Hardware Info-Summary"
                Case "Hardware Info - BIOS Info"
                    GetAppropriateTableNameForInteractiveSQLExport = "Hardware Info-BIOS Info"
                Case "Hardware Info - Processors"
                    GetAppropriateTableNameForInteractiveSQLExport = "Hardware Info-Processors"
                Case "Hardware Info - Physical Memory"
                    GetAppropriateTableNameForInteractiveSQLExport = "Hardware Info-Physical Memory"
                Case "Hardware Info - Disk Drives"
                    GetAppropriateTableNameForInteractiveSQLExport = "Hardware Info-Disk Drives"
                Case "Printer Info - Printers"
                    GetAppropriateTableNameForInteractiveSQLExport = "Printer Info-Printers"
                Case "Network Configuration - IP Configuration"
                    GetAppropriateTableNameForInteractiveSQLExport = "Network Configuration-IP Configuration"
                Case "Network Configuration - Login Profiles"
                    GetAppropriateTableNameForInteractiveSQLExport = "Network Configuration-Login Profiles"
                Case "Network Configuration - Network Adapters"
                    GetAppropriateTableNameForInteractiveSQLExport = "Network Configuration-Network Adapters"
                Case "Network Configuration - Network Protocols"
                    GetAppropriateTableNameForInteractiveSQLExport = "Network Configuration-Network Protocols"
                ' Three spellings are accepted for each operating system page, and all three land
                ' on the same OSInfo-prefixed table, so exports made under either UI wording share
                ' one table.
                Case "OSInfo - Operating System Configuration", "Operating System & Hot Fixes - Operating System Configuration", "Operating System & Hot Fixes-Operating System Configuration"
                    GetAppropriateTableNameForInteractiveSQLExport = "OSInfo-Operating System Configuration"
                Case "OSInfo - Hot Fixes", "Operating System & Hot Fixes - Hot Fixes", "Operating System & Hot Fixes-Hot Fixes"
                    GetAppropriateTableNameForInteractiveSQLExport = "OSInfo-Hot Fixes"
                Case "Events - Application"
                    GetAppropriateTableNameForInteractiveSQLExport = "Events-Application"
                Case "Events - Security"
                    GetAppropriateTableNameForInteractiveSQLExport = "Events-Security"
                Case "Events - System"
                    GetAppropriateTableNameForInteractiveSQLExport = "Events-System"
                Case "Inventory Summary - System hardware info"
                    ' Both Inventory Summary captions map to names that begin with the single word
                    ' 'Inventorysummary'; these strings must stay identical to the names used in
                    ' the matching CREATE TABLE branches, or no table is created for them.
                    GetAppropriateTableNameForInteractiveSQLExport = "Inventorysummary-System hardware info"
                Case "Inventory Summary - System software info"
                    GetAppropriateTableNameForInteractiveSQLExport = "Inventorysummary-System software info"
                ' Any other input is returned as is: permission short IDs such as 'Report214',
                ' names that are already mapped such as 'Domains-Summary', and captions such as
                ' 'Shares and Resources - Folders'. Every output of this mapping maps to itself,
                ' so applying it a second time gives the same name.
                Case Else
                    GetAppropriateTableNameForInteractiveSQLExport = tableName
            End Select

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "GetAppropriateTableNameForInteractiveSQLExport")
        End Try
        ' A Nothing input matches no Case and comes back as Nothing through Case Else; the Select
        ' Case itself cannot reach the Catch for ordinary string input.
        Return GetAppropriateTableNameForInteractiveSQLExport
    End Function


    ''' <summary>
    ''' Creates A SQL Export Tables 
    ''' </summary>
    ''' <param name="ReportID">Report Name</param>
    ''' <param name="DBConnection">SQL connection </param>
    ''' <remarks></remarks>
    Public Sub CreateSQLExportTables(ByRef ReportID As String, ByRef DBConnection As Object)
        ' At most one of the If blocks below matches a given result, because each tests a
        ' different string and the Shares block rewrites result only to a name no later block
        ' tests. So at most one command is built, and the Finally block disposes it.
        Dim cmdExecuteQuery As System.Data.SqlClient.SqlCommand = Nothing
        Dim strQueryContent As String = ""

        Try
            Dim result As String = Nothing
            ' Example: 'Users and Groups - Logon' maps to 'Users and Groups-Logon', which then
            ' matches exactly one If block below and is checked and created under that name.
            result = GetAppropriateTableNameForInteractiveSQLExport(ReportID)
            ' ReportID is ByRef, so the caller gets back the mapped table name, which later
            ' becomes the bulk-copy destination. A permission report's short ID comes back as the
            ' full caption that names its table.
            ReportID = result
            ' result itself keeps the short ID, e.g. 'Report213', which is why the permission
            ' blocks below test for both the short ID and the caption and call GetReportName again
            ' to get the table name.
            If GetReportName(result) <> String.Empty Then
                ReportID = GetReportName(result)
            End If
            ' Every block below follows the same steps: match the mapped name, check sys.objects,
            ' and create the table only when nothing by that name exists. An existing table is
            ' never altered, so editing a column list here affects only databases where the table
            ' has not yet been created.
            If result = "Domains - Shares" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Domains - Shares") = False Then
                    ' Table and column names are wrapped in square brackets because they contain
                    ' spaces and hyphens. [Source Name] and [Task Run Time] come first in every
                    ' table, matching the two values that RemoveFirstOccurence and
                    ' SavePermissionDataInTableForReportViwer place in front of each row.
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Domains - Shares] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255)," & _
                                        "[IP Address] nvarchar(255), " & _
                                        "[Share Name] nvarchar(255), " & _
                                        "Path nvarchar(max), " & _
                                        "[User Name] nvarchar(255), " & _
                                        "[Security] nvarchar(255), " & _
                                        "[Maximum Uses] nvarchar(15), " & _
                                        "Comment nvarchar(max))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            ' Both spellings of the Shares page share one table, which is checked and created
            ' under the hyphen-only name whichever spelling arrives.
            If result = "Shares and Resources-Shares" OrElse result = "Shares and Resources - Shares" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Shares and Resources-Shares") = False Then
                    ' Only the local result is rewritten here, and only when the table is being
                    ' created; ReportID keeps the spaced spelling. InitializeSQlConnection renames
                    ' ReportID to 'Shares and Resources-Shares' after this method returns, so the
                    ' bulk copy targets the table created here.
                    If result = "Shares and Resources - Shares" Then
                        result = "Shares and Resources-Shares"
                    End If
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Shares and Resources-Shares] ([Source Name] nvarchar(255)," & _
                                                      "[Task Run Time] nvarchar(35)," & _
                                                      "[Share Name] nvarchar(255)," & _
                                                      "Path nvarchar(max)," & _
                                                      "[User Name] nvarchar(255)," & _
                                                      "[Security] nvarchar(255)," & _
                                                      "[Maximum Uses] nvarchar(15)," & _
                                                      "Comment nvarchar(max))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            ' The Folders, Files and List of Shares names have no entry in the caption map, so
            ' they reach these blocks unchanged and their tables keep the spaced names the UI
            ' sends.
            If result = "Shares and Resources - Folders" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Shares and Resources - Folders") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Shares and Resources - Folders] ([Source Name] nvarchar(255)," & _
                                                      "[Task Run Time] nvarchar(35)," & _
                                                      "[Share Name] nvarchar(255)," & _
                                                      "[Folder Path] nvarchar(255)," & _
                                                      "[Sub-Folders] nvarchar(255)," & _
                                                      "[Owner] nvarchar(255)," & _
                                                      "[User Name] nvarchar(255)," & _
                                                      "[Security] nvarchar(255)," & _
                                                      "[Inherited]nvarchar(15)," & _
                                                      "[Apply To] nvarchar(255))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Shares and Resources - Files" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Shares and Resources - Files") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Shares and Resources - Files] ([Source Name] nvarchar(255)," & _
                                                      "[Task Run Time] nvarchar(35)," & _
                                                      "[Share Name] nvarchar(255)," & _
                                                      "[Folder or File Path] nvarchar(255)," & _
                                                      "[Folder or File Name] nvarchar(255)," & _
                                                      "[Folder or File Type] nvarchar(255)," & _
                                                      "[Owner] nvarchar(255)," & _
                                                      "[User Name] nvarchar(255)," & _
                                                      "[Security] nvarchar(255)," & _
                                                      "[Inherited] nvarchar(15)," & _
                                                      "[Apply To] nvarchar(255))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "List of Shares" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "List of Shares") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [List of Shares] ([Source Name] nvarchar(255)," & _
                    "[Task Run Time] nvarchar(35)," & _
                    "[Domain or Server] nvarchar(255)," & _
                    "[Share Name] nvarchar(255)," & _
                    "Path nvarchar(max)," & _
                    "[Maximum Uses] nvarchar(15)," & _
                    "Comment nvarchar(max))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "List of Shares with permissions" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "List of Shares with permissions") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [List of Shares with permissions] ([Source Name] nvarchar(255)," & _
                                                      "[Task Run Time] nvarchar(35)," & _
                                                      "[Domain or Server] nvarchar(255)," & _
                                                      "[Share Name] nvarchar(255)," & _
                                                      "[User Name] nvarchar(255)," & _
                                                      "[Security] nvarchar(255)," & _
                                                      "Path nvarchar(max)," & _
                                                      "[Maximum Uses] nvarchar(15)," & _
                                                      "[Comment] nvarchar(max))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            ' Permission tables are named by GetReportName(result), so a short ID and its caption
            ' both check and create the same caption-named table: 'Report222' and its caption both
            ' lead to [List of permissions for specific users and groups on folders].
            If result = "Report222" OrElse result = "List of permissions for specific users and groups on folders" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), GetReportName(result)) = False Then
                    ' The caption is concatenated inside square brackets; characters such as '&'
                    ' and parentheses in the permission captions are valid inside a bracketed SQL
                    ' Server identifier.
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [" & GetReportName(result) & "] ([Source Name] nvarchar(255)," &
                            "[Task Run Time] nvarchar(35)," &
                            "[User Name] nvarchar(255)," &
                            "[Folder Path] nvarchar(255)," &
                            "[Sub-Folders] nvarchar(255)," &
                            "[Owner] nvarchar(255)," &
                            "[SID] nvarchar(255)," &
                            "[Account Type] nvarchar(255)," &
                            "[Member of] nvarchar(max)," &
                            "[Access Type] nvarchar(255)," &
                            "[Inherited] nvarchar(255)," &
                            "[Security] nvarchar(255)," &
                            "[Apply To] nvarchar(255))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            ' The specific-users forms (Report222, Report223) place [User Name] straight after
            ' [Task Run Time], while Report211 and Report212 place it after [Owner]. A bulk copy
            ' without column mappings pairs columns by position, so its source must follow the
            ' order of the table it targets.
            If result = "Report211" OrElse result = "List of permissions for folders" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), GetReportName(result)) = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [" & GetReportName(result) & "] ([Source Name] nvarchar(255)," & _
                            "[Task Run Time] nvarchar(35)," &
                            "[Folder Path] nvarchar(255)," &
                            "[Sub-Folders] nvarchar(255)," &
                            "[Owner] nvarchar(255)," &
                            "[User Name] nvarchar(255)," &
                            "[SID] nvarchar(255)," &
                            "[Account Type] nvarchar(255)," &
                            "[Member of] nvarchar(max)," &
                            "[Access Type] nvarchar(255)," &
                            "[Inherited] nvarchar(255)," &
                            "[Security] nvarchar(255)," &
                            "[Apply To] nvarchar(255))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            ' Unlike the other folder permission tables, this one stores [Inherited] as
            ' nvarchar(15) and ends with [Type(Inherited & Explicit)], written with no space
            ' before the parenthesis; mappings must use that exact spelling, unlike the spaced
            ' form in the effective-permission tables.
            If result = "Report213" OrElse result = "List of all permissions for folders (Inherited & Explicit)" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), GetReportName(result)) = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [" & GetReportName(result) & "] ([Source Name] nvarchar(255)," & _
                            "[Task Run Time] nvarchar(35)," & _
                            "[Folder Path] nvarchar(255)," & _
                            "[Sub-Folders] nvarchar(255)," & _
                            "[Owner] nvarchar(255)," & _
                            "[User Name] nvarchar(255)," & _
                            "[Security] nvarchar(255)," & _
                            "[Inherited] nvarchar(15)," & _
                            "[Apply To] nvarchar(255)," & _
                            "[Type(Inherited & Explicit)] nvarchar(max))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If


            If result = "Report223" OrElse result = "List of permissions for specific users and groups on files" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), GetReportName(result)) = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [" & GetReportName(result) & "] ([Source Name] nvarchar(255)," & _
                            "[Task Run Time] nvarchar(35)," &
                                    "[User Name] nvarchar(255)," & _
                            "[Folder or File Path] nvarchar(255)," & _
                            "[Folder or File Name] nvarchar(255)," & _
                            "[Folder or File Type] nvarchar(255)," & _
                            "[Owner] nvarchar(255)," & _
                            "[SID] nvarchar(255)," & _
                            "[Account Type] nvarchar(255)," & _
                            "[Member of] nvarchar(max)," & _
                            "[Access Type] nvarchar(255)," & _
                            "[Inherited] nvarchar(255)," & _
                            "[Security] nvarchar(255)," & _
                            "[Apply To] nvarchar(255))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Report212" OrElse result = "List of permissions for files" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), GetReportName(result)) = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [" & GetReportName(result) & "] ([Source Name] nvarchar(255)," & _
                            "[Task Run Time] nvarchar(35)," & _
                            "[Folder or File Path] nvarchar(255)," & _
                            "[Folder or File Name] nvarchar(255)," & _
                            "[Folder or File Type] nvarchar(255)," & _
                            "[Owner] nvarchar(255)," & _
                            "[User Name] nvarchar(255)," & _
                            "[SID] nvarchar(255)," & _
                            "[Account Type] nvarchar(255)," & _
                            "[Member of] nvarchar(max)," & _
                            "[Access Type] nvarchar(255)," & _
                            "[Inherited] nvarchar(255)," & _
                            "[Security] nvarchar(255)," & _
                            "[Apply To] nvarchar(255))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            ' The four effective-permission tables share [Owner], [User/Group Name], [Type
            ' (Inherited & Explicit)] and [Effective Permissions]. The folder forms add [Folder
            ' Path] and [Sub-Folders], and the file forms add the Folder or File Path, Name and
            ' Type columns.
            If result = "Report214" OrElse result = "List of effective permissions for users and groups on folders" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), GetReportName(result)) = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [" & GetReportName(result) & "] ([Source Name] nvarchar(255)," & _
                            "[Task Run Time] nvarchar(35)," & _
                            "[Folder Path] nvarchar(255)," & _
                            "[Sub-Folders] nvarchar(255)," & _
                            "[Owner] nvarchar(255)," & _
                            "[User/Group Name] nvarchar(255)," & _
                            "[Type (Inherited & Explicit)] nvarchar(max)," & _
                            "[Effective Permissions] nvarchar(max))", CType(DBConnection, Data.SqlClient.SqlConnection))

                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Report215" OrElse result = "List of effective permissions for users and groups on files" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), GetReportName(result)) = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [" & GetReportName(result) & "] ([Source Name] nvarchar(255)," & _
                               "[Task Run Time] nvarchar(35)," & _
                               "[Folder or File Path] nvarchar(255)," & _
                               "[Folder or File Name] nvarchar(255)," & _
                               "[Folder or File Type] nvarchar(255)," & _
                               "[Owner] nvarchar(255)," & _
                               "[User/Group Name] nvarchar(255)," & _
                               "[Type (Inherited & Explicit)] nvarchar(max)," & _
                               "[Effective Permissions] nvarchar(max))", CType(DBConnection, Data.SqlClient.SqlConnection))

                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Report224" OrElse result = "List of effective permissions for specific users and groups on folders" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), GetReportName(result)) = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [" & GetReportName(result) & "] ([Source Name] nvarchar(255)," & _
                            "[Task Run Time] nvarchar(35)," & _
                            "[Folder Path] nvarchar(255)," & _
                            "[Sub-Folders] nvarchar(255)," & _
                            "[Owner] nvarchar(255)," & _
                            "[User/Group Name]nvarchar(255)," & _
                            "[Type (Inherited & Explicit)] nvarchar(max)," & _
                            "[Effective Permissions] nvarchar(max))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Report225" OrElse result = "List of effective permissions for specific users and groups on files" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), GetReportName(result)) = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [" & GetReportName(result) & "] ([Source Name] nvarchar(255)," & _
                               "[Task Run Time] nvarchar(35)," & _
                               "[Folder or File Path] nvarchar(255)," & _
                               "[Folder or File Name] nvarchar(255)," & _
                               "[Folder or File Type] nvarchar(255)," & _
                                "[Owner] nvarchar(255)," & _
                                "[User/Group Name] nvarchar(255)," & _
                                "[Type (Inherited & Explicit)] nvarchar(max)," & _
                                "[Effective Permissions] nvarchar(max))", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            ' From here on the tested strings are outputs of the caption map above; each must
            ' equal that output exactly, or no block matches, no table is created and the later
            ' bulk copy has no destination table.
            If result = "Domains-Summary" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Domains-Summary") = False Then

                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Domains-Summary]" & _
                    " ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Attribute] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Domains-Trust" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Domains-Trust") = False Then

                    ' [Trusted] and [Trusting] are nvarchar(3), so a source value longer than
                    ' three characters makes the bulk copy into this table fail.
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Domains-Trust] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Domain Names] nvarchar(255), [Trusted] nvarchar(3), [Trusting] nvarchar(3))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Domains-Applications" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Domains-Applications") = False Then

                    ' [Size (KB)] is an Integer column, so each source value must convert to a
                    ' whole number or the bulk copy fails; the other columns here are text.
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Domains-Applications] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255)," &
                "[IP Address] nvarchar(255)," &
                "[Application Name] nvarchar(255), " &
                "[Version] nvarchar(255), " &
                "[Path] nvarchar(max), " &
                 "[Installed Date] nvarchar(50)," &
                "[Publisher] nvarchar(100)," &
                "[Readme] nvarchar(100)," &
                "[Size (KB)] Integer)", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Users and Groups-General" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Users and Groups-General") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Users and Groups-General] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [User Name] nvarchar(255), [Full Name] nvarchar(255), [Description] nvarchar(max), [Home Path] nvarchar(255), [Logon Script] nvarchar(255), [User Profile Path] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Users and Groups-Status" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Users and Groups-Status") = False Then
                    ' The status flags use short widths, nvarchar(3) or nvarchar(5), so their
                    ' source values must stay within those lengths for the copy to succeed.
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Users and Groups-Status] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [User Name] nvarchar(255), [Full Name] nvarchar(255), [Description] nvarchar(max), [Account Expiry] nvarchar(40), [Password Editable] nvarchar(3), [Password Age] nvarchar(100), [Account Locked] nvarchar(3), [Account Disabled] nvarchar(5))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Users and Groups-Logon" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Users and Groups-Logon") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Users and Groups-Logon] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [User Name] nvarchar(255), [Logon Machines] nvarchar(255), [Last Logon] nvarchar(40))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Users and Groups-User-Groups" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Users and Groups-User-Groups") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Users and Groups-User-Groups] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [User Name] nvarchar(255), [Member of] nvarchar(255), [Membership Group Description] nvarchar(max))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Users and Groups-Group-Members" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Users and Groups-Group-Members") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Users and Groups-Group-Members] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Group Name] nvarchar(255), [Description] nvarchar(max), [Account Name] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Users and Groups-Privileges" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Users and Groups-Privileges") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Users and Groups-Privileges] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Privilege] nvarchar(255), [User Name] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Current Status-Summary" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Current Status-Summary") = False Then
                    ' Four columns here are DateTime, so during the bulk copy text values must
                    ' convert to dates; a value that does not convert stops the copy.
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Current Status-Summary] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Current Local Time] DateTime, [Last Boot Up Time] DateTime, [System Uptime] nvarchar(55), [Percentage of Memory Used] nvarchar(15), [CPU Busy (in percentage)] nvarchar(15), [Currently Logged on User] nvarchar(255), [User Logged on Since] DateTime, [Time Elapsed Since Logon] nvarchar(55), [Status Recorded as on] DateTime)",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Environment Info-Summary" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Environment Info-Summary") = False Then
                    ' The path-like columns are nvarchar(max) and accept any length, while [OS],
                    ' [System Drive] and [System Root] are limited to 50 to 55 characters.
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Environment Info-Summary] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255)," &
"[OS] nvarchar(50)," &
"[System Drive] nvarchar(50)," &
"[System Root] nvarchar(55)," &
"[Temp(System)] nvarchar(max)," &
"[Tmp(System)] nvarchar(max)," &
"[Path Extension] nvarchar(max)," &
"[Path] nvarchar(max)," &
"[Default User Domain] nvarchar(100)," &
"[User DNS Domain] nvarchar(100)," &
"[Common Program Files] nvarchar(max)," &
"[Program Files] nvarchar(max)," &
"[All Users APP Data] nvarchar(max)," &
"[All User Profile] nvarchar(max)," &
"[Command Prompt Location] nvarchar(max))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Internet Explorer Configuration-Summary" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Internet Explorer Configuration-Summary") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Internet Explorer Configuration-Summary] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Version] nvarchar(55), [Cipher Strength] nvarchar(25), [Product ID] nvarchar(100), [Build Number] nvarchar(25), [Content Advisor] nvarchar(15), [Location] nvarchar(255), [Language] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Display Configuration-Monitor Info" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Display Configuration-Monitor Info") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Display Configuration-Monitor Info] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Monitor Name] nvarchar(255), [DPI Setting] nvarchar(15), [Screen Refresh Rate] nvarchar(55), [Screen Resolution] nvarchar(55), [Manufacturer] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Display Configuration-Video Adapter Info" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Display Configuration-Video Adapter Info") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Display Configuration-Video Adapter Info] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Adapter Name] nvarchar(255), [Video Mode] nvarchar(255), [Color Quality] nvarchar(15), [Memory Size (MB)] nvarchar(10), [Driver Date] DateTime, [Driver Version] nvarchar(55), [DAC Type] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Hardware Info-Summary" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Hardware Info-Summary") = False Then
                    ' This table and [Inventorysummary-System hardware info] have identical column
                    ' lists, so a mapping list built for one also fits the other.
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Hardware Info-Summary] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Number of Processor(s)] Integer, [System Model] nvarchar(255), [System Manufacturer] nvarchar(255), [System Type] nvarchar(55), [Total Physical Memory (MB)] nvarchar(55), [BIOS Version] nvarchar(55), [Boot Device] nvarchar(255), [Windows Directory] nvarchar(255), [System Directory] nvarchar(255), [System Locale] nvarchar(255), [Processor(s)] nvarchar(255), [Network Adapter(s)] nvarchar(255), [IP Address] nvarchar(60), [Disk(s)] nvarchar(255), [Disk Capacity (GB)] nvarchar(25), [Number of Partitions in Disk] Integer)", CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            ' [Release Date] is DateTime, so BIOS release dates must convert to a date when they
            ' are copied in.
            If result = "Hardware Info-BIOS Info" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Hardware Info-BIOS Info") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Hardware Info-BIOS Info] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [BIOS Name] nvarchar(255), [Version] nvarchar(55), [Release Date] DateTime)",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Hardware Info-Processors" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Hardware Info-Processors") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Hardware Info-Processors] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Processor] nvarchar(255), [Type] nvarchar(50), [Description] nvarchar(255), [Version] nvarchar(255), [Number Of Processors] Integer)",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Hardware Info-Physical Memory" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Hardware Info-Physical Memory") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Hardware Info-Physical Memory] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Memory Identifier] nvarchar(255), [Type] nvarchar(55), [Capacity (MB)] nvarchar(55), [Memory Bank] nvarchar(55))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Hardware Info-Disk Drives" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Hardware Info-Disk Drives") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Hardware Info-Disk Drives] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Drive] nvarchar(55), [File System] nvarchar(100), [Capacity (GB)] nvarchar(25), [Space Used (GB)] nvarchar(25), [Space Free (GB)] nvarchar(25))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Printer Info-Printers" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Printer Info-Printers") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Printer Info-Printers] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Printer Name] nvarchar(255), [Description] nvarchar(255), [Location] nvarchar(255), [Share Name] nvarchar(255), [Port Name] nvarchar(255), [Driver Name] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Network Configuration-IP Configuration" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Network Configuration-IP Configuration") = False Then
                    ' [DHCP Lease Obtained] and [DHCP Lease Expires] are DateTime, while the
                    ' address, mask, gateway, server and DNS columns are capped at 60 characters.
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Network Configuration-IP Configuration] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Network Adapter Name] nvarchar(255), [IP Address] nvarchar(60), [Subnet Mask] nvarchar(60), [DHCP Enabled] nvarchar(6), [Default Gateway] nvarchar(60), [DHCP Server] nvarchar(60), [DNS Servers] nvarchar(60), [DNS Domain] nvarchar(255), [DHCP Lease Obtained] DateTime, [DHCP Lease Expires] DateTime)",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            ' [Last Logon to Computer] is DateTime here, whereas [Last Logon] in Users and
            ' Groups-Logon is stored as nvarchar(40) text.
            If result = "Network Configuration-Login Profiles" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Network Configuration-Login Profiles") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Network Configuration-Login Profiles] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Account Name] nvarchar(255), [Last Logon to Computer] DateTime)",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Network Configuration-Network Adapters" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Network Configuration-Network Adapters") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Network Configuration-Network Adapters] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Adapter Name] nvarchar(255), [Adapter Type] nvarchar(255), [Adapter ID] nvarchar(255), [Description] nvarchar(255), [Physical Address] nvarchar(60))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Network Configuration-Network Protocols" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Network Configuration-Network Protocols") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Network Configuration-Network Protocols] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Protocol Name] nvarchar(255), [Description] nvarchar(255), [Installed Date] DateTime)",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "OSInfo-Operating System Configuration" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "OSInfo-Operating System Configuration") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [OSInfo-Operating System Configuration] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Operating System] nvarchar(100), [Service Pack] nvarchar(55), [Version] nvarchar(55), [Product ID] nvarchar(255), [Build Type] nvarchar(100), [Total Virtual Memory (MB)] nvarchar(35), [Installed Date] DateTime, [Time Zone] nvarchar(255), [Page File Location(s)] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "OSInfo-Hot Fixes" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "OSInfo-Hot Fixes") = False Then
                    ' Here [Installed Date] is nvarchar(15) text, whereas the OS configuration and
                    ' protocol tables store Installed Date as DateTime; a hot fix date longer than
                    ' 15 characters makes the copy fail.
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [OSInfo-Hot Fixes] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Hot Fix] nvarchar(255), [Description] nvarchar(255), [Installed By] nvarchar(100), [Installed Date] nvarchar(15),[Fix Comments] nvarchar(255),[Service Pack] nvarchar(55))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Events-Application" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Events-Application") = False Then
                    ' The three event tables share one layout: [Event Date] is a DATE with no time
                    ' part, and the time of day is kept separately as text in [Event Time].
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Events-Application] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Event Date] DATE, [Event Time] nvarchar(15), [Description] nvarchar(max), [Source] nvarchar(255), [Event Id] nvarchar(15), [Computer Name] nvarchar(255), [User Name] nvarchar(255), [Event Type] nvarchar(15), [Category] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Events-Security" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Events-Security") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Events-Security] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Event Date] DATE, [Event Time] nvarchar(15), [Description] nvarchar(max), [Source] nvarchar(255), [Event Id] nvarchar(15), [Computer Name] nvarchar(255), [User Name] nvarchar(255), [Event Type] nvarchar(15), [Category] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Events-System" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Events-System") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Events-System] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Event Date] DATE, [Event Time] nvarchar(15), [Description] nvarchar(max), [Source] nvarchar(255), [Event Id] nvarchar(15), [Computer Name] nvarchar(255), [User Name] nvarchar(255), [Event Type] nvarchar(15), [Category] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Inventorysummary-System software info" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Inventorysummary-System software info") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Inventorysummary-System software info] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35),[Host Name] nvarchar(255), [Operating System information] nvarchar(255), [Internet Explorer information] nvarchar(255), [MS Office information] nvarchar(255))",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

            If result = "Inventorysummary-System hardware info" Then
                If Me.TableExistsScheduleSQL(CType(DBConnection, System.Data.SqlClient.SqlConnection), "Inventorysummary-System hardware info") = False Then
                    cmdExecuteQuery = New System.Data.SqlClient.SqlCommand("Create table [Inventorysummary-System hardware info] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35),[Host Name] nvarchar(255), [Number of Processor(s)] Integer, [System Model] nvarchar(255), [System Manufacturer] nvarchar(255), [System Type] nvarchar(55), [Total Physical Memory (MB)] nvarchar(55), [BIOS Version] nvarchar(55), [Boot Device] nvarchar(255), [Windows Directory] nvarchar(255), [System Directory] nvarchar(255), [System Locale] nvarchar(255), [Processor(s)] nvarchar(255), [Network Adapter(s)] nvarchar(255), [IP Address] nvarchar(60), [Disk(s)] nvarchar(255), [Disk Capacity (GB)] nvarchar(25), [Number of Partitions in Disk] Integer)",
                                        CType(DBConnection, Data.SqlClient.SqlConnection))
                    cmdExecuteQuery.ExecuteNonQuery()
                End If
            End If

        Catch ex As Exception
            ' Failures here are logged under the label GetSQLExportTablesQuery rather than this
            ' method's name, so look for that label in the log.
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "GetSQLExportTablesQuery")
        Finally
            If cmdExecuteQuery IsNot Nothing Then
                cmdExecuteQuery.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Intitalizes the SQL connection
    ''' </summary>
    ''' <returns>SQL connection</returns>
    ''' <remarks></remarks>
    Public Function InitializeSQlConnection(ByRef ReportID As String) As System.Data.SqlClient.SqlConnection
        ' Created first so that a connection object is always returned, even when no settings
        ' match or Open fails; callers must check State for Open before using it.
        Dim dbSQLConnection As System.Data.SqlClient.SqlConnection = Nothing
        Dim connection As System.Data.SqlClient.SqlConnectionStringBuilder
        Dim strConnection As String = String.Empty
        Try
            dbSQLConnection = New System.Data.SqlClient.SqlConnection()

            ' A connection string is built only when BackEndDatabase is 1; for any other value the
            ' connection comes back closed, with no connection string, and no tables are created.
            If ADConnectionManager.BackEndDatabase = 1 Then
                If ADConnectionManager.CurrentAuthMode = 1 Then
                    Dim objBuilder As New System.Data.SqlClient.SqlConnectionStringBuilder("Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & ADConnectionManager.GetSQLDBName())
                    ' For SQL authentication UserID and Password are set as builder properties, so
                    ' the builder quotes values that contain separators; Nothing settings become
                    ' empty strings.
                    objBuilder.UserID = If(ADConnectionManager.SQLServerUserName, "")
                    objBuilder.Password = If(ADConnectionManager.SQLServerUserPassword, "")
                    strConnection = objBuilder.ConnectionString
                ElseIf ADConnectionManager.CurrentAuthMode = 0 Then
                    ' CurrentAuthMode 0 uses Windows integrated security. Any other mode leaves
                    ' strConnection empty: Open then throws, the exception is logged, and a closed
                    ' connection is returned.
                    strConnection = "Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & ADConnectionManager.GetSQLDBName() & ";Integrated Security=SSPI"
                End If

                connection = New System.Data.SqlClient.SqlConnectionStringBuilder(strConnection)
                dbSQLConnection.ConnectionString = connection.ConnectionString
                dbSQLConnection.Open()
                If dbSQLConnection.State = ConnectionState.Open Then
                    ' Tables are checked and created each time a connection is opened here, so
                    ' every export that opens through this method has its destination table before
                    ' rows are copied. ReportID is passed ByRef and comes back as the mapped table
                    ' name.
                    CreateSQLExportTables(ReportID, dbSQLConnection)
                    ' Worked case: 'Shares and Resources - Shares' has no entry in the caption
                    ' map, so it leaves CreateSQLExportTables unchanged and is renamed here to the
                    ' hyphen-only table that method created.
                    If ReportID = "Shares and Resources - Shares" Then
                        ReportID = "Shares and Resources-Shares"
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "InitializeSQlConnection")
        End Try
        Return dbSQLConnection
    End Function

    ''' <summary>
    ''' Terminates the SQL connection
    ''' </summary>
    ''' <param name="SQlConnection">SQL connection</param>
    ''' <remarks></remarks>
    Public Sub TerminateSQlConnection(ByRef SQlConnection As System.Data.SqlClient.SqlConnection)
        Try
            ' Only Nothing is guarded against; closing a SqlConnection that is already closed does
            ' nothing, so calling this more than once for the same connection is allowed.
            If SQlConnection IsNot Nothing Then
                SQlConnection.Close()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "TerminateSQlConnection")
        End Try
    End Sub

#Region "ExportTOSQLUsingBulkCopy"

    ''' <summary>
    ''' Copies the rows of SelectQuery into the table named ReportID, streaming from a reader on
    ''' SQlConnection into SQlDestinationConnection. It opens nothing itself: the caller supplies
    ''' both connections already open, and ReportID must already be the mapped table name, because
    ''' CreateSQLExportTables is not called here. Each entry of MappingColums is copied into a
    ''' destination column with the same trimmed name.
    ''' </summary>
    Public Sub ExportTOSQLUsingBulkCopy(ByVal ReportID As String, ByVal SelectQuery As String,
                                        ByVal TimeStamp As String,
                                        ByVal TaskName As String,
                                        ByRef SQlConnection As SqlClient.SqlConnection,
                                        ByRef SQlDestinationConnection As SqlClient.SqlConnection,
                                        ByRef MappingColums() As String)
        Dim ColumnMapping As SqlClient.SqlBulkCopyColumnMapping
        Dim BulkDataCopy As SqlClient.SqlBulkCopy = Nothing
        Dim DestinationTableName As String = String.Empty
        Dim ExecuteQuery As SqlClient.SqlCommand
        Dim ExecuteReaders As SqlClient.SqlDataReader
        Try
            ' A source connection that is not open skips the whole export without writing anything
            ' to the log.
            If SQlConnection.State = ConnectionState.Open Then
                ' The query is rewritten first so that the reader returns [Source Name] and [Task
                ' Run Time] ahead of the selected columns, e.g. 'Select [Owner] from T' becomes
                ' 'Select [Source Name] = …,[Task Run Time] = …, [Owner] from T'.
                UpdateSelectQueryWithCustomDetails(SelectQuery, TimeStamp, TaskName)
                ExecuteQuery = New SqlClient.SqlCommand(SelectQuery, SQlConnection)
                ' A CommandTimeout of 0 removes the time limit on the source query.
                ExecuteQuery.CommandTimeout = 0
                ' The open reader keeps SQlConnection busy until it is closed, so the rows are
                ' written through the second connection rather than through SQlConnection.
                ExecuteReaders = ExecuteQuery.ExecuteReader()
                DestinationTableName = ReportID
                Try
                    If SQlDestinationConnection.State = ConnectionState.Open Then
                        BulkDataCopy = New SqlClient.SqlBulkCopy(SQlDestinationConnection)
                        Dim RowsCopied As Integer = 1
                        ' Brackets keep the spaces, hyphens, '&' and parentheses in the table
                        ' names intact, and the schema is fixed to dbo.
                        BulkDataCopy.DestinationTableName = "dbo.[" & DestinationTableName & "]"
                        ' Map source and destination tables.
                        For Each field As String In MappingColums
                            ColumnMapping = New SqlClient.SqlBulkCopyColumnMapping()
                            ColumnMapping.SourceColumn = field.Trim()
                            ColumnMapping.DestinationColumn = field.Trim()
                            BulkDataCopy.ColumnMappings.Add(ColumnMapping)
                        Next
                        ' BulkCopyTimeout 0 removes the copy's time limit, and BatchSize 1000
                        ' sends rows in groups of 1000: 2500 rows go to the server as batches of
                        ' 1000, 1000 and 500.
                        BulkDataCopy.BulkCopyTimeout = 0
                        BulkDataCopy.BatchSize = 1000
                        BulkDataCopy.WriteToServer(ExecuteReaders)
                        ' The reader is closed here and again in Finally; closing a SqlDataReader
                        ' that is already closed has no effect.
                        ExecuteReaders.Close()
                    End If
                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "ExportTOSQLUsingBULKCopy1")
                Finally
                    ExecuteReaders.Close()
                    BulkDataCopy.Close()
                End Try
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "ExportTOSQLUsingBULKCopy")
        End Try
    End Sub

    ''' <summary>
    ''' Adds two constant columns, [Source Name] and [Task Run Time], in front of a Select statement
    ''' by cutting off its leading keyword and rebuilding the statement. The source name is the
    ''' machine name, followed by '-' and TaskName when TaskName is not empty; both values pass
    ''' through mGlob.Quotes before concatenation.
    ''' </summary>
    Public Function RemoveFirstOccurence(ByVal inputstring As String, ByVal sourcestring As String, ByVal TimeStamp As String, ByVal TaskName As String) As String
        Dim strippedstring As String = String.Empty
        Dim strValue As String = String.Empty
        Try
            strValue = inputstring
            ' Only input that begins with 'Select' in exactly that case is rewritten; text
            ' starting with 'SELECT' or with leading spaces is returned unchanged.
            If strValue.Contains("Select") AndAlso strValue.StartsWith("Select") Then
                ' A limit of 2 splits at the first match only, and CompareMethod.Text makes the
                ' match case-insensitive. Because the input starts with the keyword, the first
                ' piece is empty and the second holds the rest: 'Select a from t' gives {"", " a
                ' from t"}.
                Dim inputarray() As String = Split(strValue, sourcestring, 2, CompareMethod.Text)
                If Not inputarray Is Nothing Then
                    If inputarray.Length = 0 Then
                        strippedstring = inputarray(0)
                    Else
                        Dim resultValue As String = String.Empty
                        ' Joining the non-empty pieces drops the empty leading piece and keeps the
                        ' text after the keyword, including any later occurrence of the word,
                        ' since the split stopped after the first match.
                        For i As Integer = 0 To inputarray.Length - 1 Step +1
                            If Not String.IsNullOrEmpty(inputarray(i)) Then
                                resultValue += inputarray(i)
                            End If
                        Next
                        strippedstring = resultValue
                    End If
                End If
                ' Worked example: input 'Select a from t' on machine 'PC1' with TaskName 'Daily'
                ' gives 'Select [Source Name] = ' + Quotes("PC1-Daily") + ',[Task Run Time] = ' +
                ' Quotes(TimeStamp) + ', a from t'. With an empty TaskName the source name is just
                ' 'PC1'.
                strippedstring = "Select [Source Name] = " & mGlob.Quotes(My.Computer.Name & IIf(TaskName = "", "", "-" & TaskName)) & ",[Task Run Time] = " & mGlob.Quotes(TimeStamp) & "," & strippedstring
            End If
            ' Input that does not start with Select leaves strippedstring empty, so the text the
            ' caller passed in is returned untouched.
            If String.IsNullOrEmpty(strippedstring) Then
                strippedstring = inputstring
            End If
        Catch ex As Exception
            ' Failures are shown in a message box instead of being logged. A Nothing input fails
            ' at the first Contains call, and the method then returns String.Empty.
            MessageBox.Show(ex.Message, "RemoveFirstOccurence")
        End Try
        Return strippedstring
    End Function

    ''' <summary>
    ''' The parameter is ByRef, so the caller's variable holds the rewritten query afterwards; this
    ''' method passes 'Select' as the keyword to remove.
    ''' </summary>
    Public Sub UpdateSelectQueryWithCustomDetails(ByRef InputQuery As String, ByVal TimeStamp As String, ByVal TaskName As String)
        Try
            InputQuery = RemoveFirstOccurence(InputQuery, "Select", TimeStamp, TaskName)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "UpdateSelectQueryWithCustomDetails")
        End Try
    End Sub

    ''' <summary>
    ''' Splits a comma-separated column list without trimming, so 'A, B' gives {"A", " B"}; the
    ''' export methods trim each entry when they build mappings. A Nothing input makes Split throw,
    ''' the empty Catch swallows the error, and Nothing is returned.
    ''' </summary>
    Public Function GetFieldMapping(ByVal Input As String) As String()
        Dim columnNames As IEnumerable(Of String) = Nothing
        Try
            columnNames = Input.Split(CChar(",")).ToArray()

        Catch ex As Exception

        End Try
        Return CType(columnNames, String())
    End Function

    ''' <summary>
    ''' Writes an in-memory DataTable to the report's table over one connection that this method
    ''' opens, uses and closes. ReportID is ByVal, so the table-name mapping done while the
    ''' connection opens changes only the local copy, which then becomes the destination.
    ''' </summary>
    Public Sub ExportDataTableTOSQL(ByRef ResultTable As System.Data.DataTable, ByVal ReportID As String,
                                     ByVal TimeStamp As String,
                                     ByVal TaskName As String,
                                     Optional ByRef MappingColums() As String = Nothing)

        Dim DestinationTableName As String = String.Empty
        Dim BulkDataCopy As SqlClient.SqlBulkCopy = Nothing
        Dim SQlConnection As SqlClient.SqlConnection
        Try
            SQlConnection = New SqlClient.SqlConnection
            ' Opening through InitializeSQlConnection also creates the destination table when it
            ' does not exist and rewrites the local ReportID to the mapped name, which is read
            ' into DestinationTableName next.
            SQlConnection = InitializeSQlConnection(ReportID)
            DestinationTableName = ReportID
            Try
                If SQlConnection.State = ConnectionState.Open Then
                    BulkDataCopy = New SqlClient.SqlBulkCopy(SQlConnection)
                    Dim RowsCopied As Integer = 1
                    BulkDataCopy.DestinationTableName = "dbo.[" & DestinationTableName & "]"
                    ' Map source and destination tables.
                    If Not MappingColums Is Nothing Then
                        Dim ColumnMapping As SqlClient.SqlBulkCopyColumnMapping
                        For Each field As String In MappingColums
                            ColumnMapping = New SqlClient.SqlBulkCopyColumnMapping
                            ColumnMapping.SourceColumn = field.Trim()
                            ColumnMapping.DestinationColumn = field.Trim()
                            BulkDataCopy.ColumnMappings.Add(ColumnMapping)
                        Next
                    End If
                    ' Same settings as the reader-based exports: no time limit on the copy, and
                    ' rows sent in batches of 1000.
                    BulkDataCopy.BulkCopyTimeout = 0
                    BulkDataCopy.BatchSize = 1000
                    ' SqlBulkCopy converts each DataTable value to its destination column type; a
                    ' value that cannot be converted, or text longer than its column, stops the
                    ' copy and the error is logged below.
                    BulkDataCopy.WriteToServer(ResultTable)
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "ExportTOSQLUsingBULKCopy1")
            Finally
                If BulkDataCopy IsNot Nothing Then BulkDataCopy.Close()
                ' The connection is closed in Finally, so it is released whether the copy
                ' succeeds, throws, or is skipped because the connection did not open.
                TerminateSQlConnection(SQlConnection)
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "ExportDataTableTOSQL")
        End Try
    End Sub

    ''' <summary>
    ''' Runs strQuery exactly as given, without the Source Name and Task Run Time rewrite, and bulk
    ''' copies its rows into the report's table, so any [Source Name] or [Task Run Time] values must
    ''' come from the query itself. Both connections come from InitializeSQlConnection: the first
    ''' call creates the table if needed and maps ReportID, and the second receives the mapped name,
    ''' finds the table and creates nothing.
    ''' </summary>
    Public Sub ExportTOSQLInScheduleMode(ByVal ReportID As String,
                                            ByVal strQuery As String,
                                     ByVal TimeStamp As String,
                                     ByVal TaskName As String,
                                     Optional ByRef MappingColums() As String = Nothing)
        Dim ColumnMapping As SqlClient.SqlBulkCopyColumnMapping
        Dim BulkDataCopy As SqlClient.SqlBulkCopy = Nothing
        Dim DestinationTableName As String = String.Empty
        Dim ExecuteQuery As SqlClient.SqlCommand
        Dim ResultDataTable As New DataTable
        Dim SQlConnection As New SqlClient.SqlConnection
        Dim SQlDestinationConnection As New SqlClient.SqlConnection
        Try
            ' ReportID is ByVal here but passed on ByRef, so after this call the local ReportID
            ' holds the mapped name; 'Report211', for example, becomes 'List of permissions for
            ' folders' before the second call.
            SQlConnection = InitializeSQlConnection(ReportID)
            SQlDestinationConnection = InitializeSQlConnection(ReportID)
            Dim ExecuteReaders As SqlClient.SqlDataReader
            If SQlConnection.State = ConnectionState.Open Then
                ExecuteQuery = New SqlClient.SqlCommand(strQuery, SQlConnection)
                ExecuteQuery.CommandTimeout = 0
                ' This reader occupies SQlConnection until it is closed, which is why the rows go
                ' out through SQlDestinationConnection.
                ExecuteReaders = ExecuteQuery.ExecuteReader()

                DestinationTableName = ReportID
                Try
                    If SQlDestinationConnection.State = ConnectionState.Open Then
                        BulkDataCopy = New SqlClient.SqlBulkCopy(SQlDestinationConnection)
                        Dim RowsCopied As Integer = 1
                        BulkDataCopy.DestinationTableName = "dbo.[" & DestinationTableName & "]"
                        ' Map source and destination tables.
                        If Not MappingColums Is Nothing Then
                            For Each field In MappingColums
                                ColumnMapping = New SqlClient.SqlBulkCopyColumnMapping()
                                ColumnMapping.SourceColumn = field.Trim()
                                ColumnMapping.DestinationColumn = field.Trim()
                                BulkDataCopy.ColumnMappings.Add(ColumnMapping)
                            Next
                        End If
                        BulkDataCopy.BulkCopyTimeout = 0
                        BulkDataCopy.BatchSize = 1000
                        BulkDataCopy.WriteToServer(ExecuteReaders)
                        ExecuteReaders.Close()
                    End If
                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "ExportTOSQLInScheduleMode1")
                Finally
                    ' Closing the reader again has no effect after a successful copy; it makes
                    ' sure the reader is closed when WriteToServer throws.
                    ExecuteReaders.Close()
                    If BulkDataCopy IsNot Nothing Then BulkDataCopy.Close()
                End Try
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "ExportTOSQLInScheduleMode")
        Finally
            ' Both connections are closed in Finally even when one failed to open, since
            ' TerminateSQlConnection only checks for Nothing.
            TerminateSQlConnection(SQlConnection)
            TerminateSQlConnection(SQlDestinationConnection)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the rows of a DataGridView into the report's table. ReportID and MappingColums are
    ''' ByRef: the caller gets the mapped table name back and, when no mappings were passed in, the
    ''' list this method built from the grid headers.
    ''' </summary>
    Public Sub ExportDataGridContentsToSQL(ByRef ResultGridView As DataGridView,
                                     ByRef ReportID As String,
                                     ByVal TimeStamp As String,
                                     ByVal TaskName As String,
                                     Optional ByRef MappingColums() As String = Nothing)
        Dim ResultTable As System.Data.DataTable = Nothing
        Dim BulkDataCopy As SqlClient.SqlBulkCopy = Nothing
        Dim DestinationTableName As String = String.Empty
        Try
            Dim SQlConnection As New SqlClient.SqlConnection
            ' Opening the connection here creates the destination table if needed and rewrites the
            ' caller's ReportID to the mapped table name.
            SQlConnection = InitializeSQlConnection(ReportID)
            DestinationTableName = ReportID
            Try
                If SQlConnection.State = ConnectionState.Open Then
                    BulkDataCopy = New SqlClient.SqlBulkCopy(SQlConnection)
                    Dim RowsCopied As Integer = 1
                    BulkDataCopy.DestinationTableName = "dbo.[" & DestinationTableName & "]"
                    ' Map source and destination tables.
                    If Not MappingColums Is Nothing Then
                        Dim ColumnMapping As SqlClient.SqlBulkCopyColumnMapping
                        For Each field In MappingColums
                            ColumnMapping = New SqlClient.SqlBulkCopyColumnMapping()
                            ColumnMapping.SourceColumn = field.Trim()
                            ColumnMapping.DestinationColumn = field.Trim()
                            BulkDataCopy.ColumnMappings.Add(ColumnMapping)
                        Next
                    Else
                        ' Without explicit mappings the names come from the grid headers without
                        ' brackets, e.g. headers 'Owner' and 'User Name' give 'Source Name,Task
                        ' Run Time,Owner,User Name'.
                        Dim columnNames As String = GetColumnHeadersFromGrid(ResultGridView, True)
                        ' The two leading names are added only when neither already occurs in the
                        ' header list. Contains is a substring test, so a header such as 'Data
                        ' Source Name' also counts as containing 'Source Name'.
                        If Not columnNames.Contains("Source Name") AndAlso Not columnNames.Contains("Task Run Time") Then
                            columnNames = "Source Name,Task Run Time," & columnNames
                        End If
                        ' The split list is stored in the ByRef parameter, so the caller receives
                        ' it and can pass it to later exports.
                        MappingColums = columnNames.Split(CChar(","))
                        Dim ColumnMapping As SqlClient.SqlBulkCopyColumnMapping
                        For Each field In MappingColums
                            ColumnMapping = New SqlClient.SqlBulkCopyColumnMapping()
                            ColumnMapping.SourceColumn = field.Trim()
                            ColumnMapping.DestinationColumn = field.Trim()
                            BulkDataCopy.ColumnMappings.Add(ColumnMapping)
                        Next
                    End If
                    ' A new, empty DataTable is used on each call, so
                    ' SavePermissionDataInTableForReportViwer builds its columns from the same
                    ' grid headers used for the mappings, keeping mapping names and table columns
                    ' in step.
                    ResultTable = New Data.DataTable
                    ' The source name is the machine name, plus '-' and TaskName when TaskName is
                    ' not empty, e.g. 'PC1-Daily'. In evaluation mode only the first ten grid rows
                    ' are copied.
                    Me.SavePermissionDataInTableForReportViwer(ResultGridView, ResultTable, TimeStamp, My.Computer.Name & IIf(TaskName = String.Empty, "", "-" & TaskName.ToString()))
                    ' No BulkCopyTimeout or BatchSize is set here, so the SqlBulkCopy defaults
                    ' apply: a 30-second timeout, and all rows sent in a single batch.
                    BulkDataCopy.WriteToServer(ResultTable)
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "ExportDataGridContentsToSQL")
            Finally
                ' The DataTable is local to this call and is disposed in Finally whether or not
                ' the copy succeeded.
                If ResultTable IsNot Nothing Then
                    ResultTable.Dispose()
                    ResultTable = Nothing
                End If
                If BulkDataCopy IsNot Nothing Then BulkDataCopy.Close()
                TerminateSQlConnection(SQlConnection)
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "ExportDataTableTOSQL")

        End Try
    End Sub

    ''' <summary>
    ''' Joins the grid's column header texts with commas, in column order. SkipLastEmptycolumn only
    ''' switches the format: False wraps each header in square brackets, as in '[Owner],[User
    ''' Name]', and True leaves them bare, as in 'Owner,User Name'. Every column is included either
    ''' way, and a grid with no columns returns Nothing.
    ''' </summary>
    Private Function GetColumnHeadersFromGrid(ByRef dgvGrid As DataGridView, Optional ByVal SkipLastEmptycolumn As Boolean = False) As String
        Dim strHeader As String = Nothing
        Dim strTemp As String = Nothing
        ' The loop counter is a Short, so its range of 32767 sets the upper bound on the number of
        ' columns this loop can walk.
        Dim iCount As Short
        If dgvGrid.ColumnCount > 0 Then
            If SkipLastEmptycolumn = False Then
                strTemp = strTemp & "[" & dgvGrid.Columns(0).HeaderText & "]"
                For iCount = 1 To dgvGrid.ColumnCount - 1
                    strTemp = strTemp & ",[" & dgvGrid.Columns(iCount).HeaderText & "]"
                Next
            Else
                strTemp = strTemp & dgvGrid.Columns(0).HeaderText
                For iCount = 1 To dgvGrid.ColumnCount - 1
                    strTemp = strTemp & "," & dgvGrid.Columns(iCount).HeaderText
                Next
            End If
        End If
        strHeader = strTemp
        Return strHeader
    End Function

    ''' <summary>
    ''' Copies grid rows into ResultTable. Each row starts with SourceName and TimeStamp, followed
    ''' by the cell values in column order. The columns, 'Source Name', 'Task Run Time' and the bare
    ''' grid headers, are added only when ResultTable has none, so a table passed in again keeps its
    ''' columns and receives more rows.
    ''' </summary>
    Public Function SavePermissionDataInTableForReportViwer(ByVal objGrid As DataGridView, ByRef ResultTable As DataTable, ByVal TimeStamp As String, ByVal SourceName As String) As Boolean
        Dim i As Integer = 0, ColumnCount As Integer, RowCount As Integer = 0, dummyID As Object = Nothing, dummyName As Object = Nothing, ColumnArray() As Object, PermissionCount As Integer = 0, _
                   strPermissionList As String = String.Empty, FileCount As Integer = 0, IsLimitedVersion As Boolean = False
        Try
            Dim strColoumns As String = GetColumnHeadersFromGrid(objGrid, True)
            ' The two fixed names are added in front every time, so the row layout is always two
            ' fixed values followed by the grid's cells.
            strColoumns = "Source Name," & "Task Run Time," & strColoumns
            If strColoumns IsNot Nothing Then
                ' Headers must not contain commas: the list is split on commas, and each piece
                ' becomes one column name.
                ColumnArray = strColoumns.Split(","c)
                If ResultTable.Columns.Count = 0 Then
                    For Each availableColumn As String In ColumnArray
                        ' Columns.Add with only a name creates String columns, so every cell is
                        ' stored as text here and converted to the SQL column types during the
                        ' bulk copy.
                        ResultTable.Columns.Add(availableColumn)
                    Next
                End If
                For count As Integer = 0 To objGrid.RowCount - 1 Step 1
                    ' In evaluation mode FileCount counts the rows added, and the loop stops once
                    ' it reaches 10: with 25 grid rows, rows 0 to 9 are copied and the loop exits
                    ' at row 10. Outside evaluation mode FileCount stays 0 and every row is
                    ' copied.
                    If FileCount >= 10 Then
                        Exit For
                    End If
                    ' Err is cleared at the start of each row, so the check after Rows.Add looks
                    ' only at an error raised for the current row.
                    Err.Clear()
                    Dim dr As DataRow
                    dr = ResultTable.NewRow()
                    If IsEval Then
                        FileCount = FileCount + 1
                    End If
                    For ColumnCount = 0 To objGrid.ColumnCount - 1 Step 1
                        ' dr(0) and dr(1) are set again on each pass with the same values. Grid
                        ' column c lands at index 2 + c, so the third grid column goes to dr(4).
                        dr(0) = SourceName.ToString()
                        dr(1) = TimeStamp.ToString()
                        dr(2 + ColumnCount) = objGrid.Rows(count).Cells(ColumnCount).Value
                    Next
                    ResultTable.Rows.Add(dr)
                    If Err.Number <> 0 Then
                        SavePermissionDataInTableForReportViwer = False
                        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveDataInDataTable1")
                        Exit For
                    End If
                Next count
                SavePermissionDataInTableForReportViwer = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveDataInTableForSQLExport")
            SavePermissionDataInTableForReportViwer = False
        End Try
    End Function

    ''' <summary>
    ''' Exports several select statements into one report table. Each query is rewritten to begin
    ''' with [Source Name] and [Task Run Time], run on SQlConnection, and its rows are bulk copied
    ''' through SQlDestinationConnection. The queries run in list order, each with a new SqlBulkCopy
    ''' and a fresh set of mappings, so the rows of all queries accumulate in the same table.
    ''' </summary>
    Public Sub ExportTOSQLInInteractiveMode(ByVal ReportID As String,
                                            ByVal SelectQueryList As List(Of String),
                                     ByVal TimeStamp As String,
                                     ByVal TaskName As String,
                                     Optional ByRef MappingColums() As String = Nothing)
        Dim ColumnMapping As SqlClient.SqlBulkCopyColumnMapping
        Dim BulkDataCopy As SqlClient.SqlBulkCopy = Nothing
        Dim DestinationTableName As String = String.Empty
        Dim ExecuteQuery As SqlClient.SqlCommand
        Dim ResultDataTable As New DataTable
        Dim SQlConnection As New SqlClient.SqlConnection
        Dim SQlDestinationConnection As New SqlClient.SqlConnection
        Try
            ' As in schedule mode, the first call creates the table and maps ReportID, and the
            ' second call works on the mapped name and creates nothing.
            SQlConnection = InitializeSQlConnection(ReportID)
            SQlDestinationConnection = InitializeSQlConnection(ReportID)
            Dim ExecuteReaders As SqlClient.SqlDataReader
            If SQlConnection.State = ConnectionState.Open Then
                For Each SelectQuery As String In SelectQueryList

                    ' The For Each variable is passed ByRef, so only this loop's copy of the query
                    ' is rewritten; the strings in SelectQueryList stay unchanged.
                    UpdateSelectQueryWithCustomDetails(SelectQuery, TimeStamp, TaskName)
                    ExecuteQuery = New SqlClient.SqlCommand(SelectQuery, SQlConnection)
                    ExecuteQuery.CommandTimeout = 0
                    ' Each reader occupies SQlConnection until it is closed. The Finally below
                    ' closes it before the next query runs on the same connection, and that next
                    ' ExecuteReader depends on this ordering.
                    ExecuteReaders = ExecuteQuery.ExecuteReader()

                    DestinationTableName = ReportID
                    Try
                        If SQlDestinationConnection.State = ConnectionState.Open Then
                            BulkDataCopy = New SqlClient.SqlBulkCopy(SQlDestinationConnection)
                            Dim RowsCopied As Integer = 1
                            BulkDataCopy.DestinationTableName = "dbo.[" & DestinationTableName & "]"
                            ' Map source and destination tables.
                            If Not MappingColums Is Nothing Then
                                For Each field In MappingColums
                                    ColumnMapping = New SqlClient.SqlBulkCopyColumnMapping()
                                    ColumnMapping.SourceColumn = field.Trim()
                                    ColumnMapping.DestinationColumn = field.Trim()
                                    BulkDataCopy.ColumnMappings.Add(ColumnMapping)
                                Next
                            End If
                            BulkDataCopy.BulkCopyTimeout = 0
                            BulkDataCopy.BatchSize = 1000
                            ' A failure during one query's copy is logged by the inner Catch, and
                            ' the loop goes on to the next query; a failure while running a query
                            ' instead leaves the whole loop through the outer Catch.
                            BulkDataCopy.WriteToServer(ExecuteReaders)
                            ExecuteReaders.Close()
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "ExportTOSQLinInteractiveMode1")
                    Finally
                        ExecuteReaders.Close()
                        If BulkDataCopy IsNot Nothing Then BulkDataCopy.Close()
                    End Try
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, Me.MODULE_NAME, "ExportTOSQLinInteractiveMode")
        Finally
            ' Both connections are closed here, after the last query or after a failure that left
            ' the loop.
            TerminateSQlConnection(SQlConnection)
            TerminateSQlConnection(SQlDestinationConnection)
        End Try
    End Sub

#End Region

#End Region

End Class
