' Translates a resource name into a table name fragment and a database name, and creates or seeds
' the tables kept for each resource. In both name lookups a resource of "." means the current
' global resource GStr_Resource. MakeDefaultSQLTablesWithRes creates the error, status and
' comparison tables. EnsureDefaultSettingRows fills empty settings tables with default 'Y' rows.
' ResourceTableExists checks the SQL Server catalog for objects whose names start with a given
' prefix.
Option Strict Off
Option Explicit On
Imports ARKWECommon
Imports IxtaVik
Imports Utilities
Imports Utilities.DatabaseHelpers

Partial Public Class DataHandler

    ''[B9177] Function added to Get the Table Resource Name
    Public Function GetTableResName(ByVal AStr_Resource As String) As String

        ' "." selects the current resource, so when GStr_Resource is "Reports" the result is "BR".
        If AStr_Resource = "." Then
            AStr_Resource = GStr_Resource
        End If
        ' Some resources share a fragment: Filter, CustomView, CustomReport, Favorites, Schedule
        ' and TempScheduleInfo all map to "Info".
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                GetTableResName = "Info"
            Case "DomainList", "ServerList"
                GetTableResName = "MainDB"
            Case "Domains"
                GetTableResName = "StandardDom"
            Case "Resources", "Shares and Resources"
                GetTableResName = "Resource"
            Case "Reports"
                GetTableResName = "BR"
            Case "TempScheduleInfo"
                GetTableResName = "Info"
            Case "Enumerator"
                GetTableResName = "Enumeration"
            Case "EvalSettings"
                GetTableResName = "Eval"
            Case "Archive"
                GetTableResName = "Archive"
            Case "NetworkConfigurations"
                GetTableResName = "SysNetConfig"
            Case "OSInfos"
                GetTableResName = "SysOSInfo"
            Case "PrinterInfos"
                GetTableResName = "SysPrinterInfo"
            Case "HardwareInfos"
                GetTableResName = "SysHardwareInfo"
            Case "IEConfigurations"
                GetTableResName = "SysIEConfig"
            Case "DisplayConfigurations"
                GetTableResName = "SysDisplayConfig"
            Case "ComputerStatusInfos"
                GetTableResName = "SysComputerStatusInfo"
            Case "EnvironmentInfos"
                GetTableResName = "SystemEnvironInfo"
            Case "Services"
                GetTableResName = "Services"
            Case "Users", "Users and Groups"
                GetTableResName = "Users"
            Case "Policies"
                GetTableResName = "Policy"
            Case "Events"
                GetTableResName = "Events"
            Case "Inventory Summary"
                GetTableResName = "Inventorysummary"
            ' Any resource not listed gets an empty fragment, including "Power Search", which
            ' SingleSQLDbName does accept.
            Case Else
                GetTableResName = ""
        End Select
    End Function

    ''' <summary>
    ''' Each table name is the GetSQLTablesName prefix, then the resource name, then a fixed suffix,
    ''' so "Reports" gives a table ending in "ReportstblError".
    ''' </summary>
    Public Sub MakeDefaultSQLTablesWithRes(ByRef ObjSqlConnection As Object, ByVal stDBName As String, ByVal strResourceName As String)
        ' Each CREATE TABLE has its own Try, so if one fails (for example because the table
        ' already exists) the error is logged and the remaining tables are still attempted.
        Try
            ' Create default tables for SQL Database 
            ObjSqlConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strResourceName & "tblError] " & " (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber bigint, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))", , adExecuteNoRecords)
        Catch ex As Exception
            ' The legacy Err object is logged here rather than the caught exception.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTablesWithRes")
        End Try
        Try
            ObjSqlConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strResourceName & "tblStatus]" & " (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2),[ReportDate] nvarchar(100))", , adExecuteNoRecords)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTablesWithRes")
        End Try
        Try
            ObjSqlConnection.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName() & strResourceName & "tblComparison]" & " (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)", , adExecuteNoRecords)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTablesWithRes")
        End Try
    End Sub

    ''' <summary>
    ''' Rows are added only when a table is empty, so existing settings are never overwritten.
    ''' </summary>
    Private Sub EnsureDefaultSettingRows(ByRef ADOCon As Object, ByVal RowName As String)

        ' RowName contains base row name
        Dim ADORs As Object = Nothing

        ' Access opens a forward-only recordset directly on the table named with RowName alone;
        ' other back ends go through OpenRecordsetEx with the GetSQLTablesName prefix.
        If ADConnectionManager.BackEndDatabase = BEDType.adoAccess Then
            ' Open base information

            ADORs = CreateObject("ADODB.Recordset")
            ADORs.Open("Select * from [" & RowName & "tblTipSetting]", ADOCon, DatabaseHelpers.RecordsetCursorType.adOpenForwardOnly, DatabaseHelpers.RecordsetLockType.adLockOptimistic)

        Else
            Call OpenRecordsetEx(ADOCon, ADORs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & RowName & "tblTipSetting]")
        End If

        ' EOF and BOF are both true only when the recordset has no rows; only then is the
        ' single-column 'Y' row inserted.
        If ADORs.EOF And ADORs.bof Then
            ADOCon.execute("insert into [" & ADConnectionManager.GetSQLTablesName() & RowName & "tblTipSetting] values ('Y')", , adExecuteNoRecords)
        End If
        ' The recordset is closed so the variable can be reused for the second table.
        ADORs.Close()

        If ADConnectionManager.BackEndDatabase = BEDType.adoAccess Then
            ' Open base information
            ADORs = CreateObject("ADODB.Recordset")
            ADORs.Open("Select * from [" & RowName & "tblCustomPropertySettings]", ADOCon, DatabaseHelpers.RecordsetCursorType.adOpenForwardOnly, DatabaseHelpers.RecordsetLockType.adLockOptimistic)
        Else
            Call OpenRecordsetEx(ADOCon, ADORs, "Select * from [" & ADConnectionManager.GetSQLTablesName() & RowName & "tblCustomPropertySettings]")
        End If

        ' All five checks test the same recordset, opened before any insert, so the result does
        ' not change between them: an empty table gets all five setting rows and a table with any
        ' row gets none.
        If ADORs.EOF And ADORs.bof Then
            ADOCon.execute("insert into [" & ADConnectionManager.GetSQLTablesName() & RowName & "tblCustomPropertySettings] values ('ShowActionPane','Y')", , adExecuteNoRecords)
        End If
        If ADORs.EOF And ADORs.bof Then
            ADOCon.execute("insert into [" & ADConnectionManager.GetSQLTablesName() & RowName & "tblCustomPropertySettings] values ('AutoHideMode','Y')", , adExecuteNoRecords)
        End If

        If ADORs.EOF And ADORs.bof Then
            ADOCon.execute("insert into [" & ADConnectionManager.GetSQLTablesName() & RowName & "tblCustomPropertySettings] values ('ActionPaneAlertMSG','Y')", , adExecuteNoRecords)
        End If
        If ADORs.EOF And ADORs.bof Then
            ADOCon.execute("insert into [" & ADConnectionManager.GetSQLTablesName() & RowName & "tblCustomPropertySettings] values ('ShowConfigPane','Y')", , adExecuteNoRecords)

        End If
        If ADORs.EOF And ADORs.bof Then
            ADOCon.execute("insert into [" & ADConnectionManager.GetSQLTablesName() & RowName & "tblCustomPropertySettings] values ('Startup','Y')", , adExecuteNoRecords)
        End If
        ADORs.Close()
        ADORs = Nothing
    End Sub

    ''' <summary>
    ''' The default "." resolves to GStr_Resource, as in GetTableResName.
    ''' </summary>
    Public Function SingleSQLDbName(Optional ByVal AStr_Resource As String = ".") As String

        SingleSQLDbName = String.Empty

        If AStr_Resource = "." Then
            AStr_Resource = GStr_Resource
        End If

        Select Case AStr_Resource

            ' These resources share one database name; a resource matching no case, such as
            ' "Archive", keeps the empty name.
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList", _
                "Domains", "Resources", "Shares and Resources", "Reports", "Enumerator", "EvalSettings", _
                "Power Search", "NetworkConfigurations", "NetworkConfigurations", "OSInfos", "PrinterInfos", "HardwareInfos", _
                "IEConfigurations", "DisplayConfigurations", "ComputerStatusInfos", "EnvironmentInfos", "Services", _
                "Users", "Users and Groups", "Policies", "Events", "Inventory Summary"
                SingleSQLDbName = "SELLETO"

            ' Temporary schedule data is kept in its own database.
            Case "TempScheduleInfo"
                SingleSQLDbName = "ARKWEtmpSchduleInfo"

        End Select

        ' Unknown resources return an empty name and get no suffix. With SQLDatabaseCreation = 1
        ' the computer name is appended, e.g. "SELLETO" on machine PC01 becomes "SELLETO-PC01".
        If Not String.IsNullOrEmpty(SingleSQLDbName) AndAlso ADConnectionManager.SQLDatabaseCreation = 1 Then
            SingleSQLDbName = SingleSQLDbName + "-" + My.Computer.Name
        End If

    End Function

    ''' <summary>
    ''' Returns True when at least one object's name begins with Tablename; the argument is not
    ''' changed.
    ''' </summary>
    Private Function ResourceTableExists(ByVal ADOCon As Object, ByRef Tablename As String) As Boolean
        Dim ADORs As Object = Nothing, TableFound As Boolean = False
        Try
            ADORs = CreateObject("ADODB.Recordset")
            ' The name is passed as a parameter with a trailing %, so this is a prefix match;
            ' "Reports" also matches "ReportstblError".
            Dim SQLQuery As String = "Select count(*) as FldCount from sys.objects where name like ?"
            Dim ADOCmd As Object = CreateObject("ADODB.Command")
            ADOCmd.ActiveConnection = ADOCon
            ADOCmd.CommandText = SQLQuery
            ADORs = ADOCmd.Execute(, New Object() {Tablename & "%"})
            ' A nonzero State means the command returned an open recordset; otherwise TableFound
            ' stays False.
            If ADORs.state Then
                ' A count of 0 gives False and any positive count gives True.
                If ADORs.Fields("FldCount").Value = 0 Then
                    TableFound = False
                Else
                    If (ADORs.Fields("FldCount").Value > 0) Then
                        TableFound = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' On any error the failure is logged under "ResourceTableExistsSQL" and the function
            ' returns False.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ResourceTableExistsSQL")
        Finally
            ' The recordset is closed on both the success path and the error path.
            Utilities.DatabaseHelpers.CloseRecordset(ADORs)
        End Try

        ResourceTableExists = TableFound
    End Function

End Class
